' Sostituto del servizio web Open Library (search.json e copertine covers.openlibrary.org/b/id/<id>-L.jpg):
' piccolo server HTTP su 127.0.0.1 che risponde dall'elenco di libri in libri.json.
' Uso: OpenLibrary.exe <porta>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Drawing.Imaging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Programma

    Private Libri As JArray

    Sub Main(args As String())
        Dim Porta As Integer = Integer.Parse(args(0))
        Libri = JArray.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libri.json"), Encoding.UTF8))
        Dim Ascolto As New HttpListener()
        Ascolto.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Porta))
        Ascolto.Start()
        Console.WriteLine("OpenLibrary stand-in listening on http://127.0.0.1:{0}/", Porta)
        Console.Out.Flush()
        Do
            Dim Contesto As HttpListenerContext = Ascolto.GetContext()
            Try
                Rispondi(Contesto)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Rispondi(Contesto As HttpListenerContext)
        Dim Richiesta As HttpListenerRequest = Contesto.Request
        Dim Risposta As HttpListenerResponse = Contesto.Response
        Dim Percorso As String = Richiesta.Url.AbsolutePath
        Dim Dati As Byte() = Nothing
        ' Only the isbn or title query parameter is read and matched against libri.json; the real
        ' search service also takes q, author and paging parameters and returns more fields than
        ' numFound and docs.
        If Richiesta.HttpMethod = "GET" AndAlso Percorso = "/search.json" Then
            Dim Trovati As New JArray(Libri.Where(Function(l) Corrisponde(l, Richiesta.QueryString("isbn"), Richiesta.QueryString("title"))))
            Dim Esito As New JObject(New JProperty("numFound", Trovati.Count), New JProperty("docs", Trovati))
            Dati = Encoding.UTF8.GetBytes(Esito.ToString(Formatting.None))
            Risposta.ContentType = "application/json; charset=utf-8"
        ElseIf Richiesta.HttpMethod = "GET" AndAlso Percorso.StartsWith("/b/id/") AndAlso Percorso.EndsWith("-L.jpg") Then
            ' Only the -L size is served, drawn here from the title and author. An unknown id gets
            ' 404, while the real cover service returns a blank image by default.
            Dim Id As String = Percorso.Substring(6, Percorso.Length - 12)
            Dim Libro As JToken = Libri.FirstOrDefault(Function(l) l("cover_i").ToString() = Id)
            If Libro IsNot Nothing Then
                Dati = Copertina(Libro)
                Risposta.ContentType = "image/jpeg"
            End If
        End If
        If Dati Is Nothing Then
            Risposta.StatusCode = 404
            Dati = Encoding.UTF8.GetBytes("Not found")
            Risposta.ContentType = "text/plain"
        End If
        Risposta.ContentLength64 = Dati.Length
        Risposta.OutputStream.Write(Dati, 0, Dati.Length)
        Risposta.Close()
    End Sub

    ' isbn: uguale a uno degli ISBN del libro (trattini esclusi); title: ogni parola cercata è una parola del titolo
    Private Function Corrisponde(Libro As JToken, Isbn As String, Titolo As String) As Boolean
        If Isbn IsNot Nothing Then
            Dim Cercato As String = Isbn.Replace("-", "").Replace(" ", "")
            Return Cercato.Length > 0 AndAlso Libro("isbn").Any(Function(i) String.Equals(i.ToString(), Cercato, StringComparison.OrdinalIgnoreCase))
        ElseIf Titolo IsNot Nothing Then
            Dim Separatori As Char() = " ,.;:'!?-".ToCharArray()
            Dim ParoleTitolo As String() = Libro("title").ToString().Split(Separatori, StringSplitOptions.RemoveEmptyEntries)
            Dim ParoleCercate As String() = Titolo.Split(Separatori, StringSplitOptions.RemoveEmptyEntries)
            Return ParoleCercate.Length > 0 AndAlso ParoleCercate.All(Function(p) ParoleTitolo.Any(Function(t) String.Equals(t, p, StringComparison.OrdinalIgnoreCase)))
        End If
        Return False
    End Function

    ' Copertina JPEG disegnata al momento: sfondo colorato (dal cover_i), titolo e autore
    Private Function Copertina(Libro As JToken) As Byte()
        Dim Id As Integer = CInt(Libro("cover_i"))
        Dim Colori As Color() = {Color.DarkRed, Color.DarkBlue, Color.DarkGreen, Color.DarkGoldenrod, Color.Indigo, Color.Teal}
        Using Immagine As New Bitmap(300, 450), g As Graphics = Graphics.FromImage(Immagine),
              FontTitolo As New Font(FontFamily.GenericSerif, 26, FontStyle.Bold), FontAutore As New Font(FontFamily.GenericSansSerif, 14),
              Formato As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
              Flusso As New MemoryStream()
            g.Clear(Colori(Id Mod Colori.Length))
            g.DrawRectangle(New Pen(Color.White, 4), 12, 12, 276, 426)
            g.DrawString(Libro("title").ToString(), FontTitolo, Brushes.White, New RectangleF(24, 60, 252, 220), Formato)
            g.DrawString(Libro("author_name")(0).ToString(), FontAutore, Brushes.WhiteSmoke, New RectangleF(24, 320, 252, 80), Formato)
            Immagine.Save(Flusso, ImageFormat.Jpeg)
            Return Flusso.ToArray()
        End Using
    End Function

End Module
