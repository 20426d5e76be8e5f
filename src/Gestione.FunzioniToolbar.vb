' Carries out the archive-management toolbar command named by a code string: help, flag display,
' new, clone, save, undo, delete and export. Records live both in the in-memory table
' GestioneArchivi.dtGestioneGlobale and in partition tables of GestioneArchivi.Gestione_List, each
' keyed by Ceiling(Codice / RecordMAX) and written on its own through SaveTable. Values typed into
' editable combo boxes and into grid combo columns are kept in GestioneArchivi.Valori_List, and
' each record's grid rows sit in their own XML file, so save and delete update those lists and
' files along with the record. An empty txtCodice marks the form as holding an unsaved record,
' which is how NUOVO and CLONA make the next SALVA insert rather than update.
Imports System.Collections.Specialized
Imports CollezioniStrutture

Imports ConfigurazioniSoftware
Imports CollezioniGestione.GestioneArchivi
Imports FunzioniComuni.Costanti
Imports FunzioniComuni
Imports CollezioniConfigurazioneGrafica
Imports FunzioniComuni.FunzioniStringhe

Imports Configurazioni
Imports FunzioniComuni.GestioneProprieta
Imports FunzioniComuni.GestioneValute

Imports C1.Win.C1TrueDBGrid
Imports FunzioniComuni.FunzioniFiles
Imports Telerik.WinControls.UI
Imports Telerik.WinControls


