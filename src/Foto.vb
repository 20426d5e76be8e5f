' Shows a paged grid of photo slots and lets the user load, clear, rotate and enlarge photos
' before writing them back to a folder. The caller supplies dtFoto, whose rows pair a 1-based
' position "Ordine" with a file name "Nome" in PercorsoFoto. ShowFoto copies each photo on the
' current page into the temp folder under a unique "name#random.ext" name and shows the copy. All
' edits act only on these copies, and each slot's hidden textbox holds its copy's name. SaveFoto
' must run before nPagina changes or the form closes: it replaces the page's rows and copies each
' copy back under its name with the "#" suffix removed.
Imports Telerik.WinControls.UI
Imports Configurazioni
Imports FunzioniComuni
Imports System.IO

Public Class Foto
    Inherits MyForm

    ''' <summary>
    ''' File-existence checks, and the rotation done in RuotaImmagine.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly FunzioniImmagini As New FunzioniComuni.GestioneImmagini


    ''' <summary>
    ''' These seven lists are index-aligned: element k of each belongs to slot k on the page. Slot k
    ''' shows the photo at Ordine = slots per page × (nPagina − 1) + k + 1.
    ''' </summary>
    Private ReadOnly panelFoto_Collection As New List(Of MyPanel)
    Private ReadOnly picFoto_Collection As New List(Of RadPictureBox)
    ''' <summary>
    ''' Hidden textboxes that store the state of each slot: the file name of its temp copy, or empty
    ''' when the slot has no photo.
    ''' </summary>
    Private ReadOnly txtFoto_Nome_Collection As New List(Of MyTextBox)
    Private ReadOnly btnFoto_Collection As New List(Of MyButton_GestioneFoto)
    Private ReadOnly btnFotoIngrandisci_Collection As New List(Of MyButton_FotoIngrandisci)
    Private ReadOnly btnFotoRuota_Collection As New List(Of MyButton)
    Private ReadOnly btnNoFoto_Collection As New List(Of MyButton_GestioneFoto)

    Private ReadOnly panelPages As New MyPanel
    Private ReadOnly btnPreviousPage As New MyButton
    Private ReadOnly btnNextPage As New MyButton
    Private ReadOnly lblPage As New MyLabel

    ''' <summary>
    ''' Bottom edge of the lowest visible panel, used to place the paging bar under the grid.
    ''' </summary>
    Private TopMax As Integer

    Private ReadOnly btnOK As New MyButton
    Private ReadOnly btnAnnulla As New MyButton

    ''' <summary>
    ''' Current 1-based page. SaveFoto and ShowFoto both derive their Ordine range from it.
    ''' </summary>
    Private nPagina As Integer = 1

    ''' <summary>
    ''' Holds the image most recently loaded into a slot.
    ''' </summary>
    Private ImgApp As Image

    Private _PercorsoFoto As String

    ''' <summary>
    ''' Set by any edit and by typing that changes a control's value. When it is set, FormClosing
    ''' asks for confirmation.
    ''' </summary>
    Private bModifica As Boolean
    Private _HasToSave As Boolean = False

    ''' <summary>
    ''' Folder of the saved photos. It is joined to file names with no separator, so it has to end
    ''' with one. It must be set before Load, because every slot button copies it when it is
    ''' created.
    ''' </summary>
    Public Property PercorsoFoto() As String
        Get
            Return _PercorsoFoto
        End Get
        Set(ByVal value As String)
            _PercorsoFoto = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True only by OK, which tells the caller the photos were saved.
    ''' </summary>
    Public Property HasToSave() As Boolean
        Get
            Return _HasToSave
        End Get
        Set(ByVal value As Boolean)
            _HasToSave = value
        End Set
    End Property

    ''' <summary>
    ''' Picks how many panels fit in one row, clamped to 2..6. Example with a scale factor of 1 and
    ''' Width 1920: UsableWidth = 1840, Gap = 8, MinPanelWidth = 140, (1840+8)/(140+8) ≈ 12.49, CInt
    ''' gives 12, and the clamp gives 6. With Width 800: 728/148 ≈ 4.92, which gives 5.
    ''' </summary>
    Private Function CalcolaFotoPerRiga() As Integer
        Dim UsableWidth As Integer = Math.Max(300, CInt(Me.Width - 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
        Dim Gap As Integer = CInt(8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Dim MinPanelWidth As Integer = Math.Max(120, CInt(140 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
        Dim Calcolata As Integer = CInt((UsableWidth + Gap) / (MinPanelWidth + Gap))
        Return Math.Max(2, Math.Min(6, Calcolata))
    End Function

    ''' <summary>
    ''' Builds every slot once, shows page 1, then adds the paging bar and OK/Cancel.
    ''' ConfiguraOggetti runs last because it needs all of these in place. The form stays hidden
    ''' while it is built.
    ''' </summary>
    Private Sub Foto_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        AddHandler btnPreviousPage.Click, AddressOf btnPrevious_Click
        AddHandler btnNextPage.Click, AddressOf btnNext_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Me.Visible = False

        With Me.ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")

            Me.Text = .DescrizioniInLingua(725)
        End With

        ' The form first takes the monitor's full working area so CalcolaFotoPerRiga can measure
        ' it. ConfiguraOggetti later shrinks the form to fit its content.
        Me.Size = New Size(MyUiScale.ActiveMonitor.WorkingArea.Width, MyUiScale.ActiveMonitor.WorkingArea.Height)
        Dim FotoPerRiga As Integer = CalcolaFotoPerRiga()
        Dim GapH As Integer = CInt(8 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        ' Square side of each panel. Example with factor 1, width 1920 and 6 per row: (1840 −
        ' 8×5)/6 = 300. The gap uses the height factor here.
        Dim UsableWidthFoto As Integer = CInt((CInt(Me.Width - 80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) - (GapH * (FotoPerRiga - 1))) / FotoPerRiga)
        If UsableWidthFoto < 80 Then UsableWidthFoto = 80

        ' At most 200 slots. The first panel goes at the top-left, the rest of the first row
        ' follow one gap to the right of the previous panel, and each later panel sits one gap
        ' below the panel FotoPerRiga places earlier.
        For i As Integer = 1 To 200
            Dim panelFoto As New MyPanel()
            With panelFoto
                .Height = UsableWidthFoto
                .Width = .Height
                If i = 1 Then
                    .Top = CInt(5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
                    .Left = CInt(10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                ElseIf i <= FotoPerRiga Then
                    .Top = panelFoto_Collection(panelFoto_Collection.Count - 1).Top
                    .Left = panelFoto_Collection(panelFoto_Collection.Count - 1).Left + GapH + .Width
                Else
                    .Top = panelFoto_Collection(panelFoto_Collection.Count - FotoPerRiga).Top + GapH + UsableWidthFoto
                    .Left = panelFoto_Collection(panelFoto_Collection.Count - FotoPerRiga).Left

                    ' Panels in the same row share Top and Height, so the first panel that would
                    ' pass 90% of the working height minus the OK button height always starts a
                    ' new row. Stopping there keeps the slot count a multiple of FotoPerRiga,
                    ' unless the 200 cap comes first.
                    If .Top + .Height > MyUiScale.ActiveMonitor.WorkingArea.Height * 0.9 - btnOK.Height Then
                        .Height = 0
                        .Visible = False
                    End If
                End If
                If .Visible AndAlso .Top + .Height > TopMax Then
                    TopMax = .Top + .Height
                End If
                .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Visible
            End With

            ' The panel that overflowed is dropped without being added anywhere, so the
            ' collections hold only visible slots.
            If Not panelFoto.Visible Then Exit For
            Me.Controls.Add(panelFoto)
            panelFoto_Collection.Add(panelFoto)

            Dim picFoto As New RadPictureBox()
            With picFoto
                .Top = CInt(2 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
                .Left = CInt(5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                .PictureBoxElement.BorderBoxStyle = Telerik.WinControls.BorderBoxStyle.FourBorders
                .PictureBoxElement.ImageLayout = ImageLayout.Zoom
                Dim radzoom As New RadButtonElement("Zoom +")
                .TopPanel.LeftItems.Add(radzoom)
                ' The lambdas capture this slot's picture box, so each zoom button acts only on
                ' its own slot.
                AddHandler radzoom.Click, Sub() .ZoomProperties.ZoomIn()
                Dim radzoom2 As New RadButtonElement("Zoom -")
                .TopPanel.LeftItems.Add(radzoom2)
                AddHandler radzoom2.Click, Sub() .ZoomProperties.ZoomOut()
                .PanelDisplayMode = PictureBoxPanelDisplayMode.Always
            End With
            panelFoto.Controls.Add(picFoto)
            picFoto_Collection.Add(picFoto)


            Dim txtFoto_Nome As New MyTextBox
            With txtFoto_Nome
                .Enabled = False
                .Visible = False
            End With
            panelFoto.Controls.Add(txtFoto_Nome)
            txtFoto_Nome_Collection.Add(txtFoto_Nome)

            ' IndiceImmagine is the zero-based slot index, the same index the collections use.
            ' FormPrincipale links the button back to this form.
            Dim btnFoto As New MyButton_GestioneFoto
            btnFoto.Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(726)
            btnFoto.FormPrincipale = Me
            btnFoto.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            btnFoto.PercorsoFoto = Me.PercorsoFoto
            btnFoto.IndiceImmagine = i - 1
            ' Example with a 300-pixel panel at factor 1: (300 − 36 − 15)/2 = 124.5, and CInt
            ' rounds it to 124.
            btnFoto.Width = CInt((panelFoto.Width - 36 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo - 15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) / 2.0)
            btnFoto.Tag = "FOTO"
            panelFoto.Controls.Add(btnFoto)
            btnFoto_Collection.Add(btnFoto)

            Dim btnFotoIngrandisci As New MyButton_FotoIngrandisci
            btnFotoIngrandisci.Height = CInt(18 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnFotoIngrandisci.Width = CInt(18 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            btnFotoIngrandisci.Image = Me.ConfigurazioniSoftware.imlStandard.Images("TROVA")
            btnFotoIngrandisci.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            btnFotoIngrandisci.PercorsoFoto = Me.PercorsoFoto
            btnFotoIngrandisci.objFoto = btnFoto
            panelFoto.Controls.Add(btnFotoIngrandisci)
            btnFotoIngrandisci_Collection.Add(btnFotoIngrandisci)

            Dim btnFotoRuota As New MyButton
            ' The rotate icon is resized to the size of the enlarge icon so the two small buttons
            ' look alike. If either icon is missing, the rotate icon is used as it is.
            Dim iconaTrova As Image = Me.ConfigurazioniSoftware.imlStandard.Images("TROVA")
            Dim iconaRuota As Image = Me.ConfigurazioniSoftware.ToolbarImageList("RUOTA90")
            With btnFotoRuota
                .Height = CInt(18 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
                .Width = CInt(18 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                If iconaRuota IsNot Nothing AndAlso iconaTrova IsNot Nothing Then
                    .Image = New Bitmap(iconaRuota, iconaTrova.Size)
                Else
                    .Image = iconaRuota
                End If
                ' The slot index is stored as text, and RuotaImmagine parses it back.
                .Tag = (i - 1).ToString
            End With
            panelFoto.Controls.Add(btnFotoRuota)
            AddHandler btnFotoRuota.Click, AddressOf RuotaImmagine
            btnFotoRuota_Collection.Add(btnFotoRuota)

            Dim btnNoFoto As New MyButton_GestioneFoto
            btnNoFoto.Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(727)
            btnNoFoto.FormPrincipale = Me
            btnNoFoto.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            btnNoFoto.IndiceImmagine = i - 1
            btnNoFoto.Width = btnFoto.Width
            btnNoFoto.Tag = "NOFOTO"
            panelFoto.Controls.Add(btnNoFoto)
            btnNoFoto_Collection.Add(btnNoFoto)

        Next

        nPagina = 1

        ' Runs before the paging bar is placed. This only fills slots and does not depend on the
        ' bar.
        ShowFoto()

        ' The paging bar goes under the lowest visible panel, which is why TopMax was tracked
        ' during the loop.
        panelPages.Top = CInt(TopMax + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        Me.Controls.Add(panelPages)

        With btnPreviousPage
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Width = CInt(MyUiScale.ActiveMonitor.Bounds.Width * 0.04)
            .Image = Me.ConfigurazioniSoftware.imlStandard.Images("PRECEDENTE")
        End With
        panelPages.Controls.Add(btnPreviousPage)

        With lblPage
            .PosizioneRiga = 1
            .PosizioneColonna = btnPreviousPage.PosizioneColonna + 1
            .AutoSize = False
            .Width = CInt(MyUiScale.ActiveMonitor.Bounds.Width * 0.15)
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        End With
        panelPages.Controls.Add(lblPage)

        With btnNextPage
            .PosizioneRiga = 1
            .PosizioneColonna = lblPage.PosizioneColonna + 1
            .Width = btnPreviousPage.Width
            .Image = Me.ConfigurazioniSoftware.imlStandard.Images("SUCCESSIVO")
        End With
        panelPages.Controls.Add(btnNextPage)


        With btnOK
            .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.StandardDescriptions.OK)
        End With
        Me.Controls.Add(btnOK)


        With btnAnnulla
            .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        End With
        Me.Controls.Add(btnAnnulla)


        Call ConfiguraOggetti()

        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Enter moves focus as Tab does, except in a multiline MyTextBox, where it keeps its normal
    ''' meaning. Any other key marks the form modified once the active control's text differs from
    ''' its old value, ignoring case and surrounding spaces. Grids are excluded from this check.
    ''' </summary>
    Private Sub Foto_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        If e.KeyChar = ChrW(Keys.Return) Then
            If TypeOf Me.ActiveControl Is MyTextBox Then
                If CType(Me.ActiveControl, MyTextBox).Multiline Then
                    Exit Sub
                End If
            End If
            SendKeys.Send(vbTab)
        Else
            If Not bModifica Then
                If Not TypeOf Me.ActiveControl Is MyDataGrid Then
                    If MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
                        bModifica = True
                    End If
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' When there are unsaved changes, answering No cancels the close. OK and Cancel both go
    ''' through here, but OK clears bModifica first, so it never prompts.
    ''' </summary>
    Private Sub Foto_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bModifica Then
            With Me.ConfigurazioniSoftware
                If MessageBox.Show(String.Format("{0}{1}{2}", .DescrizioniInLingua(107), Environment.NewLine,
                    .DescrizioniInLingua(108)), .DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                    e.Cancel = True
                    Exit Sub
                End If
            End With
        End If

        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Lays out every slot and the bottom buttons, resizes the form to fit, then centres it. It
    ''' depends on panelPages already holding its controls, because it uses panelPages.Height.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ' Cancel is right-aligned with the last panel. That panel sits in the last column when the
        ' slot count is a multiple of FotoPerRiga.
        btnAnnulla.Left = panelFoto_Collection(panelFoto_Collection.Count - 1).Left + panelFoto_Collection(panelFoto_Collection.Count - 1).Width - btnAnnulla.Width

        For i As Integer = 0 To panelFoto_Collection.Count - 1
            With picFoto_Collection(i)
                ' The picture stays square. Its side is the panel height minus a margin and one
                ' button height, which leaves room for the button row underneath, and it is
                ' centred horizontally.
                .Height = CInt(panelFoto_Collection(i).Height - 12 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo - btnFoto_Collection(i).Height)
                .Width = .Height
                .Left = CInt((panelFoto_Collection(i).Width - .Width) / 2.0)
            End With
            Dim GAP_H As Integer = CInt(2 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            Dim GAP_V As Integer = CInt(2 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            btnFoto_Collection(i).Top = CInt(picFoto_Collection(i).Top + picFoto_Collection(i).Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnFotoIngrandisci_Collection(i).Top = CInt(btnFoto_Collection(i).Top + (btnFoto_Collection(i).Height - btnFotoIngrandisci_Collection(i).Height) / 2.0)
            btnFotoRuota_Collection(i).Top = btnFoto_Collection(i).Top
            btnNoFoto_Collection(i).Top = btnFoto_Collection(i).Top
            ' The four buttons form one row aligned to the panel's right edge, with three GAP_H
            ' gaps between them. LeftBase is the x position where that row starts.
            Dim btnTotal As Integer = btnFoto_Collection(i).Width + btnFotoIngrandisci_Collection(i).Width + btnFotoRuota_Collection(i).Width + btnNoFoto_Collection(i).Width + GAP_H * 3
            Dim LeftBase As Integer = panelFoto_Collection(i).Width - GAP_V - btnTotal
            btnFoto_Collection(i).Left = LeftBase
            btnFotoIngrandisci_Collection(i).Left = btnFoto_Collection(i).Left + btnFoto_Collection(i).Width + GAP_H
            btnFotoRuota_Collection(i).Left = btnFotoIngrandisci_Collection(i).Left + btnFotoIngrandisci_Collection(i).Width + GAP_H
            btnNoFoto_Collection(i).Left = btnFotoRuota_Collection(i).Left + btnFotoRuota_Collection(i).Width + GAP_H
        Next

        btnAnnulla.Top = CInt(panelPages.Top + panelPages.Height + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        btnOK.Top = btnAnnulla.Top
        btnOK.Left = CInt(btnAnnulla.Left - btnOK.Width - 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        ' The form's size comes from the Cancel button's position, so Cancel has to be placed
        ' first.
        Me.Width = CInt(btnAnnulla.Left + btnAnnulla.Width + 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Me.Height = CInt(btnAnnulla.Top + btnAnnulla.Height + 40 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        panelPages.Left = CInt((Me.Width - panelPages.Width) / 2)

        'sfondo
        If Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            Me.BackgroundImage = Image.FromFile(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        Me.CenterToActiveScreen()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Public entry point that puts a file from the temp folder into a slot and marks the form
    ''' modified. NomeImmagine is a name relative to PercorsoFilesTemp. A null or blank name does
    ''' nothing.
    ''' </summary>
    Public Sub VisualizzaImmagine(ByVal IndiceImmagine As Integer, ByVal NomeImmagine As String)

        If NomeImmagine IsNot Nothing AndAlso NomeImmagine.Trim.Length > 0 Then

            txtFoto_Nome_Collection(IndiceImmagine).Text = NomeImmagine
            ImgApp = Image.FromFile(String.Format("{0}{1}", Me.ConfigurazioniSoftware.PercorsoFilesTemp, txtFoto_Nome_Collection(IndiceImmagine).Text))
            picFoto_Collection(IndiceImmagine).Image = ImgApp
            bModifica = True

        End If

    End Sub

    ''' <summary>
    ''' Empties a slot. SaveFoto then skips the slot, so its row disappears and the later photos on
    ''' the page move up one Ordine.
    ''' </summary>
    Public Sub EliminaImmagine(ByVal IndiceImmagine As Integer)

        picFoto_Collection(IndiceImmagine).Image = Nothing
        btnFoto_Collection(IndiceImmagine).NomeImmagine = String.Empty
        txtFoto_Nome_Collection(IndiceImmagine).Text = String.Empty
        bModifica = True

    End Sub

    ''' <summary>
    ''' Rotates a new copy of the slot's temp file rather than the file itself. The file in
    ''' PercorsoFoto does not change until SaveFoto copies the result back.
    ''' </summary>
    Private Sub RuotaImmagine(ByVal sender As Object, ByVal e As EventArgs)
        Dim IndiceImmagine As Integer = Integer.Parse(DirectCast(sender, MyButton).Tag.ToString)
        ' A slot with no photo has nothing to rotate.
        If txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Length = 0 Then Return

        ' This takes the suffix added after the last "#". Example: "casa#abc123.jpg" gives
        ' "abc123.jpg", length 10. The Substring then keeps 15 − 10 − 1 = 4 characters, "casa",
        ' and appends ".jpg" to get the base name "casa.jpg".
        Dim fName As String = txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Split("#"c).Last

        fName = txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Substring(0, txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Length - fName.Length - 1) &
               Path.GetExtension(txtFoto_Nome_Collection(IndiceImmagine).Text.Trim)

        Dim NomeFilesTemp As String

        ' Random names are retried until one is not on disk. "#" is stripped from the random part
        ' so the last "#" always marks the added suffix.
        Do
            NomeFilesTemp = String.Format("{0}{1}#{2}{3}", Me.ConfigurazioniSoftware.PercorsoFilesTemp, Path.GetFileNameWithoutExtension(fName),
                                       Path.GetRandomFileName.Replace("#", ""), Path.GetExtension(fName))
        Loop While FunzioniFiles.File.TestaEsistenza(NomeFilesTemp)

        File.Copy(String.Format("{0}{1}", Me.ConfigurazioniSoftware.PercorsoFilesTemp, txtFoto_Nome_Collection(IndiceImmagine).Text),
                  NomeFilesTemp, True)

        ' The source and target are the same file, so the copy is modified in place.
        FunzioniImmagini.Rotate(NomeFilesTemp, RotationTypeEnum.FLIP_NONE, NomeFilesTemp)

        picFoto_Collection(IndiceImmagine).Image = Image.FromFile(NomeFilesTemp)
        txtFoto_Nome_Collection(IndiceImmagine).Text = Path.GetFileName(NomeFilesTemp)

        ' The slot button is kept in step with the new temp name, just as ShowFoto does.
        btnFoto_Collection(IndiceImmagine).NomeImmagine = txtFoto_Nome_Collection(IndiceImmagine).Text

        bModifica = True

    End Sub

    ''' <summary>
    ''' The current page is saved first. bModifica is cleared so FormClosing does not prompt, then
    ''' HasToSave is set for the caller before closing.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Call SaveFoto()
        bModifica = False
        Me.HasToSave = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Page 1 is the lower bound. SaveFoto must run before nPagina changes, because it computes its
    ''' Ordine range from the current page.
    ''' </summary>
    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If nPagina = 1 Then
            Exit Sub
        End If

        Call SaveFoto()

        nPagina -= 1

        ShowFoto()

    End Sub

    ''' <summary>
    ''' There is no upper limit. A page past the last stored Ordine just shows empty slots.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Call SaveFoto()

        nPagina += 1

        ShowFoto()

    End Sub

    ''' <summary>
    ''' Replaces the current page's rows in dtFoto with the filled slots, in slot order, then
    ''' empties every slot, so ShowFoto or closing has to follow. Example with 18 slots on page 2:
    ''' rows with Ordine 19..36 are removed, and filled slots are re-added as 19, 20, … with no
    ''' gaps.
    ''' </summary>
    Private Sub SaveFoto()
        'cancello il vecchio e salvo il nuovo
        Dim OrdineBase As Integer = panelFoto_Collection.Count * (nPagina - 1)
        For Each rigaVecchia As DataRow In dtFoto.Select(String.Format("Ordine > {0} AND Ordine <= {1}", OrdineBase, OrdineBase + panelFoto_Collection.Count))
            dtFoto.Rows.Remove(rigaVecchia)
        Next

        Dim UltimoOrdine As Integer = OrdineBase
        For IndiceImmagine As Integer = 0 To panelFoto_Collection.Count - 1
            ' Slots whose temp file no longer exists are dropped together with their row.
            If txtFoto_Nome_Collection(IndiceImmagine) IsNot Nothing AndAlso txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Length > 0 Then
                If FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", Me.ConfigurazioniSoftware.PercorsoFilesTemp,
                                                                 txtFoto_Nome_Collection(IndiceImmagine).Text.Trim)) Then

                    Dim fName As String = txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Split("#"c).Last

                    fName = txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Substring(0, txtFoto_Nome_Collection(IndiceImmagine).Text.Trim.Length - fName.Length - 1) &
                                          Path.GetExtension(txtFoto_Nome_Collection(IndiceImmagine).Text.Trim)

                    ' The file is written under the base name with the suffix removed, replacing
                    ' any file of that name in PercorsoFoto.
                    File.Copy(String.Format("{0}{1}", Me.ConfigurazioniSoftware.PercorsoFilesTemp,
                                           txtFoto_Nome_Collection(IndiceImmagine).Text.Trim),
                              String.Format("{0}{1}", Me.PercorsoFoto, fName), True)

                    UltimoOrdine += 1
                    ' New rows go to the end of the table. Order is defined only by "Ordine",
                    ' which ShowFoto filters on.
                    Dim nuovaRigaFoto As DataRow = dtFoto.Rows.Add

                    nuovaRigaFoto.Item("Ordine") = UltimoOrdine
                    nuovaRigaFoto.Item("Nome") = fName
                End If
            End If
            ' The image is disposed once the slot is emptied, since the next page reuses the same
            ' controls.
            txtFoto_Nome_Collection(IndiceImmagine).Text = String.Empty
            If picFoto_Collection(IndiceImmagine).Image IsNot Nothing Then picFoto_Collection(IndiceImmagine).Image.Dispose()
            picFoto_Collection(IndiceImmagine).Image = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Fills the slots for nPagina from dtFoto. Slots with no matching row, or whose file is
    ''' missing from PercorsoFoto, stay empty. dtFoto must be assigned before Load, because it is
    ''' used here without a check.
    ''' </summary>
    Private Sub ShowFoto()

        With Me.ConfigurazioniSoftware
            lblPage.Text = String.Format("{0} {1}", .DescrizioniInLingua(798), nPagina.ToString.Trim)
        End With
        With dtFoto.Columns
            ' A table with no columns gets "Ordine" and "Nome" here, so the caller may pass an
            ' empty DataTable.
            If .Count = 0 Then
                .Add("Ordine", GetType(Integer))
                .Add("Nome", GetType(String))
            End If
        End With

        For i As Integer = 0 To panelFoto_Collection.Count - 1
            ' 1-based position in the whole list. Example: 18 slots, page 2, slot 0 gives 19.
            Dim Ordine As Integer = (panelFoto_Collection.Count * (nPagina - 1) + i + 1)
            Dim dvFoto As New DataView(dtFoto, String.Format("Ordine = {0}", Ordine), String.Empty, DataViewRowState.CurrentRows)

            If dvFoto.Count > 0 Then
                Dim NomeFoto As String = dvFoto.Item(0).Item("Nome").ToString
                If FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", Me.PercorsoFoto, NomeFoto)) Then
                    Dim NomeFilesTemp As String

                    ' Each displayed photo gets its own temp copy named "base#random.ext". Later
                    ' edits and rotations act on that copy, and SaveFoto strips the suffix again.
                    Do
                        NomeFilesTemp = String.Format("{0}{1}#{2}{3}", Me.ConfigurazioniSoftware.PercorsoFilesTemp, Path.GetFileNameWithoutExtension(NomeFoto),
                                                   Path.GetRandomFileName.Replace("#", ""), Path.GetExtension(NomeFoto))
                    Loop While FunzioniFiles.File.TestaEsistenza(NomeFilesTemp)

                    File.Copy(String.Format("{0}{1}", Me.PercorsoFoto, NomeFoto),
                              NomeFilesTemp, True)

                    txtFoto_Nome_Collection(i).Text = Path.GetFileName(NomeFilesTemp)

                    ImgApp = Image.FromFile(NomeFilesTemp)
                    picFoto_Collection(i).Image = ImgApp
                    btnFoto_Collection(i).NomeImmagine = txtFoto_Nome_Collection(i).Text
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Backing field of the table of photo positions and file names that the caller supplies.
    ''' </summary>
    Private _dtFoto As DataTable

    Public Property dtFoto() As DataTable
        Get
            Return _dtFoto
        End Get
        Set(ByVal value As DataTable)
            _dtFoto = value
        End Set
    End Property


    Private _NomeArchivio As String

    Public Property NomeArchivio() As String
        Get
            Return _NomeArchivio
        End Get
        Set(ByVal value As String)
            _NomeArchivio = value
        End Set
    End Property


End Class
