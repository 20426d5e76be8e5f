Imports System.Globalization
Imports System.IO

' Parte dati della configurazione: percorsi, opzioni e scambio dati tra maschere e record
Partial Public Class ConfigurazioniSoftware

    ''' <summary>
    ''' Set only in the constructor. Like the other folders, it ends with exactly one separator.
    ''' </summary>
    Friend ReadOnly Property PercorsoDati As String
    Public Property PercorsoFilesDB As String
    Public Property PercorsoFilesTemp As String
    Public Property PercorsoFilesSfondi As String
    ''' <summary>
    ''' The number of codes stored per Archivio_&lt;n&gt;.xml file, as used by Archivi.SaveTable.
    ''' </summary>
    Public Property RecordMAX As Integer = 500
    Public Property CurrentOptions As OpzioniSoftware

    ' percorso = cartella dati (Cataloghi.xml, Strutture, Lingue, Help, Opzioni.xml)
    Public Sub New(percorso As String)
        ' GetFullPath resolves a relative path against the current directory.
        PercorsoDati = CartellaConSeparatore(Path.GetFullPath(percorso))
        PercorsoFilesDB = CartellaConSeparatore(PercorsoDati & "Archivi")
        PercorsoFilesTemp = CartellaConSeparatore(PercorsoDati & "Temp")
        PercorsoFilesSfondi = CartellaConSeparatore(PercorsoDati & "Sfondi")
        CurrentOptions = New OpzioniSoftware(PercorsoDati & "Opzioni.xml")
    End Sub

    Private Shared Function CartellaConSeparatore(cartella As String) As String
        ' Creates every missing level and does nothing if the folder exists, so building this
        ' object creates the folders. All trailing separators are trimmed before one is added, so
        ' "dati\\" becomes "dati\".
        Directory.CreateDirectory(cartella)
        Return cartella.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

