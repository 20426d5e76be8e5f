' Parte grafica della configurazione: costanti, descrizioni in lingua, immagini, help,
' aspetto standard e impaginazione delle maschere.
Imports System.IO
Imports System.Drawing.Drawing2D

Partial Public Class ConfigurazioniSoftware

    Public Class Constants
        ' tasti funzione
        Public Class Key
            Public Const Help As Keys = Keys.F1
            Public Const Nuovo As Keys = Keys.F2
            Public Const Clona As Keys = Keys.F3
            Public Const Ricerca As Keys = Keys.F4
            Public Const Salva As Keys = Keys.F5
            Public Const Abbandona As Keys = Keys.F6
            Public Const Elimina As Keys = Keys.F8
            Public Const PreviousItem As Keys = Keys.PageUp
            Public Const NextItem As Keys = Keys.PageDown
        End Class

        ' indici delle descrizioni dei messaggi
        Public Class Messages
            Public Const Attenzione As Integer = 100
        End Class

        ' indici delle descrizioni standard
        Public Class StandardDescriptions
            Public Const Help As Integer = 3
            Public Const Salva As Integer = 5
            Public Const Filtra As Integer = 6
            Public Const Nuovo As Integer = 7
            Public Const Clona As Integer = 8
            Public Const Trova As Integer = 10
            Public Const Abbandona As Integer = 11
            Public Const Elimina As Integer = 12
            Public Const Primo As Integer = 13
            Public Const Precedente As Integer = 14
            Public Const Successivo As Integer = 15
            Public Const Ultimo As Integer = 17
            Public Const NessunaData As Integer = 18
            Public Const OK As Integer = 49
            Public Const Annulla As Integer = 50
        End Class
    End Class

#Region " Descrizioni in lingua "

    Private Testi As Dictionary(Of Integer, String)
    Private LinguaTesti As String

    ' testo numero i dal file Lingue/<LinguaUtente>.txt (righe "indice<TAB>testo"); "" se manca
    Public Function DescrizioniInLingua(ByVal i As Integer) As String
        If Testi Is Nothing OrElse LinguaTesti <> CurrentOptions.LinguaUtente Then
            LinguaTesti = CurrentOptions.LinguaUtente
            Testi = New Dictionary(Of Integer, String)
            Dim nomeFile As String = $"{PercorsoDati}Lingue{Path.DirectorySeparatorChar}{LinguaTesti}.txt"
            If File.Exists(nomeFile) Then
                For Each riga As String In File.ReadAllLines(nomeFile, System.Text.Encoding.UTF8)
                    Dim parti() As String = riga.Split(ControlChars.Tab)
                    Dim indice As Integer
                    If parti.Length >= 2 AndAlso Integer.TryParse(parti(0).Trim, indice) Then Testi(indice) = parti(1)
                Next
            End If
        End If
        Dim testo As String = Nothing
        Return If(Testi.TryGetValue(i, testo), testo, String.Empty)
    End Function

#End Region

#Region " Immagini "

    ' al posto delle icone: un riquadro vuoto per chiave, disegnato qui
    Private ReadOnly ImmaginiToolbar As New Dictionary(Of String, Image)
    Private _imlStandard, _imlCheck As ImageList

    Private Shared Function Segnaposto(ByVal lato As Integer) As Image
        Dim bmp As New Bitmap(lato, lato)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.FillRectangle(New SolidBrush(Color.FromArgb(226, 232, 240)), 1, 1, lato - 3, lato - 3)
            g.DrawRectangle(Pens.SlateGray, 1, 1, lato - 3, lato - 3)
        End Using
        Return bmp
    End Function

    Public Function ToolbarImageList(ByVal key As String) As Image
        Dim img As Image = Nothing
        If Not ImmaginiToolbar.TryGetValue(key.ToUpper, img) Then
            img = Segnaposto(20)
            ImmaginiToolbar.Add(key.ToUpper, img)
        End If
        Return img
    End Function

    Public Function GetToolbarImage(ByVal key As String) As Image
        Return ToolbarImageList(key)
    End Function

    Public ReadOnly Property imlStandard As ImageList
        Get
            If _imlStandard Is Nothing Then
                _imlStandard = New ImageList With {.ImageSize = New Size(16, 16), .ColorDepth = ColorDepth.Depth32Bit}
                For Each chiave As String In {"TROVA", "SCANNER", "APRI", "ELIMINA", "PRECEDENTE", "SUCCESSIVO"}
                    _imlStandard.Images.Add(chiave, Segnaposto(16))
                Next
            End If
            Return _imlStandard
        End Get
    End Property

    ' ON: casella con segno di spunta; OFF: casella vuota
    Public ReadOnly Property imlCheck As ImageList
        Get
            If _imlCheck Is Nothing Then
                _imlCheck = New ImageList With {.ImageSize = New Size(16, 16), .ColorDepth = ColorDepth.Depth32Bit}
                Dim acceso As Image = Segnaposto(16)
                Using g As Graphics = Graphics.FromImage(acceso)
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.DrawLines(New Pen(Color.DarkGreen, 2), {New Point(4, 8), New Point(7, 11), New Point(12, 4)})
                End Using
                _imlCheck.Images.Add("ON", acceso)
                _imlCheck.Images.Add("OFF", Segnaposto(16))
            End If
            Return _imlCheck
        End Get
    End Property

