' Funzioni sulle stringhe
Public Class FormattaStringhe

    ' Gli ultimi n caratteri della stringa
    Public Function Stringa_Destra(s As String, n As Integer) As String
        Return Microsoft.VisualBasic.Right(s, n)
    End Function

End Class
