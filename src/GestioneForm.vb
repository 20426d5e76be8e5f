' Hosts an archive editor that pairs a search grid (Ricerca.Articolo) with an edit panel
' (Gestione) and arranges them in one of five layouts chosen by LayoutType. Form_Load reads the
' catalogue and its field structure for NomeArchivio, sizes both controls, initializes the edit
' panel before the search control, builds the toolbar, then opens the first record or starts a new
' one. The search control raises ItemOpen, which loads the matching row of the shared
' dtGestioneGlobale table into the edit panel. The edit panel raises ItemSave, which refreshes the
' search list. Toolbar buttons forward command strings to FunzioniToolbar on one control or the
' other. In the FinestraSchedaStard layout the search grid lives in a separate SearchForm window,
' which is hidden after each record is opened.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports C1.Win.C1TrueDBGrid
Imports Configurazioni.Enums
Imports Configurazioni

''' <summary>
''' GestioneArchivi, NomeArchivio and LayoutType are all read in Form_Load, so they must be set
''' before the form loads; setting them afterwards does not rebuild the controls or the toolbar.
''' </summary>
Public Class GestioneForm
    Inherits MyForm

    ''' <summary>
    ''' Its dtGestioneGlobale table is the shared data source: Form_Load may add photo columns to it
    ''' and wraps it in the search control's DataView, and ItemOpen selects rows from it by Codice.
    ''' </summary>
    Private _GestioneArchivi As Archivi
    Public Property GestioneArchivi() As Archivi
        Get
            Return _GestioneArchivi
        End Get
        Set(ByVal Value As Archivi)
            _GestioneArchivi = Value
        End Set
    End Property

    ''' <summary>
    ''' Key used to look up the catalogue in Form_Load; it is also copied to both the edit panel and
    ''' the search control.
    ''' </summary>
    Private _NomeArchivio As String
    Public Property NomeArchivio() As String
        Get
            Return _NomeArchivio
        End Get
        Set(ByVal Value As String)
            _NomeArchivio = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by Form_Load, Form_Resize, ApplyToolbarLayoutState and ItemOpen to decide placement,
    ''' toolbar content and whether the search window is hidden.
    ''' </summary>
    Private _LayoutType As GestioneArchiviLayout
    Public Property LayoutType() As GestioneArchiviLayout
        Get
            Return _LayoutType
        End Get
        Set(ByVal Value As GestioneArchiviLayout)
            _LayoutType = Value
        End Set
    End Property

    ''' <summary>
    ''' Added to this form in most layouts; in FinestraSchedaStard it ends up inside FormSearch
    ''' instead.
    ''' </summary>
    Private ReadOnly SearchControl As Ricerca.Articolo = New Ricerca.Articolo
    Private ReadOnly EditingForm As Gestione = New Gestione
    ''' <summary>
    ''' Shown only in the FinestraSchedaStard layout; in that layout its ResizeEnd event also runs
    ''' Form_Resize.
    ''' </summary>
    Private ReadOnly FormSearch As SearchForm = New SearchForm

    ''' <summary>
    ''' MenuBarTab holds the main command buttons. MenuBarMuoviTab holds the navigation buttons and,
    ''' outside FinestraSchedaStard, Filtra and Opzioni. tlbBtnPrimo, tlbBtnPrecedente and the other
    ''' navigation buttons belong to tlbStandard itself, not to the fields below.
    ''' </summary>
    Private ReadOnly tlbStandard As MyBubbleBar = New MyBubbleBar
    ''' <summary>
    ''' Filtra and Opzioni are placed on MenuBarMuoviTab, so ReorderToolbarButtons finds them
    ''' missing from MenuBarTab and leaves them where they are.
    ''' </summary>
    Private ReadOnly tlbBtnFiltra As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnOpzioni As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnHome As MyBubbleBarButton = New MyBubbleBarButton

    ''' <summary>
    ''' Trova is added to the bar only in FinestraSchedaStard; in every other layout it never gets a
    ''' click handler.
    ''' </summary>
    Private ReadOnly tlbBtnNuovo As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnClona As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnTrova As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnSalva As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnAbbandona As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnElimina As MyBubbleBarButton = New MyBubbleBarButton
    ''' <summary>
    ''' Show and Hide form a pair: both stay hidden unless some field has HasNoDigit set, and each
    ''' click swaps which of the two is visible.
    ''' </summary>
    Private ReadOnly tlbBtnShowFields As MyBubbleBarButton = New MyBubbleBarButton
    Private ReadOnly tlbBtnHideFields As MyBubbleBarButton = New MyBubbleBarButton

    ''' <summary>
    ''' Captured only at the very end of Form_Load. Until then they stay 0, which Form_Resize uses
    ''' to ignore resizes that happen during loading.
    ''' </summary>
    Private OriginalWidth As Integer
    Private OriginalHeight As Integer

    ''' <summary>
    ''' Its Tag, "CLOSE" or "OPEN", stores the toggle state that PicOpenCloseTab_Click reads. It is
    ''' created invisible.
    ''' </summary>
    Private ReadOnly picOpenCloseTab As PictureBox = New PictureBox()

    Private Const ToolbarButtonSpacing As Integer = 6
    Private Const BottomMargin As Integer = 8

    ''' <summary>
    ''' Can be called more than once for the same button without creating duplicates. The Contains
    ''' check prevents a second copy in the bar. Removing the handler before adding it leaves
    ''' exactly one subscription, because delegates built from the same method and target compare
    ''' equal. An empty tooltip keeps the previous text. An empty key, or no configuration, clears
    ''' the image.
    ''' </summary>
    Private Sub AddToolbarButton(ByVal button As CommandBarButton, _
                                 ByVal key As String, _
                                 ByVal tooltip As String, _
                                 Optional ByVal clickHandler As EventHandler = Nothing)

        If button Is Nothing Then Return

        If Not String.IsNullOrEmpty(tooltip) Then
            button.ToolTipText = tooltip
        End If

        If Not String.IsNullOrEmpty(key) AndAlso ConfigurazioniSoftware IsNot Nothing Then
            button.Image = ConfigurazioniSoftware.GetToolbarImage(key)
        Else
            button.Image = Nothing
        End If

        If Not tlbStandard.MenuBarTab.Items.Contains(button) Then
            tlbStandard.MenuBarTab.Items.Add(button)
        End If

        If clickHandler IsNot Nothing Then
            RemoveHandler button.Click, clickHandler
            AddHandler button.Click, clickHandler
        End If

    End Sub

    ''' <summary>
    ''' Centres a bar's button rows horizontally. Each slot is 12% of the client width, but never
    ''' narrower than the standard bar height. All items are counted, including hidden ones. Example
    ''' with client width 2000 and 8 items: width 240, total 1920 + 7×6 = 1962, start (2000−1962)/2
    ''' = 19. With width 1000: total 120×8 + 42 = 1002, start −1, which is clamped to 12.
    ''' </summary>
    Private Sub AlignBubbleBar(ByVal bubbleBar As MyBubbleBar)
        If bubbleBar Is Nothing Then
            Return
        End If

        ' Math.Max(1, …) treats an empty tab as one slot, so the total width never goes negative.
        Dim visibleButtons As Integer = Math.Max(1, bubbleBar.MenuBarTab.Items.Count)
        Dim buttonWidth As Integer = Math.Max(MyObjDefinition.HeightStd.BubbleBar, _
                                              CInt(Me.ClientSize.Width * 0.12))
        Dim totalWidth As Integer = (buttonWidth * visibleButtons) + (ToolbarButtonSpacing * Math.Max(0, visibleButtons - 1))
        Dim startX As Integer = CInt((Me.ClientSize.Width - totalWidth) / 2)

        bubbleBar.MenuBarTab.DesiredLocation = New PointF(Math.Max(12, startX), bubbleBar.Location.Y)

        ' The second row sits one standard bar height below the first. Because this runs after
        ' ApplyToolbarLayoutState in Form_Load and Form_Resize, its visibility choice for
        ' MenuBarMuoviTab is the one that finally applies.
        If bubbleBar.MenuBarMuoviTab.Items.Count > 0 Then
            bubbleBar.MenuBarMuoviTab.Visibility = ElementVisibility.Visible
            Dim moveButtonCount As Integer = Math.Max(1, bubbleBar.MenuBarMuoviTab.Items.Count)
            Dim moveTotalWidth As Integer = (buttonWidth * moveButtonCount) + (ToolbarButtonSpacing * Math.Max(0, moveButtonCount - 1))
            Dim moveStartX As Integer = CInt((Me.ClientSize.Width - moveTotalWidth) / 2)
            bubbleBar.MenuBarMuoviTab.DesiredLocation = New PointF(Math.Max(12, moveStartX), bubbleBar.Location.Y + MyObjDefinition.HeightStd.BubbleBar)
        Else
            bubbleBar.MenuBarMuoviTab.Visibility = ElementVisibility.Hidden
        End If

    End Sub

    Private Sub CenterToolbarButtons()

        AlignBubbleBar(tlbStandard)

    End Sub

    ''' <summary>
    ''' Only MenuBarMuoviTab's visibility varies. It is forced hidden in FinestraSchedaStard; in
    ''' other layouts it is shown only when it has items.
    ''' </summary>
    Private Sub ApplyToolbarLayoutState()
        Select Case Me.LayoutType

            Case GestioneArchiviLayout.FinestraSchedaStard
                tlbStandard.MenuBarTab.Visibility = ElementVisibility.Visible
                tlbStandard.MenuBarMuoviTab.Visibility = ElementVisibility.Hidden

            Case Else
                tlbStandard.MenuBarTab.Visibility = ElementVisibility.Visible
                If tlbStandard.MenuBarMuoviTab.Items.Count > 0 Then
                    tlbStandard.MenuBarMuoviTab.Visibility = ElementVisibility.Visible
                Else
                    tlbStandard.MenuBarMuoviTab.Visibility = ElementVisibility.Hidden
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Puts the listed buttons in a fixed order by removing them and then appending them in list
    ''' order. Items not in the list, or not in MenuBarTab (such as Filtra and Opzioni), keep their
    ''' place ahead of the listed ones. Running it again gives the same order, so Form_Load can call
    ''' it twice.
    ''' </summary>
    Private Sub ReorderToolbarButtons()

        Dim desiredOrder As List(Of CommandBarButton) = New List(Of CommandBarButton)
        Dim orderedButtons As CommandBarButton() = New CommandBarButton() {
            tlbBtnHelp,
            tlbBtnNuovo,
            tlbBtnClona,
            tlbBtnTrova,
            tlbBtnSalva,
            tlbBtnAbbandona,
            tlbBtnElimina,
            tlbBtnExcel,
            tlbBtnShowFields,
            tlbBtnHideFields,
            tlbBtnHome,
            tlbBtnFiltra,
            tlbBtnOpzioni
        }

        For Each button As CommandBarButton In orderedButtons
            If button Is Nothing Then Continue For
            If tlbStandard.MenuBarTab.Items.Contains(button) Then
                desiredOrder.Add(button)
            End If
        Next

        ' Nothing from the list is on the bar, so the bar is left exactly as it is.
        If desiredOrder.Count = 0 Then Return

        For Each button As CommandBarButton In desiredOrder
            If tlbStandard.MenuBarTab.Items.Contains(button) Then
                tlbStandard.MenuBarTab.Items.Remove(button)
            End If
        Next

        For Each button As CommandBarButton In desiredOrder
            tlbStandard.MenuBarTab.Items.Add(button)
        Next

        CenterToolbarButtons()

    End Sub

    ''' <summary>
    ''' Returns 470 px scaled by DPI, capped at 45% of the width and floored at 25%. A DPI below 96
    ''' counts as a scale of 1. Examples at 96 DPI: width 1600 gives 470; width 800 is capped to
    ''' 360; width 2400 is floored to 600. At 144 DPI with width 1000, 705 is capped to 450.
    ''' </summary>
    Private Function GetSearchControlWidth(ByVal clientWidth As Integer) As Integer

        Dim scaleFactor As Double
        Using gg As System.Drawing.Graphics = Me.CreateGraphics()
            scaleFactor = Math.Max(1.0, gg.DpiX / 96)
        End Using
        Dim desiredWidth As Integer = CInt(470 * scaleFactor)
        Dim maxSearchWidth As Integer = CInt(clientWidth * 0.45)
        Dim result As Integer = Math.Min(maxSearchWidth, desiredWidth)
        Return Math.Max(CInt(clientWidth * 0.25), result)

    End Function

    ''' <summary>
    ''' Uses the same offset as SearchControl.Top in Form_Load, so in the layouts that compute it
    ''' this way the edit panel starts level with the search area.
    ''' </summary>
    Private Function EditingFormTopBelowToolbar() As Integer

        Return tlbStandard.Top + tlbStandard.MaximumSize.Height + 25

    End Function

    ''' <summary>
    ''' Order matters here: geometry first, then the edit panel's Initialize (the search control
    ''' needs its panelCampi and collTitoli), then the search control, then the toolbar, and finally
    ''' opening the first record.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Fills the active monitor: top and height come from the working area, which excludes the
        ' taskbar; left and width come from the full bounds.
        Me.StartPosition = FormStartPosition.Manual
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable

        Me.Top = MyUiScale.ActiveMonitor.WorkingArea.Top
        Me.Left = MyUiScale.ActiveMonitor.Bounds.Left
        Me.Width = MyUiScale.ActiveMonitor.Bounds.Width
        Me.Height = MyUiScale.ActiveMonitor.WorkingArea.Height

        ' Client sizes are taken after the window has been resized, and all layout arithmetic
        ' below uses them.
        Dim w As Integer = Me.ClientSize.Width
        Dim h As Integer = Me.ClientSize.Height

        Dim catSelect As CatalogoClass = New Cataloghi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.GetCatalogo(NomeArchivio)
        ' The catalogue's Codice selects the field structure, which is handed to both controls and
        ' scanned later for HasNoDigit.
        Dim catStruttura As List(Of CampoClass) = New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.Load(catSelect.Codice)

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        Me.Text = String.Format("{0}", catSelect.Descrizione)

        SearchControl.LayoutType = Me.LayoutType

        ' In FinestraSchedaStard the search control is placed later, inside FormSearch, level with
        ' EditingForm.Top.
        If (Me.LayoutType <> GestioneArchiviLayout.FinestraSchedaStard) Then
            SearchControl.Top = tlbStandard.Top + tlbStandard.MaximumSize.Height + 25
            SearchControl.Width = GetSearchControlWidth(w)
        End If

        Select Case Me.LayoutType

            ' The search grid is on the left and the editor is 2 px to its right, with a 2% right
            ' margin. Example with w=1600, search Left 0 and width 470: editor Left 472, width
            ' 1600 − 472 − 32 = 1096.
            Case GestioneArchiviLayout.TabellaFinestraAffiancato

                tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

                With EditingForm
                    .Left = SearchControl.Left + SearchControl.Width + 2
                    .Width = w - .Left - CInt(w * 0.02)
                    .Top = SearchControl.Top
                    .Height = h - .Top - BottomMargin
                End With

                SearchControl.Height = h - SearchControl.Top - BottomMargin

            ' The search grid is pinned to the right with a 2% margin. Example with w=1600: search
            ' Left 1098, editor width 1600 − 470 − 32 = 1098. The editor's Left is not set here.
            Case GestioneArchiviLayout.FinestraAffiancatoTabella
                SearchControl.Left = w - SearchControl.Width - CInt(w * 0.02)

                With EditingForm
                    .Width = w - SearchControl.Width - CInt(w * 0.02)
                    .Top = SearchControl.Top
                    .Height = h - .Top - BottomMargin
                End With

                SearchControl.Height = h - SearchControl.Top - BottomMargin

                tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

            ' The search grid spans the full width with 15% of the height, and the editor sits
            ' below it after a 5% gap. Example with h=900: grid height 135, editor top = grid top
            ' + 135 + 45.
            Case GestioneArchiviLayout.TabellaScorrevoleFinestra

                With SearchControl
                    .Width = w
                    .Height = CInt(h * 0.15)
                End With

                With EditingForm
                    .Top = SearchControl.Top + SearchControl.Height + CInt(h * 0.05)
                    .Width = SearchControl.Width
                    .Height = h - .Top - BottomMargin
                End With

                tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

            ' The search grid sits at the bottom: with h=900 its top is 900 − 135 − 8 = 757. The
            ' editor runs from under the toolbar down to 2% (18 px) above the grid.
            Case GestioneArchiviLayout.FinestraScorrevoleTabella

                tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)

                With SearchControl
                    .Width = w
                    .Height = CInt(h * 0.15)
                    .Top = h - .Height - BottomMargin
                End With

                With EditingForm
                    .Top = EditingFormTopBelowToolbar()
                    .Width = SearchControl.Width
                    .Height = SearchControl.Top - .Top - CInt(h * 0.02)
                End With

            Case GestioneArchiviLayout.FinestraSchedaStard

                With EditingForm
                    .Top = EditingFormTopBelowToolbar()
                    .Width = w
                    .Height = h - .Top - BottomMargin
                End With

        End Select

        ' The edit panel must be initialized here, because SearchControl.frmChiamante and
        ' collTitoli are read from it further down.
        With EditingForm
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .NomeArchivio = NomeArchivio
            .GestioneArchivi = GestioneArchivi
            .CatalogoSelezionato = catSelect
            .CatalogoStruttura = catStruttura
            .Initialize()
        End With

        Me.Controls.Add(EditingForm)

        ' ImageChange updates the search grid's image, ItemSave refreshes the search list, and
        ' KeyDown forwards shortcut keys to this form's buttons.
        AddHandler EditingForm.ImageChange, AddressOf SearchControl.GridRicerca_ImageChange
        AddHandler EditingForm.ItemSave, AddressOf ItemSave
        AddHandler EditingForm.KeyDown, AddressOf EditingForm_KeyDown

        Select Case Me.LayoutType

            Case GestioneArchiviLayout.FinestraSchedaStard

                tlbStandard.tlbBtnTrova.Visibility = ElementVisibility.Visible

                ' The search window gets its own local toolbar. Its Filtra and Opzioni buttons
                ' share the handlers that act on SearchControl.
                Dim tlbSearch As MyBubbleBar = New MyBubbleBar
                Dim tlbFiltra As MyBubbleBarButton = New MyBubbleBarButton
                Dim tlbOpzioni As MyBubbleBarButton = New MyBubbleBarButton


                ' Adding SearchControl to FormSearch.Controls below re-parents it, so it ends up
                ' inside FormSearch rather than this form.
                Me.Controls.Add(SearchControl)
                ' Toolbar di sistema per la ricerca
                tlbOpzioni.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(16)
                tlbOpzioni.Image = ConfigurazioniSoftware.ToolbarImageList("OPZIONI")
                tlbSearch.MenuBarTab.Items.Add(tlbOpzioni)
                AddHandler tlbOpzioni.Click, AddressOf tlbBtnOpzioni_Click

                tlbFiltra.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Filtra)
                tlbFiltra.Image = ConfigurazioniSoftware.ToolbarImageList("FILTRA")
                tlbSearch.MenuBarTab.Items.Add(tlbFiltra)
                AddHandler tlbFiltra.Click, AddressOf tlbBtnFiltra_Click

                With FormSearch
                    .FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
                    .Width = Me.Width
                    .Height = Me.Height
                    .ConfigurazioniSoftware = ConfigurazioniSoftware
                    .Controls.Add(tlbSearch)
                    .Controls.Add(SearchControl)
                End With

                AlignBubbleBar(tlbSearch)

                AddHandler FormSearch.ResizeEnd, AddressOf Form_Resize

                With SearchControl
                    .Top = EditingForm.Top
                    .Left = 0
                    .Width = FormSearch.ClientSize.Width
                    ' Math.Max keeps the height at zero or more when the EditingForm top is below
                    ' FormSearch's client height.
                    .Height = Math.Max(0, FormSearch.ClientSize.Height - .Top - BottomMargin)
                End With

                ' Show(Me) makes FormSearch an owned window of this form. It is moved to this
                ' form's corner after it has been shown.
                FormSearch.Show(Me)

                With FormSearch
                    .Left = Me.Left
                    .Top = Me.Top
                End With

                ' With an empty table there is nothing to search, so the window stays hidden until
                ' Trova makes it visible again.
                If GestioneArchivi.dtGestioneGlobale.Rows.Count = 0 Then
                    FormSearch.Visible = False
                End If
            Case Else
                Me.Controls.Add(SearchControl)

                ' Toolbar di sistema per la ricerca
                tlbBtnOpzioni.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(16)
                tlbBtnOpzioni.Image = ConfigurazioniSoftware.ToolbarImageList("OPZIONI")
                ' Outside FinestraSchedaStard, Opzioni and Filtra share the second row with the
                ' navigation buttons, and all of them drive SearchControl.
                tlbStandard.MenuBarMuoviTab.Items.Add(tlbBtnOpzioni)
                AddHandler tlbBtnOpzioni.Click, AddressOf tlbBtnOpzioni_Click

                tlbBtnFiltra.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Filtra)
                tlbBtnFiltra.Image = ConfigurazioniSoftware.ToolbarImageList("FILTRA")
                tlbStandard.MenuBarMuoviTab.Items.Add(tlbBtnFiltra)
                AddHandler tlbBtnFiltra.Click, AddressOf tlbBtnFiltra_Click

                AddHandler tlbStandard.tlbBtnPrimo.Click, AddressOf tlbBtnPrimo_Click
                AddHandler tlbStandard.tlbBtnPrecedente.Click, AddressOf tlbBtnPrecedente_Click
                AddHandler tlbStandard.tlbBtnSuccessivo.Click, AddressOf tlbBtnSuccessivo_Click
                AddHandler tlbStandard.tlbBtnUltimo.Click, AddressOf tlbBtnUltimo_Click

                ' Hidden and given zero size so that it takes no room in the bar.
                tlbStandard.tlbBtnTrova.Visibility = ElementVisibility.Hidden
                tlbStandard.tlbBtnTrova.AutoSize = False
                tlbStandard.tlbBtnTrova.Size = New Size(0, 0)

                ' A 32 px square, centred vertically on the toolbar and aligned with the search
                ' control's left edge.
                With picOpenCloseTab
                    .Height = 32
                    .Top = tlbStandard.Top + CInt((tlbStandard.MaximumSize.Height - .Height) / 2)
                    .Left = SearchControl.Left
                    .Width = .Height
                    .SizeMode = PictureBoxSizeMode.Zoom
                    .Image = ConfigurazioniSoftware.ToolbarImageList("CLOSETAB")
                    .Cursor = Cursors.Hand
                    .Visible = False
                    .Tag = "CLOSE"
                End With

                Me.Controls.Add(picOpenCloseTab)

                AddHandler picOpenCloseTab.Click, AddressOf PicOpenCloseTab_Click
        End Select

        With SearchControl
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .NomeArchivio = NomeArchivio
            .GestioneArchivi = GestioneArchivi
            .CatalogoSelezionato = catSelect
            .CatalogoStruttura = catStruttura
            .frmChiamante = EditingForm.panelCampi.Controls(0)
            .collTitoli = EditingForm.collTitoli

            ' With an empty table, dvRicerca is never assigned and the search control's Initialize
            ' is not called.
            If GestioneArchivi.dtGestioneGlobale.Rows.Count > 0 Then
                ' Image-typed photo columns are added to the shared table only once, guarded by
                ' Contains, and only for catalogues flagged HasFoto.
                If catSelect.HasFoto AndAlso Not GestioneArchivi.dtGestioneGlobale.Columns.Contains("Foto_Image") Then
                    GestioneArchivi.dtGestioneGlobale.Columns.Add("Foto_Image", GetType(System.Drawing.Image))
                End If
                If catSelect.HasFoto AndAlso Not GestioneArchivi.dtGestioneGlobale.Columns.Contains("Foto_Image2") Then
                    GestioneArchivi.dtGestioneGlobale.Columns.Add("Foto_Image2", GetType(System.Drawing.Image))
                End If
                ' An unfiltered, unsorted view of the current rows: deleted rows are left out and
                ' modified rows show their new values.
                .dvRicerca = New DataView(GestioneArchivi.dtGestioneGlobale, String.Empty, String.Empty, DataViewRowState.CurrentRows)
                .Initialize()
            End If
        End With

        ' Each tooltip combines the localized description with the name of the shortcut key, for
        ' example "Help (F1)" if the Help key is F1.
        AddToolbarButton(tlbBtnHelp, "HELP", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")", _
                         AddressOf tlbBtnHelp_Click)

        AddToolbarButton(tlbBtnNuovo, "NUOVO", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Nuovo) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Nuovo.ToString & ")", _
                         AddressOf tlbBtnNuovo_Click)

        AddToolbarButton(tlbBtnClona, "CLONA", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Clona) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Clona.ToString & ")", _
                         AddressOf tlbBtnClona_Click)

        ' Trova is added only where the search grid lives in its own window.
        Select Case Me.LayoutType

            Case GestioneArchiviLayout.FinestraSchedaStard
                AddToolbarButton(tlbBtnTrova, "TROVA", _
                                 ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Trova) & _
                                 " (" & ConfigurazioniSoftware.Constants.Key.Ricerca.ToString & ")", _
                                 AddressOf tlbBtnTrova_Click)

        End Select

        AddToolbarButton(tlbBtnSalva, "SALVA", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Salva) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Salva.ToString & ")", _
                         AddressOf tlbBtnSalva_Click)

        AddToolbarButton(tlbBtnAbbandona, "ABBANDONA", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Abbandona) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Abbandona.ToString & ")", _
                         AddressOf tlbBtnAbbandona_Click)

        AddToolbarButton(tlbBtnElimina, "ELIMINA", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Elimina) & _
                         " (" & ConfigurazioniSoftware.Constants.Key.Elimina.ToString & ")", _
                         AddressOf tlbBtnElimina_Click)

        AddToolbarButton(tlbBtnExcel, "EXCEL", ConfigurazioniSoftware.DescrizioniInLingua(59), AddressOf tlbBtnExcel_Click)

        ' The Show and Hide buttons are added hidden and without an image, bypassing
        ' AddToolbarButton's image lookup. The scan below gives them images when needed.
        tlbBtnShowFields.Image = Nothing
        tlbBtnShowFields.Visibility = ElementVisibility.Hidden
        If Not tlbStandard.MenuBarTab.Items.Contains(tlbBtnShowFields) Then
            tlbStandard.MenuBarTab.Items.Add(tlbBtnShowFields)
        End If
        AddHandler tlbBtnShowFields.Click, AddressOf tlbBtnShowFields_Click

        tlbBtnHideFields.Image = Nothing
        tlbBtnHideFields.Visibility = ElementVisibility.Hidden
        If Not tlbStandard.MenuBarTab.Items.Contains(tlbBtnHideFields) Then
            tlbStandard.MenuBarTab.Items.Add(tlbBtnHideFields)
        End If
        AddHandler tlbBtnHideFields.Click, AddressOf tlbBtnHideFields_Click

        ' Home is labelled with the Annulla description, and its click closes the form.
        AddToolbarButton(tlbBtnHome, "HOME", _
                         ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla), _
                         AddressOf tlbBtnHome_Click)

        ReorderToolbarButtons()

        ' The toolbar is added only after both content controls; the layout state and centring are
        ' then applied to the finished bar.
        Me.Controls.Add(tlbStandard)
        ApplyToolbarLayoutState()
        CenterToolbarButtons()

        AddHandler SearchControl.ItemOpen, AddressOf ItemOpen

        ' The first field with HasNoDigit makes Show visible and loads both images. Hide stays
        ' hidden until Show is clicked.
        For Each campo As CampoClass In catStruttura
            If campo.DefinizioneCampo.HasNoDigit Then
                tlbBtnShowFields.Visibility = ElementVisibility.Visible
                tlbBtnShowFields.Image = ConfigurazioniSoftware.ToolbarImageList("SHOW")
                tlbBtnHideFields.Image = ConfigurazioniSoftware.ToolbarImageList("HIDE")
                Exit For
            End If
        Next

        ' Right-aligns the tooltip area, keeping the bar's left offset as a margin. Example:
        ' client 1600, bar Left 10, tooltip 300 gives 1600 − 20 − 300 = 1280.
        tlbStandard.ToolTip.Left = Me.ClientSize.Width - (tlbStandard.Left * 2) - tlbStandard.ToolTip.Width

        ' Runs again because the Show button's visibility may have changed since the first pass.
        ReorderToolbarButtons()
        ApplyToolbarLayoutState()

        ' Set last, so any ResizeEnd before this point is ignored by Form_Resize.
        OriginalWidth = Me.Width
        OriginalHeight = Me.Height

        ' In FinestraSchedaStard no record is opened here; the user picks one from FormSearch.
        ' Other layouts open the first row, or start a new item when the table is empty, with
        ' EditingForm.IsFirstArticolo true for the duration of that call.
        Select Case Me.LayoutType
            Case GestioneArchiviLayout.FinestraSchedaStard

            Case Else
                EditingForm.IsFirstArticolo = True

                If GestioneArchivi.dtGestioneGlobale.Rows.Count > 0 Then
                    tlbBtnPrimo_Click(Nothing, Nothing)
                Else
                    tlbBtnNuovo_Click(Nothing, Nothing)
                End If
                EditingForm.IsFirstArticolo = False
        End Select

    End Sub

    ''' <summary>
    ''' This form's own flag, separate from EditingForm.IsFirstArticolo. It is true until ItemOpen
    ''' loads a record with a positive ID, and it is passed to GetData negated, so only the first
    ''' load receives False.
    ''' </summary>
    Private IsFirstArticolo As Boolean = True
    ''' <summary>
    ''' EditingForm raises this with the saved item's ID; the search list reloads and is given that
    ''' ID.
    ''' </summary>
    Private Sub ItemSave(ByVal ItemID As Integer)

        SearchControl.RefreshDataSource(ItemID)

    End Sub

    ''' <summary>
    ''' The edit panel hands on the keys of the toolbar buttons that live here: each runs its button's
    ''' click, which does nothing in a layout where the button has no handler.
    ''' </summary>
    Private Sub EditingForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        ' Keys that match none of the configured constants are ignored.
        Select Case e.KeyCode
            Case ConfigurazioniSoftware.Constants.Key.Ricerca
                tlbBtnTrova.PerformClick()
            Case ConfigurazioniSoftware.Constants.Key.PreviousItem
                tlbStandard.tlbBtnPrecedente.PerformClick()
            Case ConfigurazioniSoftware.Constants.Key.NextItem
                tlbStandard.tlbBtnSuccessivo.PerformClick()
        End Select

    End Sub

    ''' <summary>
    ''' Toggles the search grid. Closing moves the editor onto the grid's position and widens it by
    ''' the grid's width; opening reverses that. Example with grid Left 0 and width 470, editor Left
    ''' 472 and width 1096: closing gives Left 0 and width 1566; opening then gives Left 470 and
    ''' width 1096.
    ''' </summary>
    Private Sub PicOpenCloseTab_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        With picOpenCloseTab
            Select Case .Tag.ToString
                Case "CLOSE"
                    EditingForm.Left = SearchControl.Left
                    EditingForm.Top = SearchControl.Top
                    EditingForm.Width += SearchControl.Width
                    SearchControl.Visible = False
                    .Image = ConfigurazioniSoftware.ToolbarImageList("OPENTAB")
                    .Tag = "OPEN"
                Case Else
                    EditingForm.Left = SearchControl.Left + SearchControl.Width
                    EditingForm.Top = SearchControl.Top
                    EditingForm.Width -= SearchControl.Width
                    SearchControl.Visible = True
                    .Image = ConfigurazioniSoftware.ToolbarImageList("CLOSETAB")
                    .Tag = "CLOSE"
            End Select
        End With

        ' The editor re-lays out its contents for its new width.
        EditingForm.ResizeForm()

    End Sub

    ''' <summary>
    ''' Runs at the end of a drag, not on every size change, and also for FormSearch's ResizeEnd.
    ''' ResizeRate is the percentage of shrinkage from the loaded width: Original 1600 resized to
    ''' 1200 gives 25, resized to 2000 gives −25.
    ''' </summary>
    Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        ' Skips resizes before Form_Load finishes, and also avoids dividing by zero.
        If OriginalWidth = 0 Then
            Exit Sub
        End If

        Dim ResizeRate As Integer = CInt(((OriginalWidth - Me.Width) / OriginalWidth) * 100I)

        ConfigurazioniSoftware.ConfigurazioneStandardSingleObj(Me, tlbStandard, Nothing, ResizeRate)

        Select Case Me.LayoutType
            Case GestioneArchiviLayout.FinestraSchedaStard
                ' The grid here lives in FormSearch, so its rate is computed from that window's
                ' own OriginalWidth and current width.
                SearchControl.ResizeForm(CInt(((FormSearch.OriginalWidth - FormSearch.Width) / FormSearch.OriginalWidth) * 100I))
            Case Else
                SearchControl.Width = GetSearchControlWidth(Me.ClientSize.Width)
                SearchControl.ResizeForm(ResizeRate)
        End Select

        Dim w As Integer = Me.ClientSize.Width
        Dim h As Integer = Me.ClientSize.Height
        ' A 2% side margin, for example 32 px at a client width of 1600.
        Dim MarginX As Integer = w * 0.02
        Dim SearchWidth As Integer = GetSearchControlWidth(w)

        ' EditingForm positioning/sizing per LayoutType
        Select Case Me.LayoutType

            Case GestioneArchiviLayout.TabellaFinestraAffiancato
                ' SearchControl che occupa tutta l altezza a sinistra
                SearchControl.Width = SearchWidth
                SearchControl.Left = 0
                EditingForm.Left = SearchControl.Left + SearchControl.Width + 2
                EditingForm.Width = Math.Max(0, w - EditingForm.Left - MarginX)

            ' Example with w=1600 and a grid width of 470: grid Left 1600 − 470 − 32 = 1098,
            ' editor Left 0, width 1098 − 2 = 1096.
            Case GestioneArchiviLayout.FinestraAffiancatoTabella
                ' SearchControl a destra
                SearchControl.Width = SearchWidth
                SearchControl.Left = w - SearchControl.Width - MarginX
                EditingForm.Left = 0
                EditingForm.Width = Math.Max(0, SearchControl.Left - EditingForm.Left - 2)

            Case GestioneArchiviLayout.TabellaScorrevoleFinestra, _
                 GestioneArchiviLayout.FinestraScorrevoleTabella
                ' Tabella e finestra a tutta larghezza
                SearchControl.Width = w
                SearchControl.Left = 0
                EditingForm.Left = 0
                EditingForm.Width = w

            Case GestioneArchiviLayout.FinestraSchedaStard
                ' EditingForm in alto e SearchControl in FormSearch
                EditingForm.Left = 0
                EditingForm.Width = w
        End Select

        ' Posizionamento verticale
        Select Case LayoutType

            ' Side-by-side layouts keep both controls at the same top and height, filling down to
            ' the bottom margin.
            Case GestioneArchiviLayout.TabellaFinestraAffiancato, _
                 GestioneArchiviLayout.FinestraAffiancatoTabella
                SearchControl.Height = Math.Max(0, h - SearchControl.Top - BottomMargin)
                EditingForm.Top = SearchControl.Top
                EditingForm.Height = SearchControl.Height

            Case GestioneArchiviLayout.TabellaScorrevoleFinestra
                ' Tabella in alto, finestra in basso
                EditingForm.Height = Math.Max(0, h - EditingForm.Top - BottomMargin)

            Case GestioneArchiviLayout.FinestraScorrevoleTabella
                ' Finestra in alto, tabella in basso
                SearchControl.Top = h - SearchControl.Height - BottomMargin
                EditingForm.Height = Math.Max(0, SearchControl.Top - EditingForm.Top - CInt(h * 0.02))

            Case GestioneArchiviLayout.FinestraSchedaStard
                ' EditingForm ridimensionata tra toolbar (tlbStandard) e bordo inferiore.
                EditingForm.Height = Math.Max(0, h - EditingForm.Top - BottomMargin)
        End Select

        ' The fields panel is reset to the top of the editor before the editor re-lays itself out.
        EditingForm.panelCampi.Top = 0

        EditingForm.ResizeForm()

        tlbStandard.ToolTip.Left = Me.ClientSize.Width - (tlbStandard.Left * 2) - tlbStandard.ToolTip.Width

        ' Layout state is applied before centring, so AlignBubbleBar's visibility decision for the
        ' second row is the final one.
        ApplyToolbarLayoutState()
        CenterToolbarButtons()

    End Sub

#Region "Funzioni Toolbar"

    ''' <summary>
    ''' Each toolbar handler forwards a command string: record commands go to EditingForm and list
    ''' commands go to SearchControl.
    ''' </summary>
    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("HELP")

    End Sub

    Private Sub tlbBtnOpzioni_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("OPZIONI")

    End Sub

    Private Sub tlbBtnFiltra_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("FILTRA")

    End Sub

    ''' <summary>
    ''' Show and Hide swap visibility after each click; ItemOpen reads that visibility to keep the
    ''' same field state on the next record.
    ''' </summary>
    Private Sub tlbBtnShowFields_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EditingForm.FunzioniToolbar("SHOW")

        tlbBtnHideFields.Visibility = ElementVisibility.Visible
        tlbBtnShowFields.Visibility = ElementVisibility.Hidden
    End Sub

    Private Sub tlbBtnHideFields_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EditingForm.FunzioniToolbar("HIDE")

        tlbBtnHideFields.Visibility = ElementVisibility.Hidden
        tlbBtnShowFields.Visibility = ElementVisibility.Visible
    End Sub
    Private Sub tlbBtnNuovo_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("NUOVO")

    End Sub

    Private Sub tlbBtnClona_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("CLONA")

    End Sub

    ''' <summary>
    ''' Shows the search window again after ItemOpen or an empty table has hidden it.
    ''' </summary>
    Private Sub tlbBtnTrova_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        FormSearch.Visible = True

    End Sub

    Private Sub tlbBtnSalva_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("SALVA")

    End Sub

    Private Sub tlbBtnAbbandona_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("ABBANDONA")

    End Sub

    Private Sub tlbBtnElimina_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        EditingForm.FunzioniToolbar("ELIMINA")

    End Sub

    ''' <summary>
    ''' ExcelType 1 exports from the search grid with the editor hidden during the export; 2 exports
    ''' from the editor. Any other value does nothing. The dialog is disposed in every case.
    ''' </summary>
    Private Sub tlbBtnExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ExcelSelectionForm As ExcelSelection = New ExcelSelection With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        ExcelSelectionForm.ShowDialog()

        Select Case ExcelSelectionForm.ExcelType
            Case 1
                EditingForm.Visible = False
                SearchControl.FunzioniToolbar("EXCEL")
                EditingForm.Visible = True
            Case 2
                EditingForm.FunzioniToolbar("EXCEL")
        End Select

        ExcelSelectionForm.Dispose()
        ExcelSelectionForm = Nothing

    End Sub

    ''' <summary>
    ''' Form_Load also calls this directly, with Nothing arguments, to open the first row.
    ''' </summary>
    Private Sub tlbBtnPrimo_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("PRIMO")

    End Sub

    Private Sub tlbBtnPrecedente_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("PRECEDENTE")

    End Sub

    Private Sub tlbBtnSuccessivo_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("SUCCESSIVO")

    End Sub

    Private Sub tlbBtnUltimo_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SearchControl.FunzioniToolbar("ULTIMO")

    End Sub

    Private Sub tlbBtnHome_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.Close()

    End Sub

#End Region

    ''' <summary>
    ''' The search control raises this event. An ID of 0 or less loads nothing, but it still hides
    ''' FormSearch in FinestraSchedaStard. The row is found by Codice; if no row matches, indexing
    ''' with (0) throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub ItemOpen(ByVal ItemID As Integer)

        If ItemID > 0 Then
            Dim rowItemSelezionato As DataRow = GestioneArchivi.dtGestioneGlobale.Select(String.Format("Codice = {0}", ItemID))(0)
            EditingForm.GetData(rowItemSelezionato, Not IsFirstArticolo)

            ' Reapplies the current field visibility to the new record. If Show is visible, fields
            ' are hidden and False is passed; if Hide is visible, True is passed. With neither
            ' visible, no call is made.
            If tlbBtnShowFields.Visibility = ElementVisibility.Visible Then
                EditingForm.CheckHasNoDigit(False)
            ElseIf tlbBtnHideFields.Visibility = ElementVisibility.Visible Then
                EditingForm.CheckHasNoDigit(True)
            End If

            IsFirstArticolo = False
        End If

        ' In FinestraSchedaStard, opening a record hides the search window so the editor
        ' underneath is visible.
        Select Case Me.LayoutType
            Case GestioneArchiviLayout.FinestraSchedaStard
                FormSearch.Visible = False
        End Select

    End Sub

End Class