#End Region

    ' apre la pagina di help dell'argomento (spazi come "_"; "" = indice) con il visualizzatore del
    ' sistema
    Public Sub Help_Avvia(ByVal argomento As String)
        Dim cartella As String = $"{PercorsoDati}Help{Path.DirectorySeparatorChar}"
        Dim pagina As String = $"{cartella}{If(argomento.Trim = "", "index", argomento.Trim.Replace(" ", "_"))}.html"
        If Not File.Exists(pagina) Then pagina = $"{cartella}index.html"
        Try
            ApriConSistema(pagina)
        Catch ex As System.ComponentModel.Win32Exception
            ' nessun visualizzatore associato alle pagine html
            Trace.WriteLine($"Help: {pagina}: {ex.Message}")
        End Try
    End Sub

#Region " Aspetto e impaginazione "

    ' aspetto standard della finestra; s, se indicato, e' il titolo
    Public Sub DefinizioneObjStd(ByVal frm As Control, ByVal s As String)
        frm.Font = FontStd.Label
        frm.BackColor = Color.FromArgb(240, 244, 248)
        If TypeOf frm Is Form Then
            DirectCast(frm, Form).KeyPreview = True
            DirectCast(frm, Form).AutoScaleMode = AutoScaleMode.None
        End If
        If Not String.IsNullOrEmpty(s) Then frm.Text = s
    End Sub

    ' testi e posizioni di tutti i controlli del contenitore (riquadri compresi); le misure le danno
    ' questa impaginazione e i fattori dello schermo, quindi il carattere standard che il contenitore
    ' riceve poi dalla finestra non lo riscala (AutoScaleMode.Font lo ingrandiva, figli compresi)
    Public Sub ConfigurazioneStandardOggetti(ByVal container As Control, ByVal opzioni As Object)
        If TypeOf container Is ContainerControl Then DirectCast(container, ContainerControl).AutoScaleMode = AutoScaleMode.None
        ImpostaTesti(container, Me)
        Disponi(container, 0, False)
    End Sub

    ' come sopra per un contenitore figlio, che prima prende l'altezza lasciata dal padre;
    ' rate = percentuale di riduzione rispetto alla prima volta
    Public Sub ConfigurazioneStandardOggettiChild(ByVal parent As Control, ByVal child As Control, ByVal opzioni As Object, ByVal rate As Integer)
        child.Height = parent.ClientSize.Height - child.Top
        ImpostaTesti(child, Me)
        Disponi(child, rate, True)
    End Sub

    ' un solo oggetto: la toolbar prende la larghezza della finestra, gli altri il rate
    Public Sub ConfigurazioneStandardSingleObj(ByVal form As Control, ByVal obj As Control, ByVal opzioni As Object, ByVal rate As Integer)
        If TypeOf obj Is MyBubbleBar Then
            obj.Width = form.ClientSize.Width
        Else
            Dimensiona(obj, rate, True)
            If TypeOf obj Is MyPanel Then Disponi(obj, rate, True)
        End If
    End Sub

#End Region

End Class
