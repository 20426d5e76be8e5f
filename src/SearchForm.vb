Public Class SearchForm
    Inherits Configurazioni.MyForm

    Private _OriginalWidth As Integer
    Public Property OriginalWidth() As Integer
        Get
            Return _OriginalWidth
        End Get
        Set(ByVal value As Integer)
            _OriginalWidth = value
        End Set
    End Property

    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Visible = False
        With Me.ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(54)
        End With
        '-----------------------------------
        Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        ' Taken after the standard setup so it reflects any size that setup applies.
        OriginalWidth = Width
        Visible = True
    End Sub
    Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Enter is sent on as Tab to move focus to the next field.
        If e.KeyChar = ChrW(Keys.Return) Then
            SendKeys.Send(vbTab)
        End If
    End Sub
    ''' <summary>
    ''' Cancelling a close by the user keeps this instance and its state so it can be shown again; it
    ''' is only hidden. Any other close, such as the application's exit, goes ahead.
    ''' </summary>
    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Visible = False
        e.Cancel = (e.CloseReason = CloseReason.UserClosing)
    End Sub
End Class
