' Lists up to 200 people from the service in a sorted list keyed by id, with three fixed columns
' followed by one column per live user-defined field. The selected person is edited in the panel
' below. Selecting a row calls EditUser, which reads that person afresh; Save writes the fields
' back and redraws the row from the service's answer. Change notices go through OnUI onto the
' window's thread, where ShowUser replaces a row in place or drops it when the person is deleted.
Imports Ralvaria.Models

Namespace Global.XPressEntryForms

    ''' <summary>
    ''' The people to add or edit: name, employee number, e-mail and a column per user-defined field, kept up to date
    ''' as records are changed or deleted elsewhere and as the fields or the settings change. The person picked (or
    ''' given to EditUser) is edited below the list and saved through the service.
    ''' </summary>
    Public Class frmAddEditInfo
        Inherits Ralvaria.Forms.frmRTLBase

        ''' <summary>
        ''' Cap on the people LoadUsers reads; anyone beyond it appears only when a change notice
        ''' brings them.
        ''' </summary>
        Private Const USER_LIMIT As Integer = 200
        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_lsv As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .Sorting = SortOrder.Ascending}
        ''' <summary>
        ''' Live fields in display_index order; ShowUser adds one cell per entry, so this list must
        ''' match the columns from index 3 on.
        ''' </summary>
        Private m_lUDFs As New List(Of UDFData)
        ''' <summary>
        ''' The person in the edit fields; Save is enabled only while this is set.
        ''' </summary>
        Private m_uEdit As UserData = Nothing
        Private ReadOnly m_pnlEdit As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 64, .Padding = New Padding(6)}
        Friend ReadOnly m_txtFirst As New TextBox With {.Width = 140}, m_txtLast As New TextBox With {.Width = 140}, m_txtEmployeeNo As New TextBox With {.Width = 110}, m_txtEmail As New TextBox With {.Width = 180}
        Friend ReadOnly m_btnSave As New Button With {.Text = "Save", .Enabled = False, .AutoSize = True}
        Friend ReadOnly m_lblStatus As New Label With {.AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Add / Edit"
            Size = New Size(820, 480)
            For Each sCol In {"Name", "Employee No", "E-mail"}
                m_lsv.Columns.Add(sCol, 180)
            Next
            For Each c In {New Label With {.Text = "First", .AutoSize = True}, m_txtFirst, New Label With {.Text = "Last", .AutoSize = True}, m_txtLast,
                           New Label With {.Text = "Employee No", .AutoSize = True}, m_txtEmployeeNo, New Label With {.Text = "E-mail", .AutoSize = True}, m_txtEmail, m_btnSave, m_lblStatus}
                m_pnlEdit.Controls.Add(c)
            Next
            Controls.Add(m_lsv)
            Controls.Add(m_pnlEdit)
            ' The window's handle does not exist yet, so InvokeRequired is false and OnUI runs the
            ' caption change directly.
            HandleSettingsChanged(settings)
            ' Row keys are the person's id as text, so the key converts back to the id; a
            ' deselection leaves no selected item and is skipped.
            AddHandler m_lsv.SelectedIndexChanged, Sub() If m_lsv.SelectedItems.Count > 0 Then EditUser(CInt(m_lsv.SelectedItems(0).Name))
            AddHandler m_btnSave.Click, Sub() SaveUser()
        End Sub

        ''' <summary>Reads the person from the service into the edit fields; False when there is none with that id.</summary>
        Public Function EditUser(ByVal iUserID As Integer) As Boolean
            Dim sErr As String = ""
            ' Keeps only an exact id match, so a different person returned by the service is
            ' ignored; a Nothing list counts as none found.
            m_uEdit = If(m_oApi.GetUsers(1, 0, iUserID, sErr), New List(Of UserData)).FirstOrDefault(Function(u) u.id = iUserID)
            m_btnSave.Enabled = m_uEdit IsNot Nothing
            m_txtFirst.Text = If(m_uEdit?.first_name, "")
            m_txtLast.Text = If(m_uEdit?.last_name, "")
            m_txtEmployeeNo.Text = If(m_uEdit?.employee_no, "")
            m_txtEmail.Text = If(m_uEdit?.email, "")
            ' The service's error text shows only when no person was found.
            m_lblStatus.Text = If(m_uEdit Is Nothing, sErr, "")
            Return m_uEdit IsNot Nothing
        End Function

        ''' <summary>Saves the edit fields into the person through the service; its answer is shown beside Save.</summary>
        Private Sub SaveUser()
            ' Reached only with Save enabled, which needs m_uEdit set by EditUser.
            m_uEdit.first_name = m_txtFirst.Text
            m_uEdit.last_name = m_txtLast.Text
            m_uEdit.employee_no = m_txtEmployeeNo.Text
            m_uEdit.email = m_txtEmail.Text
            Dim o As BaseData = m_uEdit, sErr As String = ""
            ' After a successful save, the person is read back from o and its row is redrawn from
            ' that copy.
            If m_oApi.UpdateOrCreateDataObject(o, sErr) Then
                m_uEdit = DirectCast(o, UserData)
                ShowUser(m_uEdit)
                m_lblStatus.Text = "Saved"
            Else
                m_lblStatus.Text = sErr
            End If
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            ' Rows are first read once the window exists; HandleUDFsChanged likewise reloads only
            ' after the handle is created.
            LoadUsers()
        End Sub

        Private Sub OnUI(ByVal a As Action)
            ' Notices arriving after the window is closed are dropped.
            If IsDisposed Then Exit Sub
            If InvokeRequired Then BeginInvoke(a) Else a()
        End Sub

        Private Sub LoadUsers()
            Dim sErr As String = ""
            m_lsv.Items.Clear()
            ' A Nothing list from the service leaves the list empty, and the error text is
            ' discarded.
            For Each u In If(m_oApi.GetUsers(USER_LIMIT, 0, -1, sErr), New List(Of UserData))
                ShowUser(u)
            Next
        End Sub

        Private Sub ShowUser(ByVal u As UserData)
            Dim sKey As String = CStr(u.id)
            ' Removing before re-adding keeps one row per person and lets the sorted list place
            ' the new name text.
            If m_lsv.Items.ContainsKey(sKey) Then m_lsv.Items.RemoveByKey(sKey)
            ' A deleted person only loses its row.
            If Not String.IsNullOrEmpty(u.deleted_at) Then Exit Sub
            Dim item = m_lsv.Items.Add(sKey, u.last_name & ", " & u.first_name, 0)
            item.SubItems.AddRange({u.employee_no, u.email})
            For Each udf In m_lUDFs
                ' Values are looked up by the field's id; people without a value get an empty
                ' cell, so later cells stay under their columns.
                item.SubItems.Add(If(u.htCustomFields IsNot Nothing AndAlso u.htCustomFields.ContainsKey(udf.id), CStr(u.htCustomFields(udf.id)), ""))
            Next
        End Sub

        Public Sub HandleDataChanged(ByVal lst As List(Of BaseData))
            OnUI(Sub()
                     ' Data of other kinds in the notice is ignored.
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
            ' An empty NCUser leaves the caption as "Name".
            OnUI(Sub() m_lsv.Columns(0).Text = If(String.IsNullOrEmpty(settings.NCUser), "Name", settings.NCUser))
        End Sub

        ''' <summary>One column per field, in display order; the people are read again to fill them.</summary>
        Public Sub HandleUDFsChanged(ByVal lUDFs As List(Of UDFData))
            OnUI(Sub()
                     ' Deleted fields are dropped, and display_index sets the column order.
                     m_lUDFs = lUDFs.Where(Function(u) String.IsNullOrEmpty(u.deleted_at)).OrderBy(Function(u) u.display_index).ToList()
                     ' Keeps the three fixed columns and rebuilds the rest.
                     Do While m_lsv.Columns.Count > 3
                         m_lsv.Columns.RemoveAt(3)
                     Loop
                     For Each udf In m_lUDFs
                         m_lsv.Columns.Add(udf.name, 120)
                     Next
                     ' Rows are read again so each row has a cell for every new column; before
                     ' load, OnLoad does the first read.
                     If IsHandleCreated Then LoadUsers()
                 End Sub)
        End Sub
    End Class
End Namespace
