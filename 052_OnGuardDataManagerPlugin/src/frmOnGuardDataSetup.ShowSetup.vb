' Hands a database connection, data manager and options table to this form, shows it modally, then
' passes the form's options table back to the caller.
Imports Ralvaria.Utilities

Partial Public Class frmOnGuardDataSetup
    Inherits System.Windows.Forms.Form

    Private htCustomFields As New Hashtable
    Private htCustomBadgeFields As New Hashtable
    Private lstCustomFieldMappingEnabled As New HashSet(Of String)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Function ShowOnGuardDataSetup(db As cDb, thisDM As OnGuardDataManager, ByRef htOptions As Hashtable) As System.Windows.Forms.DialogResult
        m_dbConn = db
        _testConnect = thisDM
        m_htOptions = htOptions
        Dim ret As DialogResult = Me.ShowDialog()
        ' Runs only after the dialog closes, so the caller also receives a replacement table that
        ' the form assigned to m_htOptions.
        htOptions = m_htOptions
        Return ret
    End Function
End Class
