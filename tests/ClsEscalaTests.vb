''' <summary>
''' Exercises ClsEscala with xUnit: reading the scale parameter from parametros.txt, parsing it, and
''' applying it to forms, nested controls, menus, grids and single fonts. The factor is cached, so
''' the constructor deletes the store and refreshes the cache before each test, and Dispose clears
''' any file or folder left behind and refreshes again, keeping one test's factor out of the next.
''' Tests that pass a factor to Aplicar skip the store; the others write it through GuardarEscala.
''' </summary>
Public Class ClsEscalaTests
    Implements IDisposable

    ' The parameter store that ClsEscala.Factor reads, beside the test assembly.
    Private Shared ReadOnly Archivo As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "parametros.txt")

    ''' <summary>
    ''' With the file gone, the first read of Factor registers the default, which the first test
    ''' checks; the refresh drops a factor cached by an earlier test.
    ''' </summary>
    Public Sub New()
        If IO.File.Exists(Archivo) Then IO.File.Delete(Archivo)
        ClsEscala.RefrescarFactor()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The failure test leaves a folder named like the store, so the folder is removed before
        ' the file check.
        If IO.Directory.Exists(Archivo) Then IO.Directory.Delete(Archivo)
        If IO.File.Exists(Archivo) Then IO.File.Delete(Archivo)
        ClsEscala.RefrescarFactor()
    End Sub

    ''' <summary>
    ''' The first line is another parameter, so the lookup must skip a non-matching name before it
    ''' finds the scale; fields follow the tab-separated order ClsParametro reads and writes.
    ''' </summary>
    Private Shared Sub GuardarEscala(ByVal valor As String)
        IO.File.WriteAllLines(Archivo, {String.Join(vbTab, "OTRO", "3", "", "SUPERUSUARIO", "OTROS"),
                                        String.Join(vbTab, ClsEscala.NOMBRE_PARAMETRO, valor, "", "SUPERUSUARIO", "VISUALIZACION")})
    End Sub

    Private Shared Function Fuente(ByVal tamaño As Single) As Font
        Return New Font(FontFamily.GenericSansSerif, tamaño)
    End Function

    <Fact>
    Public Sub FactorRegistraElParametroYRefrescarFactorLeeElValorEditado()
        ' With no store, Factor falls back to 1 and the lookup appends the parameter with its
        ' default, making it the file's first line.
        Assert.Equal(1.0F, ClsEscala.Factor)
        Dim campos = IO.File.ReadAllLines(Archivo)(0).Split(vbTab(0))
        Assert.Equal({ClsEscala.NOMBRE_PARAMETRO, "1"}, campos.Take(2))
        Assert.StartsWith("Ampliación general", campos(2))
        Assert.Equal({"SUPERUSUARIO", "VISUALIZACION"}, campos.Skip(3))

        ' Editing the file leaves Factor at 1 until RefrescarFactor rereads it and gets 1.5.
        GuardarEscala("1,5")
        Assert.Equal(1.0F, ClsEscala.Factor)
        ClsEscala.RefrescarFactor()
        Assert.Equal(1.5F, ClsEscala.Factor)
    End Sub

    <Fact>
    Public Sub FactorEsUnoCuandoLaLecturaFalla()
        GuardarEscala("1.5")
        ' Nothing is cached after the constructor's refresh, so this first read takes 1.5 from the
        ' file; a period works as well as a comma.
        Assert.Equal(1.5F, ClsEscala.Factor)
        ' A folder where the file should be makes the store throw.
        IO.File.Delete(Archivo)
        IO.Directory.CreateDirectory(Archivo)
        ' File.Exists is false for a folder, so the store tries to append to it and throws; the
        ' refresh must catch that and fall back to 1.
        ClsEscala.RefrescarFactor()
        Assert.Equal(1.0F, ClsEscala.Factor)
    End Sub

    <Fact>
    Public Sub ParsearFactor()
        ' Comma and period both serve as the decimal mark and spaces are trimmed; missing, blank
        ' or non-numeric text gives 1, a factor as small as 1.005 counts as 1, and 3 is capped at
        ' 2.
        Assert.Equal(1.15F, ClsEscala.ParsearFactor("1,15"))
        Assert.Equal(1.15F, ClsEscala.ParsearFactor(" 1.15 "))
        Assert.Equal(1.0F, ClsEscala.ParsearFactor(Nothing))
        Assert.Equal(1.0F, ClsEscala.ParsearFactor("  "))
        Assert.Equal(1.0F, ClsEscala.ParsearFactor("grande"))
        Assert.Equal(1.0F, ClsEscala.ParsearFactor("1.005"))
        Assert.Equal(2.0F, ClsEscala.ParsearFactor("3"))
    End Sub

    <Fact>
    Public Sub AplicarUsaLaEscalaConfigurada()
        GuardarEscala("1,5")
        Dim frm As New Form With {.Font = Fuente(10)}
        ClsEscala.Aplicar(frm)
        ' A 10-point form under the stored 1.5 is expected at 12 points, not 15, so the form's own
        ' font grows by less than the factor.
        Assert.Equal(12.0F, frm.Font.Size, 2)
    End Sub

    <Fact>
    Public Sub AplicarEscalaElFormularioYApagaLaAutoEscala()
        Dim frm As New Form With {.Font = Fuente(10), .AutoScaleMode = AutoScaleMode.Font}
        Dim hijo As New UserControl With {.AutoScaleMode = AutoScaleMode.Font}
        frm.Controls.Add(hijo)
        ClsEscala.Aplicar(frm, 1.5F)
        Assert.Equal(12.0F, frm.Font.Size, 2)
        ' Both the form and the nested user control are expected to have automatic scaling
        ' switched off.
        Assert.Equal(AutoScaleMode.None, frm.AutoScaleMode)
        Assert.Equal(AutoScaleMode.None, hijo.AutoScaleMode)
    End Sub

    <Fact>
    Public Sub AplicarIgnoraFactoresBajosYSegundasLlamadasYLimitaADos()
        Dim frm As New Form With {.Font = Fuente(10)}
        ' 1.005 leaves 10 points; 3 is capped and gives 14; a later call with 1.5 changes nothing
        ' because the form was already scaled; a Nothing form must not throw.
        ClsEscala.Aplicar(frm, 1.005F)
        Assert.Equal(10.0F, frm.Font.Size, 2)
        ClsEscala.Aplicar(frm, 3.0F)
        Assert.Equal(14.0F, frm.Font.Size, 2)
        ClsEscala.Aplicar(frm, 1.5F)
        Assert.Equal(14.0F, frm.Font.Size, 2)
        ClsEscala.Aplicar(Nothing, 1.5F)
    End Sub

    <Fact>
    Public Sub AplicarEscalaLasFuentesPropiasYRespetaLasGrandes()
        Dim frm As New Form With {.Font = Fuente(10)}
        Dim panel As New Panel()
        Dim propia As New Label With {.Font = Fuente(11)}
        Dim titulo As New Label With {.Font = Fuente(15)}
        panel.Controls.Add(propia)
        frm.Controls.AddRange({panel, titulo})
        ClsEscala.Aplicar(frm, 1.5F)
        ' An 11-point label inside a panel goes to 13.2 (11 × 1.2), while a 15-point label keeps
        ' its size.
        Assert.Equal(13.2F, propia.Font.Size, 2)
        Assert.Equal(15.0F, titulo.Font.Size, 2)
    End Sub

    <Fact>
    Public Sub AplicarEscalaMenusYMenusContextualesUnaVez()
        Dim frm As New Form With {.Font = Fuente(9)}
        Dim menu As New MenuStrip With {.Font = Fuente(10)}
        Dim archivo As New ToolStripMenuItem("Archivo") With {.Font = Fuente(11)}
        Dim salir As New ToolStripMenuItem("Salir") With {.Font = Fuente(11)}
        archivo.DropDownItems.Add(salir)
        menu.Items.Add(archivo)
        Dim contextual As New ContextMenuStrip With {.Font = Fuente(10)}
        Dim copiar As New ToolStripMenuItem("Copiar") With {.Font = Fuente(11)}
        contextual.Items.Add(copiar)
        ' One shortcut menu shared by two controls is scaled once.
        Dim texto As New TextBox With {.ContextMenuStrip = contextual}
        Dim otroTexto As New TextBox With {.ContextMenuStrip = contextual}
        frm.Controls.AddRange({menu, texto, otroTexto})
        ClsEscala.Aplicar(frm, 1.5F)
        ' The 10-point strip goes to 12 and the 11-point items, nested drop-down included, to
        ' 13.2; the shared shortcut menu gets the same sizes, so it was scaled once, not once per
        ' text box.
        Assert.Equal(12.0F, menu.Font.Size, 2)
        Assert.Equal(13.2F, archivo.Font.Size, 2)
        Assert.Equal(13.2F, salir.Font.Size, 2)
        Assert.Equal(12.0F, contextual.Font.Size, 2)
        Assert.Equal(13.2F, copiar.Font.Size, 2)
    End Sub

    <Fact>
    Public Sub AplicarAjustaLasGrillas()
        Dim frm As New Form With {.Font = Fuente(9)}
        Dim dgv As New DataGridView With {.Font = Fuente(10)}
        dgv.AlternatingRowsDefaultCellStyle.Font = Fuente(11)
        ' A header style with no font of its own takes the grid's design font.
        dgv.ColumnHeadersDefaultCellStyle.Font = Nothing
        Dim fija As New DataGridViewTextBoxColumn With {.HeaderText = "Código", .Width = 100}
        Dim automatica As New DataGridViewTextBoxColumn With {.HeaderText = "Nombre"}
        Dim conSalto As New DataGridViewTextBoxColumn With {.HeaderText = "Fecha" & vbLf & "de alta"}
        dgv.Columns.AddRange(fija, automatica, conSalto)
        dgv.Rows.Add("1", "Uno", "")
        ' Under Mono, auto-sized columns are set after the rows, or adding them throws.
        automatica.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        conSalto.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        frm.Controls.Add(dgv)
        ' Heights are read before Aplicar so the expected values can be derived: row, row template
        ' and header height each times 1.5, rounded by CInt.
        Dim altoFila = dgv.Rows(0).Height
        Dim altoPlantilla = dgv.RowTemplate.Height
        Dim altoEncabezado = dgv.ColumnHeadersHeight
        ClsEscala.Aplicar(frm, 1.5F)
        ' Grid fonts take the full factor (10 → 15, 11 → 16.5), unlike the form's own font; the
        ' header style without a font ends at 14.
        Assert.Equal(15.0F, dgv.Font.Size, 2)
        Assert.Equal(16.5F, dgv.AlternatingRowsDefaultCellStyle.Font.Size, 2)
        Assert.Equal(14.0F, dgv.ColumnHeadersDefaultCellStyle.Font.Size, 2)
        Assert.Equal(CInt(altoFila * 1.5F), dgv.Rows(0).Height)
        Assert.Equal(CInt(altoPlantilla * 1.5F), dgv.RowTemplate.Height)
        Assert.Equal(CInt(altoEncabezado * 1.5F), dgv.ColumnHeadersHeight)
        ' The fixed 100-pixel column must widen to between 150 and 300; a header without a line
        ' break gets wrap mode False while the one with a line feed keeps wrapping, and
        ' auto-sizing stays AllCells.
        Assert.InRange(fija.Width, 150, 300)
        Assert.Equal(DataGridViewTriState.False, automatica.HeaderCell.Style.WrapMode)
        Assert.NotEqual(DataGridViewTriState.False, conSalto.HeaderCell.Style.WrapMode)
        Assert.Equal(DataGridViewAutoSizeColumnMode.AllCells, automatica.AutoSizeMode)
    End Sub

    <Fact>
    Public Sub AplicarEncolaElEscaladoCuandoElFormularioYaEstaAbierto()
        Using frm As New Form With {.Font = Fuente(10)}
            frm.Show()
            ClsEscala.Aplicar(frm, 1.5F)
            ' On a form already shown the size is unchanged right after the call and becomes 12
            ' only once DoEvents processes pending messages.
            Assert.Equal(10.0F, frm.Font.Size, 2)
            Application.DoEvents()
            Assert.Equal(12.0F, frm.Font.Size, 2)
        End Using
    End Sub

    <Fact>
    Public Sub EscalarDevuelveUnaFuenteNueva()
        Dim original As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold, GraphicsUnit.Pixel)
        ' Only the size is multiplied; family, style and unit are kept, so a 10-pixel bold font
        ' becomes a 15-pixel bold font.
        Dim escalada = ClsEscala.Escalar(original, 1.5F)
        Assert.Equal(15.0F, escalada.Size, 2)
        Assert.Equal(original.FontFamily, escalada.FontFamily)
        Assert.Equal(FontStyle.Bold, escalada.Style)
        Assert.Equal(GraphicsUnit.Pixel, escalada.Unit)
    End Sub
End Class
