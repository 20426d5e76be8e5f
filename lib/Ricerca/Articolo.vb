Imports System.IO
Imports C1.Win.C1TrueDBGrid
Imports Configurazioni

' Elenco di ricerca degli articoli dell'archivio: griglia su dvRicerca con le colonne di collTitoli
Public Class Articolo
    Inherits MyUserControl

    ' Articolo scelto dall'utente o raggiunto con i tasti di spostamento (Codice)
    Public Event ItemOpen(ByVal ItemID As Integer)

    Public Property LayoutType As Enums.GestioneArchiviLayout
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property NomeArchivio As String
    Public Property GestioneArchivi As Archivi
    Public Property CatalogoSelezionato As CatalogoClass
    Public Property CatalogoStruttura As List(Of CampoClass)
    Public Property frmChiamante As Control
    ''' <summary>
    ''' Each key is a table field name and its value is the column caption; only keys present in the
    ''' table become columns, and ApplicaOpzioni uses the same keys to decide which columns the
    ''' saved options may hide.
    ''' </summary>
    Public Property collTitoli As New Dictionary(Of String, String)
    ''' <summary>
    ''' Bound to the grid; ApplicaFiltri and RefreshDataSource replace it with a new view, and
    ''' Initialize creates an unfiltered one when it is Nothing.
    ''' </summary>
    Public Property dvRicerca As DataView

    Public ReadOnly gridRicerca As New C1TrueDBGrid

    ' Filtri ed ordinamento correnti, riproposti alla ricerca successiva
    Private collFiltri_Esatti As New Dictionary(Of String, String)
    Private collFiltri_Parziali As New Dictionary(Of String, String)
    Private collFiltri_GridCombo As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Used as a DataView.Sort expression, so the first search sorts by Codice ascending.
    ''' </summary>
    Private SearchSort As String = "Codice"

    ' Codice dell'articolo corrente e larghezze iniziali delle colonne (base di ResizeForm)
    Private CodiceCorrente As Integer
    ''' <summary>
    ''' Keyed by DataField and filled once by CalcolaLarghezze; ResizeForm scales from these values,
    ''' never from the current widths.
    ''' </summary>
    Private ReadOnly LarghezzeIniziali As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Lets Initialize run again (as RefreshDataSource does) without adding the columns, handlers
    ''' or grid a second time.
    ''' </summary>
    Private bInizializzato As Boolean

    ''' <summary>
    ''' Thumbnail height in pixels; grid rows are 4 pixels taller.
    ''' </summary>
    Private Const AltezzaMiniatura As Integer = 48

    ''' <summary>
    ''' GestioneArchivi, CatalogoSelezionato, ConfigurazioniSoftware, NomeArchivio and collTitoli
    ''' must be set first. Every call reloads the thumbnails, rebinds the grid and reapplies the
    ''' options. The columns are built only on the first call.
    ''' </summary>
    Public Sub Initialize()

        If dvRicerca Is Nothing Then dvRicerca = New DataView(GestioneArchivi.dtGestioneGlobale, String.Empty, String.Empty, DataViewRowState.CurrentRows)
        Dim dt As DataTable = dvRicerca.Table

        ' Miniature delle foto, tenute solo in memoria
        If CatalogoSelezionato.HasFoto Then
            ' The image columns are added to the DataTable itself, so they remain in the shared
            ' table for later views and for GridRicerca_ImageChange.
            If Not dt.Columns.Contains("Foto_Image") Then dt.Columns.Add("Foto_Image", GetType(Image))
            If Not dt.Columns.Contains("Foto_Image2") Then dt.Columns.Add("Foto_Image2", GetType(Image))
            For Each riga As DataRow In dt.Rows
                If riga.RowState = DataRowState.Deleted Then Continue For
                ' A row whose photo name is empty, or whose file is missing or unreadable, gets
                ' DBNull and so shows no picture.
                If dt.Columns.Contains("Foto") Then riga("Foto_Image") = Miniatura(PercorsoFoto(riga("Foto")))
                If dt.Columns.Contains("Foto2") Then riga("Foto_Image2") = Miniatura(PercorsoFoto(riga("Foto2")))
            Next
        End If

        ' Colonne (una sola volta): miniature, codice e campi di collTitoli presenti nella tabella
        If Not bInizializzato Then
            If CatalogoSelezionato.HasFoto Then
                AggiungiColonna("Foto_Image", String.Empty)
                AggiungiColonna("Foto_Image2", String.Empty)
                gridRicerca.RowHeight = AltezzaMiniatura + 4
            End If
            ' The code column is always created; whether it shows depends on ShowID in
            ' ApplicaOpzioni.
            AggiungiColonna("Codice", "ID")
            For Each titolo As KeyValuePair(Of String, String) In collTitoli
                If dt.Columns.Contains(titolo.Key) Then AggiungiColonna(titolo.Key, titolo.Value)
            Next
            With gridRicerca
                .AllowAddNew = False
                .AllowDelete = False
                .ReadOnly = True
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .Dock = DockStyle.Fill
            End With
            Controls.Add(gridRicerca)
            AddHandler gridRicerca.CellClick, AddressOf gridRicerca_CellClick
            AddHandler gridRicerca.KeyDown, AddressOf gridRicerca_KeyDown
            AddHandler gridRicerca.FetchCellStyle, AddressOf gridRicerca_FetchCellStyle
            ' Runs before the control may have a width; with Width 0 it assumes 400 pixels.
            CalcolaLarghezze()
            bInizializzato = True
        End If

        ' With True the grid keeps the columns defined above instead of generating them from the
        ' view's fields.
        gridRicerca.SetDataBinding(dvRicerca, String.Empty, True)
        ApplicaOpzioni()

    End Sub

    Private Sub AggiungiColonna(ByVal campo As String, ByVal titolo As String)
        Dim colonna As New C1DataColumn With {.DataField = campo, .Caption = titolo}
        gridRicerca.Columns.Add(colonna)
        ' Le miniature sono disegnate da FetchCellStyle
        If campo.StartsWith("Foto_Image") Then gridRicerca.Splits(0).DisplayColumns(colonna).FetchStyle = True
    End Sub

    ''' <summary>
    ''' The thumbnail columns hold Image objects, which the grid does not draw by itself; here each
    ''' cell's image is read from the view row with the same index. A DBNull value yields Nothing
    ''' and an empty cell. The guard skips rows beyond the view.
    ''' </summary>
    Private Sub gridRicerca_FetchCellStyle(ByVal sender As Object, ByVal e As FetchCellStyleEventArgs)
        If dvRicerca Is Nothing OrElse e.Row >= dvRicerca.Count Then Exit Sub
        e.CellStyle.ForegroundImage = TryCast(dvRicerca(e.Row)(e.Column.DataColumn.DataField), Image)
        e.CellStyle.ForeGroundPicturePosition = ForeGroundPicturePositionEnum.PictureOnly
    End Sub

    ' Le miniature e il codice hanno larghezza fissa, gli altri campi si dividono lo spazio restante
    Private Sub CalcolaLarghezze()
        ' For example, with Width 600, two thumbnails plus Codice give 192 fixed pixels. Three
        ' fields then share max(100, 600 - 192 - 20) = 388, so each gets 129. With Width 0, 400 -
        ' 192 - 20 = 188 gives 62, which is raised to the minimum of 80.
        Dim fisse As Integer = 0
        Dim nCampi As Integer = 0
        For Each col As C1DataColumn In gridRicerca.Columns
            If col.DataField.StartsWith("Foto_Image") OrElse col.DataField = "Codice" Then fisse += 64 Else nCampi += 1
        Next
        Dim larghezza As Integer = Math.Max(100, If(Width > 0, Width, 400) - fisse - 20)
        For Each col As C1DataColumn In gridRicerca.Columns
            Dim w As Integer = If(col.DataField.StartsWith("Foto_Image") OrElse col.DataField = "Codice", 64, Math.Max(80, larghezza \ Math.Max(1, nCampi)))
            LarghezzeIniziali(col.DataField) = w
            gridRicerca.Splits(0).DisplayColumns(col).Width = w
        Next
    End Sub

    ' Colonne visibili secondo le opzioni salvate (Valore 0 = nascosta); il codice solo se ShowID
    Private Sub ApplicaOpzioni()
        ' Saved rows pair a field name (Colonna) with a value (Valore); when a field appears in
        ' several rows, the last one wins.
        Dim dtOpzioni As DataTable = New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.LoadSettings(CatalogoSelezionato.Codice, Parametri.ChiaveOpzioni)
        For Each col As C1DataColumn In gridRicerca.Columns
            Dim visibile As Boolean = True
            ' The code column ignores the saved options; columns outside collTitoli, such as the
            ' thumbnails, are always visible.
            If col.DataField = "Codice" Then
                visibile = CatalogoSelezionato.ShowID
            ElseIf collTitoli.ContainsKey(col.DataField) Then
                For Each riga As DataRow In dtOpzioni.Rows
                    If riga("Colonna").ToString = col.DataField Then visibile = CInt(riga("Valore")) <> 0
                Next
            End If
            gridRicerca.Splits(0).DisplayColumns(col).Visible = visibile
        Next
    End Sub

    ' Finestra dei parametri sui dati di questa collezione
    Private Function NuoviParametri(maschera As String) As Parametri
        ' The dictionaries and the table are passed by reference, not copied.
        Return New Parametri With {.MascheraDaAprire = maschera,
                                   .ConfigurazioniSoftware = ConfigurazioniSoftware,
                                   .collTitoli = collTitoli,
                                   .dtArticoli = GestioneArchivi.dtGestioneGlobale,
                                   .CatalogoSelezionato = CatalogoSelezionato,
                                   .CatalogoStruttura = CatalogoStruttura,
                                   .Collezione = NomeArchivio,
                                   .GestioneArchivi = GestioneArchivi,
                                   .frmChiamante = frmChiamante}
    End Function

    ''' <summary>
    ''' Unknown command names do nothing.
    ''' </summary>
    Public Sub FunzioniToolbar(ByVal Funzione As String)

        Select Case Funzione
            Case "PRIMO", "PRECEDENTE", "SUCCESSIVO", "ULTIMO"
                If dvRicerca Is Nothing OrElse dvRicerca.Count = 0 Then Exit Sub
                ' IndiceDi gives -1 when the current article is not in the view. PRECEDENTE then
                ' gives max(0, -2) = 0 and SUCCESSIVO gives min(Count - 1, 0) = 0, so both land on
                ' the first row.
                Dim riga As Integer = IndiceDi(CodiceCorrente)
                Select Case Funzione
                    Case "PRIMO" : riga = 0
                    Case "PRECEDENTE" : riga = Math.Max(0, riga - 1)
                    Case "SUCCESSIVO" : riga = Math.Min(dvRicerca.Count - 1, riga + 1)
                    Case "ULTIMO" : riga = dvRicerca.Count - 1
                End Select
                ApriRiga(riga)

            Case "FILTRA"
                ' The dialog starts from the previous filters and sort; they are taken back and
                ' applied only when the dialog reports a selection through bSeleziona.
                Dim frm = NuoviParametri("RICERCA")
                frm.SearchSort = SearchSort
                frm.collFiltri_Esatti = collFiltri_Esatti
                frm.collFiltri_Parziali = collFiltri_Parziali
                frm.collFiltri_GridCombo = collFiltri_GridCombo
                frm.ShowDialog()
                If frm.bSeleziona Then
                    collFiltri_Esatti = frm.collFiltri_Esatti
                    collFiltri_Parziali = frm.collFiltri_Parziali
                    collFiltri_GridCombo = frm.collFiltri_GridCombo
                    SearchSort = frm.SearchSort
                    ApplicaFiltri()
                End If
                ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
                ' here.
                frm.Dispose()

            Case "OPZIONI"
                Dim frm = NuoviParametri("OPZIONI")
                frm.ShowDialog()
                frm.Dispose()
                ' Visibility is reloaded whatever the dialog did.
                ApplicaOpzioni()

            Case "EXCEL"
                If dvRicerca Is Nothing Then Exit Sub
                Dim frm As New Excel.ExportGrid With {.ConfigurazioniSoftware = ConfigurazioniSoftware,
                                                      .GridToExport = gridRicerca,
                                                      .ImagePathDefault = String.Format("{0}{1}\Foto\", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)}
                frm.ShowDialog()
                frm.Dispose()
        End Select

    End Sub

    ' Nuovo elenco dai filtri della ricerca; l'articolo corrente resta selezionato se vi compare
    Private Sub ApplicaFiltri()
        ' GetFilters returns a new view; the sort is set afterwards and the grid is rebound to it.
        dvRicerca = ConfigurazioniSoftware.GetFilters(CatalogoSelezionato.Codice, GestioneArchivi.dtGestioneGlobale, collFiltri_Esatti, collFiltri_GridCombo, collFiltri_Parziali)
        dvRicerca.Sort = SearchSort
        gridRicerca.SetDataBinding(dvRicerca, String.Empty, True)
        ApplicaOpzioni()
        ' If the current article is filtered out, the index is -1 and the grid position stays
        ' unchanged.
        SelezionaRiga(IndiceDi(CodiceCorrente))
    End Sub

    ' Dopo un salvataggio: l'articolo salvato è mostrato e selezionato
    Public Sub RefreshDataSource(ByVal ItemID As Integer)
        ' La tabella globale viene sostituita quando il primo articolo è salvato in un archivio vuoto
        If dvRicerca Is Nothing OrElse dvRicerca.Table IsNot GestioneArchivi.dtGestioneGlobale Then
            dvRicerca = New DataView(GestioneArchivi.dtGestioneGlobale, String.Empty, String.Empty, DataViewRowState.CurrentRows)
            Initialize()
        End If
        Dim riga As Integer = IndiceDi(ItemID)
        ' When the saved article is hidden by the filter, the filter is removed so it can be
        ' shown; the filter dictionaries remain as they were, so the next FILTRA starts from them.
        If riga < 0 AndAlso dvRicerca.RowFilter.Length > 0 Then
            dvRicerca.RowFilter = String.Empty
            riga = IndiceDi(ItemID)
        End If
        CodiceCorrente = ItemID
        gridRicerca.Refresh()
        SelezionaRiga(riga)
    End Sub

    ' Aggiorna la miniatura della foto 1 o 2 dell'articolo; un nome vuoto la toglie
    Public Sub GridRicerca_ImageChange(ByVal ItemID As Integer, ByVal FileName As String, ByVal ImageID As Integer)
        Dim dt As DataTable = GestioneArchivi.dtGestioneGlobale
        ' Any ImageID other than 2 updates the first photo.
        Dim colonna As String = If(ImageID = 2, "Foto_Image2", "Foto_Image")
        ' Needed when the catalogue had no photo columns when Initialize ran.
        If Not dt.Columns.Contains(colonna) Then dt.Columns.Add(colonna, GetType(Image))
        For Each riga As DataRow In dt.Select(String.Format("Codice = {0}", ItemID))
            ' FileName is passed straight to Miniatura, so it must be a full path; an empty name
            ' gives DBNull.
            riga(colonna) = Miniatura(FileName)
        Next
        gridRicerca.Refresh()
    End Sub

    ' rate: percentuale di larghezza in meno rispetto a quella iniziale
    Public Sub ResizeForm(ByVal rate As Integer)
        ' For example, with rate 25, a column that started at 129 becomes 129 * 75 / 100 = 97; no
        ' column goes below 20.
        If LayoutType = Enums.GestioneArchiviLayout.FinestraSchedaStard AndAlso Parent IsNot Nothing Then
            Width = Parent.ClientSize.Width
            Height = Math.Max(0, Parent.ClientSize.Height - Top)
        End If
        For Each col As C1DataColumn In gridRicerca.Columns
            If LarghezzeIniziali.ContainsKey(col.DataField) Then
                gridRicerca.Splits(0).DisplayColumns(col).Width = Math.Max(20, CInt(LarghezzeIniziali(col.DataField) * (100 - rate) / 100))
            End If
        Next
    End Sub

    Private Sub gridRicerca_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' The row index is a view index, just as in FetchCellStyle.
        If e.RowIndex >= 0 AndAlso dvRicerca IsNot Nothing AndAlso e.RowIndex < dvRicerca.Count Then ApriRiga(e.RowIndex)
    End Sub

    Private Sub gridRicerca_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Enter opens the grid's current row; Handled stops further handling of the key.
        If e.KeyCode = Keys.Enter AndAlso dvRicerca IsNot Nothing AndAlso gridRicerca.Row >= 0 AndAlso gridRicerca.Row < dvRicerca.Count Then
            ApriRiga(gridRicerca.Row)
            e.Handled = True
        End If
    End Sub

    Private Sub ApriRiga(ByVal riga As Integer)
        ' The code is stored before the event, so handlers and later toolbar moves see the new
        ' current article.
        CodiceCorrente = CInt(dvRicerca(riga)("Codice"))
        SelezionaRiga(riga)
        RaiseEvent ItemOpen(CodiceCorrente)
    End Sub

    ' Sposta la riga corrente della griglia (le righe esistono solo quando il controllo è visualizzato)
    Private Sub SelezionaRiga(ByVal riga As Integer)
        ' Out-of-range indexes, including -1 from IndiceDi, are ignored.
        If riga >= 0 AndAlso riga < gridRicerca.RowCount Then gridRicerca.Row = riga
    End Sub

    ''' <summary>
    ''' A linear scan of the view in its current sort; -1 when the view is Nothing or the code is
    ''' absent.
    ''' </summary>
    Private Function IndiceDi(ByVal ItemID As Integer) As Integer
        If dvRicerca Is Nothing Then Return -1
        For i As Integer = 0 To dvRicerca.Count - 1
            If CInt(dvRicerca(i)("Codice")) = ItemID Then Return i
        Next
        Return -1
    End Function

    Private Function PercorsoFoto(ByVal nome As Object) As String
        ' DBNull or an empty name gives an empty path, which Miniatura turns into DBNull.
        If nome Is DBNull.Value OrElse nome.ToString.Length = 0 Then Return String.Empty
        Return Path.Combine(ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, "Foto", nome.ToString)
    End Function

    ' Miniatura dell'immagine (DBNull se il file manca o non è un'immagine)
    Private Function Miniatura(ByVal fileName As String) As Object
        ' A file that exists but cannot be read as an image gives DBNull instead of stopping
        ' Initialize.
        If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Return DBNull.Value
        Try
            Return New FunzioniComuni.ImageClass(fileName, AltezzaMiniatura, Nothing).Image
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

End Class
