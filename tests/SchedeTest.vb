Imports Configurazioni
Imports Telerik.WinControls.UI

' Schede della collezione Libri: nuova, clona, modifica, abbandona, elimina, valori dei combo, campi nascosti.
Public Class SchedeTest

    ' Scelta collezione → Libri, layout standard → OK: la finestra di gestione
    Private Shared Function Apri(a As Automa) As GestioneForm
        ' Unlike the search tests, layout is always Standard here and there is no wait for the
        ' combo binding.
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
        ' Polls the panel's IsFirstArticolo flag until it is False. Only then does the helper
        ' return the form to callers that read the editors.
        Do While Pannello(f).IsFirstArticolo
            Threading.Thread.Sleep(100)
        Loop
        Return f
    End Function

    Private Shared Function Pannello(f As GestioneForm) As Gestione
        ' The editing panel held in EditingForm. Ed and the visibility checks search its
        ' descendants.
        Return CType(Automa.Campo(f, "EditingForm"), Gestione)
    End Function

    ' L'editor legato alla colonna (Codice, C2, C3, ...)
    Private Shared Function Ed(f As GestioneForm, campo As String) As Control
        ' Searches every descendant for the first control whose DataField property, read by
        ' reflection, equals campo. Types without that property give Nothing, so they never match.
        ' A field with no editor makes First throw.
        Return Automa.Discendenti(Pannello(f)).First(Function(c) CStr(c.GetType().GetProperty("DataField")?.GetValue(c)) = campo)
    End Function

    ' Un pulsante della barra; senza attesa quando apre un messaggio. Un messaggio inatteso fa fallire il test.
    Private Shared Sub Premi(a As Automa, f As GestioneForm, pulsante As String, Optional attendi As Boolean = True)
        Clic(a, f, CType(Automa.Campo(f, pulsante), CommandBarButton), attendi)
    End Sub

    Private Shared Sub Clic(a As Automa, f As GestioneForm, b As CommandBarButton, Optional attendi As Boolean = True)
        ' BeginInvoke queues the click on the UI thread. With attendi, the helper waits up to 30
        ' seconds for it to finish. If it doesn't, an open message is answered with OK and its
        ' text goes into the TimeoutException. Without attendi, a 300 ms pause lets the message
        ' open before Rispondi.
        Dim r = f.BeginInvoke(New Action(Sub() b.PerformClick()))
        If Not attendi Then
            Threading.Thread.Sleep(300)
        ElseIf Not r.AsyncWaitHandle.WaitOne(30000) Then
            Throw New TimeoutException(Rispondi(a, DialogResult.OK))
        End If
    End Sub

    ' Risponde al messaggio e lascia finire l'azione che lo ha aperto
    Private Shared Function Rispondi(a As Automa, risposta As DialogResult) As String
        ' Returns the message text so callers can check it with Assert.Contains.
        Dim t = a.Messaggio(risposta)
        Threading.Thread.Sleep(500)
        Return t
    End Function

    Private Shared Function Testo(a As Automa, f As GestioneForm, campo As String) As String
        Dim t As String = Nothing
        ' Reads the editor's text on the UI thread.
        a.Interfaccia(Sub() t = Ed(f, campo).Text)
        Return t
    End Function

    Private Shared Function Archivio(a As Automa, Optional n As Integer = 1) As DataTable
        Dim dt As New DataTable
        ' Reads the file from disk, so it reflects only saved data. n = 1 is the table of codes
        ' 1–500.
        dt.ReadXml(Path.Combine(a.Cartella, "Archivi", "Libri", String.Format("Archivio_{0}.xml", n)))
        Return dt
    End Function

    Private Shared Function Codici(a As Automa, Optional n As Integer = 1) As Double()
        Return Archivio(a, n).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Codice"))).ToArray()
    End Function

    ' Valori/<campo>.xml, in ordine
    Private Shared Function Valori(a As Automa, campo As String) As String()
        Dim dt As New DataTable
        dt.ReadXml(Path.Combine(a.Cartella, "Archivi", "Libri", "Valori", campo & ".xml"))
        ' Sorting with the default string order makes comparisons independent of file order, e.g.
        ' {"Italo Calvino", "U. Eco"}.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Valore"))).OrderBy(Function(v) v).ToArray()
    End Function

    ' I testi della colonna nell'elenco della ricerca
    Private Shared Function Elenco(a As Automa, f As GestioneForm, campo As String) As String()
        Dim testi As String() = Nothing
        a.Interfaccia(Sub()
                          Dim g As DataGridView = CType(Automa.Campo(f, "SearchControl"), Ricerca.Articolo).gridRicerca
                          Dim col = g.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.DataPropertyName = campo)
                          ' FormattedValue gives the text as the grid shows it, row by row.
                          testi = g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(col.Index).FormattedValue)).ToArray()
                      End Sub)
        Return testi
    End Function

    ' Archivio di partenza: schede (codice, titolo, autore) nelle tabelle di 500 codici, autori in Valori/3.xml
    Private Shared Sub Prepara(a As Automa, ParamArray schede As (Codice As Integer, Titolo As String, Autore As String)())
        Dim cartella = Path.Combine(a.Cartella, "Archivi", "Libri")
        Directory.CreateDirectory(Path.Combine(cartella, "Valori"))
        ' Cards are grouped by table Ceiling(Codice / 500): code 500 goes to Archivio_1 and 501 to
        ' Archivio_2.
        For Each tabella In schede.GroupBy(Function(x) CInt(Math.Ceiling(x.Codice / 500)))
            Dim dt As New DataTable("Archivio")
            dt.Columns.Add("Codice", GetType(Double))
            ' Only Codice is typed. C2 and C3 are untyped, so they stay String.
            dt.Columns.Add("C2")
            dt.Columns.Add("C3")
            For Each x In tabella
                dt.Rows.Add(x.Codice, x.Titolo, x.Autore)
            Next
            dt.WriteXml(Path.Combine(cartella, String.Format("Archivio_{0}.xml", tabella.Key)), XmlWriteMode.WriteSchema)
        Next
        Dim autori As New DataTable("Valori")
        autori.Columns.Add("Valore")
        ' Distinct keeps one entry per author in first-seen order. Two Eco cards give one value.
        For Each autore In schede.Select(Function(x) x.Autore).Distinct()
            autori.Rows.Add(autore)
        Next
        autori.WriteXml(Path.Combine(cartella, "Valori", "3.xml"), XmlWriteMode.WriteSchema)
    End Sub

    ' Ogni tipo di campo della scheda
    Private Shared Sub Compila(a As Automa, f As GestioneForm, titolo As String, Optional autore As String = "Umberto Eco")
        a.Interfaccia(Sub()
                          Ed(f, "C2").Text = titolo
                          Ed(f, "C3").Text = autore
                          Ed(f, "C4").Text = "1980"
                          Ed(f, "C5").Text = "Bompiani"
                          Ed(f, "C6").Text = "503"
                          ' The fixed-value combo is set by SelectedValue, the date editor by
                          ' Value and the checkbox by Checked. The other fields take their text
                          ' directly.
                          CType(Ed(f, "C7"), MyComboBox).SelectedValue = "Altro"
                          CType(Ed(f, "C8"), MyDateBox).Value = New Date(2020, 5, 4)
                          CType(Ed(f, "C9"), MyCheckBox).Checked = True
                          Ed(f, "C10").Text = "12"
                          Ed(f, "C11").Text = "Prima edizione"
                          Ed(f, "C12").Text = "scheda.pdf"
                          Ed(f, "C13").Text = "https://example.org/rosa"
                      End Sub)
    End Sub

    ' Lavoro 4: nuova scheda con ogni tipo di campo, salvata; 178 per un titolo già presente, 177 per un titolo
    ' vuoto; il combo fisso non toccato resta vuoto; al riavvio la scheda c'è.
    <Fact>
    Public Sub Nuovo_OgniTipoDiCampo_ControlliEDopoIlRiavvio()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     Compila(a, f, "Il nome della rosa")
                     Premi(a, f, "tlbBtnSalva")
                     ' The first save gets code 1 and shows up in the list.
                     Assert.Equal({"Il nome della rosa"}, Elenco(a, f, "C2"))
                     Premi(a, f, "tlbBtnNuovo")
                     Assert.Equal("", Testo(a, f, "C7"))
                     ' The trailing space still counts as a duplicate of the saved title, so the
                     ' check ignores it.
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Il nome della rosa ")
                     Premi(a, f, "tlbBtnSalva", False)
                     Assert.Contains("'Titolo' è già presente in un'altra scheda", Rispondi(a, DialogResult.OK))
                     a.Interfaccia(Sub() Ed(f, "C2").Text = " ")
                     Premi(a, f, "tlbBtnSalva", False)
                     Assert.Contains("'Titolo' è un campo obbligatorio", Rispondi(a, DialogResult.OK))
                     ' Both rejected saves left the file with one card.
                     Assert.Equal(1, Archivio(a).Rows.Count)
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Lessico famigliare")
                     Premi(a, f, "tlbBtnSalva")
                     ' The card saved after New has code 2. Its fixed combo, never set, is stored
                     ' empty.
                     Assert.Equal("", Archivio(a).Select("Codice = 2")(0)("C7").ToString)
                 End Sub)
        ' A second Automa on the same folder restarts the program over the saved archive, which
        ' opens on card 1.
        Dim b As New Automa(a.Cartella)
        b.Esegui(Sub()
                     Dim f = Apri(b)
                     Dim valori As New List(Of Object)
                     b.Interfaccia(Sub()
                                       valori.AddRange({"Codice", "C2", "C3", "C4", "C5", "C6", "C10", "C11", "C12", "C13"}.Select(Function(c) Ed(f, c).Text))
                                       valori.Add(CType(Ed(f, "C7"), MyComboBox).SelectedValue)
                                       ' Only the date part is compared, so a time component in
                                       ' Value doesn't matter.
                                       valori.Add(CType(Ed(f, "C8"), MyDateBox).Value.Date)
                                       valori.Add(CType(Ed(f, "C9"), MyCheckBox).Checked)
                                   End Sub)
                     Assert.Equal(New Object() {"1", "Il nome della rosa", "Umberto Eco", "1980", "Bompiani", "503", "12", "Prima edizione", "scheda.pdf", "https://example.org/rosa",
                                                "Altro", New Date(2020, 5, 4), True}, valori.ToArray())
                 End Sub)
    End Sub

    ' Lavoro 5: CLONA copia la scheda aperta; salvata è una scheda nuova con gli stessi valori
    <Fact>
    Public Sub Clona_NuovaSchedaConGliStessiValori()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il pendolo di Foucault", "Umberto Eco"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     ' The year is set without saving, so only the clone carries 1980.
                     a.Interfaccia(Sub() Ed(f, "C4").Text = "1980")
                     Premi(a, f, "tlbBtnClona")
                     ' The clone has no code until it is saved.
                     Assert.Equal("", Testo(a, f, "Codice"))
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Il nome della rosa (copia)")
                     Premi(a, f, "tlbBtnSalva")
                     ' The saved clone gets 3, the next code after the highest existing one (2).
                     Assert.Equal("3", Testo(a, f, "Codice"))
                     Dim dt = Archivio(a)
                     Dim copia = dt.Select("Codice = 3")(0), originale = dt.Select("Codice = 1")(0)
                     Assert.Equal({"Il nome della rosa (copia)", "Umberto Eco", "1980"}, {copia("C2"), copia("C3"), copia("C4").ToString})
                     Assert.Equal("Il nome della rosa", originale("C2"))
                     Assert.Equal(3, Elenco(a, f, "C2").Length)
                 End Sub)
    End Sub

    ' Lavoro 6: la modifica salvata è nella tabella globale, nel file dell'archivio e nell'elenco della ricerca
    <Fact>
    Public Sub Modifica_NellaTabellaNelFileENellElenco()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il barone rampante", "Italo Calvino"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     a.Interfaccia(Sub()
                                       Ed(f, "C2").Text = "Il nome della rosa (1980)"
                                       Ed(f, "C6").Text = "503"
                                   End Sub)
                     Premi(a, f, "tlbBtnSalva")
                     Dim globale As Object() = Nothing
                     ' Reads the program's in-memory table on the UI thread. Positions 1 and 5
                     ' hold C2 and C6.
                     a.Interfaccia(Sub() globale = CType(Automa.Campo(f, "GestioneArchivi"), Archivi).dtGestioneGlobale.Select("Codice = 1")(0).ItemArray)
                     Assert.Equal({"Il nome della rosa (1980)", "503"}, {globale(1).ToString, globale(5).ToString})
                     Dim riga = Archivio(a).Select("Codice = 1")(0)
                     Assert.Equal({"Il nome della rosa (1980)", "503"}, {riga("C2").ToString, riga("C6").ToString})
                     Assert.Equal({"Il nome della rosa (1980)", "Il barone rampante"}, Elenco(a, f, "C2"))
                 End Sub)
    End Sub

    ' Lavoro 7: ABBANDONA riporta la scheda com'era; passando a un'altra scheda con modifiche non salvate
    ' viene chiesto: No tiene la modifica, Sì la lascia
    <Fact>
    Public Sub Abbandona_RipristinaECambioSchedaChiede()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il barone rampante", "Italo Calvino"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Titolo cambiato")
                     ' Answering Yes to the unsaved-changes message restores the saved title.
                     Premi(a, f, "tlbBtnAbbandona", False)
                     Assert.Contains("Le modifiche alla scheda non sono state salvate", Rispondi(a, DialogResult.Yes))
                     Assert.Equal("Il nome della rosa", Testo(a, f, "C2"))
                     Dim successivo = CType(Automa.Campo(f, "tlbStandard"), MyBubbleBar).tlbBtnSuccessivo
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Titolo cambiato")
                     Clic(a, f, successivo, False)
                     ' No stays on card 1 and keeps the unsaved title.
                     Assert.Contains("Continuare senza salvarle?", Rispondi(a, DialogResult.No))
                     Assert.Equal({"1", "Titolo cambiato"}, {Testo(a, f, "Codice"), Testo(a, f, "C2")})
                     Clic(a, f, successivo, False)
                     ' Yes moves to card 2 and drops the change. The list still shows the saved
                     ' titles.
                     Rispondi(a, DialogResult.Yes)
                     Assert.Equal({"2", "Il barone rampante"}, {Testo(a, f, "Codice"), Testo(a, f, "C2")})
                     Assert.Equal({"Il nome della rosa", "Il barone rampante"}, Elenco(a, f, "C2"))
                 End Sub)
    End Sub

    ' Lavoro 8: ELIMINA (messaggio 115, Sì) toglie la scheda dall'elenco e dal file; l'autore che nessuna
    ' scheda usa più esce dalla lista
    <Fact>
    Public Sub Elimina_TogliDallElencoEDalFile()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il barone rampante", "Italo Calvino"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     ' The open card is code 1. After the deletion only code 2 is left in the
                     ' file.
                     Premi(a, f, "tlbBtnElimina", False)
                     Assert.Contains("Eliminare definitivamente la scheda corrente?", Rispondi(a, DialogResult.Yes))
                     Assert.Equal({"Il barone rampante"}, Elenco(a, f, "C2"))
                     Assert.Equal({2.0}, Codici(a))
                     ' Umberto Eco disappears from the list because no remaining card uses it.
                     Assert.Equal({"Italo Calvino"}, Valori(a, "3"))
                 End Sub)
    End Sub

    ' Lavoro 13: l'autore nuovo entra nella lista al salvataggio, quello che nessuna scheda usa più ne esce;
    ' il genere (valori fissi) offre solo i suoi valori e non ha lista
    <Fact>
    Public Sub Combo_ValoriImparatiELasciati_ValoriFissi()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il barone rampante", "Italo Calvino"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     Dim genere As String() = Nothing, stile As Telerik.WinControls.RadDropDownStyle
                     a.Interfaccia(Sub()
                                       ' The author combo accepts a new name as text. The genre
                                       ' combo offers only its own items and is set by value.
                                       Ed(f, "C3").Text = "U. Eco"
                                       Dim cmb = CType(Ed(f, "C7"), MyComboBox)
                                       genere = cmb.Items.Cast(Of Object).Select(Function(x) cmb.GetItemText(x)).ToArray()
                                       stile = cmb.DropDownStyle
                                       cmb.SelectedValue = "Saggio"
                                   End Sub)
                     Premi(a, f, "tlbBtnSalva")
                     ' "U. Eco" is added and "Umberto Eco" dropped, since card 2 uses Italo
                     ' Calvino.
                     Assert.Equal({"Italo Calvino", "U. Eco"}, Valori(a, "3"))
                     Dim lista As String() = Nothing
                     a.Interfaccia(Sub() lista = CType(CType(Ed(f, "C3"), MyComboBox).DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Valore"))).OrderBy(Function(v) v).ToArray())
                     Assert.Equal({"Italo Calvino", "U. Eco"}, lista)
                     Assert.Equal({"Romanzo", "Saggio", "Poesia", "Fumetto", "Altro"}, genere)
                     Assert.Equal(Telerik.WinControls.RadDropDownStyle.DropDownList, stile)
                     Assert.Equal("Saggio", Archivio(a).Select("Codice = 1")(0)("C7"))
                     ' Genre values are fixed, so no Valori/7.xml is ever written.
                     Assert.False(File.Exists(Path.Combine(a.Cartella, "Archivi", "Libri", "Valori", "7.xml")))
                 End Sub)
    End Sub

    ' Lavoro 17: i campi HasNoDigit (Prezzo, Note) sono nascosti; SHOW li mostra, HIDE li nasconde di nuovo
    <Fact>
    Public Sub CampiHasNoDigit_MostraENascondi()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     Dim stato = Function()
                                     Dim v As Boolean() = Nothing
                                     a.Interfaccia(Sub()
                                                       Dim note = Ed(f, "C11")
                                                       ' The button tied to the notes editor through
                                                       ' txtControlReference must hide and show along with
                                                       ' that editor.
                                                       Dim tasto = Automa.Discendenti(Pannello(f)).OfType(Of MyButton).First(Function(x) x.txtControlReference Is note)
                                                       v = {Ed(f, "C2").Visible, Ed(f, "C10").Visible, note.Visible, tasto.Visible,
                                                            CType(Automa.Campo(f, "tlbBtnShowFields"), CommandBarButton).Visibility = Telerik.WinControls.ElementVisibility.Visible}
                                                   End Sub)
                                     Return v
                                 End Function
                     ' In order: title, price, notes, notes button, SHOW button. At start, price,
                     ' notes and the notes button are hidden while SHOW is visible. Pressing SHOW
                     ' reverses this.
                     Assert.Equal({True, False, False, False, True}, stato())
                     Premi(a, f, "tlbBtnShowFields")
                     Assert.Equal({True, True, True, True, False}, stato())
                     Premi(a, f, "tlbBtnHideFields")
                     Assert.Equal({True, False, False, False, True}, stato())
                 End Sub)
    End Sub

    ' Regola: oltre RecordMAX (500 codici per tabella) la scheda nuova va nella tabella successiva
    <Fact>
    Public Sub Regola_OltreRecordMaxTabellaSuccessiva()
        Dim a As New Automa()
        ' The only card has code 500, which fills the first table.
        Prepara(a, (500, "Il nome della rosa", "Umberto Eco"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     Premi(a, f, "tlbBtnNuovo")
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "Il barone rampante")
                     Premi(a, f, "tlbBtnSalva")
                     ' The next code, 501, must be written to Archivio_2, leaving Archivio_1 with
                     ' 500 only.
                     Assert.Equal("501", Testo(a, f, "Codice"))
                     Assert.Equal({500.0}, Codici(a, 1))
                     Assert.Equal({501.0}, Codici(a, 2))
                 End Sub)
    End Sub

    ' Regole: una scheda salvata col proprio titolo non è un doppione di sé stessa, col titolo di un'altra sì;
    ' un autore resta nella lista finché un'altra scheda lo usa
    <Fact>
    Public Sub Regole_UnicoEscludeSeStessa_ValoreTenutoSeUsato()
        Dim a As New Automa()
        Prepara(a, (1, "Il nome della rosa", "Umberto Eco"), (2, "Il pendolo di Foucault", "Umberto Eco"))
        a.Esegui(Sub()
                     Dim f = Apri(a)
                     a.Interfaccia(Sub() Ed(f, "C3").Text = "Italo Calvino")
                     Premi(a, f, "tlbBtnSalva")
                     ' Calvino is added while Umberto Eco stays, because card 2 still uses it.
                     Assert.Equal({"Italo Calvino", "Umberto Eco"}, Valori(a, "3"))
                     ' A title that differs only in case from card 2's is rejected. Card 1 keeps
                     ' its saved title.
                     a.Interfaccia(Sub() Ed(f, "C2").Text = "il pendolo di foucault")
                     Premi(a, f, "tlbBtnSalva", False)
                     Assert.Contains("'Titolo' è già presente in un'altra scheda", Rispondi(a, DialogResult.OK))
                     Assert.Equal("Il nome della rosa", Archivio(a).Select("Codice = 1")(0)("C2"))
                 End Sub)
    End Sub
End Class
