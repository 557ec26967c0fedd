' Shows a stored badge layout as a bitmap in one shared preview window. GetInstance creates the
' form on first use or after it has been disposed, and otherwise reuses the open form and reloads
' its image. LoadImage reads the layout data by ID, parses it with a new DrawingViewer, renders it
' at the configured print resolution and fits it to the panel.
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync
Imports XPressBadge.Controls

Public Class frmBadgeLayoutPreview

    Dim m_dv As DrawingViewer = New DrawingViewer

    Private Shared instance As frmBadgeLayoutPreview = Nothing

    Public Shared Function GetInstance(selectedLayout As ItemWithID) As frmBadgeLayoutPreview

        ' A closed form is disposed, so checking IsDisposed makes a new window instead of
        ' reloading into a dead one.
        If (instance Is Nothing OrElse instance.IsDisposed) Then
            instance = New frmBadgeLayoutPreview(selectedLayout)
        Else
            instance.LoadImage(selectedLayout)
        End If

        Return instance

    End Function


    'Class constructor initializing the widget when created.
    Private Sub New(selectedLayout As ItemWithID)

        InitializeComponent()
        LoadImage(selectedLayout)
    End Sub

    Public Sub LoadImage(selectedLayout As ItemWithID)

        Dim PrimaryKey As String = selectedLayout.ID
        Dim sError As String = ""

        Dim ds As DataTable
        Dim sSQL As String = "SELECT badge_data FROM badge_layouts WHERE id = " & PrimaryKey
        ds = modDatabase.GetDataTableBySQL(sSQL)

        ' A null table, no match or several rows all count as a missing record.
        If ds IsNot Nothing AndAlso ds.Rows.Count() = 1 Then
            'Did get record

            Dim xmlLayout As String = ds.Rows(0).Item(0).ToString()

            ' The old bitmap is disposed before replacement to release its image resources.
            If pb_badgeLayout.Image IsNot Nothing Then
                pb_badgeLayout.Image.Dispose()
                pb_badgeLayout.Image = Nothing
            End If
            Try
                If (Not m_dv Is Nothing) Then
                    m_dv = Nothing
                End If
                m_dv = New DrawingViewer

                m_dv.InitializeComponent()
                m_dv.Parse(xmlLayout, sError, "XPressEntry")

                If pb_badgeLayout.Image IsNot Nothing Then
                    pb_badgeLayout.Image.Dispose()
                    pb_badgeLayout.Image = Nothing
                End If
                pb_badgeLayout.Image = m_dv.ToBitmap(True, g_Settings.BadgePrintResolution)

                Helpers.SizeImageToArea(m_dv, pnlBadgeLayoutBoarder, cpBorder)
            Catch ex As Exception
                ' If parsing or rendering fails, the picture box stays empty because the previous
                ' image was already cleared.
                MsgBox("Failed to Load Badge layout: " & GetExceptionText(ex))
            End Try

        Else
            MsgBox("Failed to Load Badge layout. Could not load record.")

        End If

    End Sub

End Class
