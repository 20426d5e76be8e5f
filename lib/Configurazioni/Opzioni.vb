Imports System.IO
Imports System.Xml

' Opzioni dell'utente, salvate in Opzioni.xml nella cartella dati
Public Class OpzioniSoftware
    ''' <summary>
    ''' Defaults apply when the file is missing or lacks an element, so a new user starts with
    ''' "ITALIANO" and empty paths.
    ''' </summary>
    Public Property LinguaUtente As String = "ITALIANO"
    Public Property FileSfondo As String = String.Empty
    Public Property LastImagePath As String = String.Empty
    Public Property HasDifferentPathForEachItem As Boolean
    Public Property ShowMessageOnSave As Boolean

    Private ReadOnly NomeFile As String

    ''' <summary>
    ''' The path is kept even when the file does not exist, so a later Save creates it there. Only
    ''' direct children of the root are read. Unknown element names are ignored, and when a name
    ''' repeats, the last one wins.
    ''' </summary>
    Public Sub New(nomeFile As String)
        Me.NomeFile = nomeFile
        If Not File.Exists(nomeFile) Then Exit Sub
        Dim doc As New XmlDocument
        doc.Load(nomeFile)
        For Each nodo As XmlElement In doc.DocumentElement.ChildNodes.OfType(Of XmlElement)
            Select Case nodo.Name
                Case "LinguaUtente" : LinguaUtente = nodo.InnerText.Trim
                Case "FileSfondo" : FileSfondo = nodo.InnerText.Trim
                Case "LastImagePath" : LastImagePath = nodo.InnerText.Trim
                ' A flag is True only for the text "true" in any case, which matches the lowercase
                ' text Save writes.
                Case "HasDifferentPathForEachItem" : HasDifferentPathForEachItem = nodo.InnerText.Trim.ToLower = "true"
                Case "ShowMessageOnSave" : ShowMessageOnSave = nodo.InnerText.Trim.ToLower = "true"
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The document is rebuilt from nothing and overwrites the file, so only these five elements
    ''' are kept.
    ''' </summary>
    Public Sub Save()
        Dim doc As New XmlDocument
        Dim radice As XmlElement = doc.AppendChild(doc.CreateElement("Opzioni"))
        Dim scrivi = Sub(nome As String, valore As String) radice.AppendChild(doc.CreateElement(nome)).InnerText = valore
        scrivi("LinguaUtente", LinguaUtente)
        scrivi("FileSfondo", FileSfondo)
        scrivi("LastImagePath", LastImagePath)
        scrivi("HasDifferentPathForEachItem", HasDifferentPathForEachItem.ToString.ToLower)
        scrivi("ShowMessageOnSave", ShowMessageOnSave.ToString.ToLower)
        doc.Save(NomeFile)
    End Sub
End Class
