Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace ImageTools

    ''' <summary>
    ''' Channel and gamma work on whole pictures; the pixels always go row by row from the top left.
    ''' </summary>
    Public Module ImageTools

        ''' <summary>One channel (0 red, 1 green, 2 blue) of every pixel.</summary>
        Public Function ReadColor(ByVal bmp As Bitmap, ByVal channel As Integer) As List(Of Byte)
            ' Channel 0 gives 16, 1 gives 8 and 2 gives 0, the bit offsets of red, green and blue
            ' in a 0xAARRGGBB integer.
            Dim shift As Integer = 16 - 8 * channel
            ' The mask keeps one byte after the shift, so the sign bits that a right shift of an
            ' opaque pixel brings in are dropped.
            Return ReadPixels(bmp).Select(Function(argb) CByte((argb >> shift) And 255)).ToList()
        End Function

        ''' <summary>Sets every pixel, opaque, from the three channel lists.</summary>
        Public Sub SetColor(ByVal bmp As Bitmap, ByVal red As List(Of Byte), ByVal green As List(Of Byte), ByVal blue As List(Of Byte))
            ' red.Count sets how many pixels are built and then written; green and blue are read
            ' at the same indexes.
            Dim argb(red.Count - 1) As Integer
            For i As Integer = 0 To argb.Length - 1
                argb(i) = &HFF000000 Or (CInt(red(i)) << 16) Or (CInt(green(i)) << 8) Or blue(i)
            Next
            WritePixels(bmp, argb)
        End Sub

        ''' <summary>v' = 255·(v/255)^(1/gamma) in each channel, rounded; gamma 1 leaves it as it is.</summary>
        Public Sub Gamma(ByVal bmp As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double)
            ' Blue comes first because c counts bytes from the lowest, where 32-bit ARGB keeps
            ' blue; c = 2 reaches red.
            Dim tables As Integer()() = {GammaTable(blue), GammaTable(green), GammaTable(red)}
            Dim argb As Integer() = ReadPixels(bmp)
            For i As Integer = 0 To argb.Length - 1
                Dim p As Integer = argb(i) And &HFF000000
                For c As Integer = 0 To 2
                    p = p Or (tables(c)((argb(i) >> (8 * c)) And 255) << (8 * c))
                Next
                argb(i) = p
            Next
            WritePixels(bmp, argb)
        End Sub

        Private Function GammaTable(ByVal g As Double) As Integer()
            ' Example: g = 2 and v = 64 give 255·(64/255)^0.5 = 127.75, stored as 128; g = 1 maps
            ' every v to itself.
            Return Enumerable.Range(0, 256).Select(Function(v) CInt(Math.Round(255 * (v / 255) ^ (1 / g)))).ToArray()
        End Function

        Private Function ReadPixels(ByVal bmp As Bitmap) As Integer()
            ' Asking for 32bppArgb gives four bytes a pixel and a stride of Width·4, so the rows
            ' lie back to back and one copy reads them all.
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim argb(bmp.Width * bmp.Height - 1) As Integer
            Marshal.Copy(data.Scan0, argb, 0, argb.Length)
            bmp.UnlockBits(data)
            Return argb
        End Function

        Private Sub WritePixels(ByVal bmp As Bitmap, ByVal argb As Integer())
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(argb, 0, data.Scan0, argb.Length)
            bmp.UnlockBits(data)
        End Sub

    End Module

End Namespace
