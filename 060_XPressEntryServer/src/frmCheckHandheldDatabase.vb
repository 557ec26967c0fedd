''' <summary>
''' Shows a form that checks a handheld database file chosen by the user through
''' cHandheldDatabaseCompare and lists what the check reports. One button both starts and cancels a
''' check, and its text records which of the two it will do next. Progress, cancellation and
''' completion arrive as events on cHandheldDatabaseCompare. Those events may come from another
''' thread, so the handlers pass their work to the UI thread before they touch controls. Handlers
''' stay attached until the form closes. Finished results can be saved as tab-separated text or
''' copied to the clipboard.
''' </summary>
Public Class frmCheckHandheldDatabase
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' The button text is compared with these constants, so they act as the start/cancel state and
    ''' must stay distinct.
    ''' </summary>
    Private Const TXT_COMPARE As String = "Check HH Database"
    Private Const TXT_CANCEL As String = "Cancel Check"

    Private Sub btnOpenHandheldDatabase_Click(sender As Object, e As EventArgs) Handles btnOpenHandheldDatabase.Click
        'Get the location of the handheld database
        If ofdHandheldDatabase.ShowDialog() = DialogResult.OK Then
            ' A check is only possible after a file is picked; dismissing the dialog disables it
            ' again even if a path is still shown.
            txtDBLocation.Text = ofdHandheldDatabase.FileName
            btnCheckDatabase.Enabled = True
        Else
            btnCheckDatabase.Enabled = False
        End If
    End Sub

    Private Sub CancelCheckDatabase()
        ' The form is reset later by the ComparisonCancelled handler, not here.
        cHandheldDatabaseCompare.CancelCheckDatabase()
    End Sub

    Private Sub CheckDatabase()
        'Run the check database process

        Try
            ' This row is logged by a direct call, before the handlers are attached.
            AddComparisonEvent("Info", "", "", "Adding Handlers", cHandheldDatabaseCompare.COMPARE_RESULT.GOOD)
            ' Removing before adding keeps a single subscription across repeated checks; otherwise
            ' each event would add one duplicate row per earlier run. Removing a handler that is
            ' not attached does nothing.
            RemoveHandler cHandheldDatabaseCompare.CompareEvent, AddressOf AddComparisonEvent
            AddHandler cHandheldDatabaseCompare.CompareEvent, AddressOf AddComparisonEvent

            RemoveHandler cHandheldDatabaseCompare.ComparisonCancelled, AddressOf ComparisonCancelled
            AddHandler cHandheldDatabaseCompare.ComparisonCancelled, AddressOf ComparisonCancelled

            RemoveHandler cHandheldDatabaseCompare.ComparisonFinished, AddressOf ComparisonFinished
            AddHandler cHandheldDatabaseCompare.ComparisonFinished, AddressOf ComparisonFinished

            AddComparisonEvent("Info", "", "", "Calling cHandheldDatabaseCompare.RunCheckDatabase on " + txtDBLocation.Text, cHandheldDatabaseCompare.COMPARE_RESULT.GOOD)


            lstResults.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            cHandheldDatabaseCompare.RunCheckDatabase(txtDBLocation.Text)
        Catch ex As Exception
            ' On failure the button is set back to start, so the next click begins a new check
            ' instead of trying to cancel one.
            AddComparisonEvent("Error", "", "", ex.Message, cHandheldDatabaseCompare.COMPARE_RESULT.BAD)
            btnCheckDatabase.Text = TXT_COMPARE
        End Try

    End Sub

    Private Sub btnCheckDatabase_Click(sender As Object, e As EventArgs) Handles btnCheckDatabase.Click
        'Clear the box to show our results
        If btnCheckDatabase.Text <> TXT_CANCEL Then lstResults.Items.Clear()

        'Ensure we have a file
        If String.IsNullOrEmpty(txtDBLocation.Text) Then
            AddComparisonEvent("Error", "", "", "Must specify a file", cHandheldDatabaseCompare.COMPARE_RESULT.BAD)
            Exit Sub
        End If

        'Ensure the file exists
        If Not IO.File.Exists(txtDBLocation.Text) Then
            AddComparisonEvent("Error", "", "", "Must specify a valid file", cHandheldDatabaseCompare.COMPARE_RESULT.BAD)
            Exit Sub
        End If

        'The button text distinguishes starting a check from cancelling one
        If btnCheckDatabase.Text = TXT_CANCEL Then
            btnCheckDatabase.Text = TXT_COMPARE
            CancelCheckDatabase()
        Else
            btnCheckDatabase.Text = TXT_CANCEL
            CheckDatabase()
        End If
    End Sub

    Delegate Sub ResetFormDelegate()

    Private Sub ResetForm()
        ' Invoke blocks the calling thread until the reset has run on the UI thread.
        If Me.InvokeRequired Then
            Me.Invoke(New ResetFormDelegate(AddressOf ResetForm))
            Exit Sub
        End If

        lstResults.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        btnCheckDatabase.Text = TXT_COMPARE
        ' Saving becomes available once a run has finished or been cancelled.
        btnSave.Enabled = True
    End Sub

    Private Sub ComparisonCancelled()
        'Comparison cancelled

        AddComparisonEvent("Info", "", "", "Comparison Cancelled", cHandheldDatabaseCompare.COMPARE_RESULT.WARN)
        ResetForm()
    End Sub

    Private Sub ComparisonFinished()

        AddComparisonEvent("Info", "", "", "Done with Comparison", cHandheldDatabaseCompare.COMPARE_RESULT.GOOD)
        ResetForm()
    End Sub

    Delegate Sub AddComparisonEventDelegate(sType As String, sHandheld As String, sServer As String, sEvent As String, res As cHandheldDatabaseCompare.COMPARE_RESULT)
    Private Sub AddComparisonEvent(sType As String, sHandheld As String, sServer As String, sEvent As String, res As cHandheldDatabaseCompare.COMPARE_RESULT)
        'Async call
        If Me.InvokeRequired Then
            ' BeginInvoke queues the row without blocking the thread that raised the event; the
            ' array supplies the delegate's arguments in parameter order.
            Me.BeginInvoke(New AddComparisonEventDelegate(AddressOf AddComparisonEvent), {sType, sHandheld, sServer, sEvent, res})
            Exit Sub
        End If

        ' Type time
        Dim item As New System.Windows.Forms.ListViewItem(res.ToString())
        item.SubItems.Add(Now.ToLongTimeString())
        item.SubItems.Add(sType)
        item.SubItems.Add(sServer)
        item.SubItems.Add(sHandheld)
        item.SubItems.Add(sEvent)

        'Set color coding
        If res = cHandheldDatabaseCompare.COMPARE_RESULT.BAD Then
            item.BackColor = Color.Red
        ElseIf res = cHandheldDatabaseCompare.COMPARE_RESULT.GOOD Then
            item.BackColor = Color.LimeGreen
        ElseIf res = cHandheldDatabaseCompare.COMPARE_RESULT.WARN Then
            item.BackColor = Color.Yellow
        End If


        lstResults.Items.Add(item)
    End Sub

    Private Sub frmCheckHandheldDatabase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()
        ' Start in the "check" state so the first click runs a check.
        btnCheckDatabase.Text = TXT_COMPARE
    End Sub

    Private Sub frmCheckHandheldDatabase_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Detach so events raised after closing do not reach this disposed form.
        RemoveHandler cHandheldDatabaseCompare.CompareEvent, AddressOf AddComparisonEvent
        RemoveHandler cHandheldDatabaseCompare.ComparisonCancelled, AddressOf ComparisonCancelled
        RemoveHandler cHandheldDatabaseCompare.ComparisonFinished, AddressOf ComparisonFinished
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        'Save the results to a file

        If sfdResults.ShowDialog = DialogResult.OK Then

            'Try writing the file
            Try
                ' Each row becomes one line of six tab-separated columns; an existing file at the
                ' chosen path is overwritten.
                Using writer As New IO.StreamWriter(sfdResults.FileName)
                    For Each item As ListViewItem In lstResults.Items
                        writer.WriteLine(item.SubItems(0).Text + vbTab +
                                         item.SubItems(1).Text + vbTab +
                                         item.SubItems(2).Text + vbTab +
                                         item.SubItems(3).Text + vbTab +
                                         item.SubItems(4).Text + vbTab +
                                         item.SubItems(5).Text)
                    Next
                End Using

            Catch ex As Exception
                ' Write errors are only shown to the user; rows already written stay in the file.
                MessageBox.Show(ex.Message)
            End Try

        End If
    End Sub

    Private Sub lstResults_DoubleClick(sender As Object, e As EventArgs) Handles lstResults.DoubleClick
        CopySelectedItems()
    End Sub

    Private Sub frmCheckHandheldDatabase_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' Ctrl+C copies the same way as a double-click.
        If e.Control AndAlso e.KeyCode = Keys.C Then
            CopySelectedItems()
        End If
    End Sub

    ''' <summary>
    ''' Each selected row's cells are joined with a tab after every cell, and rows are separated by
    ''' a blank line. For example, two selected six-column rows give two lines that each end with a
    ''' tab and have an empty line after them.
    ''' </summary>
    Private Sub CopySelectedItems()
        If lstResults.SelectedIndices.Count > 0 Then
            Dim description As String = ""
            For i As Integer = 0 To lstResults.SelectedIndices.Count - 1
                Dim lvi = lstResults.Items(lstResults.SelectedIndices(i))
                For x As Integer = 0 To lvi.SubItems.Count - 1
                    description += lvi.SubItems(x).Text.ToString() + vbTab
                Next
                description &= vbNewLine & vbNewLine
            Next
            ' Nothing is copied when no row is selected, and the clipboard keeps its earlier
            ' contents.
            Clipboard.SetData(DataFormats.Text, description)
        End If
    End Sub
End Class
