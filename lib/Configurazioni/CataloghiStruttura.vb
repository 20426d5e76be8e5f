Imports System.IO
Imports System.Xml

' Struttura dei campi di un catalogo (Strutture\<Codice>.xml) e impostazioni delle griglie
Public Class CataloghiStruttura
    ''' <summary>
    ''' Must be set before use; it supplies PercorsoDati.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private Function Cartella() As String
        ' Gives "<dati>\Strutture\". Structure files and settings files share this folder.
        Return ConfigurazioniSoftware.PercorsoDati & "Strutture" & Path.DirectorySeparatorChar
    End Function

    ' I sottocampi di una Tabella indicano il campo padre nell'attributo Padre
    Public Function Load(codiceCatalogo As String) As List(Of CampoClass)
        Dim lista As New List(Of CampoClass)
        Dim nomeFile As String = Cartella() & codiceCatalogo & ".xml"
        ' A missing structure file gives an empty list, so the archive gets only the Codice column
        ' plus any Foto columns.
        If Not File.Exists(nomeFile) Then Return lista
        Dim doc As New XmlDocument
        doc.Load(nomeFile)
        Dim sottocampi As New List(Of KeyValuePair(Of Integer, CampoClass))
        For Each nodo As XmlElement In doc.DocumentElement.SelectNodes("Campo")
            Dim campo As New CampoClass With {
                .Codice = CInt(nodo.GetAttribute("Codice")),
                .Descrizione = nodo.GetAttribute("Descrizione"),
                .Tipo = CType([Enum].Parse(GetType(CampiStandard), nodo.GetAttribute("Tipo")), CampiStandard),
                .Ordine = Intero(nodo, "Ordine")}
            With campo.DefinizioneCampo
                ' A missing or zero value becomes 1.
                .RigheMax = Math.Max(1, Intero(nodo, "RigheMax"))
                .CaratteriMax = Intero(nodo, "CaratteriMax")
                ' Invariant culture means "12.5" always reads as 12.5, whatever the user's locale.
                .ValoreMax = If(nodo.HasAttribute("ValoreMax"), Double.Parse(nodo.GetAttribute("ValoreMax"), Globalization.CultureInfo.InvariantCulture), 0)
                .DecimaliMax = Intero(nodo, "DecimaliMax")
                Dim valori As String = nodo.GetAttribute("PossibiliValori")
                ' "A; B ;C" gives A, B and C. An empty or missing attribute leaves PossibiliValori
                ' as Nothing.
                If valori.Length > 0 Then .PossibiliValori = valori.Split(";"c).Select(Function(v) v.Trim).ToList
                .HasNoDigit = Cataloghi.LeggiBool(nodo, "HasNoDigit")
                .HasNoDuplicati = Cataloghi.LeggiBool(nodo, "HasNoDuplicati")
                .WebCampo = nodo.GetAttribute("WebCampo")
            End With
            ' Sub-fields are held back until all top-level fields are read, so a parent may appear
            ' after its children in the file.
            If nodo.HasAttribute("Padre") Then
                sottocampi.Add(New KeyValuePair(Of Integer, CampoClass)(CInt(nodo.GetAttribute("Padre")), campo))
            Else
                lista.Add(campo)
            End If
        Next
        For Each sc In sottocampi
            ' Only top-level fields are searched, so nesting is one level deep. First throws if no
            ' field has the parent code.
            lista.First(Function(c) c.Codice = sc.Key).CampiTabella.Add(sc.Value)
        Next
        Return lista
    End Function

    Private Shared Function Intero(nodo As XmlElement, nome As String) As Integer
        ' A missing attribute gives 0. A non-numeric value makes CInt throw.
        Return If(nodo.HasAttribute(nome), CInt(nodo.GetAttribute(nome)), 0)
    End Function

    ' File delle impostazioni accanto alla struttura: <Codice>.<chiave>.xml
    Private Function FileSettings(codiceCatalogo As String, key As String) As String
        Dim chiave As String = key
        ' Invalid file-name characters, "#" and space all become "_". For example, key "Griglia
        ' #1" gives "<Codice>.Griglia__1.xml".
        For Each c As Char In Path.GetInvalidFileNameChars.Concat({"#"c, " "c})
            chiave = chiave.Replace(c, "_"c)
        Next
        Return String.Format("{0}{1}.{2}.xml", Cartella(), codiceCatalogo, chiave)
    End Function

    Public Function LoadSettings(codiceCatalogo As String, key As String) As DataTable
        ' The returned table always has the Colonna and Valore columns, even when no file exists.
        Dim dt As New DataTable("Settings")
        dt.Columns.Add("Colonna", GetType(String))
        dt.Columns.Add("Valore", GetType(Integer))
        Dim nomeFile As String = FileSettings(codiceCatalogo, key)
        If File.Exists(nomeFile) Then
            Dim letto As New DataTable
            letto.ReadXml(nomeFile)
            For Each r As DataRow In letto.Rows
                ' Values are re-typed here, with CInt on Valore, so a file whose schema differs
                ' still yields Integer values.
                dt.Rows.Add(r("Colonna").ToString, CInt(r("Valore")))
            Next
        End If
        Return dt
    End Function

    Public Sub SaveSettings(codiceCatalogo As String, key As String, dt As DataTable)
        Directory.CreateDirectory(Cartella())
        ' Any table with compatible columns can be passed. The copy is renamed so the written file
        ' is always named Settings.
        Dim copia As DataTable = dt.Copy
        copia.TableName = "Settings"
        copia.WriteXml(FileSettings(codiceCatalogo, key), XmlWriteMode.WriteSchema)
    End Sub
End Class

Public Class CampoClass
    Public Property Codice As Integer
    Public Property Descrizione As String = String.Empty
    Public Property Tipo As CampiStandard
    Public Property Ordine As Integer
    Public Property CampiTabella As New List(Of CampoClass)
    Public Property DefinizioneCampo As New DefinizioneCampoClass
End Class

' Limiti e opzioni di un campo
Public Class DefinizioneCampoClass
    Public Property RigheMax As Integer = 1
    Public Property CaratteriMax As Integer
    Public Property ValoreMax As Double
    Public Property DecimaliMax As Integer
    Public Property PossibiliValori As List(Of String)
    Public Property HasNoDigit As Boolean
    Public Property HasNoDuplicati As Boolean
    Public Property WebCampo As String = String.Empty
End Class
