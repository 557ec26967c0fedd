' Downloads a picture over HTTP with a fresh HttpClient and returns its bytes, or Nothing when the
' response status is not a success.
Imports System.Net.Http
Imports System.IO
Partial Public Class BoschSyncClass
    Private Async Function GetPicture(ByVal sURL As String) As Task(Of Byte())
        ' This one-element array is returned unchanged when the response succeeds but has no
        ' content.
        Dim bytes(0) As Byte

        Using client = New HttpClient()

        Using response As HttpResponseMessage = Await client.GetAsync(sURL)
            If (response.IsSuccessStatusCode) Then
                Using pict As HttpContent = response.Content
                    Dim pictureStream = Await pict.ReadAsStreamAsync
                    If Not pictureStream Is Nothing And pictureStream.Length > 0 Then
                        ReDim bytes(pictureStream.Length)
                        Dim ms As New MemoryStream
                        pictureStream.CopyTo(ms)
                        bytes = ms.ToArray
                    End If
                End Using
            Else
                bytes = Nothing
            End If
        End Using
        End Using
        Return bytes

    End Function

End Class
