' Fills and tracks the item-editing form of Gestione. GetData loads a DataRow into the controls,
' then SetTag records each combo, checkbox and date control's loaded value in its Tag, and any
' stored photos are copied to uniquely named temporary files that SaveTemporaryImage shows padded
' to a square. HasValueChanged compares the controls with those Tags and with the loaded row, and
' GetData uses it, together with the bModifica flag, to ask before discarding edits.
' SearchBookFrom_OpenLibrary, reached through class_OpenLibrary's button handler, queries Open
' Library and writes the first result's fields into the controls whose label Tag names a JSON key.
' Resizing a grid column saves each visible column's width as a percentage.
Imports FunzioniComuni
Imports Configurazioni
Imports Telerik.WinControls.UI
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports C1.C1Excel

Partial Public Class Gestione
    Inherits MyUserControl
#Region "MyButtons"
    ''' <summary>
    ''' The button's txtControlReference supplies the search text, and that text box's Tag must hold
    ''' the MyComboBox whose SelectedValue is the query parameter name; an empty text box makes the
    ''' search do nothing.
    ''' </summary>
    Private Sub SearchBookFrom_OpenLibrary(ByVal btnWeb As MyButton)
        Dim txtISBN As MyTextBox = btnWeb.txtControlReference
        If txtISBN.TextLength = 0 Then
            Exit Sub
        Else
            Dim searchField As String = CType(txtISBN.Tag, MyComboBox).SelectedValue.ToString()
            ' The URL is the configured OpenLibraryUrl followed by search.json?field=text, so a
            ' field value of isbn with text 8804668237 gives search.json?isbn=8804668237; the
            ' request is synchronous and a network or HTTP error surfaces from GetResponse as an
            ' exception.
            Dim WebRequest As HttpWebRequest = DirectCast(System.Net.WebRequest.Create(String.Format("{0}search.json?{1}={2}", System.Configuration.ConfigurationManager.AppSettings("OpenLibraryUrl"), searchField, txtISBN.Text)), System.Net.HttpWebRequest)
            WebRequest.ContentType = "application/json"
            WebRequest.Method = "GET"
            WebRequest.UserAgent = "CollezioniApp (info@collezioni.example)"
            Dim ResponseStream As New StreamReader(WebRequest.GetResponse().GetResponseStream())
            Dim ResponseContent As String = ResponseStream.ReadToEnd
            ResponseStream.Close()
            Dim ContentJSON As JObject = JObject.Parse(ResponseContent)
            ' numFound counts the matching documents, but only the first entry of docs is used
            ' below, whatever the count.
            Dim numFound As Integer = Integer.Parse(ContentJSON.Root("numFound").ToString())
            If numFound = 0 Then
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(196), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            Else
                ' Each text field is mapped through its label's Tag, which names a key of the
                ' first doc; when the value has children, such as an array, only its first element
                ' is taken, otherwise the value is copied as text, and fields with no Tag or a
                ' missing key keep their current text.
                For Each txtCampo In txtCampi_Collection
                    If txtCampo.lblControlReference.Tag IsNot Nothing AndAlso txtCampo.lblControlReference.Tag.ToString().Length > 0 Then
                        If ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()) IsNot Nothing Then
                            If ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()).HasValues Then
                                txtCampo.Text = ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString())(0).ToString()
                            Else
                                txtCampo.Text = ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()).ToString()
                            End If
                        End If
                    End If
                Next
                ' Numeric fields follow the same mapping rule, receiving the value's text.
                For Each txtCampo In txtNumericCampi_Collection
                    If txtCampo.lblControlReference.Tag IsNot Nothing AndAlso txtCampo.lblControlReference.Tag.ToString().Length > 0 Then
                        If ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()) IsNot Nothing Then
                            If ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()).HasValues Then
                                txtCampo.Text = ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString())(0).ToString()
                            Else
                                txtCampo.Text = ContentJSON("docs")(0)(txtCampo.lblControlReference.Tag.ToString()).ToString()
                            End If
                        End If
                    End If
                Next
                ' A combo may have no label at all, so lblControlReference is checked before its
                ' Tag is read.
                For Each cmbCampo In cmbCampi_Collection
                    If cmbCampo.lblControlReference IsNot Nothing Then
                        If cmbCampo.lblControlReference.Tag IsNot Nothing AndAlso cmbCampo.lblControlReference.Tag.ToString().Length > 0 Then
                            If ContentJSON("docs")(0)(cmbCampo.lblControlReference.Tag.ToString()) IsNot Nothing Then
                                If ContentJSON("docs")(0)(cmbCampo.lblControlReference.Tag.ToString()).HasValues Then
                                    cmbCampo.Text = ContentJSON("docs")(0)(cmbCampo.lblControlReference.Tag.ToString())(0).ToString()
                                Else
                                    cmbCampo.Text = ContentJSON("docs")(0)(cmbCampo.lblControlReference.Tag.ToString()).ToString()
                                End If
                            End If
                        End If
                    End If
                Next
                ' The cover is fetched only when photos are managed and the first doc has cover_i;
                ' the file goes to the temporary folder as the doc's title made valid as a file
                ' name, apostrophes removed, plus .jpg, and is read from OpenLibraryCoversUrl as
                ' b/id/{cover_i}-L.jpg.
                If GestioneFoto AndAlso ContentJSON("docs")(0)("cover_i") IsNot Nothing Then
                    Dim NomeFile As String = String.Format("{0}{1}.jpg", ConfigurazioniSoftware.PercorsoFilesTemp, FunzioniFiles.File.GetValidName(ContentJSON("docs")(0)("title").ToString()).Replace("'", ""))
                    Using _wC As New System.Net.WebClient
                        _wC.DownloadFile(String.Format("{0}b/id/{1}-L.jpg", System.Configuration.ConfigurationManager.AppSettings("OpenLibraryCoversUrl"), ContentJSON("docs")(0)("cover_i").ToString()), NomeFile)
                    End Using
                    ' SaveTemporaryImage copies the download again under a unique name for
                    ' display, while txtFoto shows the downloaded file's name.
                    SaveTemporaryImage(NomeFile, txtFoto, picFoto)
                    txtFoto.Text = IO.Path.GetFileName(NomeFile)
                End If
                ' Marking the item modified makes the next GetData ask for confirmation before
                ' replacing the filled-in values.
                bModifica = True
            End If
        End If
    End Sub

#End Region
#Region "Riempimento campi"
    ''' <summary>
    ''' Does nothing when the global archive table has no rows. If the item is flagged modified, or
    ''' TestValues is set and HasValueChanged finds a difference, the user is asked to confirm, and
    ''' No, the default button, leaves the form untouched; otherwise the form is cleared, refilled
    ''' from RowItem, and its dates, tags and photos are reloaded.
    ''' </summary>
    Public Sub GetData(RowItem As DataRow, Optional TestValues As Boolean = True)
        If GestioneArchivi.dtGestioneGlobale.Rows.Count = 0 Then Exit Sub
        If bModifica OrElse (TestValues AndAlso HasValueChanged()) Then
            If MessageBox.Show(String.Format("{0}{1}{2}", ConfigurazioniSoftware.DescrizioniInLingua(107), Environment.NewLine, ConfigurazioniSoftware.DescrizioniInLingua(108)), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                Exit Sub
            End If
        End If
        Me.Cursor = Cursors.WaitCursor
        rowCatalogo = RowItem
        ConfigurazioniSoftware.AzzeraForm(Me)
        txtCodice.Text = String.Empty
        ' Images and photo Tags are reset so nothing of the previous item remains unless the photo
        ' steps below set them again.
        picFoto.Image = Nothing
        picFoto2.Image = Nothing
        txtFoto.Tag = String.Empty
        txtFoto2.Tag = String.Empty
        ConfigurazioniSoftware.RiempiForm(Me, rowCatalogo)
        ' A date shows only when the row value is neither DBNull nor Date.MinValue; otherwise the
        ' control switches to a custom format made of its NoDataValue so it looks empty, and
        ' txtDateCampo_Selecting restores the Short format when the user picks a date.
        For Each txtDate In txtDateCampi_Collection
            If rowCatalogo(txtDate.DataField) IsNot DBNull.Value AndAlso Date.Compare(DirectCast(rowCatalogo(txtDate.DataField), Date), Date.MinValue) <> 0 Then
                txtDate.Value = DirectCast(rowCatalogo(txtDate.DataField), Date)
                txtDate.Format = DateTimePickerFormat.Short
            Else
                txtDate.Text = String.Empty
                txtDate.Format = DateTimePickerFormat.Custom
                txtDate.CustomFormat = txtDate.NoDataValue
            End If
        Next
        ' SetTag must follow the filling, because these Tags become the baseline that
        ' HasValueChanged compares against.
        SetTag()
        ' Photos live under PercorsoFilesDB plus archive name plus \Foto\, so a base of C:\Dati\
        ' with archive Libri gives C:\Dati\Libri\Foto\; a named photo whose file is missing is
        ' simply not shown.
        Dim strPercorsoFiles As String = String.Format("{0}{1}\Foto\", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio)
        If Not strPercorsoFiles.EndsWith("\") Then strPercorsoFiles += "\"
        If txtFoto.Text.Trim.Length > 0 Then
            If FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", strPercorsoFiles, txtFoto.Text)) Then
                SaveTemporaryImage(String.Format("{0}{1}", strPercorsoFiles, txtFoto.Text), txtFoto, picFoto)
            End If
        End If
        If txtFoto2.Text.Trim.Length > 0 Then
            If FunzioniFiles.File.TestaEsistenza(String.Format("{0}{1}", strPercorsoFiles, txtFoto2.Text)) Then
                SaveTemporaryImage(String.Format("{0}{1}", strPercorsoFiles, txtFoto2.Text), txtFoto2, picFoto2)
            End If
        End If
        GestioneArchivi.FotoLoadTable(NomeArchivio, txtCodice.Text)
        btnFoto_Altre.Text = ConfigurazioniSoftware.DescrizioniInLingua(724)
        ' With 3 extra photo rows the button reads its label followed by " (3)".
        If GestioneArchivi.dtFoto.Rows.Count > 0 Then btnFoto_Altre.Text += String.Format(" ({0})", GestioneArchivi.dtFoto.Rows.Count.ToString.Trim)
        AggiornaGrid()
        If FirstObj IsNot Nothing Then FirstObj.Focus()
        ' The flag is reset last so that the loading itself never counts as an edit.
        bModifica = False
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Text fields are not tagged here; HasValueChanged compares them with rowCatalogo instead.
    ''' </summary>
    Private Sub SetTag()
        For Each cmbCampo In cmbCampi_Collection
            cmbCampo.Tag = cmbCampo.Text
        Next
        For Each chkCampo In chkCampi_Collection
            chkCampo.Tag = chkCampo.Checked
        Next
        For Each txtDate In txtDateCampi_Collection
            txtDate.Tag = txtDate.Value
        Next
    End Sub
