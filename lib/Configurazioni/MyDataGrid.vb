Imports System.IO
Imports C1.Win.C1TrueDBGrid

'Griglia dati standard delle maschere
Public Class MyDataGrid
    Inherits C1TrueDBGrid

    'Posizione nella maschera (righe e colonne della disposizione standard)
    Public Property PosizioneRiga As Integer
    ''' <summary>
    ''' Impaginazione.Colonna reads this value: above zero, Disponi places the grid after the
    ''' previous control in its row, and MyPanelScrollable re-runs Dimensiona on the grid whenever
    ''' the panel is resized.
    ''' </summary>
    Public Property PosizioneColonna As Integer

    ''' <summary>
    ''' A value of zero or less leaves the height to whoever set it; DimensionaAltezza then does
    ''' nothing.
    ''' </summary>
    Private _MaxRow As Integer

    Public Sub New()
        AllowAddNew = True
        AddHandler ButtonClick, AddressOf Griglia_ButtonClick
    End Sub

    'Altezza della griglia espressa in righe: intestazione più MaxRow righe
    Public Property MaxRow As Integer
        Get
            Return _MaxRow
        End Get
        Set(value As Integer)
            _MaxRow = value
            ' Setting MaxRow resizes the grid at once, using the current RowHeight.
            DimensionaAltezza()
        End Set
    End Property

    ''' <summary>
    ''' The override recomputes the height when the row height changes as well, so MaxRow and
    ''' RowHeight can be set in either order and give the same result.
    ''' </summary>
    Public Overrides Property RowHeight As Integer
        Get
            Return MyBase.RowHeight
        End Get
        Set(value As Integer)
            MyBase.RowHeight = value
            DimensionaAltezza()
        End Set
    End Property

    Private Sub DimensionaAltezza()
        ' For example, a 20-pixel header, MaxRow 5 and RowHeight 18 give 20 + 5 * 18 + 2 = 112
        ' pixels.
        If _MaxRow > 0 Then Height = ColumnHeadersHeight + _MaxRow * RowHeight + 2
    End Sub

    Public Overrides Sub SetDataBinding(dataSource As Object, dataMember As String, holdFields As Boolean)
        'Le impostazioni delle colonne passano alle colonne di visualizzazione
        For Each c As C1DataColumn In Columns
            ' The settings are pushed to the display columns before the base binding runs. Columns
            ' that are not MyDataGridTextColumn are skipped by the TryCast.
            TryCast(c, MyDataGridTextColumn)?.Applica(Splits(0).DisplayColumns(c))
        Next
        MyBase.SetDataBinding(dataSource, dataMember, holdFields)

        'Allineamento e lunghezza massima sulle colonne della griglia
        Dim griglia As DataGridView = Me
        ' Only the columns present in both collections are visited, so a count mismatch touches
        ' just the shared leading positions.
        For i As Integer = 0 To Math.Min(Columns.Count, griglia.Columns.Count) - 1
            Dim c = TryCast(Columns(i), MyDataGridTextColumn)
            If c Is Nothing Then Continue For
            Select Case c.Allineamento
                Case MyDataGridTextColumn.valAllineamento.Center : griglia.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case MyDataGridTextColumn.valAllineamento.DX : griglia.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                ' SX and SinistraAllineato both fall here and align left.
                Case Else : griglia.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            End Select
            ' A MaxLength of zero leaves the input length unlimited. Only text-box columns can
            ' take the limit.
            If c.MaxLength > 0 AndAlso TypeOf griglia.Columns(i) Is DataGridViewTextBoxColumn Then
                CType(griglia.Columns(i), DataGridViewTextBoxColumn).MaxInputLength = c.MaxLength
            End If
        Next
    End Sub

    'Le colonne numeriche accettano solo numeri nei limiti definiti
    Protected Overrides Sub OnCellValidating(e As DataGridViewCellValidatingEventArgs)
        MyBase.OnCellValidating(e)
        ' Checks run only while a cell is being edited and the column index maps to a column of
        ' the grid.
        If Not IsCurrentCellInEditMode OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count Then Return
        Dim num = TryCast(Columns(e.ColumnIndex), MyDataGridNumericColumn)
        ' A Nothing formatted value counts as empty text, which is valid. Cancelling keeps the
        ' user in the cell until the text passes.
        If num IsNot Nothing AndAlso Not num.Valido(CStr(If(e.FormattedValue, ""))) Then e.Cancel = True
    End Sub

    'Pulsanti delle colonne: cerca file, apri file, elimina riga
    Private Sub Griglia_ButtonClick(sender As Object, e As ButtonClickEventArgs)
        ' The grid's current row is taken as the row the button acts on.
        Dim riga As Integer = Row
        If TypeOf e.Column Is MyDataGridFileSearchColumn Then
            CType(e.Column, MyDataGridFileSearchColumn).CercaFile(Me, riga)
        ElseIf TypeOf e.Column Is MyDataGridFileOpenColumn Then
            CType(e.Column, MyDataGridFileOpenColumn).ApriFile(Me, riga)
        ElseIf TypeOf e.Column Is MyDataGridDeleteRowColumn Then
            EliminaRiga(riga)
        End If
    End Sub

    Friend Sub EliminaRiga(riga As Integer)
        Dim vista = TryCast(DataSource, DataView)
        ' Rows can only be removed when the source is a DataView. An out-of-range index is ignored
        ' without error.
        If vista Is Nothing OrElse riga < 0 OrElse riga >= vista.Count Then Return
        ' Any pending edit of the current cell is dropped before its row is deleted.
        If IsCurrentCellInEditMode Then CancelEdit()
        vista(riga).Delete()
    End Sub
End Class

'Colonna di testo della griglia
Public Class MyDataGridTextColumn
    Inherits C1DataColumn

    Public Enum valAllineamento
        SX = 0
        Center = 1
        DX = 2
        SinistraAllineato = 3
    End Enum

    Public Property IndiceDescrizione As Integer
    Public Property Allineamento As valAllineamento = valAllineamento.SX
    Public Property MaxLength As Integer

    'Impostazioni da passare alla colonna di visualizzazione al prossimo SetDataBinding
    Private _Width As Integer
    Private _Visibile As Boolean = True
    Private _Locked As Boolean
    ''' <summary>
    ''' Each flag records that its property was set since the last Applica, so the display column
    ''' keeps its own value for untouched properties.
    ''' </summary>
    Private WidthDaApplicare, VisibileDaApplicare, LockedDaApplicare As Boolean

    Public Property Width As Integer
        Get
            Return _Width
        End Get
        Set(value As Integer)
            _Width = value
            WidthDaApplicare = True
        End Set
    End Property

    Public Property Visibile As Boolean
        Get
            Return _Visibile
        End Get
        Set(value As Boolean)
            _Visibile = value
            VisibileDaApplicare = True
        End Set
    End Property

    Public Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(value As Boolean)
            _Locked = value
            LockedDaApplicare = True
        End Set
    End Property

    Friend Sub Applica(dc As C1DisplayColumn)
        ' A width of zero or less is never applied, but its flag is still cleared below.
        If WidthDaApplicare AndAlso _Width > 0 Then dc.Width = _Width
        If VisibileDaApplicare Then dc.Visible = _Visibile
        If LockedDaApplicare Then dc.Locked = _Locked
        ' The flags are cleared so a later SetDataBinding does not re-apply values unless the
        ' property is set again.
        WidthDaApplicare = False
        VisibileDaApplicare = False
        LockedDaApplicare = False
    End Sub
End Class

'Colonna numerica con valore massimo, minimo e numero di decimali
Public Class MyDataGridNumericColumn
    Inherits MyDataGridTextColumn

    ''' <summary>
    ''' With these defaults any parseable number passes. A Decimali of -1 means any number of
    ''' decimals is allowed.
    ''' </summary>
    Private ValoreMax As Double = Double.MaxValue
    Private ValoreMin As Double = Double.MinValue
    Private Decimali As Integer = -1

    Public Sub New()
        Allineamento = valAllineamento.DX
    End Sub

    ''' <summary>
    ''' Both limits are inclusive; Valido rejects values strictly above max or strictly below min.
    ''' </summary>
    Public Sub Definisci_Limiti(max As Double, min As Double, decimali As Integer)
        ValoreMax = max
        ValoreMin = min
        Me.Decimali = decimali
    End Sub

    'Vuoto, oppure un numero nei limiti con al massimo i decimali previsti
    Friend Function Valido(testo As String) As Boolean
        If testo.Trim.Length = 0 Then Return True
        Dim valore As Double
        ' NumberStyles.Number also accepts thousands separators, surrounding spaces and a trailing
        ' sign in the current culture.
        If Not Double.TryParse(testo, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, valore) Then Return False
        If valore > ValoreMax OrElse valore < ValoreMin Then Return False
        ' The cap of 15 keeps the digits within the range Math.Round accepts. With Decimali 2,
        ' 3.14 is unchanged by rounding and passes, while 3.145 rounds to another value and is
        ' rejected.
        Return Decimali < 0 OrElse Math.Round(valore, Math.Min(Decimali, 15)) = valore
    End Function
