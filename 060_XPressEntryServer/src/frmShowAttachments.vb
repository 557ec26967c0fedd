' Lists the images attached to one activity in a grid and lets the user save all of them as JPEG
' files into a chosen folder. ShowAttachmentsForActivity queries the rows, binds them to the grid
' and shows the form non-modally. The save button reads back the same DataTable through the grid's
' DataSource, so it writes whatever the last successful load bound.
Imports System.IO

Public Class frmShowAttachments

    Public Sub ShowAttachmentsForActivity(ByVal iActivityID As Integer)
        ActualShowAttachmentsForActivity(iActivityID)
    End Sub

    Private Sub ActualShowAttachmentsForActivity(ByVal iActivityID As Integer)
        Dim sSQL As String
        Dim dt As DataTable
        Dim sErr As String

        ' Rows that have a deleted_at value are left out. The id is an Integer, so it is inserted
        ' into the query as plain digits.
        sSQL = "SELECT id, image as Image from activity_attachments where activity_id=" & iActivityID & " AND deleted_at IS NULL"
        sErr = ""
        dt = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        ' A non-empty sErr from the query stops here, before the grid is bound or the form is
        ' shown.
        If sErr <> "" Then
            MsgBox(sErr)
            Exit Sub
        End If


        Me.dgvImages.RowHeadersVisible = True
        Me.dgvImages.ColumnHeadersVisible = True
        Me.dgvImages.AllowUserToAddRows = True
        Me.dgvImages.DataSource = dt
        Me.dgvImages.Columns("id").Visible = False
        Me.Show()

        Me.Panel1.AutoScroll = False
        Me.dgvImages.PerformLayout()
        Me.Panel1.AutoScroll = True
        Me.Panel1.PerformLayout()
        ' Column 0 and row 0 are sized to their content. Row 0 exists even with no attachments,
        ' because AllowUserToAddRows gives the grid an empty new row.
        dgvImages.AutoResizeColumn(0)

        dgvImages.AutoResizeRow(0)
        dgvImages.PerformLayout()
        Me.VerticalScroll.Visible = False
        Me.HorizontalScroll.Visible = False

        Me.BringToFront()
        Me.Update()


    End Sub

    Private Sub btnSaveAttachments_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveAttachments.Click
        Dim dlg As New FolderBrowserDialog
        Dim sPath As String = ""
        Dim bErr As Boolean
        Dim sErr As String
        Dim dt As DataTable


        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            sPath = dlg.SelectedPath

            bErr = False
            sErr = ""
            ' The first failing row ends the loop, for example one whose Image is DBNull and
            ' cannot be cast to Byte(). Files already written stay on disk.
            Try
                dt = dgvImages.DataSource
                ' The loop runs over the DataTable rows, so the grid's empty new row is not saved.
                ' Each file is named from its row id: id 42 in C:\Out becomes
                ' C:\Out\XPE_Attachment_42.jpg, which replaces any file of that name.
                For Each r As DataRow In dt.Rows
                    File.WriteAllBytes(sPath & "\XPE_Attachment_" & r("id") & ".jpg", DirectCast(r("Image"), Byte()))

                Next

            Catch ex As Exception
                sErr = ex.Message
                bErr = True
            End Try
            If bErr Then
                MsgBox(GetLocalizedResource("frmShowAttachments_57_Error_Saving_Attachments_") & sErr)
                Exit Sub
            End If
            MsgBox(GetLocalizedResource("frmShowAttachments_59_Attachments_Saved_to_") & sPath & "'")
        End If


    End Sub

    Private Sub frmShowAttachments_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.ApplyRTL()
    End Sub

End Class
