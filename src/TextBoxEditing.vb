' Provides a dialog for editing another text box's content in a larger multiline box. The caller
' assigns txtCampoEditing before the form loads. Form_Load copies that box's label text, maximum
' length and text into local controls, and ConfiguraOggetti then sizes and positions them. OK
' writes the edited text back to txtCampoEditing and closes. Annulla closes without writing
' anything back.
Imports Configurazioni

Public Class TextBoxEditing
    Inherits MyForm

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    'oggetti
    Private ReadOnly lblCampo As New MyLabel(1)
    Private ReadOnly txtCampo As New MyTextBox(1)
    'toolbar
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)
    ''' <summary>
    ''' Form_Load reads this box's label reference, MaxLength and Text, so it must be set before the
    ''' form loads. OK also writes back into it.
    ''' </summary>
    Private _txtCampoEditing As New MyTextBox(1)
    Public Property txtCampoEditing As MyTextBox
        Set(value As MyTextBox)
            _txtCampoEditing = value
        End Set
        Get
            Return _txtCampoEditing
        End Get
    End Property

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are created and positioned, and it is shown again
        ' at the end of Load.
        Me.Visible = False
        'configura il form
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Me.Text = .DescrizioniInLingua(807)
        End With
        tlbBtnHelp.ToolTipText = String.Format("{0} ({1})",
                                           ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help),
                                           ConfigurazioniSoftware.Constants.Key.Help)
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Me.Controls.Add(tlbStandard)

        'label
        With lblCampo
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Text = txtCampoEditing.lblControlReference.Text
        End With
        Me.Controls.Add(lblCampo)
        'text
        With txtCampo
            .PosizioneRiga = lblCampo.PosizioneRiga
            .PosizioneColonna = lblCampo.PosizioneColonna + 1
            ' The local box takes the source box's length limit, so edited text cannot grow beyond
            ' what the target accepts.
            .Definisci_MaxLenght(txtCampoEditing.MaxLength)
            .Multiline = True
            .AcceptsReturn = True
            ' The box is made twenty times its default height to allow multiline editing.
            .Height = .Height * 20
            .Text = txtCampoEditing.Text
        End With
        Me.Controls.Add(txtCampo)
        'btnAnnulla
        btnAnnulla.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
        Me.Controls.Add(btnAnnulla)
        'btnOK
        btnOK.IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
        Me.Controls.Add(btnOK)

        ' This must run after every control has been added, because the layout is computed from
        ' txtCampo's final position and size.
        ConfiguraOggetti()
        txtCampo.Focus()
        Me.Visible = True

    End Sub

    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then FunzioniToolbar("HELP")
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Annulla sits below the text box with its right edge aligned to the text box. With a
        ' factor of 1, Top 10 and Height 400, its Top becomes 430.
        btnAnnulla.Top = txtCampo.Top + txtCampo.Height + (20 * MyGlobalScreen_Height_FattoreMoltiplicativo)
        btnAnnulla.Left = txtCampo.Left + txtCampo.Width - btnAnnulla.Width
        btnOK.Top = btnAnnulla.Top
        ' OK goes on the same row, to the left of Annulla, with a scaled gap of 30.
        btnOK.Left = btnAnnulla.Left - btnOK.Width - (30 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        ' The form size wraps the buttons, adding scaled margins to the right and below.
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + (20 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (45 * MyGlobalScreen_Height_FattoreMoltiplicativo)

        'immagine di sfondo
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) = True Then
                Me.BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
            End If
        End If

        ' The toolbar tooltip is right-aligned to the form's final width.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        CenterToActiveScreen()
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    ''' <summary>
    ''' Only the "HELP" code is handled, and any other code does nothing. The help topic is the
    ''' Italian one for an Italian user, and the English one otherwise.
    ''' </summary>
    Private Sub FunzioniToolbar(CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "HELP"
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Gestione Archivio")
                Else
                    ConfigurazioniSoftware.Help_Avvia("File Management")
                End If
        End Select
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        ' Only this path copies the text back, so closing the dialog any other way discards the
        ' edits.
        txtCampoEditing.Text = txtCampo.Text
        Me.Close()
    End Sub

End Class
