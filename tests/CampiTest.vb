Imports Configurazioni

Public Class CampiTest

    ' Lavoro 9: "..." accanto a un testo apre l'editor con il testo del campo; OK lo riscrive, Annulla no.
    <Fact>
    Public Sub TestoLungo_OkRiscrive_AnnullaLascia()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim btn As MyButton = Nothing
                     a.Interfaccia(Sub()
                                       btn = Elenco(Of MyButton)(g, "btnCampi_Collection").First(Function(b) b.txtControlReference.DataField = "C2")
                                       btn.txtControlReference.Text = "Il nome"
                                   End Sub)
                     Dim atteso = "Il nome"
                     For Each conferma In {True, False}
                         a.Avvia(Sub() btn.PerformClick())
                         Dim ed = a.Attendi(Of TextBoxEditing)()
                         a.Interfaccia(Sub()
                                           Dim box = CType(Automa.Campo(ed, "txtCampo"), MyTextBox)
                                           Assert.Equal(atteso, box.Text)
                                           box.Text = If(conferma, "Il nome della rosa", "scartato")
                                           CType(Automa.Campo(ed, If(conferma, "btnOK", "btnAnnulla")), MyButton).PerformClick()
                                       End Sub)
                         atteso = "Il nome della rosa"
                         Dim testo As String = Nothing
                         a.Interfaccia(Sub() testo = btn.txtControlReference.Text)
                         Assert.Equal(atteso, testo)
                     Next
                 End Sub)
    End Sub

    ' Lavoro 10: "..." di un campo file copia il file scelto in <archivio>/Files e ne scrive il nome;
    ' "Apri" lo apre con il programma del sistema, e con il campo vuoto non fa nulla.
    <Fact>
    Public Sub File_AllegaCopiaInFiles_Apri()
        Dim a As New Automa()
        Dim origine = a.Cartella & "scheda.txt"
        File.WriteAllText(origine, "prova")
        Dim registro = Automa.FintoXdgOpen()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim btn As MyButton_FindFile = Nothing
                     Dim apri As MyLink_OpenFile = Nothing
                     Dim clic = Sub() Automa.Chiama(apri, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(apri.Links(0)))
                     a.Interfaccia(Sub()
                                       btn = Elenco(Of MyButton_FindFile)(g, "btnFindFile_Collection").Single()
                                       apri = Elenco(Of MyLink_OpenFile)(g, "lnkOpenFile_Collection").Single()
                                   End Sub)
                     a.Interfaccia(clic)
                     a.Avvia(Sub() btn.PerformClick())
                     a.ScegliFile(origine)
                     Dim nome As String = Nothing
                     a.Interfaccia(Sub() nome = btn.txtFile.Text)
                     Assert.Equal("scheda.txt", nome)
                     Assert.Equal("prova", File.ReadAllText(a.Cartella & "Archivi/Libri/Files/scheda.txt"))
                     a.Interfaccia(clic)
                     Assert.Equal(a.Cartella & "Archivi/Libri/Files/scheda.txt", Automa.Aperto(registro))
                 End Sub)
    End Sub

    ' Lavoro 11: "Apri" di un campo collegamento apre l'indirizzo scritto.
    <Fact>
    Public Sub Collegamento_ApreIndirizzo()
        Dim a As New Automa()
        Dim registro = Automa.FintoXdgOpen()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     a.Interfaccia(Sub()
                                       Dim lnk = Elenco(Of MyLinkLabel)(g, "lnkCampi_Collection").Single()
                                       lnk.objTextLink.Text = " https://example.org/libro?id=7 "
                                       Automa.Chiama(lnk, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(lnk.Links(0)))
                                   End Sub)
                     Assert.Equal("https://example.org/libro?id=7", Automa.Aperto(registro))
                 End Sub)
    End Sub

    ' Lavoro 12: la data scelta o battuta si salva; "Nessuna data" la toglie: salvata come DBNull, ricaricata senza data.
    <Fact>
    Public Sub Data_ImpostaEToglie()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim nessuna As MyLink_NoData = Nothing
                     a.Interfaccia(Sub()
                                       nessuna = Elenco(Of MyLink_NoData)(g, "txtNoData_Collection").Single()
                                       Elenco(Of MyTextBox)(g, "txtCampi_Collection").First(Function(t) t.DataField = "C2").Text = "Libro"
                                       nessuna.txtControlData.Value = New Date(2021, 3, 14)
                                   End Sub)
                     Premi(a, g, "tlbBtnSalva")
                     Assert.Equal(New Date(2021, 3, 14), Registrato(a)("C8"))
                     ' Un giorno di una cifra battuto coi tasti veri conta subito: F5 col fuoco ancora nella data lo salva.
                     ' (la data appena presa non ha parti scelte: Destra sceglie il mese, poi il giorno)
                     Dim f As Form = Nothing
                     a.Interfaccia(Sub()
                                       f = g.FindForm()
                                       nessuna.txtControlData.Focus()
                                   End Sub)
                     a.Tasti(f, &HFF53, &HFF53, AscW("4"), &HFFC2)
                     Assert.Equal(New Date(2021, 3, 4), Registrato(a)("C8"))
                     a.Interfaccia(Sub() Automa.Chiama(nessuna, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(nessuna.Links(0))))
                     Premi(a, g, "tlbBtnSalva")
                     Assert.Equal(DBNull.Value, Registrato(a)("C8"))
                     ' Una data mostrata ma non salvata sparisce ricaricando il record.
                     a.Interfaccia(Sub() nessuna.txtControlData.Value = New Date(2022, 1, 1))
                     Premi(a, g, "tlbStandard", "tlbBtnPrimo")
                     a.Interfaccia(Sub()
                                       Assert.Equal(DateTimePickerFormat.Custom, nessuna.txtControlData.Format)
                                       Assert.Equal(nessuna.txtControlData.NoDataValue, nessuna.txtControlData.CustomFormat)
                                   End Sub)
                 End Sub)
    End Sub

    ' Preme un pulsante della barra della finestra, dato il percorso dei campi a partire dalla finestra.
    Private Shared Sub Premi(a As Automa, g As Gestione, ParamArray percorso As String())
        a.Interfaccia(Sub()
                          Dim o As Object = g.FindForm()
                          For Each nome In percorso
                              o = Automa.Campo(o, nome)
                          Next
                          CType(o, Telerik.WinControls.UI.CommandBarButton).PerformClick()
                      End Sub)
    End Sub

    ' Il record 1 come è scritto nel file dell'archivio.
    Private Shared Function Registrato(a As Automa) As DataRow
        Dim ds As New DataSet
        ds.ReadXml(a.Cartella & "Archivi/Libri/Archivio_1.xml")
        Return ds.Tables(0).Select("Codice = 1").Single()
    End Function

    Private Shared Function Elenco(Of T)(g As Gestione, nome As String) As IEnumerable(Of T)
        Return CType(Automa.Campo(g, nome), IEnumerable).Cast(Of T)()
    End Function
End Class
