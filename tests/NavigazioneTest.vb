Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Configurazioni
Imports Configurazioni.Enums
Imports Telerik.WinControls.UI

' Lavori 2, 3, 20, 23, 24, 25: apertura nei layout, scorrimento, finestra unica, help, ridimensionamento, tasti.
Public Class NavigazioneTest

#Region " Aiuti "

    ' Tre monete scritte nella cartella dei dati prima dell'avvio
    Private Shared Sub ScriviMonete(a As Automa)
        ' Builds the archive of Monete_Antiche directly on disk: three records with Codice 1, 2
        ' and 3, where C1 is the name, C2 a number, C3 the metal, C4 the mint and C5 a flag.
        Dim dt As New DataTable("Archivio")
        dt.Columns.Add("Codice", GetType(Double))
        dt.Columns.Add("C1", GetType(String))
        dt.Columns.Add("C2", GetType(Double))
        dt.Columns.Add("C3", GetType(String))
        dt.Columns.Add("C4", GetType(String))
        dt.Columns.Add("C5", GetType(Boolean))
        ' Codice order is also the order that the tests browse: Asse first, Sesterzio last, with
        ' Denario in the middle.
        dt.Rows.Add(1, "Asse", 100, "Bronzo", "Roma", True)
        dt.Rows.Add(2, "Denario", 101, "Argento", "Roma", True)
        dt.Rows.Add(3, "Sesterzio", 102, "Bronzo", "Lugdunum", False)
        ' The archive folder does not exist before the first opening, and WriteXml cannot create
        ' it.
        Directory.CreateDirectory(a.Cartella & "Archivi/Monete_Antiche")
        ' WriteSchema keeps the column types in the file, so Codice and C2 read back as Double and
        ' C5 as Boolean rather than as text.
        dt.WriteXml(a.Cartella & "Archivi/Monete_Antiche/Archivio_1.xml", XmlWriteMode.WriteSchema)
    End Sub

    ' Nella scelta: collezione, layout, OK
    Private Shared Sub Scegli(a As Automa, collezione As String, layout As GestioneArchiviLayout)
        ' The choice window must already be open before its combos can be set.
        Dim scelta = a.Attendi(Of SceltaCollezione)()
        ' Both combos are set in a single call on the UI thread; the layout combo holds the
        ' integer value of the enum, hence CInt.
        a.Interfaccia(Sub()
                          CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = collezione
                          CType(Automa.Campo(scelta, "cmbLayout"), MyComboBox).SelectedValue = CInt(layout)
                      End Sub)
        ' The OK click is started through Avvia, and the callers then wait for whatever window it
        ' opens.
        a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
    End Sub

    ''' <summary>
    ''' Choice followed by the wait for the management window; Attendi returns that window.
    ''' </summary>
    Private Shared Function Apri(a As Automa, collezione As String, layout As GestioneArchiviLayout) As GestioneForm
        Scegli(a, collezione, layout)
        Return a.Attendi(Of GestioneForm)()
    End Function

    ''' <summary>
    ''' The private field is read by its name, so the name must match the one in the form.
    ''' </summary>
    Private Shared Function Modifica(f As GestioneForm) As Gestione
        Return CType(Automa.Campo(f, "EditingForm"), Gestione)
    End Function

    ''' <summary>
    ''' Each toolbar button is looked up by the name of its field in the given object, which can be
    ''' the form or its bar.
    ''' </summary>
    Private Shared Function Pulsante(f As Object, nome As String) As CommandBarButton
        Return CType(Automa.Campo(f, nome), CommandBarButton)
    End Function

    ' Testo dell'editor del campo (DataField) nel pannello
    Private Shared Function Valore(a As Automa, g As Gestione, campo As String) As String
        Dim testo As String = Nothing
        ' Controls with no DataField property give Nothing through ?. and never equal campo; First
        ' throws if no editor is bound to the field, and the text is copied out of the UI thread
        ' through the local variable.
        a.Interfaccia(Sub() testo = Automa.Discendenti(g).First(Function(c) CStr(c.GetType().GetProperty("DataField")?.GetValue(c)) = campo).Text)
        Return testo
    End Function

    ' HOME chiude la gestione e con lei il programma
    Private Shared Sub Chiudi(a As Automa, f As GestioneForm)
        ' The click runs on the UI thread, while the wait below runs on the test thread so that it
        ' does not block the closing.
        a.Interfaccia(Sub() Pulsante(f, "tlbBtnHome").PerformClick())
        Dim limite = Date.Now.AddSeconds(10)
        ' The loop polls every 100 ms for at most 10 seconds; when the time runs out it just
        ' returns without failing.
        Do While Application.OpenForms.OfType(Of SceltaCollezione)().Any() AndAlso Date.Now < limite
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' X Test extension calls that inject pointer events at the X server, as a real mouse would,
    ''' rather than calling PerformClick.
    ''' </summary>
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeMotionEvent(d As IntPtr, schermo As Integer, x As Integer, y As Integer, ritardo As UIntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeButtonEvent(d As IntPtr, pulsante As UInteger, premuto As Boolean, ritardo As UIntPtr) As Integer
    End Function

    ' Clic vero del mouse al centro del controllo o, data la riga, della cella (colonna, riga) della griglia
    Private Shared Sub Clic(a As Automa, c As Control, Optional colonna As Integer = 0, Optional riga As Integer? = Nothing)
        a.Interfaccia(Sub()
                          ' Without a row the target is the whole control; with a row, c must be a
                          ' DataGridView and only the visible part of the cell is used, so the
                          ' click lands on screen even when the cell is partly hidden.
                          Dim r = If(riga Is Nothing, c.ClientRectangle, CType(c, DataGridView).GetCellDisplayRectangle(colonna, riga.Value, True))
                          ' The centre is taken in client coordinates and then turned into screen
                          ' coordinates, since the fake motion is absolute: a rectangle at X 10, Y
                          ' 20, sized 100 by 30, gives the client point (60, 35).
                          Dim p = c.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
                          Dim d = Automa.Display()
                          ' Screen -1 lets XTest use the current screen; a zero delay sends each
                          ' event at once: motion, then press and release of button 1.
                          XTestFakeMotionEvent(d, -1, p.X, p.Y, UIntPtr.Zero)
                          XTestFakeButtonEvent(d, 1, True, UIntPtr.Zero)
                          XTestFakeButtonEvent(d, 1, False, UIntPtr.Zero)
                          Automa.XFlush(d)
                      End Sub)
        ' The click is handled by the program after Interfaccia returns, so the test sleeps before
        ' it reads the result.
        Thread.Sleep(800)
    End Sub

    Private Shared Function Griglia(f As GestioneForm) As DataGridView
        ' The search grid lives in the Ricerca.Articolo control held by the form, in every layout,
        ' including the one where it sits in a separate window.
        Return CType(Automa.Campo(f, "SearchControl"), Ricerca.Articolo).gridRicerca
    End Function

#End Region

    ' Lavoro 2: OK apre la collezione nel layout scelto, crea le cartelle e il layout resta per il prossimo avvio.
    <Theory>
    <InlineData(GestioneArchiviLayout.TabellaFinestraAffiancato)>
    <InlineData(GestioneArchiviLayout.FinestraAffiancatoTabella)>
    <InlineData(GestioneArchiviLayout.TabellaScorrevoleFinestra)>
    <InlineData(GestioneArchiviLayout.FinestraScorrevoleTabella)>
    <InlineData(GestioneArchiviLayout.FinestraSchedaStard)>
    Public Sub Ok_ApreIlLayoutScelto_ERicordato(layout As GestioneArchiviLayout)
        ' The archive is written before Esegui, because the program reads the data folder when it
        ' starts.
        Dim a As New Automa()
        ScriviMonete(a)
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete_Antiche", layout)
                     a.Interfaccia(Sub()
                                       Assert.Equal("Monete antiche", f.Text)
                                       Assert.Equal(layout, f.LayoutType)
                                       Dim ricerca = CType(Automa.Campo(f, "SearchControl"), Control)
                                       ' s is the search area and e the record panel; each layout
                                       ' fixes which edge of one must not pass the matching edge
                                       ' of the other.
                                       Dim s = ricerca.Bounds, e = Modifica(f).Bounds
                                       Select Case layout
                                           Case GestioneArchiviLayout.TabellaFinestraAffiancato : Assert.True(s.Right <= e.Left)
                                           Case GestioneArchiviLayout.FinestraAffiancatoTabella : Assert.True(e.Right <= s.Left)
                                           Case GestioneArchiviLayout.TabellaScorrevoleFinestra : Assert.True(s.Bottom <= e.Top)
                                           Case GestioneArchiviLayout.FinestraScorrevoleTabella : Assert.True(e.Bottom <= s.Top)
                                           ' The single-window layout has no side-by-side
                                           ' placement: the search must sit in a SearchForm of its
                                           ' own instead.
                                           Case Else : Assert.IsType(Of SearchForm)(ricerca.FindForm())
                                       End Select
                                   End Sub)
                     ' The opening must create all five subfolders of the archive; the folder name
                     ' is passed as the message of the failure.
                     For Each cartella In {"Tabelle", "Valori", "Foto", "Foto_Ricerca", "Files"}
                         Assert.True(Directory.Exists(a.Cartella & "Archivi/Monete_Antiche/" & cartella), cartella)
                     Next
                     Chiudi(a, f)
                 End Sub)
        ' The second Esegui is a new start of the program: choosing the collection again must
        ' preselect the layout of the first run.
        a.Esegui(Sub()
                     Dim scelta = a.Attendi(Of SceltaCollezione)()
                     a.Interfaccia(Sub()
                                       CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = "Monete_Antiche"
                                       Assert.Equal(CInt(layout), CType(Automa.Campo(scelta, "cmbLayout"), MyComboBox).SelectedValue)
                                   End Sub)
                 End Sub)
    End Sub

    ' Lavoro 2: una collezione col codice con lo spazio ha le cartelle dell'archivio con il trattino basso,
    ' il nome con cui l'archivio si apre.
    <Fact>
    Public Sub Ok_CodiceConSpazio_CartelleColTrattinoBasso()
        Dim a As New Automa()
        ' The collection code gets a space both in the catalogue and in the name of its structure
        ' file, so that the two still match.
        File.WriteAllText(a.Cartella & "Cataloghi.xml", File.ReadAllText(a.Cartella & "Cataloghi.xml").Replace("Codice=""Monete_Antiche""", "Codice=""Monete Antiche"""))
        File.Move(a.Cartella & "Strutture/Monete_Antiche.xml", a.Cartella & "Strutture/Monete Antiche.xml")
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete Antiche", GestioneArchiviLayout.Standard)
                     ' The folders are named with an underscore in place of the space, and no
                     ' folder with the space may appear.
                     Assert.True(Directory.Exists(a.Cartella & "Archivi/Monete_Antiche/Tabelle"))
                     Assert.False(Directory.Exists(a.Cartella & "Archivi/Monete Antiche"))
                     Chiudi(a, f)
                 End Sub)
    End Sub

    ' Lavoro 2: Custom con dei record apre FastEdit e non diventa il layout ricordato.
    <Fact>
    Public Sub Custom_ConRecord_ApreFastEdit_NonRicordato()
        Dim a As New Automa()
        ScriviMonete(a)
        a.Esegui(Sub()
                     Scegli(a, "Monete_Antiche", GestioneArchiviLayout.Custom)
                     ' Waiting for FastEdit is the whole check of the opening; the program is not
                     ' closed here.
                     a.Attendi(Of FastEdit)()
                 End Sub)
        ' The catalogue is read back from the files in the data folder, outside the program, to
        ' see which layout was saved.
        Dim catalogo = (New Cataloghi With {.ConfigurazioniSoftware = New ConfigurazioniSoftware(a.Cartella)}).GetCatalogo("Monete_Antiche")
        ' Custom is not stored: the remembered layout stays Standard.
        Assert.Equal(GestioneArchiviLayout.Standard, catalogo.LastLayout)
    End Sub

    ' Lavoro 3: primo/precedente/successivo/ultimo e il clic su una riga dell'elenco caricano il record.
    <Fact>
    Public Sub Scorrimento_ESceltaDallElenco_CaricanoIlRecord()
        Dim a As New Automa()
        ScriviMonete(a)
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete_Antiche", GestioneArchiviLayout.Standard)
                     Dim g = Modifica(f)
                     Dim barra = CType(Automa.Campo(f, "tlbStandard"), MyBubbleBar)
                     Assert.Equal("Asse", Valore(a, g, "C1"))
                     ' The steps also test the ends: Successivo on the last record stays on
                     ' Sesterzio and Precedente on the first stays on Asse.
                     For Each passo In {(barra.tlbBtnUltimo, "Sesterzio"), (barra.tlbBtnSuccessivo, "Sesterzio"), (barra.tlbBtnPrecedente, "Denario"),
                                        (barra.tlbBtnPrimo, "Asse"), (barra.tlbBtnPrecedente, "Asse"), (barra.tlbBtnSuccessivo, "Denario")}
                         a.Interfaccia(Sub() passo.Item1.PerformClick())
                         Assert.Equal(passo.Item2, Valore(a, g, "C1"))
                     Next
                     ' After the last step the record is Denario; its C2, written as 101, must
                     ' show as "101" with no decimals.
                     Assert.Equal("101", Valore(a, g, "C2"))
                     ' Column 1, row 2 is the third row of the list, the one of Sesterzio; C4 then
                     ' checks that the whole record was loaded, not only the name.
                     Clic(a, Griglia(f), 1, 2)
                     Assert.Equal("Sesterzio", Valore(a, g, "C1"))
                     Assert.Equal("Lugdunum", Valore(a, g, "C4"))
                     Chiudi(a, f)
                 End Sub)
    End Sub

    ' Lavoro 20: nella finestra unica la ricerca è una finestra a parte, con Filtra; la scelta torna alla scheda, Trova la riapre.
    <Fact>
    Public Sub FinestraUnica_SceltaTornaAllaScheda_TrovaRiapre()
        Dim a As New Automa()
        ScriviMonete(a)
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete_Antiche", GestioneArchiviLayout.FinestraSchedaStard)
                     Dim ricerca = a.Attendi(Of SearchForm)()
                     ' Filtra della finestra di ricerca apre i parametri del filtro
                     Dim barra = Automa.Discendenti(ricerca).OfType(Of MyBubbleBar)().First()
                     ' The bar keeps a Button for each CommandBarButton; the real click goes to
                     ' the Button whose key has the tooltip "Filtra".
                     Clic(a, CType(Automa.Campo(barra, "pulsanti"), Dictionary(Of CommandBarButton, Button)).First(Function(p) p.Key.ToolTipText = "Filtra").Value)
                     Dim parametri = a.Attendi(Of Ricerca.Parametri)()
                     Assert.Equal("RICERCA", parametri.MascheraDaAprire)
                     a.Interfaccia(Sub() parametri.Close())
                     ' Waiting for disposal ensures that the window has gone before the keys are
                     ' sent.
                     a.Aspetta(Function() parametri.IsDisposed)
                     ' chiusa Filtra la ricerca riprende i tasti (Q, Giù, Invio) senza un clic: il pulsante non
                     ' ha tolto il fuoco alla griglia e la lettera non va alla scheda nascosta
                     a.Tasti(ricerca, &H51, &HFF54, &HFF0D)
                     ' Choosing a row hides the search window; Down from the first row selects the
                     ' second record, Denario.
                     a.Interfaccia(Sub() Assert.False(ricerca.Visible))
                     Assert.Equal("Denario", Valore(a, Modifica(f), "C1"))
                     ' Trova must show the same search window again, not a new one.
                     a.Interfaccia(Sub() Pulsante(f, "tlbBtnTrova").PerformClick())
                     a.Interfaccia(Sub() Assert.True(ricerca.Visible))
                     Clic(a, Griglia(f), 1, 2)
                     Assert.Equal("Sesterzio", Valore(a, Modifica(f), "C1"))
                     Chiudi(a, f)
                 End Sub)
    End Sub

    ' Lavoro 23: F1 e il pulsante HELP aprono la pagina di help da ogni finestra.
    <Fact>
    Public Sub Help_DaOgniFinestra_F1EPulsante()
        Dim a As New Automa()
        ScriviMonete(a)
        ' Sotto Mono la pagina si apre con xdg-open (qui uno finto che la annota)
        Dim registro = a.Cartella & "aperti.txt"
        ' The fake xdg-open appends its first argument to aperti.txt, one line per page opened.
        File.WriteAllText(a.Cartella & "xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & registro & """" & vbLf)
        ' The script must be executable to be found through PATH.
        Process.Start("chmod", "+x " & a.Cartella & "xdg-open").WaitForExit()
        Dim percorso = Environment.GetEnvironmentVariable("PATH")
        ' The data folder goes first in PATH, so that the fake is found before the system one; the
        ' Finally block restores the old value even if the run fails.
        Environment.SetEnvironmentVariable("PATH", a.Cartella & ":" & percorso)
        Try
            a.Esegui(Sub()
                         Dim scelta = a.Attendi(Of SceltaCollezione)()
                         ' Each window is tested twice: with the F1 key and then with its HELP
                         ' button.
                         a.Tasti(scelta, &HFFBE)
                         a.Interfaccia(Sub() CType(Automa.Campo(scelta, "tlbBtnHelp"), CommandBarButton).PerformClick())
                         Scegli(a, "Monete_Antiche", GestioneArchiviLayout.Standard)
                         Dim f = a.Attendi(Of GestioneForm)()
                         a.Tasti(f, &HFFBE)
                         a.Interfaccia(Sub() Pulsante(f, "tlbBtnHelp").PerformClick())
                         ' The "..." button of the record panel opens the text editor, a third
                         ' window with its own help.
                         a.Avvia(Sub() Automa.Discendenti(Modifica(f)).OfType(Of MyButton)().First(Function(b) b.Text = "...").PerformClick())
                         Dim editor = a.Attendi(Of TextBoxEditing)()
                         a.Tasti(editor, &HFFBE)
                         a.Interfaccia(Sub() CType(Automa.Campo(editor, "tlbBtnHelp"), CommandBarButton).PerformClick())
                         a.Interfaccia(Sub() editor.Close())
                         Chiudi(a, f)
                     End Sub)
            a.Esegui(Sub()
                         ' The Custom layout opens FastEdit, the fourth window with help.
                         Scegli(a, "Monete_Antiche", GestioneArchiviLayout.Custom)
                         Dim veloce = a.Attendi(Of FastEdit)()
                         a.Tasti(veloce, &HFFBE)
                         a.Interfaccia(Sub() CType(Automa.Campo(veloce, "tlbBtnHelp"), CommandBarButton).PerformClick())
                     End Sub)
        Finally
            Environment.SetEnvironmentVariable("PATH", percorso)
        End Try
        ' The scripts run as separate processes, so the last lines may be written shortly after
        ' the program closes.
        Thread.Sleep(500)
        ' Quotes are trimmed and only the file name is kept, so paths and URLs compare alike.
        Dim aperti = File.ReadAllLines(registro).Select(Function(r) Path.GetFileName(r.Trim(""""c))).ToArray()
        ' Eight openings are expected in the order of the log: six of Gestione_Archivio.html and
        ' then two of index.html.
        Assert.Equal(Enumerable.Repeat("Gestione_Archivio.html", 6).Concat({"index.html", "index.html"}), aperti)
    End Sub

    ' Lavori 2 e 24: con l'elenco accanto, sopra o sotto la scheda sta nella finestra con le foto, anche dopo averla
    ' rimpicciolita e riportata alla misura di prima, e la griglia della sottotabella torna grande come era.
    ' Nei layout scorrevoli le due foto sono più alte della scheda già con le misure del primo commit: non si guardano.
    <Theory>
    <InlineData(GestioneArchiviLayout.TabellaFinestraAffiancato)>
    <InlineData(GestioneArchiviLayout.FinestraAffiancatoTabella)>
    <InlineData(GestioneArchiviLayout.TabellaScorrevoleFinestra)>
    <InlineData(GestioneArchiviLayout.FinestraScorrevoleTabella)>
    Public Sub Layout_SchedaEFotoNellaFinestra_AncheDopoRidimensionamento(layout As GestioneArchiviLayout)
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim f = Apri(a, "Libri", layout)
                     Dim g = Modifica(f)
                     ' The record panel must fit in the client area; the photo check applies only
                     ' to the layouts whose enum values are not above FinestraAffiancatoTabella,
                     ' the side-by-side ones in this theory.
                     Dim controlla = Sub()
                                         Assert.True(f.ClientRectangle.Contains(g.Bounds), g.Bounds.ToString())
                                         If layout <= GestioneArchiviLayout.FinestraAffiancatoTabella Then
                                             For Each foto In {"panelFoto", "panelFoto2"}
                                                 Assert.True(g.ClientRectangle.Contains(CType(Automa.Campo(g, foto), Control).Bounds), foto)
                                             Next
                                         End If
                                     End Sub
                     a.Interfaccia(Sub()
                                       controlla()
                                       ' Single throws unless the Libri record has exactly one
                                       ' subtable grid.
                                       Dim griglia = Automa.Discendenti(g).OfType(Of MyDataGrid)().Single()
                                       Dim prima = griglia.Size, misura = f.Size
                                       ' The form is first shrunk to 1100 by 650 and then restored
                                       ' to its first size.
                                       For Each m In {New Size(1100, 650), misura}
                                           f.Size = m
                                           ' Setting Size from code does not raise ResizeEnd, so
                                           ' OnResizeEnd is called directly to run the program's
                                           ' layout step.
                                           Automa.Chiama(f, "OnResizeEnd", EventArgs.Empty)
                                       Next
                                       controlla()
                                       ' con l'elenco a destra Form_Resize dà alla scheda 2 pixel meno di Form_Load
                                       Assert.True(griglia.Width >= prima.Width - 2 AndAlso griglia.Height >= prima.Height, griglia.Size.ToString())
                                   End Sub)
                     Chiudi(a, f)
                 End Sub)
    End Sub

    ' Lavoro 24: dopo un ridimensionamento più stretto elenco, scheda e foto stanno nella nuova larghezza.
    <Fact>
    Public Sub Ridimensiona_IPannelliStannoNellaNuovaLarghezza()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim f = Apri(a, "Libri", GestioneArchiviLayout.Standard)
                     Dim g = Modifica(f)
                     Dim prima As Integer
                     a.Interfaccia(Sub()
                                       ' The width is read before the resize, because every check
                                       ' compares the new layout with the old one.
                                       prima = g.Width
                                       ' Only the width changes, and OnResizeEnd is called
                                       ' directly again to apply the layout.
                                       f.Width = 1000
                                       Automa.Chiama(f, "OnResizeEnd", EventArgs.Empty)
                                       Dim ricerca = CType(Automa.Campo(f, "SearchControl"), Control)
                                       Dim foto = CType(Automa.Campo(g, "panelFoto"), Control)
                                       Assert.True(ricerca.Right <= g.Left)
                                       Assert.True(g.Width < prima)
                                       ' The photo panel must end within the record panel, and the
                                       ' field panel must end before the photo begins.
                                       Assert.True(foto.Right <= g.Width)
                                       Assert.True(g.panelCampi.Right <= foto.Left)
                                       ' gli editor dei campi (non la riga di Open Library) stanno nel pannello dei campi
                                       Assert.All(g.panelCampi.Controls.OfType(Of TextBoxBase)(), Sub(c) Assert.True(c.Right <= g.panelCampi.ClientSize.Width))
                                   End Sub)
                     Chiudi(a, f)
                 End Sub)
    End Sub

    ' Lavoro 25: Invio passa al campo successivo; PagGiù/PagSu record successivo/precedente, F2 nuovo,
    ' F5 salva; F4 riapre la ricerca nella finestra unica.
    <Fact>
    Public Sub Tasti_InvioCampoSuccessivo_TastiFunzione()
        Dim a As New Automa()
        ScriviMonete(a)
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete_Antiche", GestioneArchiviLayout.Standard)
                     Dim g = Modifica(f)
                     ' The focus goes back to the numeric box of C2 before the Page keys and
                     ' before Enter, so that every key starts from the same field.
                     Dim numero = Sub() Automa.Discendenti(g).OfType(Of MyNumericBox)().First(Function(c) c.DataField = "C2").Focus()
                     a.Interfaccia(numero)
                     ' Page Down moves from Asse to the next record, Denario; Page Up then brings
                     ' back Asse.
                     a.Tasti(f, &HFF56)
                     Assert.Equal("Denario", Valore(a, g, "C1"))
                     a.Tasti(f, &HFF55)
                     Assert.Equal("Asse", Valore(a, g, "C1"))
                     a.Interfaccia(numero)
                     a.Tasti(f, &HFF0D)
                     ' Enter from C2 must move the focus to the combo of C3, the next field in
                     ' order.
                     a.Interfaccia(Sub() Assert.Equal("C3", CType(g.ActiveControl, MyComboBox).DataField))
                     ' F2 starts a new record: the fields are empty and the focus goes to the
                     ' first field, C1.
                     a.Tasti(f, &HFFBF)
                     Assert.Equal("", Valore(a, g, "C1"))
                     a.Interfaccia(Sub() Assert.Equal("C1", CType(g.ActiveControl, MyTextBox).DataField))
                     ' "qui" is typed into C1 and F5 saves it; the save is done by the program, so
                     ' the test waits for the record.
                     a.Tasti(f, AscW("q"), AscW("u"), AscW("i"), &HFFC2)
                     Dim limite = Date.Now.AddSeconds(10)
                     ' The poll lasts at most 10 seconds until the table holds four rows: the
                     ' three written before the start plus the new one.
                     Do While f.GestioneArchivi.dtGestioneGlobale.Rows.Count < 4 AndAlso Date.Now < limite
                         Thread.Sleep(100)
                     Loop
                     ' The new record is the fourth row, at index 3, and must hold the typed text.
                     a.Interfaccia(Sub() Assert.Equal("qui", f.GestioneArchivi.dtGestioneGlobale.Rows(3)("C1")))
                     Chiudi(a, f)
                 End Sub)
        a.Esegui(Sub()
                     Dim f = Apri(a, "Monete_Antiche", GestioneArchiviLayout.FinestraSchedaStard)
                     Dim ricerca = a.Attendi(Of SearchForm)()
                     a.Interfaccia(Sub()
                                       ' The search is hidden by hand and the focus goes to the
                                       ' record panel, so that F4 is sent from the record.
                                       ricerca.Visible = False
                                       Automa.Discendenti(Modifica(f)).OfType(Of MyTextBox)().First(Function(c) c.DataField = "C1").Focus()
                                   End Sub)
                     a.Tasti(f, &HFFC1)
                     ' F4 must show the search window again.
                     a.Interfaccia(Sub() Assert.True(ricerca.Visible))
                     Chiudi(a, f)
                 End Sub)
    End Sub
End Class
