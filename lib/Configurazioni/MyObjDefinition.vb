' Misure standard dell'interfaccia: fattori di scala rispetto a uno schermo 1920x1080,
' carattere e altezze standard, controllo attivo.

' monitor su cui lavora l'utente (quello del puntatore)
Public NotInheritable Class MyUiScale
    Public Shared ReadOnly Property ActiveMonitor As Screen
        Get
            Return Screen.FromPoint(Cursor.Position)
        End Get
    End Property
End Class

Public Class FontStdClass
    Public Property Label As Font
End Class

Public Class HeightStdClass
    ' passo di una riga della toolbar (pulsante con immagine 20 + bordo 8 + spaziatura 4)
    Public Property BubbleBar As Integer = 32
    ' altezza standard di un pulsante
    Public Property Button As Integer
End Class

' controllo che ha il focus e il suo testo al momento dell'ingresso
Public Class ActiveControlClass
    Public Property Oggetto As Control = New Control
    Public Property OldValue As String = String.Empty
End Class

Public Module MyObjDefinition

    Public Property MyGlobalScreen_Width_FattoreMoltiplicativo As Single
    Public Property MyGlobalScreen_Height_FattoreMoltiplicativo As Single
    Public ReadOnly Property FontStd As New FontStdClass
    Public ReadOnly Property HeightStd As New HeightStdClass
    Public ReadOnly Property objActiveControl As New ActiveControlClass

    Sub New()
        Dim area As Rectangle = MyUiScale.ActiveMonitor.Bounds
        MyGlobalScreen_Width_FattoreMoltiplicativo = CSng(area.Width / 1920)
        MyGlobalScreen_Height_FattoreMoltiplicativo = CSng(area.Height / 1080)
        FontStd.Label = New Font(SystemFonts.DefaultFont.FontFamily, Math.Max(8.0F, 10 * MyGlobalScreen_Height_FattoreMoltiplicativo))
        HeightStd.Button = CInt(Math.Max(24, 30 * MyGlobalScreen_Height_FattoreMoltiplicativo))
    End Sub

    ' carattere standard ridotto o ingrandito dal fattore del controllo
    Friend Function FontScalato(ByVal fattore As Single) As Font
        Return New Font(FontStd.Label.FontFamily, Math.Max(7.5F, FontStd.Label.Size * fattore))
    End Function

    ' da chiamare all'ingresso nel controllo: ne memorizza il testo iniziale
    Friend Sub Attiva(ByVal ctrl As Control)
        objActiveControl.Oggetto = ctrl
        objActiveControl.OldValue = If(ctrl.Text, String.Empty)
    End Sub

End Module