#Region "Scambio dati maschera - record"
    Private Shared Function DataFieldDi(c As Control) As String
        ' A control of any other type returns Nothing, so Editori treats it as a container and
        ' looks inside it.
        If TypeOf c Is MyTextBox Then Return CType(c, MyTextBox).DataField
        If TypeOf c Is MyNumericBox Then Return CType(c, MyNumericBox).DataField
        If TypeOf c Is MyDateBox Then Return CType(c, MyDateBox).DataField
        If TypeOf c Is MyComboBox Then Return CType(c, MyComboBox).DataField
        If TypeOf c Is MyCheckBox Then Return CType(c, MyCheckBox).DataField
        Return Nothing
    End Function

    ' Tutti i controlli con DataField, anche nascosti o disabilitati, in ogni livello
    Private Shared Function Editori(container As Control) As List(Of Control)
        ' A control with a DataField is not searched inside. Order follows each Controls
        ' collection, depth first.
        Dim lista As New List(Of Control)
        For Each c As Control In container.Controls
            If Not String.IsNullOrEmpty(DataFieldDi(c)) Then
                lista.Add(c)
            ElseIf c.HasChildren Then
                lista.AddRange(Editori(c))
            End If
        Next
        Return lista
    End Function

    Public Sub AzzeraForm(container As Control)
        For Each c As Control In Editori(container)
            ' The date box gets today's value but shows NoDataValue through the Custom format.
            ' SalvataggioDati reads the Custom format as "no date".
            If TypeOf c Is MyDateBox Then
                Dim d As MyDateBox = c
                d.Value = Date.Today
                d.Format = DateTimePickerFormat.Custom
                d.CustomFormat = d.NoDataValue
            ElseIf TypeOf c Is MyCheckBox Then
                CType(c, MyCheckBox).Checked = False
            ElseIf TypeOf c Is MyComboBox Then
                Dim cmb As MyComboBox = c
                cmb.SelectedIndex = -1
                cmb.Text = String.Empty
            Else
                c.Text = String.Empty
            End If
        Next
    End Sub

    Public Sub RiempiForm(container As Control, row As DataRow)
        For Each c As Control In Editori(container)
            Dim campo As String = DataFieldDi(c)
            ' Fields with no matching column are skipped, so a form can hold editors for columns
            ' the table lacks.
            If Not row.Table.Columns.Contains(campo) Then Continue For
            Dim valore As Object = row(campo)
            If TypeOf c Is MyDateBox Then
                ' le date vuote o fuori intervallo le sistema il chiamante
                If TypeOf valore Is Date AndAlso CDate(valore) >= DateTimePicker.MinimumDateTime AndAlso CDate(valore) <= DateTimePicker.MaximumDateTime Then
                    CType(c, MyDateBox).Value = CDate(valore)
                End If
            ElseIf TypeOf c Is MyCheckBox Then
                ' DBNull shows as unchecked.
                CType(c, MyCheckBox).Checked = Not IsDBNull(valore) AndAlso CBool(valore)
            ElseIf TypeOf c Is MyComboBox Then
                Dim cmb As MyComboBox = c
                If IsDBNull(valore) OrElse valore.ToString.Length = 0 Then
                    cmb.SelectedIndex = -1
                    cmb.Text = String.Empty
                ElseIf cmb.DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList Then
                    cmb.SelectedValue = valore.ToString
                Else
                    cmb.Text = valore.ToString
                End If
            Else
                ' Numeric boxes also receive their value here as text, through Text.
                c.Text = If(IsDBNull(valore), String.Empty, valore.ToString)
            End If
        Next
    End Sub

    ' Scrive nelle colonne esistenti della riga il valore di ogni controllo con DataField
    Public Function SalvataggioDati(container As Control, row As DataRow) As Boolean
        ' Always returns True. Controls whose field has no column are skipped.
        For Each c As Control In Editori(container)
            Dim campo As String = DataFieldDi(c)
            If Not row.Table.Columns.Contains(campo) Then Continue For
            Dim valore As Object
            If TypeOf c Is MyDateBox Then
                Dim d As MyDateBox = c
                ' The Custom format is the "no date" state set by AzzeraForm and becomes DBNull.
                ' Otherwise only the date part is stored.
                valore = If(d.Format = DateTimePickerFormat.Custom, DBNull.Value, CObj(d.Value.Date))
            ElseIf TypeOf c Is MyCheckBox Then
                valore = CType(c, MyCheckBox).Checked
            Else
                ' Text boxes, numeric boxes and combos all give trimmed text.
                valore = c.Text.Trim
            End If
            row(campo) = ConvertiValore(valore, row.Table.Columns(campo).DataType)
        Next
        Return True
    End Function

    ' Testo vuoto = DBNull per le colonne non testuali
    Private Shared Function ConvertiValore(valore As Object, tipo As Type) As Object
        ' DBNull passes through. String columns get the text. Empty text in any other column
        ' becomes DBNull. Anything else goes to Convert.ChangeType, which uses the current culture
        ' and throws on text it cannot parse, such as "abc" for a Double column.
        If IsDBNull(valore) Then Return valore
        If tipo Is GetType(String) Then Return valore.ToString
        If TypeOf valore Is String AndAlso CStr(valore).Length = 0 Then Return DBNull.Value
        Return Convert.ChangeType(valore, tipo)
    End Function

    ' Tabella vuota con una colonna per ogni controllo con DataField
    Public Function CreateTable(container As Control) As DataTable
        Dim dt As New DataTable("Archivio")
        ' Codice is always the first column. When two editors share a field, the first one found
        ' decides the type.
        dt.Columns.Add("Codice", GetType(Double))
        For Each c As Control In Editori(container)
            Dim campo As String = DataFieldDi(c)
            If dt.Columns.Contains(campo) Then Continue For
            If TypeOf c Is MyNumericBox Then
                dt.Columns.Add(campo, GetType(Double))
            ElseIf TypeOf c Is MyDateBox Then
                dt.Columns.Add(campo, GetType(Date))
            ElseIf TypeOf c Is MyCheckBox Then
                dt.Columns.Add(campo, GetType(Boolean))
            Else
                dt.Columns.Add(campo, GetType(String))
            End If
        Next
        Return dt
    End Function
#End Region

