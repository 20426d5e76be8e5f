Imports System.IO
Imports Configurazioni
Imports OfficeOpenXml
Imports C1.Win.C1TrueDBGrid

' Esportazione in un file .xlsx delle colonne e delle righe visibili di una griglia.
' Le foto della colonna "Foto" sono inserite come immagini.
Public Class ExportGrid
    Inherits MyForm

    Public Property GridToExport As C1TrueDBGrid
    ' Cartella delle foto, con il separatore finale
    Public Property ImagePathDefault As String

    Private ReadOnly lblFile As New Label
    Private ReadOnly txtFile As New TextBox
    Private ReadOnly btnSfoglia As New Button
    Private ReadOnly btnOK As New Button
    Private ReadOnly btnAnnulla As New Button

    ' Altezza in pixel delle foto nel foglio
    Private Const AltezzaFoto As Integer = 80

    Private Sub ExportGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Text = "Excel"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(480, 90)

        lblFile.SetBounds(10, 14, 60, 20)
        lblFile.Text = "File"
        txtFile.SetBounds(70, 11, 360, 24)
        txtFile.Name = "txtFile"
        btnSfoglia.SetBounds(435, 10, 35, 26)
        btnSfoglia.Text = "..."
        btnOK.SetBounds(290, 52, 85, 28)
        btnOK.Name = "btnOK"
        btnAnnulla.SetBounds(385, 52, 85, 28)
        btnAnnulla.Name = "btnAnnulla"
        btnOK.Text = ConfigurazioniSoftware.DescrizioniInLingua(Configurazioni.ConfigurazioniSoftware.Constants.StandardDescriptions.OK)
        btnAnnulla.Text = ConfigurazioniSoftware.DescrizioniInLingua(Configurazioni.ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
        Controls.AddRange({lblFile, txtFile, btnSfoglia, btnOK, btnAnnulla})
        AcceptButton = btnOK
        CancelButton = btnAnnulla

        AddHandler btnSfoglia.Click, AddressOf btnSfoglia_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, Sub() Close()
    End Sub

    Private Sub btnSfoglia_Click(sender As Object, e As EventArgs)
        Using dlg As New SaveFileDialog With {.Filter = "Excel (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .FileName = txtFile.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtFile.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Dim nomeFile = txtFile.Text.Trim
        If nomeFile.Length = 0 Then
            txtFile.Focus()
            Return
        End If
        If Not nomeFile.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then nomeFile &= ".xlsx"
        Cursor = Cursors.WaitCursor
        Esporta(nomeFile)
        Cursor = Cursors.Default
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ' Scrive nel file le colonne visibili della griglia (intestate con la Caption) e le righe della sua vista
    Public Sub Esporta(nomeFile As String)
        Dim dv = TryCast(GridToExport.DataSource, DataView)
        If dv Is Nothing Then dv = DirectCast(GridToExport.DataSource, DataTable).DefaultView

        ' Solo le colonne visibili e legate a un campo della tabella
        Dim colonne As New List(Of C1DataColumn)
        For Each col As C1DataColumn In GridToExport.Columns
            If GridToExport.Splits(0).DisplayColumns(col).Visible AndAlso dv.Table.Columns.Contains(col.DataField) Then colonne.Add(col)
        Next
        Dim hasPath = dv.Table.Columns.Contains("Foto_Path")

        Using pck As New ExcelPackage
            Dim ws = pck.Workbook.Worksheets.Add("Dati")
            For c = 0 To colonne.Count - 1
                ws.Cells(1, c + 1).Value = If(String.IsNullOrEmpty(colonne(c).Caption) AndAlso dv.Table.Columns(colonne(c).DataField).DataType IsNot GetType(Image), colonne(c).DataField, colonne(c).Caption)
                ws.Cells(1, c + 1).Style.Font.Bold = True
            Next

            Dim r = 2
            For Each drv As DataRowView In dv
                For c = 0 To colonne.Count - 1
                    Dim valore = drv(colonne(c).DataField)
                    Dim foto As Bitmap = Nothing
                    If TypeOf valore Is Image Then
                        ' Miniatura già in memoria (colonne Foto_Image dell'elenco di ricerca)
                        foto = New Bitmap(DirectCast(valore, Image))
                    ElseIf colonne(c).DataField.ToUpper = "FOTO" AndAlso Not IsDBNull(valore) AndAlso CStr(valore).Length > 0 Then
                        ' Con un percorso per ogni articolo la foto sta nella sua sottocartella
                        Dim cartella = ImagePathDefault
                        If hasPath AndAlso Not IsDBNull(drv("Foto_Path")) AndAlso CStr(drv("Foto_Path")).Length > 0 Then
                            cartella &= CStr(drv("Foto_Path"))
                            If Not cartella.EndsWith("\") Then cartella &= "\"
                        End If
                        If File.Exists(cartella & CStr(valore)) Then foto = DirectCast(New FunzioniComuni.ImageClass(cartella & CStr(valore), AltezzaFoto, Nothing).Image, Bitmap)
                    End If
                    If foto IsNot Nothing Then
                        ' Con risoluzione nulla (Mono) EPPlus non sa dimensionare l'immagine
                        foto.SetResolution(96, 96)
                        Dim pic = ws.Drawings.AddPicture($"Foto_{r}_{c + 1}", foto)
                        pic.SetPosition(r - 1, 2, c, 2)
                        ws.Row(r).Height = (AltezzaFoto + 4) * 0.75
                        ws.Column(c + 1).Width = Math.Max(ws.Column(c + 1).Width, foto.Width / 7 + 2)
                        Continue For
                    End If
                    ScriviValore(ws.Cells(r, c + 1), valore)
                Next
                r += 1
            Next

            pck.SaveAs(New FileInfo(nomeFile))
        End Using
    End Sub

    ' Aggiunge al pacchetto un foglio con le colonne della tabella e la riga dei titoli.
    ' Con titoli (DataField -> titolo) si scrivono solo le colonne presenti nel dizionario.
    Public Shared Function ScriviFoglio(pck As ExcelPackage, nomeFoglio As String, dt As DataTable, Optional titoli As Dictionary(Of String, String) = Nothing) As ExcelWorksheet
        Dim colonne = (From col As DataColumn In dt.Columns Where titoli Is Nothing OrElse titoli.ContainsKey(col.ColumnName)).ToList
        Dim ws = pck.Workbook.Worksheets.Add(nomeFoglio)
        For c = 0 To colonne.Count - 1
            ws.Cells(1, c + 1).Value = If(titoli Is Nothing, colonne(c).ColumnName, titoli(colonne(c).ColumnName))
            ws.Cells(1, c + 1).Style.Font.Bold = True
        Next
        Dim r = 2
        For Each riga As DataRow In dt.Rows
            If riga.RowState = DataRowState.Deleted Then Continue For
            For c = 0 To colonne.Count - 1
                ScriviValore(ws.Cells(r, c + 1), riga(colonne(c)))
            Next
            r += 1
        Next
        Return ws
    End Function

    ' Le date hanno il formato data, i valori nulli lasciano la cella vuota
    Private Shared Sub ScriviValore(cella As ExcelRange, valore As Object)
        If valore Is Nothing OrElse IsDBNull(valore) Then Return
        If TypeOf valore Is Image OrElse TypeOf valore Is Byte() Then Return
        cella.Value = valore
        If TypeOf valore Is Date Then cella.Style.Numberformat.Format = "dd/mm/yyyy"
    End Sub

End Class
