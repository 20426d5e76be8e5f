' Stand-in for the scanner device and its acquisition dialog. "Scanning" takes the image file named by
' the environment variable SCANNER_IMAGE, or a blank white page when the variable is unset.
Imports System.IO
Imports Configurazioni

Public Class Scan
    Inherits MyForm

    Private ReadOnly lblSource As New Label
    Private ReadOnly lblDevice As New Label
    Private ReadOnly btnScan As New Button
    Private ReadOnly picPreview As New PictureBox
    Private ReadOnly lblFileName As New Label
    Private ReadOnly txtFileName As New TextBox
    Private ReadOnly btnOK As New Button
    Private ReadOnly btnAnnulla As New Button

    Public Property TextForm As String

    Public Property TextSource As String
        Get
            Return lblSource.Text
        End Get
        Set(value As String)
            lblSource.Text = value
        End Set
    End Property

    Public Property TextScan As String
        Get
            Return btnScan.Text
        End Get
        Set(value As String)
            btnScan.Text = value
        End Set
    End Property

    Public Property FileNameLabel As String
        Get
            Return lblFileName.Text
        End Get
        Set(value As String)
            lblFileName.Text = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return txtFileName.Text
        End Get
        Set(value As String)
            txtFileName.Text = value
        End Set
    End Property

    ' True when the user confirmed with OK
    Public Property bSeleziona As Boolean

    Public Property ScannedImage As Image

    Private Sub Scan_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Text = TextForm
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(440, 400)

        Dim origine = Environment.GetEnvironmentVariable("SCANNER_IMAGE")
        lblSource.SetBounds(10, 12, 130, 20)
        lblDevice.SetBounds(145, 12, 285, 20)
        lblDevice.Text = If(String.IsNullOrEmpty(origine), "(pagina bianca)", Path.GetFileName(origine))
        btnScan.SetBounds(10, 40, 120, 28)
        btnScan.Name = "btnScan"
        picPreview.SetBounds(145, 40, 285, 270)
        picPreview.SizeMode = PictureBoxSizeMode.Zoom
        picPreview.BorderStyle = BorderStyle.FixedSingle
        lblFileName.SetBounds(10, 325, 130, 20)
        txtFileName.SetBounds(145, 322, 285, 24)
        txtFileName.Name = "txtFileName"
        btnOK.SetBounds(250, 360, 85, 28)
        btnOK.Name = "btnOK"
        btnAnnulla.SetBounds(345, 360, 85, 28)
        btnAnnulla.Name = "btnAnnulla"
        btnOK.Text = ConfigurazioniSoftware.DescrizioniInLingua(Configurazioni.ConfigurazioniSoftware.Constants.StandardDescriptions.OK)
        btnAnnulla.Text = ConfigurazioniSoftware.DescrizioniInLingua(Configurazioni.ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        Controls.AddRange({lblSource, lblDevice, btnScan, picPreview, lblFileName, txtFileName, btnOK, btnAnnulla})
        AcceptButton = btnOK
        CancelButton = btnAnnulla

        AddHandler btnScan.Click, Sub() Acquisisci()
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, Sub() Close()
    End Sub

    ' The scan: the SCANNER_IMAGE file read through a stream, or a white A4-like page
    Public Sub Acquisisci()
        Dim origine = Environment.GetEnvironmentVariable("SCANNER_IMAGE")
        Dim pagina As Bitmap
        If String.IsNullOrEmpty(origine) Then
            pagina = New Bitmap(850, 1100)
            Using g = Graphics.FromImage(pagina)
                g.Clear(Color.White)
            End Using
        Else
            Using fs As New FileStream(origine, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using img = Image.FromStream(fs)
                    pagina = New Bitmap(img)
                End Using
            End Using
        End If
        ScannedImage = pagina
        picPreview.Image = pagina
    End Sub

    ' OK needs a file name; a page is scanned now if none was yet
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        If FileName.Trim.Length = 0 Then
            txtFileName.Focus()
            Return
        End If
        If ScannedImage Is Nothing Then Acquisisci()
        bSeleziona = True
        Close()
    End Sub

End Class
