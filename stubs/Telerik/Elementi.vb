' Sostituto della libreria grafica commerciale per WinForms (spazio Telerik.WinControls):
' enumerazioni, forme ed elemento grafico base usati dai controlli sostitutivi.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace Telerik.WinControls

    Public Enum ElementVisibility
        Visible
        Hidden
        Collapsed
    End Enum

    Public Enum RadDropDownStyle
        DropDown
        DropDownList
    End Enum

    Public Enum BorderBoxStyle
        SingleBorder
        FourBorders
        OuterInnerBorders
    End Enum

    Public MustInherit Class ElementShape
        Public MustOverride Function CreatePath(ByVal bounds As Rectangle) As GraphicsPath
    End Class

    Public Class RoundRectShape
        Inherits ElementShape
        Public Property Radius As Integer

        Public Sub New(ByVal radius As Integer)
            Me.Radius = radius
        End Sub

        Public Overrides Function CreatePath(ByVal bounds As Rectangle) As GraphicsPath
            Dim path As New GraphicsPath
            Dim d As Integer = Math.Min(Radius * 2, Math.Min(bounds.Width, bounds.Height))
            If d <= 0 Then
                path.AddRectangle(bounds)
                Return path
            End If
            path.AddArc(bounds.X, bounds.Y, d, d, 180, 90)
            path.AddArc(bounds.Right - d, bounds.Y, d, d, 270, 90)
            path.AddArc(bounds.Right - d, bounds.Bottom - d, d, d, 0, 90)
            path.AddArc(bounds.X, bounds.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
            Return path
        End Function
    End Class

    ' elemento grafico: ogni modifica solleva Changed, cosi' il controllo che lo ospita si ridisegna
    Public Class RadElement
        Public Event Changed As EventHandler
        Private _margin, _padding As Padding
        Private _visibility As ElementVisibility = ElementVisibility.Visible
        Private _shape As ElementShape
        Private _backColor, _foreColor As Color
        Private _autoSize As Boolean = True
        Private _size As Size
        Private _text As String = ""

        Public Property Margin As Padding
            Get
                Return _margin
            End Get
            Set(value As Padding)
                _margin = value : Cambia()
            End Set
        End Property
        Public Property Padding As Padding
            Get
                Return _padding
            End Get
            Set(value As Padding)
                _padding = value : Cambia()
            End Set
        End Property
        Public Property Visibility As ElementVisibility
            Get
                Return _visibility
            End Get
            Set(value As ElementVisibility)
                _visibility = value : Cambia()
            End Set
        End Property
        Public Property Shape As ElementShape
            Get
                Return _shape
            End Get
            Set(value As ElementShape)
                _shape = value : Cambia()
            End Set
        End Property
        Public Property BackColor As Color
            Get
                Return _backColor
            End Get
            Set(value As Color)
                _backColor = value : Cambia()
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return _foreColor
            End Get
            Set(value As Color)
                _foreColor = value : Cambia()
            End Set
        End Property
        Public Property AutoSize As Boolean
            Get
                Return _autoSize
            End Get
            Set(value As Boolean)
                _autoSize = value : Cambia()
            End Set
        End Property
        Public Property Size As Size
            Get
                Return _size
            End Get
            Set(value As Size)
                _size = value : Cambia()
            End Set
        End Property
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "") : Cambia()
            End Set
        End Property

        Protected Sub Cambia()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ' le modifiche di un elemento figlio valgono come modifiche di questo
        Protected Sub Collega(ByVal figlio As RadElement)
            AddHandler figlio.Changed, Sub(s, e) Cambia()
        End Sub
    End Class

    ' collezione di elementi: segnala aggiunte, rimozioni e modifiche degli elementi contenuti
    Public Class RadElementCollection(Of T As RadElement)
        Inherits Collection(Of T)
        Public Event Changed As EventHandler

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            MyBase.InsertItem(index, item)
            AddHandler item.Changed, AddressOf Segnala
            Segnala(item, EventArgs.Empty)
        End Sub
        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As T)
            RemoveHandler Me(index).Changed, AddressOf Segnala
            MyBase.SetItem(index, item)
            AddHandler item.Changed, AddressOf Segnala
            Segnala(item, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            RemoveHandler Me(index).Changed, AddressOf Segnala
            MyBase.RemoveItem(index)
            Segnala(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            For Each item As T In Me
                RemoveHandler item.Changed, AddressOf Segnala
            Next
            MyBase.ClearItems()
            Segnala(Me, EventArgs.Empty)
        End Sub
        Private Sub Segnala(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Changed(sender, e)
        End Sub
    End Class

End Namespace
