' Sostituto della libreria grafica commerciale per WinForms: RadCommandBar con le sue strisce
' (CommandBarStripElement) di pulsanti (CommandBarButton), mostrate come righe di Button WinForms.
Imports Telerik.WinControls

Namespace Telerik.WinControls.UI

    Public Class CommandBarButton
        Inherits RadButtonElement
    End Class

    Public Class CommandBarStripElement
        Inherits RadElement
        Public ReadOnly Property Items As New RadElementCollection(Of CommandBarButton)
        Private _desiredLocation As PointF

        Public Sub New()
            AddHandler Items.Changed, Sub(s, e) Cambia()
        End Sub
        ' X e' il margine sinistro della riga; la riga verticale dipende dall'ordine delle strisce
        Public Property DesiredLocation As PointF
            Get
                Return _desiredLocation
            End Get
            Set(value As PointF)
                _desiredLocation = value : Cambia()
            End Set
        End Property
    End Class

    Public Class RadCommandBar
        Inherits Control
        Private Const Spaziatura As Integer = 4
        Public ReadOnly Property Strips As New RadElementCollection(Of CommandBarStripElement)
        Private ReadOnly pulsanti As New Dictionary(Of CommandBarButton, Button)
        Private ReadOnly suggerimenti As New ToolTip

        ' con AutoSize (predefinito) l'altezza segue le righe visibili; la barra, come i suoi
        ' pulsanti, non prende il fuoco
        Public Sub New()
            AutoSize = True
            SetStyle(ControlStyles.Selectable, False)
            AddHandler Strips.Changed, Sub(s, e) Disponi()
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            Disponi()
        End Sub

        ' una riga per ogni striscia Visible, nell'ordine di Strips; un elemento Hidden tiene il suo
        ' posto, uno Collapsed no
        Private Sub Disponi()
            Dim presenti As New HashSet(Of CommandBarButton)
            Dim y As Integer = 0
            For Each strip As CommandBarStripElement In Strips
                Dim x As Integer = Math.Max(0, CInt(strip.DesiredLocation.X))
                Dim altezzaRiga As Integer = 0
                For Each item As CommandBarButton In strip.Items
                    presenti.Add(item)
                    Dim b As Button = Pulsante(item)
                    If strip.Visibility <> ElementVisibility.Visible OrElse item.Visibility = ElementVisibility.Collapsed Then
                        b.Visible = False
                        Continue For
                    End If
                    b.Image = item.Image
                    b.Text = If(item.Image Is Nothing, item.Text, "")
                    suggerimenti.SetToolTip(b, item.ToolTipText)
                    Dim dimensione As Size = Misura(item)
                    b.Bounds = New Rectangle(x, y, dimensione.Width, dimensione.Height)
                    b.Visible = item.Visibility = ElementVisibility.Visible
                    x += dimensione.Width + Spaziatura
                    altezzaRiga = Math.Max(altezzaRiga, dimensione.Height)
                Next
                If altezzaRiga > 0 Then y += altezzaRiga + Spaziatura
            Next
            ' pulsanti di elementi tolti da tutte le strisce
            For Each item As CommandBarButton In pulsanti.Keys.Where(Function(k) Not presenti.Contains(k)).ToList
                pulsanti(item).Dispose()
                pulsanti.Remove(item)
            Next
            If AutoSize Then Height = y
        End Sub

        Private Function Pulsante(ByVal item As CommandBarButton) As Button
            Dim b As Button = Nothing
            If Not pulsanti.TryGetValue(item, b) Then
                b = New PulsanteBarra With {.FlatStyle = FlatStyle.Flat, .TabStop = False, .ImageAlign = ContentAlignment.MiddleCenter}
                b.FlatAppearance.BorderSize = 0
                AddHandler b.Click, Sub(s, e) item.PerformClick()
                pulsanti.Add(item, b)
                Controls.Add(b)
            End If
            Return b
        End Function

        Private Function Misura(ByVal item As CommandBarButton) As Size
            If Not item.AutoSize Then Return item.Size
            If item.Image IsNot Nothing Then Return New Size(item.Image.Width + 8, item.Image.Height + 8)
            If item.Text = "" Then Return New Size(32, 32)
            Dim t As Size = TextRenderer.MeasureText(item.Text, Font)
            Return New Size(t.Width + 16, Math.Max(32, t.Height + 10))
        End Function

        ' il pulsante non prende il fuoco al clic: la tastiera resta al controllo che l'aveva
        Private Class PulsanteBarra
            Inherits Button
            Public Sub New()
                SetStyle(ControlStyles.Selectable, False)
            End Sub
        End Class
    End Class

End Namespace
