Imports System.Drawing.Imaging
Imports System.IO

Public Enum RotationTypeEnum
    FLIP_NONE
    HorizontalFlip
End Enum

' Funzioni sulle immagini: lette e scritte sempre tramite stream, senza lasciare file aperti
Public Class GestioneImmagini

    ' Ruota di 90° in senso orario (e specchia in orizzontale con HorizontalFlip);
    ' origine e destinazione possono coincidere perché l'immagine è prima letta in memoria
    Public Sub Rotate(sourceFile As String, type As RotationTypeEnum, destFile As String)
        Using img = LoadImage(sourceFile)
            img.RotateFlip(If(type = RotationTypeEnum.HorizontalFlip, RotateFlipType.Rotate90FlipX, RotateFlipType.Rotate90FlipNone))
            SaveImage(img, destFile, FormatoDaEstensione(destFile))
        End Using
    End Sub

    ' Copia in memoria dell'immagine, con il file già chiuso
    Friend Shared Function LoadImage(fileName As String) As Bitmap
        Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using img = Image.FromStream(fs)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    Friend Shared Sub SaveImage(img As Image, fileName As String, formato As ImageFormat)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            img.Save(fs, formato)
        End Using
    End Sub

    ' Formato di scrittura secondo l'estensione, jpeg se sconosciuta
    Friend Shared Function FormatoDaEstensione(fileName As String) As ImageFormat
        Select Case Path.GetExtension(fileName).ToLowerInvariant
            Case ".png" : Return ImageFormat.Png
            Case ".bmp" : Return ImageFormat.Bmp
            Case ".gif" : Return ImageFormat.Gif
            Case ".tif", ".tiff" : Return ImageFormat.Tiff
            Case Else : Return ImageFormat.Jpeg
        End Select
    End Function

End Class

' Immagine letta da file e ridotta all'altezza voluta (0: dimensioni originali)
Public Class ImageClass

    Public ReadOnly Property Image As Image

    Public Sub New(fileName As String, size As Integer, options As Object)
        Dim img = GestioneImmagini.LoadImage(fileName)
        If size <= 0 OrElse img.Height = 0 Then
            Image = img
        Else
            ' Le proporzioni sono mantenute
            Dim larghezza = Math.Max(1, CInt(Math.Round(img.Width * size / img.Height)))
            Dim ridotta As New Bitmap(larghezza, size)
            Using g = Graphics.FromImage(ridotta)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(img, 0, 0, larghezza, size)
            End Using
            img.Dispose()
            Image = ridotta
        End If
    End Sub

    Public Sub SaveToFile(fileName As String)
        GestioneImmagini.SaveImage(Image, fileName, ImageFormat.Jpeg)
    End Sub

End Class
