Imports System.Drawing.Imaging
Imports System.Threading

' Lavori 15 e 16: foto del record e foto aggiuntive, su "Libri" (con foto) nel layout Standard.
Public Class FotoTest
    ' Lavoro 15: scelta, rotazione, scansione, salvataggio con miniatura, ingrandimento, rimozione.
    <Fact>
    Public Sub Foto_ScegliRuotaScansionaIngrandisciRimuovi()
        Dim a As New Automa()
        Dim scansione = Immagine(a, "pagina.png", 40, 90, ImageFormat.Png)
        Environment.SetEnvironmentVariable("SCANNER_IMAGE", scansione)
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim archivio = a.Cartella & "Archivi/Libri/Foto/"
                     a.Interfaccia(Sub() Testo(g, "C2").Text = "Il nome della rosa")
                     ' Scelta della foto 1 dalla finestra di apertura file
                     a.Avvia(Sub() Bottone(g, "btnFoto").PerformClick())
                     a.ScegliFile(Immagine(a, "copertina.jpg", 120, 60, ImageFormat.Jpeg))
                     a.Interfaccia(Sub()
                                       Assert.Equal("copertina.jpg", Testo(g, "txtFoto").Text)
                                       Assert.NotNull(Foto(g, "picFoto").Image)
                                       ' la prossima scelta riparte dalla cartella della foto
                                       Assert.Equal(a.Cartella.TrimEnd(Path.DirectorySeparatorChar), g.ConfigurazioniSoftware.CurrentOptions.LastImagePath)
                                       Bottone(g, "btnFotoRuota").PerformClick()
                                   End Sub)

                     ' Scansione nella foto 2: lo scanner finto prende SCANNER_IMAGE
                     a.Avvia(Sub() Bottone(g, "btnScan2").PerformClick())
                     Dim scan = a.Attendi(Of Scanner.Scan)()
                     a.Interfaccia(Sub()
                                       scan.FileName = "retro"
                                       CType(Automa.Discendenti(scan).First(Function(c) c.Name = "btnOK"), Button).PerformClick()
                                   End Sub)
                     a.Aspetta(Function() g.Visible AndAlso Testo(g, "txtFoto2").Text = "retro.jpg")
                     Salva(a, g)
                     Using img = Leggi(archivio & "copertina.jpg")
                         ' Ruotata di 90° in senso orario: larghezza e altezza scambiate,
                         ' l'angolo rosso passa in alto a destra
                         Assert.Equal(New Size(60, 120), img.Size)
                         Assert.True(img.GetPixel(55, 4).R > 200 AndAlso img.GetPixel(4, 4).R < 100)
                     End Using
                     Using img = Leggi(archivio & "retro.jpg")
                         Assert.Equal(New Size(40, 90), img.Size)
                     End Using

                     ' Miniature nell'elenco di ricerca (ImageChange)
                     Dim riga As DataRow = Nothing
                     a.Interfaccia(Sub() riga = g.GestioneArchivi.dtGestioneGlobale.Rows(0))
                     Assert.Equal("copertina.jpg", riga("Foto"))
                     Assert.IsAssignableFrom(Of Image)(riga("Foto_Image"))
                     Assert.IsAssignableFrom(Of Image)(riga("Foto_Image2"))

                     ' Ingrandisci apre il visualizzatore con la foto salvata
                     a.Avvia(Sub() Bottone(g, "btnFotoIngrandisci").PerformClick())
                     Visualizzata(a, New Size(60, 120))

                     ' Rimozione della foto 1: al salvataggio il record perde la foto e la miniatura
                     a.Interfaccia(Sub()
                                       Bottone(g, "btnNoFoto").PerformClick()
                                       Assert.Null(Foto(g, "picFoto").Image)
                                   End Sub)
                     Salva(a, g)
                     Assert.Equal("", riga("Foto").ToString)
                     Assert.Equal(DBNull.Value, riga("Foto_Image"))
                 End Sub)
    End Sub

    ' Lavoro 16: finestra "Altre foto": aggiungi, ruota, rimuovi, pagine, ingrandisci; OK e salvataggio
    ' del record scrivono l'elenco, e riaprendo il record il pulsante mostra quante sono.
    <Fact>
    Public Sub AltreFoto_PagineAggiungiRuotaRimuoviIngrandisci_ContaSulPulsante()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     a.Interfaccia(Sub() Testo(g, "C2").Text = "Baudolino")
                     a.Avvia(Sub() Bottone(g, "btnFoto_Altre").PerformClick())
                     Dim f = a.Attendi(Of Foto)()
                     a.Aspetta(Function() CType(Automa.Campo(f, "btnOK"), Button).Top > 0 AndAlso f.Visible)
                     Dim scegli = CType(Automa.Campo(f, "btnFoto_Collection"), List(Of MyButton_GestioneFoto))
                     Dim immagini = CType(Automa.Campo(f, "picFoto_Collection"), List(Of Telerik.WinControls.UI.RadPictureBox))
                     Dim slot = scegli.Count
                     ' Pagina 1: due foto, la prima ruotata, la seconda rimossa
                     a.Avvia(Sub() scegli(0).PerformClick())
                     a.ScegliFile(Immagine(a, "uno.jpg", 120, 60, ImageFormat.Jpeg))
                     a.Avvia(Sub() scegli(1).PerformClick())
                     a.ScegliFile(Immagine(a, "due.png", 50, 80, ImageFormat.Png))
                     a.Interfaccia(Sub()
                                       Assert.NotNull(immagini(1).Image)
                                       CType(Automa.Campo(f, "btnFotoRuota_Collection"), List(Of Configurazioni.MyButton))(0).PerformClick()
                                       ' Ruota su un posto senza foto non fa nulla
                                       CType(Automa.Campo(f, "btnFotoRuota_Collection"), List(Of Configurazioni.MyButton))(2).PerformClick()
                                       CType(Automa.Campo(f, "btnNoFoto_Collection"), List(Of MyButton_GestioneFoto))(1).PerformClick()
                                       Assert.Null(immagini(1).Image)
                                       Bottone(f, "btnNextPage").PerformClick()
                                       Assert.Equal("Pagina 2", CType(Automa.Campo(f, "lblPage"), Control).Text)
                                       Assert.Null(immagini(0).Image)
                                   End Sub)
                     ' Pagina 2: una foto, poi di nuovo pagina 1 con la foto ruotata
                     a.Avvia(Sub() scegli(0).PerformClick())
                     a.ScegliFile(Immagine(a, "tre.png", 30, 20, ImageFormat.Png))
                     a.Interfaccia(Sub()
                                       Bottone(f, "btnPreviousPage").PerformClick()
                                       Assert.Equal(New Size(60, 120), immagini(0).Image.Size)
                                   End Sub)
                     a.Avvia(Sub() CType(Automa.Campo(f, "btnFotoIngrandisci_Collection"), List(Of MyButton_FotoIngrandisci))(0).PerformClick())
                     Visualizzata(a, New Size(60, 120))
                     ' la ShowDialog del visualizzatore deve essere uscita prima di OK
                     Thread.Sleep(500)
                     a.Interfaccia(Sub() Bottone(f, "btnOK").PerformClick())
                     ' OK consegna l'elenco della finestra al record
                     a.Aspetta(Function() g.GestioneArchivi.dtFoto Is f.dtFoto)
                     Salva(a, g)
                     ' L'elenco salvato con il record: uno.jpg al posto 1, tre.png al primo posto di pagina 2
                     Dim elenco As New DataTable
                     elenco.ReadXml(a.Cartella & "Archivi/Libri/Foto/Foto_1.xml")
                     Assert.Equal({"1 uno.jpg", (slot + 1) & " tre.png"}, elenco.Select("", "Ordine").Select(Function(r) r("Ordine") & " " & r("Nome").ToString).ToArray())
                     Assert.True(File.Exists(a.Cartella & "Archivi/Libri/Foto/tre.png"))
                     ' Riaperto il record dall'elenco, il pulsante mostra il numero
                     a.Interfaccia(Sub() CType(Automa.Campo(Automa.Campo(g.FindForm(), "tlbStandard"), "tlbBtnPrimo"), Telerik.WinControls.UI.CommandBarButton).PerformClick())
                     a.Interfaccia(Sub() Assert.Equal("Altre foto (2)", Bottone(g, "btnFoto_Altre").Text))
                 End Sub)
    End Sub

    ' Scelta della foto: un file che non è un'immagine dà il messaggio 118 e il record si salva senza;
    ' un nome già presente nella cartella Foto dell'archivio chiede conferma e No lascia la foto attuale.
    <Fact>
    Public Sub SceltaFoto_FileNonImmagine_NomeGiaInArchivio()
        Dim a As New Automa()
        a.Esegui(Sub()
                     Dim g = a.ApriLibri()
                     Dim rotta = a.Cartella & "rotta.png"
                     File.WriteAllText(rotta, "non è un'immagine")
                     a.Avvia(Sub() Bottone(g, "btnFoto").PerformClick())
                     a.ScegliFile(rotta)
                     Assert.Contains("Impossibile caricare l'immagine", a.Messaggio())
                     a.Interfaccia(Sub() Assert.Equal("", Testo(g, "txtFoto").Text))
                     a.Avvia(Sub() Bottone(g, "btnFoto2").PerformClick())
                     a.ScegliFile(rotta)
                     Assert.Contains("Impossibile caricare l'immagine", a.Messaggio())
                     ' il salvataggio finisce, senza foto e senza copie nella cartella Foto
                     a.Interfaccia(Sub() Testo(g, "C2").Text = "Libro Due")
                     a.Avvia(Sub() Salva(a, g))
                     Assert.True(g.BeginInvoke(New Action(Sub() Return)).AsyncWaitHandle.WaitOne(10000), "Salvataggio bloccato")
                     a.Interfaccia(Sub()
                                       Dim riga = g.GestioneArchivi.dtGestioneGlobale.Rows(0)
                                       Assert.Equal("Libro Due", riga("C2"))
                                       Assert.Equal("", riga("Foto") & riga("Foto2"))
                                   End Sub)
                     Assert.Empty(Directory.GetFiles(a.Cartella & "Archivi/Libri/Foto"))
                     a.Avvia(Sub() Bottone(g, "btnFoto").PerformClick())
                     a.ScegliFile(Immagine(a, "prima.png", 30, 40, ImageFormat.Png))
                     ' Un'altra "copertina.jpg" è già nella cartella Foto
                     Immagine(a, "Archivi/Libri/Foto/copertina.jpg", 20, 20, ImageFormat.Jpeg)
                     Directory.CreateDirectory(a.Cartella & "altra")
                     a.Avvia(Sub() Bottone(g, "btnFoto").PerformClick())
                     a.ScegliFile(Immagine(a, "altra/copertina.jpg", 50, 20, ImageFormat.Jpeg))
                     Assert.Contains("esiste già il file", a.Messaggio(DialogResult.No))
                     a.Interfaccia(Sub()
                                       Assert.Equal("prima.png", Testo(g, "txtFoto").Text)
                                       Assert.Equal(New Size(40, 40), Foto(g, "picFoto").Image.Size)
                                   End Sub)
                 End Sub)
    End Sub

    Private Shared Sub Salva(a As Automa, g As Gestione)
        a.Interfaccia(Sub() CType(Automa.Campo(g.FindForm(), "tlbBtnSalva"), Telerik.WinControls.UI.CommandBarButton).PerformClick())

    End Sub

    ' Attende il visualizzatore, ne controlla la foto e lo chiude, attendendo che la sua ShowDialog finisca
    Private Shared Sub Visualizzata(a As Automa, dimensioni As Size)
        Dim vis = a.Attendi(Of VisualizzatoreImmagini.Visualizza)()
        a.Interfaccia(Sub()
                          Assert.Equal(dimensioni, CType(Automa.Campo(vis, "picFoto"), PictureBox).Image.Size)
                          vis.Close()
                      End Sub)
        a.Aspetta(Function() Not Application.OpenForms.Cast(Of Form).Contains(vis))
    End Sub

    ' Immagine di prova non quadrata, blu con l'angolo in alto a sinistra rosso, scritta tramite stream
    Private Shared Function Immagine(a As Automa, nome As String, larghezza As Integer, altezza As Integer, formato As ImageFormat) As String
        Dim percorso = a.Cartella & nome
        Using bmp As New Bitmap(larghezza, altezza)
            Using gr = Graphics.FromImage(bmp)
                gr.Clear(Color.Blue)
                gr.FillRectangle(Brushes.Red, 0, 0, 12, 12)
            End Using
            Using fs As New FileStream(percorso, FileMode.Create)
                bmp.Save(fs, formato)
            End Using
        End Using
        Return percorso
    End Function

    Private Shared Function Leggi(percorso As String) As Bitmap
        Using fs As New FileStream(percorso, FileMode.Open, FileAccess.Read)
            Return New Bitmap(Image.FromStream(fs))
        End Using
    End Function

    Private Shared Function Testo(g As Gestione, nome As String) As Configurazioni.MyTextBox
        If nome.StartsWith("C") Then
            Return CType(Automa.Campo(g, "txtCampi_Collection"), List(Of Configurazioni.MyTextBox)).First(Function(t) t.DataField = nome)
        End If
        Return CType(Automa.Campo(g, nome), Configurazioni.MyTextBox)
    End Function

    Private Shared Function Bottone(g As Object, nome As String) As Button
        Return CType(Automa.Campo(g, nome), Button)
    End Function

    Private Shared Function Foto(g As Gestione, nome As String) As Telerik.WinControls.UI.RadPictureBox
        Return CType(Automa.Campo(g, nome), Telerik.WinControls.UI.RadPictureBox)
    End Function
End Class
