' Small working replacement for the package Magick.NET.SystemDrawing, which is not served: turns a
' MagickImage into a System.Drawing.Bitmap.
Imports System.IO
Imports System.Runtime.CompilerServices

Public Module BitmapExtensions

    ''' <summary>
    ''' A Bitmap of the same size and pixels, independent of any stream once returned (Mono's
    ''' GDI+ reads a bitmap's stream lazily, so the decoded one is copied before the stream goes).
    ''' </summary>
    <Extension()>
    Public Function ToBitmap(Image As MagickImage) As Bitmap
        Using Copy As New MagickImage(Image), Stream As New MemoryStream()
            Copy.Depth = 8
            Copy.Write(Stream, MagickFormat.Png32)
            Stream.Position = 0
            Using Decoded As New Bitmap(Stream)
                Return New Bitmap(Decoded)
            End Using
        End Using
    End Function

End Module
