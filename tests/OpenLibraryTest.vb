Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Configurazioni

Public Class OpenLibraryTest
    ' Lavoro 22: la ricerca su Open Library (il sostituto locale) per ISBN e per titolo riempie i campi
    ' con le chiavi WebCampo e la copertina; un ISBN sconosciuto dà il messaggio 196 e non cambia nulla.
    <Fact>
    Public Sub RicercaPerIsbnETitolo_RiempieCampiECopertina()
        Dim porta = PortaLibera()
        Dim server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpenLibrary.exe"), porta)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim prima = Indirizzi(String.Format("http://127.0.0.1:{0}/", porta))
        Try
            Assert.Contains("listening", server.StandardOutput.ReadLine())
            Dim a As New Automa()
            a.Esegui(Sub()
                         Dim scelta = a.Attendi(Of SceltaCollezione)()
                         Pronta(scelta)
                         a.Avvia(Sub() CType(Automa.Campo(scelta, "btnOK"), MyButton).PerformClick())
                         Dim finestra = a.Attendi(Of GestioneForm)()
                         Pronta(finestra)
                         Dim g = CType(Automa.Campo(finestra, "EditingForm"), Gestione)
                         Dim btn As MyButton = Nothing, txt As MyTextBox = Nothing, cmb As MyComboBox = Nothing
                         a.Interfaccia(Sub()
                                           btn = Automa.Discendenti(g).OfType(Of MyButton)().First(Function(b) b.txtControlReference IsNot Nothing AndAlso TypeOf b.txtControlReference.Tag Is MyComboBox)
                                           txt = btn.txtControlReference
                                           cmb = CType(txt.Tag, MyComboBox)
                                           txt.Text = "978-8845292613"
                                           btn.PerformClick()
                                       End Sub)
                         a.Interfaccia(Sub() Assert.Equal(450, CType(Automa.Campo(g, "picFoto"), Telerik.WinControls.UI.RadPictureBox).Image.Height))

                         a.Interfaccia(Sub()
                                           cmb.SelectedValue = "title"
                                           Assert.Equal("", txt.Text)
                                           txt.Text = "pendolo foucault"
                                           btn.PerformClick()
                                       End Sub)
                         Dim trovati = Campi(a, g)
                         Assert.Equal({"Il pendolo di Foucault", "Umberto Eco", "1988", "Bompiani", "509", "Il pendolo di Foucault.jpg"}, trovati)

                         a.Interfaccia(Sub()
                                           cmb.SelectedValue = "isbn"
                                           txt.Text = "9780000000000"
                                       End Sub)
                         a.Avvia(Sub() btn.PerformClick())
                         Assert.Contains("Nessun libro trovato", a.Messaggio())
                         Assert.Equal(trovati, Campi(a, g))
                     End Sub)
        Finally
            server.Kill()
            Ripristina(prima)
        End Try
    End Sub

    ' Sotto Mono il Load gira dentro la creazione della maniglia, prima che la finestra conosca il suo thread: fino ad
    ' allora InvokeRequired è falso e Invoke eseguirebbe le azioni nel thread del test, a metà del Load.
    Friend Shared Sub Pronta(f As Form)
        Do Until f.InvokeRequired
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Private Shared Function PortaLibera() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim porta = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return porta
    End Function

    ' Pone OpenLibraryUrl e OpenLibraryCoversUrl nel file di configurazione di questo processo e lo fa rileggere;
    ' restituisce il contenuto di prima del file (Nothing se non c'era).
    Private Shared Function Indirizzi(url As String) As String
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim prima = If(File.Exists(config.FilePath), File.ReadAllText(config.FilePath), Nothing)
        For Each chiave In {"OpenLibraryUrl", "OpenLibraryCoversUrl"}
            config.AppSettings.Settings.Remove(chiave)
            config.AppSettings.Settings.Add(chiave, url)
        Next
        config.Save(ConfigurationSaveMode.Modified)
        Rileggi()
        Return prima
    End Function

    Private Shared Sub Ripristina(prima As String)
        Dim nome = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath
        If prima Is Nothing Then File.Delete(nome) Else File.WriteAllText(nome, prima)
        Rileggi()
    End Sub

    Private Shared Sub Rileggi()
        ConfigurationManager.RefreshSection("appSettings")
        ' Mono ignora RefreshSection: si scarta la configurazione che tiene in memoria, riletta al prossimo accesso.
        Dim sistema = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)?.GetValue(Nothing)
        sistema?.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance)?.SetValue(sistema, Nothing)
    End Sub

    ' Titolo, autore, anno, editore, pagine (dalle chiavi WebCampo delle etichette) e nome della copertina.
    Private Shared Function Campi(a As Automa, g As Gestione) As String()
        Dim valori As String() = Nothing
        a.Interfaccia(Sub()
                          Dim controlli = CType(Automa.Campo(g, "txtCampi_Collection"), IEnumerable).Cast(Of Object)().
                              Concat(CType(Automa.Campo(g, "txtNumericCampi_Collection"), IEnumerable).Cast(Of Object)()).
                              Concat(CType(Automa.Campo(g, "cmbCampi_Collection"), IEnumerable).Cast(Of Object)()).ToList()
                          valori = {"title", "author_name", "publish_year", "publisher", "number_of_pages_median"}.
                              Select(Function(k) CStr(controlli.First(Function(c) c.lblControlReference IsNot Nothing AndAlso Equals(c.lblControlReference.Tag, k)).Text)).
                              Concat({CType(Automa.Campo(g, "txtFoto"), MyTextBox).Text}).ToArray()
                      End Sub)
        Return valori
    End Function
End Class
