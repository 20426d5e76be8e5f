Imports Configurazioni

Public Class CampiTest

    ' Lavoro 9: "..." accanto a un testo apre l'editor con il testo del campo; OK lo riscrive, Annulla no.
    <Fact>
    Public Sub TestoLungo_OkRiscrive_AnnullaLascia()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = ApriLibri(a)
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

    ' Lavoro 10: "..." di un campo file copia il file scelto in <archivio>/Files e ne scrive il nome.
    <Fact>
    Public Sub File_AllegaCopiaInFiles()
        Dim a As New Automa()
        Dim origine = a.Cartella & "scheda.txt"
        File.WriteAllText(origine, "prova")
        a.Esegui(Sub()
                     Dim g = ApriLibri(a)
                     Dim btn As MyButton_FindFile = Nothing
                     a.Interfaccia(Sub() btn = Elenco(Of MyButton_FindFile)(g, "btnFindFile_Collection").Single())
                     a.Avvia(Sub() btn.PerformClick())
                     ScegliFile(a, origine)
                     Dim nome As String = Nothing
                     a.Interfaccia(Sub() nome = btn.txtFile.Text)
                     Assert.Equal("scheda.txt", nome)
                     Assert.Equal("prova", File.ReadAllText(a.Cartella & "Archivi/Libri/Files/scheda.txt"))
                 End Sub)
    End Sub

    ' Lavoro 11: "Apri" di un campo collegamento apre l'indirizzo scritto.
    <Fact>
    Public Sub Collegamento_ApreIndirizzo()
        Dim a As New Automa()
        Dim registro = FintoXdgOpen()
        a.Esegui(Sub()
                     Dim g = ApriLibri(a)
                     a.Interfaccia(Sub()
                                       Dim lnk = Elenco(Of MyLinkLabel)(g, "lnkCampi_Collection").Single()
                                       lnk.objTextLink.Text = " https://example.org/libro?id=7 "
                                       Automa.Chiama(lnk, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(lnk.Links(0)))
                                   End Sub)
                     Assert.Equal("https://example.org/libro?id=7", Aperto(registro))
                 End Sub)
    End Sub

    ' Lavoro 12: la data scelta si salva; "Nessuna data" la toglie: salvata come DBNull, ricaricata senza data.
    <Fact>
    Public Sub Data_ImpostaEToglie()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = ApriLibri(a)
                     Dim nessuna As MyLink_NoData = Nothing
                     a.Interfaccia(Sub()
                                       nessuna = Elenco(Of MyLink_NoData)(g, "txtNoData_Collection").Single()
                                       Elenco(Of MyTextBox)(g, "txtCampi_Collection").First(Function(t) t.DataField = "C2").Text = "Libro"
                                       nessuna.txtControlData.Value = New Date(2021, 3, 14)
                                   End Sub)
                     Premi(a, g, "tlbBtnSalva")
                     Assert.Equal(New Date(2021, 3, 14), Registrato(a)("C8"))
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

    ' Apre "Libri" nella disposizione proposta e restituisce il pannello di modifica.
    Private Shared Function ApriLibri(a As Automa) As Gestione
        Dim scelta = a.Attendi(Of SceltaCollezione)()
        a.Interfaccia(Sub() CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = "Libri")
        a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
        Dim f = a.Attendi(Of GestioneForm)()
        ' Mono elabora le chiamate anche durante il Load: si attende l'evento Shown.
        Dim mostrata As Boolean
        Do Until mostrata
            Threading.Thread.Sleep(100)
            a.Interfaccia(Sub() mostrata = CBool(Automa.Campo(f, "shown_raised")))
        Loop
        Return CType(Automa.Campo(f, "EditingForm"), Gestione)
    End Function

    ' Nella finestra di scelta file di Mono scrive il percorso nel nome del file e preme "Open".
    Private Shared Sub ScegliFile(a As Automa, percorso As String)
        Dim limite = Date.Now.AddSeconds(30)
        Dim d As Form
        Do
            d = a.Attendi(Of Form)()
            Threading.Thread.Sleep(100)
        Loop Until d.GetType().Name = "DialogForm" OrElse Date.Now > limite
        a.Interfaccia(Sub()
                          Dim figli = Automa.Discendenti(d).ToList()
                          Dim etichetta = figli.First(Function(c) c.Text = "File name:")
                          figli.OfType(Of ComboBox).First(Function(c) Math.Abs(c.Top - etichetta.Top) < 10).Text = percorso
                          CType(figli.First(Function(c) TypeOf c Is Button AndAlso c.Text = "Open"), Button).PerformClick()
                      End Sub)
    End Sub

    ' Mette in testa al PATH un finto xdg-open che annota il suo argomento nel file restituito.
    Private Shared Function FintoXdgOpen() As String
        Dim cartella = Path.Combine(Path.GetTempPath(), "collezioni_xdg")
        Directory.CreateDirectory(cartella)
        Dim script = Path.Combine(cartella, "xdg-open")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" >> ""$COLLEZIONI_APERTI""" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim registro = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("COLLEZIONI_APERTI", registro)
        Dim percorso = Environment.GetEnvironmentVariable("PATH")
        If Not percorso.StartsWith(cartella & ":") Then Environment.SetEnvironmentVariable("PATH", cartella & ":" & percorso)
        Return registro
    End Function

    ' L'argomento dell'unica apertura annotata.
    Private Shared Function Aperto(registro As String) As String
        Dim limite = Date.Now.AddSeconds(10)
        Do While New FileInfo(registro).Length = 0 AndAlso Date.Now < limite
            Threading.Thread.Sleep(100)
        Loop
        Return File.ReadAllLines(registro).Single()
    End Function

    Private Shared Function Elenco(Of T)(g As Gestione, nome As String) As IEnumerable(Of T)
        Return CType(Automa.Campo(g, nome), IEnumerable).Cast(Of T)()
    End Function
End Class
