' Stand-in for the maker's Valvano library (not available): a picture as RTF.
Imports System.Drawing.Imaging
Imports System.IO

Namespace Global.Valvano

    Public Class EcRTF

        ''' <summary>
        ''' An RTF document holding the image as a PNG picture shown at the given size in pixels.
        ''' </summary>
        Public Function RtfPicturePNG(ByVal vobjImage As Image, ByVal vintWidth As Integer, ByVal vintHeight As Integer) As String
            Dim abytPng As Byte()
            Using objStream As New MemoryStream
                vobjImage.Save(objStream, ImageFormat.Png)
                abytPng = objStream.ToArray()
            End Using
            ' RTF sizes are in twips: 15 to a pixel at 96 dpi.
            Return String.Format("{{\rtf1{{\pict\pngblip\picw{0}\pich{1}\picwgoal{2}\pichgoal{3} {4}}}}}",
                                 vobjImage.Width, vobjImage.Height, vintWidth * 15, vintHeight * 15,
                                 BitConverter.ToString(abytPng).Replace("-", ""))
        End Function

    End Class

End Namespace
