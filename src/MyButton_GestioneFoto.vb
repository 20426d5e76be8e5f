' Acts on the button's Tag: with "FOTO" it lets the user pick an image, checks that the file loads
' as an Image, copies it into the temp folder under a unique name, keeps that name in NomeImmagine
' and asks FormPrincipale to show it at IndiceImmagine. With any other Tag it asks FormPrincipale
' to delete the image at IndiceImmagine. Both ConfigurazioniSoftware and FormPrincipale are used
' by the click handler, so they must be set before the user can click.
Imports Configurazioni
Imports FunzioniComuni
Imports System.IO

''' <summary>
''' Pulsante in grado di gestire l'immagine associata la cui immagine viene copiata nella cartella
''' Temp dell'applicazione
''' </summary>
Public Class MyButton_GestioneFoto
    Inherits MyButton
    Public FormPrincipale As Foto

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

    ''' <summary>
    ''' Istanza dell'oggetto che utilizzo per manipolare i files
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' Gestisce l'interazione con l'utente sul pulsante
    ''' </summary>
    Private Sub MyButton_GestioneFoto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        If Me.Tag.ToString = "FOTO" Then
            Dim _Dialog As New OpenFileDialog
            _Dialog.Title = ConfigurazioniSoftware.DescrizioniInLingua(61)
            ' Leggo dalle opzioni salvate il percorso dell'ultima immagine utilizzata
            If ConfigurazioniSoftware.CurrentOptions.LastImagePath.Length = 0 Then
                ' With no saved last path, the dialog opens at the root of the drive that holds
                ' the database files.
                _Dialog.InitialDirectory = IO.Path.GetPathRoot(ConfigurazioniSoftware.PercorsoFilesDB)
            Else
                _Dialog.InitialDirectory = ConfigurazioniSoftware.CurrentOptions.LastImagePath
            End If

            If Not NomeImmagine Is Nothing AndAlso NomeImmagine.Length > 0 Then
                _Dialog.FileName = NomeImmagine
            Else
                _Dialog.FileName = String.Empty
            End If

            If Not _Dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                GoTo Esci
            End If

            If _Dialog.FileName.Length = 0 Then
                GoTo Esci
            End If

            Try
                Dim tmpImage As Image = Nothing

                ' Loading the image and disposing it at once only proves that the file is a
                ' readable image and frees its lock before the copy; a failure goes to the Catch
                ' and nothing is copied.
                tmpImage = Image.FromFile(_Dialog.FileName)
                tmpImage.Dispose()

                Dim NuovoNome As String

                ' The last "#" marks where the random part starts, so "cane.jpg" becomes for
                ' example "cane#ab12cd34.x5y.jpg"; a new name is drawn while a file with that name
                ' already exists.
                Do
                    NuovoNome = String.Format("{0}{1}#{2}{3}", ConfigurazioniSoftware.PercorsoFilesTemp, Path.GetFileNameWithoutExtension(_Dialog.FileName), Path.GetRandomFileName.Replace("#", ""), Path.GetExtension(_Dialog.FileName))
                Loop While FunzioniFiles.File.TestaEsistenza(NuovoNome)

                ' Sono riuscito a caricare un'immagine quindi la copio nella cartella
                ' Temp con un nuovo nome
                System.IO.File.Copy(_Dialog.FileName, NuovoNome, True)

                ' Only the bare file name is kept; the temp folder is added again by whoever reads
                ' it.
                NomeImmagine = Path.GetFileName(NuovoNome)

            Catch ex As Exception
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(118), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione),
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try

' Cancel, an empty name and a failure all arrive here, so the form shows whatever NomeImmagine
' holds, which is unchanged when nothing was copied.
Esci:
            _Dialog.Dispose()
            _Dialog = Nothing
            FormPrincipale.VisualizzaImmagine(IndiceImmagine, NomeImmagine)
        Else
            FormPrincipale.EliminaImmagine(IndiceImmagine)
        End If
    End Sub
    
    Public Property IndiceImmagine As Integer

    Public Property NomeImmagine As String

    Public Property PercorsoFoto As String
End Class
