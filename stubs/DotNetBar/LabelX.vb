' Sostituto della LabelX di DotNetBar (DevComponents): una Label con BackgroundStyle.TextAlignment.

Public Enum eStyleTextAlignment
    Near
    Center
    Far
End Enum

Public Class ElementStyle
    Private ReadOnly Etichetta As Label
    Private _TextAlignment As eStyleTextAlignment = eStyleTextAlignment.Near

    Friend Sub New(etichetta As Label)
        Me.Etichetta = etichetta
    End Sub

    'Allineamento orizzontale del testo, centrato in verticale
    Public Property TextAlignment As eStyleTextAlignment
        Get
            Return _TextAlignment
        End Get
        Set(value As eStyleTextAlignment)
            _TextAlignment = value
            Select Case value
                Case eStyleTextAlignment.Center : Etichetta.TextAlign = ContentAlignment.MiddleCenter
                Case eStyleTextAlignment.Far : Etichetta.TextAlign = ContentAlignment.MiddleRight
                Case Else : Etichetta.TextAlign = ContentAlignment.MiddleLeft
            End Select
        End Set
    End Property
End Class

Public Class LabelX
    Inherits Label

    Public ReadOnly Property BackgroundStyle As ElementStyle

    Public Sub New()
        BackgroundStyle = New ElementStyle(Me)
        TextAlign = ContentAlignment.MiddleLeft
    End Sub
End Class
