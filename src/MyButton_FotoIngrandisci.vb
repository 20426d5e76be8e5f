Imports Configurazioni
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Pulsante collegato al tipo di gestione foto che consente di ingrandire l'immagine associata alla collezione
''' </summary>
Public Class MyButton_FotoIngrandisci
    Inherits MyButton

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware

    Public Sub New()
        MyBase.New(1)
    End Sub

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    Private _objFoto As MyButton_GestioneFoto

    Public Property objFoto() As MyButton_GestioneFoto
        Get
            Return _objFoto
        End Get
        Set(ByVal Value As MyButton_GestioneFoto)
            _objFoto = Value
        End Set
    End Property

    Private Sub MyButton_FotoIngrandisci_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        ' A missing or blank name means there is no photo, so no viewer opens.
        If objFoto.NomeImmagine Is Nothing OrElse objFoto.NomeImmagine.Trim.Length = 0 Then
            Exit Sub
        End If

        Dim objFormFoto As New VisualizzatoreImmagini.Visualizza
        objFormFoto.ConfigurazioniSoftware = ConfigurazioniSoftware

        Dim PercorsoFile As String = objFoto.NomeImmagine

        ' Drops the last "#" and the random part added when the photo was copied, so
        ' "cane#ab12cd34.x5y.jpg" becomes "cane.jpg" and "a#b#ab12cd34.x5y.jpg" becomes "a#b.jpg".
        ' Names without "#" are used as they are.
        If PercorsoFile.Contains("#") Then
            PercorsoFile = PercorsoFile.Substring(0, PercorsoFile.LastIndexOf("#"c)) & Path.GetExtension(PercorsoFile)
        End If

        ' PercorsoFoto is joined without a separator, so it must end with one.
        objFormFoto.PercorsoFoto = String.Format("{0}{1}",
                                                 Me.PercorsoFoto,
                                                 PercorsoFile)
        objFormFoto.ShowDialog()
        objFormFoto = Nothing
    End Sub

    Private _PercorsoFoto As String

    Public Property PercorsoFoto() As String
        Get
            Return _PercorsoFoto
        End Get
        Set(ByVal Value As String)
            _PercorsoFoto = Value
        End Set
    End Property
End Class
