' Sostituto della griglia dati True DBGrid di ComponentOne, costruito su DataGridView:
' colonne dati, split con colonne di visualizzazione, value items, eventi FetchCellStyle, ColResize e ButtonClick.
' La DataGridView lavora in modo virtuale sulla DataView (sotto Mono la griglia legata non regge la riga nuova):
' la riga nuova in fondo tiene i valori in una DataRow staccata (e sotto compare un'altra riga nuova), che entra
' nella tabella quando si lascia la riga.

Public Enum PresentationEnum
    Normal
    ComboBox
    SortedComboBox
    CheckBox
End Enum

Public Enum ForeGroundPicturePositionEnum
    LeftOfText
    PictureOnly
End Enum

Public Class ValueItem
    Public Property Value As String
    Public Property DisplayValue As Object

    Public Sub New()
    End Sub

    Public Sub New(value As String, displayValue As Object)
        Me.Value = value
        Me.DisplayValue = displayValue
    End Sub
End Class

Public Class ValueItemCollection
    Inherits System.Collections.ObjectModel.Collection(Of ValueItem)

    'Voce che corrisponde al valore (confronto come testo)
    Friend Function Trova(valore As Object) As ValueItem
        Dim testo As String = If(valore Is Nothing OrElse TypeOf valore Is DBNull, "", valore.ToString)
        Return Me.FirstOrDefault(Function(v) String.Equals(v.Value, testo, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class ValueItems
    Public Property Presentation As PresentationEnum = PresentationEnum.Normal
    Public Property Translate As Boolean
    Public ReadOnly Property Values As New ValueItemCollection
End Class

Public Class Style
    Public Property ForegroundImage As Image
    Public Property ForeGroundPicturePosition As ForeGroundPicturePositionEnum = ForeGroundPicturePositionEnum.LeftOfText
End Class

Public Class C1DataColumn
    Public Property DataField As String = String.Empty
    Public Property Caption As String = String.Empty
    Public Property Tag As Object
    Public Property NumberFormat As String = String.Empty
    Public Property EnableDateTimeEditor As Boolean
    Public ReadOnly Property ValueItems As New ValueItems
    Friend ReadOnly Visualizzazione As New C1DisplayColumn(Me)
End Class

Public Class C1DisplayColumn
    Private _Width As Integer = 100
    Private _Visible As Boolean = True
    Private _Locked As Boolean
    'Colonna della DataGridView, presente dopo SetDataBinding
    Friend Colonna As DataGridViewColumn

    Friend Sub New(dataColumn As C1DataColumn)
        Me.DataColumn = dataColumn
    End Sub

    Public ReadOnly Property DataColumn As C1DataColumn
    Public ReadOnly Property Style As New Style
    Public Property AutoDropDown As Boolean
    Public Property ButtonAlways As Boolean
    Public Property FetchStyle As Boolean

    Public Property Width As Integer
        Get
            Return If(Colonna Is Nothing, _Width, Colonna.Width)
        End Get
        Set(value As Integer)
            _Width = Math.Max(value, 5)
            If Colonna IsNot Nothing Then
                CType(Colonna.DataGridView, C1TrueDBGrid).Interno = True
                Colonna.Width = _Width
                CType(Colonna.DataGridView, C1TrueDBGrid).Interno = False
            End If
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return _Visible
        End Get
        Set(value As Boolean)
            _Visible = value
            If Colonna IsNot Nothing Then Colonna.Visible = value
        End Set
    End Property

    Public Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(value As Boolean)
            _Locked = value
            If Colonna IsNot Nothing Then Colonna.ReadOnly = value
        End Set
    End Property

    'Dopo un ridimensionamento fatto dall'utente
    Friend Sub AggiornaLarghezza()
        _Width = Colonna.Width
    End Sub
End Class

Public Class C1DataColumnCollection
    Inherits System.Collections.ObjectModel.Collection(Of C1DataColumn)
    Friend Modificata As Boolean = True

    Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
        MyBase.InsertItem(index, item)
        Modificata = True
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        MyBase.RemoveItem(index)
        Modificata = True
    End Sub
End Class

Public Class C1DisplayColumnCollection
    Private ReadOnly Griglia As C1TrueDBGrid

    Friend Sub New(griglia As C1TrueDBGrid)
        Me.Griglia = griglia
    End Sub

    Default Public ReadOnly Property Item(column As C1DataColumn) As C1DisplayColumn
        Get
            Return column.Visualizzazione
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As C1DisplayColumn
        Get
            Return Griglia.Columns(index).Visualizzazione
        End Get
    End Property

    'Ricerca per DataField (o, in mancanza, per Caption)
    Default Public ReadOnly Property Item(name As String) As C1DisplayColumn
        Get
            Dim col = If(Griglia.Columns.FirstOrDefault(Function(c) c.DataField = name), Griglia.Columns.FirstOrDefault(Function(c) c.Caption = name))
            Return col?.Visualizzazione
        End Get
    End Property
End Class

Public Class Split
    Public ReadOnly Property DisplayColumns As C1DisplayColumnCollection

    Friend Sub New(griglia As C1TrueDBGrid)
        DisplayColumns = New C1DisplayColumnCollection(griglia)
    End Sub
End Class

Public Class SplitCollection
    Private ReadOnly Unico As Split

    Friend Sub New(griglia As C1TrueDBGrid)
        Unico = New Split(griglia)
    End Sub

    'Una sola split
    Default Public ReadOnly Property Item(index As Integer) As Split
        Get
            ' Only index 0 is accepted here, and any other index throws, unlike True DBGrid, where
            ' a grid can be divided into several splits and each one is reached by its own index.
            If index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return Unico
        End Get
    End Property
End Class

Public Class FetchCellStyleEventArgs
    Inherits EventArgs
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Col As Integer
    Public ReadOnly Property Column As C1DisplayColumn
    Public ReadOnly Property CellStyle As Style

    Public Sub New(row As Integer, col As Integer, column As C1DisplayColumn, cellStyle As Style)
        Me.Row = row
        Me.Col = col
        Me.Column = column
        Me.CellStyle = cellStyle
    End Sub
End Class

Public Class ColResizeEventArgs
    Inherits EventArgs
    Public ReadOnly Property ColIndex As Integer
    Public ReadOnly Property Column As C1DisplayColumn

    Public Sub New(colIndex As Integer, column As C1DisplayColumn)
        Me.ColIndex = colIndex
        Me.Column = column
    End Sub
End Class

Public Class ButtonClickEventArgs
    Inherits EventArgs
    Public ReadOnly Property ColIndex As Integer
    Public ReadOnly Property Column As C1DataColumn

    Public Sub New(colIndex As Integer, column As C1DataColumn)
        Me.ColIndex = colIndex
        Me.Column = column
    End Sub
End Class

Public Delegate Sub FetchCellStyleEventHandler(sender As Object, e As FetchCellStyleEventArgs)
Public Delegate Sub ColResizeEventHandler(sender As Object, e As ColResizeEventArgs)
Public Delegate Sub ButtonClickEventHandler(sender As Object, e As ButtonClickEventArgs)

Public Class C1TrueDBGrid
    Inherits DataGridView

    Public Event FetchCellStyle As FetchCellStyleEventHandler
    Public Event ColResize As ColResizeEventHandler
    Public Event ButtonClick As ButtonClickEventHandler

    'Vero durante le modifiche di larghezza fatte dal codice
    Friend Interno As Boolean

    Public Shadows ReadOnly Property Columns As New C1DataColumnCollection
    Public ReadOnly Property Splits As SplitCollection

    Public Sub New()
        Splits = New SplitCollection(Me)
        AutoGenerateColumns = False
        AllowUserToAddRows = False
        VirtualMode = True
        AllowUserToDeleteRows = False
        MultiSelect = False
        RowHeadersWidth = 24
        BackgroundColor = SystemColors.Window
        AddHandler HorizontalScrollBar.Scroll, AddressOf BarraOrizzontale_Scroll
    End Sub

    'Sotto Mono la griglia scorre per colonne intere e in fondo alla barra orizzontale si ferma sulla colonna che
    'ne contiene il valore massimo, lasciando fuori vista le ultime (i pulsanti): in fondo alla barra la prima
    'colonna diventa quella da cui le restanti stanno tutte in vista
    Private Sub BarraOrizzontale_Scroll(sender As Object, e As ScrollEventArgs)
        Dim prima = GetType(DataGridView).GetField("first_col_index", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If prima Is Nothing OrElse e.NewValue < HorizontalScrollBar.Maximum - HorizontalScrollBar.LargeChange + 1 Then Return
        Dim i = CInt(prima.GetValue(Me))
        Do While i < ColumnCount - 1 AndAlso i + DisplayedColumnCount(False) < ColumnCount
            i += 1
            prima.SetValue(Me, i)
        Loop
        Invalidate()
    End Sub

    Public Property AllowAddNew As Boolean
        Get
            Return _AllowAddNew
        End Get
        Set(value As Boolean)
            _AllowAddNew = value
            AggiornaRighe()
        End Set
    End Property
    Private _AllowAddNew As Boolean = True

    Public Property AllowDelete As Boolean
        Get
            Return AllowUserToDeleteRows
        End Get
        Set(value As Boolean)
            AllowUserToDeleteRows = value
        End Set
    End Property

    Public Overridable Property RowHeight As Integer
        Get
            Return RowTemplate.Height
        End Get
        Set(value As Integer)
            RowTemplate.Height = Math.Max(value, 2)
            For Each r As DataGridViewRow In Rows
                r.Height = RowTemplate.Height
            Next
        End Set
    End Property

    'Indice della riga corrente
    Public Property Row As Integer
        Get
            Return Math.Max(CurrentCellAddress.Y, 0)
        End Get
        Set(value As Integer)
            If value < 0 OrElse value >= Rows.Count Then Return
            Dim c = MyBase.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(x) x.Visible)
            If c IsNot Nothing Then CurrentCell = Rows(value).Cells(c.Index)
        End Set
    End Property

    'Vista associata e riga nuova non ancora entrata nella tabella
    Private Vista As DataView
    Private Nuova As DataRow

    ''' <summary>
    ''' In this stub the property is read-only and gives only the DataView last passed to
    ''' SetDataBinding, or Nothing if that call got any other kind of source. In True DBGrid,
    ''' DataSource can also be set directly to bind the grid.
    ''' </summary>
    Public Shadows ReadOnly Property DataSource As Object
        Get
            Return Vista
        End Get
    End Property

    'Righe della vista, la riga nuova in compilazione e la riga nuova vuota
    Private Sub AggiornaRighe()
        Dim n = If(Vista Is Nothing, 0, Vista.Count) + If(_AllowAddNew AndAlso Vista IsNot Nothing, 1, 0) + If(Nuova Is Nothing, 0, 1)
        If RowCount <> n Then RowCount = n
        Invalidate()
    End Sub

    Private Sub Vista_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        AggiornaRighe()
    End Sub

    'La riga nuova entra nella tabella
    Private Sub ConfermaNuova()
        If Nuova Is Nothing Then Return
        Dim r = Nuova
        Nuova = Nothing
        r.Table.Rows.Add(r)
    End Sub

    Private Function Valore(row As Integer, campo As String) As Object
        If row < Vista.Count Then Return Vista(row)(campo)
        Return If(Nuova Is Nothing OrElse row > Vista.Count, DBNull.Value, Nuova(campo))
    End Function

    Private Sub Scrivi(row As Integer, campo As String, value As Object)
        If row < Vista.Count Then
            Vista(row)(campo) = If(value, DBNull.Value)
            Vista(row).EndEdit()
        Else
            If row > Vista.Count Then ConfermaNuova()
            If Nuova Is Nothing Then
                Nuova = Vista.Table.NewRow()
                AggiornaRighe()
            End If
            Nuova(campo) = If(value, DBNull.Value)
            InvalidateRow(Vista.Count)
        End If
    End Sub

    Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
        MyBase.OnCellValueNeeded(e)
        If Vista Is Nothing OrElse e.ColumnIndex >= Columns.Count OrElse Not Vista.Table.Columns.Contains(Columns(e.ColumnIndex).DataField) Then Return
        e.Value = Valore(e.RowIndex, Columns(e.ColumnIndex).DataField)
    End Sub

    Protected Overrides Sub OnCellValuePushed(e As DataGridViewCellValueEventArgs)
        MyBase.OnCellValuePushed(e)
        If Vista Is Nothing OrElse e.ColumnIndex >= Columns.Count OrElse Not Vista.Table.Columns.Contains(Columns(e.ColumnIndex).DataField) Then Return
        Scrivi(e.RowIndex, Columns(e.ColumnIndex).DataField, e.Value)
    End Sub

    'Lasciata la riga nuova, i suoi valori entrano nella tabella
    Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
        MyBase.OnCurrentCellChanged(e)
        If Nuova IsNot Nothing AndAlso CurrentCellAddress.Y <> Vista.Count Then ConfermaNuova()
    End Sub

    Default Public Shadows Property Item(row As Integer, col As Integer) As Object
        Get
            Dim campo = Columns(col).DataField
            If Vista IsNot Nothing AndAlso Vista.Table.Columns.Contains(campo) Then Return Valore(row, campo)
            Return If(MyBase.Item(col, row).Value, DBNull.Value)
        End Get
        Set(value As Object)
            Dim campo = Columns(col).DataField
            If Vista Is Nothing OrElse Not Vista.Table.Columns.Contains(campo) Then
                MyBase.Item(col, row).Value = value
                Return
            End If
            If IsCurrentCellInEditMode Then EndEdit()
            Scrivi(row, campo, value)
            InvalidateRow(Math.Min(row, Rows.Count - 1))
        End Set
    End Property

    Default Public Shadows Property Item(row As Integer, dataField As String) As Object
        Get
            Return Me(row, IndiceColonna(dataField))
        End Get
        Set(value As Object)
            Me(row, IndiceColonna(dataField)) = value
        End Set
    End Property

    Private Function IndiceColonna(dataField As String) As Integer
        For i As Integer = 0 To Columns.Count - 1
            If String.Equals(Columns(i).DataField, dataField, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Throw New ArgumentException("Colonna inesistente: " & dataField)
    End Function

    'Associa la vista e, se le colonne sono cambiate, ricrea le colonne della DataGridView
    Public Overridable Sub SetDataBinding(dataSource As Object, dataMember As String, holdFields As Boolean)
        If IsCurrentCellInEditMode Then CancelEdit()
        ' The dataMember and holdFields arguments are ignored, and only a DataView is bound. A
        ' DataTable or a DataSet leaves Vista as Nothing, so AggiornaRighe sets the row count to
        ' zero. True DBGrid binds such sources and uses dataMember to pick the table.
        Dim v = TryCast(dataSource, DataView)
        If Vista IsNot Nothing Then RemoveHandler Vista.ListChanged, AddressOf Vista_ListChanged
        Vista = Nothing
        Nuova = Nothing
        RowCount = 0
        If Columns.Modificata OrElse MyBase.Columns.Count <> Columns.Count Then
            MyBase.Columns.Clear()
            For Each c As C1DataColumn In Columns
                Dim tipo As Type = If(v IsNot Nothing AndAlso v.Table.Columns.Contains(c.DataField), v.Table.Columns(c.DataField).DataType, GetType(String))
                Dim dgc = CreaColonna(c, tipo)
                Dim dc = c.Visualizzazione
                dgc.DataPropertyName = c.DataField
                If Not TypeOf dgc Is DataGridViewButtonColumn Then dgc.ValueType = tipo
                dgc.HeaderText = c.Caption
                dgc.Name = If(c.DataField.Length > 0, c.DataField, "Col" & MyBase.Columns.Count)
                dgc.Width = dc.Width
                dgc.Visible = dc.Visible
                dgc.ReadOnly = dc.Locked
                dgc.SortMode = DataGridViewColumnSortMode.NotSortable
                Interno = True
                MyBase.Columns.Add(dgc)
                Interno = False
                dc.Colonna = dgc
            Next
            Columns.Modificata = False
        End If
        Vista = v
        If v IsNot Nothing Then AddHandler v.ListChanged, AddressOf Vista_ListChanged
        AggiornaRighe()
    End Sub

    Private Function CreaColonna(c As C1DataColumn, tipo As Type) As DataGridViewColumn
        Dim dc = c.Visualizzazione
        If dc.ButtonAlways Then
            Return New DataGridViewButtonColumn With {.UseColumnTextForButtonValue = True, .Text = ""}
        ElseIf c.ValueItems.Presentation = PresentationEnum.CheckBox OrElse tipo Is GetType(Boolean) Then
            Return New DataGridViewCheckBoxColumn With {.FalseValue = False, .TrueValue = True}
        ElseIf c.ValueItems.Presentation = PresentationEnum.ComboBox OrElse c.ValueItems.Presentation = PresentationEnum.SortedComboBox Then
            Return New DataGridViewColumn(New CellaCombo)
        ElseIf tipo Is GetType(Date) OrElse c.EnableDateTimeEditor OrElse c.NumberFormat = "Short Date" Then
            Dim col As New DataGridViewTextBoxColumn
            col.DefaultCellStyle.Format = "d"
            Return col
        End If
        Return New DataGridViewTextBoxColumn
    End Function

    'Conferma la cella in modifica e la riga corrente nella vista
    Public Sub UpdateData()
        If IsCurrentCellInEditMode Then EndEdit()
        ConfermaNuova()
    End Sub

    Protected Overrides Sub OnColumnWidthChanged(e As DataGridViewColumnEventArgs)
        MyBase.OnColumnWidthChanged(e)
        If Interno OrElse e.Column.Index >= Columns.Count Then Return
        Dim dc = Columns(e.Column.Index).Visualizzazione
        dc.AggiornaLarghezza()
        RaiseEvent ColResize(Me, New ColResizeEventArgs(e.Column.Index, dc))
    End Sub

    Protected Overrides Sub OnCellContentClick(e As DataGridViewCellEventArgs)
        MyBase.OnCellContentClick(e)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count Then Return
        If TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then
            RaiseEvent ButtonClick(Me, New ButtonClickEventArgs(e.ColumnIndex, Columns(e.ColumnIndex)))
        End If
    End Sub

    'Traduzione valore -> testo visualizzato
    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        MyBase.OnCellFormatting(e)
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count OrElse e.RowIndex < 0 Then Return
        Dim vi = Columns(e.ColumnIndex).ValueItems
        If vi.Translate Then
            Dim voce = vi.Values.Trova(e.Value)
            If voce IsNot Nothing AndAlso TypeOf voce.DisplayValue Is String Then
                e.Value = voce.DisplayValue
                e.FormattingApplied = True
            End If
        End If
    End Sub

    Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
        MyBase.OnCellPainting(e)
        If e.Handled OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count Then Return
        Dim c = Columns(e.ColumnIndex)
        Dim dc = c.Visualizzazione
        Dim stile As New Style With {.ForegroundImage = dc.Style.ForegroundImage, .ForeGroundPicturePosition = dc.Style.ForeGroundPicturePosition}
        If dc.FetchStyle Then RaiseEvent FetchCellStyle(Me, New FetchCellStyleEventArgs(e.RowIndex, e.ColumnIndex, dc, stile))

        'Caselle di spunta con le immagini ON/OFF dei value items
        If TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
            Dim voce = c.ValueItems.Values.Trova(If(e.Value Is Nothing OrElse TypeOf e.Value Is DBNull, False, e.Value))
            If voce IsNot Nothing AndAlso TypeOf voce.DisplayValue Is Image Then
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.Focus)
                DisegnaImmagine(e.Graphics, CType(voce.DisplayValue, Image), e.CellBounds, False)
                e.Handled = True
                Return
            End If
        End If

        If stile.ForegroundImage Is Nothing Then Return
        If TypeOf MyBase.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
            DisegnaImmagine(e.Graphics, stile.ForegroundImage, Rectangle.Inflate(e.CellBounds, -4, -4), False)
        ElseIf stile.ForeGroundPicturePosition = ForeGroundPicturePositionEnum.PictureOnly Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.Focus)
            DisegnaImmagine(e.Graphics, stile.ForegroundImage, Rectangle.Inflate(e.CellBounds, -1, -1), True)
        Else
            'Immagine a sinistra del testo
            e.Paint(e.ClipBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
            Dim lato = Math.Min(e.CellBounds.Height - 2, stile.ForegroundImage.Height)
            DisegnaImmagine(e.Graphics, stile.ForegroundImage, New Rectangle(e.CellBounds.X + 2, e.CellBounds.Y + 1, lato, e.CellBounds.Height - 2), True)
            Dim testo As New Rectangle(e.CellBounds.X + lato + 4, e.CellBounds.Y, Math.Max(e.CellBounds.Width - lato - 4, 0), e.CellBounds.Height)
            TextRenderer.DrawText(e.Graphics, CStr(If(e.FormattedValue, "")), e.CellStyle.Font, testo, e.CellStyle.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        End If
        e.Handled = True
    End Sub

    'Disegna l'immagine centrata nell'area, ridotta se non ci sta (o sempre adattata se richiesto)
    Private Shared Sub DisegnaImmagine(g As Graphics, img As Image, area As Rectangle, adatta As Boolean)
        If area.Width <= 0 OrElse area.Height <= 0 Then Return
        Dim scala As Double = Math.Min(area.Width / img.Width, area.Height / img.Height)
        If Not adatta Then scala = Math.Min(scala, 1)
        Dim w = CInt(img.Width * scala), h = CInt(img.Height * scala)
        g.DrawImage(img, area.X + (area.Width - w) \ 2, area.Y + (area.Height - h) \ 2, w, h)
    End Sub

    'Sotto Mono il controllo di modifica non segue lo scorrimento: la modifica finisce
    Protected Overrides Sub OnScroll(e As ScrollEventArgs)
        If IsCurrentCellInEditMode Then EndEdit()
        MyBase.OnScroll(e)
    End Sub

    'Esc: sotto Mono CancelEdit toglie il controllo di modifica, che poteva avere il fuoco, e non lo ridà alla griglia
    '(EndEdit sì)
    Protected Overrides Function ProcessDataGridViewKey(e As KeyEventArgs) As Boolean
        Dim gestito = MyBase.ProcessDataGridViewKey(e)
        If e.KeyCode = Keys.Escape AndAlso gestito Then Focus()
        Return gestito
    End Function

    'Nessuna finestra di errore: la cella resta in modifica finché il valore non è valido
    Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
        e.ThrowException = False
        e.Cancel = True
    End Sub
End Class

'Cella di testo che si modifica con una combo alimentata dai value items della colonna
Friend Class CellaCombo
    Inherits DataGridViewCell

    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(ComboInModifica)
        End Get
    End Property

    Public Overrides ReadOnly Property FormattedValueType As Type
        Get
            Return GetType(String)
        End Get
    End Property

    Public Overrides Function KeyEntersEditMode(e As KeyEventArgs) As Boolean
        'KeyCode e non KeyValue, che sotto Mono porta anche i bit dei modificatori (Maiuscolo); i tasti funzione
        'non sono lettere (F5 = "t")
        Dim tasto = e.KeyCode
        Return (tasto = Keys.F4 OrElse Char.IsLetterOrDigit(ChrW(tasto)) AndAlso (tasto < Keys.F1 OrElse tasto > Keys.F24)) AndAlso Not e.Control AndAlso Not e.Alt
    End Function

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim combo = CType(DataGridView.EditingControl, ComboInModifica)
        combo.Inizializzando = True
        combo.EditingControlDataGridView = DataGridView
        combo.ApplyCellStyleToEditingControl(dataGridViewCellStyle)
        Dim c = CType(DataGridView, C1TrueDBGrid).Columns(ColumnIndex)
        Dim voci = c.ValueItems.Values.Select(Function(v) If(TypeOf v.DisplayValue Is String, CStr(v.DisplayValue), v.Value)).Distinct.ToList
        If c.ValueItems.Presentation = PresentationEnum.SortedComboBox Then voci.Sort(StringComparer.CurrentCultureIgnoreCase)
        combo.Items.Clear()
        combo.Items.AddRange(voci.Cast(Of Object).ToArray)
        'ComboBox: solo i valori previsti; SortedComboBox: accetta anche un valore nuovo
        combo.DropDownStyle = If(c.ValueItems.Presentation = PresentationEnum.ComboBox AndAlso voci.Count > 0, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
        Dim testo = CStr(If(initialFormattedValue, ""))
        If combo.DropDownStyle = ComboBoxStyle.DropDownList Then
            combo.SelectedIndex = voci.FindIndex(Function(s) String.Equals(s, testo, StringComparison.OrdinalIgnoreCase))
        Else
            combo.Text = testo
        End If
        combo.ApriSubito = c.Visualizzazione.AutoDropDown
        combo.EditingControlValueChanged = False
        combo.Inizializzando = False
    End Sub

    'Sotto Mono DataGridViewCell.DetachEditingControl è vuoto: solo le celle di testo e combo di Mono staccano dalla griglia
    'ed eliminano il loro controllo di modifica (EditingControlInternal = Nothing), e finita la modifica la combo e il suo
    'elenco resterebbero visibili e attivi. Lo si fa anche qui, chiuso l'elenco
    Public Overrides Sub DetachEditingControl()
        MyBase.DetachEditingControl()
        Dim interno = GetType(DataGridView).GetProperty("EditingControlInternal", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim combo = TryCast(DataGridView?.EditingControl, ComboBox)
        If interno Is Nothing OrElse combo Is Nothing Then Return
        combo.DroppedDown = False
        interno.SetValue(DataGridView, Nothing)
    End Sub

    'Sfondo, bordo e testo come una cella di testo
    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        Dim selezionata = (cellState And DataGridViewElementStates.Selected) <> 0
        Using b As New SolidBrush(If(selezionata, cellStyle.SelectionBackColor, cellStyle.BackColor))
            graphics.FillRectangle(b, cellBounds)
        End Using
        PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)
        Dim area = Rectangle.Inflate(cellBounds, -2, 0)
        TextRenderer.DrawText(graphics, CStr(If(formattedValue, "")), cellStyle.Font, area, If(selezionata, cellStyle.SelectionForeColor, cellStyle.ForeColor), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
    End Sub
End Class

Friend Class ComboInModifica
    Inherits ComboBox
    Implements IDataGridViewEditingControl

    Friend ApriSubito, Inizializzando As Boolean

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Text
        End Get
        Set(value As Object)
            Text = CStr(If(value, ""))
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return Cursors.Default
        End Get
    End Property

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

    Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = dataGridViewCellStyle.Font
    End Sub

    Public Function EditingControlWantsInputKey(keyData As Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        Select Case keyData And Keys.KeyCode
            Case Keys.Up, Keys.Down, Keys.Home, Keys.End, Keys.Left, Keys.Right
                Return True
        End Select
        Return Not dataGridViewWantsInputKey
    End Function

    Public Function GetEditingControlFormattedValue(context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return Text
    End Function

    'Il tasto che avvia la modifica sostituisce il valore, come nelle celle di testo
    Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        If selectAll Then Me.SelectAll()
        If ApriSubito Then DroppedDown = True
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If EditingControlDataGridView IsNot Nothing AndAlso Not Inizializzando AndAlso Not EditingControlValueChanged Then
            EditingControlValueChanged = True
            EditingControlDataGridView.NotifyCurrentCellDirty(True)
        End If
    End Sub
End Class
