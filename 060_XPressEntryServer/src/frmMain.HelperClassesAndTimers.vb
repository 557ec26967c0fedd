' Holds two small helper types for the main form, plus the handlers of its two timers. The display
' timer refreshes the form through UpdateDisplay without forcing. The check-in timer stamps the
' newest server_activities row so its checked-in time stays current.
Imports System.Data.SqlClient
Imports ServiceInterface
Imports Ralvaria.Controls
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntryServer.BLL
Imports XPressEntryServer.Models

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' Internal class used to remember the scroll position and selected rows of a grid.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ScrollingInfo
        Private m_iFirstDisplayedScrollingIndex As Integer
        ''' <summary>
        ''' Row indices as they stood when captured; they point at the same rows only while the grid
        ''' keeps its row order.
        ''' </summary>
        Private m_SelectedRows As New List(Of Integer)

        Public Sub New(ByVal iFirstDisplayedScrollingIndex As Integer, ByVal rSelectedRows As DataGridViewSelectedRowCollection)
            Me.m_iFirstDisplayedScrollingIndex = iFirstDisplayedScrollingIndex

            ' A Nothing collection leaves the list empty rather than failing.
            If rSelectedRows IsNot Nothing Then
                For Each drRowX As DataGridViewRow In rSelectedRows
                    m_SelectedRows.Add(drRowX.Index)
                Next
            End If
        End Sub

        Public ReadOnly Property FirstDisplayedScrollingIndex() As Integer
            Get
                Return Me.m_iFirstDisplayedScrollingIndex
            End Get
        End Property

        Public ReadOnly Property SelectedRows() As List(Of Integer)
            Get
                Return Me.m_SelectedRows
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Internal class used to bind database object with ListBox item.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ItemWithIDAndBaseData
        Inherits Ralvaria.Forms.ItemWithID

        Public Sub New(ByVal sname As String, ByVal sID As String, ByVal bd As BaseData)
            MyBase.New(sname, sID)
            DataObject = bd
        End Sub

        ''' <summary>
        ''' Set by the constructor, so a selected list item leads back to its database object.
        ''' </summary>
        Public DataObject As BaseData = Nothing
    End Class

    ''' <summary>
    ''' An Async Sub cannot be awaited, so callers such as the timer continue at once, and an
    ''' exception from the update is not returned to them.
    ''' </summary>
    Public Async Sub UpdateDisplay(Optional bForceUpdate As Boolean = False)
        Await Me.RunUpdateDisplayActualAsync(bForceUpdate)
    End Sub

    Private Sub tmrUpdateDisplay_Tick(sender As Object, e As EventArgs) Handles tmrUpdateDisplay.Tick
        UpdateDisplay(False)
    End Sub

    ' The server checks in every minute, stamping its latest server_activities row as it does on closing.
    Private Sub tmrCheckin_Tick(sender As Object, e As EventArgs) Handles tmrCheckin.Tick
        ' The subquery picks the row with the latest timestamp, so only that single row is
        ' stamped; with no rows, nothing changes.
        Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery("UPDATE server_activities SET checked_in_at=NOW(),updated_at=NOW() WHERE " +
                                    "id = (SELECT id from server_activities ORDER BY timestamp DESC LIMIT 1)", "", Nothing, Nothing, 0)
    End Sub

End Class
