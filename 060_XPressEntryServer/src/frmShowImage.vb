''' <summary>
''' Shows one image at full size (the handheld setup QR code) with the text it stands for.
''' </summary>
Public Class frmShowImage
    Inherits Form

    Private picImage As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
    Private txtData As New TextBox With {.Dock = DockStyle.Bottom, .ReadOnly = True}

    Public Sub New()
        Controls.Add(picImage)
        Controls.Add(txtData)
        ClientSize = New Size(500, 520)
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    Public Sub ShowImage(img As Image, sText As String)
        If picImage.Image IsNot Nothing Then picImage.Image.Dispose()
        picImage.Image = img
        txtData.Text = sText
        Show()
        BringToFront()
    End Sub
End Class
