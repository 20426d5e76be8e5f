Imports Configurazioni
Imports Telerik.WinControls.UI

Public Class FunzioniComuniTest
    ' GetValidName (dà il nome alla copertina scaricata dal titolo): i caratteri vietati nei nomi di file
    ' diventano "_", quelli di controllo spariscono, gli spazi ai lati pure.
    <Fact>
    Public Sub GetValidName_SostituisceICaratteriVietati()
        Assert.Equal("a_b_c" & New String("_"c, 7) & "d", New FunzioniComuni.GestioneFiles().File.GetValidName(" a:b/c\*?""<>|" & vbTab & "d "))
    End Sub

    ' La sottotabella del campo 3 di una scheda si salva in Tabelle\T03_C1.xml (del campo 103 in T103_C1.xml)
    ' e da lì si rilegge tornando alla scheda.
    <Theory>
    <InlineData(3, "T03")>
    <InlineData(103, "T103")>
    Public Sub Sottotabella_DelCampo_FileTNumeroDelCampo(numero As Integer, nome As String)
        Dim a As New Automa()
        Dim struttura = a.Cartella & "Strutture/Monete_Antiche.xml"
        File.WriteAllText(struttura, File.ReadAllText(struttura).Replace("<Campo Codice=""3"" Descrizione=""Metallo"" Tipo=""ComboDropDown_Codice"" Ordine=""3"" PossibiliValori=""Oro;Argento;Bronzo;Rame"" />",
            String.Format("<Campo Codice=""{0}"" Descrizione=""Pesate"" Tipo=""Tabella_Codice"" Ordine=""3"" /><Campo Padre=""{0}"" Codice=""1"" Descrizione=""Peso"" Tipo=""Testo_Codice"" Ordine=""0"" CaratteriMax=""20"" />", numero)))
        a.Esegui(Sub()
                     Dim scelta = a.Attendi(Of SceltaCollezione)()
                     OpenLibraryTest.Pronta(scelta)
                     a.Interfaccia(Sub() CType(Automa.Campo(scelta, "cmbCollezione"), MyComboBox).SelectedValue = "Monete_Antiche")
                     a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
                     Dim finestra = a.Attendi(Of GestioneForm)()
                     OpenLibraryTest.Pronta(finestra)
                     Dim g = CType(Automa.Campo(finestra, "EditingForm"), Gestione)
                     Dim griglia = CType(Automa.Campo(g, "gridCampi"), MyDataGrid())(1)
                     a.Interfaccia(Sub()
                                       CType(Automa.Campo(g, "txtCampi_Collection"), List(Of MyTextBox))(0).Text = "Aureo"
                                       ' la riga va nella vista della griglia come fa la griglia stessa (job 14 prova la digitazione)
                                       griglia(0, "C1") = "8 g"
                                       CType(Automa.Campo(finestra, "tlbBtnSalva"), CommandBarButton).PerformClick()
                                   End Sub)
                     Assert.True(File.Exists(a.Cartella & "Archivi/Monete_Antiche/Tabelle/" & nome & "_C1.xml"))
                     a.Interfaccia(Sub()
                                       CType(Automa.Campo(finestra, "tlbBtnNuovo"), CommandBarButton).PerformClick()
                                       Assert.Equal(0, CType(griglia.DataSource, DataView).Count)
                                       CType(Automa.Campo(Automa.Campo(finestra, "tlbStandard"), "tlbBtnPrimo"), CommandBarButton).PerformClick()
                                       Assert.Equal("8 g", griglia(0, "C1"))
                                   End Sub)
                 End Sub)
    End Sub
End Class
