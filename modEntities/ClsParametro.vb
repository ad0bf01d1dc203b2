Public Class ClsParametro

    ' The store is parametros.txt in the program's folder: one parameter a line, with the fields
    ' NOMBRE, VALOR, DESCRIPCION, ACCESO and GRUPO split by tabs.
    Private Shared ReadOnly Property Archivo As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "parametros.txt")
        End Get
    End Property

    Public Function GetValor(ByVal nombre As String, ByVal valorPorDefecto As String, ByVal descripcion As String,
                             ByVal acceso As ClsEnumerados.Acceso, ByVal grupo As String) As String
        If IO.File.Exists(Archivo) Then
            For Each linea As String In IO.File.ReadAllLines(Archivo)
                Dim campos = linea.Split(vbTab(0))
                If campos.Length > 1 AndAlso campos(0) = nombre Then Return campos(1)
            Next
        End If
        ' A parameter asked for the first time is registered with its default value, so the user
        ' can edit it later.
        IO.File.AppendAllText(Archivo, String.Join(vbTab, nombre, valorPorDefecto, descripcion, acceso.ToString, grupo) & vbCrLf)
        Return valorPorDefecto
    End Function
End Class

Public Module ModParametros

    Public parametro As New ClsParametro
End Module
