' Lets a user query the software_event_queue table for a time window and inspect what each
' selected row holds. The query button fills the grid, and a change of selection rebuilds the text
' box from the selected rows. For each row, the text box shows the raw serialized event text and
' the mapped data, which is deserialized from XML into a list of BaseData. The load handler only
' sets the default start date. LoadData and SaveData do nothing, and GetForm hands the form itself
' to whatever hosts it.
Imports Ralvaria.Models
Imports Ralvaria.Models.XPressEntry.Ncs400
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports System.IO
Imports Ralvaria.DatabaseSync
Public Class frmDMSoftwareEventViewer
    Implements ISubSettingsForm

    Public Sub LoadData() Implements ISubSettingsForm.LoadData

    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData

    End Sub

    Private Sub frmDMSoftwareEventViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The start date is set one week back, while the end date keeps whatever the designer gave
        ' it.
        dtpStartDate.Value = DateTime.Now.AddDays(-7)
    End Sub

    Private Sub btnGetSoftwareEvents_Click(sender As Object, e As EventArgs) Handles btnGetSoftwareEvents.Click

        ' The local picker values are converted to UTC and formatted as "yyyy-MM-dd HH:mm:ss"
        ' text, which is the form in which they are spliced into the SQL and compared with
        ' created_at.
        Dim startTimeUTC = dtpStartDate.Value.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")
        Dim endTimeUTC = dtpEndDate.Value.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")
        ' By default only unprocessed rows are returned, and ticking the checkbox removes that
        ' filter.
        Dim UnprocessedOnlySql = " AND processed = 0 "
        If chkIncludeProcessed.Checked Then
            UnprocessedOnlySql = ""
        End If

        ' Both time bounds are exclusive, the newest ids come first, and the numeric up-down sets
        ' the row limit.
        Dim dt = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL("SELECT id, created_at, last_error, type, processed, retry_count,  remove_event, serialized_data, serialized_data_mapped FROM software_event_queue WHERE created_at > '" & startTimeUTC & "' And created_at < '" & endTimeUTC & "' " & UnprocessedOnlySql & " ORDER BY id DESC LIMIT " & nudSoftwareEventQueueLimit.Value, Nothing, Nothing, "")
        dgvSoftwareEvents.DataSource = dt
    End Sub

    ''' <summary>
    ''' Having a handler at all stops the grid from showing its default error dialog for bad cell
    ''' values.
    ''' </summary>
    Private Sub dgvSoftwareEvents_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvSoftwareEvents.DataError

    End Sub
    Private Sub dgvSoftwareEvents_SelectionChanged(sender As Object, e As EventArgs) Handles dgvSoftwareEvents.SelectionChanged
        ' The box is cleared first so that an empty selection leaves it blank.
        txtSoftwareEventInfo.Text = ""
        If dgvSoftwareEvents.DataSource IsNot Nothing AndAlso dgvSoftwareEvents.SelectedRows.Count > 0 Then
            Dim stText = ""
            Dim dt = DirectCast(dgvSoftwareEvents.DataSource, DataTable)
            ' Each selected row appends one block of text, and the box is assigned once after the
            ' loop.
            For Each row As DataGridViewRow In dgvSoftwareEvents.SelectedRows
                'output deserialized data
                Dim sSerializedObj = NullToString(row.Cells("serialized_data").Value, "")

                ' A row with an empty serialized_data skips the raw section silently, unlike the
                ' mapped section, which reports "No Mapped Data".
                If (sSerializedObj <> "") Then
                    Try
                        stText &= "Row ID- " & NullToString(row.Cells("id").Value, "") & vbCrLf
                        Dim dataManager As DataManagerBase.IDataManager = Nothing
                        stText &= dataManager.GetDeserializedObjectEventText(sSerializedObj) & vbCrLf
                    Catch ex As Exception
                        stText &= "Failed to deserialize row id " & NullToString(row.Cells("id").Value, "")
                    End Try

                End If

                'output mapped data
                Dim sMappedSerializedObj = NullToString(row.Cells("serialized_data_mapped").Value, "")

                If (sMappedSerializedObj <> "") Then
                    Try
                        Dim datacontract As Runtime.Serialization.DataContractSerializer
                        Dim baseDatas As List(Of BaseData) = Nothing
                        ' The mapped column must hold data-contract XML for a List(Of BaseData),
                        ' and anything else throws and lands in the catch below.
                        datacontract = New Runtime.Serialization.DataContractSerializer(GetType(List(Of BaseData)))
                        Using StringReader As TextReader = New StringReader(sMappedSerializedObj)
                            Using textreader = New Xml.XmlTextReader(StringReader)
                                ' A document that contains a DTD is rejected, which throws and
                                ' also ends up in the catch.
                                textreader.DtdProcessing = Xml.DtdProcessing.Prohibit
                                baseDatas = datacontract.ReadObject(textreader)
                            End Using
                        End Using
                        ' An empty list adds nothing, not even the "No Mapped Data" line.
                        If (baseDatas IsNot Nothing AndAlso baseDatas.Count > 0) Then
                            stText &= "Mapped Data " & vbCrLf
                            For Each bdata In baseDatas
                                stText &= bdata.GetType.ToString & vbCrLf
                                stText &= bdata.PrintFieldValues() & vbCrLf
                            Next
                        End If
                    Catch ex As Exception
                        stText &= "Failed to deserialize Mapped Data for row id " & NullToString(row.Cells("id").Value, "")
                    End Try
                Else
                    stText &= "No Mapped Data"
                End If

                ' This separator and blank lines close every row's block, whether or not
                ' deserialization failed.
                stText &= "---------------------------------------------"
                stText &= vbCrLf & vbCrLf


            Next
            txtSoftwareEventInfo.Text = stText
        End If
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Public Event SetRecordDirty As ISubSettingsForm.SetRecordDirtyEventHandler Implements ISubSettingsForm.SetRecordDirty

End Class
