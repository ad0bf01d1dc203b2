' Enlarges Windows Forms screens by one factor that is read lazily from a stored parameter, parsed
' and clamped to the 1.01–2 range, and cached in a shared field. Aplicar marks each form once in a
' weak table, then scales it on the UI message loop when its handle already exists, or directly
' otherwise. EscalarFormulario first turns off WinForms auto-scaling, then resizes every
' DataGridView with the full factor, then scales fonts with a softer typographic factor. Child
' fonts are changed only where set explicitly, because inherited fonts already follow their
' parent.
Imports modEntities

Public Class ClsEscala

    Public Const NOMBRE_PARAMETRO As String = "ESCALA VISUAL"

    ''' <summary>
    ''' A factor below this means no scaling. ParsearFactor turns it into 1, and Aplicar exits, so
    ''' screens are never shrunk.
    ''' </summary>
    Private Const FACTOR_MINIMO As Single = 1.01
    Private Const FACTOR_MAXIMO As Single = 2.0
    Private Const FACTOR_TIPOGRAFIA As Single = 0.4
    ''' <summary>
    ''' A child whose font is at least 1.4 times the form's original font keeps its size. For
    ''' example, with a base of 8.25 pt the threshold is 11.55 pt.
    ''' </summary>
    Private Const PROPORCION_FUENTE_APARTE As Single = 1.4
    ''' <summary>
    ''' Sample text measured in FactorColumnas to see how much wider text really gets.
    ''' </summary>
    Private Const MUESTRA As String = "0123456789 ABCDEFGHIJ abcdefghij"
    ''' <summary>
    ''' Headers grow by 80% of the extra size: f = 1.5 gives 1 + 0.5 × 0.8 = 1.4.
    ''' </summary>
    Private Const FACTOR_ENCABEZADO As Single = 0.8

    ''' <summary>
    ''' -1 marks the value as not yet read. Factor fills it on first access, and RefrescarFactor
    ''' puts it back to -1.
    ''' </summary>
    Private Shared _factor As Single = -1
    ''' <summary>
    ''' Keys are held weakly, so a form is scaled once while it lives, and the entry does not keep a
    ''' closed form alive.
    ''' </summary>
    Private Shared ReadOnly Escalados As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Form, Object)()
    Private Shared ReadOnly MenusEscalados As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ContextMenuStrip, Object)()

    ''' <summary>
    ''' Softens the factor for text: f = 1.5 gives 1 + 0.5 × 0.4 = 1.2.
    ''' </summary>
    Private Shared Function FactorTipografia(ByVal f As Single) As Single
        Return 1 + (f - 1) * FACTOR_TIPOGRAFIA
    End Function

    Public Shared ReadOnly Property Factor As Single
        Get
            If _factor < 0 Then
                Dim valor As String = ""
                ' Any failure while reading the parameter leaves valor empty, which ParsearFactor
                ' turns into 1.
                Try
                    valor = parametro.GetValor(NOMBRE_PARAMETRO, "1", "Ampliación general de las pantallas. 1 = tamaño original; 1,15 = 15% más grande. Escala tipografía y controles juntos. Máximo " & FACTOR_MAXIMO.ToString & ".", ClsEnumerados.Acceso.SUPERUSUARIO, "VISUALIZACION")
                Catch
                End Try
                _factor = ParsearFactor(valor)
            End If
            Return _factor
        End Get
    End Property

    Public Shared Function ParsearFactor(ByVal valor As String) As Single
        If valor Is Nothing OrElse valor.Trim.Length = 0 Then Return 1
        Dim n As Single
        ' The comma is changed to a dot so that "1,15" parses as 1.15 under the invariant culture
        ' whatever the machine's locale.
        If Not Single.TryParse(valor.Trim.Replace(","c, "."c),
                               Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, n) Then Return 1
        ' Values from just above 1 up to 1.01, zero and negatives all become 1. "3" is clamped to
        ' 2.
        If n < FACTOR_MINIMO Then Return 1
        If n > FACTOR_MAXIMO Then Return FACTOR_MAXIMO
        Return n
    End Function

    ''' <summary>
    ''' The next read of Factor goes back to the parameter. Forms already recorded in Escalados are
    ''' not scaled again.
    ''' </summary>
    Public Shared Sub RefrescarFactor()
        _factor = -1
    End Sub

    Public Shared Sub Aplicar(ByRef frm As Form)
        Aplicar(frm, Factor)
    End Sub

    ''' <summary>
    ''' A factor below the minimum returns before the form is recorded, so a later call with a
    ''' larger factor can still scale it. The form is recorded before any scaling, so repeat calls
    ''' skip it.
    ''' </summary>
    Public Shared Sub Aplicar(ByRef frm As Form, ByVal f As Single)
        If f < FACTOR_MINIMO Then Exit Sub
        If f > FACTOR_MAXIMO Then f = FACTOR_MAXIMO
        If frm Is Nothing Then Exit Sub
        If Escalados.TryGetValue(frm, Nothing) Then Exit Sub
        Escalados.Add(frm, New Object())
        ' A local copy is needed because a ByRef parameter cannot be used inside a lambda.
        Dim destino As Form = frm
        ' With a live handle, scaling is queued to run after the messages already pending. If
        ' BeginInvoke throws, the code falls through and scales synchronously.
        If destino.IsHandleCreated Then
            Try
                destino.BeginInvoke(New MethodInvoker(Sub() EscalarFormulario(destino, f)))
                Exit Sub
            Catch
            End Try
        End If
        EscalarFormulario(destino, f)
    End Sub

    ''' <summary>
    ''' Grids are handled first and skipped by the font pass, so they are scaled only once.
    ''' fuenteBase is taken before the form font changes, so EsFuenteAparte compares against the
    ''' original size. Errors are swallowed, but layout is always resumed and redone.
    ''' </summary>
    Private Shared Sub EscalarFormulario(ByVal frm As Form, ByVal f As Single)
        If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub
        Try
            frm.SuspendLayout()
            ApagarAutoEscala(frm)
            AjustarGrillas(frm, f)
            Dim fTexto As Single = FactorTipografia(f)
            Dim fuenteBase = frm.Font
            EscalarFuente(frm, fTexto, False)
            EscalarFuentesHijos(frm.Controls, fTexto, fuenteBase)
        Catch
        Finally
            Try : frm.ResumeLayout() : Catch : End Try
        End Try
        Reacomodar(frm)
    End Sub

    ''' <summary>
    ''' Walks the tree setting AutoScaleMode None on every container, so WinForms does not rescale
    ''' controls again when their fonts change.
    ''' </summary>
    Private Shared Sub ApagarAutoEscala(ByVal c As Control)
        Try
            If TypeOf c Is ContainerControl Then
                CType(c, ContainerControl).AutoScaleMode = AutoScaleMode.None
            End If
            For Each hijo As Control In c.Controls
                ApagarAutoEscala(hijo)
            Next
        Catch
        End Try
    End Sub

    Private Shared Sub Reacomodar(ByVal frm As Form)
        Try
            If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub
            frm.PerformLayout()
            frm.Invalidate(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reflection lets one routine handle controls, ToolStrip items and menus. An object with no
    ''' Font property throws, and that error is silently caught. With soloSiEsPropia, only a font
    ''' that was explicitly set is scaled, which avoids compounding an inherited size.
    ''' </summary>
    Private Shared Sub EscalarFuente(ByVal o As Object, ByVal f As Single, Optional ByVal soloSiEsPropia As Boolean = False)
        Try
            If soloSiEsPropia AndAlso Not TieneFuentePropia(o) Then Exit Sub
            Dim fuente = CType(o.GetType().GetProperty("Font").GetValue(o, Nothing), Font)
            If fuente Is Nothing Then Exit Sub
            o.GetType().GetProperty("Font").SetValue(o, Escalar(fuente, f), Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps family, style, unit and charset, changing only the size: 8.25 × 1.2 = 9.9.
    ''' </summary>
    Public Shared Function Escalar(ByVal fuente As Font, ByVal f As Single) As Font
        Return New Font(fuente.FontFamily, fuente.Size * f, fuente.Style, fuente.Unit, fuente.GdiCharSet, fuente.GdiVerticalFont)
    End Function

    Private Shared Function TieneFuentePropia(ByVal o As Object) As Boolean
        Try
            Dim propiedad = ComponentModel.TypeDescriptor.GetProperties(o)("Font")
            ' ShouldSerializeValue is true only when Font differs from its inherited or default
            ' value.
            Return propiedad IsNot Nothing AndAlso propiedad.ShouldSerializeValue(o)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Continue For on a DataGridView also skips its children. ToolStrips always get their own font
    ''' scaled, while their items are scaled only if their font is their own. Each shared shortcut
    ''' menu is recorded in a weak table so it is scaled only once.
    ''' </summary>
    Private Shared Sub EscalarFuentesHijos(ByVal lstCtrl As Control.ControlCollection, ByVal f As Single, ByVal base As Font)
        For Each c As Control In lstCtrl
            If TypeOf c Is DataGridView Then Continue For
            If Not TypeOf c Is ToolStrip AndAlso Not EsFuenteAparte(c, base) Then EscalarFuente(c, f, True)
            If TypeOf c Is ToolStrip Then
                EscalarFuente(c, f)
                EscalarItems(CType(c, ToolStrip).Items, f)
            End If
            ' A shortcut menu shared by several controls is scaled only the first time it is met.
            If c.ContextMenuStrip IsNot Nothing AndAlso Not MenusEscalados.TryGetValue(c.ContextMenuStrip, Nothing) Then
                MenusEscalados.Add(c.ContextMenuStrip, New Object())
                EscalarFuente(c.ContextMenuStrip, f)
                EscalarItems(c.ContextMenuStrip.Items, f)
            End If
            EscalarFuentesHijos(c.Controls, f, base)
        Next
    End Sub

    ''' <summary>
    ''' Returns false when sizes are missing or an error occurs, so the control is then scaled like
    ''' any other.
    ''' </summary>
    Private Shared Function EsFuenteAparte(ByVal c As Control, ByVal base As Font) As Boolean
        Try
            If base Is Nothing OrElse c.Font Is Nothing OrElse base.Size <= 0 Then Return False
            Return c.Font.Size >= base.Size * PROPORCION_FUENTE_APARTE
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub EscalarItems(ByVal items As ToolStripItemCollection, ByVal f As Single)
        For Each item As ToolStripItem In items
            EscalarFuente(item, f, True)
            If TypeOf item Is ToolStripDropDownItem Then EscalarItems(CType(item, ToolStripDropDownItem).DropDownItems, f)
        Next
    End Sub

    ''' <summary>
    ''' Depth-first, so grids nested in panels or tabs are found at any level.
    ''' </summary>
    Private Shared Sub AjustarGrillas(ByVal c As Control, ByVal f As Single)
        For Each hijo As Control In c.Controls
            If TypeOf hijo Is DataGridView Then AjustarGrilla(CType(hijo, DataGridView), f)
            AjustarGrillas(hijo, f)
        Next
    End Sub

    ''' <summary>
    ''' Every auto-size mode is switched off and remembered, so font and size changes do not trigger
    ''' resizing partway through. The Finally block restores them, letting auto-sized rows and
    ''' columns refit to the new fonts. The grid font gets the full factor f, not the typographic
    ''' one.
    ''' </summary>
    Private Shared Sub AjustarGrilla(ByVal dgv As DataGridView, ByVal f As Single)
        Dim modoColumnas = dgv.AutoSizeColumnsMode
        Dim modoFilas = dgv.AutoSizeRowsMode
        Dim modoDeCadaColumna As New Dictionary(Of DataGridViewColumn, DataGridViewAutoSizeColumnMode)()
        Try
            dgv.SuspendLayout()
            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            For Each col As DataGridViewColumn In dgv.Columns
                modoDeCadaColumna(col) = col.AutoSizeMode
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            Next
            dgv.Font = Escalar(dgv.Font, f)
            Dim heredada = dgv.Font
            ' A style with no font of its own inherits the already-scaled grid font, so only fonts
            ' set separately are scaled here.
            EscalarFuenteDeEstilo(dgv.DefaultCellStyle, f, heredada)
            EscalarFuenteDeEstilo(dgv.RowsDefaultCellStyle, f, heredada)
            EscalarFuenteDeEstilo(dgv.AlternatingRowsDefaultCellStyle, f, heredada)
            EscalarFuenteDeEstilo(dgv.RowHeadersDefaultCellStyle, f, heredada)
            AjustarEncabezados(dgv, f, modoColumnas, modoDeCadaColumna)
            ' Rows grow by f: a height of 22 at 1.5 becomes 33.
            If dgv.RowTemplate.Height > 0 Then dgv.RowTemplate.Height = CInt(dgv.RowTemplate.Height * f)
            For Each dr As DataGridViewRow In dgv.Rows
                dr.Height = CInt(dr.Height * f)
            Next
            If dgv.ColumnHeadersHeightSizeMode <> DataGridViewColumnHeadersHeightSizeMode.AutoSize Then dgv.ColumnHeadersHeight = CInt(dgv.ColumnHeadersHeight * f)
            ' fc comes from the font that cells actually use, the cell style's if set, otherwise
            ' the grid's.
            Dim fc = FactorColumnas(If(dgv.DefaultCellStyle IsNot Nothing AndAlso dgv.DefaultCellStyle.Font IsNot Nothing, dgv.DefaultCellStyle.Font, dgv.Font), f)
            For Each c As DataGridViewColumn In dgv.Columns
                EscalarFuenteDeEstilo(c.DefaultCellStyle, f, heredada)
                Dim modo As DataGridViewAutoSizeColumnMode = modoDeCadaColumna(c)
                ' Only columns with mode None or NotSet are widened here.
                If modo = DataGridViewAutoSizeColumnMode.None OrElse modo = DataGridViewAutoSizeColumnMode.NotSet Then
                    c.Width = CInt(Math.Ceiling(c.Width * fc))
                    If c.MinimumWidth > 0 Then c.MinimumWidth = CInt(Math.Ceiling(c.MinimumWidth * fc))
                End If
            Next
        Catch
        Finally
            Try
                For Each par In modoDeCadaColumna
                    ' Each column is restored on its own, so one failure does not stop the others.
                    Try : par.Key.AutoSizeMode = par.Value : Catch : End Try
                Next
                dgv.AutoSizeRowsMode = modoFilas
                dgv.AutoSizeColumnsMode = modoColumnas
                dgv.ResumeLayout()
            Catch
            End Try
        End Try
    End Sub

    Private Shared Sub AjustarEncabezados(ByVal dgv As DataGridView, ByVal f As Single,
                                          ByVal modoColumnas As DataGridViewAutoSizeColumnsMode,
                                          ByVal modoDeCadaColumna As Dictionary(Of DataGridViewColumn, DataGridViewAutoSizeColumnMode))
        ' The header style's design font is recovered first, then grown by the milder header
        ' factor. For example, grid 9 pt at f = 1.5 is 13.5 pt; an inherited header maps back to 9
        ' pt and becomes 12.6 pt.
        Dim fh As Single = FactorEncabezado(f)
        Dim hcs = dgv.ColumnHeadersDefaultCellStyle
        If hcs IsNot Nothing Then hcs.Font = Escalar(FuenteDeDiseño(hcs.Font, dgv.Font, f), fh)
        For Each c As DataGridViewColumn In dgv.Columns
            Try
                Dim st = c.HeaderCell.Style
                If st.Font IsNot Nothing AndAlso Not st.Font.Equals(dgv.Font) Then st.Font = Escalar(st.Font, fh)
                ' For columns that size themselves, wrapping is turned off so the column widens to
                ' fit the header on one line, unless the header text contains an explicit line
                ' break.
                If SeEnsanchaSola(modoDeCadaColumna(c), modoColumnas) AndAlso Not TieneSaltoDeLinea(c.HeaderText) Then
                    st.WrapMode = DataGridViewTriState.False
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Dividing by f undoes the grid font scaling that AjustarGrilla has just applied.
    ''' </summary>
    Private Shared Function FuenteDeDiseño(ByVal delEstilo As Font, ByVal deLaGrilla As Font, ByVal f As Single) As Font
        If delEstilo Is Nothing OrElse delEstilo.Equals(deLaGrilla) Then Return Escalar(deLaGrilla, 1 / f)
        Return delEstilo
    End Function

    ''' <summary>
    ''' NotSet takes its meaning from the grid-wide mode. Fill, None and any mode not listed do not
    ''' count as self-widening.
    ''' </summary>
    Private Shared Function SeEnsanchaSola(ByVal modoDeLaColumna As DataGridViewAutoSizeColumnMode,
                                           ByVal modoColumnas As DataGridViewAutoSizeColumnsMode) As Boolean
        Dim modoEfectivo As DataGridViewAutoSizeColumnMode = modoDeLaColumna
        If modoEfectivo = DataGridViewAutoSizeColumnMode.NotSet Then
            Select Case modoColumnas
                Case DataGridViewAutoSizeColumnsMode.AllCells : modoEfectivo = DataGridViewAutoSizeColumnMode.AllCells
                Case DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader : modoEfectivo = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
                Case DataGridViewAutoSizeColumnsMode.DisplayedCells : modoEfectivo = DataGridViewAutoSizeColumnMode.DisplayedCells
                Case DataGridViewAutoSizeColumnsMode.DisplayedCellsExceptHeader : modoEfectivo = DataGridViewAutoSizeColumnMode.DisplayedCellsExceptHeader
                Case DataGridViewAutoSizeColumnsMode.ColumnHeader : modoEfectivo = DataGridViewAutoSizeColumnMode.ColumnHeader
                Case Else : Return False
            End Select
        End If
        Select Case modoEfectivo
            Case DataGridViewAutoSizeColumnMode.ColumnHeader, DataGridViewAutoSizeColumnMode.AllCellsExceptHeader,
                 DataGridViewAutoSizeColumnMode.AllCells, DataGridViewAutoSizeColumnMode.DisplayedCellsExceptHeader,
                 DataGridViewAutoSizeColumnMode.DisplayedCells
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function FactorEncabezado(ByVal f As Single) As Single
        Return 1 + (f - 1) * FACTOR_ENCABEZADO
    End Function

    Private Shared Function TieneSaltoDeLinea(ByVal texto As String) As Boolean
        Return texto IsNot Nothing AndAlso (texto.Contains(vbLf) OrElse texto.Contains(vbCr))
    End Function

    ''' <summary>
    ''' Measures the sample text in the unscaled font (size / f) and in the scaled one, and never
    ''' returns less than f. If 200 px becomes 310 px at f = 1.5, fc is 1.55; if it becomes 290 px,
    ''' fc stays 1.5. Errors or a zero width give f.
    ''' </summary>
    Private Shared Function FactorColumnas(ByVal fuenteEscalada As Font, ByVal f As Single) As Single
        Try
            If fuenteEscalada Is Nothing Then Return f
            Dim fuenteOriginal As New Font(fuenteEscalada.FontFamily, fuenteEscalada.Size / f, fuenteEscalada.Style, fuenteEscalada.Unit)
            Dim anchoOriginal As Integer = TextRenderer.MeasureText(MUESTRA, fuenteOriginal).Width
            fuenteOriginal.Dispose()
            Dim anchoEscalado As Integer = TextRenderer.MeasureText(MUESTRA, fuenteEscalada).Width
            If anchoOriginal <= 0 Then Return f
            Return Math.Max(f, CSng(anchoEscalado) / CSng(anchoOriginal))
        Catch
            Return f
        End Try
    End Function

    Private Shared Sub EscalarFuenteDeEstilo(ByVal estilo As DataGridViewCellStyle, ByVal f As Single, ByVal heredada As Font)
        ' Reference comparison skips a style that holds the grid's own font object, which has
        ' already been scaled.
        If estilo IsNot Nothing AndAlso estilo.Font IsNot Nothing AndAlso Not Object.ReferenceEquals(estilo.Font, heredada) Then
            estilo.Font = Escalar(estilo.Font, f)
        End If
    End Sub
End Class
