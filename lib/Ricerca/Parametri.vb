Imports System.Collections.Specialized
Imports System.IO
Imports Configurazioni
Imports OfficeOpenXml

' Maschera dei parametri dell'elenco: ricerca (RICERCA), colonne visibili (OPZIONI), esportazione in Excel (EXPORT)
Public Class Parametri
    Inherits MyForm

    ' Chiave delle impostazioni con le colonne visibili dell'elenco di ricerca
    Public Const ChiaveOpzioni As String = "Ricerca#Colonne"

    ''' <summary>
    ''' Form_Load and btnOK_Click both branch on this value, so it must be set before the form is
    ''' shown; with any value other than RICERCA, OPZIONI or EXPORT the panel stays empty and OK
    ''' simply closes the form.
    ''' </summary>
    Public Property MascheraDaAprire As String = "RICERCA"
    ''' <summary>
    ''' Keys are column names mapped to display titles; keys of subtable fields have the form
    ''' "&lt;table&gt;@&lt;field&gt;", and EsportaTabella selects them by that prefix.
    ''' </summary>
    Public Property collTitoli As New Dictionary(Of String, String)
    Public Property collTabelle As StringCollection
    Public Property collSort_Tabelle As StringCollection
    Public Property dtArticoli As DataTable
    Public Property CatalogoSelezionato As CatalogoClass
    Public Property CatalogoStruttura As List(Of CampoClass)
    Public Property Collezione As String
    Public Property GestioneFoto As Boolean
    Public Property GestioneArchivi As Archivi
    Public Property frmChiamante As Control
    ''' <summary>
    ''' CreaRicerca reads this to preselect the sort field, and ImpostaFiltri rewrites it in the
    ''' form "[C3] ASC" or "[C3] DESC".
    ''' </summary>
    Public Property SearchSort As String = "Codice"
    ''' <summary>
    ''' Only ImpostaFiltri sets this to True and only Annulla sets it to False, so after OPZIONI or
    ''' EXPORT it keeps whatever value the caller gave it.
    ''' </summary>
    Public Property bSeleziona As Boolean
    Public Property collFiltri_Esatti As New Dictionary(Of String, String)
    Public Property collFiltri_Parziali As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the numeric field code rather than the column name, for Tabella fields searched in
    ''' the subtables.
    ''' </summary>
    Public Property collFiltri_GridCombo As New Dictionary(Of Integer, String)

    Private ReadOnly pnlCampi As New Panel With {.AutoScroll = True}
    ''' <summary>
    ''' Filled by CreaRicerca with one box per search field and read back by btnOK_Click to build
    ''' the filters.
    ''' </summary>
    Private ReadOnly txtValori As New Dictionary(Of String, MyTextBox)
    Private ReadOnly cmbOrdine As New MyComboBox
    Private ReadOnly chkDecrescente As New CheckBox With {.Text = "Ordine decrescente", .AutoSize = True}
    Private ReadOnly lstColonne As New CheckedListBox With {.CheckOnClick = True}
    Private ReadOnly btnOK As New MyButton
    Private ReadOnly btnAnnulla As New MyButton

    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        ClientSize = New Size(560, 460)
        StartPosition = FormStartPosition.CenterScreen
        pnlCampi.SetBounds(10, 10, 540, 380)
        Controls.Add(pnlCampi)

        Select Case MascheraDaAprire
            Case "RICERCA"
                Text = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Filtra)
                CreaRicerca()
            Case "OPZIONI"
                Text = ConfigurazioniSoftware.DescrizioniInLingua(16)
                lstColonne.Dock = DockStyle.Fill
                pnlCampi.Controls.Add(lstColonne)
                Dim visibili As List(Of String) = ColonneVisibili()
                For Each campo As String In CampiArticolo()
                    ' Each field becomes a list item checked when ColonneVisibili reports it
                    ' visible; the lookup in collTitoli cannot fail because CampiArticolo only
                    ' returns its keys.
                    lstColonne.Items.Add(New GenericListClass With {.Key = campo, .Descrizione = collTitoli(campo)}, visibili.Contains(campo))
                Next
                lstColonne.DisplayMember = "Descrizione"
            Case "EXPORT"
                Text = ConfigurazioniSoftware.DescrizioniInLingua(59)
                ' The count is the length of the row array returned by Select() with no filter.
                pnlCampi.Controls.Add(New MyLabel With {.Text = String.Format("Esportazione in Excel di {0} articoli", dtArticoli.Select().Length), .AutoSize = True, .Location = New Point(0, 10)})
        End Select

        btnOK.Text = ConfigurazioniSoftware.DescrizioniInLingua(49)
        btnAnnulla.Text = ConfigurazioniSoftware.DescrizioniInLingua(50)
        ' Buttons sit at the bottom right: with a 560x460 client area, Annulla lands at x 430, y
        ' 410 and OK 130 pixels to its left at x 300.
        btnAnnulla.SetBounds(ClientSize.Width - 130, ClientSize.Height - 50, 120, 36)
        btnOK.SetBounds(btnAnnulla.Left - 130, btnAnnulla.Top, 120, 36)
        Controls.Add(btnOK)
        Controls.Add(btnAnnulla)
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

    End Sub

    ' Un'etichetta e una casella per campo, riempita con i filtri correnti; in fondo l'ordinamento
    Private Sub CreaRicerca()
        Dim y As Integer = 0
        For Each campo As String In CampiRicerca()
            pnlCampi.Controls.Add(New MyLabel With {.Text = collTitoli(campo), .Location = New Point(0, y + 4), .Size = New Size(200, 22)})
            Dim txt As New MyTextBox With {.Location = New Point(210, y), .Width = 300}
            ' The three lookups run in order, so a GridCombo value overrides a partial one, which
            ' overrides an exact one.
            If collFiltri_Esatti IsNot Nothing AndAlso collFiltri_Esatti.ContainsKey(campo) Then txt.Text = collFiltri_Esatti(campo)
            If collFiltri_Parziali IsNot Nothing AndAlso collFiltri_Parziali.ContainsKey(campo) Then txt.Text = collFiltri_Parziali(campo)
            Dim codice As Integer
            ' The field code is the column name without its first character, e.g. "C12" gives 12;
            ' names whose remainder is not a number skip this lookup.
            If collFiltri_GridCombo IsNot Nothing AndAlso Integer.TryParse(campo.Substring(1), codice) AndAlso collFiltri_GridCombo.ContainsKey(codice) Then txt.Text = collFiltri_GridCombo(codice)
            txtValori.Add(campo, txt)
            pnlCampi.Controls.Add(txt)
            y += 30
        Next

        ' The first entry sorts by the article code and is shown as "ID"; it is also the fallback
        ' when no other entry matches.
        Dim voci As New List(Of GenericListClass) From {New GenericListClass With {.Key = "Codice", .Descrizione = "ID"}}
        For Each campo As String In CampiArticolo()
            voci.Add(New GenericListClass With {.Key = campo, .Descrizione = collTitoli(campo)})
        Next
        pnlCampi.Controls.Add(New MyLabel With {.Text = "Ordinamento", .Location = New Point(0, y + 14), .Size = New Size(200, 22)})
        cmbOrdine.Location = New Point(210, y + 10)
        cmbOrdine.Width = 300
        pnlCampi.Controls.Add(cmbOrdine)
        cmbOrdine.DisplayMember = "Descrizione"
        cmbOrdine.ValueMember = "Key"
        ' DataSource is assigned after DisplayMember and ValueMember, so the items are shown by
        ' description and SelectedValue returns the key.
        cmbOrdine.DataSource = voci

        ' SearchSort arriva come "C3" o "[C3] DESC"
        Dim ordine As String = If(SearchSort, "Codice").Trim
        ' The check is case-sensitive, so only an uppercase " DESC" suffix ticks the box.
        chkDecrescente.Checked = ordine.EndsWith(" DESC")
        ' Trace: "[C3] DESC" becomes "[C3]" after the replacements, then "C3" after trimming the
        ' brackets.
        ordine = ordine.Replace(" DESC", "").Replace(" ASC", "").Trim("["c, "]"c)
        ' An unknown field leaves the combo on its first entry, Codice.
        If voci.Exists(Function(v) v.Key = ordine) Then cmbOrdine.SelectedValue = ordine
        chkDecrescente.Location = New Point(210, y + 44)
        pnlCampi.Controls.Add(chkDecrescente)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Select Case MascheraDaAprire
            Case "RICERCA"
                Dim valori As New Dictionary(Of String, String)
                For Each txt As KeyValuePair(Of String, MyTextBox) In txtValori
                    valori.Add(txt.Key, txt.Value.Text)
                Next
                ' With no selection the sort falls back to Codice.
                ImpostaFiltri(valori, If(cmbOrdine.SelectedValue, "Codice").ToString, chkDecrescente.Checked)
            Case "OPZIONI"
                SalvaOpzioni(lstColonne.CheckedItems.Cast(Of GenericListClass).Select(Function(c) c.Key))
            Case "EXPORT"
                Using dlg As New SaveFileDialog With {.Filter = "Excel (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .FileName = Collezione & ".xlsx"}
                    ' Cancelling the save dialog returns before Close, so the form stays open.
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                    Cursor = Cursors.WaitCursor
                    EsportaExcel(dlg.FileName)
                    Cursor = Cursors.Default
                End Using
        End Select
        Close()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        bSeleziona = False
        Close()
    End Sub

    ' Campi dell'articolo presenti sia in collTitoli sia nella tabella (esclusi quelli delle sottotabelle)
    Private Function CampiArticolo() As List(Of String)
        ' Keeps the key order of collTitoli and drops subtable keys, which have no column in
        ' dtArticoli.
        Return collTitoli.Keys.Where(Function(k) dtArticoli.Columns.Contains(k)).ToList
    End Function

    ' Campo della struttura con colonna "C<codice>"
    Private Function CampoStruttura(ByVal colonna As String) As CampoClass
        If CatalogoStruttura Is Nothing Then Return Nothing
        ' Matches on "C" followed by the code, e.g. a field with Codice 7 matches column "C7"; the
        ' first match is returned, and Nothing when there is none or no structure is set.
        Return CatalogoStruttura.Find(Function(c) "C" & c.Codice.ToString = colonna)
    End Function

    ' Campi della ricerca: quelli dell'articolo e i campi Tabella (cercati nelle sottotabelle)
    Private Function CampiRicerca() As List(Of String)
        ' Tabella fields are kept even without a column in dtArticoli, because they are filtered
        ' through the subtable files.
        Return collTitoli.Keys.Where(Function(k) dtArticoli.Columns.Contains(k) OrElse (CampoStruttura(k) IsNot Nothing AndAlso CampoStruttura(k).Tipo = CampiStandard.Tabella_Codice)).ToList
    End Function

    ' Filtri dai valori scritti per campo: parziali i campi di testo, esatti gli altri, nelle sottotabelle
    ' i campi Tabella (GridCombo, per codice del campo); valori vuoti ignorati
    Public Sub ImpostaFiltri(ByVal valori As Dictionary(Of String, String), ByVal campoOrdine As String, ByVal decrescente As Boolean)
        collFiltri_Esatti = New Dictionary(Of String, String)
        collFiltri_Parziali = New Dictionary(Of String, String)
        collFiltri_GridCombo = New Dictionary(Of Integer, String)
        For Each valore As KeyValuePair(Of String, String) In valori
            ' Blank or whitespace-only values produce no filter; every stored value is trimmed.
            If valore.Value Is Nothing OrElse valore.Value.Trim.Length = 0 Then Continue For
            Dim campoFiltro As CampoClass = CampoStruttura(valore.Key)
            ' Trace: a Testo field "C5" holding " ros " ends up as collFiltri_Parziali("C5") =
            ' "ros"; a Tabella field with code 8 is stored under key 8; any field with no matching
            ' structure entry is filtered exactly.
            If campoFiltro IsNot Nothing AndAlso campoFiltro.Tipo = CampiStandard.Tabella_Codice Then
                collFiltri_GridCombo(campoFiltro.Codice) = valore.Value.Trim
            ElseIf campoFiltro IsNot Nothing AndAlso campoFiltro.Tipo = CampiStandard.Testo_Codice Then
                collFiltri_Parziali(valore.Key) = valore.Value.Trim
            Else
                collFiltri_Esatti(valore.Key) = valore.Value.Trim
            End If
        Next
        ' Trace: campoOrdine "C3" with decrescente True gives "[C3] DESC", the same format
        ' CreaRicerca parses back.
        SearchSort = String.Format("[{0}] {1}", campoOrdine, If(decrescente, "DESC", "ASC"))
        bSeleziona = True
    End Sub

    ' Colonne visibili secondo le impostazioni salvate (tutte se non ce ne sono)
    Public Function ColonneVisibili() As List(Of String)
        ' The saved settings table holds one row per column, with the column name in Colonna and
        ' an integer in Valore.
        Dim dt As DataTable = New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.LoadSettings(CatalogoSelezionato.Codice, ChiaveOpzioni)
        Dim nascoste As New List(Of String)
        For Each riga As DataRow In dt.Rows
            ' Only rows with Valore 0 hide a column, so fields with no saved row stay visible;
            ' with no saved settings every field is visible.
            If CInt(riga("Valore")) = 0 Then nascoste.Add(riga("Colonna").ToString)
        Next
        Return CampiArticolo().Where(Function(c) Not nascoste.Contains(c)).ToList
    End Function

    ' Salva per ogni campo dell'elenco se è visibile (Valore 1) o nascosto (0)
    Public Sub SalvaOpzioni(ByVal visibili As IEnumerable(Of String))
        Dim dt As New DataTable
        dt.Columns.Add("Colonna", GetType(String))
        dt.Columns.Add("Valore", GetType(Integer))
        For Each campo As String In CampiArticolo()
            ' Every current field is written with 1 or 0, so the saved table always covers the
            ' whole list, not just the checked items.
            dt.Rows.Add(campo, If(visibili.Contains(campo), 1, 0))
        Next
        Dim struttura As New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        struttura.SaveSettings(CatalogoSelezionato.Codice, ChiaveOpzioni, dt)
    End Sub

    ' Scrive gli articoli con i titoli dei campi e un foglio per ogni sottotabella di collTabelle
    Public Sub EsportaExcel(ByVal fileName As String)
        ' Rows are sorted by Codice once, and the same array is passed to EsportaTabella, so
        ' subtable sheets follow the same article order.
        Dim righe As DataRow() = dtArticoli.Select(String.Empty, "Codice")
        Using pacchetto As New ExcelPackage
            Dim campi As New List(Of String) From {"Codice"}
            campi.AddRange(CampiArticolo())
            ' Photo columns are added only when they exist; if they hold Image values,
            ' ScriviValore leaves those cells empty.
            If GestioneFoto Then campi.AddRange({"Foto", "Foto2"}.Where(Function(c) dtArticoli.Columns.Contains(c)))
            Dim foglio As ExcelWorksheet = pacchetto.Workbook.Worksheets.Add(NomeFoglio(pacchetto, Collezione))
            ' Fields without a title, such as Codice or the photo columns, use the column name as
            ' their header.
            ScriviTitoli(foglio, campi.Select(Function(c) If(collTitoli.ContainsKey(c), collTitoli(c), c)))
            ' Row 1 holds the headers, so data starts at row 2; worksheet columns are 1-based,
            ' hence c + 1.
            Dim r As Integer = 2
            For Each riga As DataRow In righe
                For c As Integer = 0 To campi.Count - 1
                    ScriviValore(foglio.Cells(r, c + 1), riga(campi(c)))
                Next
                r += 1
            Next
            Adatta(foglio)

            If collTabelle IsNot Nothing Then
                For i As Integer = 0 To collTabelle.Count - 1
                    ' Sort fields are paired with subtables by position; a subtable with no sort
                    ' entry gets Nothing and is exported in file order.
                    EsportaTabella(pacchetto, righe, collTabelle(i), If(collSort_Tabelle IsNot Nothing AndAlso i < collSort_Tabelle.Count, collSort_Tabelle(i), Nothing))
                Next
            End If
            pacchetto.SaveAs(New FileInfo(fileName))
        End Using
    End Sub

    ' Foglio della sottotabella (es. "T03"): righe dei file Tabelle\T03_C<codice>.xml precedute dal codice dell'articolo
    Private Sub EsportaTabella(ByVal pacchetto As ExcelPackage, ByVal righe As DataRow(), ByVal tabella As String, ByVal ordine As String)
        Dim prefisso As String = tabella & "@"
        ' Trace: for tabella "T03" the key "T03@Qta" yields field "Qta".
        Dim campi As List(Of String) = collTitoli.Keys.Where(Function(k) k.StartsWith(prefisso)).Select(Function(k) k.Substring(prefisso.Length)).ToList
        ' Trace: "T03" gives "03", which converts to 3, so the sheet is named after the title of
        ' "C3" or, if there is none, "T03".
        Dim chiaveTitolo As String = "C" & CInt(tabella.Substring(1)).ToString
        Dim foglio As ExcelWorksheet = pacchetto.Workbook.Worksheets.Add(NomeFoglio(pacchetto, If(collTitoli.ContainsKey(chiaveTitolo), collTitoli(chiaveTitolo), tabella)))
        ScriviTitoli(foglio, {"Codice"}.Concat(campi.Select(Function(c) collTitoli(prefisso & c))))
        Dim r As Integer = 2
        For Each articolo As DataRow In righe
            ' Trace: for article Codice 15 the file is
            ' <PercorsoFilesDB>\<Collezione>\Tabelle\T03_C15.xml.
            Dim file As String = Path.Combine(ConfigurazioniSoftware.PercorsoFilesDB, Collezione, "Tabelle", String.Format("{0}_C{1}.xml", tabella, articolo("Codice")))
            ' Articles without a file add no rows, and the row counter does not advance.
            If Not IO.File.Exists(file) Then Continue For
            Using ds As New DataSet
                ds.ReadXml(file)
                If ds.Tables.Count = 0 Then Continue For
                Dim dt As DataTable = ds.Tables(0)
                ' The sort is used only if that column exists in the loaded table; otherwise rows
                ' keep their file order.
                Dim sort As String = If(Not String.IsNullOrEmpty(ordine) AndAlso dt.Columns.Contains(ordine), ordine, String.Empty)
                For Each riga As DataRow In dt.Select(String.Empty, sort)
                    ' Column 1 repeats the article code on each subtable row; subtable fields
                    ' start at column 2, and fields missing from the file leave their cells empty.
                    ScriviValore(foglio.Cells(r, 1), articolo("Codice"))
                    For c As Integer = 0 To campi.Count - 1
                        If dt.Columns.Contains(campi(c)) Then ScriviValore(foglio.Cells(r, c + 2), riga(campi(c)))
                    Next
                    r += 1
                Next
            End Using
        Next
        Adatta(foglio)
    End Sub

    Private Shared Sub ScriviTitoli(ByVal foglio As ExcelWorksheet, ByVal titoli As IEnumerable(Of String))
        Dim c As Integer = 1
        For Each titolo As String In titoli
            foglio.Cells(1, c).Value = titolo
            foglio.Cells(1, c).Style.Font.Bold = True
            c += 1
        Next
    End Sub

    Private Shared Sub ScriviValore(ByVal cella As ExcelRange, ByVal valore As Object)
        ' Null, DBNull and image values leave the cell empty.
        If valore Is Nothing OrElse valore Is DBNull.Value OrElse TypeOf valore Is Image Then Exit Sub
        cella.Value = valore
        ' Dates get a day/month/year display format, since the cell otherwise shows the raw date
        ' number.
        If TypeOf valore Is Date Then cella.Style.Numberformat.Format = "dd/mm/yyyy"
    End Sub

    ' Larghezza delle colonne secondo il contenuto (richiede i caratteri di sistema)
    Private Shared Sub Adatta(ByVal foglio As ExcelWorksheet)
        Try
            ' Dimension is Nothing on a sheet with no cells, which happens when no article has
            ' subtable rows.
            If foglio.Dimension IsNot Nothing Then foglio.Cells(foglio.Dimension.Address).AutoFitColumns()
        Catch ex As Exception
            ' Senza caratteri di sistema le colonne restano alla larghezza predefinita
        End Try
    End Sub

    ' Nome di foglio ammesso da Excel (max 31 caratteri, senza []:*?/\) e non ancora usato
    Private Shared Function NomeFoglio(ByVal pacchetto As ExcelPackage, ByVal nome As String) As String
        ' Each forbidden character becomes an underscore; a Nothing name becomes "Foglio", and a
        ' name left blank after trimming also falls back to "Foglio".
        Dim base As String = String.Concat(If(nome, "Foglio").Select(Function(ch) If("[]:*?/\".IndexOf(ch) >= 0, "_"c, ch))).Trim
        If base.Length = 0 Then base = "Foglio"
        If base.Length > 31 Then base = base.Substring(0, 31)
        Dim risultato As String = base
        Dim n As Integer = 2
        While pacchetto.Workbook.Worksheets.Any(Function(w) String.Equals(w.Name, risultato, StringComparison.OrdinalIgnoreCase))
            ' Trace: if "Articoli" is taken, the next tries are "Articoli_2" and then
            ' "Articoli_3"; the base is cut to 28 characters so that a one-digit suffix stays
            ' within 31; the comparison ignores case.
            risultato = base.Substring(0, Math.Min(28, base.Length)) & "_" & n.ToString
            n += 1
        End While
        Return risultato
    End Function

End Class
