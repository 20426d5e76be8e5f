' Lets the user pick a file and copies it into the archive's Files folder, or into the item's own
' folder when each item has its own path. It then writes the file's name into txtFile and calls
' DefinisciItemInModifica on FormChiamante. ConfigurazioniSoftware, txtPath, txtFile,
' FormChiamante and NomeArchivio must be set before the first click, because the handler reads all
' of them.
Imports Configurazioni
Imports FunzioniComuni
Imports System.IO

#Region "MyButtons"
Public Class MyButton_FindFile
    Inherits MyButton
    Private ReadOnly FunzioniFiles As GestioneFiles
    ''' <summary>
    ''' Imposta o legge il riferimento a <see cref="Gestione"/>.
    ''' </summary>
    ''' <returns><see cref="Gestione"/></returns>
    Public FormChiamante As Gestione
    ''' <summary>
    ''' Imposta o legge il riferimento a <see cref="ConfigurazioniSoftware"/>.
    ''' </summary>
    ''' <returns><see cref="ConfigurazioniSoftware"/></returns>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Imposta o legge il riferimento del <see cref="MyTextBox"/> del path del file.
    ''' </summary>
    ''' <returns></returns>
    Public txtPath As MyTextBox
    ''' <summary>
    ''' Imposta o legge il riferimento del <see cref="MyTextBox"/> del nome del file.
    ''' </summary>
    ''' <returns></returns>
    Public txtFile As MyTextBox
    Public Sub New()
        MyBase.New(1)
        FunzioniFiles = New GestioneFiles
    End Sub
    Private Sub MyButton_FindFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Click
        ' With a separate path for each item and txtPath empty, the user is asked to confirm. No
        ' is the default button, and answering No ends the handler before any dialog opens.
        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso txtPath.Text.Trim.Length = 0 AndAlso MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}", ConfigurazioniSoftware.DescrizioniInLingua(187), System.Environment.NewLine, ConfigurazioniSoftware.DescrizioniInLingua(188), System.Environment.NewLine, System.Environment.NewLine, ConfigurazioniSoftware.DescrizioniInLingua(189)), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        Dim theDialog As OpenFileDialog = New OpenFileDialog()
        theDialog.Title = ConfigurazioniSoftware.DescrizioniInLingua(762)
        ' If a name is already set, the dialog opens in the archive's Files folder:
        ' PercorsoFilesDB "C:\Dati\" and NomeArchivio "Articoli" give "C:\Dati\Articoli\Files".
        ' Otherwise it opens at the root of the data path's drive.
        If txtFile.Text.Trim.Length > 0 Then
            theDialog.InitialDirectory = String.Format("{0}{1}\Files", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)
            theDialog.FileName = txtFile.Text.Trim
        Else
            theDialog.InitialDirectory = Path.GetPathRoot(ConfigurazioniSoftware.PercorsoFilesDB)
            theDialog.FileName = String.Empty
        End If
        If theDialog.ShowDialog() = DialogResult.OK Then
            If theDialog.FileName.Length > 0 Then
                Try
                    Me.Cursor = Cursors.WaitCursor
                    Dim strNomeFile As String = Path.GetFileName(theDialog.FileName)
                    Dim strPercorsoFiles As String = String.Format("{0}{1}\Files\", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)
                    ' The item's own path replaces the archive folder, with "/" turned into "\".
                    If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso txtPath.Text.Length > 0 Then
                        strPercorsoFiles = txtPath.Text.Replace("/", "\")
                    End If
                    ' The trailing separator is needed because the file name is appended directly
                    ' to the folder.
                    If Not strPercorsoFiles.EndsWith("\") Then strPercorsoFiles += "\"
                    FunzioniFiles.Directory.Create(strPercorsoFiles)
                    ' A file already in the folder under the same name is not overwritten, yet
                    ' txtFile still takes that name, so the item then refers to the existing copy.
                    If Not FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", strPercorsoFiles, strNomeFile)) Then
                        File.Copy(theDialog.FileName, String.Format("{0}{1}", strPercorsoFiles, strNomeFile))
                    End If
                    txtFile.Text = strNomeFile
                    FormChiamante.DefinisciItemInModifica()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
            ' This also runs after an error shown by the Catch, so the wait cursor does not stay
            ' on.
            Me.Cursor = Cursors.Default
        End If
        theDialog.Dispose()
        theDialog = Nothing
    End Sub

    ''' <summary>
    ''' Imposta o legge il nome dell'archivio di riferimento.
    ''' </summary>
    ''' <returns></returns>
    Public Property NomeArchivio As String
End Class
#End Region
