' Toolbar standard delle finestre: prima riga con le funzioni (MenuBarTab), seconda riga con i
' pulsanti di spostamento (MenuBarMuoviTab), area a destra con la descrizione del pulsante.
Imports Telerik.WinControls
Imports Telerik.WinControls.UI

Public Class MyBubbleBarButton
    Inherits CommandBarButton
End Class

Public Class MyBubbleBar
    Inherits RadCommandBar

    Public ReadOnly Property MenuBarTab As New CommandBarStripElement
    Public ReadOnly Property MenuBarMuoviTab As New CommandBarStripElement
    ' area della descrizione del pulsante sotto il mouse, a destra e alta quanto la barra
    Public ReadOnly Property ToolTip As New Label With {.TextAlign = ContentAlignment.MiddleRight, .AutoSize = False, .BackColor = Color.Transparent}

    Public ReadOnly Property tlbBtnPrimo As CommandBarButton = New MyBubbleBarButton
    Public ReadOnly Property tlbBtnPrecedente As CommandBarButton = New MyBubbleBarButton
    Public ReadOnly Property tlbBtnTrova As CommandBarButton = New MyBubbleBarButton
    Public ReadOnly Property tlbBtnSuccessivo As CommandBarButton = New MyBubbleBarButton
    Public ReadOnly Property tlbBtnUltimo As CommandBarButton = New MyBubbleBarButton

    Public Sub New()
        Dock = DockStyle.Top
        Font = FontStd.Label
        MaximumSize = New Size(0, 2 * HeightStd.BubbleBar)
        Strips.Add(MenuBarTab)
        Strips.Add(MenuBarMuoviTab)
        ToolTip.Width = CInt(400 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        ToolTip.Height = HeightStd.BubbleBar
        Controls.Add(ToolTip)
    End Sub

    ' pulsanti di spostamento (primo, precedente, trova, successivo, ultimo) sulla seconda riga
    Public Sub CreateMovingButtons(ByVal cs As ConfigurazioniSoftware)
        For Each voce In {New With {.Pulsante = tlbBtnPrimo, .Chiave = "PRIMO", .Testo = cs.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Primo)},
                          New With {.Pulsante = tlbBtnPrecedente, .Chiave = "PRECEDENTE", .Testo = cs.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Precedente)},
                          New With {.Pulsante = tlbBtnTrova, .Chiave = "TROVA", .Testo = $"{cs.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Trova)} ({ConfigurazioniSoftware.Constants.Key.Ricerca})"},
                          New With {.Pulsante = tlbBtnSuccessivo, .Chiave = "SUCCESSIVO", .Testo = cs.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Successivo)},
                          New With {.Pulsante = tlbBtnUltimo, .Chiave = "ULTIMO", .Testo = cs.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Ultimo)}}
            voce.Pulsante.Image = cs.ToolbarImageList(voce.Chiave)
            voce.Pulsante.ToolTipText = voce.Testo
            If Not MenuBarMuoviTab.Items.Contains(voce.Pulsante) Then MenuBarMuoviTab.Items.Add(voce.Pulsante)
        Next
    End Sub

    ' i pulsanti della barra sono Button figli: al passaggio del mouse mostro la descrizione
    ' dell'elemento che ha la stessa immagine
    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If Not TypeOf e.Control Is Button Then Return
        Dim b As Button = DirectCast(e.Control, Button)
        ToolTip.SendToBack()
        AddHandler b.MouseEnter, Sub(s, ev)
                                     Dim elemento = Strips.SelectMany(Function(st) st.Items).FirstOrDefault(Function(it) it.Image IsNot Nothing AndAlso it.Image Is b.Image)
                                     ToolTip.Text = If(elemento Is Nothing, "", elemento.ToolTipText)
                                 End Sub
        AddHandler b.MouseLeave, Sub(s, ev) ToolTip.Text = ""
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        ToolTip.Height = Math.Max(Height, 1)
    End Sub

End Class
