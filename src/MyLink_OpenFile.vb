Imports FunzioniComuni
Imports Configurazioni
Imports System.Diagnostics
Imports Telerik.WinControls.UI
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Punto di riferimento per apertura del file.
''' </summary>
''' <remarks></remarks>
Public Class MyLink_OpenFile
    Inherits LinkLabel
    Private ReadOnly FunzioniFiles As New GestioneFiles
    ''' <summary>
    ''' Imposta o legge il riferimento a <see cref="ConfigurazioniSoftware"/>.
    ''' </summary>
    ''' <returns><see cref="ConfigurazioniSoftware"/></returns>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Sub New()
        Me.AutoSize = True
        Me.Text = String.Empty
        Me.Font = MyObjDefinition.FontStd.Label
        Me.TextAlign = ContentAlignment.TopLeft
        Me.LinkBehavior = LinkBehavior.HoverUnderline
    End Sub
    ''' <summary>
    ''' Opens the attached file using the same folder rules as MyButton_FindFile. An empty name or a
    ''' missing file does nothing.
    ''' </summary>
    Private Sub MyLink_OpenFile_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Me.LinkClicked
        If txtFile.Text.Trim.Length = 0 Then Exit Sub
        Dim strPercorsoFiles As String = String.Format("{0}{1}\Files\", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)
        If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso txtPath.Text.Length > 0 Then
            strPercorsoFiles = txtPath.Text.Replace("/", "\")
        End If
        If Not strPercorsoFiles.EndsWith("\") Then strPercorsoFiles += "\"
        If Not FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", strPercorsoFiles, txtFile.Text)) Then Exit Sub
        ' The file opens with its associated application rather than being run as a program.
        ApriConSistema(String.Format("{0}{1}", strPercorsoFiles, txtFile.Text))
    End Sub
    ''' <summary>
    ''' Imposta o legge il nome dell'archivio di riferimento.
    ''' </summary>
    ''' <returns></returns>
    Public Property NomeArchivio As String
    ''' <summary>
    ''' Imposta o legge il riferimento del <see cref="MyTextBox"/> del nome del file.
    ''' </summary>
    ''' <returns></returns>
    Public Property txtFile As MyTextBox
    ''' <summary>
    ''' Imposta o legge il riferimento del <see cref="MyTextBox"/> del path del file.
    ''' </summary>
    ''' <returns></returns>
    Public Property txtPath As MyTextBox
End Class
