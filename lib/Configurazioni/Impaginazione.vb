' Impaginazione standard delle maschere: righe dall'alto in basso sotto la toolbar, colonne da
' sinistra a destra; le etichette della colonna 1 larghe quanto la piu' larga.
Imports System.Runtime.CompilerServices

Friend Module Impaginazione

    ' larghezza di ogni editor alla prima impaginazione: base delle riduzioni percentuali
    Private ReadOnly LarghezzeOriginali As New ConditionalWeakTable(Of Control, StrongBox(Of Integer))
    ' di ogni griglia in un pannello: l'altezza data dal chiamante e quella data qui l'ultima volta
    Private ReadOnly AltezzeGriglie As New ConditionalWeakTable(Of Control, Integer())

    Friend Function Riga(ByVal c As Control) As Integer
        If TypeOf c Is IMyControl Then Return DirectCast(c, IMyControl).PosizioneRiga
        If TypeOf c Is MyDataGrid Then Return DirectCast(c, MyDataGrid).PosizioneRiga
        Return 0
    End Function

    Friend Function Colonna(ByVal c As Control) As Integer
        If TypeOf c Is IMyControl Then Return DirectCast(c, IMyControl).PosizioneColonna
        If TypeOf c Is MyDataGrid Then Return DirectCast(c, MyDataGrid).PosizioneColonna
        Return 0
    End Function

    ' testi dagli indici delle descrizioni, in tutto l'albero dei controlli
    Friend Sub ImpostaTesti(ByVal container As Control, ByVal cs As ConfigurazioniSoftware)
        For Each c As Control In container.Controls
            Dim indice As Integer = If(TypeOf c Is IMyControl, DirectCast(c, IMyControl).IndiceDescrizione, 0)
            If indice > 0 Then
                c.Text = cs.DescrizioniInLingua(indice)
                Dim testo As Integer = TextRenderer.MeasureText(c.Text, c.Font).Width
                If TypeOf c Is ButtonBase AndAlso Not TypeOf c Is RadioButton Then
                    c.Width = Math.Max(c.Width, testo + 20)
                ElseIf TypeOf c Is RadioButton Then
                    c.Width = testo + 24
                ElseIf Not c.AutoSize Then
                    c.Width = Math.Max(c.Width, testo + 6)
                End If
            End If
            ImpostaTesti(c, cs)
        Next
    End Sub

    ' rate = percentuale di riduzione della larghezza degli editor rispetto alla prima impaginazione
    ' (negativa per allargare); con scala False le larghezze attuali diventano quelle di riferimento
    Friend Sub Disponi(ByVal container As Control, ByVal rate As Integer, ByVal scala As Boolean)
        Dim fw As Single = MyGlobalScreen_Width_FattoreMoltiplicativo
        Dim fh As Single = MyGlobalScreen_Height_FattoreMoltiplicativo
        ' i riquadri "SPACEMIN" (righe di piu' controlli) hanno margini e distanze minimi
        Dim spazioMin As Boolean = TypeOf container Is MyPanel AndAlso TypeOf container.Tag Is String AndAlso CStr(container.Tag).Contains("SPACEMIN")
        Dim margineX As Integer = CInt(If(spazioMin, 2, 10) * fw)
        Dim margineY As Integer = CInt(If(spazioMin, 2, 10) * fh)
        Dim gapX As Integer = CInt(If(spazioMin, 2, 8) * fw)
        Dim gapY As Integer = CInt(6 * fh)
        Dim figli As List(Of Control) = container.Controls.Cast(Of Control).ToList

        For Each c As Control In figli
            If TypeOf c Is MyPanel OrElse TypeOf c Is MyPanelScrollable Then Disponi(c, rate, scala)
        Next

        ' la prima riga va sotto le toolbar
        Dim y As Integer = container.DisplayRectangle.Top + margineY
        For Each barra As MyBubbleBar In figli.OfType(Of MyBubbleBar)
            y = Math.Max(y, barra.Top + barra.Height + margineY)
        Next

        Dim inRiga As List(Of Control) = figli.Where(Function(c) Riga(c) > 0).ToList
        Dim etichette As List(Of MyLabel) = inRiga.OfType(Of MyLabel).Where(Function(l) Colonna(l) = 1).ToList
        If etichette.Count > 0 Then
            Dim larghezza As Integer = etichette.Max(Function(l) TextRenderer.MeasureText(l.Text, l.Font).Width + 6)
            For Each l As MyLabel In etichette
                l.Width = larghezza
            Next
        End If

        For Each gruppo In inRiga.GroupBy(Function(c) Riga(c)).OrderBy(Function(g) g.Key)
            Dim altezza As Integer = 0
            Dim destraPrec As Integer = margineX - gapX
            For Each c As Control In gruppo.OrderBy(Function(x) Colonna(x))
                c.Top = y
                ' senza colonna resta il Left deciso dal chiamante
                If Colonna(c) > 0 Then c.Left = If(Colonna(c) = 1, margineX, destraPrec + gapX)
                Dimensiona(c, rate, scala)
                If Colonna(c) > 0 Then destraPrec = c.Right
                altezza = Math.Max(altezza, c.Height)
            Next
            y += altezza + gapY
        Next

        ' il riquadro prende le dimensioni del suo contenuto
        If TypeOf container Is MyPanel AndAlso inRiga.Count > 0 Then
            Dim bordo As Size = container.Size - container.ClientSize
            container.Size = New Size(inRiga.Max(Function(c) c.Right) + margineX, inRiga.Max(Function(c) c.Bottom) + margineY) + bordo
        End If
    End Sub

    ' griglie: larghezza dalle colonne (l'altezza la da' MaxRow); editor: larghezza ridotta del rate
    Friend Sub Dimensiona(ByVal c As Control, ByVal rate As Integer, ByVal scala As Boolean)
        If TypeOf c Is MyDataGrid Then
            Dim g As MyDataGrid = DirectCast(c, MyDataGrid)
            Dim larghezza As Integer = 0
            For Each colonna As C1.Win.C1TrueDBGrid.C1DataColumn In g.Columns
                If g.Splits(0).DisplayColumns(colonna).Visible Then larghezza += g.Splits(0).DisplayColumns(colonna).Width
            Next
            If larghezza > 0 Then g.Width = larghezza + If(g.RowHeadersVisible, g.RowHeadersWidth, 0) + SystemInformation.VerticalScrollBarWidth + 4
            ' dentro un pannello la griglia non esce dall'area visibile, e quando il pannello torna
            ' piu' grande torna all'altezza data dal chiamante
            If g.Parent IsNot Nothing AndAlso Not TypeOf g.Parent Is Form Then
                Dim margine As Integer = CInt(10 * MyGlobalScreen_Width_FattoreMoltiplicativo)
                g.Width = Math.Max(100, Math.Min(g.Width, g.Parent.ClientSize.Width - g.Left - margine))
                Dim altezze As Integer() = AltezzeGriglie.GetValue(g, Function(x) {x.Height, x.Height})
                If g.Height <> altezze(1) Then altezze(0) = g.Height
                g.Height = Math.Max(CInt(60 * MyGlobalScreen_Height_FattoreMoltiplicativo), Math.Min(altezze(0), g.Parent.ClientSize.Height - g.Top - margine))
                altezze(1) = g.Height
            End If
        ElseIf TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse TypeOf c Is DateTimePicker Then
            Dim originale As StrongBox(Of Integer) = Nothing
            If Not scala OrElse Not LarghezzeOriginali.TryGetValue(c, originale) Then
                LarghezzeOriginali.Remove(c)
                originale = New StrongBox(Of Integer)(c.Width)
                LarghezzeOriginali.Add(c, originale)
            End If
            If scala Then c.Width = Math.Max(20, CInt(originale.Value * (100 - rate) / 100))
        End If
    End Sub

End Module
