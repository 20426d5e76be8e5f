' Enumerazioni e classi di appoggio comuni
Public Module Enums
    ' Layout della gestione archivi: due nomi per lo stesso valore (scelta e finestra)
    Public Enum GestioneArchiviLayout As Integer
        Standard = 0
        TabellaFinestraAffiancato = 0
        FastEdit = 1
        FinestraAffiancatoTabella = 1
        QuickAssignImages = 2
        TabellaScorrevoleFinestra = 2
        GestioneAStelle = 3
        FinestraScorrevoleTabella = 3
        GestioneAPunti = 4
        FinestraSchedaStard = 4
        Custom = 5
    End Enum
End Module

' Tipi di campo della struttura di un catalogo
Public Enum CampiStandard As Integer
    Testo_Codice
    Numero_Codice
    Data_Codice
    Check_Codice
    Combo_Codice
    ComboDropDown_Codice
    File_Codice
    Link_Codice
    OpenLibrary_Codice
    Tabella_Codice
End Enum

' Elemento generico per le liste associate alle combo
Public Class GenericListClass
    Public Property Key As String
    Public Property Descrizione As String
    Public Property ID As Integer
End Class
