' Sostituto della libreria grafica commerciale per WinForms: RadDropDownList, costruito su una
' ComboBox WinForms.
Imports Telerik.WinControls

Namespace Telerik.WinControls.UI

    Public Class RadDropDownList
        Inherits ComboBox

        ' un proprio BindingContext: la lista si lega a DataSource anche prima di avere un contenitore
        Public Sub New()
            BindingContext = New BindingContext()
        End Sub

        ' DropDownList accetta solo le voci della lista, DropDown anche il testo digitato
        Public Shadows Property DropDownStyle As RadDropDownStyle
            Get
                Return If(MyBase.DropDownStyle = ComboBoxStyle.DropDownList, RadDropDownStyle.DropDownList, RadDropDownStyle.DropDown)
            End Get
            Set(value As RadDropDownStyle)
                MyBase.DropDownStyle = If(value = RadDropDownStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
            End Set
        End Property

        ' con DropDown un testo digitato resta quando la lista viene sostituita (la ComboBox mostrerebbe la prima voce)
        Public Shadows Property DataSource As Object
            Get
                Return MyBase.DataSource
            End Get
            Set(value As Object)
                Dim testo As String = Text
                MyBase.DataSource = value
                If DropDownStyle = RadDropDownStyle.DropDown AndAlso testo.Length > 0 Then Text = testo
            End Set
        End Property

        ' -1 toglie la selezione e il testo; con una lista legata Mono porta la posizione della lista
        ' a 0 e questa selezionerebbe la prima voce: finche' dura il -1 la posizione non seleziona
        Private Azzerando As Boolean
        Public Overrides Property SelectedIndex As Integer
            Get
                Return MyBase.SelectedIndex
            End Get
            Set(value As Integer)
                If Azzerando Then Return
                Azzerando = value = -1
                Try
                    MyBase.SelectedIndex = value
                Finally
                    Azzerando = False
                End Try
            End Set
        End Property

        ' in lettura e' il valore della voce mostrata (con DropDown quella il cui testo e' uguale al
        ' testo digitato, altrimenti Nothing); in scrittura seleziona la prima voce il cui valore e'
        ' uguale (come l'operatore = di VB, quindi un Enum trova l'Integer corrispondente) e nessuna
        ' voce uguale toglie la selezione
        Public Shadows Property SelectedValue As Object
            Get
                Dim indice As Integer = If(DropDownStyle = RadDropDownStyle.DropDown, FindStringExact(Text), SelectedIndex)
                If indice < 0 Then Return Nothing
                Return FilterItemOnProperty(Items(indice), ValueMember)
            End Get
            Set(value As Object)
                For i As Integer = 0 To Items.Count - 1
                    If Uguali(FilterItemOnProperty(Items(i), ValueMember), value) Then
                        SelectedIndex = i
                        Return
                    End If
                Next
                SelectedIndex = -1
            End Set
        End Property

        Private Shared Function Uguali(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return a Is b
            Try
                Return CBool(a = b)
            Catch ex As InvalidCastException
                Return False
            End Try
        End Function
    End Class

End Namespace
