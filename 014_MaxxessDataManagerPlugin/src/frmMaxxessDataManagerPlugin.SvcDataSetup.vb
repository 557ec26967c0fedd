''' <summary>
''' Opens the Maxxess service-data setup dialog with a data manager loaded from the current settings
''' and, when a determiner is given, its UDF locations. htSettings goes to the dialog. On any error,
''' the error is traced and shown, and Cancel is returned.
''' </summary>
Public Class frmMaxxessDataManagerPlugin
    Public Function ShowMaxxessDataSetup(ByRef htSettings As Hashtable, dbConn As Ralvaria.Utilities.cDb, guidDeterminer As String) As DialogResult

        ' Cancel stays the result when setup fails before the dialog closes.
        Dim ResultOK = DialogResult.Cancel
        Try
            Dim dm As MaxxessDataManager = New MaxxessDataManager()

            dm.SetSettings(htSettings, dbConn)
            Dim htUDFLocs As Hashtable
            If String.IsNullOrEmpty(guidDeterminer) Then
                htUDFLocs = Nothing
            Else
                htUDFLocs = Ralvaria.Forms.frmReadingSetupForm.GetUDFLocations(guidDeterminer)
            End If
            Using frm As frmMaxxessDataManagerSVC = New frmMaxxessDataManagerSVC(htSettings, dm, htUDFLocs)

                ResultOK = frm.ShowDialog()

            End Using

        Catch ex As Exception
            System.Diagnostics.Trace.TraceError(ex.ToString())
            System.Windows.Forms.MessageBox.Show(ex.Message, "Maxxess Data Setup", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try
        Return ResultOK

    End Function
End Class
