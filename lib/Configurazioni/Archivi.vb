Imports System.IO

' Archivio dei record di una collezione: tabelle Archivio_<n>.xml, liste valori e foto aggiuntive
Public Class Archivi
    ''' <summary>
    ''' Must be assigned before any other member is used, because it supplies PercorsoFilesDB,
    ''' RecordMAX and CurrentOptions.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Every row of every Archivio_&lt;n&gt;.xml file in one table with no primary key.
    ''' GeneraArchivioCompleto rebuilds it each time.
    ''' </summary>
    Public Property dtGestioneGlobale As New DataTable("Archivio")
    ''' <summary>
    ''' The key is the n of Archivio_&lt;n&gt;.xml and the value is that file's table. SaveTable
    ''' finds the key by comparing table references.
    ''' </summary>
    Public Property Gestione_List As New Dictionary(Of Integer, DataTable)
    ''' <summary>
    ''' The key is the file name without extension in the Valori folder. Keys containing "@" also
    ''' carry an Integer Utilizzi column.
    ''' </summary>
    Public Property Valori_List As New Dictionary(Of String, DataTable)
    ''' <summary>
    ''' The additional photos of the current record. FotoLoadTable replaces it with a new table and
    ''' FotoSaveTable writes it.
    ''' </summary>
    Public Property dtFoto As DataTable = NuovaTabellaFoto()
    Public Property IsSaving As Boolean

    ' Colonne solo in memoria, mai salvate
    Private Shared ReadOnly ColonneMemoria As String() = {"Foto_Image", "Foto_Image2", "IsGood"}
    ''' <summary>
    ''' The schema built by GeneraStrutturaTabella. nomeStruttura records which archive it was built
    ''' for, so GeneraArchivioCompleto can reuse it.
    ''' </summary>
    Private dtStruttura As DataTable
    Private nomeStruttura As String

    ''' <summary>
    ''' PercorsoFilesDB already ends with a separator, so the result is
    ''' "&lt;Archivi&gt;\&lt;nomeArchivio&gt;\", with the name used exactly as given.
    ''' </summary>
    Private Function Cartella(nomeArchivio As String) As String
        Return ConfigurazioniSoftware.PercorsoFilesDB & nomeArchivio & Path.DirectorySeparatorChar
    End Function

    Private Shared Function NuovaTabellaFoto() As DataTable
        Dim dt As New DataTable("Foto")
        dt.Columns.Add("Ordine", GetType(Integer))
        dt.Columns.Add("Nome", GetType(String))
        Return dt
    End Function

    ' Costruisce lo schema del record dalla struttura e aggiunge ai file esistenti le colonne nuove
    Public Sub GeneraStrutturaTabella(nomeArchivio As String)
        ' The name must match a catalog in Cataloghi.xml. Otherwise GetCatalogo returns Nothing
        ' and catalogo.Codice cannot be read.
        Dim catalogo As CatalogoClass = New Cataloghi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.GetCatalogo(nomeArchivio)
        Dim campi As List(Of CampoClass) = New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.Load(catalogo.Codice)
        dtStruttura = New DataTable("Archivio")
        dtStruttura.Columns.Add("Codice", GetType(Double))
        For Each campo As CampoClass In campi
            ' The column name is "C" followed by the field code, for example field 4 gives "C4".
            ' Field types not listed below get no column, and Tabella sub-fields never reach this
            ' loop because Load nests them in CampiTabella.
            Dim nome As String = "C" & campo.Codice
            Select Case campo.Tipo
                Case CampiStandard.Numero_Codice
                    dtStruttura.Columns.Add(nome, GetType(Double))
                Case CampiStandard.Data_Codice
                    dtStruttura.Columns.Add(nome, GetType(Date))
                Case CampiStandard.Check_Codice
                    dtStruttura.Columns.Add(nome, GetType(Boolean))
                Case CampiStandard.Testo_Codice, CampiStandard.Combo_Codice, CampiStandard.ComboDropDown_Codice, CampiStandard.Link_Codice
                    dtStruttura.Columns.Add(nome, GetType(String))
                Case CampiStandard.File_Codice
                    dtStruttura.Columns.Add(nome, GetType(String))
                    ' When the option is on, each file field gets a companion "<name>_Path"
                    ' column, for example "C4_Path".
                    If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then dtStruttura.Columns.Add(nome & "_Path", GetType(String))
            End Select
        Next
        If catalogo.HasFoto Then
            dtStruttura.Columns.Add("Foto", GetType(String))
            dtStruttura.Columns.Add("Foto2", GetType(String))
            If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then dtStruttura.Columns.Add("Foto_Path", GetType(String))
        End If
        ' nomeStruttura is set before the folder check, so the schema stays cached even when the
        ' archive has no folder yet.
        dtStruttura.PrimaryKey = {dtStruttura.Columns("Codice")}
        nomeStruttura = nomeArchivio

        If Not Directory.Exists(Cartella(nomeArchivio)) Then Exit Sub
        ' Existing files are upgraded in place. Missing columns are added and the file is
        ' rewritten only if something changed; columns are never removed or retyped.
        For Each nomeFile As String In Directory.GetFiles(Cartella(nomeArchivio), "Archivio_*.xml")
            Dim dt As New DataTable
            dt.ReadXml(nomeFile)
            If AggiungiColonne(dt) Then dt.WriteXml(nomeFile, XmlWriteMode.WriteSchema)
        Next
    End Sub

    ' Aggiunge le colonne della struttura mancanti nella tabella
    Private Function AggiungiColonne(dt As DataTable) As Boolean
        Dim aggiunte As Boolean = False
        For Each col As DataColumn In dtStruttura.Columns
            If Not dt.Columns.Contains(col.ColumnName) Then
                dt.Columns.Add(col.ColumnName, col.DataType)
                aggiunte = True
            End If
        Next
        Return aggiunte
    End Function

    ' Carica tutte le tabelle dell'archivio, la tabella globale e le liste valori
    Public Sub GeneraArchivioCompleto(nomeArchivio As String)
        ' The structure is rebuilt only when it is missing, after CloseAll, or when it belongs to
        ' another archive.
        If dtStruttura Is Nothing OrElse nomeStruttura <> nomeArchivio Then GeneraStrutturaTabella(nomeArchivio)
        Gestione_List = New Dictionary(Of Integer, DataTable)
        Valori_List = New Dictionary(Of String, DataTable)
        ' Clone copies the columns without rows. Dropping the key lets rows whose Codice repeats
        ' across files all be imported.
        dtGestioneGlobale = dtStruttura.Clone
        dtGestioneGlobale.PrimaryKey = Nothing
        Dim cartellaArchivio As String = Cartella(nomeArchivio)
        If Directory.Exists(cartellaArchivio) Then
            ' "Archivio_" is 9 characters, so Substring(9) of "Archivio_12" is "12". A suffix that
            ' is not a number makes CInt throw. Sorting by the number puts Archivio_2 before
            ' Archivio_10.
            Dim files = Directory.GetFiles(cartellaArchivio, "Archivio_*.xml").Select(Function(f) New With {.Nome = f, .Chiave = CInt(Path.GetFileNameWithoutExtension(f).Substring(9))}).OrderBy(Function(f) f.Chiave)
            For Each f In files
                Dim dt As New DataTable
                dt.ReadXml(f.Nome)
                ' Columns added here stay in memory only. GeneraStrutturaTabella has already
                ' written the upgrade to disk.
                AggiungiColonne(dt)
                dt.PrimaryKey = {dt.Columns("Codice")}
                ' Loaded rows become Unchanged, so later edits show up as Modified, Added or
                ' Deleted.
                dt.AcceptChanges()
                ' Files such as Archivio_2 and Archivio_02 map to the same key, and Add would
                ' throw on the second one.
                Gestione_List.Add(f.Chiave, dt)
                For Each r As DataRow In dt.Rows
                    dtGestioneGlobale.ImportRow(r)
                Next
            Next
        End If
        dtGestioneGlobale.AcceptChanges()

        Dim cartellaValori As String = cartellaArchivio & "Valori" & Path.DirectorySeparatorChar
        If Directory.Exists(cartellaValori) Then
            For Each nomeFile As String In Directory.GetFiles(cartellaValori, "*.xml")
                Dim key As String = Path.GetFileNameWithoutExtension(nomeFile)
                Dim letto As New DataTable
                letto.ReadXml(nomeFile)
                ' Le righe restano in stato Added: un Delete le toglie subito dalla tabella
                Dim dt As DataTable = NuovaTabellaValori(key)
                For Each r As DataRow In letto.Rows
                    Dim nuova As DataRow = dt.Rows.Add()
                    nuova("Valore") = r("Valore")
                    ' Utilizzi exists only for "@" keys. A file without the column, or a DBNull
                    ' value, gives 0.
                    If key.Contains("@") Then nuova("Utilizzi") = If(letto.Columns.Contains("Utilizzi") AndAlso Not IsDBNull(r("Utilizzi")), r("Utilizzi"), 0)
                Next
                Valori_List.Add(key, dt)
            Next
        End If
    End Sub

    Private Shared Function NuovaTabellaValori(key As String) As DataTable
        Dim dt As New DataTable("Valori")
        dt.Columns.Add("Valore", GetType(String))
        If key.Contains("@") Then dt.Columns.Add("Utilizzi", GetType(Integer))
        Return dt
    End Function

    ' Salva la tabella in Archivio_<n>.xml, senza le colonne solo in memoria
    Public Sub SaveTable(nomeArchivio As String, dt As DataTable)
        ' FirstOrDefault returns a pair with Key 0 when dt is not one of the loaded tables.
        Dim chiave As Integer = Gestione_List.FirstOrDefault(Function(kv) kv.Value Is dt).Key
        ' The file number is derived from the first row's code. With RecordMAX 500, code 1234
        ' gives 1234/500 = 2.468, rounded up to 3, so Archivio_3.xml. Code 500 gives 1 and code
        ' 501 gives 2. An empty table that is not in the list keeps 0.
        If chiave = 0 AndAlso dt.Rows.Count > 0 Then chiave = CInt(Math.Ceiling(CDbl(dt.Rows(0)("Codice")) / ConfigurazioniSoftware.RecordMAX))
        ' Working on a copy keeps the memory-only columns in the table the caller still uses.
        Dim copia As DataTable = dt.Copy
        copia.TableName = "Archivio"
        For Each nome As String In ColonneMemoria
            If copia.Columns.Contains(nome) Then copia.Columns.Remove(nome)
        Next
        Directory.CreateDirectory(Cartella(nomeArchivio))
        ' Writing the schema lets ReadXml restore the column types when the file is loaded again.
        copia.WriteXml(String.Format("{0}Archivio_{1}.xml", Cartella(nomeArchivio), chiave), XmlWriteMode.WriteSchema)
    End Sub

    Public Sub SaveValoriTable(nomeArchivio As String, key As String)
        Dim cartellaValori As String = Cartella(nomeArchivio) & "Valori" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(cartellaValori)
        ' Throws if key is not in Valori_List. Loaded rows stay Added, so deleted values are
        ' already gone from the table and from the file.
        Dim copia As DataTable = Valori_List(key).Copy
        copia.TableName = "Valori"
        copia.WriteXml(cartellaValori & key & ".xml", XmlWriteMode.WriteSchema)
    End Sub

    ' Elenco delle foto aggiuntive del record: Foto\Foto_<codice>.xml
    Private Function FileFoto(nomeArchivio As String, codice As String) As String
        ' The code is trimmed, so "12 " gives "Foto_12.xml".
        Return String.Format("{0}Foto{1}Foto_{2}.xml", Cartella(nomeArchivio), Path.DirectorySeparatorChar, codice.Trim)
    End Function

    Public Sub FotoLoadTable(nomeArchivio As String, codice As String)
        dtFoto = NuovaTabellaFoto()
        ' An empty code or a missing file leaves dtFoto as a new empty table.
        If codice.Trim.Length = 0 OrElse Not File.Exists(FileFoto(nomeArchivio, codice)) Then Exit Sub
        Dim letto As New DataTable
        letto.ReadXml(FileFoto(nomeArchivio, codice))
        ' Sorting by Ordine puts the rows in dtFoto in that order, whatever order the file has.
        For Each r As DataRow In letto.Select(String.Empty, "Ordine")
            dtFoto.Rows.Add(CInt(r("Ordine")), r("Nome").ToString)
        Next
        dtFoto.AcceptChanges()
    End Sub

    Public Sub FotoSaveTable(nomeArchivio As String, codice As String)
        Dim nomeFile As String = FileFoto(nomeArchivio, codice)
        ' Select() skips deleted rows, so a table whose rows were all deleted counts as empty and
        ' its file is removed.
        If dtFoto Is Nothing OrElse dtFoto.Select().Length = 0 Then
            If File.Exists(nomeFile) Then File.Delete(nomeFile)
            Exit Sub
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(nomeFile))
        Dim copia As DataTable = dtFoto.Copy
        copia.TableName = "Foto"
        copia.WriteXml(nomeFile, XmlWriteMode.WriteSchema)
    End Sub

    ' Codice più alto presente, 0 se la tabella è vuota
    Public Function GetLastCode(dt As DataTable) As Integer
        ' MAX over no rows gives DBNull, which becomes 0.
        Dim massimo As Object = dt.Compute("MAX(Codice)", String.Empty)
        Return If(IsDBNull(massimo), 0, CInt(massimo))
    End Function

    ' Rilascia l'archivio aperto
    Public Sub CloseAll()
        ' The dictionaries are emptied in place, so any other code holding them sees them empty.
        ' Clearing dtStruttura forces GeneraArchivioCompleto to rebuild the schema.
        Gestione_List.Clear()
        Valori_List.Clear()
        dtGestioneGlobale = New DataTable("Archivio")
        dtFoto = NuovaTabellaFoto()
        dtStruttura = Nothing
    End Sub
End Class
