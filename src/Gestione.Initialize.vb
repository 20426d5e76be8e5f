' Builds a catalogue's editing view: wires the photo buttons, computes the next free record code,
' lays out two photo panels when the catalogue has photos, then walks CatalogoStruttura giving
' most field kinds a label and an editor on their own row of panelCampi. Editors bind through
' DataField to columns named C plus the field code and go into per-kind collections, collTitoli
' and sometimes ControlsToBeUnique, all kept on the class. Table fields become grids over typed
' DataTables held in arrays indexed by nGrid. The control stays hidden until ConfiguraOggetti and
' ResizeForm have run on the finished controls.
Imports Configurazioni

Partial Public Class Gestione
    Inherits Configurazioni.MyUserControl

    ''' <summary>
    ''' Must run once, after CatalogoSelezionato, CatalogoStruttura and GestioneArchivi are set,
    ''' because every control it creates is added to Controls or panelCampi and to the class
    ''' collections. A second call would add a second set of controls and handlers. IndiceRiga,
    ''' nGrid, FirstObj and LastObj are read and advanced here without being reset.
    ''' </summary>
    Public Sub Initialize()
        Me.Tag = 30

        '-Register Events-Handler
        AddHandler Me.btnFoto.Click, AddressOf btnFoto_Click
        ' Each pair of buttons, one per photo panel, is routed to a single handler. Any
        ' distinction between the first and the second photo therefore has to come from the sender
        ' argument.
        AddHandler Me.btnFoto2.Click, AddressOf btnFoto_Click
        AddHandler Me.btnFotoRuota.Click, AddressOf btnFotoRuota_Click
        AddHandler Me.btnFotoRuota2.Click, AddressOf btnFotoRuota_Click
        AddHandler Me.btnNoFoto.Click, AddressOf btnNoFoto_Click
        AddHandler Me.btnNoFoto2.Click, AddressOf btnNoFoto_Click
        AddHandler Me.btnFoto_Altre.Click, AddressOf btnFoto_Altre_Click
        AddHandler Me.btnFotoIngrandisci.Click, AddressOf btnFotoIngrandisci_Click
        AddHandler Me.btnFotoIngrandisci2.Click, AddressOf btnFotoIngrandisci_Click
        AddHandler Me.btnScan.Click, AddressOf btnScan_Click
        AddHandler Me.btnScan2.Click, AddressOf btnScan_Click

        ' Hidden for the whole build, so the many Controls.Add calls and size changes never show a
        ' half-built layout. It is made visible again only as the last step, after ResizeForm.
        Me.Visible = False

        'Determino l'ultimo ID disponibile per la nuova nota
        If GestioneArchivi.dtGestioneGlobale.Rows.Count = 0 Then
            ' With no rows in dtGridGlobale the numbering starts at 1. Otherwise the next code is
            ' the highest existing code plus one: if GetLastCode returns 41, CodiceLibero becomes
            ' 42.
            CodiceLibero = 1
        Else
            CodiceLibero = GestioneArchivi.GetLastCode(GestioneArchivi.dtGestioneGlobale) + 1
        End If

        ' The record code is bound to the "Codice" column but starts hidden and read-only, so the
        ' user cannot edit it from this view.
        With txtCodice
            .DataField = "Codice"
            .Enabled = False
            .Visible = False 'lo visualizzo in un secondo momento
        End With
        Me.Controls.Add(txtCodice)

        'CAMPO FOTO
        GestioneFoto = CatalogoSelezionato.HasFoto

        ' Starts at 0 and is advanced once per editable control in field order, so the tab order
        ' follows the order of CatalogoStruttura. Some companion controls reuse the current value
        ' instead of taking their own.
        Dim intTabIndex As Integer

        ' The whole photo block runs only when the catalogue has photos. Otherwise panelFoto,
        ' panelFoto2 and their buttons are never added, and GestioneFoto stays False.
        If GestioneFoto Then

            Me.Controls.Add(Me.panelFoto)
            Me.Controls.Add(Me.panelFoto2)
            ApplicaStilePannelloFoto(Me.panelFoto)
            ApplicaStilePannelloFoto(Me.panelFoto2)

            'AGGIUNGO L'IMMAGINE
            With picFoto
                .Top = 2
                ' The left offset is scaled by the screen width factor. The second picture copies
                ' this value, so both photos line up.
                .Left = 8 * MyGlobalScreen_Width_FattoreMoltiplicativo
                .BackColor = Color.FromArgb(244, 247, 251)
                .Margin = New Padding(0)
                .PictureBoxElement.Margin = New Padding(0)
                .PictureBoxElement.Padding = New Padding(0)
                .PictureBoxElement.ImageLayout = ImageLayout.Zoom

                'aggiungo i tasti di zoom
                Dim btnZoom_plus_FOTO As Telerik.WinControls.UI.RadButtonElement = New Telerik.WinControls.UI.RadButtonElement("Zoom +")
                ' The zoom buttons are created and wired here, but the display mode and collapsed
                ' top panel set just below keep them out of sight while those settings hold.
                .TopPanel.LeftItems.Add(btnZoom_plus_FOTO)
                AddHandler btnZoom_plus_FOTO.Click, AddressOf Zoom_Plus
                Dim btnZoom_minus_FOTO As Telerik.WinControls.UI.RadButtonElement = New Telerik.WinControls.UI.RadButtonElement("Zoom -")
                .TopPanel.LeftItems.Add(btnZoom_minus_FOTO)
                AddHandler btnZoom_minus_FOTO.Click, AddressOf Zoom_Minus

                .PanelDisplayMode = Telerik.WinControls.UI.PictureBoxPanelDisplayMode.None
                .TopPanel.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
            End With
            Me.panelFoto.Controls.Add(Me.picFoto)

            With picFoto2
                .Top = 2
                .Left = Me.picFoto.Left
                .BackColor = Color.FromArgb(244, 247, 251)
                .Margin = New Padding(0)
                .PictureBoxElement.Margin = New Padding(0)
                .PictureBoxElement.Padding = New Padding(0)
                .PictureBoxElement.ImageLayout = ImageLayout.Zoom

                'aggiungo i tasti di zoom
                Dim btnZoom_plus_FOTO As Telerik.WinControls.UI.RadButtonElement = New Telerik.WinControls.UI.RadButtonElement("Zoom +")
                .TopPanel.LeftItems.Add(btnZoom_plus_FOTO)
                ' Unlike the action buttons, the second picture has its own zoom handlers,
                ' Zoom_Plus2 and Zoom_Minus2, so each picture is zoomed independently.
                AddHandler btnZoom_plus_FOTO.Click, AddressOf Zoom_Plus2
                Dim btnZoom_minus_FOTO As Telerik.WinControls.UI.RadButtonElement = New Telerik.WinControls.UI.RadButtonElement("Zoom -")
                .TopPanel.LeftItems.Add(btnZoom_minus_FOTO)
                AddHandler btnZoom_minus_FOTO.Click, AddressOf Zoom_Minus2

                .PanelDisplayMode = Telerik.WinControls.UI.PictureBoxPanelDisplayMode.None
                .TopPanel.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
            End With
            Me.panelFoto2.Controls.Add(Me.picFoto2)

            With txtFoto
                ' The photo value is held in a hidden, disabled text box bound to "Foto" ("Foto2"
                ' for the second one), and its Tag starts as an empty string.
                .DataField = "Foto"
                .Enabled = False
                .Visible = False 'lo visualizzo in un secondo momento
                .Tag = String.Empty
            End With
            Me.Controls.Add(Me.txtFoto)

            With txtFoto2
                .DataField = "Foto2"
                .Enabled = False
                .Visible = False 'lo visualizzo in un secondo momento
                .Tag = String.Empty
            End With
            Me.Controls.Add(Me.txtFoto2)

            With btnFoto
                .IndiceDescrizione = 55
                .Left = picFoto.Left
                Me.panelFoto.Controls.Add(Me.btnFoto)
            End With

            With btnFoto2
                .IndiceDescrizione = 55
                .Left = picFoto2.Left
                Me.panelFoto2.Controls.Add(Me.btnFoto2)
            End With

            With btnNoFoto
                .IndiceDescrizione = 60
                Me.panelFoto.Controls.Add(Me.btnNoFoto)
            End With

            With btnNoFoto2
                .IndiceDescrizione = 60
                Me.panelFoto2.Controls.Add(Me.btnNoFoto2)
            End With

            '----- RUOTA ----
            'simile a "TROVA" pero' con dimensioni diverse
            Dim iconaTrova As Image = ConfigurazioniSoftware.imlStandard.Images("TROVA")
            ' The rotate icon is scaled to the same size as the "TROVA" icon so the two match.
            ' When "TROVA" is missing from imlStandard, 16 by 16 is used instead.
            Dim iconaTrovaSize As Size = New Size(16, 16)
            If iconaTrova IsNot Nothing Then
                iconaTrovaSize = iconaTrova.Size
            End If
            'RUOTA90
            With btnFotoRuota
                ' Square button whose side scales with the screen: at a width factor of 1.5 it is
                ' 24 by 24. The zoom and scan buttons below copy this width, so the rotate buttons
                ' must be sized first.
                .Width = 16 * MyGlobalScreen_Width_FattoreMoltiplicativo
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.ToolbarImageList("RUOTA90")
                If icona IsNot Nothing Then
                    ' The ToolbarImageList image is not used directly: a new Bitmap at
                    ' iconaTrovaSize is made for each button. A missing "RUOTA90" image leaves the
                    ' button without an image.
                    .Image = New Bitmap(icona, iconaTrovaSize)
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto.Controls.Add(Me.btnFotoRuota)
            End With
            With btnFotoRuota2
                .Width = 16 * MyGlobalScreen_Width_FattoreMoltiplicativo
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.ToolbarImageList("RUOTA90")
                If icona IsNot Nothing Then
                    .Image = New Bitmap(icona, iconaTrovaSize)
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto2.Controls.Add(Me.btnFotoRuota2)
            End With

            '----- ZOOM ----
            'bottone che apre la foto in grande
            With btnFotoIngrandisci
                ' Copies the rotate button's width, which was set above, and stays square.
                .Width = btnFotoRuota.Width
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.imlStandard.Images("TROVA")
                If icona IsNot Nothing Then
                    ' The icon is 10 pixels smaller than the button but never below 8. A 24-pixel
                    ' button gets a 14-pixel icon, while a 16-pixel button would give 6, which is
                    ' raised to 8.
                    Dim lato As Integer = Math.Max(8, .Width - 10)
                    .Image = New Bitmap(icona, New Size(lato, lato))
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto.Controls.Add(Me.btnFotoIngrandisci)
            End With
            With btnFotoIngrandisci2
                .Width = btnFotoRuota2.Width
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.imlStandard.Images("TROVA")
                If icona IsNot Nothing Then
                    Dim lato As Integer = Math.Max(8, .Width - 10)
                    .Image = New Bitmap(icona, New Size(lato, lato))
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto2.Controls.Add(Me.btnFotoIngrandisci2)
            End With

            '----- SCAN ----
            'bottone di ScanImage1 da web Cam
            With btnScan
                ' Same square size and icon rule as the zoom button, using the "SCANNER" image
                ' from imlStandard.
                .Width = btnFotoRuota.Width
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.imlStandard.Images("SCANNER")
                If icona IsNot Nothing Then
                    Dim lato As Integer = Math.Max(8, .Width - 10)
                    .Image = New Bitmap(icona, New Size(lato, lato))
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto.Controls.Add(Me.btnScan)
            End With
            With btnScan2
                .Width = btnFotoRuota2.Width
                .Height = .Width
                Dim icona As Image = ConfigurazioniSoftware.imlStandard.Images("SCANNER")
                If icona IsNot Nothing Then
                    Dim lato As Integer = Math.Max(8, .Width - 10)
                    .Image = New Bitmap(icona, New Size(lato, lato))
                Else
                    .Image = Nothing
                End If
                'aggiungo il pannello
                Me.panelFoto2.Controls.Add(Me.btnScan2)
            End With

            'aggiungo il bottone delle altre informazioni
            btnFoto_Altre.IndiceDescrizione = 724
            Me.panelFoto.Controls.Add(btnFoto_Altre)

            ' Called only after every button is added and sized, because it receives the finished
            ' picture box and buttons of each panel. The first call places the extra information
            ' button as well.
            PosizionaBottoniFoto(Me.panelFoto, Me.picFoto, Me.btnFoto, Me.btnNoFoto, Me.btnFotoRuota, Me.btnFotoIngrandisci, Me.btnScan, Me.btnFoto_Altre)
            PosizionaBottoniFoto(Me.panelFoto2, Me.picFoto2, Me.btnFoto2, Me.btnNoFoto2, Me.btnFotoRuota2, Me.btnFotoIngrandisci2, Me.btnScan2, Nothing)

        End If

        'setto altezza e larghezza del pannello
        With Me.panelCampi
            ' panelCampi is sized to the whole control before the fields are built. Many widths
            ' below are fractions of panelCampi.Width: at 1000 pixels a file box is 250 wide at 25
            ' percent, or 200 at 20 percent.
            .Height = Me.Height
            .Width = Me.Width
        End With

        ' Field kinds not listed in the Select Case get no control at all. Every listed kind
        ' except Tabella starts by moving IndiceRiga to a new row, with the label in column 1 and
        ' the editor in column 2.
        For Each objCampo As Configurazioni.CampoClass In CatalogoStruttura

            Select Case objCampo.Tipo

                Case Configurazioni.CampiStandard.Testo_Codice  'TESTO
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                        ' Text, number and combo fields store WebCampo in the label Tag, point
                        ' their editor's lblControlReference at the label and can join
                        ' ControlsToBeUnique. The other kinds do none of these.
                        .Tag = objCampo.DefinizioneCampo.WebCampo
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim txtCampi As Configurazioni.MyTextBox = New Configurazioni.MyTextBox(0.8)
                    With txtCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .lblControlReference = lblCampi
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString
                        .Definisci_MaxLenght(objCampo.DefinizioneCampo.CaratteriMax)
                        ' Multi-row text fields grow to the default height times RigheMax: with
                        ' RigheMax 3 the box is three single-line heights tall and accepts Enter
                        ' as a new line.
                        If objCampo.DefinizioneCampo.RigheMax > 1 Then
                            .Multiline = True
                            .AcceptsReturn = True
                            .Height = .Height * objCampo.DefinizioneCampo.RigheMax
                        End If
                        ' The "..." button created next receives the same TabIndex, because
                        ' intTabIndex is only advanced after both controls are set up.
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(txtCampi)
                    txtCampi_Collection.Add(txtCampi)

                    'seleziona file
                    Dim btnCampo As Configurazioni.MyButton = New Configurazioni.MyButton(0.8)
                    With btnCampo
                        .PosizioneRiga = txtCampi.PosizioneRiga
                        .txtControlReference = txtCampi
                        .TextAlign = ContentAlignment.MiddleCenter
                        .Text = "..."
                        .Width = 24 * MyGlobalScreen_Width_FattoreMoltiplicativo
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(btnCampo)
                    AddHandler btnCampo.Click, AddressOf btnCampo_Click
                    Me.btnCampi_Collection.Add(btnCampo)

                    'Se il codice é ad accesso univoco
                    If objCampo.DefinizioneCampo.HasNoDuplicati Then
                        ControlsToBeUnique.Add(txtCampi)
                    End If

                    intTabIndex += 1
                    ' Titles are keyed by the editor's DataField, for example "C3". FirstObj is
                    ' only set by the first field that sets it, while LastObj is overwritten each
                    ' time, so it ends on the last field of the last case that assigns it.
                    collTitoli.Add(txtCampi.DataField, objCampo.Descrizione)
                    If FirstObj Is Nothing Then FirstObj = txtCampi
                    LastObj = txtCampi

                Case Configurazioni.CampiStandard.File_Codice  'FILE
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    ' txtPath is always created, but it is placed and collected only when each
                    ' item has its own path. The find-file button and the open link below still
                    ' receive it in both cases.
                    Dim txtPath As Configurazioni.MyTextBox = New Configurazioni.MyTextBox(0.8)
                    If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                        With txtPath
                            .PosizioneRiga = IndiceRiga
                            .PosizioneColonna = 2
                            .Width = 200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            .DataField = String.Format("C{0}_Path", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        End With
                        Me.panelCampi.Controls.Add(txtPath)
                        txtPathFile_Collection.Add(txtPath)
                    End If

                    Dim txtFile As Configurazioni.MyTextBox = New Configurazioni.MyTextBox(0.8)
                    With txtFile
                        .PosizioneRiga = IndiceRiga
                        ' With a per-item path, the path box takes column 2 and the file box gets
                        ' 20 percent of panelCampi without a column of its own. Otherwise the file
                        ' box takes column 2 at 25 percent.
                        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                            .Width = Me.panelCampi.Width * 0.2
                        Else
                            .Width = Me.panelCampi.Width * 0.25
                            .PosizioneColonna = 2
                        End If

                        ' The file name box is disabled, so its value can only change through the
                        ' find-file button that receives it below.
                        .Enabled = False
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...

                    End With
                    Me.panelCampi.Controls.Add(txtFile)
                    txtCampi_Collection.Add(txtFile)

                    'SELEZIONA FILE
                    Dim btnSelFile As New MyButton_FindFile
                    With btnSelFile
                        .ConfigurazioniSoftware = ConfigurazioniSoftware
                        .FormChiamante = Me
                        .txtFile = txtFile
                        .txtPath = txtPath
                        .NomeArchivio = NomeArchivio
                        .TextAlign = ContentAlignment.MiddleCenter
                        .Text = "..."
                        .Width = 30 * MyGlobalScreen_Width_FattoreMoltiplicativo
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(btnSelFile)
                    btnFindFile_Collection.Add(btnSelFile)

                    intTabIndex += 1

                    'LINK: apri file
                    Dim lnkOpenFileCampi As New MyLink_OpenFile
                    ' The open link reads from the same txtFile and txtPath as the find-file
                    ' button, so both act on one file name. Its text comes from
                    ' DescrizioniInLingua(761), the same entry the link fields use.
                    With lnkOpenFileCampi
                        .ConfigurazioniSoftware = ConfigurazioniSoftware
                        .txtFile = txtFile
                        .txtPath = txtPath
                        .NomeArchivio = NomeArchivio
                        .Text = ConfigurazioniSoftware.DescrizioniInLingua(761)
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(lnkOpenFileCampi)
                    lnkOpenFile_Collection.Add(lnkOpenFileCampi)

                    intTabIndex = intTabIndex + 1

                    ' File fields set LastObj but never FirstObj, and they add nothing to
                    ' collTitoli.
                    LastObj = txtFile

                Case Configurazioni.CampiStandard.Link_Codice  'LINK
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim txtCampi As Configurazioni.MyTextBox = New Configurazioni.MyTextBox(0.8)
                    With txtCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        ' A link field's text box is 30 percent of panelCampi.Width; at 1000
                        ' pixels that is 300.
                        .Width = Me.panelCampi.Width * 0.3
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                    End With
                    Me.panelCampi.Controls.Add(txtCampi)
                    txtCampi_Collection.Add(txtCampi)
                    collTitoli.Add(txtCampi.DataField, objCampo.Descrizione)

                    intTabIndex += 1

                    'LINK: apri file
                    Dim lnkCampi As New Configurazioni.MyLinkLabel
                    lnkCampi.Text = ConfigurazioniSoftware.DescrizioniInLingua(761)
                    lnkCampi.TabIndex = intTabIndex
                    lnkCampi.objTextLink = txtCampi
                    Me.panelCampi.Controls.Add(lnkCampi)
                    lnkCampi_Collection.Add(lnkCampi)

                    intTabIndex += 1

                    ' Link fields, like file and check fields, never become FirstObj.
                    LastObj = txtCampi

                Case Configurazioni.CampiStandard.Numero_Codice  'NUMERO
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                        .Tag = objCampo.DefinizioneCampo.WebCampo
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim txtCampi As Configurazioni.MyNumericBox = New Configurazioni.MyNumericBox()
                    With txtCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .lblControlReference = lblCampi
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString
                        ' ValoreMax, 0 and DecimaliMax from the field definition are passed to the
                        ' numeric box in that order.
                        .Definisci_Limiti(objCampo.DefinizioneCampo.ValoreMax, 0, objCampo.DefinizioneCampo.DecimaliMax)
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(txtCampi)
                    txtNumericCampi_Collection.Add(txtCampi)

                    'Se il codice é ad accesso univoco
                    If objCampo.DefinizioneCampo.HasNoDuplicati Then
                        ControlsToBeUnique.Add(txtCampi)
                    End If

                    intTabIndex += 1
                    collTitoli.Add(txtCampi.DataField, objCampo.Descrizione)
                    If FirstObj Is Nothing Then FirstObj = txtCampi
                    LastObj = txtCampi

                Case Configurazioni.CampiStandard.Data_Codice  'DATA
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim txtCampi As Configurazioni.MyDateBox = New Configurazioni.MyDateBox()
                    With txtCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString
                        .Format = DateTimePickerFormat.Short
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(txtCampi)
                    ' Every date box shares the txtDateCampo_Selecting handler for ValueChanged.
                    AddHandler txtCampi.ValueChanged, AddressOf txtDateCampo_Selecting
                    txtDateCampi_Collection.Add(txtCampi)

                    ' Each date box is paired on the same row with a MyLink_NoData that references
                    ' it through txtControlData, and the link is kept in txtNoData_Collection.
                    Dim lnkNoData As Configurazioni.MyLink_NoData = New Configurazioni.MyLink_NoData()
                    With lnkNoData
                        .PosizioneRiga = IndiceRiga
                        .txtControlData = txtCampi
                    End With
                    Me.panelCampi.Controls.Add(lnkNoData)
                    txtNoData_Collection.Add(lnkNoData)

                    intTabIndex += 1
                    collTitoli.Add(txtCampi.DataField, objCampo.Descrizione)
                    If FirstObj Is Nothing Then FirstObj = txtCampi
                    LastObj = txtCampi

                Case Configurazioni.CampiStandard.Check_Codice  'CHECK
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim chkCampi As Configurazioni.MyCheckBox = New Configurazioni.MyCheckBox()
                    With chkCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(chkCampi)
                    chkCampi_Collection.Add(chkCampi)
                    intTabIndex += 1

                    collTitoli.Add(chkCampi.DataField, objCampo.Descrizione)
                    ' Check fields update LastObj but are never chosen as FirstObj.
                    LastObj = chkCampi

                Case Configurazioni.CampiStandard.Combo_Codice  'COMBO
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                        .Tag = objCampo.DefinizioneCampo.WebCampo
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim cmbCampi As Configurazioni.MyComboBox = New Configurazioni.MyComboBox(0.8)
                    With cmbCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .lblControlReference = lblCampi
                        .ValueMember = "Valore"
                        .DisplayMember = "Valore"
                        'Se ho valori definiti sulla tabella esterna li inserisco
                        If GestioneArchivi.Valori_List.ContainsKey(objCampo.Codice.ToString) Then
                            .DataSource = GestioneArchivi.Valori_List(objCampo.Codice.ToString).Copy
                        End If
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString
                        .Definisci_MaxLenght(objCampo.DefinizioneCampo.CaratteriMax)
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(cmbCampi)
                    cmbCampi_Collection.Add(cmbCampi)

                    'Se il codice é ad accesso univoco
                    If objCampo.DefinizioneCampo.HasNoDuplicati Then
                        ControlsToBeUnique.Add(cmbCampi)
                    End If

                    intTabIndex += 1
                    collTitoli.Add(cmbCampi.DataField, objCampo.Descrizione)
                    If FirstObj Is Nothing Then FirstObj = cmbCampi
                    LastObj = cmbCampi

                Case Configurazioni.CampiStandard.ComboDropDown_Codice  'COMBO DROP DOWN
                    'increment riga
                    IndiceRiga += 1
                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    Me.panelCampi.Controls.Add(lblCampi)
                    lblCampi_Collection.Add(lblCampi)

                    Dim cmbCampi As Configurazioni.MyComboBox = New Configurazioni.MyComboBox(0.8)
                    With cmbCampi
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 2
                        .DataField = String.Format("C{0}", objCampo.Codice) ' In realta la colonna in tabella si chiama C1 C2 C3...
                        .Tag = objCampo.Ordine.ToString

                        ' The longest allowed value sets the maximum length: for "Si", "No" and
                        ' "Forse" maxlen becomes 5. Each value is both the key and the text shown.
                        Dim maxlen As Integer = 0
                        Dim lstCampi As New List(Of Configurazioni.GenericListClass)
                        For Each strVal As String In objCampo.DefinizioneCampo.PossibiliValori
                            Dim campo As New Configurazioni.GenericListClass
                            campo.Key = strVal
                            campo.Descrizione = strVal
                            lstCampi.Add(campo)
                            If strVal.Length > maxlen Then
                                maxlen = strVal.Length
                            End If
                        Next
                        ' DropDownList lets the user pick only from PossibiliValori. It has no
                        ' "Valore" table and no uniqueness check, unlike the bound combo.
                        .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                        .Definisci_MaxLenght(maxlen)
                        .ValueMember = "Key"
                        .DisplayMember = "Descrizione"
                        .DataSource = lstCampi
                        .TabIndex = intTabIndex
                    End With
                    Me.panelCampi.Controls.Add(cmbCampi)
                    cmbCampi_Collection.Add(cmbCampi)
                    intTabIndex += 1

                    collTitoli.Add(cmbCampi.DataField, objCampo.Descrizione)
                    If FirstObj Is Nothing Then FirstObj = cmbCampi
                    LastObj = cmbCampi

                Case Configurazioni.CampiStandard.OpenLibrary_Codice

                    'increment riga
                    IndiceRiga += 1

                    Dim pnl As New Configurazioni.MyPanel
                    ' The panel takes the field's row. Everything inside it uses row 1 of the
                    ' panel, with consecutive columns: label 1, search type 2, text 3, button 4.
                    pnl.PosizioneRiga = IndiceRiga
                    With pnl
                        ' The panel's group box element is hidden. The Tag string is left as it
                        ' stands for code that reads panel tags.
                        .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden
                        .Tag = ("NOBORDER-SPACEMIN")
                    End With
                    Me.panelCampi.Controls.Add(pnl)

                    'label
                    Dim lblCampi As Configurazioni.MyLabel = New Configurazioni.MyLabel(0.9)
                    With lblCampi
                        .PosizioneRiga = 1
                        .PosizioneColonna = 1
                        .Text = objCampo.Descrizione
                    End With
                    pnl.Controls.Add(lblCampi)

                    ' class_OpenLibrary receives this form and holds the combo, text box and
                    ' button built below. Their events are wired to its methods, so the controls'
                    ' handlers keep the instance alive.
                    Dim FindInternet As New class_OpenLibrary(Me)
                    FindInternet.cmbFindInternet = New Configurazioni.MyComboBox(0.8)
                    With FindInternet.cmbFindInternet
                        .PosizioneRiga = lblCampi.PosizioneRiga
                        .PosizioneColonna = lblCampi.PosizioneColonna + 1
                        ' Widths here follow the active monitor, not panelCampi: on a 1920-pixel
                        ' monitor the combo is 192 wide and the text box 576.
                        .Width = MyUiScale.ActiveMonitor.Bounds.Width * 0.1
                        .Tag = objCampo.Ordine.ToString

                        Dim lstCampi As New List(Of Configurazioni.GenericListClass)
                        Dim campo As Configurazioni.GenericListClass = Nothing
                        campo = New Configurazioni.GenericListClass
                        ' Two search types are offered, with keys "isbn" and "title" and localized
                        ' captions, and "isbn" is the default value.
                        campo.Key = "isbn"
                        campo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(838)
                        lstCampi.Add(campo)

                        campo = New Configurazioni.GenericListClass
                        campo.Key = "title"
                        campo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(837)
                        lstCampi.Add(campo)

                        .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                        .ValueMember = "Key"
                        .DisplayMember = "Descrizione"
                        .DataSource = lstCampi
                        .TabIndex = intTabIndex
                        .DefaultValue = "isbn"
                    End With
                    pnl.Controls.Add(FindInternet.cmbFindInternet)
                    AddHandler FindInternet.cmbFindInternet.SelectedIndexChanged, AddressOf FindInternet.cmbFindInternet_SelectedIndexChanged

                    'ADD txtFindInternet
                    FindInternet.txtFindInternet = New Configurazioni.MyTextBox(0.8)
                    With FindInternet.txtFindInternet
                        .PosizioneRiga = FindInternet.cmbFindInternet.PosizioneRiga
                        .PosizioneColonna = FindInternet.cmbFindInternet.PosizioneColonna + 1
                        ' The text box keeps a reference to the search-type combo in its Tag, and
                        ' the search button holds the text box in txtControlReference.
                        .Tag = FindInternet.cmbFindInternet
                        .Width = MyUiScale.ActiveMonitor.Bounds.Width * 0.3
                    End With
                    pnl.Controls.Add(FindInternet.txtFindInternet)

                    'ADD Button Cerca
                    FindInternet.btnFindInternet = New Configurazioni.MyButton(0.8)
                    With FindInternet.btnFindInternet
                        .PosizioneRiga = FindInternet.txtFindInternet.PosizioneRiga
                        .PosizioneColonna = FindInternet.txtFindInternet.PosizioneColonna + 1
                        .txtControlReference = FindInternet.txtFindInternet
                        .TextAlign = ContentAlignment.MiddleCenter
                        .Text = ConfigurazioniSoftware.DescrizioniInLingua(839)  'cerca
                        .Width = 48 * MyGlobalScreen_Width_FattoreMoltiplicativo
                    End With
                    pnl.Controls.Add(FindInternet.btnFindInternet)
                    AddHandler FindInternet.btnFindInternet.Click, AddressOf FindInternet.btnFindInternet_Click

                    ' The whole panel advances intTabIndex once. The combo takes the current
                    ' value, and neither the text box nor the button gets an explicit TabIndex.
                    intTabIndex += 1

                    If FirstObj Is Nothing Then FirstObj = pnl
                    LastObj = pnl

                Case Configurazioni.CampiStandard.Tabella_Codice  'TABELLA

                    ' nGrid is incremented before use, so each table field fills the next slot of
                    ' gridCampi, dsGridCampi, dtGridCampi and CampoOrdine. Table fields leave
                    ' IndiceRiga unchanged and set no PosizioneRiga on the grid.
                    nGrid += 1
                    gridCampi(nGrid) = New Configurazioni.MyDataGrid
                    dsGridCampi(nGrid) = New System.Data.DataSet
                    dtGridCampi(nGrid) = New System.Data.DataTable
                    collTitoli.Add(String.Format("C{0}", objCampo.Codice), objCampo.Descrizione)
                    ' The grid Tag "C" plus the field code both keys its collTitoli entry and
                    ' builds the settings key used just below.
                    gridCampi(nGrid).Tag = String.Format("C{0}", objCampo.Codice)

                    ' Saved column widths are loaded per catalogue under "GestioneArticoli#" plus
                    ' the grid Tag. For field code 5 the key is "GestioneArticoli#C5".
                    Dim Catalogo_Struttura_CampiTabella As DataTable = New Configurazioni.CataloghiStruttura With {
                        .ConfigurazioniSoftware = ConfigurazioniSoftware
                    }.LoadSettings(Me.CatalogoSelezionato.Codice, String.Format("GestioneArticoli#{0}", gridCampi(nGrid).Tag))
                    Dim myView As New DataView(Catalogo_Struttura_CampiTabella, String.Empty, "Colonna", DataViewRowState.CurrentRows)

                    For Each campo As Configurazioni.CampoClass In objCampo.CampiTabella
                        ' When several sub-fields have Ordine above 0, the last one wins and
                        ' becomes the sort column of the grid's view.
                        If campo.Ordine > 0 Then
                            CampoOrdine(nGrid) = String.Format("C{0}", campo.Codice)
                        End If

                        Select Case campo.Tipo
                            Case Configurazioni.CampiStandard.Testo_Codice  'TESTO
                                ' Each sub-field adds a DataTable column with a matching .NET
                                ' type: String for text, combo and file, Double for numbers, Date
                                ' for dates and Boolean for checks. Sub-field kinds not handled
                                ' here get no column.
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(String))
                                Dim C1txt_campo_nota As New Configurazioni.MyDataGridTextColumn
                                With C1txt_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Codice.ToString
                                    .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.SX
                                    .MaxLength = campo.DefinizioneCampo.CaratteriMax
                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        ' A saved "Valore" is a percentage of panelCampi.Width:
                                        ' with a 1000-pixel panel and a value of 15 the column is
                                        ' 150 wide. The division is floating-point, so 1000 / 100
                                        ' gives 10.0 before the multiplication.
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    End If
                                    ' Column titles are keyed by the table code padded to two
                                    ' digits and the column DataField: table 5, column 3 gives
                                    ' "T05@C3".
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)
                                End With
                                gridCampi(nGrid).Columns.Add(C1txt_campo_nota)

                            Case Configurazioni.CampiStandard.Numero_Codice  'NUMERO
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(Double))
                                Dim C1num_campo_nota As New Configurazioni.MyDataGridNumericColumn
                                With C1num_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Ordine.ToString
                                    .Definisci_Limiti(campo.DefinizioneCampo.ValoreMax, 0, campo.DefinizioneCampo.DecimaliMax)
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)
                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    Else
                                        ' Without a saved width, the column fits the longer of the
                                        ' caption and the widest number. ValoreMax 99999 and
                                        ' DecimaliMax 2 give 5 + 2 = 7 characters, 7 * 8 = 56
                                        ' pixels at factor 1.
                                        If ((campo.DefinizioneCampo.ValoreMax.ToString.Length + StrDup(campo.DefinizioneCampo.DecimaliMax, "9").Length)) > .Caption.Length Then
                                            .Width = (campo.DefinizioneCampo.ValoreMax.ToString.Length + StrDup(campo.DefinizioneCampo.DecimaliMax, "9").Length) * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                                        Else
                                            .Width = .Caption.Length * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                                        End If
                                        ' The computed width is clamped to 80 to 200 times the
                                        ' screen factor, so the 56 pixels above becomes 80. A
                                        ' saved width skips this clamp.
                                        If .Width > (200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                                            .Width = (200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                                        ElseIf .Width < (80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                                            .Width = (80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                                        End If
                                    End If

                                End With
                                gridCampi(nGrid).Columns.Add(C1num_campo_nota)

                            Case Configurazioni.CampiStandard.Data_Codice  'DATA
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(Date))
                                Dim C1data_campo_nota As New Configurazioni.MyDataGridTextColumn
                                With C1data_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Ordine.ToString
                                    .NumberFormat = "Short Date"
                                    .EnableDateTimeEditor = True
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)
                                    ' The default width comes from the caption length alone. It is
                                    ' replaced by a saved percentage when one exists, and only
                                    ' clamped otherwise.
                                    .Width = .Caption.Length * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    Else
                                        If .Width > (200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                                            .Width = (200 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                                        ElseIf .Width < (80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                                            .Width = (80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                                        End If
                                    End If

                                End With
                                gridCampi(nGrid).Columns.Add(C1data_campo_nota)

                            Case Configurazioni.CampiStandard.Combo_Codice  'COMBO
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(String))
                                Dim C1combo_campo_nota As New Configurazioni.MyDataGridTextColumn
                                ' The column is added to the grid before it is configured because
                                ' the display column for it is looked up later in this case, and
                                ' that lookup needs the column already in the grid.
                                gridCampi(nGrid).Columns.Add(C1combo_campo_nota)
                                With C1combo_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Codice.ToString
                                    .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.SX
                                    .MaxLength = campo.DefinizioneCampo.CaratteriMax
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)
                                    'collezione dei valori
                                    If GestioneArchivi.Valori_List.ContainsKey(String.Format("{0}@{1}", objCampo.Codice, campo.Codice)) Then
                                        For Each dr As System.Data.DataRow In GestioneArchivi.Valori_List(String.Format("{0}@{1}", objCampo.Codice, campo.Codice)).Rows
                                            Dim aItem As New C1.Win.C1TrueDBGrid.ValueItem
                                            aItem.Value = dr.Item("Valore").ToString
                                            aItem.DisplayValue = dr.Item("Valore").ToString
                                            .ValueItems.Values.Add(aItem)
                                        Next
                                    End If
                                    .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.SortedComboBox

                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    End If

                                End With

                                gridCampi(nGrid).Splits(0).DisplayColumns(C1combo_campo_nota).AutoDropDown = True

                            Case Configurazioni.CampiStandard.ComboDropDown_Codice  'COMBO DROP DOWN
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(String))
                                Dim C1combo_campo_nota As New Configurazioni.MyDataGridTextColumn
                                gridCampi(nGrid).Columns.Add(C1combo_campo_nota)
                                With C1combo_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Ordine.ToString
                                    .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.SX
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)
                                    ' Translate is switched on, and the list is filled from
                                    ' PossibiliValori after the With block. When PossibiliValori
                                    ' is Nothing the column simply has no items.
                                    .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
                                    .ValueItems.Translate = True

                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    End If

                                End With
                                If Not campo.DefinizioneCampo.PossibiliValori Is Nothing Then
                                    For Each strVal As String In campo.DefinizioneCampo.PossibiliValori
                                        Dim aItem As New C1.Win.C1TrueDBGrid.ValueItem
                                        aItem.Value = strVal
                                        aItem.DisplayValue = strVal
                                        C1combo_campo_nota.ValueItems.Values.Add(aItem)
                                    Next
                                End If

                            Case Configurazioni.CampiStandard.Check_Codice  'CHECK
                                Dim item_vero As New C1.Win.C1TrueDBGrid.ValueItem
                                Dim item_falso As New C1.Win.C1TrueDBGrid.ValueItem
                                ' The Boolean values are matched as the strings "True" and "False"
                                ' and shown as the "ON" and "OFF" images from imlCheck.
                                item_vero.Value = Boolean.TrueString
                                item_vero.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
                                item_falso.Value = Boolean.FalseString
                                item_falso.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(Boolean))
                                Dim C1check_campo_nota As New Configurazioni.MyDataGridCheckBoxColumn
                                With C1check_campo_nota
                                    .IndiceDescrizione = 0
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Ordine.ToString
                                    collTitoli.Add(String.Format("T{0}@{1}", objCampo.Codice.ToString.PadLeft(2, "0"c), .DataField), .Caption)

                                    .ValueItems.Values.Add(item_vero)
                                    .ValueItems.Values.Add(item_falso)

                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    End If

                                End With
                                gridCampi(nGrid).Columns.Add(C1check_campo_nota)

                            Case Configurazioni.CampiStandard.File_Codice  'FILE
                                dtGridCampi(nGrid).Columns.Add(String.Format("C{0}", campo.Codice), GetType(String))
                                Dim C1file_campo_nota As New Configurazioni.MyDataGridTextColumn
                                With C1file_campo_nota
                                    .IndiceDescrizione = 0 ' da raddrizzare poi
                                    .Caption = campo.Descrizione
                                    .DataField = String.Format("C{0}", campo.Codice)
                                    .Tag = objCampo.Ordine.ToString
                                    .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.SX
                                    ' tentativo recupero larghezza colonna
                                    myView.RowFilter = String.Format("Colonna = '{0}'", .DataField)
                                    If myView.Count > 0 Then
                                        .Width = Me.panelCampi.Width / 100 * CInt(myView.Item(0).Item("Valore"))
                                    Else
                                        .Width = 150 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                                    End If
                                    ' The file name column is locked, so its value changes only
                                    ' through the search column added next. Without a saved width
                                    ' it is 150 times the screen factor.
                                    .Locked = True
                                End With
                                gridCampi(nGrid).Columns.Add(C1file_campo_nota)
                                'IMPORTANTE Assegno il percorso dei file

                                Dim colFile_SearchFile As New Configurazioni.MyDataGridFileSearchColumn
                                ' Both file button columns point at the locked file column through
                                ' MyColFile. No separator is inserted between PercorsoFilesDB and
                                ' NomeArchivio, so the path ends in NomeArchivio followed by
                                ' "\Files".
                                colFile_SearchFile.MyColFile = C1file_campo_nota
                                colFile_SearchFile.FilesPath = String.Format("{0}{1}\Files", ConfigurazioniSoftware.PercorsoFilesDB, Me.NomeArchivio)
                                gridCampi(nGrid).Columns.Add(colFile_SearchFile)
                                gridCampi(nGrid).Splits(0).DisplayColumns(colFile_SearchFile).ButtonAlways = True
                                gridCampi(nGrid).Splits(0).DisplayColumns(colFile_SearchFile).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images("TROVA")

                                'apri file
                                Dim colFile_LinkFile As New Configurazioni.MyDataGridFileOpenColumn
                                colFile_LinkFile.MyColFile = C1file_campo_nota
                                colFile_LinkFile.FilesPath = String.Format("{0}{1}\Files", ConfigurazioniSoftware.PercorsoFilesDB, Me.NomeArchivio)
                                gridCampi(nGrid).Columns.Add(colFile_LinkFile)
                                gridCampi(nGrid).Splits(0).DisplayColumns(colFile_LinkFile).ButtonAlways = True
                                gridCampi(nGrid).Splits(0).DisplayColumns(colFile_LinkFile).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images("APRI")

                        End Select
                    Next

                    ' delete row'
                    Dim C1delete_nota As New Configurazioni.MyDataGridDeleteRowColumn ' bottone di cancella
                    With C1delete_nota
                        .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Center
                        .Width = MyUiScale.ActiveMonitor.Bounds.Width * 0.03
                    End With
                    gridCampi(nGrid).Columns.Add(C1delete_nota)
                    gridCampi(nGrid).Splits(0).DisplayColumns(C1delete_nota).ButtonAlways = True
                    gridCampi(nGrid).Splits(0).DisplayColumns(C1delete_nota).Style.ForegroundImage = ConfigurazioniSoftware.imlStandard.Images("ELIMINA")

                    With gridCampi(nGrid)
                        .PosizioneColonna = 1 ' non so se e' necessario
                        .AllowDelete = True   ' opzione su grid che abilita il bottono per enliminare intera riga 
                        ' Grid height is fixed at 182 times the height factor. TabIndex 989 plus
                        ' the grid's slot sits above the small sequential values intTabIndex gives
                        ' the other fields.
                        .Height = 182 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo ' altezza standard
                        .TabIndex = 989 + nGrid
                    End With
                    Me.panelCampi.Controls.Add(gridCampi(nGrid))
                    ' Every grid shares the gridCampi_ColResize handler, which receives resize
                    ' events from all table fields.
                    AddHandler gridCampi(nGrid).ColResize, AddressOf gridCampi_ColResize

                    Dim mydataview As DataView
                    ' The view is sorted by CampoOrdine only when one was chosen and the table
                    ' really has that column. Otherwise the rows stay in their natural order.
                    If Not CampoOrdine(nGrid) Is Nothing AndAlso dtGridCampi(nGrid).Columns.Contains(CampoOrdine(nGrid)) Then
                        mydataview = New DataView(dtGridCampi(nGrid), String.Empty, CampoOrdine(nGrid), DataViewRowState.CurrentRows)
                    Else
                        mydataview = New DataView(dtGridCampi(nGrid), String.Empty, String.Empty, DataViewRowState.CurrentRows)
                    End If
                    ' Binds the grid to the view. In C1TrueDBGrid the third argument keeps the
                    ' columns built above instead of generating them again from the table.
                    gridCampi(nGrid).SetDataBinding(mydataview, String.Empty, True) ' terzo parametro serve a fissare le seconde rige
                    ' The table goes into the grid's own DataSet only after binding. The grid's
                    ' slot keeps a reference to the same table in dtGridCampi.
                    dsGridCampi(nGrid).Tables.Add(dtGridCampi(nGrid))

            End Select
        Next

        ' ConfiguraOggetti runs only after every field control exists in panelCampi and in the
        ' collections.
        ConfiguraOggetti()

        ' OriginalWidth records the control's width once the build is complete and before
        ' ResizeForm runs.
        OriginalWidth = Me.Width
        ' Focus goes to the first field that sets FirstObj. When no field kind sets it, no control
        ' is focused.
        If Not FirstObj Is Nothing Then FirstObj.Focus()

        ' Layout is computed on the finished control set while the control is still hidden.
        ' Visible is restored only after that, undoing the hiding done at the start.
        ResizeForm()
        Me.Visible = True

    End Sub

End Class
