Imports System.Drawing.Imaging
Imports System.Threading
Imports Configurazioni
Imports OfficeOpenXml

' Lavori 18, 19, 21: elenco di ricerca (filtro, colonne, Excel), esportazione del catalogo, FastEdit.
Public Class RicercaTest

    ' Archivio Libri scritto prima dell'avvio: codici 1-3 in Archivio_1.xml, 501 in Archivio_2.xml,
    ' la foto del libro 1 e una riga della sottotabella Prestiti (campo 14) del libro 2.
    Private Shared Sub ScriviArchivio(cartella As String)
        ' Paths here are built by plain concatenation, so dir keeps its trailing slash. The Foto
        ' and Tabelle subfolders are created before any file is written into them.
        Dim dir = cartella & "Archivi/Libri/"
        Directory.CreateDirectory(dir & "Foto")
        Directory.CreateDirectory(dir & "Tabelle")
        ' Each row holds Codice, title (C2), author (C3), year (C4) and the photo file name. Rows
        ' without a photo get DBNull, so their Foto column is null, not an empty string. Only code
        ' 1 names a photo here.
        Dim righe = {New Object() {1.0, "Il nome della rosa", "Eco", 1980.0, "r1.jpg"},
                     New Object() {2.0, "Il barone rampante", "Calvino", 1957.0, DBNull.Value},
                     New Object() {3.0, "Le città invisibili", "Calvino", 1972.0, DBNull.Value},
                     New Object() {501.0, "Baudolino", "Eco", 2000.0, DBNull.Value}}
        For Each n In {1, 2}
            Dim dt As New DataTable("Archivio")
            dt.Columns.Add("Codice", GetType(Double))
            dt.Columns.Add("C2", GetType(String))
            dt.Columns.Add("C3", GetType(String))
            dt.Columns.Add("C4", GetType(Double))
            dt.Columns.Add("Foto", GetType(String))
            ' Each book goes to table n = Ceiling(Codice / 500). Codes 1–3 give
            ' Ceiling(0.002…0.006) = 1 and code 501 gives Ceiling(1.002) = 2, so a code of 500
            ' would still land in Archivio_1.
            For Each r In righe.Where(Function(x) Math.Ceiling(CDbl(x(0)) / 500) = n)
                dt.Rows.Add(r)
            Next
            ' WriteSchema keeps the column types in the file. Codice and C4 therefore read back as
            ' Double, not text, when the program or a test loads the table.
            dt.WriteXml(dir & "Archivio_" & n & ".xml", XmlWriteMode.WriteSchema)
        Next
        ' A blank 200×100 JPEG is enough to act as the photo named by book 1. The tests only check
        ' that a thumbnail is made from it, its height, and how many pictures end up in the
        ' exported sheet.
        Using bmp As New Bitmap(200, 100), fs As New FileStream(dir & "Foto/r1.jpg", FileMode.Create)
            bmp.Save(fs, ImageFormat.Jpeg)
        End Using
        Dim ds As New DataSet
        ' The unnamed table gets columns C1 (person) and C3 (a Double). The catalogue test expects
        ' them under the captions Persona and Giorni, with 15.0 shown as "15".
        Dim t = ds.Tables.Add()
        t.Columns.Add("C1", GetType(String))
        t.Columns.Add("C3", GetType(Double))
        t.Rows.Add("Mario", 15.0)
        ds.WriteXml(dir & "Tabelle/T14_C2.xml", XmlWriteMode.WriteSchema)
    End Sub

    ' Sceglie Libri e il layout in "Scelta collezione" e preme OK
    Private Shared Sub Apri(a As Automa, layout As Enums.GestioneArchiviLayout)
        ' Waits for the collection window to appear. Standard leads to GestioneForm and Custom to
        ' FastEdit, as the tests below rely on.
        Dim scelta = a.Attendi(Of SceltaCollezione)()
        ' Le collezioni sono legate alla combo dopo che la finestra è già visibile
        Dim cmb = CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox)
        ' Polls on the UI thread until the combo is bound, so the SelectedValue assignments below
        ' have items to match.
        Attendi(Function()
                    Dim legata As Boolean
                    a.Interfaccia(Sub() legata = cmb.DataSource IsNot Nothing)
                    Return legata
                End Function)
        a.Interfaccia(Sub()
                          CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = "Libri"
                          CType(Automa.Campo(scelta, "cmbLayout"), MyComboBox).SelectedValue = CInt(layout)
                      End Sub)
        ' The OK click goes through Avvia, as every click in this class does.
        a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
    End Sub

    ''' <summary>
    ''' PerformClick is called late-bound on Object. This lets one helper click toolbar buttons,
    ''' MyButton or any other control stored in the named field of f.
    ''' </summary>
    Private Shared Sub Premi(a As Automa, f As Object, pulsante As String)
        a.Avvia(Sub() CType(Automa.Campo(f, pulsante), Object).PerformClick())
    End Sub

    ' La maschera dei parametri, a caricamento finito (Annulla è aggiunto alla fine del Load;
    ' sotto Mono la finestra risulta visibile già durante il Load)
    Private Shared Function Parametri(a As Automa) As Ricerca.Parametri
        Dim p = a.Attendi(Of Ricerca.Parametri)()
        Attendi(Function()
                    Dim pronta As Boolean
                    ' Contains runs on the UI thread. The loop ends only once btnAnnulla belongs
                    ' to the form's Controls, and the helper fails through Attendi after 20
                    ' seconds.
                    a.Interfaccia(Sub() pronta = p.Controls.Contains(CType(Automa.Campo(p, "btnAnnulla"), Control)))
                    Return pronta
                End Function)
        Return p
    End Function

    ' Scrive i valori nelle caselle della maschera di ricerca e preme OK
    Private Shared Sub Cerca(a As Automa, valori As Dictionary(Of String, String))
        Dim p = Parametri(a)
        a.Interfaccia(Sub()
                          ' txtValori maps field names (C2, C3, C14) to their text boxes. A key
                          ' missing from the map raises KeyNotFoundException. The filter itself is
                          ' applied after OK, so callers then poll the list's row count.
                          Dim caselle = CType(Automa.Campo(p, "txtValori"), Dictionary(Of String, MyTextBox))
                          For Each v In valori : caselle(v.Key).Text = v.Value : Next
                      End Sub)
        Premi(a, p, "btnOK")
    End Sub

    ' Sceglie la voce di ExcelSelection e preme OK
    Private Shared Sub SceltaExcel(a As Automa, catalogo As Boolean)
        Dim s = a.Attendi(Of ExcelSelection)()
        ' optCatalogo leads to the catalogue export with its parameter mask and save dialog.
        ' optTabella leads to the grid export window handled by EsportaGriglia.
        a.Interfaccia(Sub() CType(Automa.Campo(s, If(catalogo, "optCatalogo", "optTabella")), RadioButton).Checked = True)
        Premi(a, s, "btnOK")
    End Sub

    ' Nella finestra Excel scrive il nome del file e preme OK; attende il file
    Private Shared Function EsportaGriglia(a As Automa) As String
        ' The workbook is written into the test's own folder. The helper returns only after the
        ' file exists, so Foglio can open it at once.
        Dim nome = a.Cartella & "griglia.xlsx"
        Dim f = a.Attendi(Of Excel.ExportGrid)()
        a.Interfaccia(Sub() CType(Automa.Campo(f, "txtFile"), TextBox).Text = nome)
        Premi(a, f, "btnOK")
        Attendi(Function() File.Exists(nome))
        Return nome
    End Function

    ' Nella finestra di salvataggio di Mono scrive il nome del file e preme Save
    Private Shared Sub SalvaCome(a As Automa, nome As String)
        Dim limite = Date.Now.AddSeconds(20)
        Dim f = a.Attendi(Of Form)()
        ' Polls the front form every 100 ms until its type name is DialogForm or 20 seconds pass.
        ' After the limit, the First calls below fail if the dialog never opened.
        Do Until f.GetType().Name = "DialogForm" OrElse Date.Now > limite
            Thread.Sleep(100)
            f = a.Attendi(Of Form)()
        Loop
        ' The file-name box is found as the ComboBox, matched by exact type rather than
        ' subclasses, whose text already ends in ".xlsx". Its text is replaced with the full
        ' target path.
        a.Interfaccia(Sub() Automa.Discendenti(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Text.EndsWith(".xlsx")).Text = nome)
        a.Avvia(Sub() Automa.Discendenti(f).OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick())
        Attendi(Function() File.Exists(nome))
    End Sub

    ' Chiude la finestra e attende che il programma chiuda da sé "Scelta collezione" (se la chiudesse
    ' anche Automa.Esegui nello stesso momento, il ciclo dei messaggi di Mono potrebbe non finire)
    Private Shared Sub Chiudi(a As Automa, f As Form)
        ' Close runs on the UI thread. The wait then requires OpenForms to be empty, meaning both
        ' the closed window and the collection window are gone.
        a.Interfaccia(Sub() f.Close())
        Attendi(Function() Application.OpenForms.Count = 0)
    End Sub

    ''' <summary>
    ''' Checks the condition every 100 ms for up to 20 seconds. The final Assert.True evaluates it
    ''' once more, so a timeout fails the test instead of letting it carry on. The condition runs on
    ''' the calling thread; where it touches controls, it wraps them in Interfaccia.
    ''' </summary>
    Private Shared Sub Attendi(condizione As Func(Of Boolean))
        Dim limite = Date.Now.AddSeconds(20)
        Do Until condizione() OrElse Date.Now > limite
            Thread.Sleep(100)
        Loop
        Assert.True(condizione())
    End Sub

    ' Righe del primo foglio: titoli e valori come testo
    Private Shared Function Foglio(nome As String, Optional indice As Integer = 1) As List(Of String())
        Using p As New ExcelPackage(New FileInfo(nome))
            ' indice counts from 1, as the tests use it: 1 is the Libri sheet and 2 the Prestiti
            ' sheet.
            Dim ws = p.Workbook.Worksheets(indice)
            ' Reads every cell from A1 to the sheet's used extent. Empty cells become "", so every
            ' row has the same length and blank leading columns still show up.
            Return Enumerable.Range(1, ws.Dimension.End.Row).Select(Function(r) Enumerable.Range(1, ws.Dimension.End.Column).Select(Function(c) CStr(If(ws.Cells(r, c).Value, "")).ToString).ToArray).ToList
        End Using
    End Function

    ' Lavoro 18: filtro, colonne nascoste (anche dopo il riavvio) ed esportazione in Excel dell'elenco
    <Fact>
    Public Sub Ricerca_FiltraOpzioniExcel()
        Dim a As New Automa()
        ' Each new Automa has its own folder, and the archive is written there before the program
        ' starts.
        ScriviArchivio(a.Cartella)
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Standard)
                     Dim g = a.Attendi(Of GestioneForm)()
                     Dim elenco = CType(Automa.Campo(g, "SearchControl"), Ricerca.Articolo)

                     Premi(a, g, "tlbBtnFiltra")
                     ' Author Eco matches codes 1 and 501, so the list must drop from four rows to
                     ' two.
                     Cerca(a, New Dictionary(Of String, String) From {{"C3", "Eco"}})
                     Attendi(Function() elenco.dvRicerca.Count = 2)
                     a.Interfaccia(Sub() Assert.Equal(2, elenco.gridRicerca.RowCount))

                     Premi(a, g, "tlbBtnOpzioni")
                     Dim p = Parametri(a)
                     a.Interfaccia(Sub()
                                       Dim lista = CType(Automa.Campo(p, "lstColonne"), CheckedListBox)
                                       For i = 0 To lista.Items.Count - 1
                                           ' Unchecking C4 (the year) in the column list is what
                                           ' later makes the column hidden, both in the grid and
                                           ' in the export.
                                           If CType(lista.Items(i), GenericListClass).Key = "C4" Then lista.SetItemChecked(i, False)
                                       Next
                                   End Sub)
                     Premi(a, p, "btnOK")
                     Attendi(Function() Not elenco.gridRicerca.Splits(0).DisplayColumns("C4").Visible)

                     Premi(a, g, "tlbBtnExcel")
                     SceltaExcel(a, False)
                     Dim nome = EsportaGriglia(a)
                     Dim righe = Foglio(nome)
                     ' The header begins with two empty cells and has no year caption, because C4
                     ' was hidden before the export.
                     Assert.Equal({"", "", "ID", "Titolo", "Autore", "Editore", "Pagine", "Genere", "Data acquisto", "Letto", "Prezzo", "Note", "Sito web"}, righe(0))
                     ' Row index 2 is the second book, code 501. Three rows means the header plus
                     ' the two filtered books.
                     Assert.Equal({"", "", "501", "Baudolino", "Eco"}, righe(2).Take(5).ToArray)
                     Assert.Equal(3, righe.Count)
                     ' La miniatura della foto del libro 1 è nel foglio
                     Using pacchetto As New ExcelPackage(New FileInfo(nome))
                         ' Only book 1 has a photo, so exactly one picture is expected in the
                         ' sheet.
                         Assert.Equal(1, pacchetto.Workbook.Worksheets(1).Drawings.Count)
                     End Using
                     Chiudi(a, g)
                 End Sub)
        ' Dopo il riavvio la colonna resta nascosta
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Standard)
                     Dim g = a.Attendi(Of GestioneForm)()
                     Dim elenco = CType(Automa.Campo(g, "SearchControl"), Ricerca.Articolo)
                     a.Interfaccia(Sub()
                                       Assert.False(elenco.gridRicerca.Splits(0).DisplayColumns("C4").Visible)
                                       Assert.True(elenco.gridRicerca.Splits(0).DisplayColumns("C2").Visible)
                                   End Sub)
                     Chiudi(a, g)
                 End Sub)
    End Sub

    ' Lavoro 19: Excel, scelta 2: gli articoli con i titoli dei campi e un foglio per la sottotabella
    <Fact>
    Public Sub Catalogo_EsportaArticoliESottotabelle()
        Dim a As New Automa()
        ScriviArchivio(a.Cartella)
        Dim nome = a.Cartella & "catalogo.xlsx"
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Standard)
                     Dim g = a.Attendi(Of GestioneForm)()
                     Premi(a, g, "tlbBtnExcel")
                     SceltaExcel(a, True)
                     ' The parameter mask is confirmed with no values, so all four books are
                     ' exported.
                     Premi(a, Parametri(a), "btnOK")
                     SalvaCome(a, nome)
                     Chiudi(a, g)
                 End Sub)
        ' The file is read after Esegui returns, when the program has closed.
        Dim articoli = Foglio(nome)
        Assert.Equal({"Codice", "Titolo", "Autore", "Anno di pubblicazione"}, articoli(0).Take(4).ToArray)
        ' The codes come from both archive files, 1–3 and 501, in ascending order.
        Assert.Equal({"1", "2", "3", "501"}, articoli.Skip(1).Select(Function(r) r(0)).ToArray)
        Assert.Equal({"501", "Baudolino", "Eco", "2000"}, articoli(4).Take(4).ToArray)
        Using p As New ExcelPackage(New FileInfo(nome))
            ' One sheet holds the articles and one the Prestiti subtable, in that order.
            Assert.Equal({"Libri", "Prestiti"}, p.Workbook.Worksheets.Select(Function(w) w.Name).ToArray)
        End Using
        Dim prestiti = Foglio(nome, 2)
        Assert.Equal({"Codice", "Persona"}, prestiti(0).Take(2).ToArray)
        Assert.Contains("Giorni", prestiti(0))
        Assert.Equal(2, prestiti.Count)
        Assert.Equal("Mario", prestiti(1)(1))
        ' The Giorni column is found by caption, since only Codice and Persona have fixed
        ' positions. The Double 15.0 is shown as "15".
        Assert.Equal("15", prestiti(1)(Array.IndexOf(prestiti(0), "Giorni")))
    End Sub

    ' Lavoro 21: FastEdit ordina, modifica e salva nelle tabelle per RecordMAX, filtra, esporta, miniature
    <Fact>
    Public Sub FastEdit_OrdinaModificaSalvaFiltraEsporta()
        Dim a As New Automa()
        ScriviArchivio(a.Cartella)
        Dim dir = a.Cartella & "Archivi/Libri/"
        ' Il libro 501 ha una foto con l'apostrofo nel nome
        Dim archivio2 As New DataTable
        ' Renames book 501's photo in Archivio_2.xml to a name containing an apostrophe. The copy
        ' gives that name a real file.
        archivio2.ReadXml(dir & "Archivio_2.xml")
        archivio2.Rows(0)("Foto") = "l'isola.jpg"
        archivio2.WriteXml(dir & "Archivio_2.xml", XmlWriteMode.WriteSchema)
        File.Copy(dir & "Foto/r1.jpg", dir & "Foto/l'isola.jpg")
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Custom)
                     Dim fe = a.Attendi(Of FastEdit)()
                     Dim griglia = CType(Automa.Campo(fe, "gridEdit"), MyDataGrid)
                     ' Miniatura della foto del libro 1 generata in Foto_Ricerca e mostrata nella cella
                     Attendi(Function() File.Exists(dir & "Foto_Ricerca/r1.jpg"))
                     ' alta quanto una riga della griglia (ImageClass con l'altezza della riga)
                     Threading.Thread.Sleep(300)
                     ' Both the stream and the image are disposed before the UI goes on. The
                     ' thumbnail's height must equal the grid's RowHeight.
                     Using fs = File.OpenRead(dir & "Foto_Ricerca/r1.jpg"), img = Image.FromStream(fs)
                         Assert.Equal(griglia.RowHeight, img.Height)
                     End Using

                     a.Interfaccia(Sub()
                                       CType(Automa.Campo(fe, "cmbRecordSort"), MyComboBox).SelectedValue = "C2"
                                       ' Sorting by title gives rows 0–3 = codes 501, 2, 1, 3:
                                       ' Baudolino, Il barone, Il nome, Le città.
                                       Assert.Equal({"Baudolino", "Il barone rampante", "Il nome della rosa", "Le città invisibili"}, Enumerable.Range(0, 4).Select(Function(i) CStr(griglia(i, "C2"))).ToArray)
                                       ' la cella di Baudolino mostra la miniatura della foto con l'apostrofo
                                       Dim foto = griglia.Columns.First(Function(c) c.DataField = "Foto")
                                       Dim stile As New C1.Win.C1TrueDBGrid.Style
                                       ' Calls the style handler directly for row 0 (Baudolino)
                                       ' and its Foto column. A non-null ForegroundImage shows
                                       ' that the apostrophe file name was found.
                                       Automa.Chiama(fe, "gridEdit_FetchCellStyle", griglia, New C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs(0, griglia.Columns.IndexOf(foto), griglia.Splits(0).DisplayColumns(foto), stile))
                                       Assert.NotNull(stile.ForegroundImage)
                                       ' Row 1 is code 2. The focus makes the real key presses of
                                       ' BattiNellaCombo reach its C5 (publisher) cell.
                                       griglia.CurrentCell = griglia.Rows(1).Cells("C5")
                                       griglia.Focus()
                                   End Sub)
                     ' Editore battuto coi tasti veri: la B maiuscola (col Maiuscolo) apre la combo e ci entra
                     a.BattiNellaCombo(fe, griglia, "Bompiani")
                     a.Interfaccia(Sub()
                                       ' Modifiche scritte nelle celle: la seconda resta in modifica fino al salvataggio
                                       For Each x In {New With {.Riga = 2, .Testo = "La rosa"}, New With {.Riga = 0, .Testo = "Baudolino!"}}
                                           griglia.CurrentCell = griglia.Rows(x.Riga).Cells("C2")
                                           griglia.BeginEdit(True)
                                           griglia.EditingControl.Text = x.Testo
                                           If x.Riga = 2 Then griglia.EndEdit()
                                       Next
                                   End Sub)
                     Premi(a, fe, "tlbBtnSalva")
                     ' Code 501 is saved in Archivio_2 and codes 1 and 2 in Archivio_1. The
                     ' missing "Baudolino" there shows rows were not moved between tables.
                     Attendi(Function() File.ReadAllText(dir & "Archivio_2.xml").Contains("Baudolino!"))
                     Assert.Contains("La rosa", File.ReadAllText(dir & "Archivio_1.xml"))
                     Assert.Contains("<C5>Bompiani</C5>", File.ReadAllText(dir & "Archivio_1.xml"))
                     Assert.DoesNotContain("Baudolino", File.ReadAllText(dir & "Archivio_1.xml"))

                     Premi(a, fe, "btnFiltri")
                     ' Author Eco leaves codes 1 and 501.
                     Cerca(a, New Dictionary(Of String, String) From {{"C3", "Eco"}})
                     Attendi(Function() griglia.RowCount = 2)

                     Premi(a, fe, "tlbBtnExcel")
                     Dim nome = EsportaGriglia(a)
                     Dim righe = Foglio(nome)
                     Assert.Equal({"ID", "Foto", "Titolo"}, righe(0).Take(3).ToArray)
                     Assert.Equal(3, righe.Count)
                     ' Row 1 is code 1 with its new title. Its photo cell has no text because the
                     ' photo is a drawing.
                     Assert.Equal({"1", "", "La rosa"}, righe(1).Take(3).ToArray)
                     Using p As New ExcelPackage(New FileInfo(nome))
                         ' Both remaining books have a photo, so there are two drawings.
                         Assert.Equal(2, p.Workbook.Worksheets(1).Drawings.Count)
                     End Using
                     Chiudi(a, fe)
                 End Sub)
    End Sub

    ' Filtri dell'elenco: testo parziale senza distinzione di maiuscole, ordine decrescente,
    ' filtri riproposti alla ricerca successiva, ricerca nella sottotabella
    <Fact>
    Public Sub Ricerca_FiltriParzialiOrdineSottotabella()
        Dim a As New Automa()
        ScriviArchivio(a.Cartella)
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Standard)
                     Dim g = a.Attendi(Of GestioneForm)()
                     Dim elenco = CType(Automa.Campo(g, "SearchControl"), Ricerca.Articolo)
                     ' Letti nel thread dell'interfaccia, a filtro e ordine applicati
                     Dim codici = Function()
                                      Dim elencoCodici As Integer() = Nothing
                                      a.Interfaccia(Sub() elencoCodici = Enumerable.Range(0, elenco.dvRicerca.Count).Select(Function(i) CInt(elenco.dvRicerca(i)("Codice"))).ToArray)
                                      Return elencoCodici
                                  End Function
                     Premi(a, g, "tlbBtnFiltra")
                     Dim p = Parametri(a)
                     a.Interfaccia(Sub()
                                       CType(Automa.Campo(p, "cmbOrdine"), MyComboBox).SelectedValue = "C4"
                                       CType(Automa.Campo(p, "chkDecrescente"), CheckBox).Checked = True
                                   End Sub)
                     ' "IL" matches, without regard to case, "Il nome della rosa" (1980), "Le
                     ' città invisibili" (via "invisibili", 1972) and "Il barone rampante" (1957),
                     ' but not "Baudolino". Year descending gives {1, 3, 2}.
                     Cerca(a, New Dictionary(Of String, String) From {{"C2", "IL"}})
                     Attendi(Function() elenco.dvRicerca.Count = 3)
                     Assert.Equal({1, 3, 2}, codici())

                     Premi(a, g, "tlbBtnFiltra")
                     p = Parametri(a)
                     a.Interfaccia(Sub()
                                       Assert.Equal("IL", CType(Automa.Campo(p, "txtValori"), Dictionary(Of String, MyTextBox))("C2").Text)
                                       Assert.Equal("C4", CType(Automa.Campo(p, "cmbOrdine"), MyComboBox).SelectedValue)
                                       Assert.True(CType(Automa.Campo(p, "chkDecrescente"), CheckBox).Checked)
                                   End Sub)
                     ' "mario" matches the Prestiti row of book 2 only. The C2 box still holds
                     ' "IL", which book 2's title also contains, so the result is {2}.
                     Cerca(a, New Dictionary(Of String, String) From {{"C14", "mario"}})
                     Attendi(Function() elenco.dvRicerca.Count = 1)
                     Assert.Equal({2}, codici())
                     Chiudi(a, g)
                 End Sub)
    End Sub

    ' FastEdit: numeri, date, caselle e valori fissi scritti nelle celle arrivano nell'archivio col loro tipo
    <Fact>
    Public Sub FastEdit_SalvaOgniTipoDiColonna()
        Dim a As New Automa()
        ScriviArchivio(a.Cartella)
        a.Esegui(Sub()
                     Apri(a, Enums.GestioneArchiviLayout.Custom)
                     Dim fe = a.Attendi(Of FastEdit)()
                     Dim griglia = CType(Automa.Campo(fe, "gridEdit"), MyDataGrid)
                     ' Waits until all four books from both tables are in the grid.
                     Attendi(Function() griglia.RowCount = 4)
                     a.Interfaccia(Sub()
                                       ' Every edit goes to row 1, which holds code 2. The date is
                                       ' typed as the current culture's short date, as a user
                                       ' would type it.
                                       For Each x In {New With {.Campo = "C4", .Testo = "1999"}, New With {.Campo = "C8", .Testo = New Date(2021, 3, 15).ToShortDateString}, New With {.Campo = "C7", .Testo = "Saggio"}}
                                           griglia.CurrentCell = griglia.Rows(1).Cells(x.Campo)
                                           griglia.BeginEdit(True)
                                           griglia.EditingControl.Text = x.Testo
                                           griglia.EndEdit()
                                       Next
                                       griglia.CurrentCell = griglia.Rows(1).Cells("C9")
                                       ' The checkbox C9 is set through the cell Value, not an
                                       ' editing control.
                                       griglia.CurrentCell.Value = True
                                   End Sub)
                     Premi(a, fe, "tlbBtnSalva")
                     Dim dir = a.Cartella & "Archivi/Libri/"
                     ' Polls for the fixed value, then reads the file with its schema so each
                     ' column keeps its type.
                     Attendi(Function() File.ReadAllText(dir & "Archivio_1.xml").Contains("Saggio"))
                     Dim dt As New DataTable
                     dt.ReadXml(dir & "Archivio_1.xml")
                     Dim r = dt.Select("Codice = 2")(0)
                     Assert.Equal(1999.0, r("C4"))
                     Assert.Equal(New Date(2021, 3, 15), r("C8"))
                     Assert.Equal(True, r("C9"))
                     Assert.Equal("Saggio", r("C7"))
                     ' The untouched title shows that editing the other columns left C2 as it was.
                     Assert.Equal("Il barone rampante", r("C2"))
                     Chiudi(a, fe)
                 End Sub)
    End Sub

End Class
