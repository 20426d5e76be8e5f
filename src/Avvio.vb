''' <summary>
''' Avvio del programma: la cartella dei dati è il primo argomento.
''' </summary>
Public Module Avvio

    Public Sub Main(ByVal args As String())
        Dim Configurazione As New Configurazioni.ConfigurazioniSoftware(args(0))
        Application.EnableVisualStyles()
        Application.Run(New SceltaCollezione() With {.ConfigurazioniSoftware = Configurazione})
    End Sub

End Module
