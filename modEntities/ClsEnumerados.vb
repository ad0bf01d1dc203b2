''' <summary>
''' Holds the access levels written with each stored parameter.
''' </summary>
Public Class ClsEnumerados

    Public Enum Acceso
        SUPERUSUARIO
    End Enum
End Class
