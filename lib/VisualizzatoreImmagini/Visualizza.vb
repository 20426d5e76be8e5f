Imports System.IO
Imports Configurazioni

' Visualizzatore di una foto in grande, adattata alla finestra, con ingrandimento e riduzione.
' La stessa istanza può essere riaperta più volte: la foto viene ricaricata a ogni apertura.
Public Class Visualizza
    Inherits MyForm

    Private ReadOnly panelFoto As New Panel
    Private ReadOnly picFoto As New PictureBox
    Private ReadOnly panelPulsanti As New FlowLayoutPanel
    Private ReadOnly btnZoomIn As New Button
    Private ReadOnly btnZoomOut As New Button
    Private ReadOnly btnAdatta As New Button

    Private Const PassoZoom As Double = 1.25
    Private Zoom As Double = 1

    Public Property PercorsoFoto As String

    ' Mono rilancia Load a ogni ShowDialog: i controlli si creano una volta sola
    Private bCaricato As Boolean

    Private Sub Visualizza_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If bCaricato Then Return
        bCaricato = True
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        StartPosition = FormStartPosition.CenterScreen
        Dim area = Screen.PrimaryScreen.WorkingArea
        Size = New Size(CInt(area.Width * 0.8), CInt(area.Height * 0.8))

        With btnZoomIn
            .Name = "btnZoomIn"
            .Text = "+"
        End With
        With btnZoomOut
            .Name = "btnZoomOut"
            .Text = "-"
        End With
        With btnAdatta
            .Name = "btnAdatta"
            .Text = "[ ]"
        End With
        With panelPulsanti
            .Dock = DockStyle.Top
            .AutoSize = True
            .Controls.AddRange({btnZoomIn, btnZoomOut, btnAdatta})
        End With

        picFoto.SizeMode = PictureBoxSizeMode.Zoom
        With panelFoto
            .Dock = DockStyle.Fill
            .AutoScroll = True
            .Controls.Add(picFoto)
        End With
        ' Il pannello che riempie va aggiunto per primo perché il Dock lo ponga sotto i pulsanti
        Controls.Add(panelFoto)
        Controls.Add(panelPulsanti)

        AddHandler btnZoomIn.Click, Sub() ApplicaZoom(Zoom * PassoZoom)
        AddHandler btnZoomOut.Click, Sub() ApplicaZoom(Zoom / PassoZoom)
        AddHandler btnAdatta.Click, Sub() Adatta()
        AddHandler panelFoto.Resize, Sub() Centra()
    End Sub

    ' A ogni apertura si ricarica la foto indicata da PercorsoFoto
    Private Sub Visualizza_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Visible Then CaricaFoto()
    End Sub

    Private Sub CaricaFoto()
        LiberaFoto()
        Text = Path.GetFileName(PercorsoFoto)
        If Not String.IsNullOrEmpty(PercorsoFoto) AndAlso File.Exists(PercorsoFoto) Then
            ' Letta in memoria tramite stream, così il file non resta aperto
            Using fs As New FileStream(PercorsoFoto, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using img = Image.FromStream(fs)
                    picFoto.Image = New Bitmap(img)
                End Using
            End Using
        End If
        Adatta()
    End Sub

    ' Adatta la foto all'area visibile mantenendo le proporzioni
    Private Sub Adatta()
        If picFoto.Image Is Nothing Then
            picFoto.Size = Size.Empty
            Return
        End If
        Dim area = panelFoto.ClientSize
        ApplicaZoom(Math.Min(area.Width / picFoto.Image.Width, area.Height / picFoto.Image.Height))
    End Sub

    Private Sub ApplicaZoom(valore As Double)
        If picFoto.Image Is Nothing Then Return
        Zoom = Math.Max(0.05, Math.Min(20, valore))
        panelFoto.AutoScrollPosition = Point.Empty
        picFoto.Size = New Size(Math.Max(1, CInt(picFoto.Image.Width * Zoom)), Math.Max(1, CInt(picFoto.Image.Height * Zoom)))
        Centra()
    End Sub

    ' La foto più piccola dell'area resta al centro, altrimenti parte dall'angolo e si scorre
    Private Sub Centra()
        Dim area = panelFoto.ClientSize
        picFoto.Location = New Point(Math.Max(0, (area.Width - picFoto.Width) \ 2) + panelFoto.AutoScrollPosition.X,
                                     Math.Max(0, (area.Height - picFoto.Height) \ 2) + panelFoto.AutoScrollPosition.Y)
    End Sub

    Private Sub LiberaFoto()
        If picFoto.Image IsNot Nothing Then
            Dim vecchia = picFoto.Image
            picFoto.Image = Nothing
            vecchia.Dispose()
        End If
    End Sub

    ' Chiudendo la finestra si libera solo l'immagine: l'istanza resta riutilizzabile
    Private Sub Visualizza_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        LiberaFoto()
    End Sub

End Class
