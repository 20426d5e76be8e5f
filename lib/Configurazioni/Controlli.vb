' Controlli standard delle maschere: posizione in riga/colonna per l'impaginazione,
' indice della descrizione in lingua, campo dati collegato.
Imports System.Globalization

Friend Interface IMyControl
    Property PosizioneRiga As Integer
    Property PosizioneColonna As Integer
    Property IndiceDescrizione As Integer
End Interface

Public Module MisureControlli
    ' il programma gira sotto Mono (dove alcuni comportamenti di Windows vanno ricreati)
    Friend ReadOnly SuMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ' larghezza per n caratteri del carattere del controllo (da 4 a 60 caratteri)
    Friend Function LarghezzaCaratteri(ByVal ctrl As Control, ByVal n As Integer) As Integer
        Dim k As Integer = Math.Max(4, Math.Min(60, n))
        Return TextRenderer.MeasureText(New String("n"c, k), ctrl.Font).Width + 12
    End Function

    ' apre un documento o un indirizzo con il programma del sistema; il runtime Mono trova
    ' xdg-open ma non lo avvia, quindi sotto Mono lo si chiama direttamente (un file con il
    ' percorso alla Windows che MONO_IOMAP trova gli arriva con i separatori del sistema)
    Public Sub ApriConSistema(ByVal destinazione As String)
        If SuMono AndAlso Environment.OSVersion.Platform = PlatformID.Unix Then
            If IO.File.Exists(destinazione) Then destinazione = destinazione.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Process.Start(New ProcessStartInfo("xdg-open", """" & destinazione & """") With {.UseShellExecute = False})
        Else
            Process.Start(New ProcessStartInfo(destinazione) With {.UseShellExecute = True})
        End If
    End Sub
End Module

Public Class MyButton
    Inherits Button
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    ' casella di testo su cui lavora il pulsante
    Public Property txtControlReference As MyTextBox

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        Size = New Size(CInt(100 * MyGlobalScreen_Width_FattoreMoltiplicativo * fattore), CInt(HeightStd.Button * fattore))
        UseVisualStyleBackColor = True
    End Sub

    ' Mono non disegna il testo dei pulsanti se la sua riga non sta intera nel rettangolo del testo
    ' (l'area del pulsante meno 4 pixel per lato, alto almeno quanto il carattere): solo allora lo si disegna qui
    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        If Not SuMono OrElse Text = "" Then Return
        Dim righe As Integer
        Using formato As New StringFormat(StringFormatFlags.LineLimit)
            pevent.Graphics.MeasureString(Text, Font, New SizeF(ClientSize.Width - Padding.Horizontal - 8,
                                          Math.Max(ClientSize.Height - Padding.Vertical - 8, Font.Height)), formato, 0, righe)
        End Using
        If righe = 0 Then
            TextRenderer.DrawText(pevent.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
        End If
    End Sub
End Class

Public Class MyTextBox
    Inherits TextBox
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property DataField As String
    ' etichetta del campo; le caselle senza etichetta (file, link) ne hanno una vuota, senza chiave nel Tag
    Public Property lblControlReference As New MyLabel

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        Width = CInt(150 * MyGlobalScreen_Width_FattoreMoltiplicativo * fattore)
    End Sub

    ' lunghezza massima del testo; la larghezza segue (fino a 60 caratteri)
    Public Sub Definisci_MaxLenght(ByVal n As Integer)
        MaxLength = If(n > 0, n, 32767)
        If n > 0 Then Width = LarghezzaCaratteri(Me, n)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Attiva(Me)
        MyBase.OnEnter(e)
    End Sub
End Class

Public Class MyLabel
    Inherits DevComponents.DotNetBar.LabelX
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione

    Public Sub New(Optional ByVal fattore As Single = 1)
        AutoSize = False
        BackColor = Color.Transparent
        Font = FontScalato(fattore)
        ' alta come una casella di testo, cosi' si allinea all'editor della riga
        Size = New Size(CInt(100 * MyGlobalScreen_Width_FattoreMoltiplicativo), Font.Height + 7)
    End Sub
End Class

Public Class MyComboBox
    Inherits Telerik.WinControls.UI.RadDropDownList
    Implements IMyControl

    Private _DefaultValue As Object

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property DataField As String
    Public Property lblControlReference As MyLabel

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        Width = CInt(150 * MyGlobalScreen_Width_FattoreMoltiplicativo * fattore)
    End Sub

    ' valore proposto: viene selezionato subito
    Public Property DefaultValue As Object
        Get
            Return _DefaultValue
        End Get
        Set(value As Object)
            _DefaultValue = value
            SelectedValue = value
        End Set
    End Property

    ' n = lunghezza del valore piu' lungo ammesso
    Public Sub Definisci_MaxLenght(ByVal n As Integer)
        MaxLength = Math.Max(0, n)
        If n > 0 Then Width = Math.Max(Width, LarghezzaCaratteri(Me, n) + SystemInformation.VerticalScrollBarWidth)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Attiva(Me)
        MyBase.OnEnter(e)
    End Sub
End Class

' casella per numeri: accetta solo valori entro i limiti e con i decimali ammessi
Public Class MyNumericBox
    Inherits TextBox
    Implements IMyControl

    Private Massimo As Double
    Private Minimo As Double
    Private Decimali As Integer

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property DataField As String
    Public Property lblControlReference As MyLabel

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        TextAlign = HorizontalAlignment.Right
        Width = CInt(100 * MyGlobalScreen_Width_FattoreMoltiplicativo * fattore)
    End Sub

    ' massimo 0 = nessun limite superiore
    Public Sub Definisci_Limiti(ByVal massimo As Double, ByVal minimo As Double, ByVal decimali As Integer)
        Me.Massimo = massimo
        Me.Minimo = minimo
        Me.Decimali = Math.Max(0, decimali)
        Width = LarghezzaCaratteri(Me, Math.Truncate(Math.Abs(massimo)).ToString.Length + Me.Decimali + 2)
    End Sub

    Private Function Valido(ByVal testo As String) As Boolean
        If testo = "" OrElse (testo = "-" AndAlso Minimo < 0) Then Return True
        Dim sep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim valore As Double
        If Not Double.TryParse(testo, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.CurrentCulture, valore) Then Return False
        Dim pos As Integer = testo.IndexOf(sep)
        If pos >= 0 AndAlso testo.Length - pos - sep.Length > Decimali Then Return False
        If pos >= 0 AndAlso Decimali = 0 Then Return False
        If Massimo > 0 AndAlso valore > Massimo Then Return False
        ' il minimo si controlla solo per il segno: le cifre arrivano una alla volta
        Return valore >= 0 OrElse Minimo < 0
    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If e.Handled OrElse Char.IsControl(e.KeyChar) Then Return
        Dim carattere As String = e.KeyChar
        ' punto o virgola valgono come separatore decimale
        If carattere = "." OrElse carattere = "," Then carattere = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim nuovo As String = Text.Substring(0, SelectionStart) & carattere & Text.Substring(SelectionStart + SelectionLength)
        e.Handled = True
        If Valido(nuovo) Then SelectedText = carattere
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Attiva(Me)
        MyBase.OnEnter(e)
    End Sub
End Class

Public Class MyDateBox
    Inherits DateTimePicker
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property DataField As String
    ' formato (CustomFormat) mostrato quando non c'e' data
    Public Property NoDataValue As String = "'--/--/----'"

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        Format = DateTimePickerFormat.Short
        Width = CInt(140 * MyGlobalScreen_Width_FattoreMoltiplicativo * fattore)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Attiva(Me)
        MyBase.OnEnter(e)
    End Sub

    ' sotto Mono il numero battuto in una parte della data resta in sospeso, fuori da Value, finche' la
    ' parte non e' piena: lo si mette subito in Value, come Windows; resta anche in sospeso, cosi' "1" e
    ' "8" danno 18, e un anno non ancora intero (fuori da MinDate-MaxDate) la parte lo ignora
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Not SuMono Then Return
        Const Interni = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim tipo As Type = GetType(DateTimePicker)
        Dim indice As Integer = tipo.GetField("editing_part_index", Interni).GetValue(Me)
        If indice < 0 Then Return
        Dim parte As Object = CType(tipo.GetField("part_data", Interni).GetValue(Me), Array).GetValue(indice)
        Dim qualeParte As Object = parte.GetType.GetField("date_time_part", Interni).GetValue(parte)
        tipo.GetMethod("SetPart", Interni, Nothing, {GetType(Integer), qualeParte.GetType}, Nothing).Invoke(Me, {tipo.GetField("editing_number", Interni).GetValue(Me), qualeParte})
    End Sub
End Class

Public Class MyCheckBox
    Inherits CheckBox
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property DataField As String

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        BackColor = Color.Transparent
        Size = New Size(Font.Height + 8, Font.Height + 7)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        Attiva(Me)
        MyBase.OnEnter(e)
    End Sub
End Class

Public Class MyRadioButton
    Inherits RadioButton
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione

    Public Sub New(Optional ByVal fattore As Single = 1)
        Font = FontScalato(fattore)
        BackColor = Color.Transparent
        Height = Font.Height + 7
    End Sub
End Class

' apre l'indirizzo scritto nella casella objTextLink
Public Class MyLinkLabel
    Inherits LinkLabel
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione
    Public Property objTextLink As MyTextBox

    Public Sub New(Optional ByVal fattore As Single = 1)
        AutoSize = True
        BackColor = Color.Transparent
        Font = FontScalato(fattore)
    End Sub

    Protected Overrides Sub OnLinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
        MyBase.OnLinkClicked(e)
        If objTextLink Is Nothing OrElse objTextLink.Text.Trim.Length = 0 Then Return
        ApriConSistema(objTextLink.Text.Trim)
    End Sub
End Class

' toglie la data dalla casella txtControlData: resta il formato "nessuna data"
Public Class MyLink_NoData
    Inherits LinkLabel
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer = ConfigurazioniSoftware.Constants.StandardDescriptions.NessunaData Implements IMyControl.IndiceDescrizione
    Public Property txtControlData As MyDateBox

    Public Sub New(Optional ByVal fattore As Single = 1)
        AutoSize = True
        BackColor = Color.Transparent
        Font = FontScalato(fattore)
    End Sub

    Protected Overrides Sub OnLinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
        MyBase.OnLinkClicked(e)
        If txtControlData Is Nothing Then Return
        txtControlData.Format = DateTimePickerFormat.Custom
        txtControlData.CustomFormat = txtControlData.NoDataValue
    End Sub
End Class

' riquadro: i controlli con riga e colonna vengono disposti all'interno appena aggiunti
Public Class MyPanel
    Inherits Telerik.WinControls.UI.RadGroupBox
    Implements IMyControl

    Public Property PosizioneRiga As Integer Implements IMyControl.PosizioneRiga
    Public Property PosizioneColonna As Integer Implements IMyControl.PosizioneColonna
    Public Property IndiceDescrizione As Integer Implements IMyControl.IndiceDescrizione

    Public Sub New()
        BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If Impaginazione.Riga(e.Control) > 0 Then Impaginazione.Disponi(Me, 0, False)
    End Sub
End Class

Public Class MyPanelScrollable
    Inherits Panel

    ' le griglie impaginate prendono la larghezza delle colonne entro la nuova larghezza
    Protected Overrides Sub OnResize(ByVal eventargs As EventArgs)
        MyBase.OnResize(eventargs)
        For Each g As MyDataGrid In Controls.OfType(Of MyDataGrid).Where(Function(x) x.PosizioneColonna > 0)
            Impaginazione.Dimensiona(g, 0, True)
        Next
    End Sub
End Class
