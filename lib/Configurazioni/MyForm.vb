' Form e UserControl di base delle finestre del programma.

Public Class MyForm
    Inherits Form

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Public Sub New()
        KeyPreview = True
    End Sub

    ' centra la finestra nell'area di lavoro del monitor attivo
    Public Sub CenterToActiveScreen()
        Dim area As Rectangle = MyUiScale.ActiveMonitor.WorkingArea
        StartPosition = FormStartPosition.Manual
        Location = New Point(area.Left + (area.Width - Width) \ 2, area.Top + Math.Max(0, (area.Height - Height) \ 2))
    End Sub

    ' Mono, all'avvio del ciclo di una finestra modale (dopo il suo Load), disabilita le finestre gia'
    ' create, anche quelle sue aperte nel Load con Show(Me) (Windows no): appena il ciclo gira,
    ' OnEnabledChanged riporta la finestra al suo stato Enabled
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If SuMono AndAlso Owner IsNot Nothing AndAlso Owner.Modal AndAlso Not Modal Then
            BeginInvoke(New Action(Sub() OnEnabledChanged(EventArgs.Empty)))
        End If
    End Sub

    ' Mono, finito il ciclo di una finestra modale aperta sopra questa, toglie il context all'ultima
    ' finestra che riabilita, spesso questa: con il context uguale a quello della ricerca (Nothing),
    ' Mono a ogni attivazione della ricerca riattiva questa. Distrutta la modale di sopra (a ciclo
    ' finito), le si rende il suo.
    ' Distrutta la modale, Mono resta senza controllo col fuoco e attiva la finestra a cui X da' il
    ' fuoco anche dopo quella che il window manager ha poi attivato (la ricerca restava senza tasti):
    ' qui, come Windows, si attiva subito la proprietaria della modale
    Private Contesto As Object
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If SuMono AndAlso Modal AndAlso Enabled Then
            Dim campo = GetType(Form).GetField("context", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If Contesto Is Nothing Then Contesto = campo.GetValue(Me)
            Dim modali = CType(GetType(Form).GetField("modal_dialogs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), ArrayList)
            Dim modale = CType(modali(modali.Count - 1), Form)
            AddHandler modale.HandleDestroyed, Sub()
                                                   campo.SetValue(Me, Contesto)
                                                   Dim proprietaria = modale.Owner
                                                   If proprietaria Is Nothing OrElse Not proprietaria.Visible OrElse Not proprietaria.Enabled Then Return
                                                   Dim x11 = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
                                                   x11.GetField("ActiveWindow", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, proprietaria.Handle)
                                                   Dim messaggio = GetType(Form).Assembly.GetType("System.Windows.Forms.Msg")
                                                   Dim invia = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("SendMessage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing, {GetType(IntPtr), messaggio, GetType(IntPtr), GetType(IntPtr)}, Nothing)
                                                   invia.Invoke(Nothing, {proprietaria.Handle, [Enum].ToObject(messaggio, 6), New IntPtr(1), IntPtr.Zero})
                                               End Sub
        End If
    End Sub
End Class

' i tasti premuti nei controlli contenuti arrivano anche a KeyDown/KeyPress di questo controllo,
' come in una form con KeyPreview
Public Class MyUserControl
    Inherits UserControl

    Private ReadOnly Collegati As New HashSet(Of Control)

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        Collega(e.Control)
    End Sub

    Private Sub Collega(ByVal ctrl As Control)
        If Not Collegati.Add(ctrl) Then Return
        AddHandler ctrl.KeyDown, AddressOf Figlio_KeyDown
        AddHandler ctrl.KeyPress, AddressOf Figlio_KeyPress
        ' entro i soli contenitori semplici: i figli di un controllo composto non hanno tasti propri
        If TypeOf ctrl Is Panel OrElse TypeOf ctrl Is GroupBox Then
            AddHandler ctrl.ControlAdded, Sub(s, ev) Collega(ev.Control)
            For Each figlio As Control In ctrl.Controls
                Collega(figlio)
            Next
        End If
    End Sub

    Private Sub Figlio_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        OnKeyDown(e)
    End Sub

    Private Sub Figlio_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        OnKeyPress(e)
    End Sub
End Class
