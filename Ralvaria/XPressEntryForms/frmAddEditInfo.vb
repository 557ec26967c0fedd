Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>
    ''' The people to add or edit: name, employee number, e-mail and a column per user-defined field, kept up to date
    ''' as records are changed or deleted elsewhere and as the fields or the settings change.
    ''' </summary>
    Public Class frmAddEditInfo
        Inherits Ralvaria.Forms.frmRTLBase

        Private Const USER_LIMIT As Integer = 200
        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .Sorting = SortOrder.Ascending}
        Private m_lUDFs As New List(Of UDFData)

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Add / Edit"
            Size = New Size(820, 480)
            For Each sCol In {"Name", "Employee No", "E-mail"}
                m_lsv.Columns.Add(sCol, 180)
            Next
            Controls.Add(m_lsv)
            HandleSettingsChanged(settings)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            LoadUsers()
        End Sub

        Private Sub OnUI(ByVal a As Action)
            If IsDisposed Then Exit Sub
            If InvokeRequired Then BeginInvoke(a) Else a()
        End Sub

        Private Sub LoadUsers()
            Dim sErr As String = ""
            m_lsv.Items.Clear()
            For Each u In If(m_oApi.GetUsers(USER_LIMIT, 0, -1, sErr), New List(Of UserData))
                ShowUser(u)
            Next
        End Sub

        Private Sub ShowUser(ByVal u As UserData)
            Dim sKey As String = CStr(u.id)
            If m_lsv.Items.ContainsKey(sKey) Then m_lsv.Items.RemoveByKey(sKey)
            If Not String.IsNullOrEmpty(u.deleted_at) Then Exit Sub
            Dim item = m_lsv.Items.Add(sKey, u.last_name & ", " & u.first_name, 0)
            item.SubItems.AddRange({u.employee_no, u.email})
            For Each udf In m_lUDFs
                item.SubItems.Add(If(u.htCustomFields IsNot Nothing AndAlso u.htCustomFields.ContainsKey(udf.id), CStr(u.htCustomFields(udf.id)), ""))
            Next
        End Sub

        Public Sub HandleDataChanged(ByVal lst As List(Of BaseData))
            OnUI(Sub()
                     For Each u In lst.OfType(Of UserData)()
                         ShowUser(u)
                     Next
                 End Sub)
        End Sub

        Public Sub HandleDataDeleted(ByVal lst As List(Of BaseData))
            OnUI(Sub()
                     For Each u In lst.OfType(Of UserData)()
                         m_lsv.Items.RemoveByKey(CStr(u.id))
                     Next
                 End Sub)
        End Sub

        ''' <summary>The name column takes the name the settings give people (NCUser).</summary>
        Public Sub HandleSettingsChanged(ByVal settings As XPressEntry.cSettingsVariables)
            OnUI(Sub() m_lsv.Columns(0).Text = If(String.IsNullOrEmpty(settings.NCUser), "Name", settings.NCUser))
        End Sub

        ''' <summary>One column per field, in display order; the people are read again to fill them.</summary>
        Public Sub HandleUDFsChanged(ByVal lUDFs As List(Of UDFData))
            OnUI(Sub()
                     m_lUDFs = lUDFs.Where(Function(u) String.IsNullOrEmpty(u.deleted_at)).OrderBy(Function(u) u.display_index).ToList()
                     Do While m_lsv.Columns.Count > 3
                         m_lsv.Columns.RemoveAt(3)
                     Loop
                     For Each udf In m_lUDFs
                         m_lsv.Columns.Add(udf.name, 120)
                     Next
                     If IsHandleCreated Then LoadUsers()
                 End Sub)
        End Sub
    End Class
End Namespace
