' Styles and lays out two photo panels (panelFoto and panelFoto2), each with a picture box and a
' set of buttons, and handles the control's keyboard input. Every size and gap is a base pixel
' value multiplied by the global screen width or height factor, so the layout scales with the
' screen. PosizionaBottoniFoto stacks one panel's controls under its picture and only ever grows
' the panel's height. BloccaTopFoto and SincronizzaBottoniFotoPrincipale align the first panel
' with the second. SincronizzaBottoniFotoPrincipale copies the sizes and positions of the "2"
' controls onto the first set, so it reflects whatever layout the second set has when it runs. The
' key handlers turn Enter into Tab, set the shared bModifica flag on a real text change and route
' function keys to FunzioniToolbar.
Partial Public Class Gestione
    Inherits Configurazioni.MyUserControl

    ''' <summary>
    ''' A Nothing panel is ignored. The group box header is collapsed and every padding and margin
    ''' is zeroed, so the content area fills the panel; it then gets a pale fill, a 1-pixel slate
    ''' border and corners of radius 16.
    ''' </summary>
    Private Sub ApplicaStilePannelloFoto(ByVal panel As Configurazioni.MyPanel)
        If panel Is Nothing Then Exit Sub

        With panel
            .BackColor = Color.FromArgb(244, 247, 251)
            .Margin = New Padding(0)
            .Padding = New Padding(0)

            With .GroupBoxElement
                .Padding = New Padding(0)
                .Header.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
                .Header.Margin = New Padding(0)
                .Content.Padding = New Padding(0)
                .Content.Margin = New Padding(0)
                .Content.BackColor = Color.FromArgb(250, 252, 255)
                ' The cast to GroupBoxVisualElement is what exposes Border; if Content were
                ' another element type, DirectCast would throw InvalidCastException.
                DirectCast(.Content, Telerik.WinControls.UI.GroupBoxVisualElement).Border.ForeColor = Color.FromArgb(148, 163, 184)
                DirectCast(.Content, Telerik.WinControls.UI.GroupBoxVisualElement).Border.Width = 1
                DirectCast(.Content, Telerik.WinControls.UI.GroupBoxVisualElement).Border.Visibility = Telerik.WinControls.ElementVisibility.Visible
                .Shape = New Telerik.WinControls.RoundRectShape(16)
            End With
        End With
    End Sub
    Private Sub BloccaTopFoto()
        ' allinea la prima FOTO a un top fisso
        If Not panelFoto Is Nothing Then panelFoto.Top = 0
        If Not picFoto Is Nothing Then
            picFoto.Margin = New Padding(0)
            picFoto.PictureBoxElement.Margin = New Padding(0)
            picFoto.PictureBoxElement.Padding = New Padding(0)
            ' The picture sits a fixed 2 unscaled pixels below the top of its panel.
            picFoto.Top = 2
        End If

        ' allinea la seconda FOTO sotto la prima con base interasse
        If Not panelFoto2 Is Nothing Then
            ' Math.Max only ever moves panelFoto2 down. With panelFoto at Top 0 and Height 200 and
            ' a factor of 1.0, the minimum is 210: a Top of 250 stays, and a Top of 180 becomes
            ' 210.
            panelFoto2.Top = Math.Max(panelFoto2.Top, panelFoto.Top + panelFoto.Height + CInt(10 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo))
        End If

        If Not picFoto2 Is Nothing Then
            picFoto2.Margin = New Padding(0)
            picFoto2.PictureBoxElement.Margin = New Padding(0)
            picFoto2.PictureBoxElement.Padding = New Padding(0)
            picFoto2.Top = 2
        End If
    End Sub
    ''' <summary>
    ''' Exits when panelFoto2 is Nothing, because all of this geometry is copied from the second
    ''' panel's controls.
    ''' </summary>
    Private Sub SincronizzaBottoniFotoPrincipale()
        Dim listaBottoni As Configurazioni.MyButton()

        If panelFoto2 Is Nothing Then Exit Sub

        If Not panelFoto Is Nothing Then
            panelFoto.Width = panelFoto2.Width
            ' A first panel with no height first takes the second panel's height; the next line
            ' then keeps the larger of the two.
            If panelFoto.Height <= 0 Then panelFoto.Height = panelFoto2.Height
            panelFoto.Height = Math.Max(panelFoto.Height, panelFoto2.Height)
            panelFoto.Left = panelFoto2.Left
        End If

        If Not panelFoto2 Is Nothing AndAlso Not panelFoto Is Nothing Then
            panelFoto2.Height = Math.Max(panelFoto2.Height, panelFoto.Height)
            panelFoto.Height = Math.Max(panelFoto.Height, panelFoto2.Height)
            ' Both panels now have the same height, for example 300 and 320 both become 320.
            ' panelFoto2 is then placed exactly 8 scaled pixels below panelFoto (328 with Top 0
            ' and factor 1). Unlike BloccaTopFoto, this can also move it up.
            panelFoto2.Top = panelFoto.Top + panelFoto.Height + CInt(8 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        End If

        ' Entries that are Nothing are skipped. Buttons are forced visible, and only a
        ' non-positive width or height is replaced by the scaled 88 x 24 default.
        listaBottoni = New Configurazioni.MyButton() {btnFoto, btnNoFoto, btnFotoRuota, btnFotoIngrandisci, btnScan, btnFoto_Altre}
        For Each bottone In listaBottoni
            If Not bottone Is Nothing Then
                bottone.Visible = True
                If bottone.Width <= 0 Then bottone.Width = CInt(88 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                If bottone.Height <= 0 Then bottone.Height = CInt(24 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            End If
        Next

        ' picFoto takes picFoto2's size and Left. Copying Left back afterwards leaves
        ' picFoto2.Left at its own earlier value.
        If Not picFoto Is Nothing AndAlso Not picFoto2 Is Nothing Then
            picFoto.Width = picFoto2.Width
            picFoto.Height = picFoto2.Height
            picFoto.Margin = New Padding(0)
            picFoto.PictureBoxElement.Margin = New Padding(0)
            picFoto.PictureBoxElement.Padding = New Padding(0)
            picFoto.Top = 2
            picFoto.Left = picFoto2.Left

            picFoto2.Margin = New Padding(0)
            picFoto2.PictureBoxElement.Margin = New Padding(0)
            picFoto2.PictureBoxElement.Padding = New Padding(0)
            picFoto2.Top = 2
            picFoto2.Left = picFoto.Left
        End If

        ' Each pair is copied only when both buttons exist. btnFoto_Altre has no counterpart here,
        ' so it keeps its own position.
        If Not btnFoto Is Nothing AndAlso Not btnFoto2 Is Nothing Then
            btnFoto.Width = btnFoto2.Width
            btnFoto.Height = btnFoto2.Height
            btnFoto.Top = btnFoto2.Top
            btnFoto.Left = btnFoto2.Left
        End If

        If Not btnNoFoto Is Nothing AndAlso Not btnNoFoto2 Is Nothing Then
            btnNoFoto.Width = btnNoFoto2.Width
            btnNoFoto.Height = btnNoFoto2.Height
            btnNoFoto.Top = btnNoFoto2.Top
            btnNoFoto.Left = btnNoFoto2.Left
        End If

        If Not btnFotoRuota Is Nothing AndAlso Not btnFotoRuota2 Is Nothing Then
            btnFotoRuota.Width = btnFotoRuota2.Width
            btnFotoRuota.Height = btnFotoRuota2.Height
            btnFotoRuota.Top = btnFotoRuota2.Top
            btnFotoRuota.Left = btnFotoRuota2.Left
        End If

        If Not btnFotoIngrandisci Is Nothing AndAlso Not btnFotoIngrandisci2 Is Nothing Then
            btnFotoIngrandisci.Width = btnFotoIngrandisci2.Width
            btnFotoIngrandisci.Height = btnFotoIngrandisci2.Height
            btnFotoIngrandisci.Top = btnFotoIngrandisci2.Top
            btnFotoIngrandisci.Left = btnFotoIngrandisci2.Left
        End If

        If Not btnScan Is Nothing AndAlso Not btnScan2 Is Nothing Then
            btnScan.Width = btnScan2.Width
            btnScan.Height = btnScan2.Height
            btnScan.Top = btnScan2.Top
            btnScan.Left = btnScan2.Left
        End If
    End Sub
    Private Sub PosizionaBottoniFoto(ByVal panel As Configurazioni.MyPanel, _
                                     ByVal picBox As Telerik.WinControls.UI.RadPictureBox, _
                                     ByVal btnPrincipale As Configurazioni.MyButton, _
                                     ByVal btnRimuovi As Configurazioni.MyButton, _
                                     ByVal btnRuota As Configurazioni.MyButton, _
                                     ByVal btnIngrandisci As Configurazioni.MyButton, _
                                     ByVal btnScansione As Configurazioni.MyButton, _
                                     ByVal btnAltre As Configurazioni.MyButton)
        Dim spazioV As Integer
        Dim spazioH As Integer
        Dim spazioVicino As Integer
        Dim topFotoTemp As Integer
        Dim leftTemp As Integer
        Dim widthTemp As Integer
        Dim maxBottom As Integer
        Dim lstSezBottoni As List(Of Configurazioni.MyButton)
        Dim maxBottomRow As Integer
        Dim topBottoniPiccoli As Integer
        Dim dimBottoniPiccoli As Integer
        Dim spazioSezioni As Integer

        If panel Is Nothing OrElse picBox Is Nothing Then Exit Sub

        picBox.Top = 2
        picBox.Margin = New Padding(0)
        picBox.PictureBoxElement.Margin = New Padding(0)
        picBox.PictureBoxElement.Padding = New Padding(0)
        Dim bottoni = New Configurazioni.MyButton() {btnPrincipale, btnRimuovi, btnRuota, btnIngrandisci, btnScansione, btnAltre}
        For Each bottone In bottoni
            If Not bottone Is Nothing Then
                bottone.Visible = True
                If bottone.Width <= 0 Then bottone.Width = CInt(88 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                If bottone.Height <= 0 Then bottone.Height = CInt(24 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            End If
        Next

        ' spazioH is the gap between buttons in a row, spazioVicino is the vertical gap between
        ' rows, and spazioV is the side margin used when sizing btnAltre.
        spazioV = CInt(8 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        spazioH = CInt(6 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        ' SEZIONE IN BASSO
        spazioVicino = CInt(8 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        If picBox.Height <= 0 Then picBox.Height = CInt(90 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        picBox.Top = 2
        ' The first button row starts 12 scaled pixels below the picture, which gets a scaled
        ' default height of 90 if its height was not positive.
        topFotoTemp = picBox.Bottom + CInt(12 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        ' With panel width 200 and factor 1, widthTemp = Min(80, 68) = 68, and the next step
        ' raises btnPrincipale to at least 70.
        widthTemp = Math.Min(CInt(80 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo), CInt(panel.Width * 0.34))

        'SEZIONE BOTTONI PRINCIPALI IN BASSO
        If Not btnPrincipale Is Nothing Then
            btnPrincipale.Visible = True
            btnPrincipale.Width = Math.Max(widthTemp, CInt(70 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo))
            btnPrincipale.Height = CInt(17 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnPrincipale.Top = topFotoTemp
        End If

        If Not btnRimuovi Is Nothing Then
            btnRimuovi.Visible = True
            ' btnRimuovi takes the same size and row as btnPrincipale.
            btnRimuovi.Width = btnPrincipale.Width
            btnRimuovi.Height = btnPrincipale.Height
            btnRimuovi.Top = topFotoTemp
        End If

        Dim totW As Integer = 0
        If Not btnPrincipale Is Nothing Then totW += btnPrincipale.Width
        If Not btnRimuovi Is Nothing Then totW += btnRimuovi.Width
        If Not btnPrincipale Is Nothing AndAlso Not btnRimuovi Is Nothing Then totW += spazioH
        ' Centers the pair. For a panel 200 wide, two 70-wide buttons and spazioH 6, totW is 146,
        ' leftTemp is 27 and btnRimuovi.Left is 103. CInt rounds a .5 half to even, so (200 - 145)
        ' / 2 = 27.5 gives 28.
        leftTemp = CInt((panel.Width - totW) / 2)

        If Not btnPrincipale Is Nothing Then
            btnPrincipale.Left = leftTemp
            leftTemp += btnPrincipale.Width + spazioH
        End If
        If Not btnRimuovi Is Nothing Then btnRimuovi.Left = leftTemp

        'SEZIONE BOTTONI PICCOLI IN BASSO
        lstSezBottoni = New List(Of Configurazioni.MyButton)
        If Not btnRuota Is Nothing Then lstSezBottoni.Add(btnRuota)
        If Not btnIngrandisci Is Nothing Then lstSezBottoni.Add(btnIngrandisci)
        If Not btnScansione Is Nothing Then lstSezBottoni.Add(btnScansione)

        dimBottoniPiccoli = CInt(15 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        topBottoniPiccoli = topFotoTemp + btnPrincipale.Height + spazioVicino
        If lstSezBottoni.Count > 0 Then
            ' With factor 1 and three buttons, totalW = 15*3 + 6*2 = 57. On a 200-wide panel,
            ' leftStart = CInt(71.5) = 72.
            Dim totalW As Integer = dimBottoniPiccoli * lstSezBottoni.Count + spazioH * (lstSezBottoni.Count - 1)
            Dim leftStart As Integer = CInt((panel.Width - totalW) / 2)
            For Each btn In lstSezBottoni
                btn.Visible = True
                btn.Width = dimBottoniPiccoli
                btn.Height = dimBottoniPiccoli
                btn.Top = topBottoniPiccoli
                btn.Left = leftStart
                leftStart += dimBottoniPiccoli + spazioH
                ' The icon is rescaled to the button size minus 8, but never below 10: with a
                ' button size of 15, Max(10, 7) = 10. Each call builds a new Bitmap from the
                ' current image.
                If Not btn.Image Is Nothing Then
                    Dim icona As Integer = Math.Max(10, dimBottoniPiccoli - 8)
                    btn.Image = New Bitmap(btn.Image, New Size(icona, icona))
                End If
            Next
            ' The next row moves down only when small buttons exist; otherwise btnAltre takes
            ' their place directly under the main row.
            topBottoniPiccoli = topBottoniPiccoli + dimBottoniPiccoli + spazioVicino
        End If

        If Not btnAltre Is Nothing Then
            btnAltre.Visible = True
            ' The width is the panel width minus a spazioV margin on each side, clamped between 70
            ' and 112 scaled. For a 200-wide panel: 200 - 16 = 184, which is capped to 112, so
            ' Left = 44.
            btnAltre.Width = Math.Min(CInt(112 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo), Math.Max(CInt(70 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo), panel.Width - (spazioV * 2)))
            btnAltre.Height = CInt(17 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            btnAltre.Top = topBottoniPiccoli
            btnAltre.Left = CInt((panel.Width - btnAltre.Width) / 2)
        End If

        ' Finds the lowest bottom edge among the picture and the buttons that exist.
        maxBottomRow = picBox.Bottom
        If Not btnPrincipale Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnPrincipale.Bottom)
        If Not btnRimuovi Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnRimuovi.Bottom)
        If Not btnRuota Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnRuota.Bottom)
        If Not btnIngrandisci Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnIngrandisci.Bottom)
        If Not btnScansione Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnScansione.Bottom)
        If Not btnAltre Is Nothing Then maxBottomRow = Math.Max(maxBottomRow, btnAltre.Bottom)

        spazioSezioni = CInt(52 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        maxBottom = picBox.Bottom + spazioSezioni
        ' The panel never shrinks. Its height becomes the largest of its current height, the
        ' lowest control plus 12 scaled pixels, and the picture bottom plus 52 scaled pixels.
        panel.Height = Math.Max(panel.Height, Math.Max(maxBottomRow + CInt(12 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo), maxBottom))
    End Sub
    ''' <summary>
    ''' Enter is turned into Tab with SendKeys, except inside a multiline MyTextBox, where the new
    ''' line must be kept. Any other key can set bModifica.
    ''' </summary>
    Private Sub Form_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        'KeyPress = Tastiera normale
        If e.KeyChar = ChrW(Keys.Return) Then
            ' OrElse short-circuits, so the CType to MyTextBox runs only when the active control
            ' really is one.
            If Not TypeOf (ActiveControl) Is Configurazioni.MyTextBox OrElse Not CType(ActiveControl, Configurazioni.MyTextBox).Multiline Then
                'Fai tab solo se non sono in una multiline (con il riquadro di testo multi-linea, il tab non lo devi fare e il ritorno a capo lo devi vedere)
                SendKeys.Send(ChrW(Keys.Tab))
            End If
        Else
            ' Once bModifica is True it is never reset here, and data grids never set it. The
            ' comparison ignores case and surrounding spaces, so "Dicembre" against "dicembre "
            ' counts as unchanged.
            If bModifica = False AndAlso Not TypeOf (ActiveControl) Is Configurazioni.MyDataGrid Then
                'Se non ci sono differenze (per esempio tra Dicembre e dicembre) non cambio valore
                If Configurazioni.MyObjDefinition.objActiveControl.Oggetto.Text.Trim.ToUpper <> Configurazioni.MyObjDefinition.objActiveControl.OldValue.Trim.ToUpper Then
                    bModifica = True
                End If
            End If


        End If

    End Sub
    ''' <summary>
    ''' Each configured key maps to one FunzioniToolbar command string, with Ricerca sending
    ''' "TROVA", and only the first matching branch runs. The help key opens the Italian topic only
    ''' when LinguaUtente is exactly "ITALIANO"; any other value opens the English topic.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'KeyDown = Tasti funzione
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Gestione Archivio")
            Else
                ConfigurazioniSoftware.Help_Avvia("File Management")
            End If
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Nuovo Then
            FunzioniToolbar("NUOVO")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Clona Then
            FunzioniToolbar("CLONA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Salva Then
            FunzioniToolbar("SALVA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Abbandona Then
            FunzioniToolbar("ABBANDONA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Elimina Then
            FunzioniToolbar("ELIMINA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.Ricerca Then
            FunzioniToolbar("TROVA")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.PreviousItem Then
            FunzioniToolbar("PRECEDENTE")
        ElseIf e.KeyCode = ConfigurazioniSoftware.Constants.Key.NextItem Then
            FunzioniToolbar("SUCCESSIVO")
        End If
    End Sub

End Class
