''' <summary>
''' These tests drive the running program through Automa: Esegui wraps each test, Attendi waits for
''' a form to appear, and control reads or clicks happen inside Interfaccia blocks. The assertions
''' themselves run outside those blocks. A click that leads to a message is started with Avvia, and
''' Messaggio then returns that message's text. The layout tests read control positions from the
''' fields panel of the Libri collection.
''' </summary>
Public Class AvvioTest
    ' Lavoro 1: all'avvio si apre "Scelta collezione" con le collezioni della cartella dei dati.
    <Fact>
    Public Sub Avvio_MostraLeCollezioniDellaCartellaDati()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim scelta = a.Attendi(Of SceltaCollezione)()
                     Dim elenco As New List(Of String)
                     a.Interfaccia(Sub()
                                       Assert.Equal("Scelta collezione", scelta.Text)
                                       Dim cmb = CType(Automa.Campo(scelta, "cmbCollezione"), Configurazioni.MyComboBox)
                                       ' The combo's DataSource is treated as a sequence of
                                       ' CatalogoClass items, and each item's Codice is collected.
                                       For Each c As Configurazioni.CatalogoClass In CType(cmb.DataSource, IEnumerable)
                                           elenco.Add(c.Codice)
                                       Next
                                   End Sub)
                     ' The list is sorted before comparing, so the test does not depend on the
                     ' order the combo lists the collections in.
                     Assert.Equal({"Libri", "Monete_Antiche"}, elenco.OrderBy(Function(x) x).ToArray())
                 End Sub)
    End Sub
End Class

Public Class SceltaTest
    ' Lavoro 2: Custom su un archivio vuoto mostra il messaggio 192 e lascia aperta la scelta.
    <Fact>
    Public Sub Custom_ArchivioVuoto_Messaggio192()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim scelta = a.Attendi(Of SceltaCollezione)()
                     ' The Custom layout has to be selected before OK is clicked, because the OK
                     ' click is what uses it.
                     a.Interfaccia(Sub() CType(Automa.Campo(scelta, "cmbLayout"), Configurazioni.MyComboBox).SelectedValue = CInt(Configurazioni.Enums.GestioneArchiviLayout.Custom))
                     a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), Configurazioni.MyButton).PerformClick())
                     Assert.Contains("L'archivio è vuoto", a.Messaggio())
                     Assert.True(Directory.Exists(a.Cartella & "Archivi/Libri/Foto_Ricerca"))
                 End Sub)
    End Sub
End Class

Public Class ImpaginazioneTest
    ' Regole dell'impaginazione nel pannello dei campi: le righe non si sovrappongono e ogni
    ' controllo della colonna 2 sta a destra dell'etichetta più larga della colonna 1.
    <Fact>
    Public Sub PannelloCampi_ColonneDopoLEtichettaPiuLarga_RigheSenzaSovrapposizioni()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     a.Interfaccia(Sub()
                                       ' Only visible controls that have a PosizioneRiga property
                                       ' are kept, with their row and column read by name. Rows of
                                       ' 0 or less are dropped from the checks.
                                       Dim posti = g.panelCampi.Controls.Cast(Of Control)().Where(Function(c) c.Visible AndAlso c.GetType().GetProperty("PosizioneRiga") IsNot Nothing).
                                           Select(Function(c) (c, Riga:=CInt(Automa.Campo(c, "PosizioneRiga")), Colonna:=CInt(Automa.Campo(c, "PosizioneColonna")))).Where(Function(p) p.Riga > 0).ToList()
                                       ' The margin is the right edge of the widest column-1
                                       ' label. Max throws if column 1 has no labels.
                                       Dim margine = posti.Where(Function(p) p.Colonna = 1 AndAlso TypeOf p.c Is Configurazioni.MyLabel).Max(Function(p) p.c.Right)
                                       Assert.All(posti.Where(Function(p) p.Colonna = 2), Sub(p) Assert.True(p.c.Left >= margine, p.c.Name))
                                       Dim righe = posti.GroupBy(Function(p) p.Riga).OrderBy(Function(r) r.Key).ToList()
                                       For i = 1 To righe.Count - 1
                                           ' Rows are compared in ascending order. For example, a
                                           ' row whose lowest bottom is 40 followed by a row whose
                                           ' highest top is 42 passes.
                                           Assert.True(righe(i - 1).Max(Function(p) p.c.Bottom) <= righe(i).Min(Function(p) p.c.Top), "riga " & righe(i).Key)
                                       Next
                                   End Sub)
                 End Sub)
    End Sub

    ' Il campo Open Library messo dopo Autore ha la sua riga, tra Autore e Anno di pubblicazione.
    <Fact>
    Public Sub PannelloCampi_OpenLibraryDopoAltriCampi_NellaSuaRiga()
        Dim a As New Automa()
        Dim struttura As New Xml.XmlDocument
        struttura.Load(a.Cartella & "Strutture/Libri.xml")
        ' InsertAfter on a node already in the document moves it. Here it places the
        ' OpenLibrary_Codice field after the top-level field with Codice 3, before the program
        ' loads the file.
        struttura.DocumentElement.InsertAfter(struttura.SelectSingleNode("//Campo[@Tipo='OpenLibrary_Codice']"), struttura.SelectSingleNode("//Campo[@Codice='3' and not(@Padre)]"))
        struttura.Save(a.Cartella & "Strutture/Libri.xml")
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     a.Interfaccia(Sub()
                                       ' Controls without a DataField property yield Nothing and
                                       ' never match a name.
                                       Dim campo = Function(nome As String) g.panelCampi.Controls.Cast(Of Control)().First(Function(c) CStr(c.GetType().GetProperty("DataField")?.GetValue(c)) = nome)
                                       ' Single fails unless panelCampi holds exactly one MyPanel.
                                       Dim pannello = g.panelCampi.Controls.OfType(Of Configurazioni.MyPanel)().Single()
                                       Assert.True(campo("C3").Bottom <= pannello.Top AndAlso pannello.Bottom <= campo("C4").Top, pannello.Bounds.ToString())
                                   End Sub)
                 End Sub)
    End Sub
End Class
