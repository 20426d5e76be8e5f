' Lays out a record-editing view, with the field panel on the left and one or two photo panels on
' the right, and handles that view's photo buttons: choose a file, rotate, enlarge, clear, manage
' further photos and scan. Every photo handler first picks the main or the second photo set from
' the sender, then works on that set's text box and picture box. Each photo text box holds the
' photo's bare file name in Text. The rotate handler reads Tag as a file name under the temp
' folder. Each handler that changes a photo sets bModifica.
Imports C1.Win.C1TrueDBGrid
Imports Configurazioni
Imports Configurazioni.Constants
Imports Configurazioni.MySupportFunction
Imports FunzioniComuni.FilesFunction
Imports FunzioniComuni.CalculatorImage

Imports System.IO

Imports Telerik.WinControls.UI


Partial Public Class Gestione
    Inherits Configurazioni.MyUserControl

    ''' <summary>
    ''' A zero OriginalWidth means there is no baseline width yet, so nothing is laid out; the same
    ''' check also prevents a division by zero below.
    ''' </summary>
    Public Sub ResizeForm()
        If OriginalWidth = 0 Then Return

        ' Gives the shrink relative to the original width as a whole percentage, positive when
        ' narrower: OriginalWidth 1000 and Width 800 give 200/1000*100 = 20.
        Dim DifferenceForm = CInt((OriginalWidth - Width) / OriginalWidth * 100.0)
        Dim PanelCampiWidth = Width

        If GestioneFoto Then
            'In ridimensionamento devo ottenere lo stesso rapporto
            Dim PanelFotoWidth = Math.Min(CInt(Me.Width * 0.22), 320)
            PanelFotoWidth = Math.Max(PanelFotoWidth, 180)
            PanelCampiWidth = Math.Max(180, Width - PanelFotoWidth - CInt(36 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))

            panelFoto.Width = PanelFotoWidth
            panelFoto2.Width = PanelFotoWidth

            With panelFoto
                .Left = Me.Width - .Width - CInt(20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                ' The field panel ends 12 scaled units left of the photo panel; this value
                ' replaces the one computed above and is the limit used by the control clamps
                ' further down.
                PanelCampiWidth = CInt(.Left - 12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End With

            panelFoto2.Left = panelFoto.Left

            With picFoto
                .Left = CInt(12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

                .Width = Me.panelFoto.Width - .Left - CInt(12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                ' Square picture, inset 12 scaled units on each side of the panel.
                .Height = .Width
            End With

            With picFoto2
                .Left = picFoto.Left
                .Width = picFoto.Width
                .Height = picFoto.Height
            End With

            PosizionaBottoniFoto(panelFoto, picFoto, btnFoto, btnNoFoto, btnFotoRuota, btnFotoIngrandisci, btnScan, btnFoto_Altre)
            ' The second set passes Nothing because it has no button for further photos.
            PosizionaBottoniFoto(panelFoto2, picFoto2, btnFoto2, btnNoFoto2, btnFotoRuota2, btnFotoIngrandisci2, btnScan2, Nothing)

            SincronizzaBottoniFotoPrincipale()
            BloccaTopFoto()

            ' Realigns the second photo panel with the main one after the button placement and top
            ' locking above.
            panelFoto2.Left = Me.panelFoto.Left
        End If

        ConfigurazioniSoftware.ConfigurazioneStandardOggettiChild(Me, panelCampi, Nothing, DifferenceForm)

        ' Never narrower than 180, even when the photo column leaves less room.
        panelCampi.Width = Math.Max(180, PanelCampiWidth)

        panelCampi.AutoScroll = True

        ' Turning on AutoScroll can bring up a vertical scrollbar. The form is then widened by 30,
        ' and the photo panel is moved to 3 scaled units from the right edge, with a 5 unit gap to
        ' the fields. Without photos, PanelCampiWidth is still the width from before the widening.
        If panelCampi.VerticalScroll.Visible Then
            Me.Width = Me.Width + 30

            If GestioneFoto Then
                With panelFoto
                    .Left = CInt(Me.Width - 3 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo - .Width)
                    PanelCampiWidth = CInt(.Left - 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                End With

                panelFoto2.Left = panelFoto.Left
            End If

            panelCampi.Width = PanelCampiWidth
        End If

        ' Pins each field button 15 scaled units from the field panel's right edge, stretches its
        ' text box to end 5 units before it, and gives the button the text box's height and top.
        For Each myBtn As Configurazioni.MyButton In btnCampi_Collection
            With myBtn
                .Left = CInt(panelCampi.Width - .Width - 15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

                With .txtControlReference
                    .Width = CInt(myBtn.Left - .Left - 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

                    myBtn.Height = .Height
                    myBtn.Top = .Top
                End With
            End With
        Next

        ' The file buttons, path boxes and open links are matched by index, so entries at the same
        ' position must belong to the same field.
        For IndexFind = 0 To btnFindFile_Collection.Count - 1
            With btnFindFile_Collection(IndexFind)
                ' With a separate path per item, the file box is moved to start just after its
                ' path box.
                If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                    .txtFile.Left = txtPathFile_Collection(IndexFind).Left + txtPathFile_Collection(IndexFind).Width + CInt(5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                End If

                .Height = .txtFile.Height
                .Top = .txtFile.Top
                .Left = .txtFile.Left + .txtFile.Width + CInt(5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

            End With

            With lnkOpenFile_Collection(IndexFind)
                ' Centres the link vertically on the file box: a box 24 high and a link 16 high
                ' give an offset of 4.
                .Top = .txtFile.Top + CInt((.txtFile.Height - .Height) / 2)
                .Left = btnFindFile_Collection(IndexFind).Left + btnFindFile_Collection(IndexFind).Width + CInt(10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End With
        Next

        For Each myNum As Configurazioni.MyNumericBox In txtNumericCampi_Collection
            ' Only controls above TopMax that overflow the limit are trimmed to end at it: Left
            ' 100, Width 300 and limit 350 give 250.
            If myNum.Top < TopMax AndAlso myNum.Left + myNum.Width > PanelCampiWidth Then
                myNum.Width = PanelCampiWidth - myNum.Left
            End If
        Next

        For Each myDate As Configurazioni.MyDateBox In txtDateCampi_Collection
            If myDate.Top < TopMax AndAlso myDate.Left + myDate.Width > PanelCampiWidth Then
                myDate.Width = PanelCampiWidth - myDate.Left
            End If
        Next

        For Each myNoData As Configurazioni.MyLink_NoData In txtNoData_Collection
            myNoData.Left = CInt(myNoData.txtControlData.Left + myNoData.txtControlData.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Next

        For Each lnk In lnkCampi_Collection
            With lnk.objTextLink
                ' Shrinks the linked text box by the link's width less 5 units, then places the
                ' link just after it. For example, width 200, link 40 and factor 1 give 165, and
                ' the link goes at Left+170.
                .Width = .Width - CInt(lnk.Width - 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                lnk.Left = CInt(.Left + .Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                lnk.Top = .Top + CInt((.Height - lnk.Height) / 2)
            End With
        Next

        For Each myCmbBox In cmbCampi_Collection
            If myCmbBox.Top < TopMax AndAlso myCmbBox.Left + myCmbBox.Width > PanelCampiWidth Then
                myCmbBox.Width = PanelCampiWidth - myCmbBox.Left
            End If
        Next

        For Each myChk In chkCampi_Collection
            If myChk.Top < TopMax AndAlso myChk.Left + myChk.Width > PanelCampiWidth Then
                myChk.Width = PanelCampiWidth - myChk.Left
            End If
        Next

        ' The field panel fills the height below its top, and the background picture stays 20
        ' pixels smaller in both directions.
        panelCampi.Height = Me.Height - panelCampi.Top

        With picSfondo
            .Width = panelCampi.Width - 20
            .Height = panelCampi.Height - 20
        End With
    End Sub

    Private Sub btnFoto_Click(sender As Object, e As EventArgs)
        Dim myTxt As Configurazioni.MyTextBox
        Dim myPic As RadPictureBox
        If sender Is btnFoto Then
            myTxt = txtFoto
            myPic = picFoto
        Else
            myTxt = txtFoto2
            myPic = picFoto2
        End If

        Dim Dialog As New OpenFileDialog With {
            .Title = ConfigurazioniSoftware.DescrizioniInLingua(61)
        }
        ' With a photo already set, the dialog opens on the last used folder, or on the archive's
        ' photo folder if none, and preselects the current name. Otherwise it opens on the last
        ' folder, or on the drive root of the data path.
        If myTxt.Text.Trim.Length > 0 Then
            If ConfigurazioniSoftware.CurrentOptions.LastImagePath.Length = 0 Then
                Dialog.InitialDirectory = String.Format("{0}{1}\Foto", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)
            Else
                Dialog.InitialDirectory = ConfigurazioniSoftware.CurrentOptions.LastImagePath
            End If

            Dialog.FileName = myTxt.Text.Trim
        Else
            If ConfigurazioniSoftware.CurrentOptions.LastImagePath.Length = 0 Then
                Dialog.InitialDirectory = Path.GetPathRoot(ConfigurazioniSoftware.PercorsoFilesDB)
            Else
                Dialog.InitialDirectory = ConfigurazioniSoftware.CurrentOptions.LastImagePath
            End If

            Dialog.FileName = String.Empty
        End If

        If Dialog.ShowDialog = DialogResult.OK AndAlso Dialog.FileName.Length > 0 Then
            Try
                Dim fileName As String = Path.GetFileName(Dialog.FileName)
                Dim bOk = True
                Dim PercorsoFile As String = $"{ConfigurazioniSoftware.PercorsoFilesDB}{NomeArchivio}\Foto\"

                ' A file with the same name already in the archive's photo folder needs
                ' confirmation, and the default button is No. Declining leaves the text box and
                ' picture unchanged.
                If GestioneFiles.File.TestaEsistenza($"{PercorsoFile}{fileName}") AndAlso
                    MessageBox.Show($"{ConfigurazioniSoftware.DescrizioniInLingua(197)}{Environment.NewLine}{$"{PercorsoFile}{fileName}"}{Environment.NewLine}{ConfigurazioniSoftware.DescrizioniInLingua(198)}{Environment.NewLine}{ConfigurazioniSoftware.DescrizioniInLingua(199)}", ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    bOk = False
                End If

                If bOk Then
                    SaveTemporaryImage(Dialog.FileName, myTxt, myPic)
                    ' Only the bare file name is stored, not the folder chosen in the dialog.
                    myTxt.Text = fileName
                End If

                ' The last folder is saved even when replacing a file is declined.
                ConfigurazioniSoftware.CurrentOptions.LastImagePath = Path.GetDirectoryName(Dialog.FileName)
                ConfigurazioniSoftware.CurrentOptions.Save()

                bModifica = True
            Catch ex As Exception
                ' Any failure while loading or saving options ends in a generic warning, and
                ' bModifica is not set.
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(118), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If

        Dialog = Nothing
    End Sub

    Private Sub btnFotoRuota_Click(sender As Object, e As EventArgs)
        Dim myTxt As Configurazioni.MyTextBox
        Dim myPic As RadPictureBox
        If sender Is btnFotoRuota Then
            myTxt = txtFoto
            myPic = picFoto
        Else
            myTxt = txtFoto2
            myPic = picFoto2
        End If

        ' An empty Tag means there is no temporary image to rotate.
        If myTxt.Tag.ToString.Length = 0 Then Return

        Me.Cursor = Cursors.WaitCursor

        Dim NewImage As String
        ' Builds the temporary file name as source name, "_", a random name and the source
        ' extension, retrying until the name is free, so the source file is never overwritten.
        Do
            NewImage = String.Format("{0}{1}_{2}{3}", ConfigurazioniSoftware.PercorsoFilesTemp, Path.GetFileNameWithoutExtension(myTxt.Tag.ToString), Path.GetRandomFileName, Path.GetExtension(myTxt.Tag.ToString))
        Loop While FunzioniFiles.File.TestaEsistenza(NewImage)

        ' The image is read from the temp folder under the name held in Tag and written to the new
        ' name, which is then loaded as the current temporary image.
        FunzioniImmagini.Rotate($"{ConfigurazioniSoftware.PercorsoFilesTemp}{myTxt.Tag}", FunzioniComuni.RotationTypeEnum.FLIP_NONE, NewImage)
        SaveTemporaryImage(NewImage, myTxt, myPic)

        Me.Cursor = Cursors.Default

        bModifica = True
    End Sub

    Private Sub btnFotoIngrandisci_Click(sender As Object, e As EventArgs)
        Dim myTxt As Configurazioni.MyTextBox
        If sender Is btnFotoIngrandisci Then
            myTxt = txtFoto
        Else
            myTxt = txtFoto2
        End If

        If myTxt.Text.Trim.Length = 0 Then Return

        Dim PercorsoFile = $"{ConfigurazioniSoftware.PercorsoFilesDB}{NomeArchivio}\Foto\"
        ' Ensures the photo folder exists before the viewer is given a path inside it.
        FunzioniFiles.Directory.Create(PercorsoFile)

        With dllVisualizzaFoto
            .ConfigurazioniSoftware = ConfigurazioniSoftware
            .PercorsoFoto = $"{PercorsoFile}{myTxt.Text}"
            .ShowDialog()
        End With
    End Sub

    Private Sub btnNoFoto_Click(sender As Object, e As EventArgs)
        If sender Is btnNoFoto Then
            txtFoto.Text = String.Empty
            ' Empties the name and marks the Tag for deletion.
            txtFoto.Tag = "#DELETE#"

            picFoto.Image = Nothing
        Else
            txtFoto2.Text = String.Empty
            txtFoto2.Tag = "#DELETE#"

            picFoto2.Image = Nothing
        End If

        bModifica = True
    End Sub

    Private Sub btnFoto_Altre_Click(sender As Object, e As EventArgs)
        Dim PercorsoFile = $"{ConfigurazioniSoftware.PercorsoFilesDB}{NomeArchivio}\Foto\"
        FunzioniFiles.Directory.Create(PercorsoFile)

        ' The dialog edits a copy of the photo table, and the copy replaces the shared table only
        ' when HasToSave is set. bModifica is still set afterwards, even when nothing is saved.
        With New Foto With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware,
            .NomeArchivio = Me.NomeArchivio,
            .dtFoto = GestioneArchivi.dtFoto.Copy(),
            .PercorsoFoto = PercorsoFile
        }

            .ShowDialog()

            If .HasToSave Then
                GestioneArchivi.dtFoto = .dtFoto
            End If
        End With

        bModifica = True
    End Sub

    Private Sub btnScan_Click(sender As Object, e As EventArgs)
        Dim myTxt As Configurazioni.MyTextBox
        Dim myPic As RadPictureBox
        If sender Is btnScan Then
            myTxt = txtFoto
            myPic = picFoto
        Else
            myTxt = txtFoto2
            myPic = picFoto2
        End If

        ' This view stays hidden while the scanner dialog is open and is shown again afterwards.
        Me.Visible = False

        With New Scanner.Scan
            .ConfigurazioniSoftware = ConfigurazioniSoftware

            .TextForm = ConfigurazioniSoftware.DescrizioniInLingua(784)

            .TextSource = ConfigurazioniSoftware.DescrizioniInLingua(782)

            .TextScan = ConfigurazioniSoftware.DescrizioniInLingua(783)

            .FileNameLabel = ConfigurazioniSoftware.DescrizioniInLingua(781)

            .FileName = String.Empty
            .ShowDialog()

            If .bSeleziona Then
                ' The scan is saved as a JPEG in the temp folder, named from the entered name made
                ' valid for a file system. No collision check is made here, so an existing file of
                ' that name is written over.
                Dim fileName = $"{ConfigurazioniSoftware.PercorsoFilesTemp}{FunzioniFiles.File.GetValidName(.FileName)}.jpg"
                .ScannedImage.Save(fileName)

                SaveTemporaryImage(fileName, myTxt, myPic)
                ' The text box gets the file name of the temporary scan.
                myTxt.Text = Path.GetFileName(fileName)

                bModifica = True
            End If
        End With

        Me.Visible = True
    End Sub

End Class
