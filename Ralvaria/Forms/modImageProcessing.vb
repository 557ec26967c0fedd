' Decodes stored image bytes into bitmaps and encodes them back, tests whether bytes form an
' image, makes scaled JPEG thumbnails and lays images out in PictureBox controls. ByteArrayToImage
' is the one decoder the other methods go through. Thumbnail callers keep the JPEG encoder objects
' between calls through the ByRef parameters.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace Forms
    Public Module modImageProcessing

        Public Function ByteArrayToImage(ByVal baData As Byte()) As Bitmap
            If baData Is Nothing OrElse baData.Length = 0 Then Return Nothing
            ' Image.FromStream needs its stream open for as long as the image lives, so the pixels
            ' are copied into a new Bitmap that outlives both Usings. Bytes that don't decode
            ' throw.
            Using ms As New MemoryStream(baData), img As Image = Image.FromStream(ms)
                Return New Bitmap(img)
            End Using
        End Function

        ''' <summary>The image's bytes in its own format; an image made in memory is stored as JPEG.</summary>
        Public Function ImageToByteArray(ByVal img As Image) As Byte()
            If img Is Nothing Then Return Nothing
            Dim fmt As ImageFormat = img.RawFormat
            ' An image built in memory reports MemoryBmp, which has no encoder, so it is saved as
            ' JPEG instead.
            If fmt.Guid = ImageFormat.MemoryBmp.Guid Then fmt = ImageFormat.Jpeg
            Using ms As New MemoryStream()
                img.Save(ms, fmt)
                Return ms.ToArray()
            End Using
        End Function

        Public Function IsValidImage(ByVal baData As Byte()) As Boolean
            Try
                ' Decode failures throw inside ByteArrayToImage and end in the Catch as False.
                Using img As Image = ByteArrayToImage(baData)
                    Return img IsNot Nothing
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Scales the picture so its longer side is at most iSize and encodes it as JPEG of quality iQuality.
        ''' bSquare crops it to its centre square first. ep/ici are filled on first use and reused by the caller.
        ''' </summary>
        Public Function ConvertPictureToThumbnail(ByVal baPicture As Byte(), ByVal iSize As Integer, ByVal iQuality As Integer, Optional ByVal bSquare As Boolean = False,
                                                  Optional ByRef ep As EncoderParameters = Nothing, Optional ByRef ici As ImageCodecInfo = Nothing) As Byte()
            ' Both objects are built only when the caller passes Nothing. A filled ep passed back
            ' in keeps its first quality, and iQuality is then ignored.
            If ici Is Nothing Then ici = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
            If ep Is Nothing Then
                ep = New EncoderParameters(1)
                ep.Param(0) = New EncoderParameter(Encoder.Quality, CLng(iQuality))
            End If
            Using src As Bitmap = ByteArrayToImage(baPicture)
                Dim rcSrc As New Rectangle(0, 0, src.Width, src.Height)
                If bSquare Then
                    Dim iSide As Integer = Math.Min(src.Width, src.Height)
                    rcSrc = New Rectangle((src.Width - iSide) \ 2, (src.Height - iSide) \ 2, iSide, iSide)
                End If
                ' The scale is capped at 1, so small pictures are never enlarged. Example: 800x600
                ' with iSize 150 gives scale 0.1875 and 150x112. With bSquare the source becomes
                ' the 600x600 square at (100,0), and the result is 150x150.
                Dim dScale As Double = Math.Min(1.0, iSize / Math.Max(rcSrc.Width, rcSrc.Height))
                Using bmp As New Bitmap(Math.Max(1, CInt(rcSrc.Width * dScale)), Math.Max(1, CInt(rcSrc.Height * dScale)))
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.DrawImage(src, New Rectangle(0, 0, bmp.Width, bmp.Height), rcSrc, GraphicsUnit.Pixel)
                    End Using
                    Using ms As New MemoryStream()
                        bmp.Save(ms, ici, ep)
                        Return ms.ToArray()
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>Shows img in pic, sizing pic to the largest size of img's shape that fits rec, centred in rec.</summary>
        Public Sub setImageIntoPicRect(ByVal img As Image, ByVal pic As PictureBox, ByVal rec As Rectangle)
            ' The image is set before the check, so Nothing clears the box. A 0-pixel image leaves
            ' pic's bounds as they were.
            pic.Image = img
            If img Is Nothing OrElse img.Width = 0 OrElse img.Height = 0 Then Exit Sub
            ' The smaller ratio makes the whole image fit. Example: a 400x200 image in a 100x100
            ' rec at (10,10) gives scale 0.25, size 100x50 and bounds (10,35,100,50).
            Dim dScale As Double = Math.Min(rec.Width / img.Width, rec.Height / img.Height)
            Dim iW As Integer = CInt(img.Width * dScale), iH As Integer = CInt(img.Height * dScale)
            pic.SizeMode = PictureBoxSizeMode.StretchImage
            pic.Bounds = New Rectangle(rec.Left + (rec.Width - iW) \ 2, rec.Top + (rec.Height - iH) \ 2, iW, iH)
        End Sub

        Public Function LoadImageFromFile(ByVal sFile As String, ByVal pic As PictureBox, ByVal rec As Rectangle) As Boolean
            Try
                ' Read or decode failures throw before pic is touched, so pic keeps its old image.
                ' An empty file decodes to Nothing, which clears pic, and the method still returns
                ' True.
                setImageIntoPicRect(ByteArrayToImage(File.ReadAllBytes(sFile)), pic, rec)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub LoadImageIntoPicBox(ByVal pic As PictureBox, ByVal img As Image)
            ' Zoom fits the image inside pic's current bounds, unlike setImageIntoPicRect, which
            ' resizes pic itself.
            pic.SizeMode = PictureBoxSizeMode.Zoom
            pic.Image = img
        End Sub
    End Module
End Namespace
