' Lets the user pick a collection and a view layout, prepares that collection's storage and opens
' the matching view. Load builds the toolbar, labels, combos and buttons while the form is hidden,
' and ConfiguraOggetti lays them out. Only after the form is shown is the collection list bound;
' its selection change copies the catalogue's saved layout into cmbLayout. OK generates the table
' structure, creates the folder tree and generates the full archive, and it refuses the Custom
' layout when there is no global management data. ApriCollezione then shows the chosen view
' modally, closes all archives and closes the dialog.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports FunzioniComuni

Imports Configurazioni
Imports Configurazioni.Enums

Public Class SceltaCollezione
    Inherits MyForm

#Region " Fields "

    ''' <summary>
    ''' Used for the background-file existence test and for creating the collection's folder tree.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles

    Private ReadOnly lblCollezione As New MyLabel()
    Private ReadOnly lblLayout As New MyLabel()
    Private ReadOnly cmbCollezione As New MyComboBox()
    Private ReadOnly cmbLayout As New MyComboBox()
    Private ReadOnly btnOK As New MyButton()
    Private ReadOnly btnAnnulla As New MyButton()

    ''' <summary>
    ''' Both helpers get ConfigurazioniSoftware in Load before any use; GestioneArchivi is also
    ''' handed to the view forms and closed at the end of ApriCollezione.
    ''' </summary>
    Private ReadOnly GestioneCataloghi As New Cataloghi()
    Private ReadOnly GestioneArchivi As New Archivi()

    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

#End Region

