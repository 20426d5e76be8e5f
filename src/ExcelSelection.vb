' Asks the user to pick one of two radio options and stores the pick as an integer in ExcelType
' before closing. Load builds the controls on a row/column grid while the form is hidden.
' ConfiguraOggetti then applies the standard configuration, right-aligns the buttons, fits the
' height and centres the form. OK maps the checked option to 1 or 2, while Annulla closes and
' leaves ExcelType unchanged.
Imports System.ComponentModel

Imports Microsoft.VisualBasic.CompilerServices

Imports Configurazioni

Public Class ExcelSelection
    Inherits MyForm

#Region " Fields "

#Region " Properties "

    ''' <summary>
    ''' Stays 0 unless OK is pressed: it becomes 1 when optTabella is checked and 2 when optCatalogo
    ''' is.
    ''' </summary>
    Public Property ExcelType() As Integer
        Get
            Return _ExcelType
        End Get
        Set(value As Integer)
            _ExcelType = value
        End Set
    End Property

#End Region

    Private _ExcelType As Integer

    Private ReadOnly optTabella As New MyRadioButton
    Private ReadOnly optCatalogo As New MyRadioButton

    Private ReadOnly btnOK As New MyButton
    Private ReadOnly btnAnnulla As New MyButton

#End Region

#Region " Events "

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Visible = False
        ' The form is half the active monitor's width, e.g. 1920 → 960 pixels.
        Width = CInt(MyUiScale.ActiveMonitor.Bounds.Width * 0.5)

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(816)
        End With

        With optTabella
            .IndiceDescrizione = 817
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            ' Checked by default, so OK always finds one option set.
            .Checked = True
        End With
        Controls.Add(optTabella)

        With optCatalogo
            .IndiceDescrizione = 818
            .PosizioneRiga = optTabella.PosizioneRiga + 1
            .PosizioneColonna = 1
            .Width = optTabella.Width
        End With
        Controls.Add(optCatalogo)

        With btnOK
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
            .PosizioneRiga = optCatalogo.PosizioneRiga + 1
        End With
        Controls.Add(btnOK)

        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            .PosizioneRiga = btnOK.PosizioneRiga
        End With
        Controls.Add(btnAnnulla)

        ConfiguraOggetti()

        Visible = True

    End Sub

    Private Sub Form_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter moves focus to the next control, as Tab would.
        If e.KeyChar = ChrW(Keys.Return) Then SendKeys.Send(ChrW(Keys.Tab))
    End Sub

    Private Sub Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dispose()
    End Sub

#End Region

#Region " Methods "

    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Annulla sits 30 scaled pixels from the right edge and OK 30 more to its left; with Width
        ' 960, buttons 100 wide and factor 1, Annulla.Left is 830 and OK.Left is 700.
        btnAnnulla.Left = CInt(Width - btnAnnulla.Width - 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        btnOK.Left = CInt(btnAnnulla.Left - btnOK.Width - 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        ' The height ends 45 scaled pixels below the buttons.
        Height = CInt(btnAnnulla.Top + btnAnnulla.Height + 45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        CenterToActiveScreen()

    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        If optTabella.Checked Then
            ExcelType = 1
        ElseIf optCatalogo.Checked Then
            ExcelType = 2
        End If
        Close()
    End Sub

#End Region

End Class