#Region "Filtri"
    ' esatti: colonna = valore; parziali: colonna LIKE '%valore%';
    ' gridCombo: codice campo Tabella -> testo cercato nella sottotabella del record
    Public Function GetFilters(catalogo As String, dt As DataTable, esatti As Dictionary(Of String, String), gridCombo As Dictionary(Of Integer, String), parziali As Dictionary(Of String, String)) As DataView
        ' Keys not in dt are skipped. The conditions are joined with AND, so no conditions means
        ' no filter. The view is sorted by Codice and excludes deleted rows.
        Dim condizioni As New List(Of String)
        If esatti IsNot Nothing Then
            For Each kv In esatti
                ' For example, a Double column C3 with value "5" gives "[C3] = 5".
                If dt.Columns.Contains(kv.Key) Then condizioni.Add(String.Format("[{0}] = {1}", kv.Key, Letterale(kv.Value, dt.Columns(kv.Key).DataType)))
            Next
        End If
        If parziali IsNot Nothing Then
            For Each kv In parziali
                If Not dt.Columns.Contains(kv.Key) Then Continue For
                ' Non-text columns are compared as text, so a Double column holding 12 matches the
                ' search "2".
                Dim colonna As String = If(dt.Columns(kv.Key).DataType Is GetType(String), String.Format("[{0}]", kv.Key), String.Format("Convert([{0}], 'System.String')", kv.Key))
                condizioni.Add(String.Format("{0} LIKE '%{1}%'", colonna, EscapeLike(kv.Value)))
            Next
        End If
        If gridCombo IsNot Nothing Then
            For Each kv In gridCombo
                Dim codici As New List(Of String)
                ' For each Tabella criterion, every row's sub-table file is read from disk.
                For Each r As DataRow In dt.Select()
                    ' Codes are formatted with the invariant culture so the IN list always uses a
                    ' dot decimal separator.
                    If SottotabellaContiene(catalogo, kv.Key, r("Codice").ToString, kv.Value) Then codici.Add(CDbl(r("Codice")).ToString(CultureInfo.InvariantCulture))
                Next
                ' Used when no record matched. It matches no row whose code is zero or positive.
                condizioni.Add(If(codici.Count = 0, "Codice < 0", String.Format("Codice IN ({0})", String.Join(",", codici))))
            Next
        End If
        Return New DataView(dt, String.Join(" AND ", condizioni), "Codice", DataViewRowState.CurrentRows)
    End Function

    Private Shared Function Letterale(valore As String, tipo As Type) As String
        If tipo Is GetType(Double) OrElse tipo Is GetType(Integer) OrElse tipo Is GetType(Decimal) Then
            ' The value is parsed in the current culture and printed in invariant culture, so
            ' Italian "1,5" becomes "1.5".
            Return CDbl(valore).ToString(CultureInfo.InvariantCulture)
        ElseIf tipo Is GetType(Date) Then
            ' Expression date literals are written between # signs in month/day/year order,
            ' independent of the user's locale.
            Return String.Format("#{0}#", CDate(valore).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
        ElseIf tipo Is GetType(Boolean) Then
            Return CBool(valore).ToString
        End If
        ' Apostrophes are doubled, so l'oro gives 'l''oro'.
        Return String.Format("'{0}'", valore.Replace("'", "''"))
    End Function

    ' Nel LIKE i caratteri * % [ ] vanno racchiusi tra parentesi quadre
    Private Shared Function EscapeLike(valore As String) As String
        Dim sb As New Text.StringBuilder
        For Each ch As Char In valore
            ' For example, "50%" becomes "50[%]", so the % matches itself instead of acting as a
            ' wildcard.
            If ch = "*"c OrElse ch = "%"c OrElse ch = "["c OrElse ch = "]"c Then
                sb.Append("["c).Append(ch).Append("]"c)
            Else
                sb.Append(ch)
            End If
        Next
        ' Apostrophes are doubled after bracketing because the value goes inside a quoted LIKE
        ' pattern.
        Return sb.ToString.Replace("'", "''")
    End Function

    ' Sottotabella del record: <Archivi>\<catalogo, spazi come underscore>\Tabelle\T<nn>_C<codice>.xml
    Private Function SottotabellaContiene(catalogo As String, campo As Integer, codice As String, testo As String) As Boolean
        ' For example, field 7 and code "12" give "Tabelle\T07_C12.xml" under the catalog folder.
        Dim nomeFile As String = String.Format("{0}{1}{2}Tabelle{2}T{3}_C{4}.xml", PercorsoFilesDB, catalogo.Replace(" ", "_"), Path.DirectorySeparatorChar, campo.ToString.PadLeft(2, "0"c), codice)
        If Not File.Exists(nomeFile) Then Return False
        Using ds As New DataSet
            ds.ReadXml(nomeFile)
            If ds.Tables.Count = 0 Then Return False
            ' A row matches when any of its cells equals the text, ignoring case and surrounding
            ' spaces. This is a whole-value match, not a substring match.
            Return ds.Tables(0).Rows.Cast(Of DataRow).Any(Function(r) r.ItemArray.Any(Function(v) String.Equals(v.ToString.Trim, testo.Trim, StringComparison.OrdinalIgnoreCase)))
        End Using
    End Function
#End Region
End Class
