' Lets the user lay out a form by adding labels, text boxes and picture boxes to pnlFormPanel,
' listing them by name in lstElements and editing their stored properties in the pgEx grid. Each
' panel control is paired with a modDynamicForm.DynamicControl whose Properties hashtable holds
' its values. Grid edits write into that table and push it back to the control, while moving or
' resizing a control writes its position back into the table. Selecting a name in lstElements
' fills the grid, and clicking a control on the panel selects it. Dragging names within
' lstElements changes their order, after which RefreshForm saves the layout in that order and
' reloads it.
Imports System.IO
Imports System.ComponentModel
Imports Ralvaria.Forms.modFormFunctions
Imports System.Runtime.InteropServices
Imports Ralvaria.Forms.frmRTLBase

Public Class frmCreateForm

    ''' <summary>
    ''' Control_Click passes each clicked panel control to this object's Update method.
    ''' </summary>
    Dim m_ResizeControl As New MakeControlSizable

    ''' <summary>
    ''' Panel size in pixels, set by the caller before the form loads; frmCreateForm_Load copies
    ''' both onto pnlFormPanel, so the -1 defaults reach the panel if they are left unset.
    ''' </summary>
    Public iPanelWidth As Integer = -1
    Public iPanelHeight As Integer = -1
    ''' <summary>
    ''' List index of the item under the mouse at the last button press, or -1 for no item;
    ''' MouseDown sets it, MouseMove only starts a drag when it is 0 or more, and DragDrop removes
    ''' the item at this index.
    ''' </summary>
    Dim IndexToMove As Integer = -1

    Private Sub chkMainAppFunction_DragDrop(ByVal sender As Object, _
ByVal e As System.Windows.Forms.DragEventArgs) _
Handles lstElements.DragDrop
        ' DragEventArgs gives screen coordinates, so they are turned into list-relative ones
        ' before looking up the drop target.
        Dim point As Point = New Point(e.X, e.Y)
        Dim new_index As Integer
        new_index = lstElements.IndexFromPoint(lstElements.PointToClient(point))

        ' Dropping outside any item gives -1 and does nothing; dropping on the dragged item itself
        ' just selects it.
        If new_index < 0 Then Exit Sub
        If new_index = IndexToMove Then
            lstElements.SelectedIndex = new_index
            Exit Sub
        End If


        Dim objControl As Object
        ' Only string drag data is accepted; the name is re-inserted at the drop index, e.g.
        ' dragging index 0 onto index 2 of A, B, C gives B, C, A.
        objControl = e.Data.GetData(GetType(System.String))
        If objControl Is Nothing Then Exit Sub

        lstElements.Items.RemoveAt(IndexToMove)
        lstElements.Items.Insert(new_index, objControl.ToString())

        ' Rebuilds the panel from a layout saved with the new list order.
        RefreshForm()
    End Sub

    ''' <summary>
    ''' Rebuilds lstElements from pnlFormPanel.Controls, whose order is the panel's z-order with the
    ''' front-most control at index 0, then reselects the previously selected name if it is still
    ''' present.
    ''' </summary>
    Private Sub ReorderElementsList()
        Dim strCurrentViewedControl As String
        strCurrentViewedControl = lstElements.SelectedItem

        ' BeginUpdate and EndUpdate stop the list redrawing once per added name.
        lstElements.BeginUpdate()
        lstElements.Items.Clear()
        Dim i As Integer = 0
        For i = 0 To pnlFormPanel.Controls.Count - 1
            lstElements.Items.Add(pnlFormPanel.Controls(i).Name)
        Next
        lstElements.EndUpdate()

        ' Clearing the list drops the selection, so the saved name is looked up again; if it no
        ' longer exists nothing is selected.
        For i = 0 To lstElements.Items.Count - 1
            If lstElements.Items(i).ToString = strCurrentViewedControl Then
                lstElements.SetSelected(i, True)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' IndexFromPoint returns -1 when the press is not over an item, which keeps MouseMove from
    ''' starting a drag.
    ''' </summary>
    Private Sub chkMainAppFunction_MouseDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles lstElements.MouseDown
        ' Get the item that is at these coordinates.
        IndexToMove = lstElements.IndexFromPoint(e.X, e.Y)
    End Sub

    ''' <summary>
    ''' Any movement with the left button held after pressing on an item starts a Move drag carrying
    ''' the item's text; DoDragDrop does not return until the drag ends, and the drop is handled by
    ''' the DragDrop handler above.
    ''' </summary>
    Private Sub chkMainAppFunction_MouseMove(ByVal sender As Object, _
ByVal e As System.Windows.Forms.MouseEventArgs) _
Handles lstElements.MouseMove


        If (IndexToMove >= 0) And (e.Button = MouseButtons.Left) Then
            ' Start the drag and drop operation.
            lstElements.DoDragDrop(lstElements.Items(IndexToMove), _
                DragDropEffects.Move)
        End If
    End Sub

    Private Sub chkMainAppFunction_MouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles lstElements.MouseUp
        ' Get the item someone released the mouse over.
        Dim new_Item As Integer
        new_Item = lstElements.IndexFromPoint(e.X, e.Y)

        ' Releasing over the pressed item selects it explicitly.
        If new_Item = IndexToMove Then
            lstElements.SelectedIndex = new_Item
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Despite its name this handles DragOver, setting the Move effect on every drag movement so
    ''' the list accepts the drop.
    ''' </summary>
    Public Sub chkMainAppFunction_DragEnter(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.DragEventArgs) _
    Handles lstElements.DragOver
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>
    ''' Skips empty lists and a cleared selection, since UpdatePropertyGrid needs a name that
    ''' FindDynamicControl can resolve.
    ''' </summary>
    Private Sub lstElements_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstElements.SelectedIndexChanged
        If lstElements.Items.Count = 0 Then Exit Sub
        If IsNothing(lstElements.SelectedItem) Then Exit Sub

        UpdatePropertyGrid(lstElements.SelectedItem.ToString)
    End Sub

    Private Sub frmCreateForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ApplyRTL()

        ' Entries are grouped by category and sorted alphabetically within it, so the order in
        ' which UpdatePropertyGrid adds them does not matter.
        CType(pgEx, PropertyGrid).PropertySort = PropertySort.CategorizedAlphabetical
        pnlFormPanel.Height = iPanelHeight
        pnlFormPanel.Width = iPanelWidth
    End Sub

    Private Sub mnuLabel_Click(sender As Object, e As EventArgs) Handles mnuLabel.Click
        ' The three menu handlers follow the same steps: AddDynamicControl places the control on
        ' the panel and returns its name, the name fetches its DynamicControl so click, move and
        ' resize are hooked, and selecting the new list entry fills the grid through
        ' SelectedIndexChanged.
        Dim strName As String = modDynamicForm.AddDynamicControl(New Label, pnlFormPanel)
        RegisterControlEvents(modDynamicForm.FindDynamicControl(strName).Control)
        lstElements.Items.Add(strName)
        lstElements.SelectedItem = strName
    End Sub

    Private Sub mnuTextBox_Click(sender As Object, e As EventArgs) Handles mnuTextBox.Click

        Dim strName As String = modDynamicForm.AddDynamicControl(New TextBox, pnlFormPanel)
        RegisterControlEvents(modDynamicForm.FindDynamicControl(strName).Control)
        lstElements.Items.Add(strName)
        lstElements.SelectedItem = strName
    End Sub

    Private Sub mnuPictureBox_Click(sender As Object, e As EventArgs) Handles mnuPictureBox.Click
        Dim strName As String = modDynamicForm.AddDynamicControl(New PictureBox, pnlFormPanel)
        RegisterControlEvents(modDynamicForm.FindDynamicControl(strName).Control)
        lstElements.Items.Add(strName)
        lstElements.SelectedItem = strName
    End Sub

    ''' <summary>
    ''' Called after every reload so the controls recreated from saved data get the designer's
    ''' handlers again.
    ''' </summary>
    Private Sub RegisterAllDynamicControlEvents()
        For Each oCtrl As modDynamicForm.DynamicControl In modDynamicForm.g_lstDynCtrls
            RegisterControlEvents(oCtrl.Control)
        Next
    End Sub

    Private Sub RegisterControlEvents(ctrl As Control)
        ' Each RemoveHandler runs before its AddHandler so calling this twice on one control still
        ' leaves one handler per event; removing a handler that is not attached does nothing.
        RemoveHandler ctrl.Click, AddressOf Control_Click
        AddHandler ctrl.Click, AddressOf Control_Click
        RemoveHandler ctrl.Move, AddressOf Update_Control_Properties
        RemoveHandler ctrl.Resize, AddressOf Update_Control_Properties
        AddHandler ctrl.Move, AddressOf Update_Control_Properties
        AddHandler ctrl.Resize, AddressOf Update_Control_Properties

    End Sub

    ''' <summary>
    ''' Clicking a panel control brings it to the front, which moves it to index 0 of
    ''' pnlFormPanel.Controls; ReorderElementsList then rebuilds the list from that order, e.g.
    ''' clicking the last of A, B, C lists it first as C, A, B.
    ''' </summary>
    Private Sub Control_Click(sender As Object, e As EventArgs)
        Application.DoEvents()
        Dim ctrl As Control
        ctrl = sender
        ctrl.BringToFront()
        m_ResizeControl.Update(ctrl)
        ' Selecting the name first fills the grid; the rebuild below then reselects it by name.
        lstElements.SelectedIndex = GetListIndexFromName(lstElements, ctrl.Name)
        ReorderElementsList()
    End Sub

    ''' <summary>
    ''' Runs on every Move and Resize of a panel control, so dragging or sizing it keeps the Top,
    ''' Left, Width and Height entries of its hashtable equal to its actual bounds and redraws the
    ''' grid for that control.
    ''' </summary>
    Private Sub Update_Control_Properties(sender As Object, e As EventArgs)
        Dim ctrl As Control
        ctrl = sender

        Dim oCtrl As DynamicControl = FindDynamicControl(ctrl.Name.ToString)
        oCtrl.Properties("Top") = ctrl.Location.Y
        oCtrl.Properties("Left") = ctrl.Location.X
        oCtrl.Properties("Width") = ctrl.Size.Width
        oCtrl.Properties("Height") = ctrl.Size.Height

        UpdatePropertyGrid(ctrl.Name)
    End Sub

#Region " Update PG"
    ''' <summary>
    ''' Clears pgEx and adds one entry per Properties key, choosing category, description and
    ''' drop-down choices by key; keys not named in the Select Case get no entry at all.
    ''' </summary>
    Private Sub UpdatePropertyGrid(sName As String)

        Dim oCtrl As DynamicControl = FindDynamicControl(sName)
        lblProperties.Text = "Properties: " & oCtrl.Control.Name
        pgEx.Item.Clear()

        For Each sKey As String In (oCtrl.Properties.Keys)
            ' Set when no entry is added (Case Else) or its value is already assigned inside the
            ' case, so the shared assignment after the Select never writes text onto an item added
            ' for an earlier key.
            Dim bSkipDefaultEntry As Boolean = False
            Select Case sKey
                Case "Image"
                    bSkipDefaultEntry = True
                    ' The Image entry starts empty and is typed as System.Drawing.Image; the
                    ' stored Base64 text is not loaded into it.
                    pgEx.Item.Add(sKey, Nothing, False, "Control Details", "Image Value", True)
                    pgEx.Item(pgEx.Item.Count - 1).DefaultValue = Nothing
                    pgEx.Item(pgEx.Item.Count - 1).DefaultType = GetType(System.Drawing.Image)
                Case "Parent", "ControlType"
                    pgEx.Item.Add(sKey, "", True, "Base Control Info", sKey, True)
                Case "Name"
                    pgEx.Item.Add(sKey, "", False, "Base Control Info", sKey, True)
                Case "FontStyle"
                    pgEx.Item.Add(sKey, "", False, "Font", "Font Style", True)
                    pgEx.Item(pgEx.Item.Count - 1).Choices = New PropertyGridEx.CustomChoices(FontStyles, True)
                Case "FontName"
                    pgEx.Item.Add(sKey, "", False, "Font", sKey, True)
                    pgEx.Item(pgEx.Item.Count - 1).Choices = New PropertyGridEx.CustomChoices(FontNames, True)
                Case "FontSize"
                    pgEx.Item.Add(sKey, "", False, "Font Size", sKey, True)
                Case "Top", "Left", "Width", "Height"
                    pgEx.Item.Add(sKey, "", False, "Position", sKey, True)
                Case "SizeMode"
                    pgEx.Item.Add(sKey, "", False, "Control Details", sKey, True)
                    pgEx.Item(pgEx.Item.Count - 1).Choices = New PropertyGridEx.CustomChoices(SizeModes, True)
                Case "TextAlign"
                    pgEx.Item.Add(sKey, "", False, "Control Details", "Text Alignment", True)
                    pgEx.Item(pgEx.Item.Count - 1).Choices = New PropertyGridEx.CustomChoices(TextAligns, True)
                Case "Multiline"
                    pgEx.Item.Add(sKey, "", False, "Control Details", "Indicates if a TextBox is multiline", True)
                    pgEx.Item(pgEx.Item.Count - 1).Choices = New PropertyGridEx.CustomChoices(Booleans, True)
                Case "BackColor", "ForeColor"
                    pgEx.Item.Add(sKey, New Color, False, "Control Details", sKey, True)
                    bSkipDefaultEntry = True
                    ' Colors are stored as OLE color text in &HBBGGRR form; CInt reads the &H
                    ' prefix as hex and FromOle turns it back into a Color, e.g. "&H0000FF" gives
                    ' 255, which is red.
                    pgEx.Item(pgEx.Item.Count - 1).Value = ColorTranslator.FromOle(CInt(oCtrl.Properties(sKey).ToString))
                Case "Picture", "Text"
                    pgEx.Item.Add(sKey, "", False, "Control Details", sKey, True)
                Case "SQLStatement", "ReplaceValue", "DataField"
                    pgEx.Item.Add(sKey, "", False, "Database Related", sKey, True)
                Case Else
                    bSkipDefaultEntry = True
            End Select

            If Not bSkipDefaultEntry Then
                ' Remaining keys show their stored value as text.
                pgEx.Item(pgEx.Item.Count - 1).Value = oCtrl.Properties(sKey).ToString
            End If
        Next

        pgEx.ShowCustomProperties = True
        pgEx.Refresh()
    End Sub
#End Region
    ''' <summary>
    ''' Stores the edited grid value in the selected control's hashtable under the item's label, so
    ''' labels must equal the Properties keys, then applies it to the control or, for a rename,
    ''' rebuilds the control.
    ''' </summary>
    Private Sub pgEx_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles pgEx.PropertyValueChanged
        If lstElements.Items.Count <= 0 Or IsNothing(lstElements.SelectedItem) Then Exit Sub

        Dim sName As String = lstElements.SelectedItem.ToString
        Dim sPropertyName As String = e.ChangedItem.Label
        Dim sValue As String = ""

        If sName.Trim = "" Then Exit Sub

        Dim oCtrl As modDynamicForm.DynamicControl = modDynamicForm.FindDynamicControl(sName)

        If sPropertyName = "Image" Then
            Dim img As Image = CType(e.ChangedItem.Value, Image)
            If img IsNot Nothing Then
                Dim ms As MemoryStream = New MemoryStream()
                ' Images are kept as Base64 JPEG text; a cleared image is kept as empty text.
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                sValue = Convert.ToBase64String(ms.ToArray())
            End If

            oCtrl.Properties(sPropertyName) = sValue

        ElseIf sPropertyName = "ForeColor" Or sPropertyName = "BackColor" Then
            Dim colColor As Color = CType(e.ChangedItem.Value, Color)

            ' Written in blue, green, red order to match the OLE form UpdatePropertyGrid reads
            ' back, e.g. R=255, G=128, B=0 becomes "&H0080FF".
            sValue = "&H" & colColor.B.ToString("X2") & colColor.G.ToString("X2") & colColor.R.ToString("X2")

            oCtrl.Properties(sPropertyName) = sValue
        Else
            ' Other values are converted to text before being stored.
            sValue = e.ChangedItem.Value

            oCtrl.Properties(sPropertyName) = sValue
        End If

        'During a control name property change, we have to physically recreate the control in the new form   FUN!!!!
        If sPropertyName = "Name" Then
            Dim oNewCtrl As modDynamicForm.DynamicControl
            ' The clone is taken while the hashtable still holds every value, with Name already
            ' set to the new value, so the new control gets all properties before the old table is
            ' cleared.
            oNewCtrl = modDynamicForm.CreateDynamicControlFromHashTable(CType(oCtrl.Properties.Clone, Hashtable))
            RegisterControlEvents(oNewCtrl.Control)
            oNewCtrl.Control.Parent = pnlFormPanel
            modDynamicForm.g_lstDynCtrls.Add(oNewCtrl)

            ' The old control is removed by its old name, sName; its list entry is replaced by
            ' appending the new name, so a renamed control moves to the end of the list.
            oCtrl.Properties.Clear()
            oCtrl.Control.Dispose()
            modDynamicForm.RemoveDynamicControl(sName)

            lstElements.Items.Remove(sName)
            lstElements.Items.Add(sValue)
            ' Selecting the new name refills the grid from the new DynamicControl through
            ' SelectedIndexChanged.
            lstElements.SelectedItem = sValue
        Else
            ' For any other property the updated hashtable is pushed back onto the existing
            ' control.
            modDynamicForm.UpdateDynamicControlFromHash(oCtrl)
        End If
    End Sub

    ''' <summary>
    ''' Round-trips the whole panel through saved text: SaveFormData records it in list order and
    ''' LoadAllFormData rebuilds it, then the previous selection is restored by name.
    ''' </summary>
    Public Sub RefreshForm()
        Dim strCurrentSelected As String
        strCurrentSelected = lstElements.SelectedItem

        Dim sLayout As String = ""
        SaveFormData(sLayout)
        LoadAllFormData(sLayout)

        ' With no selection strCurrentSelected is Nothing, which VB compares equal to an empty
        ' string, so no reselection is tried.
        If Not strCurrentSelected = "" Then
            For i As Integer = 0 To lstElements.Items.Count - 1
                If lstElements.Items(i).ToString = strCurrentSelected Then
                    lstElements.SetSelected(i, True)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Joins the list names with commas and trims the trailing one, e.g. lbl1 and txt1 give
    ''' "lbl1,txt1" and an empty list gives an empty string; sFormData is passed on by reference,
    ''' and RefreshForm reads the layout from it afterwards.
    ''' </summary>
    Public Function SaveFormData(ByRef sFormData As String)
        Dim sOrderedList As String = ""
        For i As Integer = 0 To lstElements.Items.Count - 1
            sOrderedList &= lstElements.Items(i) & ","
        Next
        sOrderedList = sOrderedList.TrimEnd(",")

        Return modDynamicForm.SaveDynamicFormData(sOrderedList, sFormData)
    End Function

    ''' <summary>
    ''' Loads the layout onto the panel named by pnlFormPanel.Name, reattaches the designer's
    ''' handlers and relists the names in the order of g_lstDynCtrls.
    ''' </summary>
    Public Sub LoadAllFormData(sFileData As String)
        LoadDynamicFormData(sFileData, Me, pnlFormPanel.Name, Nothing)
        RegisterAllDynamicControlEvents()
        lstElements.Items.Clear()

        For Each ctrl As modDynamicForm.DynamicControl In modDynamicForm.g_lstDynCtrls
            lstElements.Items.Add(ctrl.Properties("Name"))
        Next


    End Sub

    Private Sub mnuRemoveHighlightedControl_Click(sender As Object, e As EventArgs) Handles mnuRemoveHighlightedControl.Click
        If IsNothing(lstElements.SelectedItem) Then
            MsgBox("No Items Selected", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If lstElements.Items.Count > 0 Then
            If MsgBox(GetLocalizedResource("frmCreateForm_357_Do_you_really_want_to_delete_this_item"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The hashtable is cleared and the control disposed before the entry leaves
                ' g_lstDynCtrls, and the list item is removed last because SelectedItem names the
                ' entry to remove.
                Dim oCtrl As modDynamicForm.DynamicControl = modDynamicForm.FindDynamicControl(lstElements.SelectedItem)
                oCtrl.Properties.Clear()
                oCtrl.Control.Dispose()
                modDynamicForm.RemoveDynamicControl(lstElements.SelectedItem)
                lstElements.Items.RemoveAt(lstElements.SelectedIndex)
            Else
                Exit Sub
            End If
        Else
            MsgBox(GetLocalizedResource("frmCreateForm_366_No_Items_to_Delete"), MsgBoxStyle.Critical)
            Exit Sub
        End If
    End Sub

    Private Sub CloseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloseToolStripMenuItem.Click
        Me.Close()
    End Sub
End Class
