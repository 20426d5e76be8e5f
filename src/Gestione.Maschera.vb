' Lays out a Telerik-based user control: a photo column on the right with two stacked photo
' panels, a field panel filling the width to its left, and data grids sharing the remaining
' height. Sizes are scaled by the global screen width and height factors, and TopMax tracks the
' lowest occupied coordinate as the photos, LastObj and grids are placed in turn. Other members
' show or hide field editors flagged HasNoDigit, open a modal editor for a field's text box, and
' reload each grid's rows from a per-record XML file whose name is built from the grid Tag and
' txtCodice.
Imports Telerik.WinControls.UI

Imports FunzioniComuni
Imports Configurazioni
Imports VisualizzatoreImmagini

Partial Public Class Gestione
    Inherits Configurazioni.MyUserControl

#Region " Gestione maschere "

    Private Sub ConfiguraOggetti()
#Region " Riposiziono i controlli "

        ' The first grid's row position moves one past the current IndiceRiga before the standard
        ' configuration runs.
        If nGrid > 0 Then
            IndiceRiga += 1
            gridCampi(1).PosizioneRiga = IndiceRiga
        End If

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

#End Region


#Region " Layout foto "

        ' Without photos, the starting page foot is the control's own height.
        TopMax = Me.Height


        If GestioneFoto Then

            ' Calcolo della larghezza della colonna con le immagini

            Dim colWidth As Integer
            If Me.Width <= 960 Then
                colWidth = 170
            ElseIf Me.Width <= 1280 Then
                colWidth = 200
            ElseIf Me.Width <= 1600 Then
                colWidth = 220
            Else
                colWidth = 240
            End If

            ' The tier is then capped at 18% of the width and clamped to 120..160. For example,
            ' width 800 gives 170, then 144, which stays 144; width 1920 gives 240, then 160.
            colWidth = Math.Min(colWidth, CInt(Me.Width * 0.18))
            colWidth = Math.Max(colWidth, 120)
            colWidth = Math.Min(colWidth, 160)

            ' Applico larghezza comune
            panelFoto.Width = colWidth
            panelFoto2.Width = colWidth

            ' Allineamento orizzontale corretto
            panelFoto.Left = Me.Width - panelFoto.Width - CInt(20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            panelFoto2.Left = panelFoto.Left

            ' Calcolo dimensione uniforme immagini rispetto a larghezza coordinata
            Dim imgSize As Integer = panelFoto.Width - CInt(24 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            imgSize = Math.Min(imgSize, CInt(104 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
            imgSize = Math.Max(imgSize, CInt(80 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))

            ' Posizionamento coerente e centrato
            With picFoto
                .Top = 2
                ' Centring uses CInt, which rounds halves to even; 40/2 gives exactly 20.
                .Left = CInt((panelFoto.Width - imgSize) / 2)
                .Width = imgSize
                .Height = .Width ' Quadrata
            End With

            With picFoto2
                .Top = 2
                .Left = picFoto.Left
                .Width = picFoto.Width
                .Height = picFoto.Height
            End With

            ' Distribuzione dei bottoni
            PosizionaBottoniFoto(panelFoto, picFoto, btnFoto, btnNoFoto, btnFotoRuota, btnFotoIngrandisci, btnScan, btnFoto_Altre)
            ' The second panel has no "other photos" button, so Nothing is passed in that slot.
            PosizionaBottoniFoto(panelFoto2, picFoto2, btnFoto2, btnNoFoto2, btnFotoRuota2, btnFotoIngrandisci2, btnScan2, Nothing)

            ' Calcolo altezza minima per contenere tutto il blocco foto più i pulsanti
            Dim minHeight1 As Integer = picFoto.Bottom
            ' Nothing entries are skipped, so the height comes from the picture and whichever
            ' buttons exist, plus a scaled 18-pixel bottom margin.
            For Each btn In {btnFoto, btnNoFoto, btnFotoRuota, btnFotoIngrandisci, btnScan, btnFoto_Altre}
                If btn IsNot Nothing Then minHeight1 = Math.Max(minHeight1, btn.Bottom)
            Next
            minHeight1 += CInt(18 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            Dim minHeight2 As Integer = picFoto2.Bottom
            For Each btn In {btnFoto2, btnNoFoto2, btnFotoRuota2, btnFotoIngrandisci2, btnScan2}
                If btn IsNot Nothing Then minHeight2 = Math.Max(minHeight2, btn.Bottom)
            Next
            minHeight2 += CInt(18 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            ' Spazio tra pannelli
            Dim spacing As Integer = CInt(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            ' Posizione verticale dei pannelli
            With panelFoto
                .Top = 0
                ' Heights only grow here: each panel keeps its current height if that is already
                ' larger than the content or the scaled 120 floor.
                .Height = Math.Max(.Height, minHeight1)
                .Height = Math.Max(.Height, CInt(120 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo))
            End With

            With panelFoto2
                .Height = Math.Max(.Height, minHeight2)
                .Height = Math.Max(.Height, CInt(120 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo))
                ' The second panel sits one scaled 10-pixel gap below the first.
                .Top = panelFoto.Top + panelFoto.Height + spacing
            End With

            ' Verifica e sincronizza le dimensioni finali con un controllo di sicurezza
            If panelFoto IsNot Nothing AndAlso panelFoto2 IsNot Nothing Then
                ' Sincronizza l'altezza come ultimo passaggio
                panelFoto.Height = Math.Max(panelFoto.Height, panelFoto2.Height)

                ' E aggiorna posizione verticale del secondo pannello
                panelFoto2.Top = panelFoto.Top + panelFoto.Height + spacing
            End If

            ' The picture positions are re-applied after these two calls, so both pictures end at
            ' top 2 and centred in the final panel width.
            SincronizzaBottoniFotoPrincipale()
            BloccaTopFoto()

            ' Centra immagini rispetto a coordinata finale
            If picFoto IsNot Nothing Then
                picFoto.Top = 2
                picFoto.Left = CInt((panelFoto.Width - picFoto.Width) / 2)
            End If

            If picFoto2 IsNot Nothing Then
                picFoto2.Top = 2
                picFoto2.Left = picFoto.Left
            End If


            ' RICALCOLO della larghezza dei campi testuali per evitare sovrapposizione
            If panelCampi IsNot Nothing Then
                ' The field panel stops 12 scaled pixels left of the photo column; Math.Max stops
                ' a negative width when the control is very narrow.
                panelCampi.Width = Math.Max(0, panelFoto.Left - CInt(12 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
            End If

            ' Calcolo della nuova TopMax (fine pannello foto più margine finale)
            TopMax = CInt(panelFoto2.Top + panelFoto2.Height + (20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo))
        End If
#End Region


#Region " Ricalcolo il Top Max "
        ' Se esiste un oggetto sotto il Top del foglio lo prendo come piede pagina iniziale
        If LastObj IsNot Nothing AndAlso LastObj.Top + LastObj.Height > TopMax Then TopMax = LastObj.Top + LastObj.Height
#End Region


#Region " Dimensiono i bottoni dei files all'altezza massima Tasto - No Foto "

        If GestioneFoto Then

            Dim hBtn, wBtn As Integer

            ' The three file buttons all take the largest height and the largest width among them,
            ' so they line up at the same size.
            hBtn = btnFoto.Height
            wBtn = btnFoto.Width

            hBtn = Math.Max(hBtn, btnNoFoto.Height)
            wBtn = Math.Max(wBtn, btnNoFoto.Width)

            hBtn = Math.Max(hBtn, btnFoto_Altre.Height)
            wBtn = Math.Max(wBtn, btnFoto_Altre.Width)

            btnFoto.Height = hBtn
            btnFoto.Width = wBtn

            btnNoFoto.Height = hBtn
            btnNoFoto.Width = wBtn

            btnFoto_Altre.Height = hBtn
            btnFoto_Altre.Width = wBtn

            ' Ordine tabulazioni
            btnFoto.TabIndex = 1000
            ' Indices from 1000 for the first panel and from 1010 for the second keep each panel's
            ' buttons grouped, in this order, in the tab sequence.
            btnFotoRuota.TabIndex = 1001
            btnNoFoto.TabIndex = 1002
            btnFoto_Altre.TabIndex = 1003

            btnFoto2.TabIndex = 1010
            btnFotoRuota2.TabIndex = 1011
            btnNoFoto2.TabIndex = 1012

        End If

#End Region

        ' The field panel is added only after its width has been set in the photo layout.
        panelCampi.Top = 0
        panelCampi.Left = 0
        Me.Controls.Add(panelCampi)

#Region " Layout Griglia "

        ' Ricalcolo altezza delle grid
        If nGrid > 0 Then

            ' The space from the first grid's top to the bottom of the control, less a 20-pixel
            ' bottom margin and a 20-pixel gap between grids, is split evenly. Height 600, top
            ' 200, two grids, factor 1 gives (600-200-20-20)/2 = 180.
            Dim h As Integer = CInt(Math.Floor((Me.Height - gridCampi(1).Top - 20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo - (nGrid - 1) * 20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo) / nGrid))
            ' Each grid gets at least a scaled 54 pixels, even if the stack then runs past the
            ' control's bottom.
            If h < 54 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo Then h = CInt(54 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            gridCampi(1).Height = h

            For g As Integer = 2 To nGrid
                ' Each later grid starts one scaled 20-pixel gap below the previous one and takes
                ' the same height.
                gridCampi(g).Top = CInt(gridCampi(g - 1).Top + gridCampi(g - 1).Height + 20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
                gridCampi(g).Height = h
            Next

            If GestioneFoto Then
                ' Sincronizza i margini a destra per evitare che le grid vadano sotto ai pannelli foto
                For Each g In gridCampi
                    ' Only grids that start above the second photo panel's bottom and reach past
                    ' its left edge are narrowed. They end 5 pixels, scaled by the height factor,
                    ' before the photos. Empty slots are skipped.
                    If g IsNot Nothing AndAlso g.Top < panelFoto2.Top + panelFoto2.Height AndAlso g.Left + g.Width > panelFoto2.Left Then
                        g.Width = CInt(panelFoto2.Left - g.Left - 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
                    End If
                Next
            End If
        End If

#End Region


        ' Se top Grid maggiore del max top => aumento il max Top
        For g As Integer = 1 To nGrid
            ' Grids with a top of zero or less are not counted when extending the page foot.
            If gridCampi(g).Top > 0 AndAlso gridCampi(g).Top + gridCampi(g).Height > TopMax Then TopMax = gridCampi(g).Top + gridCampi(g).Height
        Next


        ' Carico il bmp dello sfondo
        If CatalogoSelezionato.Sfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", ConfigurazioniSoftware.PercorsoFilesSfondi, CatalogoSelezionato.Sfondo)) Then
            With picSfondo
                .PictureBoxElement.ImageLayout = ImageLayout.Zoom
                ' Image.FromFile keeps the file open while the image is in use.
                .PictureBoxElement.Image = Image.FromFile(String.Format("{0}{1}", ConfigurazioniSoftware.PercorsoFilesSfondi, CatalogoSelezionato.Sfondo))
                panelCampi.Controls.Add(picSfondo)
            End With
        ElseIf ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            With picSfondo
                .ImageLayout = Telerik.WinControls.UI.RadImageLayout.Zoom
                .Image = Bitmap.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
                panelCampi.Controls.Add(picSfondo)
            End With
        End If

    End Sub

    Public Sub CheckHasNoDigit(ByVal ShowDigit As Boolean)

        ' Each field button is paired with the text box it references; the field is found by
        ' matching "C" plus its code against DataField. Code 7 matches "C7".
        For Each btn As MyButton In btnCampi_Collection
            Dim txtCampoEditing As MyTextBox = CType(btn.txtControlReference, MyTextBox)
            For Each campo As CampoClass In CatalogoStruttura
                If "C" & campo.Codice.ToString = txtCampoEditing.DataField Then
                    ' A field is hidden only when ShowDigit is False and the field is flagged
                    ' HasNoDigit; otherwise it is shown again, so the same call both hides and
                    ' restores.
                    If ShowDigit = False AndAlso campo.DefinizioneCampo.HasNoDigit = True Then
                        txtCampoEditing.Visible = False
                    Else
                        txtCampoEditing.Visible = True
                    End If
                    ' The button always follows its text box's visibility. Controls with no
                    ' matching field keep their current state.
                    btn.Visible = txtCampoEditing.Visible
                    Exit For
                End If
            Next
        Next

        For Each cmbCampo As MyComboBox In cmbCampi_Collection
            For Each campo As CampoClass In CatalogoStruttura
                ' Combo and numeric editors follow the same matching and visibility rule, without
                ' a companion button.
                If "C" & campo.Codice.ToString = cmbCampo.DataField Then
                    If ShowDigit = False AndAlso campo.DefinizioneCampo.HasNoDigit = True Then
                        cmbCampo.Visible = False
                    Else
                        cmbCampo.Visible = True
                    End If
                    Exit For
                End If
            Next
        Next

        For Each txtNumericCampo As MyNumericBox In txtNumericCampi_Collection
            For Each campo As CampoClass In CatalogoStruttura
                If "C" & campo.Codice.ToString = txtNumericCampo.DataField Then
                    If ShowDigit = False AndAlso campo.DefinizioneCampo.HasNoDigit = True Then
                        txtNumericCampo.Visible = False
                    Else
                        txtNumericCampo.Visible = True
                    End If
                    Exit For
                End If
            Next
        Next

    End Sub

    Private Sub btnCampo_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oForm As New TextBoxEditing()
        oForm.ConfigurazioniSoftware = ConfigurazioniSoftware
        ' The sender has to be a MyButton; the dialog edits the text box that button references.
        oForm.txtCampoEditing = CType(sender, Configurazioni.MyButton).txtControlReference
        oForm.ShowDialog()
        ' The dialog is disposed only after ShowDialog returns, when the user has closed it.
        oForm.Dispose()
    End Sub

#End Region

#Region " Gestione rapida "


    Private Sub AggiornaGrid()
        For i As Integer = 1 To nGrid
            ' Rows are removed before the table is detached, so a table re-added below is empty
            ' but keeps its columns.
            dtGridCampi(i).Rows.Clear()
            dsGridCampi(i).Tables.Clear()

            ' Carico tabella grid
            Dim IndiceGrid As Integer = Integer.Parse(gridCampi(i).Tag.ToString.Substring(1))
            ' The field number is padded to two digits, as when the file is saved, so 3 gives T03,
            ' 12 gives T12 and 123 gives T123. An empty code or a missing file leaves the grid with
            ' its previous columns and no rows.
            Dim filterFile As String = String.Format("{0}{1}\Tabelle\T{2}_C{3}.xml", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, IndiceGrid.ToString.PadLeft(2, "0"c), txtCodice.Text.Trim)
            If txtCodice.Text.Trim.Length = 0 OrElse FunzioniFiles.File.TestaEsistenza(filterFile) = False Then
                dsGridCampi(i).Tables.Add(dtGridCampi(i))
            Else
                ' ReadXml fills the emptied dataset, and its first table replaces the stored table
                ' reference for this grid.
                dsGridCampi(i).ReadXml(filterFile)
                ' Apro il file, ma deve essere solo il primo
                dtGridCampi(i) = dsGridCampi(i).Tables(0)
            End If
            ' AcceptChanges marks the loaded rows as unchanged, so later edits can be told apart
            ' from the file's contents.
            dtGridCampi(i).AcceptChanges()

            ' Ordinamento tabella di supporto griglia secondo ordine
            Dim dvGridCampi As DataView
            ' The view is sorted by the grid's order column only when one is set and the loaded
            ' table has that column; otherwise rows keep file order.
            If CampoOrdine(i) IsNot Nothing AndAlso dtGridCampi(i).Columns.Contains(CampoOrdine(i)) Then
                dvGridCampi = New DataView(dtGridCampi(i), String.Empty, CampoOrdine(i), DataViewRowState.CurrentRows)
            Else
                dvGridCampi = New DataView(dtGridCampi(i), String.Empty, String.Empty, DataViewRowState.CurrentRows)
            End If
            gridCampi(i).SetDataBinding(dvGridCampi, String.Empty, True)

        Next
    End Sub

#End Region

End Class