#End Region
    ''' <summary>
    ''' Copies the image into the temporary folder as name, underscore, random number and extension,
    ''' retrying while that name exists; the random part is Rnd() scaled and formatted with commas
    ''' removed, so 12,5 becomes 125. The square image is shown and the temporary name goes into the
    ''' text box's Tag, leaving its Text unchanged.
    ''' </summary>
    Private Sub SaveTemporaryImage(CompleteFileName As String, txtFoto As MyTextBox, picFoto As RadPictureBox)
        Dim NomeFileTemp As String
        Do
            NomeFileTemp = String.Format("{0}{1}_{2}{3}", ConfigurazioniSoftware.PercorsoFilesTemp, Path.GetFileNameWithoutExtension(CompleteFileName), (Rnd() * 439).ToString.Trim.Replace(",", ""), Path.GetExtension(CompleteFileName))
        Loop While FunzioniFiles.File.TestaEsistenza(NomeFileTemp)
        File.Copy(CompleteFileName, NomeFileTemp)
        ' The loaded image can be disposed here because the picture box receives the separate
        ' bitmap built from it.
        Using Immagine As System.Drawing.Image = System.Drawing.Image.FromFile(NomeFileTemp)
            picFoto.Image = CreaImmagineQuadrataInAlto(Immagine)
        End Using
        txtFoto.Tag = Path.GetFileName(NomeFileTemp)
    End Sub
    ''' <summary>
    ''' Draws the image on a transparent square whose side is the larger dimension, centred
    ''' horizontally and aligned to the top: a 300x500 image lands on a 500x500 canvas at x = 100, y
    ''' = 0, while a 500x300 one sits at x = 0 with transparency below.
    ''' </summary>
    Private Function CreaImmagineQuadrataInAlto(original As System.Drawing.Image) As System.Drawing.Image
        Dim Lato As Integer = Math.Max(original.Width, original.Height)
        Dim ImmagineQuadrata As New Bitmap(Lato, Lato, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(ImmagineQuadrata)
            g.Clear(Color.Transparent)
            ' CInt rounds a half to even, so an odd difference such as 201 gives an offset of 100.
            g.DrawImage(original, CInt((Lato - original.Width) / 2), 0, original.Width, original.Height)
        End Using
        Return ImmagineQuadrata
    End Function
    Private Sub txtDateCampo_Selecting(sender As Object, e As EventArgs)
        CType(sender, MyDateBox).Format = DateTimePickerFormat.Short
    End Sub
    ''' <summary>
    ''' Collects every column with a DataField that is visible in the first split and stores its
    ''' width as a whole percentage of this control's width, so a 150-pixel column on a
    ''' 1000-pixel-wide control is saved as 15; the table is saved for the selected catalog under
    ''' GestioneArticoli# plus the grid's Tag.
    ''' </summary>
    Private Sub gridCampi_ColResize(sender As Object, e As ColResizeEventArgs)
        Dim dtColonne As New DataTable
        With dtColonne.Columns
            .Add("Colonna", GetType(String))
            .Add("Valore", GetType(Integer))
        End With
        Dim gridItem As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(sender, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        For Each Colonna As C1DataColumn In gridItem.Columns
            If Colonna.DataField.Length > 0 AndAlso gridItem.Splits(0).DisplayColumns(Colonna.DataField).Visible Then
                Dim rowColonna As DataRow = dtColonne.Rows.Add()
                rowColonna("Colonna") = String.Format("{0}", Colonna.DataField)
                rowColonna("Valore") = Math.Round(gridItem.Splits(0).DisplayColumns(Colonna.DataField).Width / Me.Width * 100, 0)
            End If
        Next
        Dim StrutturaCataloghi As New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        StrutturaCataloghi.SaveSettings(CatalogoSelezionato.Codice, String.Format("GestioneArticoli#{0}", gridItem.Tag), dtColonne)
    End Sub
    ''' <summary>
    ''' Returns True at the first difference, checking in order pending added, modified or deleted
    ''' rows in grids 1 to nGrid, then visible combos and checkboxes against their Tags, then
    ''' visible dates and text fields against the loaded row; date and text fields whose row value
    ''' is DBNull are not compared, so filling an empty field does not count.
    ''' </summary>
    Private Function HasValueChanged() As Boolean
        For i As Integer = 1 To nGrid
            Dim gridItem As MyDataGrid = gridCampi(i)
            If CType(gridItem.DataSource, DataView).Table IsNot Nothing Then
                Dim gridDataSource As DataTable = CType(gridItem.DataSource, DataView).Table
                If gridDataSource.GetChanges(DataRowState.Modified) IsNot Nothing OrElse gridDataSource.GetChanges(DataRowState.Added) IsNot Nothing OrElse gridDataSource.GetChanges(DataRowState.Deleted) IsNot Nothing Then
                    Return True
                End If
                gridDataSource = Nothing
            End If
            gridItem = Nothing
        Next
        For Each cmbCampo In cmbCampi_Collection
            If cmbCampo.Tag IsNot Nothing AndAlso cmbCampo.Visible AndAlso cmbCampo.Text <> cmbCampo.Tag.ToString() Then
                Return True
            End If
        Next
        For Each chkCampo In chkCampi_Collection
            ' DirectCast expects the Boolean that SetTag stored in the Tag.
            If chkCampo.Visible AndAlso chkCampo.Checked <> DirectCast(chkCampo.Tag, Boolean) Then
                Return True
            End If
        Next
        For Each txtDate In txtDateCampi_Collection
            If rowCatalogo IsNot Nothing AndAlso txtDate.DataField IsNot Nothing AndAlso rowCatalogo(txtDate.DataField) IsNot DBNull.Value AndAlso txtDate.Visible Then
                If Date.Compare(txtDate.Value, DirectCast(rowCatalogo(txtDate.DataField), Date)) <> 0 Then
                    Return True
                End If
            End If
        Next
        For Each txtCampo In txtCampi_Collection
            If rowCatalogo IsNot Nothing AndAlso txtCampo.DataField IsNot Nothing AndAlso rowCatalogo(txtCampo.DataField) IsNot DBNull.Value AndAlso txtCampo.Visible Then
                ' The comparison ignores case, so changing only "roma" to "Roma" does not count as
                ' a change.
                If txtCampo.Text.ToLower <> rowCatalogo(txtCampo.DataField).ToString.ToLower Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Lets other code flag the current item as modified so that GetData asks before replacing it.
    ''' </summary>
    Public Sub DefinisciItemInModifica()
        bModifica = True
    End Sub

    Private Sub Zoom_Plus(sender As Object, e As EventArgs)
        picFoto.ZoomProperties.ZoomIn()
    End Sub

    Private Sub Zoom_Minus(sender As Object, e As EventArgs)
        picFoto.ZoomProperties.ZoomOut()
    End Sub

    Private Sub Zoom_Plus2(sender As Object, e As EventArgs)
        picFoto2.ZoomProperties.ZoomIn()
    End Sub

    Private Sub Zoom_Minus2(sender As Object, e As EventArgs)
        picFoto2.ZoomProperties.ZoomOut()
    End Sub

    ' Tipo di ricerca, testo e pulsante della ricerca su Open Library di un campo.
    Private Class class_OpenLibrary
        ''' <summary>
        ''' The owning form is kept so the click handler can run its private search.
        ''' </summary>
        Private ReadOnly FormChiamante As Gestione
        Public cmbFindInternet As MyComboBox
        Public txtFindInternet As MyTextBox
        ''' <summary>
        ''' These controls are assigned from outside; the button must reference the text box whose
        ''' Tag is the search-type combo.
        ''' </summary>
        Public btnFindInternet As MyButton

        Public Sub New(ByVal chiamante As Gestione)
            FormChiamante = chiamante
        End Sub

        ' Cambiando il tipo di ricerca il testo cercato non vale più.
        Public Sub cmbFindInternet_SelectedIndexChanged(sender As Object, e As EventArgs)
            txtFindInternet.Text = String.Empty
        End Sub

        Public Sub btnFindInternet_Click(sender As Object, e As EventArgs)
            FormChiamante.SearchBookFrom_OpenLibrary(btnFindInternet)
        End Sub
    End Class

    Public Delegate Sub ImageChangeEventHandler(ItemID As Integer, FileName As String, ImageID As Integer)
    Public Delegate Sub ItemSaveEventHandler(ItemID As Integer)

End Class