#Region " Events "

    Private Sub SceltaCollezione_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Attached before the collection list is bound at the end of Load, so the selection made
        ' while binding can already update cmbLayout.
        AddHandler cmbCollezione.SelectedIndexChanged, AddressOf cmbCollezione_SelectedIndexChanged
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Visible = False

        With ConfigurazioniSoftware

            .DefinizioneObjStd(Me, "")

            Text = .DescrizioniInLingua(54) 'Scelta collezione

        End With

        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCataloghi.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' The tooltip shows the translated Help text followed by the help key in brackets; the
        ' same key is also handled in KeyDown.
        tlbBtnHelp.ToolTipText = $"{ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help)} ({ConfigurazioniSoftware.Constants.Key.Help})"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Controls.Add(tlbStandard)

        With lblCollezione
            .IndiceDescrizione = 54 'Collezione
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Controls.Add(lblCollezione)
        End With

        With cmbCollezione
            .PosizioneRiga = lblCollezione.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            .Width = CInt(400 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            Controls.Add(cmbCollezione)
        End With

        ' Each ID is the GestioneArchiviLayout value as Integer, so SelectedValue can be cast back
        ' to the enum in btnOK_Click and ApriCollezione.
        Dim oTipoLayout As New List(Of GenericListClass) From {
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.Standard), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(822)},
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.FastEdit), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(823)},
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.QuickAssignImages), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(824)},
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.GestioneAStelle), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(825)},
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.GestioneAPunti), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(826)},
                            New GenericListClass With {.ID = CInt(GestioneArchiviLayout.Custom), .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(779)}
                                                }

        With lblLayout
            .IndiceDescrizione = 821 'Come visualizzare la collezione
            .PosizioneRiga = lblCollezione.PosizioneRiga + 1
            .PosizioneColonna = lblCollezione.PosizioneColonna
            Controls.Add(lblLayout)
        End With

        With cmbLayout
            .PosizioneRiga = lblLayout.PosizioneRiga
            .PosizioneColonna = cmbCollezione.PosizioneColonna
            .Width = CInt(250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            ' Binding happens between BeginUpdate and EndUpdate; Standard stays preselected until
            ' a catalogue's saved layout replaces it.
            .BeginUpdate()
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            .DataSource = oTipoLayout
            .SelectedValue = GestioneArchiviLayout.Standard
            .EndUpdate()
            Controls.Add(cmbLayout)
        End With

        With btnOK
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
            .PosizioneRiga = cmbLayout.PosizioneRiga + 1
            Controls.Add(btnOK)
        End With

        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            .PosizioneRiga = btnOK.PosizioneRiga
            Controls.Add(btnAnnulla)
        End With

        ConfiguraOggetti()

        ' The form is shown before the catalogues are loaded and bound.
        Visible = True

        With cmbCollezione
            .ValueMember = "Codice"
            .DisplayMember = "DescrizioneCompleta"
            ' Items are keyed by Codice and show DescrizioneCompleta; index 0 selects the first
            ' catalogue, which also brings in its saved layout through
            ' cmbCollezione_SelectedIndexChanged.
            .DataSource = GestioneCataloghi.Load
            .SelectedIndex = 0
        End With

    End Sub

    Private Sub SceltaCollezione_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = ChrW(Keys.Return) Then SendKeys.Send(ChrW(Keys.Tab))
    End Sub

    Private Sub SceltaCollezione_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' The Help key opens the same help page as the toolbar button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then FunzioniToolbar("HELP")

    End Sub

    Private Sub SceltaCollezione_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dispose()
    End Sub

#End Region

#Region " Methods "

    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Annulla's right edge lines up with cmbCollezione's, OK sits 30 scaled pixels to its
        ' left, and the form width adds a 20-pixel margin; at factor 1, a combo with Left 150 and
        ' Width 400 and buttons 100 wide give Annulla.Left 450, OK.Left 320 and Width 570.
        btnAnnulla.Left = cmbCollezione.Left + cmbCollezione.Width - btnAnnulla.Width
        btnOK.Left = CInt(btnAnnulla.Left - btnOK.Width - 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        Width = CInt(btnAnnulla.Left + btnAnnulla.Width + 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Height = CInt(btnAnnulla.Top + btnAnnulla.Height + 45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        ' A background image is loaded only when the option names a file and that file exists.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            If FunzioniFiles.File.TestaEsistenza _
            (ConfigurazioniSoftware.CurrentOptions.FileSfondo) _
            Then BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        ' Keeps the toolbar tooltip at the right edge and as tall as the toolbar.
        tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        CenterToActiveScreen()

    End Sub

    Private Sub cmbCollezione_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Spaces become underscores before the lookup, e.g. "Monete Antiche" → "Monete_Antiche",
        ' as in ApriCollezione.
        Dim oCatalogo = GestioneCataloghi.GetCatalogo(CType(cmbCollezione.SelectedValue, String).Replace(" ", "_"))
        ' The layout combo follows the catalogue's LastLayout, which ApriCollezione saves in its
        ' non-Custom branch.
        cmbLayout.SelectedValue = CInt(oCatalogo.LastLayout)
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        [Close]()
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub FunzioniToolbar(CodiceFunzione As String)

        Select Case CodiceFunzione
            Case "HELP"

                ' Only the ITALIANO setting opens the Italian help topic; every other language
                ' gets the English one.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Gestione Archivio")
                Else
                    ConfigurazioniSoftware.Help_Avvia("File Management")
                End If

        End Select

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)

        ' Uses the same underscore form of the code as ApriCollezione, so both refer to the same
        ' archive and directory.
        Dim NomeArchivio = CStr(cmbCollezione.SelectedValue).Replace(" ", "_")
        Dim sDirectory As String = GestioneCataloghi.GetPath(NomeArchivio)

        ' The table structure comes first, then the folder tree under the catalogue's path, root
        ' before subfolders, then the full archive.
        GestioneArchivi.GeneraStrutturaTabella(NomeArchivio)

        With FunzioniFiles.Directory
            .Create(sDirectory)
            .Create($"{sDirectory}\Tabelle")
            .Create($"{sDirectory}\Valori")
            .Create($"{sDirectory}\Foto")
            .Create($"{sDirectory}\Foto_Ricerca")
            .Create($"{sDirectory}\Files")
        End With

        GestioneArchivi.GeneraArchivioCompleto(NomeArchivio)

        ' Custom needs rows in dtGestioneGlobale; without them a message is shown and the dialog
        ' stays open, although the folders and archive above were already generated.
        If CType(cmbLayout.SelectedValue, GestioneArchiviLayout) = GestioneArchiviLayout.Custom Then
            If GestioneArchivi.dtGestioneGlobale.Rows.Count = 0 Then
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(192), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        ApriCollezione()

    End Sub

    ''' <summary>
    ''' Hides this dialog, shows the chosen view modally with this form as owner, then releases the
    ''' view and the archives and closes.
    ''' </summary>
    Public Sub ApriCollezione()

        ' Hidden while the chosen view runs modally over it.
        Visible = False

        Dim NomeArchivio As String = CType(cmbCollezione.SelectedValue, String).Replace(" ", "_")

        ' A separate Cataloghi instance reads the selected catalogue and, outside the Custom
        ' branch, saves its layout.
        Dim frmGestioneCataloghi As New Cataloghi() With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware
        }

        Dim oCatalogoSelezionato = frmGestioneCataloghi.GetCatalogo(NomeArchivio)

        ' For Custom, a Gestione form is built from the catalogue's structure, sized to the full
        ' monitor width and 98% of the working-area height, and initialized but not shown itself;
        ' FastEdit receives it and is the modal view, and both are disposed after FastEdit
        ' returns.
        If CType(cmbLayout.SelectedValue, GestioneArchiviLayout) = GestioneArchiviLayout.Custom Then

            Dim CatalogoStruttura = (New CataloghiStruttura() With {
                .ConfigurazioniSoftware = ConfigurazioniSoftware
            }).Load(oCatalogoSelezionato.Codice)

            Dim frmGestione As New Gestione() With {
                .ConfigurazioniSoftware = ConfigurazioniSoftware,
                .NomeArchivio = NomeArchivio,
                .GestioneArchivi = GestioneArchivi,
                .CatalogoSelezionato = oCatalogoSelezionato,
                .CatalogoStruttura = CatalogoStruttura
            }

            With frmGestione
                .Width = MyUiScale.ActiveMonitor.Bounds.Width
                .Height = CInt(MyUiScale.ActiveMonitor.WorkingArea.Height * 0.98)
                .Initialize()
            End With

            Dim frmFastEdit As New FastEdit() With {
                .ConfigurazioniSoftware = ConfigurazioniSoftware,
                .NomeArchivio = NomeArchivio,
                .GestioneArchivi = GestioneArchivi,
                .frmGestione = frmGestione
            }
            frmFastEdit.ShowDialog(Me)
            frmFastEdit.Dispose()
            frmGestione.Dispose()

        Else

            ' This branch is the only place here that stores LastLayout, so choosing Custom leaves
            ' the previously saved layout in place.
            oCatalogoSelezionato.LastLayout = CType(cmbLayout.SelectedValue, GestioneArchiviLayout)
            frmGestioneCataloghi.Save(oCatalogoSelezionato)

            Dim frmGestione As New GestioneForm() With {
                .ConfigurazioniSoftware = ConfigurazioniSoftware,
                .NomeArchivio = NomeArchivio,
                .GestioneArchivi = GestioneArchivi,
                .LayoutType = CType(cmbLayout.SelectedValue, GestioneArchiviLayout)
            }
            frmGestione.ShowDialog(Me)
            frmGestione.Dispose()

        End If

        ' Archives are closed after either view returns; Close then raises FormClosing, which
        ' disposes this form.
        GestioneArchivi.CloseAll()

        [Close]()

    End Sub

#End Region

End Class