Partial Public Class Gestione
    Inherits Configurazioni.MyUserControl

    ''' <summary>
    ''' Codes that match no Case below do nothing.
    ''' </summary>
    Public Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione

            Case "HELP" 'Help
                ' Any language setting other than ITALIANO opens the English help topic.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Gestione Archivio")
                Else
                    ConfigurazioniSoftware.Help_Avvia("File Management")
                End If

            Case "SHOW" 'Visualizza immagine Flag
                CheckHasNoDigit(True)

            Case "HIDE" 'Nasconde immagine Flag
                CheckHasNoDigit(False)

            Case "NUOVO" 'Nuovo Entry
                ' The discard prompt is skipped when IsFirstArticolo is set or when nothing was
                ' edited, as judged by bModifica or HasValueChanged. No is the default button, so
                ' pressing Enter keeps the pending edits and leaves the Sub.
                If Not IsFirstArticolo Then
                    If bModifica OrElse HasValueChanged() Then
                        Dim dr As DialogResult = MessageBox.Show(String.Format("{0}{1}{2}", ConfigurazioniSoftware.DescrizioniInLingua(107), Environment.NewLine, ConfigurazioniSoftware.DescrizioniInLingua(108)), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                        If dr = System.Windows.Forms.DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                End If
                Me.Cursor = Cursors.WaitCursor
                ' Clearing txtCodice along with every other field puts the form in insert mode:
                ' the next SALVA takes the empty-code branch and assigns CodiceLibero.
                ConfigurazioniSoftware.AzzeraForm(Me)
                Me.txtCodice.Text = String.Empty
                Me.txtFoto.Text = String.Empty
                ' An empty Tag on a photo box means "photo unchanged" to SALVA, so saving a fresh
                ' form neither copies nor deletes photo files.
                Me.txtFoto.Tag = String.Empty
                Me.picFoto.Image = Nothing
                Me.txtFoto2.Text = String.Empty
                Me.txtFoto2.Tag = String.Empty
                Me.picFoto2.Image = Nothing
                ' dtFoto is emptied before AggiornaGrid runs, so the refresh sees no photo rows
                ' from the previous record.
                GestioneArchivi.dtFoto.Rows.Clear()
                AggiornaGrid()
                SetTag()
                If Not FirstObj Is Nothing Then
                    FirstObj.Focus()
                End If
                ' Reset last, so that bModifica alone will not raise the discard prompt on the
                ' next NUOVO or CLONA.
                bModifica = False
                Me.Cursor = Cursors.Default
            Case "CLONA" 'Clona
                If Not IsFirstArticolo Then
                    If bModifica OrElse HasValueChanged() Then
                        Dim dr As DialogResult = MessageBox.Show(String.Format("{0}{1}{2}", ConfigurazioniSoftware.DescrizioniInLingua(107), Environment.NewLine, ConfigurazioniSoftware.DescrizioniInLingua(108)), ConfigurazioniSoftware.DescrizioniInLingua(109), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                        If dr = System.Windows.Forms.DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                End If
                ' Unlike NUOVO, AzzeraForm is not called, so every field keeps the current
                ' record's values and only the code and both photos are cleared. Saving then takes
                ' the insert branch and stores the copy under a new CodiceLibero without photos.
                ' The grid rows stay as well, and because no XML file exists yet for the new code,
                ' the save only adds usage counts for their values.
                Me.Cursor = Cursors.WaitCursor
                Me.txtCodice.Text = String.Empty
                Me.picFoto.Image = Nothing
                Me.txtFoto.Text = String.Empty
                Me.txtFoto.Tag = String.Empty
                Me.txtFoto2.Text = String.Empty
                Me.txtFoto2.Tag = String.Empty
                Me.picFoto2.Image = Nothing
                GestioneArchivi.dtFoto.Rows.Clear()
                If Not FirstObj Is Nothing Then
                    FirstObj.Focus()
                End If
                bModifica = False
                Me.Cursor = Cursors.Default
            Case "SALVA" 'Salva quanto effettuato nel record
                ' Uniqueness checks run only when the global table already has rows; an empty
                ' archive has nothing to clash with.
                If GestioneArchivi.dtGestioneGlobale.Rows.Count > 0 Then
                    Dim FieldName As String = String.Empty
                    Dim Valore As String = String.Empty
                    Dim CampoOK As Boolean = True
                    ' Each control in ControlsToBeUnique must be non-empty, and its trimmed text
                    ' must not appear in the same column of another record. The first failure
                    ' shows a message and leaves the Sub before IsSaving or the wait cursor are
                    ' set, so there is no state to restore.
                    For Each objCtrl As System.Windows.Forms.Control In ControlsToBeUnique
                        If TypeOf objCtrl Is MyTextBox Then
                            Dim tmpObj As MyTextBox = objCtrl
                            FieldName = tmpObj.DataField
                            ' An empty unique field is rejected. The control gets focus, and the
                            ' message below names the field through collTitoli(FieldName).
                            If tmpObj.Text.Trim.Length = 0 Then
                                tmpObj.Focus()
                                CampoOK = False
                            Else
                                Valore = tmpObj.Text.Trim
                            End If
                        ElseIf TypeOf objCtrl Is MyNumericBox Then
                            Dim tmpObj As MyNumericBox = objCtrl
                            FieldName = tmpObj.DataField
                            If tmpObj.Text.Trim.Length = 0 Then
                                tmpObj.Focus()
                                CampoOK = False
                            Else
                                Valore = tmpObj.Text.Trim
                            End If
                        ElseIf TypeOf objCtrl Is MyComboBox Then
                            Dim tmpObj As MyComboBox = objCtrl
                            FieldName = tmpObj.DataField
                            If tmpObj.Text.Trim.Length = 0 Then
                                objCtrl.Focus()
                                CampoOK = False
                            Else
                                Valore = tmpObj.Text.Trim
                            End If
                        End If

                        If Not CampoOK Then
                            MessageBox.Show(String.Format("'{0}' {1}", collTitoli(FieldName), ConfigurazioniSoftware.DescrizioniInLingua(177)), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        Else
                            Dim dvGestione As DataView
                            ' For a new record (empty code), any row with the same value is a
                            ' duplicate. For an existing record, its own Codice is left out of the
                            ' filter, so saving it unchanged does not count as a clash. Single
                            ' quotes are doubled to keep the RowFilter literal intact; for
                            ' example, O'Neil becomes O''Neil.
                            If txtCodice.Text.Trim.Length = 0 Then
                                dvGestione = New DataView(GestioneArchivi.dtGestioneGlobale, String.Format("{0} = '{1}'", FieldName, Valore.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                            Else
                                dvGestione = New DataView(GestioneArchivi.dtGestioneGlobale, String.Format("Codice <> {0} AND {1} = '{2}'", txtCodice.Text.Trim, FieldName, Valore.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                            End If

                            If dvGestione.Count > 0 Then
                                dvGestione.Dispose()
                                MessageBox.Show(String.Format("'{0}' {1}", collTitoli(FieldName), ConfigurazioniSoftware.DescrizioniInLingua(178)), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Exit Sub
                            Else
                                dvGestione.Dispose()
                            End If
                        End If
                    Next
                End If

                ' IsSaving stays True through the partition write, the lists, the grid files, the
                ' photos and the GetData reload.
                Me.Cursor = Cursors.WaitCursor
                GestioneArchivi.IsSaving = True
                Dim dtTemp As New DataTable
                Dim Chiave As Integer
                Dim primoRecord As Boolean
                If txtCodice.Text.Trim.Length = 0 Then 'sto inserendo un nuovo record
                    ' The partition key groups codes into blocks of RecordMAX. With a RecordMAX of
                    ' 1000, codes 1 to 1000 give key 1, and code 2500 gives Ceiling(2.5) = 3. A
                    ' missing partition is built from the form layout by CreateTable, with Codice
                    ' as primary key, which the Rows.Find calls below rely on.
                    Chiave = CInt(Math.Ceiling(CodiceLibero / ConfigurazioniSoftware.RecordMAX))
                    primoRecord = True
                    If Not GestioneArchivi.Gestione_List.ContainsKey(Chiave) Then
                        GestioneArchivi.Gestione_List.Add(Chiave, ConfigurazioniSoftware.CreateTable(Me))
                        Dim pk(0) As DataColumn
                        pk(0) = GestioneArchivi.Gestione_List(Chiave).Columns("Codice")
                        GestioneArchivi.Gestione_List(Chiave).PrimaryKey = pk
                    End If

                    ' The new code is shown before the row is built, so later steps that read
                    ' txtCodice, such as the partition lookup and the grid file names, use it.
                    txtCodice.Text = CodiceLibero.ToString

                    ' When the archive is empty, the global table takes its schema from the
                    ' partition. When GestioneFoto is set, it also gets in-memory Image columns
                    ' Foto_Image and Foto_Image2, which the column loops below never copy into
                    ' partitions.
                    If GestioneArchivi.dtGestioneGlobale.Rows.Count = 0 Then
                        GestioneArchivi.dtGestioneGlobale = GestioneArchivi.Gestione_List(Chiave).Clone
                        If GestioneFoto AndAlso Not GestioneArchivi.dtGestioneGlobale.Columns.Contains("Foto_Image") Then
                            GestioneArchivi.dtGestioneGlobale.Columns.Add("Foto_Image", GetType(Image))
                        End If
                        If GestioneFoto AndAlso Not GestioneArchivi.dtGestioneGlobale.Columns.Contains("Foto_Image2") Then
                            GestioneArchivi.dtGestioneGlobale.Columns.Add("Foto_Image2", GetType(Image))
                        End If
                    End If

                    ' The new row enters the global table with only Codice set, before
                    ' SalvataggioDati is called with it.
                    rowCatalogo = GestioneArchivi.dtGestioneGlobale.NewRow
                    rowCatalogo.Item("Codice") = CodiceLibero

                    GestioneArchivi.dtGestioneGlobale.Rows.Add(rowCatalogo)

                    ' CodiceLibero advances only here. The number stays used even when
                    ' SalvataggioDati later returns False, because the row and txtCodice already
                    ' carry it.
                    CodiceLibero += 1
                Else
                    ' On the edit path, dtTemp holds a copy of rowCatalogo taken before
                    ' SalvataggioDati runs; the combo-list clean-up below compares against this
                    ' copy. For a new record it stays empty.
                    dtTemp = GestioneArchivi.dtGestioneGlobale.Clone
                    dtTemp.ImportRow(rowCatalogo)
                End If

                ' Brings the row's own table up to the global table's columns by name and type,
                ' skipping the two image columns, so every field the form knows can be written
                ' into the row.
                For Each column As DataColumn In GestioneArchivi.dtGestioneGlobale.Columns
                    With rowCatalogo.Table.Columns
                        If Not .Contains(column.ColumnName) Then
                            Select Case column.ColumnName.ToLower
                                Case "foto_image", "foto_image2"
                                    'saltali, non fanno parte della struttura della tabella
                                Case Else
                                    .Add(column.ToString, column.DataType)
                            End Select

                        End If
                    End With
                Next
                ' IsGood is added to the global table only after the first column loop, but it is
                ' not in the skip lists, so the second loop below copies it into the partition.
                If Not GestioneArchivi.dtGestioneGlobale.Columns.Contains("IsGood") Then
                    GestioneArchivi.dtGestioneGlobale.Columns.Add("IsGood", GetType(System.Boolean))
                End If


                ' Everything below happens only when SalvataggioDati returns True: the partition
                ' write, the combo and grid lists, the grid files, the events and the photo files.
                If ConfigurazioniSoftware.SalvataggioDati(Me, rowCatalogo) Then
                    ' Recomputed from txtCodice because Chiave was never set on the edit path. For
                    ' a new record it gives the same key as above.
                    Chiave = CInt(Math.Ceiling(Integer.Parse(txtCodice.Text) / ConfigurazioniSoftware.RecordMAX))

                    ' A partition may lack columns the global table has, so each missing one
                    ' except the image columns is added before values are copied by name.
                    For Each column As DataColumn In GestioneArchivi.dtGestioneGlobale.Columns
                        With GestioneArchivi.Gestione_List(Chiave).Columns
                            If Not .Contains(column.ColumnName) Then
                                Select Case column.ColumnName.ToLower
                                    Case "foto_image", "foto_image2"
                                        'saltali, non fanno parte della struttura della tabella
                                    Case Else
                                        .Add(column.ToString, column.DataType)
                                End Select
                            End If
                        End With
                    Next

                    ' Rows.Find works on the partition's Codice primary key, with the code text
                    ' converted to Double for the lookup.
                    Dim TargetRow As DataRow = GestioneArchivi.Gestione_List(Chiave).Rows.Find(Convert.ToDouble(txtCodice.Text))
                    ' Only the edit path gets here. The code is looked for in every partition; the
                    ' first one holding it loses the row and is saved at once. The branch below
                    ' then adds the row to the Chiave partition.
                    If Not primoRecord AndAlso TargetRow Is Nothing Then    'sono passato nel caso di un clone di un articolo
                        'cerco questo record nella chiave corrente e in tutte le altre
                        'se lo trovo in un'altra chiave lo elimino
                        For Each i As Integer In GestioneArchivi.Gestione_List.Keys
                            Dim targetRowDel As DataRow = GestioneArchivi.Gestione_List(i).Rows.Find(Convert.ToDouble(txtCodice.Text))
                            If Not targetRowDel Is Nothing Then
                                GestioneArchivi.Gestione_List(i).Rows.Remove(targetRowDel)
                                GestioneArchivi.SaveTable(NomeArchivio, GestioneArchivi.Gestione_List(i))
                                Exit For
                            End If
                        Next
                    End If

                    ' Values are copied by column name. Columns that exist only in the row's
                    ' table, such as the image columns, are dropped, and on a new row the
                    ' partition-only columns keep their defaults.
                    If TargetRow Is Nothing Then
                        Dim cRow As DataRow = GestioneArchivi.Gestione_List(Chiave).NewRow
                        For y As Integer = 0 To rowCatalogo.Table.Columns.Count - 1
                            If cRow.Table.Columns.Contains(rowCatalogo.Table.Columns(y).ColumnName) Then
                                cRow(rowCatalogo.Table.Columns(y).ColumnName) = rowCatalogo(y)
                            End If
                        Next
                        GestioneArchivi.Gestione_List(Chiave).Rows.Add(cRow)
                    Else
                        For i As Integer = 0 To rowCatalogo.Table.Columns.Count - 1
                            If TargetRow.Table.Columns.Contains(rowCatalogo.Table.Columns(i).ColumnName) Then
                                TargetRow(rowCatalogo.Table.Columns(i).ColumnName) = rowCatalogo(i)
                            End If
                        Next
                    End If

                    ' Only the Chiave partition is written here; another partition is written
                    ' above only when a row was moved out of it.
                    GestioneArchivi.SaveTable(NomeArchivio, GestioneArchivi.Gestione_List(Chiave))

                    ' Editable combo values are listed in Valori_List under the DataField number,
                    ' with its first character and leading zeros removed; for example, DataField
                    ' C05 gives key "5". DropDownList combos and empty texts are skipped.
                    For Each cmbTemp As MyComboBox In Me.cmbCampi_Collection
                        Dim valore As String = cmbTemp.Text.Trim
                        If cmbTemp.DropDownStyle <> RadDropDownStyle.DropDownList AndAlso valore.Length > 0 Then
                            If Not cmbTemp.DataField Is Nothing AndAlso cmbTemp.DataField.Length > 0 Then
                                Dim campo As Int16 = Convert.ToInt16(cmbTemp.DataField.Substring(1))
                                If Not GestioneArchivi.Valori_List.ContainsKey(campo.ToString) Then
                                    Dim dtTmp As New DataTable
                                    dtTmp.Columns.Add("Valore", GetType(String))
                                    GestioneArchivi.Valori_List.Add(campo.ToString, dtTmp)
                                End If
                                Dim dvTmp As New DataView(GestioneArchivi.Valori_List(campo.ToString), String.Format("Valore = '{0}'", valore.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                ' A value not yet listed is appended and the list is saved. The
                                ' combo is then bound to a copy of the list rather than to the
                                ' shared table.
                                If dvTmp.Count = 0 Then
                                    GestioneArchivi.Valori_List(campo.ToString).Rows.Add(New Object() {valore})
                                    GestioneArchivi.SaveValoriTable(NomeArchivio, campo.ToString)
                                    cmbTemp.DataSource = GestioneArchivi.Valori_List(campo.ToString).Copy
                                End If

                                ' This runs only on the edit path, where dtTemp holds the pre-save
                                ' copy. It applies when the old value was non-empty and differs
                                ' from the new one, ignoring case and outer spaces. If no row of
                                ' the global table still holds the old value, that value is
                                ' removed from the list, so the combo keeps offering only values
                                ' in use.
                                If dtTemp.Rows.Count > 0 AndAlso dtTemp.Rows(0).Item(cmbTemp.DataField).ToString.Trim.Length > 0 AndAlso dtTemp.Rows(0).Item(cmbTemp.DataField).ToString.Trim.ToLower <> cmbTemp.Text.Trim.ToLower Then
                                    Dim OldValue As New DataView(GestioneArchivi.dtGestioneGlobale, String.Format("{0} = '{1}'", cmbTemp.DataField, dtTemp.Rows(0).Item(cmbTemp.DataField).ToString.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                    If OldValue.Count = 0 Then
                                        'devo eliminare il precedente valore selezionato
                                        Dim dvelimina As New DataView(GestioneArchivi.Valori_List(campo.ToString), String.Format("Valore = '{0}'", dtTemp.Rows(0).Item(cmbTemp.DataField).ToString.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                        GestioneArchivi.Valori_List(campo.ToString).Rows.Remove(dvelimina(0).Row)
                                        GestioneArchivi.SaveValoriTable(NomeArchivio, campo.ToString)
                                        cmbTemp.DataSource = GestioneArchivi.Valori_List(campo.ToString).Copy
                                    End If
                                End If

                            End If
                        End If
                    Next

                    'qui devo gestire i grids
                    For i As Integer = 1 To nGrid
                        ' Grids are numbered 1 to nGrid. UpdateData commits any cell still being
                        ' edited, and AcceptChanges marks the rows unchanged before they are
                        ' counted and written.
                        gridCampi(i).UpdateData()
                        dtGridCampi(i).AcceptChanges()

                        'Qui leggo le tabelle ed il Grid associato, sistemandolo a seconda della class
                        Dim campo As Integer = Integer.Parse(gridCampi(i).Tag.ToString.Substring(1))
                        ' Each record's grid rows live in their own XML file, named from the
                        ' grid's field number and the record code. For example, a grid tagged G3
                        ' on record 42 uses Tabelle\T03_C42.xml under the archive folder. The file
                        ' read here is the state from the previous save.
                        Dim filterFile As String = String.Format("{0}{1}\Tabelle\T{2}_C{3}.xml", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, campo.ToString.PadLeft(2, "0"c), txtCodice.Text.Trim)

                        Dim dsTemp As New DataSet
                        Dim dtTemp2 As New DataTable

                        ' With no file yet, as after a clone or on a record's first save, dtTemp2
                        ' stays empty and no counts are decremented.
                        If FunzioniFiles.File.TestaEsistenza(filterFile) Then
                            dsTemp.ReadXml(filterFile)
                            dtTemp2 = dsTemp.Tables(0)
                        End If

                        ' Only SortedComboBox columns keep a shared value list. Its key joins the
                        ' column Tag and the DataField minus its first character with an @,
                        ' keeping the digits as written.
                        For Each column As C1DataColumn In gridCampi(i).Columns
                            If column.ValueItems.Presentation = PresentationEnum.SortedComboBox Then
                                Dim tmp As String = String.Format("{0}@{1}", column.Tag, column.DataField.Substring(1, column.DataField.Length - 1))
                                Dim nmCampo As String = column.DataField
                                ' Usage counts are rebuilt in two passes. First, each value in the
                                ' old file is decremented, and rows at 1 or less are removed. Then
                                ' each value now in the grid is incremented, with missing values
                                ' created at 0 first. A value counted 2 that appears once before
                                ' and once after goes 2, then 1, then 2; one present only before
                                ' goes from 2 to 1; one counted 1 and still present is removed and
                                ' then re-added at 1.
                                If GestioneArchivi.Valori_List.ContainsKey(tmp) Then              'la variable contiene l'elenco dei valori possibili, aggiornali
                                    For Each drTemp As DataRow In dtTemp2.Rows
                                        If Not drTemp(nmCampo) Is DBNull.Value AndAlso drTemp(nmCampo).ToString.Length > 0 Then
                                            Dim dvTmp As New DataView(GestioneArchivi.Valori_List(tmp), String.Format("Valore = '{0}'", drTemp(nmCampo).ToString.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                            If dvTmp.Count > 0 Then
                                                If CInt(dvTmp(0).Row.Item("Utilizzi")) <= 1 Then
                                                    ' The row leaves the list, so a value added back
                                                    ' later gets a new row.
                                                    GestioneArchivi.Valori_List(tmp).Rows.Remove(dvTmp(0).Row)
                                                Else
                                                    dvTmp(0).Row.Item("Utilizzi") = CInt(dvTmp(0).Row.Item("Utilizzi")) - 1
                                                End If
                                            End If
                                        End If
                                    Next
                                Else          'la variabile non contiene ancora un elenco valori
                                    ' A list seen for the first time starts empty, with Valore and
                                    ' Utilizzi columns, and the decrement pass is skipped.
                                    GestioneArchivi.Valori_List.Add(tmp, New DataTable)
                                    GestioneArchivi.Valori_List(tmp).Columns.Add("Valore", GetType(String))
                                    GestioneArchivi.Valori_List(tmp).Columns.Add("Utilizzi", GetType(Integer))
                                End If                                          'la variabile non contiene ancora un elenco valori

                                For Each drTemp As DataRow In dtGridCampi(i).Rows
                                    If Not drTemp(nmCampo) Is DBNull.Value AndAlso drTemp(nmCampo).ToString.Length > 0 Then
                                        Dim dvTmp As New DataView(GestioneArchivi.Valori_List(tmp), String.Format("Valore = '{0}'", drTemp(nmCampo).ToString.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                        Dim newRow As DataRow
                                        If dvTmp.Count = 0 Then
                                            ' Adding an empty object array creates a row with
                                            ' default values, which are then filled in. Utilizzi
                                            ' starts at 0 so the shared increment below brings it
                                            ' to 1.
                                            newRow = GestioneArchivi.Valori_List(tmp).Rows.Add(New Object() {})
                                            newRow("Valore") = drTemp(nmCampo).ToString.Trim
                                            newRow("Utilizzi") = 0
                                        Else
                                            newRow = dvTmp(0).Row
                                        End If
                                        newRow("Utilizzi") = CInt(newRow("Utilizzi")) + 1
                                    End If
                                Next

                                ' The column's drop-down is refilled from the updated list and the
                                ' list is saved, so the choices match what is stored. Presentation
                                ' is set again after the refill.
                                column.ValueItems.Values.Clear()
                                For Each drNew As DataRow In GestioneArchivi.Valori_List(tmp).Rows
                                    Dim ValItem As New ValueItem
                                    ValItem.Value = drNew("Valore").ToString
                                    ValItem.DisplayValue = drNew("Valore").ToString
                                    column.ValueItems.Values.Add(ValItem)
                                Next
                                column.ValueItems.Presentation = PresentationEnum.SortedComboBox
                                GestioneArchivi.SaveValoriTable(NomeArchivio, tmp)
                            End If

                        Next

                        dsTemp.Dispose()
                        dtTemp2.Dispose()

                        ' The old file is always deleted, and a new one is written only when the
                        ' grid has rows, so an emptied grid leaves no file. WriteSchema stores the
                        ' column types, so the next ReadXml gets typed columns back.
                        FunzioniFiles.File.Delete(filterFile)
                        If dtGridCampi(i).Rows.Count > 0 Then
                            dsGridCampi(i).WriteXml(filterFile, XmlWriteMode.WriteSchema)
                        End If

                    Next


                    ' bLastModifica is set after both SALVA and ELIMINA, and bModifica is cleared
                    ' because the form now matches what was stored.
                    bLastModifica = True
                    bModifica = False

                    'qui dobbiamo aggiornare globale.dbf con le info delle foto (num e descrizione) per impostare i messaggi se ci sono delle foto associate
                    GestioneArchivi.FotoSaveTable(NomeArchivio, txtCodice.Text)

                    ' ItemSave hands the record's Codice to the handler. It is raised before the
                    ' photo files below are copied or deleted.
                    RaiseEvent ItemSave(rowCatalogo.Item("Codice")) 'Evento che raise nel Form Chiamante per avvisare che ha salvato...(Campo Codice da ritornare)

                    ' Each photo box's Tag holds its pending change. An empty Tag means unchanged,
                    ' #DELETE# means removal, and anything else is a file name under
                    ' PercorsoFilesTemp, which is copied into the archive's Foto folder under the
                    ' name shown in the text box.
                    If CatalogoSelezionato.HasFoto Then
                        'gestione delle foto
                        Dim fotoPath As String = String.Concat(ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, "\Foto\")
                        Dim fotoTemp As String = String.Format("{0}{1}", fotoPath, txtFoto.Text)
                        If txtFoto.Tag.ToString.Length > 0 Then          'se vuoto significa che non è stata modificata e deve rimanere così com'è
                            'se è stata modificata occorre rimuovere i file eventualmente precedenti
                            If Not rowCatalogo.Item("Foto") Is DBNull.Value AndAlso rowCatalogo.Item("Foto").ToString.Length > 0 Then     'occorre vedere se i files precedenti sono presenti
                                ' The previous file is deleted from Foto, and its Foto_Ricerca
                                ' copy is looked up with apostrophes stripped from the name.
                                GestioneFiles.File.Delete(String.Format("{0}{1}", fotoPath, rowCatalogo.Item("Foto")))
                                GestioneFiles.File.Delete(String.Format("{0}{1}\Foto_Ricerca\{2}", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, rowCatalogo.Item("Foto").ToString.Replace("'", "")))
                            End If
                            If txtFoto.Tag.ToString <> "#DELETE#" Then
                                FunzioniFiles.Directory.Create(fotoPath)
                                ' A file that already has the target name is kept as it is,
                                ' because IO.File.Copy without the overwrite flag would throw. The
                                ' loop after it repeats until the file is visible.
                                If Not IO.File.Exists(fotoTemp) Then
                                    IO.File.Copy(String.Format("{0}{1}", ConfigurazioniSoftware.PercorsoFilesTemp, txtFoto.Tag), fotoTemp)
                                End If
                                Do While Not IO.File.Exists(fotoTemp)
                                Loop
                            Else
                                ' An empty path tells ImageChange handlers that the photo was
                                ' removed.
                                fotoTemp = String.Empty
                            End If
                            txtFoto.Tag = String.Empty 'se salvo è ovvio che l'ultima foto cambiata/cancellata possa rimanere così com'è sul database
                            RaiseEvent ImageChange(rowCatalogo.Item("Codice"), fotoTemp, 1) 'raise evento per la prima foto
                        End If

                        ' The second photo follows the same rules with Foto2, txtFoto2 and index
                        ' 2. fotoTemp is rebuilt because the first block may have emptied it.
                        fotoTemp = String.Format("{0}{1}", fotoPath, txtFoto2.Text)
                        If txtFoto2.Tag.ToString.Length > 0 Then          'se vuoto significa che non è stata modificata e deve rimanere così com'è
                            'se è stata modificata occorre rimuovere i file eventualmente precedenti
                            If Not rowCatalogo.Item("Foto2") Is DBNull.Value AndAlso rowCatalogo.Item("Foto2").ToString.Length > 0 Then        'occorre vedere se i files precedenti sono presenti
                                GestioneFiles.File.Delete(String.Format("{0}{1}", fotoPath, rowCatalogo.Item("Foto2")))
                                GestioneFiles.File.Delete(String.Format("{0}{1}\Foto_Ricerca\{2}", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, rowCatalogo.Item("Foto2").ToString.Replace("'", "")))
                            End If
                            If txtFoto2.Tag.ToString <> "#DELETE#" Then
                                FunzioniFiles.Directory.Create(fotoPath)
                                If Not IO.File.Exists(fotoTemp) Then
                                    IO.File.Copy(String.Format("{0}{1}", ConfigurazioniSoftware.PercorsoFilesTemp, txtFoto2.Tag), fotoTemp)
                                End If
                                Do While Not IO.File.Exists(fotoTemp)
                                Loop
                            Else
                                fotoTemp = String.Empty
                            End If
                            txtFoto2.Tag = String.Empty 'se salvo è ovvio che l'ultima foto cambiata/cancellata possa rimanere così com'è sul database
                            RaiseEvent ImageChange(rowCatalogo.Item("Codice"), fotoTemp, 2) 'raise evento per la seconda foto
                        End If
                    End If
                    bModifica = False
                    'qui devo rendere visibili i controlli
                    For Each cmbCampo As MyComboBox In cmbCampi_Collection
                        cmbCampo.Visible = False
                    Next
                    For Each chkCampo As MyCheckBox In chkCampi_Collection
                        chkCampo.Visible = False
                    Next
                    For Each txtDate As MyDateBox In txtDateCampi_Collection
                        txtDate.Visible = False
                    Next

                    For Each cmbCampo As MyComboBox In cmbCampi_Collection
                        cmbCampo.Visible = True
                    Next
                    For Each chkCampo As MyCheckBox In chkCampi_Collection
                        chkCampo.Visible = True
                    Next
                    For Each txtDate As MyDateBox In txtDateCampi_Collection
                        txtDate.Visible = True
                    Next

                    bModifica = False

                    ' Reloads the saved row into the form with False as the second argument;
                    ' ABBANDONA calls the same method with True.
                    GetData(rowCatalogo, False)      'Ricarico ciò che ho salvato

                End If
                ' Cleared whatever SalvataggioDati returned. Only the validation exits above leave
                ' earlier, and they run before IsSaving is set.
                GestioneArchivi.IsSaving = False

                ' The confirmation is shown whenever validation passed, whatever SalvataggioDati
                ' returned.
                If ConfigurazioniSoftware.CurrentOptions.ShowMessageOnSave Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(195), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Me.Cursor = Cursors.Default
            Case "ABBANDONA" 'Riporta il campo al valore precedente prima della modifica
                Me.Cursor = Cursors.WaitCursor
                ' Reloads rowCatalogo into the form to drop unsaved edits; this case itself writes
                ' no table or file.
                GetData(rowCatalogo, True)
                bModifica = False
                Me.Cursor = Cursors.Default

            Case "ELIMINA" 'Eliminazione Record
                ' Nothing happens for an unsaved record (empty code) or when the user answers No,
                ' which is the default button.
                If txtCodice.Text.Trim <> String.Empty AndAlso MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(115), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
                    Me.Cursor = Cursors.WaitCursor
                    ' Uses the same partition rule as SALVA: the row is found by Codice in
                    ' partition Ceiling(code / RecordMAX), removed, and that partition is saved at
                    ' once.
                    Dim Chiave As Integer = CInt(Math.Ceiling(Integer.Parse(txtCodice.Text) / ConfigurazioniSoftware.RecordMAX))
                    Dim rowSearch As DataRow
                    rowSearch = GestioneArchivi.Gestione_List(Chiave).Rows.Find(Convert.ToDouble(txtCodice.Text))
                    GestioneArchivi.Gestione_List(Chiave).Rows.Remove(rowSearch)
                    GestioneArchivi.SaveTable(NomeArchivio, GestioneArchivi.Gestione_List(Chiave))
                    ' The row leaves the global table before the combo clean-up, so the count
                    ' below no longer sees this record. A value held only by the deleted record
                    ' then gives an empty view and is removed from its list.
                    GestioneArchivi.dtGestioneGlobale.Rows.Remove(rowCatalogo)
                    For Each cmbTemp As MyComboBox In Me.cmbCampi_Collection
                        If cmbTemp.DropDownStyle <> RadDropDownStyle.DropDownList AndAlso cmbTemp.Text.Trim.Length > 0 Then
                            If Not cmbTemp.DataField Is Nothing AndAlso cmbTemp.DataField.Length > 0 Then
                                Dim campo As Int16 = Convert.ToInt16(cmbTemp.DataField.Substring(1))
                                ' SelectedValue is used here rather than Text. Apostrophes are
                                ' doubled once, and the escaped string serves both filters.
                                Dim valore As String = cmbTemp.SelectedValue.ToString.Trim.Replace("'", "''")
                                Dim dvTmp As New DataView(GestioneArchivi.dtGestioneGlobale, String.Format("{0} = '{1}'", cmbTemp.DataField, valore), String.Empty, DataViewRowState.CurrentRows)
                                If dvTmp.Count = 0 Then 'sono sicuro che nessun altro articolo ha quel valore, devo cancellarlo!
                                    Dim dvValori As New DataView(GestioneArchivi.Valori_List(campo.ToString), String.Format("Valore = '{0}'", valore), String.Empty, DataViewRowState.CurrentRows)
                                    If dvValori.Count > 0 Then
                                        GestioneArchivi.Valori_List(campo.ToString).Rows.Remove(dvValori(0).Row)
                                        GestioneArchivi.SaveValoriTable(NomeArchivio, campo.ToString)      'salvo la tabella aggiornata
                                    End If
                                End If
                            End If
                        End If
                    Next
                    'qui devo gestire i grids e cancellare i rispettivi files
                    For i As Integer = 1 To nGrid
                        ' Grid values are only taken back, through the decrement pass over the
                        ' record's saved file. There is no increment pass because the record is
                        ' gone, and the file itself is deleted at the end.
                        gridCampi(i).UpdateData()
                        dtGridCampi(i).AcceptChanges()
                        'Qui leggo le tabelle ed il Grid associato, sistemandolo a seconda della class
                        Dim campo As Integer = Integer.Parse(gridCampi(i).Tag.ToString.Substring(1))
                        Dim filterFile As String = String.Format("{0}{1}\Tabelle\T{2}_C{3}.xml", ConfigurazioniSoftware.PercorsoFilesDB, NomeArchivio, campo.ToString.PadLeft(2, "0"c), txtCodice.Text.Trim)

                        Dim dsTemp As New DataSet
                        Dim dtTemp As New DataTable

                        If FunzioniFiles.File.TestaEsistenza(filterFile) Then
                            dsTemp.ReadXml(filterFile)
                            dtTemp = dsTemp.Tables(0)
                        End If

                        For Each column As C1DataColumn In gridCampi(i).Columns
                            If column.ValueItems.Presentation = PresentationEnum.SortedComboBox Then
                                Dim tmp As String = String.Format("{0}@{1}", column.Tag, column.DataField.Substring(1, column.DataField.Length - 1))
                                Dim nmCampo As String = column.DataField
                                If GestioneArchivi.Valori_List.ContainsKey(tmp) Then              'la variable contiene l'elenco dei valori possibili, aggiornali
                                    For Each drTemp As DataRow In dtTemp.Rows
                                        If Not drTemp(nmCampo) Is DBNull.Value AndAlso drTemp(nmCampo).ToString.Length > 0 Then
                                            Dim dvTmp As New DataView(GestioneArchivi.Valori_List(tmp), String.Format("Valore = '{0}'", drTemp(nmCampo).ToString.Replace("'", "''")), String.Empty, DataViewRowState.CurrentRows)
                                            If dvTmp.Count > 0 Then
                                                If CInt(dvTmp(0).Row.Item("Utilizzi")) <= 1 Then
                                                    GestioneArchivi.Valori_List(tmp).Rows.Remove(dvTmp(0).Row)
                                                Else
                                                    dvTmp(0).Row.Item("Utilizzi") = CInt(dvTmp(0).Row.Item("Utilizzi")) - 1
                                                End If
                                            End If
                                        End If
                                    Next
                                Else          'la variabile non contiene ancora un elenco valori
                                    GestioneArchivi.Valori_List.Add(tmp, New DataTable)
                                    GestioneArchivi.Valori_List(tmp).Columns.Add("Valore", GetType(String))
                                    GestioneArchivi.Valori_List(tmp).Columns.Add("Utilizzi", GetType(Integer))
                                End If                                          'la variabile non contiene ancora un elenco valori

                                column.ValueItems.Values.Clear()
                                For Each drNew As DataRow In GestioneArchivi.Valori_List(tmp).Rows
                                    Dim ValItem As New ValueItem
                                    ValItem.Value = drNew("Valore").ToString
                                    ValItem.DisplayValue = drNew("Valore").ToString
                                    column.ValueItems.Values.Add(ValItem)
                                Next
                                column.ValueItems.Presentation = PresentationEnum.SortedComboBox
                                GestioneArchivi.SaveValoriTable(NomeArchivio, tmp)
                            End If
                        Next
                        dsTemp.Dispose()
                        dtTemp.Dispose()
                        FunzioniFiles.File.Delete(filterFile)
                    Next

                    ' After this, rowCatalogo no longer refers to the removed row, and the form,
                    ' the first photo box and the photo table are cleared.
                    rowCatalogo = Nothing
                    ConfigurazioniSoftware.AzzeraForm(Me)
                    Me.picFoto.Image = Nothing
                    Me.txtFoto.Tag = String.Empty
                    GestioneArchivi.dtFoto.Rows.Clear()
                    AggiornaGrid()

                    bLastModifica = True
                    bModifica = False

                    Me.Cursor = Cursors.Default
                End If
            Case "EXCEL"

                ' Export runs only when the archive has records.
                If GestioneArchivi.dtGestioneGlobale.Rows.Count <> 0 Then
                    Try
                        Dim ColDati As New StringCollection
                        Dim ColSort As New StringCollection
                        ' The control stays hidden while the modal export dialog is open and is
                        ' shown again when it closes or when an error stops the export.
                        Me.Visible = False
                        Dim campo As Integer
                        For i As Integer = 1 To nGrid
                            campo = Integer.Parse(gridCampi(i).Tag.ToString.Substring(1))

                            ' Each sub-table is passed by its T-number name, the field number padded
                            ' to two digits as in its files, together with its sort field from
                            ' CampoOrdine.
                            ColDati.Add(String.Format("T{0}", campo.ToString.PadLeft(2, "0"c)))
                            ColSort.Add(CampoOrdine(i))
                        Next

                        ' The export dialog receives the whole global table, the field titles, the
                        ' sub-table names with their sort fields and the archive settings.
                        ' frmChiamante is the first control inside panelCampi.
                        Dim dlgDaAprire As New Ricerca.Parametri With {.MascheraDaAprire = "EXPORT", _
                                                                       .ConfigurazioniSoftware = ConfigurazioniSoftware, _
                                                                       .collTitoli = collTitoli, _
                                                                       .collTabelle = ColDati, _
                                                                       .collSort_Tabelle = ColSort, _
                                                                       .dtArticoli = GestioneArchivi.dtGestioneGlobale, _
                                                                       .CatalogoSelezionato = CatalogoSelezionato, _
                                                                       .CatalogoStruttura = CatalogoStruttura, _
                                                                       .Collezione = NomeArchivio, _
                                                                       .GestioneFoto = GestioneFoto, _
                                                                       .GestioneArchivi = GestioneArchivi, _
                                                                       .frmChiamante = Me.panelCampi.Controls(0)}
                        ' ShowDialog blocks until the dialog closes, after which the control is
                        ' made visible again.
                        dlgDaAprire.ShowDialog()

                        ColDati = Nothing
                        Me.Visible = True
                    Catch ex As Exception
                        Me.Visible = True
                        MessageBox.Show(ex.Message, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If

        End Select
    End Sub
End Class
