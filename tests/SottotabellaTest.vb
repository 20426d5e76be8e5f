Imports Configurazioni

Public Class SottotabellaTest

    ' Lavoro 14: sottotabella "Prestiti" del record 1: righe aggiunte nella riga nuova, modificate ed eliminate;
    ' file allegato e aperto dai pulsanti; valori della combo con i loro utilizzi; salvata col record e riletta
    ' al riavvio, come la larghezza delle colonne.
    <Fact>
    Public Sub Sottotabella_RigheFileValoriLarghezze()
        Dim a As New Automa()
        Dim ricevuta = a.Cartella & "ricevuta.pdf"
        File.WriteAllText(ricevuta, "pdf")
        Dim registro = Automa.FintoXdgOpen()
        Dim larghezza As Integer
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim grid As MyDataGrid = Nothing
                     a.Interfaccia(Sub()
                                       grid = CType(Automa.Campo(g, "gridCampi"), MyDataGrid())(1)
                                       ' Colonna ristretta come col mouse.
                                       CType(grid, DataGridView).Columns("C1").Width = 80
                                       larghezza = CType(grid, DataGridView).Columns("C1").Width
                                       CType(Automa.Campo(g, "txtCampi_Collection"), IEnumerable).Cast(Of MyTextBox).First(Function(t) t.DataField = "C2").Text = "Libro"
                                       For Each r In {({"Mario", "Roma"}), ({"Anna", "Roma"})}
                                           Dim nuova = CType(grid, DataGridView).Rows.Count - 1
                                           Scrivi(grid, nuova, "C1", r(0))
                                           Scrivi(grid, nuova, "C5", r(1))
                                       Next
                                       Scrivi(grid, 2, "C1", "Luca")
                                       Scrivi(grid, 0, "C1", "Mario Rossi")
                                       CType(grid, DataGridView).CurrentCell = CType(grid, DataGridView).Rows(2).Cells("C5")
                                       grid.Focus()
                                   End Sub)
                     ' Luogo battuto coi tasti veri: la M maiuscola (col Maiuscolo) apre la combo e ci entra.
                     a.BattiNellaCombo(g.FindForm(), grid, "Milano")
                     Clic(a, grid, 0, GetType(MyDataGridFileSearchColumn))
                     a.ScegliFile(ricevuta)
                     Clic(a, grid, 0, GetType(MyDataGridFileOpenColumn))
                     Assert.Equal(a.Cartella & "Archivi/Libri/Files/ricevuta.pdf", Automa.Aperto(registro))
                     Premi(a, g, "tlbBtnSalva")
                     Assert.Equal({"Mario Rossi|Roma|ricevuta.pdf", "Anna|Roma|", "Luca|Milano|"}, Righe(a))
                     Assert.Equal({"Milano=1", "Roma=2"}, Valori(a))
                     ' Eliminata l'ultima riga che lo usa, il valore esce dall'elenco e dalla combo.
                     Clic(a, grid, 2, GetType(MyDataGridDeleteRowColumn))
                     Premi(a, g, "tlbBtnSalva")
                     Assert.Equal({"Mario Rossi|Roma|ricevuta.pdf", "Anna|Roma|"}, Righe(a))
                     Assert.Equal({"Roma=2"}, Valori(a))
                     a.Interfaccia(Sub()
                                       Assert.Equal({"Roma"}, grid.Columns.First(Function(c) c.DataField = "C5").ValueItems.Values.Select(Function(v) v.Value).ToArray())
                                   End Sub)
                 End Sub)
        Assert.Equal("pdf", File.ReadAllText(a.Cartella & "Archivi/Libri/Files/ricevuta.pdf"))

        ' Al riavvio il record 1 mostra le sue righe, i valori della combo e la larghezza salvata.
        Dim b As New Automa(a.Cartella)
        b.Esegui(Sub()
                     Dim g = b.ApriLibri()
                     b.Interfaccia(Sub()
                                       Dim grid = CType(Automa.Campo(g, "gridCampi"), MyDataGrid())(1)
                                       Assert.Equal({"Mario Rossi", "Anna", ""}, CType(grid, DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("C1").FormattedValue)).ToArray())
                                       Assert.Equal({"Roma"}, grid.Columns.First(Function(c) c.DataField = "C5").ValueItems.Values.Select(Function(v) v.Value).ToArray())
                                       Assert.InRange(CType(grid, DataGridView).Columns("C1").Width, larghezza - g.Width \ 100, larghezza + g.Width \ 100)
                                   End Sub)
                 End Sub)
    End Sub

    ' Scrive nella cella come l'utente: la rende corrente, la modifica e conferma.
    Private Shared Sub Scrivi(grid As MyDataGrid, riga As Integer, campo As String, testo As String)
        Dim dgv As DataGridView = grid
        dgv.CurrentCell = dgv.Rows(riga).Cells(campo)
        dgv.BeginEdit(True)
        dgv.EditingControl.Text = testo
        dgv.EndEdit()
    End Sub

    ' Clic vero del mouse (xdotool) sul pulsante della colonna del tipo dato nella riga data, portato in vista
    ' (coi pulsanti, le ultime colonne) da un clic in fondo alla barra orizzontale.
    Private Shared Sub Clic(a As Automa, grid As MyDataGrid, riga As Integer, tipo As Type)
        a.Clic(Function()
                   Dim barra = CType(Automa.Campo(grid, "HorizontalScrollBar"), ScrollBar)
                   Return barra.PointToScreen(New Point(barra.Width - 30, barra.Height \ 2))
               End Function)
        a.Clic(Function()
                   Dim dgv As DataGridView = grid
                   Dim cella = dgv.GetCellDisplayRectangle(grid.Columns.IndexOf(grid.Columns.First(Function(c) c.GetType() Is tipo)), riga, True)
                   Return dgv.PointToScreen(New Point(cella.X + cella.Width \ 2, cella.Y + cella.Height \ 2))
               End Function)
    End Sub

    ' Righe del file della sottotabella del record 1: persona, luogo, ricevuta.
    Private Shared Function Righe(a As Automa) As String()
        Dim ds As New DataSet
        ds.ReadXml(a.Cartella & "Archivi/Libri/Tabelle/T14_C1.xml")
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("C1"), r("C5"), r("C7"))).ToArray()
    End Function

    ' Valori della combo "Luogo" con i loro utilizzi.
    Private Shared Function Valori(a As Automa) As String()
        Dim ds As New DataSet
        ds.ReadXml(a.Cartella & "Archivi/Libri/Valori/14@5.xml")
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Valore")) & "=" & CStr(r("Utilizzi"))).OrderBy(Function(s) s).ToArray()
    End Function

    Private Shared Sub Premi(a As Automa, g As Gestione, pulsante As String)
        a.Interfaccia(Sub() CType(Automa.Campo(g.FindForm(), pulsante), Telerik.WinControls.UI.CommandBarButton).PerformClick())
    End Sub
End Class