End Class

'Colonna di spunta (immagini ON/OFF dai value items)
Public Class MyDataGridCheckBoxColumn
    Inherits MyDataGridTextColumn

    Public Sub New()
        ' The cell shows a check box instead of text.
        ValueItems.Presentation = PresentationEnum.CheckBox
        Allineamento = valAllineamento.Center
    End Sub
End Class

'Pulsante che sceglie un file, lo copia in FilesPath e ne scrive il nome nella colonna MyColFile
Public Class MyDataGridFileSearchColumn
    Inherits MyDataGridTextColumn

    Public Property MyColFile As MyDataGridTextColumn
    Public Property FilesPath As String = String.Empty

    Public Sub New()
        Allineamento = valAllineamento.Center
    End Sub

    Friend Sub CercaFile(griglia As MyDataGrid, riga As Integer)
        Using dlg As New OpenFileDialog
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            ' Backslashes become the system separator so a Windows-style path also works on Unix.
            Dim cartella As String = FilesPath.Replace("\"c, Path.DirectorySeparatorChar)
            ' CreateDirectory does nothing when the folder already exists.
            Directory.CreateDirectory(cartella)
            Dim nome As String = Path.GetFileName(dlg.FileName)
            Dim destinazione As String = Path.Combine(cartella, nome)
            ' The copy is skipped when the chosen file already is the destination (full paths
            ' compared ignoring case), because copying a file onto itself fails. Any other file of
            ' the same name is overwritten.
            If Not String.Equals(Path.GetFullPath(dlg.FileName), Path.GetFullPath(destinazione), StringComparison.OrdinalIgnoreCase) Then
                File.Copy(dlg.FileName, destinazione, True)
            End If
            ' Only the bare file name is stored; ApriFile joins it with its own FilesPath, so both
            ' columns need the same folder.
            griglia(riga, MyColFile.DataField) = nome
        End Using
    End Sub
End Class

'Pulsante che apre il file indicato nella colonna MyColFile
Public Class MyDataGridFileOpenColumn
    Inherits MyDataGridTextColumn

    Public Property MyColFile As MyDataGridTextColumn
    Public Property FilesPath As String = String.Empty

    Public Sub New()
        Allineamento = valAllineamento.Center
    End Sub

    Friend Sub ApriFile(griglia As MyDataGrid, riga As Integer)
        Dim nome = griglia(riga, MyColFile.DataField)
        ' An empty cell (Nothing, DBNull or blank) opens nothing.
        If nome Is Nothing OrElse TypeOf nome Is DBNull OrElse CStr(nome).Trim.Length = 0 Then Return
        Dim percorso As String = Path.Combine(FilesPath.Replace("\"c, Path.DirectorySeparatorChar), CStr(nome))
        ' If the file does not exist, nothing happens and no message is shown.
        If File.Exists(percorso) Then ApriConSistema(percorso)
    End Sub
End Class

'Pulsante che elimina la riga
Public Class MyDataGridDeleteRowColumn
    Inherits MyDataGridTextColumn
End Class
