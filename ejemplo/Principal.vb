''' <summary>
''' Shows ClsEscala at work on one sample window holding a menu bar, a shortcut menu reached through
''' a text box, labels with fonts of their own and a grid. Main builds every control in code, ties
''' the scaling to the form's Load event and then hands control to the message loop until the form
''' closes.
''' </summary>
Module Principal

    ' Builds one form with the kinds of controls that ClsEscala treats, and scales it from its Load
    ' handler by the ESCALA VISUAL in parametros.txt beside the exe, as a program's own forms do.
    Sub Main()
        Application.EnableVisualStyles()
        Dim frm As New Form With {.Text = "Ejemplo de ClsEscala", .Size = New Size(520, 360), .Font = New Font(FontFamily.GenericSansSerif, 9)}

        Dim menu As New MenuStrip()
        Dim archivo As New ToolStripMenuItem("Archivo")
        archivo.DropDownItems.Add(New ToolStripMenuItem("Salir", Nothing, Sub() frm.Close()))
        menu.Items.Add(archivo)

        Dim titulo As New Label With {.Text = "Clientes", .Font = New Font(frm.Font.FontFamily, 14, FontStyle.Bold), .Location = New Point(12, 32), .AutoSize = True}
        Dim etiqueta As New Label With {.Text = "Buscar:", .Font = New Font(frm.Font.FontFamily, 10), .Location = New Point(12, 72), .AutoSize = True}

        Dim contextual As New ContextMenuStrip()
        contextual.Items.Add("Copiar")
        contextual.Items.Add("Pegar")
        Dim buscar As New TextBox With {.Location = New Point(90, 70), .Width = 200, .ContextMenuStrip = contextual}

        Dim grilla As New DataGridView With {.Location = New Point(12, 104), .Size = New Size(480, 200), .AllowUserToAddRows = False}
        grilla.Columns.Add("Codigo", "Código")
        grilla.Columns.Add("Nombre", "Nombre")
        grilla.Columns.Add("Ciudad", "Ciudad")
        grilla.Rows.Add("1", "Ana Pérez", "Rosario")
        grilla.Rows.Add("2", "Luis Gómez", "Córdoba")
        grilla.Rows.Add("3", "Marta Díaz", "Mendoza")
        ' The auto-size mode is set only after the rows exist, the order the tests keep for Mono,
        ' where setting it earlier makes adding rows throw.
        grilla.Columns("Nombre").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

        frm.Controls.AddRange({grilla, buscar, etiqueta, titulo, menu})
        frm.MainMenuStrip = menu
        ' Scaling from Load runs it before the form is first shown; on a form already open,
        ' ClsEscala defers the work to the message queue.
        AddHandler frm.Load, Sub() ClsEscala.Aplicar(frm)
        Application.Run(frm)
    End Sub
End Module
