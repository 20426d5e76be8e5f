Imports System.IO

' Funzioni su file e cartelle, raggiunte tramite le proprietà File e Directory
Public Class GestioneFiles

    Public ReadOnly Property File As New FileClass
    Public ReadOnly Property Directory As New DirectoryClass

    Public Class FileClass

        ' False anche quando manca la cartella o il percorso non è valido
        Public Function TestaEsistenza(path As String) As Boolean
            If String.IsNullOrEmpty(path) Then Return False
            Try
                Return System.IO.File.Exists(path)
            Catch
                Return False
            End Try
        End Function

        ' Nessun errore se il file non c'è
        Public Sub Delete(path As String)
            If TestaEsistenza(path) Then System.IO.File.Delete(path)
        End Sub

        ' Sostituisce con "_" i caratteri non ammessi nei nomi di file (insieme di Windows) e toglie quelli di controllo
        Public Function GetValidName(name As String) As String
            If name Is Nothing Then Return String.Empty
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In name
                If AscW(c) < 32 Then
                    Continue For
                ElseIf "\/:*?""<>|".IndexOf(c) >= 0 Then
                    sb.Append("_"c)
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString.Trim
        End Function

    End Class

    Public Class DirectoryClass

        ' Crea anche le cartelle superiori; nessun errore se esiste già
        Public Sub Create(path As String)
            System.IO.Directory.CreateDirectory(path)
        End Sub

    End Class

End Class
