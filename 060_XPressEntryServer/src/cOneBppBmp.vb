' Converts an image to a 1-bit-per-pixel indexed bitmap by thresholding the luminance of each
' pixel. One constructor loads a file into bmpOriginal as a 32bppPArgb copy, and the other takes
' an image that is already in memory. Both then call ConvertTo1Bpp, which locks both bitmaps,
' reads each source pixel, and sets a bit through SetIndexedPixel for pixels brighter than the
' threshold. The source and the result both stay in public fields.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class cOneBppBmp
    Public bmpOriginal As System.Drawing.Bitmap
    Public bmp1BPP As System.Drawing.Bitmap

    ''' <summary>
    ''' If the file cannot be loaded, no exception escapes and bmp1BPP stays Nothing.
    ''' </summary>
    Public Sub New(ByVal sFileName As String, Optional ByVal dThreshold As Double = 0.7)
        If LoadFileIntoBMP(sFileName) = True Then
            bmp1BPP = ConvertTo1Bpp(dThreshold)
        End If
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the image is not a Bitmap.
    ''' </summary>
    Public Sub New(ByVal bmp As System.Drawing.Image, Optional ByVal dThreshold As Double = 0.7)
        bmpOriginal = DirectCast(bmp, Bitmap)
        bmp1BPP = ConvertTo1Bpp(dThreshold)
    End Sub

#Region " Macros for 1 BPP images "
    Private Sub SetIndexedPixel(ByVal x As Integer, ByVal y As Integer,
       ByVal bmd As BitmapData, ByVal pixel As Boolean)

        ' Eight pixels are packed per byte, so pixel x lies in byte x >> 3 of its row. For
        ' example, x=13, y=2 and a stride of 4 give offset 9.
        Dim BytePOffset = y * bmd.Stride + (x >> 3)
        Dim iData = Marshal.ReadByte(bmd.Scan0, BytePOffset)
        ' Bits run from the most significant bit down. For x=13, x And 7 is 5, giving the mask
        ' &H80 >> 5 = &H04.
        Dim nMask = CByte(&H80 >> (x And &H7))
        If pixel = True Then
            iData = CByte(iData Or nMask)
        Else
            iData = CByte(iData And (CByte(nMask ^ 255)))
        End If
        Marshal.WriteByte(bmd.Scan0, BytePOffset, iData)
    End Sub

#End Region

    Private Function LoadFileIntoBMP(ByVal sFileName As String) As Boolean
        Try
            Dim imgSource = Image.FromFile(sFileName)
            bmpOriginal = TryCast(imgSource, Bitmap)
            If bmpOriginal Is Nothing Then
                ' An image that is not a Bitmap is rasterised into a new Bitmap, and the source
                ' image is released.
                bmpOriginal = New Bitmap(imgSource)
                imgSource.Dispose()
            End If
            ' Any other format is redrawn onto a 32bppPArgb canvas, so that ConvertTo1Bpp can read
            ' four bytes per pixel.
            If bmpOriginal.PixelFormat <> PixelFormat.Format32bppPArgb Then
                Dim bmpArgb = New Bitmap(bmpOriginal.Width, bmpOriginal.Height, PixelFormat.Format32bppPArgb)
                Dim gfx = Graphics.FromImage(bmpArgb)
                gfx.DrawImage(bmpOriginal, New Rectangle(0, 0, bmpOriginal.Width, bmpOriginal.Height), 0, 0,
                   bmpOriginal.Width, bmpOriginal.Height, GraphicsUnit.Pixel)
                bmpOriginal.Dispose()
                gfx.Dispose()
                bmpOriginal = bmpArgb


                Return True
            Else
                ' Image.FromFile keeps the file locked until the image is disposed, so copying the
                ' bitmap and disposing the original frees the file.
                Dim bmpCopy = New Bitmap(bmpOriginal)
                bmpOriginal.Dispose()
                bmpOriginal = bmpCopy
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ConvertTo1Bpp(ByVal dThreshold As Double) As Bitmap
        ' This reads four bytes per pixel in B, G, R order, so a bmpOriginal that is not a
        ' 32-bit-per-pixel format is locked as 32bppPArgb.
        Dim bmd As BitmapData = bmpOriginal.LockBits(New Rectangle(0, 0, bmpOriginal.Width,
   bmpOriginal.Height), ImageLockMode.ReadOnly,
   If(Image.GetPixelFormatSize(bmpOriginal.PixelFormat) = 32, bmpOriginal.PixelFormat, PixelFormat.Format32bppPArgb))

        ' Only pixels above the threshold get their bit set, and all other pixels keep the new
        ' bitmap's initial bits.
        bmp1BPP = New Bitmap(bmpOriginal.Width, bmpOriginal.Height, PixelFormat.Format1bppIndexed)
        Dim bmd2 = bmp1BPP.LockBits(New Rectangle(0, 0, bmp1BPP.Width, bmp1BPP.Height),
   ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed)

        For y As Integer = 0 To bmpOriginal.Height - 1
            For x As Integer = 0 To bmpOriginal.Width - 1
                ' Byte k holds blue, k+1 green and k+2 red, and alpha at k+3 is ignored. With a
                ' stride of 40, pixel (3,1) starts at byte 52.
                Dim k As Integer = y * bmd.Stride + x * 4
                Dim c As New System.Drawing.Color
                c = System.Drawing.Color.FromArgb(
                  CType(Marshal.ReadByte(bmd.Scan0, k + 2), Integer),
                  CType(Marshal.ReadByte(bmd.Scan0, k + 1), Integer),
                  CType(Marshal.ReadByte(bmd.Scan0, k), Integer))
                ' Weighted luminance scaled to the range 0 to 1. Grey 200,200,200 gives about
                ' 0.78, which exceeds the default 0.7, while pure red at 255 gives only 0.3.
                Dim cl As Double = (c.R * 0.3 + c.G * 0.59 + c.B * 0.11) / 255
                If cl > dThreshold Then
                    SetIndexedPixel(x, y, bmd2, True)
                End If
            Next
        Next
        ' Both locks must be released before the bitmaps are used or disposed elsewhere.
        bmp1BPP.UnlockBits(bmd2)
        bmpOriginal.UnlockBits(bmd)
        Return bmp1BPP
    End Function

End Class
