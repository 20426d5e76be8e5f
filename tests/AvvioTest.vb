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
