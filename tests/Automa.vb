Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Avvia il programma come l'utente (Avvio.Main su una copia di data/) in un thread dell'interfaccia,
''' e lo guida da un altro thread: attende le finestre, agisce sui controlli, chiude.
''' </summary>
Public Class Automa
    Public ReadOnly Cartella As String
    Private ReadOnly Errori As New List(Of Exception)

    Public Sub New()
        Cartella = CopiaDati()
    End Sub

    ''' <summary>La cartella data/ del progetto copiata in una cartella temporanea.</summary>
    Public Shared Function CopiaDati() As String
        Dim radice = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(radice, "data", "Cataloghi.xml"))
            radice = Path.GetDirectoryName(radice.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim destinazione = Path.Combine(Path.GetTempPath(), "collezioni_" & Guid.NewGuid().ToString("N"))
        For Each origine In Directory.GetFiles(Path.Combine(radice, "data"), "*", SearchOption.AllDirectories)
            Dim nome = destinazione & origine.Substring(Path.Combine(radice, "data").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(nome))
            File.Copy(origine, nome)
        Next
        Return destinazione & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Esegue Avvio.Main e, mentre gira, lo script; alla fine il programma deve essere chiuso.</summary>
    Public Sub Esegui(script As Action)
        ' Un controllo del thread del programma, per fermarne il ciclo dei messaggi (sotto)
        Dim ancora As New Control()
        Dim programma As New Thread(Sub()
                                        Try
                                            ancora.CreateControl()
                                            Avvio.Main({Cartella})
                                        Catch ex As Exception
                                            Registra(ex)
                                        End Try
                                    End Sub)
        ' Le finestre rimaste da prove precedenti (di thread finiti) non sono di questo avvio
        Vecchie.Clear()
        Vecchie.AddRange(Finestre())
        programma.SetApartmentState(ApartmentState.STA)
        AddHandler Application.ThreadException, Sub(s, e) Registra(e.Exception)
        programma.Start()
        Try
            script()
        Finally
            ' Si chiude una finestra alla volta, dalla più recente, senza attese bloccanti:
            ' una modale va chiusa prima della finestra che l'ha aperta
            Dim limite = Date.Now.AddSeconds(15)
            Do While programma.IsAlive AndAlso Date.Now < limite
                Dim finestra = Finestre().FirstOrDefault(Function(f) Not f.IsDisposed)
                If finestra Is Nothing Then Exit Do
                finestra.BeginInvoke(New Action(Sub() finestra.Close()))
                Dim attesa = Date.Now.AddSeconds(3)
                Do While Finestre().Contains(finestra) AndAlso Not finestra.IsDisposed AndAlso Date.Now < attesa
                    Thread.Sleep(100)
                Loop
            Loop
            If Not programma.Join(5000) AndAlso Finestre().Count > 0 Then Finestre().Last().BeginInvoke(New Action(Sub() Application.ExitThread()))
            ' Sotto Mono il WM_QUIT della finestra principale chiusa può andare alla sua finestra già distrutta e perdersi,
            ' e il programma resta nel ciclo dei messaggi senza finestre: lo si manda alla finestra del thread
            If Not programma.Join(5000) Then
                Dim messaggi = GetType(Control).Assembly.GetType("System.Windows.Forms.Msg")
                GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {GetType(IntPtr), messaggi, GetType(IntPtr), GetType(IntPtr)}, Nothing).
                    Invoke(Nothing, {ancora.Handle, [Enum].ToObject(messaggi, &H12), IntPtr.Zero, IntPtr.Zero})
            End If
            ' Sotto Mono le finestre di proprietà di una modale chiusa (SearchForm) restano nell'elenco
            If programma.Join(10000) Then
                For Each f In Finestre()
                    f.Dispose()
                Next
            End If
        End Try
        If Errori.Count > 0 Then Throw New Exception("Errore nel programma", Errori(0))
    End Sub

    Private Sub Registra(ex As Exception)
        SyncLock Errori
            Errori.Add(ex)
        End SyncLock
    End Sub

    Private ReadOnly Vecchie As New List(Of Form)

    Private Function Finestre() As List(Of Form)
        Dim elenco As New List(Of Form)
        Try
            For Each f As Form In Application.OpenForms
                If Not Vecchie.Contains(f) Then elenco.Add(f)
            Next
        Catch ex As InvalidOperationException
        End Try
        elenco.Reverse()
        Return elenco
    End Function

    ''' <summary>Attende la finestra aperta più recente del tipo dato.</summary>
    Public Function Attendi(Of T As Form)(Optional secondi As Integer = 30) As T
        Dim limite = Date.Now.AddSeconds(secondi)
        Do
            If Errori.Count > 0 Then Throw New Exception("Errore nel programma", Errori(0))
            ' Il controllo gira nel thread dell'interfaccia, quindi mai a metà di un Load.
            ' sotto Mono, mentre la finestra si crea, InvokeRequired è False e Invoke girerebbe qui
            For Each f In Finestre().OfType(Of T)().Where(Function(x) x.IsHandleCreated AndAlso x.InvokeRequired)
                Dim visibile As Boolean
                Try
                    ' sotto Mono il Load può non essere finito finché Shown non è stato sollevato
                    Dim mostrato = GetType(Form).GetField("shown_raised", BindingFlags.NonPublic Or BindingFlags.Instance)
                    visibile = CBool(f.Invoke(Function() f.Visible AndAlso (mostrato Is Nothing OrElse CBool(mostrato.GetValue(f)))))
                Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                End Try
                If visibile Then Return f
            Next
            Thread.Sleep(100)
        Loop While Date.Now < limite
        Throw New TimeoutException("Finestra non aperta: " & GetType(T).Name)
    End Function

    ''' <summary>Attende una finestra di messaggio e ne restituisce il testo dopo averla chiusa con il pulsante dato.</summary>
    Public Function Messaggio(Optional risposta As DialogResult = DialogResult.OK) As String
        Dim f = Attendi(Of Form)()
        Dim limite = Date.Now.AddSeconds(30)
        Do Until f.GetType().Name = "MessageBoxForm" OrElse Date.Now > limite
            Thread.Sleep(100)
            f = Attendi(Of Form)()
        Loop
        Dim testo As String = Nothing
        Interfaccia(Sub()
                        testo = String.Join(" ", Discendenti(f).Select(Function(c) c.Text).Concat({CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f))}))
                        f.DialogResult = risposta
                    End Sub)
        Return testo
    End Function

    ''' <summary>Esegue l'azione nel thread dell'interfaccia e ne attende la fine.</summary>
    Public Sub Interfaccia(azione As Action)
        Dim f = Finestre().FirstOrDefault()
        If f Is Nothing Then Exit Sub
        f.Invoke(azione)
    End Sub

    ''' <summary>Avvia l'azione nel thread dell'interfaccia senza attenderla (apre finestre modali).</summary>
    Public Sub Avvia(azione As Action)
        ' sotto Mono un'eccezione in BeginInvoke andrebbe persa: la si registra
        Finestre().First().BeginInvoke(New Action(Sub()
                                                      Try
                                                          azione()
                                                      Catch ex As Exception
                                                          Registra(ex)
                                                      End Try
                                                  End Sub))
        Thread.Sleep(300)
    End Sub

    Public Shared Function Discendenti(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Discendenti(x)))
    End Function

    ''' <summary>Un campo privato di un oggetto.</summary>
    Public Shared Function Campo(oggetto As Object, nome As String) As Object
        Dim t = oggetto.GetType()
        Do Until t Is Nothing
            Dim f = t.GetField(nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If f IsNot Nothing Then Return f.GetValue(oggetto)
            Dim p = t.GetProperty(nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If p IsNot Nothing Then Return p.GetValue(oggetto)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(nome)
    End Function

    ''' <summary>Chiama un metodo privato.</summary>
    Public Shared Function Chiama(oggetto As Object, nome As String, ParamArray argomenti As Object()) As Object
        Return oggetto.GetType().GetMethod(nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(oggetto, argomenti)
    End Function

    <DllImport("libX11")> Private Shared Function XSetInputFocus(d As IntPtr, w As IntPtr, revert As Integer, tempo As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Friend Shared Function XFlush(d As IntPtr) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XKeysymToKeycode(d As IntPtr, keysym As IntPtr) As Byte
    End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeKeyEvent(d As IntPtr, codice As UInteger, premuto As Boolean, ritardo As UIntPtr) As Integer
    End Function

    Friend Shared Function Display() As IntPtr
        Return CType(GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11").GetField("DisplayHandle", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IntPtr)
    End Function

    ''' <summary>Tasti veri dal server X alla finestra f (keysym: Invio FF0D, Tab FF09, Esc FF1B, F1 FFBE, F2 FFBF, F5 FFC2; lettere e
    ''' cifre = ASCII, le maiuscole con Maiuscolo sinistro FFE1 premuto attorno). Xvfb non ha window manager:
    ''' il fuoco alla finestra lo do io, come lui al clic.</summary>
    Public Sub Tasti(f As Form, ParamArray keysym As Integer())
        For Each k In keysym
            Dim maiuscolo = k < &H100 AndAlso Char.IsUpper(ChrW(k))
            ' il Maiuscolo arriva al programma prima della lettera, in un giro a sé
            If maiuscolo Then Premi(f, &HFFE1, True)
            Premi(f, k, True)
            Premi(f, k, False)
            If maiuscolo Then Premi(f, &HFFE1, False)
            Thread.Sleep(200)
        Next
        Thread.Sleep(500)
    End Sub

    ' Un tasto premuto o rilasciato nella finestra f, poi il tempo perché il programma lo riceva
    Private Sub Premi(f As Form, keysym As Integer, premuto As Boolean)
        Interfaccia(Sub()
                        Dim d = Display()
                        XSetInputFocus(d, f.Handle, 2, IntPtr.Zero)
                        XTestFakeKeyEvent(d, XKeysymToKeycode(d, New IntPtr(keysym)), premuto, UIntPtr.Zero)
                        XFlush(d)
                    End Sub)
        Thread.Sleep(50)
    End Sub

    ''' <summary>Clic vero del mouse (xdotool) nel punto dello schermo calcolato nel thread dell'interfaccia.</summary>
    Public Sub Clic(punto As Func(Of Point))
        Dim p As Point
        Interfaccia(Sub() p = punto())
        Process.Start("xdotool", String.Format("mousemove {0} {1} click 1", p.X, p.Y)).WaitForExit()
        Thread.Sleep(300)
    End Sub

    ''' <summary>Batte il valore coi tasti veri nella cella corrente (una combo) della griglia della finestra f.
    ''' Poi Tab passa alla cella accanto e la combo se ne va: un clic dov'era sceglie di nuovo la cella lì sotto.
    ''' Poi Esc nella combo (col fuoco dato dal clic) la toglie e la griglia tiene la tastiera: le lettere battute
    ''' modificano di nuovo la cella.</summary>
    Public Sub BattiNellaCombo(f As Form, griglia As DataGridView, valore As String)
        Dim lettere = valore.Select(Function(c) AscW(c)).ToArray()
        Tasti(f, lettere)
        Aspetta(Function() griglia.EditingControl?.Text = valore)
        Dim cella As DataGridViewCell = Nothing
        Dim combo As Point
        Interfaccia(Sub()
                        cella = griglia.CurrentCell
                        combo = griglia.EditingControl.PointToScreen(New Point(10, 10))
                    End Sub)
        Tasti(f, &HFF09)
        Clic(Function() combo)
        Interfaccia(Sub() Assert.Equal(cella, griglia.CurrentCell))
        Tasti(f, AscW("X"))
        Clic(Function() combo)
        Tasti(f, &HFF1B)
        Tasti(f, lettere)
        Aspetta(Function() griglia.EditingControl?.Text = valore)
    End Sub

    ''' <summary>Riusa la cartella di un avvio precedente (riavvio sugli stessi dati).</summary>
    Public Sub New(cartella As String)
        Me.Cartella = cartella
    End Sub

    ''' <summary>Attende che la condizione, letta nel thread dell'interfaccia, diventi vera.</summary>
    Public Sub Aspetta(condizione As Func(Of Boolean))
        Dim limite = Date.Now.AddSeconds(30)
        Dim ok As Boolean
        Do
            Interfaccia(Sub() ok = condizione())
            If ok Then Return
            Thread.Sleep(100)
        Loop While Date.Now < limite
        Throw New TimeoutException("Condizione non verificata")
    End Sub

    ''' <summary>Apre "Libri" nella disposizione Standard e restituisce il pannello di modifica, a Load finito.</summary>
    Public Function ApriLibri() As Gestione
        Dim scelta = Attendi(Of SceltaCollezione)()
        Aspetta(Function() CType(Campo(scelta, "cmbCollezione"), Configurazioni.MyComboBox).SelectedValue IsNot Nothing)
        Interfaccia(Sub()
                        CType(Campo(scelta, "cmbCollezione"), Configurazioni.MyComboBox).SelectedValue = "Libri"
                        CType(Campo(scelta, "cmbLayout"), Configurazioni.MyComboBox).SelectedValue = CInt(Configurazioni.Enums.GestioneArchiviLayout.Standard)
                    End Sub)
        Avvia(Sub() CType(Campo(scelta, "btnOK"), Configurazioni.MyButton).PerformClick())
        Dim gf = Attendi(Of GestioneForm)()
        Dim g As Gestione = Nothing
        Interfaccia(Sub() g = CType(Campo(gf, "EditingForm"), Gestione))
        ' Fine del Load: OriginalWidth è impostato e il record nuovo iniziale è già caricato
        Aspetta(Function() CInt(Campo(gf, "OriginalWidth")) > 0 AndAlso Not g.IsFirstArticolo)
        Return g
    End Function

    ''' <summary>Nella finestra di scelta file di Mono scrive il percorso e preme "Open".</summary>
    Public Sub ScegliFile(percorso As String)
        Dim limite = Date.Now.AddSeconds(30)
        Dim d = Attendi(Of Form)()
        Do Until d.GetType().Name = "DialogForm"
            If Date.Now > limite Then Throw New TimeoutException("Nessuna scelta file")
            Thread.Sleep(100)
            d = Attendi(Of Form)()
        Loop
        Interfaccia(Sub()
                        Dim dialogo = Campo(d, "owner")
                        CType(Campo(dialogo, "fileNameComboBox"), ComboBox).Text = percorso
                        CType(Campo(dialogo, "openSaveButton"), Button).PerformClick()
                    End Sub)
        Thread.Sleep(300)
    End Sub

    ''' <summary>Mette in testa al PATH un finto xdg-open che annota il suo argomento nel file restituito.</summary>
    Public Shared Function FintoXdgOpen() As String
        Dim cartella = Path.Combine(Path.GetTempPath(), "collezioni_xdg")
        Directory.CreateDirectory(cartella)
        Dim script = Path.Combine(cartella, "xdg-open")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" >> ""$COLLEZIONI_APERTI""" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim registro = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("COLLEZIONI_APERTI", registro)
        Dim percorso = Environment.GetEnvironmentVariable("PATH")
        If Not percorso.StartsWith(cartella & ":") Then Environment.SetEnvironmentVariable("PATH", cartella & ":" & percorso)
        Return registro
    End Function

    ''' <summary>L'argomento dell'unica apertura annotata dal finto xdg-open.</summary>
    Public Shared Function Aperto(registro As String) As String
        Dim limite = Date.Now.AddSeconds(10)
        Do While New FileInfo(registro).Length = 0 AndAlso Date.Now < limite
            Thread.Sleep(100)
        Loop
        Return File.ReadAllLines(registro).Single()
    End Function
End Class
