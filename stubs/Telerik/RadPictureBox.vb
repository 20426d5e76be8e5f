' Sostituto della libreria grafica commerciale per WinForms: RadPictureBox (immagine con layout,
' zoom e pannello superiore di pulsanti) e RadButtonElement, su un Control WinForms.
Imports Telerik.WinControls

Namespace Telerik.WinControls.UI

    ' stessi valori numerici di System.Windows.Forms.ImageLayout
    Public Enum RadImageLayout
        None = 0
        Tile = 1
        Center = 2
        Stretch = 3
        Zoom = 4
    End Enum

    Public Enum PictureBoxPanelDisplayMode
        None
        Always
        OnMouseHover
    End Enum

    Public Class RadButtonElement
        Inherits RadElement
        Public Event Click As EventHandler
        Private _image As Image
        Private _toolTipText As String = ""

        Public Sub New()
        End Sub
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value : Cambia()
            End Set
        End Property
        Public Property ToolTipText As String
            Get
                Return _toolTipText
            End Get
            Set(value As String)
                _toolTipText = If(value, "") : Cambia()
            End Set
        End Property

        Public Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class PictureBoxHorizontalPanelElement
        Inherits RadElement
        Public ReadOnly Property LeftItems As New RadElementCollection(Of RadButtonElement)
        Public Sub New()
            AddHandler LeftItems.Changed, Sub(s, e) Cambia()
        End Sub
    End Class

    Public Class RadPictureBoxElement
        Inherits RadElement
        Private _layout As RadImageLayout = RadImageLayout.None
        Private _image As Image
        Private _border As BorderBoxStyle = BorderBoxStyle.SingleBorder

        Public Property ImageLayout As RadImageLayout
            Get
                Return _layout
            End Get
            Set(value As RadImageLayout)
                _layout = value : Cambia()
            End Set
        End Property
        ' immagine di sfondo, mostrata quando il controllo non ha Image
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value : Cambia()
            End Set
        End Property
        ' FourBorders disegna una cornice attorno all'immagine
        Public Property BorderBoxStyle As BorderBoxStyle
            Get
                Return _border
            End Get
            Set(value As BorderBoxStyle)
                _border = value : Cambia()
            End Set
        End Property
    End Class

    Public Class PictureBoxZoomProperties
        Private ReadOnly owner As Control
        Public ReadOnly Property ZoomFactor As Single = 1

        Friend Sub New(ByVal owner As Control)
            Me.owner = owner
        End Sub
        Public Sub ZoomIn()
            _ZoomFactor = Math.Min(20.0F, ZoomFactor * 1.25F)
            owner.Invalidate()
        End Sub
        Public Sub ZoomOut()
            _ZoomFactor = Math.Max(0.05F, ZoomFactor / 1.25F)
            owner.Invalidate()
        End Sub
        Friend Sub Azzera()
            _ZoomFactor = 1
        End Sub
    End Class

    Public Class RadPictureBox
        Inherits Control
        Public ReadOnly Property PictureBoxElement As New RadPictureBoxElement
        Public ReadOnly Property TopPanel As New PictureBoxHorizontalPanelElement
        Public ReadOnly Property ZoomProperties As PictureBoxZoomProperties
        Private ReadOnly pannello As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Visible = False, .BackColor = Color.FromArgb(235, 238, 242)}
        Private _image As Image
        Private _mode As PictureBoxPanelDisplayMode = PictureBoxPanelDisplayMode.None
        Private mouseSopra As Boolean

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            ZoomProperties = New PictureBoxZoomProperties(Me)
            Controls.Add(pannello)
            AddHandler PictureBoxElement.Changed, Sub(s, e) Invalidate()
            AddHandler TopPanel.LeftItems.Changed, Sub(s, e) CreaPulsanti()
            AddHandler TopPanel.Changed, Sub(s, e) MostraPannello()
        End Sub

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(100, 100)
            End Get
        End Property

        ' una nuova immagine riparte senza zoom
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                ZoomProperties.Azzera()
                Invalidate()
            End Set
        End Property
        Public Property ImageLayout As RadImageLayout
            Get
                Return PictureBoxElement.ImageLayout
            End Get
            Set(value As RadImageLayout)
                PictureBoxElement.ImageLayout = value
            End Set
        End Property
        Public Property PanelDisplayMode As PictureBoxPanelDisplayMode
            Get
                Return _mode
            End Get
            Set(value As PictureBoxPanelDisplayMode)
                _mode = value
                MostraPannello()
            End Set
        End Property

        ' un Button WinForms per ogni elemento del pannello superiore
        Private Sub CreaPulsanti()
            For Each c As Control In pannello.Controls.Cast(Of Control).ToList
                c.Dispose()
            Next
            For Each item As RadButtonElement In TopPanel.LeftItems
                ' A Hidden item gets an invisible button here, and the flow panel leaves no room
                ' for it, so Hidden acts like Collapsed, unlike Telerik, where a Hidden element
                ' keeps its space.
                Dim b As New Button With {.Text = item.Text, .Image = item.Image, .AutoSize = True, .TabStop = False,
                                          .Visible = item.Visibility = ElementVisibility.Visible}
                AddHandler b.Click, Sub(s, e) item.PerformClick()
                pannello.Controls.Add(b)
            Next
            MostraPannello()
        End Sub

        Private Sub MostraPannello()
            pannello.Visible = TopPanel.Visibility = ElementVisibility.Visible AndAlso TopPanel.LeftItems.Count > 0 AndAlso
                (_mode = PictureBoxPanelDisplayMode.Always OrElse (_mode = PictureBoxPanelDisplayMode.OnMouseHover AndAlso mouseSopra))
        End Sub

        Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
            MyBase.OnMouseEnter(e)
            mouseSopra = True
            MostraPannello()
        End Sub
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            ' passando sopra un pulsante del pannello il mouse resta nel controllo
            mouseSopra = ClientRectangle.Contains(PointToClient(Cursor.Position))
            MostraPannello()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim el As RadPictureBoxElement = PictureBoxElement
            Dim area As Rectangle = ClientRectangle
            Dim m As Padding = el.Margin + el.Padding
            area = New Rectangle(area.X + m.Left, area.Y + m.Top, area.Width - m.Horizontal, area.Height - m.Vertical)
            Dim img As Image = If(_image, el.Image)
            If img IsNot Nothing AndAlso area.Width > 0 AndAlso area.Height > 0 AndAlso img.Width > 0 AndAlso img.Height > 0 Then
                Dim g As Graphics = e.Graphics
                Dim z As Single = ZoomProperties.ZoomFactor
                g.SetClip(area)
                Dim w As Single = img.Width * z, h As Single = img.Height * z
                Select Case el.ImageLayout
                    Case RadImageLayout.Tile
                        w = Math.Max(4, w) : h = Math.Max(4, h)
                        Dim y As Single = area.Y
                        Do While y < area.Bottom
                            Dim x As Single = area.X
                            Do While x < area.Right
                                g.DrawImage(img, x, y, w, h)
                                x += w
                            Loop
                            y += h
                        Loop
                    Case RadImageLayout.None
                        g.DrawImage(img, area.X, area.Y, w, h)
                    Case Else
                        If el.ImageLayout = RadImageLayout.Stretch Then
                            w = area.Width * z : h = area.Height * z
                        ElseIf el.ImageLayout = RadImageLayout.Zoom Then
                            Dim s As Single = Math.Min(area.Width / img.Width, area.Height / img.Height) * z
                            w = img.Width * s : h = img.Height * s
                        End If
                        g.DrawImage(img, area.X + (area.Width - w) / 2, area.Y + (area.Height - h) / 2, w, h)
                End Select
                g.ResetClip()
            End If
            If el.BorderBoxStyle = BorderBoxStyle.FourBorders Then
                ControlPaint.DrawBorder(e.Graphics, ClientRectangle, If(el.ForeColor.IsEmpty, Color.Gray, el.ForeColor), ButtonBorderStyle.Solid)
            End If
        End Sub
    End Class

End Namespace
