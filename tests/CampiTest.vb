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

    Private Shared Function Elenco(Of T)(g As Gestione, nome As String) As IEnumerable(Of T)
        Return CType(Automa.Campo(g, nome), IEnumerable).Cast(Of T)()
    End Function
End Class
