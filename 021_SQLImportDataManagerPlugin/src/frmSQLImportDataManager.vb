' Modal dialog for choosing which row of startup_import_databases runs as the full, partial and
' activity sync. The caller's options hashtable preselects each combo. On OK or a connection test,
' its entries are overwritten with the chosen ids, or -1 for NONE. The dialog must be opened
' through ShowSQLImportDataSetup, because the load handler queries the database passed there.
Imports Ralvaria.Forms
Imports Ralvaria.Utilities

''' <summary>Setup dialog of the SQL import data manager: which startup import runs as the full, partial and activity sync.</summary>
Public Class frmSQLImportDataManager

    Private m_htOptions As Hashtable
    Private m_dbConn As cDb = Nothing       'DB holding the imports (startup_import_databases table)

    ''' <summary>
    ''' The dialog edits the caller's hashtable in place, so values written by the test button
    ''' remain even if the dialog is then cancelled.
    ''' </summary>
    Public Function ShowSQLImportDataSetup(ByRef htOptions As Hashtable, db As cDb, Optional headerText As String = Nothing) As DialogResult
        m_dbConn = db
        m_htOptions = htOptions
        If headerText IsNot Nothing Then Text = headerText
        Dim result = ShowDialog()
        htOptions = m_htOptions
        Return result
    End Function

    Private Sub frmSQLImportDataManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim dt As DataTable = m_dbConn.GetDataTableBySQL("SELECT name, id from startup_import_databases")
        For Each cbo As ComboBox In {cboFullImport, cboPartialImport, cboActivityImport}
            ' Each combo starts with NONE at id -1, the same fallback GetComboIDValue uses below.
            cbo.Items.Add(New ItemWithID("NONE", -1))
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    cbo.Items.Add(New ItemWithID(modGeneral.NullToString(dr("name"), ""), dr("id")))
                Next
            End If
        Next
        ' These entries hold import ids, not names, because BuildOptionsHashTable writes ids back
        ' under these keys.
        ItemWithID.SetComboEntry(cboFullImport, m_htOptions("full_import_name"))
        ItemWithID.SetComboEntry(cboPartialImport, m_htOptions("partial_import_name"))
        ItemWithID.SetComboEntry(cboActivityImport, m_htOptions("activity_import_name"))
    End Sub

    Private Sub BuildOptionsHashTable()
        m_htOptions("full_import_name") = ItemWithID.GetComboIDValue(cboFullImport, -1)
        m_htOptions("partial_import_name") = ItemWithID.GetComboIDValue(cboPartialImport, -1)
        m_htOptions("activity_import_name") = ItemWithID.GetComboIDValue(cboActivityImport, -1)
    End Sub

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        BuildOptionsHashTable()
        Dim dm As New SQLImportDataManager
        dm.SetSettings(m_htOptions, m_dbConn)
        Dim sStatus As String = ""
        ' The test uses the choices currently on screen with a new SQLImportDataManager.
        lblStatus.Text = Now.ToLongTimeString & " : " & If(dm.GetStatus(sStatus), "Connection Success!", "Connection Failure! " & sStatus)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        BuildOptionsHashTable()
        DialogResult = DialogResult.OK
    End Sub

End Class
