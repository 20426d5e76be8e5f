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
                                       For Each c As Configurazioni.CatalogoClass In CType(cmb.DataSource, IEnumerable)
                                           elenco.Add(c.Codice)
                                       Next
                                   End Sub)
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
                     a.Interfaccia(Sub() CType(Automa.Campo(scelta, "cmbLayout"), Configurazioni.MyComboBox).SelectedValue = CInt(Configurazioni.Enums.GestioneArchiviLayout.Custom))
                     a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), Configurazioni.MyButton).PerformClick())
                     Assert.Contains("L'archivio è vuoto", a.Messaggio())
                     Assert.True(Directory.Exists(a.Cartella & "Archivi/Libri/Foto_Ricerca"))
                 End Sub)
    End Sub
End Class
