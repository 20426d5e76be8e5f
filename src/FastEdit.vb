' Shows the records of one catalog archive in an editable grid, where the user can sort, filter,
' save edits back to the archive and export to Excel. On load the form looks up the catalog by
' NomeArchivio and reads its field structure. It builds one grid column per supported field and
' binds them all to a DataView over GestioneArchivi.dtGestioneGlobale. Sorting, the filter dialog
' and saving all work through the shared dvGrid field, and a confirmed search replaces that view
' with a filtered one. Saving copies each row in the view back into the partitioned tables of
' GestioneArchivi and writes them, so GestioneArchivi and NomeArchivio must be set before the form
' loads.
Imports System.Windows.Forms
Imports System.Windows.Forms.Control
Imports Configurazioni

Partial Public Class FastEdit
    Inherits MyForm

    '**************************************************************
    '******************* DICHIARAZIONE VARIABILI ******************
    '**************************************************************

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    'Proprietà
    Public Property GestioneArchivi As Archivi
    ''' <summary>
    ''' Used to look up the catalog in Form_Load and as the folder name under PercorsoFilesDB for
    ''' photos, thumbnails and export; it must be assigned before Load runs.
    ''' </summary>
    Public Property NomeArchivio As String

    ''' <summary>
    ''' Only its panelCampi is used here, handed to the filter dialog as the calling container; a
    ''' caller may replace the default instance before opening the filter dialog.
    ''' </summary>
    Public Property frmGestione As New Gestione

    ''' <summary>
    ''' These three filter collections are overwritten with the filter dialog's collections each
    ''' time the user confirms a search, and are then passed to GetFilters to rebuild the view.
    ''' </summary>
    Public Property collFiltri_Esatti As New Dictionary(Of String, String)
    Public Property collFiltri_GridCombo As New Dictionary(Of Integer, String)
    Public Property collFiltri_Parziali As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the RowFilter of the last view returned by GetFilters; it stays empty until a search
    ''' is confirmed.
    ''' </summary>
    Private AdvancedFiltersString As String = String.Empty

    'DichiarazioniVariabili_Inizio
    Private ReadOnly panelRecordSort As New MyPanel
    Private ReadOnly lblRecordSort As New MyLabel(1)
    Private ReadOnly cmbRecordSort As New MyComboBox(1)
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly tlbBtnSalva As New MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As New MyBubbleBarButton
    Private ReadOnly tlbBtnHome As New MyBubbleBarButton
    Private ReadOnly gridEdit As New MyDataGrid
    Private ReadOnly gridEdit_colCodice As New MyDataGridNumericColumn
    Private ReadOnly gridEdit_colImage As New MyDataGridTextColumn
    Private ReadOnly gridEdit_colImagePath As New MyDataGridTextColumn
    Private ReadOnly btnFiltri As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)
    'DichiarazioniVariabili_Fine

    Private ReadOnly GestioneCataloghi As New Cataloghi
    Private ReadOnly GestioneCatalogoStruttura As New CataloghiStruttura

    Private CatalogoSelezionato As CatalogoClass
    Private CatalogoStruttura As List(Of CampoClass)

    ''' <summary>
    ''' Maps each generated column's DataField ("C" plus field code) to its caption and is passed to
    ''' the filter dialog as titles; Dictionary.Add throws if two fields produce the same DataField.
    ''' </summary>
    Private ReadOnly collIntestazioni As New Dictionary(Of String, String)

    ''' <summary>
    ''' The view the grid is bound to; it is created in Form_Load sorted by Codice, replaced after
    ''' each confirmed search, and read by the sort handler and the save routine.
    ''' </summary>
    Private dvGrid As DataView

    '**************************************************************
    '******************** INIZIALIZZAZIONE FORM *******************
    '**************************************************************
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The sort handler is attached before the combo's DataSource is assigned further down, so
        ' if that assignment raises SelectedIndexChanged the handler runs during Load; dvGrid is
        ' created before the assignment so the handler has a view to sort.
        AddHandler cmbRecordSort.SelectedIndexChanged, AddressOf cmbRecordSort_SelectedIndexChanged
        AddHandler gridEdit.FetchCellStyle, AddressOf gridEdit_FetchCellStyle
        AddHandler btnFiltri.Click, AddressOf btnFiltri_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are created and laid out, and is shown again as the
        ' last step of Load.
        Visible = False

        'Imposto gli oggetti con le funzioni standard
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        'ImpostaToolbar--------------------------------------------------------------------
        'HELP
        tlbBtnHelp.ToolTipText = $"{ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help)} ({ConfigurazioniSoftware.Constants.Key.Help.ToString})"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click

        'SALVA
        tlbBtnSalva.ToolTipText = $"{ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva)} ({ConfigurazioniSoftware.Constants.Key.Salva.ToString})"
        tlbBtnSalva.Image = ConfigurazioniSoftware.ToolbarImageList("SALVA")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnSalva)
        AddHandler tlbBtnSalva.Click, AddressOf tlbBtnSalva_Click

        'EXCEL
        tlbBtnExcel.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(59)
        tlbBtnExcel.Image = ConfigurazioniSoftware.ToolbarImageList("EXCEL")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnExcel)
        AddHandler tlbBtnExcel.Click, AddressOf tlbBtnExcel_Click

        'HOME
        tlbBtnHome.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        tlbBtnHome.Image = ConfigurazioniSoftware.ToolbarImageList("HOME")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHome)
        ' The Home button shares the cancel handler, so it closes the form exactly like
        ' btnAnnulla.
        AddHandler tlbBtnHome.Click, AddressOf btnAnnulla_Click

        'Carico la toolbar
        Controls.Add(tlbStandard)

        'Imposto la gestione collezioni
        GestioneCataloghi.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCatalogoStruttura.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' The catalog found by archive name supplies the Codice used to load the structure, plus
        ' the ShowID, HasFoto, RicercaFotoPerc and Sfondo settings used below.
        CatalogoSelezionato = GestioneCataloghi.GetCatalogo(NomeArchivio)
        Text = $"{CatalogoSelezionato.Descrizione}"

        'Carico la struttura del catalogo
        CatalogoStruttura = GestioneCatalogoStruttura.Load(CatalogoSelezionato.Codice)

        'Definisco il panel
        panelRecordSort.PosizioneRiga = 1
        Controls.Add(panelRecordSort)

        'Definisco la lable x selezionatore campo di ordinamento
        With lblRecordSort
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 80
        End With
        panelRecordSort.Controls.Add(lblRecordSort)

        'Definisco il combobox contenente i campi disponibili x l'ordinamento
        With cmbRecordSort
            .PosizioneRiga = lblRecordSort.PosizioneRiga
            .PosizioneColonna = lblRecordSort.PosizioneColonna + 1
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            ' The combo is a quarter of the active monitor's width, e.g. 1920 * 0.25 = 480 pixels.
            .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.25
        End With
        panelRecordSort.Controls.Add(cmbRecordSort)

        With btnFiltri
            .IndiceDescrizione = 790
            .PosizioneRiga = lblRecordSort.PosizioneRiga
            .PosizioneColonna = cmbRecordSort.PosizioneColonna + 1
        End With
        panelRecordSort.Controls.Add(btnFiltri)

        'Definisco le colonne della griglia
        Dim collCampi As New List(Of GenericListClass)
        ' The ID column binds Codice, the key used for sorting, saving and the partition lookup;
        ' it is always added, shown only when ShowID is set, and locked so the key cannot be
        ' edited in the grid.
        With gridEdit_colCodice
            .DataField = "Codice"
            .IndiceDescrizione = 0
            .Caption = "ID"
            .Locked = True
            .Visibile = CatalogoSelezionato.ShowID
        End With
        gridEdit.Columns.Add(gridEdit_colCodice)

        'Solo se la collezione lo prevede creo la colonna con eventuale immagine
        If CatalogoSelezionato.HasFoto = True Then
            'Definisco il percorso delle immagini
            Dim PathImageDefault As String = $"{ConfigurazioniSoftware.PercorsoFilesDB}" & NomeArchivio & "\Foto_Ricerca\"
            ' The thumbnail folder is created up front because gridEdit_FetchCellStyle writes
            ' generated previews into it.
            FunzioniFiles.Directory.Create(PathImageDefault)

            'Imposto la colonna delle immagini
            With gridEdit_colImage
                .IndiceDescrizione = 0
                .DataField = "Foto"
            End With
            gridEdit.Columns.Add(gridEdit_colImage)
            ' FetchStyle is enabled only on the photo column, so cell-style fetching for
            ' thumbnails happens just for those cells.
            gridEdit.Splits(0).DisplayColumns(gridEdit_colImage).FetchStyle = True
            gridEdit.Splits(0).DisplayColumns(gridEdit_colImage).Locked = True

            'Creo un eventuale campo con il percorso delle immagini
            If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem = True Then
                ' This hidden column carries each row's own photo subfolder; FetchCellStyle reads
                ' it only while HasDifferentPathForEachItem is on.
                With gridEdit_colImagePath
                    .IndiceDescrizione = 0
                    .DataField = "Foto_Path"
                    .Visibile = False
                End With
                gridEdit.Columns.Add(gridEdit_colImagePath)
            End If
        End If

        'Aggiungo il campo filtro x l'ordinamento
        Dim objCampo As New GenericListClass With {.Key = "Codice", .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(797)}
        ' Codice is always the first sort choice; each column added in the loop below adds one
        ' more entry in the same order as the grid columns.
        collCampi.Add(objCampo)

        'Cerco le colonne addizionali
        For Each Campo As CampoClass In CatalogoStruttura

            ' Each field is bound to a column named "C" plus its code, e.g. code 7 gives "C7";
            ' field types with no Case branch get neither a column nor a sort entry.
            Select Case Campo.Tipo

                Case CampiStandard.Testo_Codice
                    ' Only single-line text fields get a column; text fields allowing more than
                    ' one line are left out of both the grid and the sort list.
                    If Campo.DefinizioneCampo.RigheMax = 1 Then
                        Dim gridEdit_colTMP As New MyDataGridTextColumn
                        With gridEdit_colTMP
                            .IndiceDescrizione = 0
                            .DataField = "C" & Campo.Codice
                            .Allineamento = MyDataGridTextColumn.valAllineamento.SinistraAllineato
                            .Caption = Campo.Descrizione
                            .MaxLength = Campo.DefinizioneCampo.CaratteriMax
                            collIntestazioni.Add(.DataField, .Caption)
                            objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                            collCampi.Add(objCampo)
                        End With
                        gridEdit.Columns.Add(gridEdit_colTMP)
                    End If

                Case CampiStandard.Numero_Codice
                    ' A numeric field whose code reads "CODICE" in any case is skipped, because
                    ' the ID column above already binds Codice.
                    If Campo.Codice.ToString.ToUpper <> "CODICE" Then
                        Dim gridEdit_colTMP As New MyDataGridNumericColumn
                        With gridEdit_colTMP
                            .IndiceDescrizione = 0
                            .DataField = "C" & Campo.Codice
                            .Caption = Campo.Descrizione
                            .Definisci_Limiti(Campo.DefinizioneCampo.ValoreMax, 0, Campo.DefinizioneCampo.DecimaliMax)
                            collIntestazioni.Add(.DataField, .Caption)
                            ' Width comes from whichever is longer, the digits of ValoreMax plus
                            ' one per decimal or the caption, at 8 pixels per character: ValoreMax
                            ' 99999 with 2 decimals gives 5 + 2 = 7, which beats the caption "Qty"
                            ' (3), so 7 * 8 = 56, scaled by the screen factor.
                            If CStr(Campo.DefinizioneCampo.ValoreMax).Length + StrDup(Campo.DefinizioneCampo.DecimaliMax, "9").Length > .Caption.Length Then
                                .Width = (CStr(Campo.DefinizioneCampo.ValoreMax).Length + StrDup(Campo.DefinizioneCampo.DecimaliMax, "9").Length) * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            Else
                                .Width = .Caption.Length * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            End If
                            ' The width is then clamped to 80..200 pixels times the factor, so the
                            ' 56 of the example becomes 80.
                            If .Width > 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo Then
                                .Width = 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            ElseIf .Width < 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo Then
                                .Width = 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            End If
                            objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                            collCampi.Add(objCampo)
                        End With
                        gridEdit.Columns.Add(gridEdit_colTMP)
                    End If

                Case CampiStandard.Data_Codice
                    Dim gridEdit_colTMP As New MyDataGridTextColumn
                    With gridEdit_colTMP
                        .IndiceDescrizione = 0
                        .DataField = "C" & Campo.Codice
                        .Caption = Campo.Descrizione
                        .Allineamento = MyDataGridTextColumn.valAllineamento.Center
                        .NumberFormat = "Short Date"
                        .EnableDateTimeEditor = True
                        collIntestazioni.Add(.DataField, .Caption)

                        'Larghezza della colonna
                        .Width = .Caption.Length * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                        ' Date widths come from the caption alone with the same 80..200 clamp,
                        ' e.g. a 5-character caption gives 40 and is raised to 80, times the
                        ' factor.
                        If .Width > 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo Then
                            .Width = 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                        ElseIf .Width < 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo Then
                            .Width = 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                        End If
                        objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                        collCampi.Add(objCampo)
                    End With
                    gridEdit.Columns.Add(gridEdit_colTMP)
                Case CampiStandard.Check_Codice
                    ' Checkbox cells are matched by the strings "True" and "False", which the
                    ' value items display as the ON and OFF images.
                    Dim vi As New C1.Win.C1TrueDBGrid.ValueItem
                    Dim vi2 As New C1.Win.C1TrueDBGrid.ValueItem
                    vi.Value = True.ToString
                    vi.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
                    vi2.Value = False.ToString
                    vi2.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
                    Dim gridEdit_colTMP As New MyDataGridCheckBoxColumn
                    With gridEdit_colTMP
                        .IndiceDescrizione = 0
                        .DataField = "C" & Campo.Codice
                        .Caption = Campo.Descrizione
                        collIntestazioni.Add(.DataField, .Caption)
                        .ValueItems.Values.Add(vi)
                        .ValueItems.Values.Add(vi2)
                        objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                        collCampi.Add(objCampo)
                    End With
                    gridEdit.Columns.Add(gridEdit_colTMP)

                Case CampiStandard.Combo_Codice
                    Dim gridEdit_colTMP As New MyDataGridTextColumn
                    With gridEdit_colTMP
                        .IndiceDescrizione = 0
                        .Caption = Campo.Descrizione
                        .DataField = "C" & Campo.Codice
                        .Allineamento = MyDataGridTextColumn.valAllineamento.SinistraAllineato
                        .MaxLength = Campo.DefinizioneCampo.CaratteriMax
                        collIntestazioni.Add(.DataField, .Caption)
                        objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                        collCampi.Add(objCampo)
                    End With
                    gridEdit.Columns.Add(gridEdit_colTMP)
                    ' Choices come from Valori_List under the field code as a string, and each
                    ' row's Valore is both the stored and the displayed text; with no entry for
                    ' the code the column gets no items but is still presented as a sorted combo.
                    If GestioneArchivi.Valori_List.ContainsKey(Campo.Codice.ToString) = True Then
                        For Each Riga As DataRow In GestioneArchivi.Valori_List(Campo.Codice.ToString).Rows
                            Dim Vi As New C1.Win.C1TrueDBGrid.ValueItem
                            Vi.Value = Riga("Valore").ToString
                            Vi.DisplayValue = Riga("Valore").ToString
                            gridEdit_colTMP.ValueItems.Values.Add(Vi)
                        Next
                    End If
                    gridEdit_colTMP.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox
                Case CampiStandard.ComboDropDown_Codice
                    Dim gridEdit_colTMP As New MyDataGridTextColumn
                    With gridEdit_colTMP
                        .IndiceDescrizione = 0
                        .Caption = Campo.Descrizione
                        .DataField = "C" & Campo.Codice
                        .Allineamento = MyDataGridTextColumn.valAllineamento.SinistraAllineato
                        .MaxLength = Campo.DefinizioneCampo.CaratteriMax
                        .Tag = "NO EDIT"
                        collIntestazioni.Add(.DataField, .Caption)
                        objCampo = New GenericListClass With {.Key = gridEdit_colTMP.DataField, .Descrizione = gridEdit_colTMP.Caption}
                        collCampi.Add(objCampo)
                    End With
                    gridEdit.Columns.Add(gridEdit_colTMP)
                    ' Choices come from the field's fixed PossibiliValori list; Translate makes
                    ' the grid show DisplayValue for each stored value, and here the two are the
                    ' same text.
                    For Each voce As String In Campo.DefinizioneCampo.PossibiliValori
                        Dim Vi As New C1.Win.C1TrueDBGrid.ValueItem
                        Vi.Value = voce
                        Vi.DisplayValue = voce
                        gridEdit_colTMP.ValueItems.Values.Add(Vi)
                    Next
                    gridEdit_colTMP.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
                    gridEdit_colTMP.ValueItems.Translate = True
            End Select

        Next

        'Aggiungo la griglia
        With gridEdit
            ' The grid sits on the layout row just below the sort panel, which is on row 1.
            .PosizioneRiga = panelRecordSort.PosizioneRiga + 1
            .PosizioneColonna = 1
            .AllowDelete = False
            .AllowAddNew = False
            If CatalogoSelezionato.HasFoto = True Then
                ' Photo catalogs show fewer, taller rows: height is multiplied by 4 and then
                ' scaled by RicercaFotoPerc, e.g. 20 becomes 80 and at 50 percent becomes 40; the
                ' photo column is as wide as the row, which keeps the thumbnail cell square.
                .MaxRow = 8
                .RowHeight *= 4
                .RowHeight = .RowHeight * CatalogoSelezionato.RicercaFotoPerc / 100
                gridEdit_colImage.Width = gridEdit.RowHeight
            Else
                .MaxRow = 32
            End If
        End With
        Controls.Add(gridEdit)

        'Associo al data-set global la collezione attualmente visualizzata
        dvGrid = New DataView(GestioneArchivi.dtGestioneGlobale, String.Empty, "Codice", DataViewRowState.CurrentRows)
        gridEdit.SetDataBinding(dvGrid, "", True)

        'Riempio la combo con i criteri di ordinamento
        With cmbRecordSort
            ' Each item's Key is a column name ("Codice" or "C" plus code), so the selected value
            ' can be used directly as a DataView.Sort expression.
            .ValueMember = "Key"
            .DisplayMember = "Descrizione"
            .DataSource = collCampi
        End With

        'Definisco il bottone x l'annullamento
        With btnAnnulla
            .IndiceDescrizione = 9
            ' The cancel button goes on the row below the grid; its horizontal position is set in
            ' ConfiguraOggetti once the grid has its final width.
            .PosizioneRiga = gridEdit.PosizioneRiga + 1
        End With
        Controls.Add(btnAnnulla)

        'Configuro gli oggetti presenti nella maschera: man mano che aumenta la complessità della maschera, spostare le istruzioni in una funzione specifica
        ConfiguraOggetti()

        Visible = True

    End Sub

    ''' <summary>
    ''' Function keys are sent to the same dispatcher as the toolbar buttons.
    ''' </summary>
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        'Controlli comuni a tutte le schede
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar("SALVA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            ' "ABBANDONA" matches no Case in FunzioniToolbar, so this key has no effect in this
            ' form.
            FunzioniToolbar("ABBANDONA")
        End If
    End Sub

    Private Sub gridEdit_FetchCellStyle(sender As Object, e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs)

        ' This only proceeds for the photo column and only when the cell holds a non-null,
        ' non-empty file name.
        If Microsoft.VisualBasic.UCase(gridEdit.Columns(e.Col).DataField) = "FOTO" AndAlso gridEdit(e.Row, e.Col) IsNot System.DBNull.Value AndAlso CStr(gridEdit(e.Row, e.Col)).Length > 0 Then

            Dim PathImagesList As String = $"{ConfigurazioniSoftware.PercorsoFilesDB}" & NomeArchivio & "\Foto\"
            Dim PathImagesPreview As String = $"{ConfigurazioniSoftware.PercorsoFilesDB}" & NomeArchivio & "\Foto_Ricerca\"

            ' With per-item paths, originals and previews both live in the Foto folder plus the
            ' row's Foto_Path, with a trailing backslash added when it is missing.
            If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem = True Then
                PathImagesList &= CStr(gridEdit(e.Row, gridEdit_colImagePath.DataField))
                If PathImagesList.EndsWith("\") = False Then PathImagesList &= "\"
                PathImagesPreview = PathImagesList
            End If

            ' The preview name has apostrophes removed, while the original is looked up with the
            ' name unchanged; with per-item paths and a name without apostrophes, preview and
            ' original are therefore the same file.
            Dim PreviewFile As String = PathImagesPreview & CStr(gridEdit(e.Row, e.Col)).Replace("'", "")
            ' When no preview exists yet, one is built once from the original at the grid's row
            ' height and saved, so later fetches of the same cell only load the small file.
            If FunzioniFiles.File.TestaEsistenza(PreviewFile) = False Then
                If FunzioniFiles.File.TestaEsistenza(PathImagesList & gridEdit(e.Row, e.Col)) = True Then
                    Dim ImageMINI As New FunzioniComuni.ImageClass(PathImagesList & gridEdit(e.Row, e.Col), gridEdit.RowHeight, Nothing)
                    ImageMINI.SaveToFile(PreviewFile)
                End If
            End If

            ' If neither a preview nor an original exists, the cell keeps its plain style with no
            ' image.
            If FunzioniFiles.File.TestaEsistenza(PreviewFile) = True Then
                Dim ImageMINI As New FunzioniComuni.ImageClass(PreviewFile, 0, Nothing)
                e.CellStyle.ForegroundImage = ImageMINI.Image
                e.CellStyle.ForeGroundPicturePosition = C1.Win.C1TrueDBGrid.ForeGroundPicturePositionEnum.PictureOnly
            End If

        End If

    End Sub

    '********************************************************
    '********************* CONFIGURAZIONI *******************
    '********************************************************
    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Layout helper run once at the end of Form_Load; every size it sets depends on controls that
    ''' have already been positioned.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        'Configura gli oggetti così da uniformare margini e distanza interna
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        'Posiziono il pulsante di uscita
        btnAnnulla.Left = gridEdit.Left + gridEdit.Width - btnAnnulla.Width

        'Cerco lo sfondo da attivare
        If CatalogoSelezionato.Sfondo.Length > 0 Then
            ' The catalog's own background takes priority over the global background file.
            BackgroundImage = Image.FromFile($"{ConfigurazioniSoftware.PercorsoFilesSfondi}{CatalogoSelezionato.Sfondo}")
        ElseIf ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            ' The global background file is used only if it exists on disk.
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) = True Then
                BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
            End If
        End If

        'Definisco la grandezza della form
        Width = btnAnnulla.Left + btnAnnulla.Width + 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        ' The form ends 20 pixels to the right of and 45 pixels below the cancel button's
        ' bottom-right corner, each scaled by the screen factors.
        Height = btnAnnulla.Top + btnAnnulla.Height + 45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        'Posiziono il panel del sort centrato rispetto allo schermo
        panelRecordSort.Left = (Width - panelRecordSort.Width) / 2

        'Allineo la toolbar 
        tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
        ' The toolbar's tooltip is placed against the right edge of the form and given the
        ' toolbar's height.
        tlbStandard.ToolTip.Height = tlbStandard.Height

        'Centro rispetto allo schermo la form
        CenterToActiveScreen()

    End Sub

    '********************************************************
    '********************* GESTIONE EVENTI ******************
    '********************************************************
    Private Sub cmbRecordSort_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SelectedValue is a column name such as "C7", which sorts the view ascending; the sort
        ' applies to whatever view dvGrid holds, including a filtered one.
        dvGrid.Sort = cmbRecordSort.SelectedValue.ToString
    End Sub

    Private Sub btnFiltri_Click(sender As Object, e As EventArgs)

        ' The search dialog runs modally while this form is hidden, and it receives the shared
        ' table, the catalog structure and the column titles.
        Dim formDettagli As New Ricerca.Parametri

        '*********************************************************************************
        'Programmazione
        '*********************************************************************************
        'Imposto il codice della maschera da aprire
        With formDettagli
            'Nascondo la maschera chiamante
            Visible = False

            'Aggiorno lo stato del programma
            .MascheraDaAprire = "RICERCA"
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .collTitoli = collIntestazioni

            'Prepara collezione x il reperimento dati
            .dtArticoli = GestioneArchivi.dtGestioneGlobale

            'Informazioni sulla collezione selezionata
            .CatalogoSelezionato = CatalogoSelezionato

            'Struttura del DB sottostante
            .CatalogoStruttura = CatalogoStruttura
            .Collezione = CatalogoSelezionato.Codice
            ' The current sort column is passed in so the dialog starts from the same ordering.
            .SearchSort = cmbRecordSort.SelectedValue.ToString

            'Passo la gestione archivi al dettaglio della collezione
            .GestioneArchivi = GestioneArchivi

            ' The dialog gets the panelCampi of frmGestione as its calling container.
            .frmChiamante = frmGestione.panelCampi

            'Carico la form passando la struttura utilizzata x catalogare
            .ShowDialog()

        End With

        'Se l'utente ha cliccato sul pulsante Seleziona
        If formDettagli.bSeleziona = True Then

            'Carico l'ordinamento da sessione (solo se richiesto dicriptandolo)
            Dim sessionOrderBy As String = formDettagli.SearchSort

            'Tolgo ASC o DESC
            If sessionOrderBy.EndsWith("DESC") = True Then
                ' Removes the suffix together with its leading space: "C12 DESC" (8 characters)
                ' keeps the first 3, giving "C12".
                sessionOrderBy = sessionOrderBy.Substring(0, sessionOrderBy.Length - 5)
            ElseIf sessionOrderBy.EndsWith("ASC") = True Then
                ' "C12 ASC" (7) also gives "C12"; after that, a value longer than 3 characters
                ' loses its first and last character, e.g. 5 characters become the middle 3.
                sessionOrderBy = sessionOrderBy.Substring(0, sessionOrderBy.Length - 4)
            End If

            'Elimino eventuali zeri davanti
            If sessionOrderBy.Length > 3 Then sessionOrderBy = sessionOrderBy.Substring(1, sessionOrderBy.Length - 2)

            ' The filters chosen in the dialog replace this form's collections, and GetFilters
            ' then applies them.
            collFiltri_Esatti = formDettagli.collFiltri_Esatti
            collFiltri_Parziali = formDettagli.collFiltri_Parziali
            collFiltri_GridCombo = formDettagli.collFiltri_GridCombo

            'Ricreo il dataview lanciando il filtro
            dvGrid = ConfigurazioniSoftware.GetFilters(CatalogoSelezionato.Codice, GestioneArchivi.dtGestioneGlobale, collFiltri_Esatti, collFiltri_GridCombo, collFiltri_Parziali)
            AdvancedFiltersString = dvGrid.RowFilter
            gridEdit.SetDataBinding(dvGrid, "", True)
        End If

        'Distruggo l'oggetto
        formDettagli.Dispose()
        ' The dialog is disposed whether or not a search was confirmed.
        formDettagli = Nothing

        ' The form is shown again in both cases, confirmed or cancelled.
        Visible = True

    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub tlbBtnSalva_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("SALVA")
    End Sub

    Private Sub tlbBtnExcel_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("EXCEL")
    End Sub

    '********************************************************
    '*********************** FUNZIONI TOOLBAR  **************
    '********************************************************
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        ' Single dispatcher shared by the toolbar buttons and Form_KeyDown, selected by code
        ' string; an unknown code does nothing.
        Select Case CodiceFunzione
            'TOOLBAR STANDARD
            Case "HELP" 'HELP********************************************************
                ' Both language branches start help with the same empty argument.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("")
                Else
                    ConfigurazioniSoftware.Help_Avvia("")
                End If
            Case "SALVA" 'SALVA********************************************************
                Cursor = Cursors.WaitCursor

                ' The current row index is kept so the cursor position can be restored after the
                ' save loop.
                Dim _Riga As Integer = gridEdit.Row
                ' UpdateData pushes any cell still being edited into the view; the table's changes
                ' are then accepted, so every row in it is marked unchanged before the copy.
                gridEdit.UpdateData()

                'Accetto le modifiche
                dvGrid.Table.AcceptChanges()

                'Salvo articoli
                For Each riga As DataRowView In dvGrid
                    'Recupero informazioni sulla riga da scrivere 
                    Dim IndiceProgressivo As Double = riga.Item("Codice")
                    ' Records are split into tables of RecordMAX rows, and the index is found by
                    ' rounding up: with RecordMAX 1000, Codice 1500 gives 1.5, rounded up to 2,
                    ' while Codice 1000 stays in 1.
                    Dim IndiceGestione As Integer = Math.Ceiling(IndiceProgressivo / ConfigurazioniSoftware.RecordMAX)
                    ' Rows.Find searches the partition table by its primary key, using the row's
                    ' Codice.
                    Dim rowGestione As DataRow = GestioneArchivi.Gestione_List(IndiceGestione).Rows.Find(IndiceProgressivo)
                    'Copio i dati dalla riga di ricerca x il salvataggio su DB
                    For Each colonna As DataColumn In rowGestione.Table.Columns
                        ' Only columns that exist in both tables are copied; after the copy, the
                        ' row's whole partition table is written with SaveTable, once for every
                        ' row in the view.
                        If riga.DataView.Table.Columns.Contains(colonna.ColumnName) = True Then
                            rowGestione.Item(colonna.ColumnName) = riga.Item(colonna.ColumnName)
                        End If
                    Next
                    'Salvo la riga aggiornata
                    GestioneArchivi.SaveTable(NomeArchivio, GestioneArchivi.Gestione_List(IndiceGestione))
                Next
                ' After saving, the grid returns to the row it was on and the cursor goes back to
                ' normal.
                gridEdit.Row = _Riga
                Cursor = Cursors.Default
            Case "EXCEL"
                Visible = False
                ' The export dialog receives the live grid, so the export follows its current
                ' filter and sort, plus the default photo folder; this form is hidden until the
                ' dialog closes.
                Dim frmExport As New Excel.ExportGrid With {
                    .ConfigurazioniSoftware = ConfigurazioniSoftware,
                    .GridToExport = gridEdit,
                    .ImagePathDefault = $"{ConfigurazioniSoftware.PercorsoFilesDB}" & NomeArchivio & "\Foto\"
                }
                frmExport.ShowDialog()
                frmExport.Dispose()
                Visible = True
        End Select
    End Sub

End Class
