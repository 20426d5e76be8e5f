Imports Configurazioni
Imports Telerik.WinControls.UI

' Schede della collezione Libri: nuova, clona, modifica, abbandona, elimina, valori dei combo, campi nascosti.
Public Class SchedeTest

    ' Scelta collezione → Libri, layout standard → OK: la finestra di gestione
    Private Shared Function Apri(a As Automa) As GestioneForm
        Dim scelta = a.Attendi(Of SceltaCollezione)()
        a.Interfaccia(Sub()
                          CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = "Libri"
                          CType(Automa.Campo(scelta, "cmbLayout"), MyComboBox).SelectedValue = CInt(Enums.GestioneArchiviLayout.Standard)
                      End Sub)
        a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
        Dim f = a.Attendi(Of GestioneForm)()
        ' Sotto Mono le chiamate dal test possono arrivare durante il Load: si attende la sua fine
        ' (OriginalWidth è l'ultima misura presa, poi viene caricata la prima scheda)
        Do Until CInt(Automa.Campo(f, "OriginalWidth")) <> 0
            Threading.Thread.Sleep(100)
        Loop
        Threading.Thread.Sleep(300)
        Do While Pannello(f).IsFirstArticolo
            Threading.Thread.Sleep(100)
        Loop
        Return f
    End Function

    Private Shared Function Pannello(f As GestioneForm) As Gestione
        Return CType(Automa.Campo(f, "EditingForm"), Gestione)
    End Function

    ' L'editor legato alla colonna (Codice, C2, C3, ...)
    Private Shared Function Ed(f As GestioneForm, campo As String) As Control
        Return Automa.Discendenti(Pannello(f)).First(Function(c) CStr(c.GetType().GetProperty("DataField")?.GetValue(c)) = campo)
    End Function

    ' Un pulsante della barra; senza attesa quando apre un messaggio
    Private Shared Sub Premi(a As Automa, f As GestioneForm, pulsante As String, Optional attendi As Boolean = True)
        Dim b = CType(Automa.Campo(f, pulsante), CommandBarButton)
        If attendi Then a.Interfaccia(Sub() b.PerformClick()) Else a.Avvia(Sub() b.PerformClick())
    End Sub

    Private Shared Function Testo(a As Automa, f As GestioneForm, campo As String) As String
        Dim t As String = Nothing
        a.Interfaccia(Sub() t = Ed(f, campo).Text)
        Return t
    End Function

    Private Shared Function Archivio(a As Automa, Optional n As Integer = 1) As DataTable
        Dim dt As New DataTable
        dt.ReadXml(Path.Combine(a.Cartella, "Archivi", "Libri", String.Format("Archivio_{0}.xml", n)))
        Return dt
    End Function

    ' Ogni tipo di campo della scheda
    Private Shared Sub Compila(a As Automa, f As GestioneForm, titolo As String, Optional autore As String = "Umberto Eco")
        a.Interfaccia(Sub()
                          Ed(f, "C2").Text = titolo
                          Ed(f, "C3").Text = autore
                          Ed(f, "C4").Text = "1980"
                          Ed(f, "C5").Text = "Bompiani"
                          Ed(f, "C6").Text = "503"
                          CType(Ed(f, "C7"), MyComboBox).SelectedValue = "Romanzo"
                          CType(Ed(f, "C8"), MyDateBox).Value = New Date(2020, 5, 4)
                          CType(Ed(f, "C9"), MyCheckBox).Checked = True
                          Ed(f, "C10").Text = "12"
                          Ed(f, "C11").Text = "Prima edizione"
                          Ed(f, "C12").Text = "scheda.pdf"
                          Ed(f, "C13").Text = "https://example.org/rosa"
                      End Sub)
    End Sub

    ' Lavoro 4: nuova scheda con ogni tipo di campo, salvata; 178 per un titolo già presente, 177 per un titolo
    ' vuoto; al riavvio la scheda c'è.
    <Fact>
    Public Sub Nuovo_OgniTipoDiCampo_ControlliEDopoIlRiavvio()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     Compila(a, f, "Il nome della rosa")
                     Premi(a, f, "tlbBtnSalva")
                     Premi(a, f, "tlbBtnNuovo")
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Il nome della rosa ")
                     Premi(a, f, "tlbBtnSalva", False)
                     Assert.Contains("'Titolo' è già presente in un'altra scheda", a.Messaggio())
                     a.Interfaccia(Sub() Ed(f, "C2").Text = " ")
                     Premi(a, f, "tlbBtnSalva", False)
                     Assert.Contains("'Titolo' è un campo obbligatorio", a.Messaggio())
                     Assert.Equal(1, Archivio(a).Rows.Count)
                 End Sub)
        Dim b As New Automa(a.Cartella)
        b.Esegui(Sub()
                     Dim f = Apri(b)
                     Dim valori As New List(Of Object)
                     b.Interfaccia(Sub()
                                       valori.AddRange({"Codice", "C2", "C3", "C4", "C5", "C6", "C10", "C11", "C12", "C13"}.Select(Function(c) Ed(f, c).Text))
                                       valori.Add(CType(Ed(f, "C7"), MyComboBox).SelectedValue)
                                       valori.Add(CType(Ed(f, "C8"), MyDateBox).Value.Date)
                                       valori.Add(CType(Ed(f, "C9"), MyCheckBox).Checked)
                                   End Sub)
                     Assert.Equal(New Object() {"1", "Il nome della rosa", "Umberto Eco", "1980", "Bompiani", "503", "12", "Prima edizione", "scheda.pdf", "https://example.org/rosa",
                                                "Romanzo", New Date(2020, 5, 4), True}, valori.ToArray())
                 End Sub)
    End Sub
End Class
