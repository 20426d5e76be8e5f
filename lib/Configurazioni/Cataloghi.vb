Imports System.IO
Imports System.Xml

' Elenco delle collezioni (Cataloghi.xml nella cartella dati)
Public Class Cataloghi
    ''' <summary>
    ''' Must be set before use; it supplies PercorsoDati.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private ReadOnly Property NomeFile As String
        Get
            ' PercorsoDati ends with a separator, so the file sits directly in the data folder.
            Return ConfigurazioniSoftware.PercorsoDati & "Cataloghi.xml"
        End Get
    End Property

    Public Function Load() As List(Of CatalogoClass)
        Dim lista As New List(Of CatalogoClass)
        ' A missing file gives an empty list rather than an error.
        If Not File.Exists(NomeFile) Then Return lista
        Dim doc As New XmlDocument
        doc.Load(NomeFile)
        ' Only direct Catalogo children of the root are read. A missing attribute reads as "", so
        ' strings come out empty and flags come out False.
        For Each nodo As XmlElement In doc.DocumentElement.SelectNodes("Catalogo")
            lista.Add(New CatalogoClass With {
                .Codice = nodo.GetAttribute("Codice"),
                .Descrizione = nodo.GetAttribute("Descrizione"),
                .HasFoto = LeggiBool(nodo, "HasFoto"),
                .Sfondo = nodo.GetAttribute("Sfondo"),
                .ShowID = LeggiBool(nodo, "ShowID"),
                .RicercaFotoPerc = If(nodo.HasAttribute("RicercaFotoPerc"), CInt(nodo.GetAttribute("RicercaFotoPerc")), 100),
                .LastLayout = If(nodo.HasAttribute("LastLayout"), CType([Enum].Parse(GetType(GestioneArchiviLayout), nodo.GetAttribute("LastLayout")), GestioneArchiviLayout), GestioneArchiviLayout.Standard)})
        Next
        Return lista
    End Function

    ' Gli spazi diventano underscore (es. "Monete Antiche" -> "Monete_Antiche"), nel nome come nel codice
    Public Function GetCatalogo(nome As String) As CatalogoClass
        Dim codice As String = nome.Replace(" ", "_")
        ' The file is reloaded on every call. Codes are compared ignoring case.
        Return Load().FirstOrDefault(Function(c) String.Equals(c.Codice.Replace(" ", "_"), codice, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetPath(nome As String) As String
        Return ConfigurazioniSoftware.PercorsoFilesDB & nome & Path.DirectorySeparatorChar
    End Function

    ' Salva l'ultimo layout usato per il catalogo
    Public Sub Save(cat As CatalogoClass)
        Dim doc As New XmlDocument
        ' Needs an existing Cataloghi.xml. Every node with a matching code is updated, and only
        ' its LastLayout attribute changes.
        doc.Load(NomeFile)
        For Each nodo As XmlElement In doc.DocumentElement.SelectNodes("Catalogo")
            If String.Equals(nodo.GetAttribute("Codice"), cat.Codice, StringComparison.OrdinalIgnoreCase) Then
                nodo.SetAttribute("LastLayout", CInt(cat.LastLayout).ToString)
            End If
        Next
        doc.Save(NomeFile)
    End Sub

    Friend Shared Function LeggiBool(nodo As XmlElement, nome As String) As Boolean
        ' "True", " 1 " or "TRUE" give True. Anything else, including a missing attribute, gives
        ' False.
        Dim v As String = nodo.GetAttribute(nome).Trim.ToLower
        Return v = "true" OrElse v = "1"
    End Function
End Class

Public Class CatalogoClass
    Public Property Codice As String = String.Empty
    Public Property Descrizione As String = String.Empty
    Public Property HasFoto As Boolean
    Public Property Sfondo As String = String.Empty
    Public Property ShowID As Boolean
    Public Property RicercaFotoPerc As Integer = 100
    Public Property LastLayout As GestioneArchiviLayout = GestioneArchiviLayout.Standard

    Public ReadOnly Property DescrizioneCompleta As String
        Get
            ' For example, Descrizione "Monete" with Codice "M1" gives "Monete (M1)".
            Return String.Format("{0} ({1})", Descrizione, Codice)
        End Get
    End Property
End Class
