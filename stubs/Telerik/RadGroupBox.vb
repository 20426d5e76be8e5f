' Sostituto della libreria grafica commerciale per WinForms: RadGroupBox, un Panel che disegna
' intestazione, cornice e sfondo secondo il suo GroupBoxElement.
Imports System.Drawing.Drawing2D
Imports Telerik.WinControls

Namespace Telerik.WinControls.UI

    Public Class BorderPrimitive
        Inherits RadElement
        Private _width As Single = 1

        Public Sub New()
            ForeColor = Color.DarkGray
        End Sub
        Public Property Width As Single
            Get
                Return _width
            End Get
            Set(value As Single)
                _width = value : Cambia()
            End Set
        End Property
    End Class

    ' base di intestazione, contenuto e piede del riquadro
    Public Class GroupBoxVisualElement
        Inherits RadElement
        Public ReadOnly Property Border As New BorderPrimitive
        Public Sub New()
            Collega(Border)
        End Sub
    End Class

    Public Class RadGroupBoxElement
        Inherits RadElement
        Public ReadOnly Property Header As New GroupBoxVisualElement
        Public ReadOnly Property Content As New GroupBoxVisualElement
        Public ReadOnly Property Footer As New GroupBoxVisualElement With {.Visibility = ElementVisibility.Collapsed}
        Public Sub New()
            Collega(Header)
            Collega(Content)
            Collega(Footer)
        End Sub
    End Class

    Public Class RadGroupBox
        Inherits Panel
        Public ReadOnly Property GroupBoxElement As New RadGroupBoxElement

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
            AddHandler GroupBoxElement.Changed, Sub(s, e) Invalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        ' con l'elemento non Visible resta un semplice pannello
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The Footer element is never painted, even when made Visible, unlike Telerik's group
            ' box, which shows a visible footer below the content.
            Dim el As RadGroupBoxElement = GroupBoxElement
            If el.Visibility <> ElementVisibility.Visible Then Return
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim m As Padding = el.Padding + el.Content.Margin
            Dim r As New Rectangle(m.Left, m.Top, ClientSize.Width - m.Horizontal - 1, ClientSize.Height - m.Vertical - 1)
            Dim intestazione As Boolean = el.Header.Visibility = ElementVisibility.Visible AndAlso Text <> ""
            Dim dimTesto As Size = TextRenderer.MeasureText(Text, Font)
            If intestazione Then
                r.Y += dimTesto.Height \ 2
                r.Height -= dimTesto.Height \ 2
            End If
            If r.Width <= 0 OrElse r.Height <= 0 Then Return
            Using path As GraphicsPath = If(el.Shape IsNot Nothing, el.Shape.CreatePath(r), New RoundRectShape(0).CreatePath(r))
                If Not el.Content.BackColor.IsEmpty Then
                    Using b As New SolidBrush(el.Content.BackColor)
                        g.FillPath(b, path)
                    End Using
                End If
                Dim bordo As BorderPrimitive = el.Content.Border
                If bordo.Visibility = ElementVisibility.Visible AndAlso bordo.Width > 0 Then
                    Using p As New Pen(If(bordo.ForeColor.IsEmpty, Color.DarkGray, bordo.ForeColor), bordo.Width)
                        g.DrawPath(p, path)
                    End Using
                End If
            End Using
            If intestazione Then
                Dim pt As New Point(r.X + 8 + el.Header.Margin.Left, r.Y - dimTesto.Height \ 2 + el.Header.Margin.Top)
                Using b As New SolidBrush(BackColor)
                    g.FillRectangle(b, New Rectangle(pt, dimTesto))
                End Using
                TextRenderer.DrawText(g, Text, Font, pt, If(el.Header.ForeColor.IsEmpty, ForeColor, el.Header.ForeColor))
            End If
        End Sub
    End Class

End Namespace
