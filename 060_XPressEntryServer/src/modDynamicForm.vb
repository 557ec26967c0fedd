' Builds WinForms TextBox, Label and PictureBox controls at run time from a line-based text
' format, keeps them in the shared list g_lstDynCtrls, and writes them back to that format. Each
' control definition is one line of {key:value,...} pairs. LoadDynamicFormData parses each line
' into a Hashtable, CreateDynamicControlFromHashTable picks a per-type builder from ControlType,
' and the control is then parented into a container found by name under the form.
' FillControlsWithCorrectData then fills text or images from a DataRow or a query. The Hashtable
' stays attached as the control's Properties and feeds SaveDynamicFormData and
' UpdateDynamicControlFromHash, so keys a builder removes for its type are also gone from saved
' output.
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Module modDynamicForm
    ''' <summary>
    ''' Each entry pairs a live control with its property Hashtable. Loading clears the list,
    ''' loading and AddDynamicControl append to it, and lookups by name walk it in order.
    ''' </summary>
    Public g_lstDynCtrls As New List(Of DynamicControl) 'Collection to store our DynamicControl structure instances

    ''' <summary>
    ''' Full key set for a control created by AddDynamicControl; CreateHashTableFromKeys seeds each
    ''' key with an empty string before the defaults are set.
    ''' </summary>
    Private m_asProperties() As String = {"Name", "ControlType", "Parent", "Top", "Left", "Height", "Width", "FontName", "FontSize", "FontStyle", "BackColor", "ForeColor", "Text", "TextAlign", "Multiline", "Picture", "SizeMode", "Image", "DataField", "SQLStatement", "ReplaceToken"}

    ''' <summary>
    ''' These lists match the strings the builders compare against. ControlType picks the builder,
    ''' SizeMode "Normal" gives normal mode and anything else stretches, TextAlign and FontStyle
    ''' values outside the lists keep the control default, and Multiline must convert to Boolean.
    ''' </summary>
    Public ControlTypes() As String = {"TextBox", "Label", "PictureBox"}
    Public SizeModes() As String = {"Normal", "Stretch"}
    Public TextAligns() As String = {"Left", "Center", "Right"}
    Public Booleans() As String = {"True", "False"}
    Public FontStyles() As String = {"Normal", "Bold", "Italic"}
    Public FontNames() As String = {"Arial", "Tahoma"}

    ''' <summary>
    ''' Linear search by control name; returns the first match, or Nothing when no entry has that
    ''' name.
    ''' </summary>
    Friend Function FindDynamicControl(ByVal sName As String) As DynamicControl
        Dim dyn As DynamicControl

        For Each dyn In g_lstDynCtrls
            If dyn.Control.Name = sName Then Return dyn
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans the whole list, so the last entry with the name is the one removed. Only the list
    ''' entry goes; the control stays wherever it is parented. An unknown name changes nothing.
    ''' </summary>
    Friend Sub RemoveDynamicControl(ByVal sControlName As String)
        Dim iIdx As Integer = -1
        For i As Integer = 0 To g_lstDynCtrls.Count - 1
            If g_lstDynCtrls.Item(i).Control.Name = sControlName Then
                iIdx = i
            End If
        Next
        If iIdx >= 0 Then
            g_lstDynCtrls.RemoveAt(iIdx)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only for blank input. Otherwise parse or build errors propagate to the caller,
    ''' and True means every line became a control.
    ''' </summary>
    Public Function LoadDynamicFormData(ByVal sFileData As String, ByVal frmParent As Form, Optional ByVal sOverrideParentControl As String = "", Optional ByVal drData As DataRow = Nothing) As Boolean  'Loads and assigns dynamic form control definitions
        Dim aSplit1() As String
        Dim aChars() As Char = {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Cr}
        Dim aSplit0() As String
        Dim sKey As String

        ' Rejecting blank input here leaves the current list untouched.
        If sFileData.Trim() = "" Then Return False
        ' The list is emptied before parsing, so earlier controls are dropped from it even if a
        ' later line fails.
        g_lstDynCtrls.Clear() 'clear the data store
        ' Each CrLf-separated line is one control. A line may contain only key:value fields; a
        ' field without a colon, such as one from an empty line, fails at aSplit1(1).
        aSplit0 = Split(sFileData, ControlChars.CrLf) 'first part is to split each control definition

        Dim ctlParent As Control = Nothing
        Dim bRemoved As Boolean = False
        For Each sLine As String In aSplit0
            Dim ht As New Hashtable() 'create the hash table to store the control Key/Values
            Dim dynCtrl As DynamicControl

            ' Braces are removed anywhere in the line, not only at its ends. Commas and colons
            ' inside values were written as %44 and %58 by SaveDynamicFormData and are restored
            ' after splitting, so Text:a%44b becomes a,b.
            For Each sField As String In Split(sLine.Replace("{", "").Replace("}", ""), ",") 'second part is to split each of the name value pairs
                aSplit1 = Split(sField, ":")
                ' Hashtable.Add throws if a key repeats within one line.
                ht.Add(aSplit1(0), aSplit1(1).Replace("%58", ":").Replace("%44", ",")) 'create the name value pair
            Next
            dynCtrl = CreateDynamicControlFromHashTable(ht) 'create the dynamic control
            ' Every line must include Parent even when an override is passed, because ToString on
            ' a missing key fails.
            sKey = ht("Parent").ToString
            If sOverrideParentControl <> "" Then sKey = sOverrideParentControl
            ' GetControlByName returns DBNull.Value when nothing matches; TryCast turns that into
            ' Nothing, and the new control is left without a parent.
            ctlParent = TryCast(GetControlByName(frmParent, sKey), Control) 'assign the parent
            ' Only the first parent that is found gets cleared, so controls added from earlier
            ' lines survive when later lines share that parent. A second, different parent keeps
            ' its existing children.
            If Not ctlParent Is Nothing And Not bRemoved Then 'remove any existing child linked controls
                ctlParent.Controls.Clear()
                bRemoved = True
            End If
            dynCtrl.Control.Parent = ctlParent
            g_lstDynCtrls.Add(dynCtrl) ' and finally add the dynamic control to the store
        Next
        ' Runs once after all controls exist; with no DataRow it does nothing.
        FillControlsWithCorrectData(drData)
        Return True
    End Function

    Public Sub FillControlsWithCorrectData(dr As DataRow)
        Dim sField As String
        Dim sSQL As String
        If Not dr Is Nothing Then
            For Each dc As DynamicControl In g_lstDynCtrls
                sField = dc.Properties("DataField")
                sSQL = dc.Properties("SQLStatement")
                Select Case dc.Properties("ControlType").ToString
                    Case "TextBox", "Label"
                        ' Any failure while filling a text control is swallowed, and its text
                        ' stays as built.
                        Try
                            If sField <> "" Then
                                Dim sRepText As String = ""
                                For i As Integer = 0 To sField.Length - 1
                                    Dim x = InStr(i, sField, "[")
                                Next
                                dc.Control.Text = sRepText
                            Else
                                ' The row's id is appended as a WHERE clause, so SELECT col FROM t
                                ' with id 7 becomes SELECT col FROM t WHERE id=7. The first column
                                ' of the first returned row becomes the text.
                                If sSQL <> "" Then
                                    sSQL &= " WHERE id=" & dr("id")

                                    Dim rows = GetDataRowsBySQL(sSQL, Nothing, Nothing, "", -1)

                                    If rows IsNot Nothing AndAlso rows.Count > 0 Then
                                        Dim dtrData As DataRow = rows(0)
                                        dc.Control.Text = dtrData(0)
                                    End If

                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Case "PictureBox"
                        Dim ctrl As PictureBox = CType(dc.Control, PictureBox)
                        Dim img As Image = Nothing
                        ' The previous image is disposed before any load, so a box whose new image
                        ' cannot be loaded ends up blank.
                        If ctrl.Image IsNot Nothing Then
                            ctrl.Image.Dispose()
                            ctrl.Image = Nothing
                        End If
                        If sField <> "" Then

                            ' The column named by DataField holds a path relative to the
                            ' application folder. DBNull or a missing file leaves img as Nothing.
                            Dim x As Object = dr(sField)

                            If x IsNot DBNull.Value Then
                                If IO.File.Exists(GetAppPath() & x.ToString) Then
                                    img = New Bitmap(GetAppPath() & x.ToString)
                                End If
                            End If
                        Else
                            If sSQL <> "" Then

                            End If
                        End If

                        Dim pb As Rectangle = ctrl.Bounds

                        ' Normal mode passes the image and the control's bounds to
                        ' setImageIntoPicRect. Any other mode assigns the bitmap directly, and
                        ' only when one was loaded.
                        If dc.Properties("SizeMode").ToString = "Normal" Then
                            Ralvaria.Forms.modImageProcessing.setImageIntoPicRect(img, ctrl, pb)
                        Else
                            If img IsNot Nothing Then
                                ctrl.Image = img
                            End If
                        End If
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends to whatever sFileData already holds. Returns False only when no dynamic controls
    ''' exist, and True otherwise even if no name matched.
    ''' </summary>
    Public Function SaveDynamicFormData(ByVal sControlNames As String, ByRef sFileData As String) As Boolean     'takes a list of Control names as a delimited string, loops through each and saves the appropriate properties to the supplied string
        Dim aSplit() As String
        Dim aChr() As Char = {","c, " "c, ControlChars.Cr, ControlChars.Cr, ControlChars.Lf}
        Dim Idx As Integer = 0

        If g_lstDynCtrls.Count < 1 Then Return False

        ' Names are comma-separated. Empty entries and names with no dynamic control are skipped,
        ' and a name listed twice is written twice.
        aSplit = sControlNames.Split(","c) ' ascertain the passed in control names
        While Idx <= aSplit.Length - 1
            If aSplit(Idx) <> "" AndAlso FindDynamicControl(aSplit(Idx)) IsNot Nothing Then
                Dim ctrl = FindDynamicControl(aSplit(Idx)) 'find the dynamic control instance
                sFileData = sFileData + "{"
                ' Key order follows Hashtable enumeration, not m_asProperties; loading does not
                ' depend on order. Colons and commas in values are escaped so they survive the
                ' split on load.
                For Each sKey As String In ctrl.Properties.Keys 'loop through all the properties and store them in the data string
                    sFileData = sFileData + sKey & ":" & ctrl.Properties(sKey).ToString.Replace(":", "%58").Replace(",", "%44") & ","
                Next
                ' Trim drops the comma after the last pair before the brace closes, so
                ' {Name:Label0,Text:a%44b, becomes {Name:Label0,Text:a%44b}.
                sFileData = sFileData.Trim(aChr) + "}" + vbCrLf
            End If
            Idx = Idx + 1
        End While
        ' Drops the CrLf after the last block, so lines are separated but not terminated.
        sFileData = sFileData.Trim(aChr)

        Return True
    End Function

    ''' <summary>
    ''' The same Hashtable becomes Properties, so keys removed by the builders are gone from it
    ''' afterwards. ControlType must be present and name one of the three types, otherwise an
    ''' exception is thrown.
    ''' </summary>
    Public Function CreateDynamicControlFromHashTable(ByVal ht As Hashtable) As DynamicControl   'accepts a Hashtable and returns a DynamicControl structure instance

        Dim dynCtrl As New DynamicControl()

        Select Case ht("ControlType").ToString
            Case "TextBox" : dynCtrl.Control = CreateTextBoxFromHash(ht)
            Case "PictureBox" : dynCtrl.Control = CreatePictureBoxFromHash(ht)
            Case "Label" : dynCtrl.Control = CreateLabelFromHash(ht)
            Case Else
                Throw New ApplicationException("Invalid Control")
        End Select
        dynCtrl.Properties = ht
        Return dynCtrl
    End Function

    ''' <summary>
    ''' Values arrive as strings and rely on implicit conversion. Top, Left, Height, Width and
    ''' FontSize must be numeric, and Multiline must read True or False.
    ''' </summary>
    Public Function CreateTextBoxFromHash(ByVal ht As Hashtable) As TextBox     'takes a Hashtable and returns a new TextBox control
        Dim txt As New TextBox
        With txt
            .Name = ht("Name")
            txt.Text = ht("Text")
            If ht("TextAlign") = "Center" Then
                .TextAlign = HorizontalAlignment.Center
            ElseIf ht("TextAlign") = "Left" Then
                .TextAlign = HorizontalAlignment.Left
            ElseIf ht("TextAlign") = "Right" Then
                .TextAlign = HorizontalAlignment.Right
            End If
            .Multiline = ht("Multiline")
            Dim fnt1 As FontStyle = FontStyle.Regular
            If ht("FontStyle") = "Bold" Then
                fnt1 = FontStyle.Bold
            ElseIf ht("FontStyle") = "Italic" Then
                fnt1 = FontStyle.Italic
            End If
            Dim sz1 = ht("FontSize").ToString()
            Dim fnt = New Font(ht("FontName").ToString(), CSng(sz1), fnt1)

            .Font = fnt
            .Top = ht("Top")
            .Left = ht("Left")
            .Height = ht("Height")
            .Width = ht("Width")
            ' Picture-box keys are dropped from the shared Hashtable so they are not saved for a
            ' text box.
            RemoveUnsupportedEntry(ht, "Image")
            RemoveUnsupportedEntry(ht, "Picture")
            RemoveUnsupportedEntry(ht, "SizeMode")
            ' Colors are OLE values in BGR order, so &H0000FF is red and &HFFFFFF is white. Here
            ' only decimal or &H forms convert; a leading # is not rewritten.
            .BackColor = ColorTranslator.FromOle(CInt(ht("BackColor")))
            .ForeColor = ColorTranslator.FromOle(CInt(ht("ForeColor")))
            .Visible = True
        End With
        Return txt
    End Function

    ''' <summary>
    ''' Text and font keys are removed from the shared Hashtable. An embedded base64 Image is tried
    ''' first, and a Picture file path, when set, replaces it.
    ''' </summary>
    Public Function CreatePictureBoxFromHash(ByVal ht As Hashtable) As PictureBox   'takes a Hashtable and returns a new PictureBox control
        Dim pic As New PictureBox
        With pic
            .Name = ht("Name")
            RemoveUnsupportedEntry(ht, "Text")
            RemoveUnsupportedEntry(ht, "TextAlign")
            RemoveUnsupportedEntry(ht, "Multiline")
            RemoveUnsupportedEntry(ht, "FontName")
            RemoveUnsupportedEntry(ht, "FontSize")
            RemoveUnsupportedEntry(ht, "FontStyle")

            Dim sImageBase64 As String = ""
            Dim imgTemp As Image = Nothing
            Dim ms As IO.MemoryStream = Nothing

            Try
                sImageBase64 = ht("Image")
                If sImageBase64 IsNot Nothing AndAlso sImageBase64.Length > 0 Then
                    ' Decode errors are ignored and leave the box without an image.
                    Dim bytes As Byte() = Convert.FromBase64String(sImageBase64)
                    ms = New IO.MemoryStream(bytes)
                    Using bmpStream As New Bitmap(ms)
                        ' Copying into a second Bitmap detaches the image from the MemoryStream,
                        ' which GDI+ would otherwise need kept open. This lets the stream be
                        ' disposed in Finally.
                        imgTemp = New Bitmap(bmpStream)
                    End Using
                End If
            Catch ex As Exception

            Finally
                If ms IsNot Nothing Then
                    ms.Dispose()
                End If
            End Try
            If imgTemp IsNot Nothing Then
                .Image = imgTemp
            End If

            .Top = ht("Top")
            .Left = ht("Left")
            .Height = ht("Height")
            .Width = ht("Width")

            Dim sBackColor As String = ht("BackColor")
            ' A # value is rewritten to VB hex: #0000FF becomes &H0000FF = 255, which FromOle
            ' reads as red because OLE colors store red in the low byte.
            sBackColor = sBackColor.Replace("#", "&H")

            .BackColor = ColorTranslator.FromOle(CInt(sBackColor))
            RemoveUnsupportedEntry(ht, "ForeColor")
            ' Picture must exist as a key. A non-blank value is opened as a file and replaces any
            ' image decoded from Image.
            If ht("Picture").ToString.Trim <> "" Then
                If .Image Is Nothing = False Then
                    .Image.Dispose()
                    .Image = Nothing
                End If
                Dim img As Image = New Bitmap(ht("Picture").ToString())
                .Image = img
            End If

            ' Only the exact string Normal gives normal mode; any other value, including a missing
            ' key, stretches.
            If ht("SizeMode") = "Normal" Then
                .SizeMode = PictureBoxSizeMode.Normal
            Else
                .SizeMode = PictureBoxSizeMode.StretchImage
            End If

            .Visible = True

        End With
        Return pic
    End Function

    ''' <summary>
    ''' TextAlign maps to the top row of ContentAlignment; an unknown value keeps the label default.
    ''' </summary>
    Public Function CreateLabelFromHash(ByVal ht As Hashtable) As Label         'takes a Hastable and returns a new Label control
        Dim lbl As New Label
        With lbl
            .Name = ht("Name")
            .Text = ht("Text")
            If ht("TextAlign") = "Center" Then
                .TextAlign = ContentAlignment.TopCenter
            ElseIf ht("TextAlign") = "Left" Then
                .TextAlign = ContentAlignment.TopLeft
            ElseIf ht("TextAlign") = "Right" Then
                .TextAlign = ContentAlignment.TopRight
            End If

            RemoveUnsupportedEntry(ht, "Multiline")

            Dim fnt1 As FontStyle = FontStyle.Regular
            If ht("FontStyle") = "Bold" Then
                fnt1 = FontStyle.Bold
            ElseIf ht("FontStyle") = "Italic" Then
                fnt1 = FontStyle.Italic
            End If
            Dim sz1 = ht("FontSize").ToString
            Dim fnt As New Font(ht("FontName").ToString, CSng(sz1), CType(fnt1, System.Drawing.FontStyle))

            .Font = fnt
            .Top = ht("Top")
            .Left = ht("Left")
            .Height = ht("Height")
            .Width = ht("Width")

            ' Both label colors accept # or &H hex and are read as BGR OLE values.
            Dim sBackColor As String = ht("BackColor")
            sBackColor = sBackColor.Replace("#", "&H")

            .BackColor = ColorTranslator.FromOle(CInt(sBackColor))

            Dim sForeColor As String = ht("ForeColor")
            sForeColor = sForeColor.Replace("#", "&H")

            .ForeColor = ColorTranslator.FromOle(CInt(sForeColor))
            RemoveUnsupportedEntry(ht, "Image")
            RemoveUnsupportedEntry(ht, "Picture")
            RemoveUnsupportedEntry(ht, "SizeMode")
            .Visible = True
        End With
        Return lbl
    End Function

    ''' <summary>
    ''' Reapplies an entry's Properties to its existing control, for example after the values were
    ''' edited. ControlType selects the type-specific part, then name, bounds and back color are set
    ''' for every type. An unknown ControlType goes straight to the common part.
    ''' </summary>
    Public Sub UpdateDynamicControlFromHash(ByRef dc As DynamicControl)         'takes a DynamicControl structure and updates the Control proeprties, according to the DynamicControl Properties
        If dc.Properties("ControlType") = "TextBox" Then
            With CType(dc.Control, TextBox)
                .Text = CType(dc.Properties("Text"), String)
                ' The text box ForeColor must already be decimal or &H hex; the # form is
                ' converted only in the label branch and for BackColor.
                .ForeColor = ColorTranslator.FromOle(CInt(dc.Properties("ForeColor")))

                Dim fnt1 As FontStyle = FontStyle.Regular
                If dc.Properties("FontStyle") = "Bold" Then
                    fnt1 = FontStyle.Bold
                ElseIf dc.Properties("FontStyle") = "Italic" Then
                    fnt1 = FontStyle.Italic
                End If
                .Font = New Font(dc.Properties("FontName").ToString(), CSng(dc.Properties("FontSize").ToString), fnt1)

                .Multiline = dc.Properties("Multiline")
                ' Removing keys again keeps Properties limited to what a text box uses, so the
                ' next save omits them.
                RemoveUnsupportedEntry(dc.Properties, "Image")
                RemoveUnsupportedEntry(dc.Properties, "Picture")
                RemoveUnsupportedEntry(dc.Properties, "SizeMode")
                If dc.Properties("TextAlign") = "Center" Then
                    .TextAlign = HorizontalAlignment.Center
                ElseIf dc.Properties("TextAlign") = "Left" Then
                    .TextAlign = HorizontalAlignment.Left
                ElseIf dc.Properties("TextAlign") = "Right" Then
                    .TextAlign = HorizontalAlignment.Right
                End If
            End With
        ElseIf dc.Properties("ControlType") = "Label" Then
            With CType(dc.Control, Label)
                .Text = CType(dc.Properties("Text"), String)
                Dim fnt1 As FontStyle = FontStyle.Regular
                If dc.Properties("FontStyle") = "Bold" Then
                    fnt1 = FontStyle.Bold
                ElseIf dc.Properties("FontStyle") = "Italic" Then
                    fnt1 = FontStyle.Italic
                End If
                .ForeColor = ColorTranslator.FromOle(CInt(dc.Properties("ForeColor").ToString.Replace("#", "&H")))
                .Font = New Font(dc.Properties("FontName").ToString(), CSng(dc.Properties("FontSize").ToString), fnt1)
                RemoveUnsupportedEntry(dc.Properties, "Multiline")
                RemoveUnsupportedEntry(dc.Properties, "Image")
                RemoveUnsupportedEntry(dc.Properties, "Picture")
                RemoveUnsupportedEntry(dc.Properties, "SizeMode")
                If dc.Properties("TextAlign") = "Center" Then
                    .TextAlign = ContentAlignment.TopCenter
                ElseIf dc.Properties("TextAlign") = "Left" Then
                    .TextAlign = ContentAlignment.TopLeft
                ElseIf dc.Properties("TextAlign") = "Right" Then
                    .TextAlign = ContentAlignment.TopRight
                End If
            End With
        ElseIf dc.Properties("ControlType") = "PictureBox" Then
            With CType(dc.Control, PictureBox)


                RemoveUnsupportedEntry(dc.Properties, "TextAlign")
                RemoveUnsupportedEntry(dc.Properties, "Multiline")
                RemoveUnsupportedEntry(dc.Properties, "FontName")
                RemoveUnsupportedEntry(dc.Properties, "FontSize")
                RemoveUnsupportedEntry(dc.Properties, "FontStyle")
                RemoveUnsupportedEntry(dc.Properties, "ForeColor")

                ' Image must be a key here, and it takes priority over Picture. A string that is
                ' not valid base64 keeps the current image, because the old one is disposed only
                ' after decoding succeeds.
                If dc.Properties("Image").ToString.Trim <> "" Then
                    Try
                        Dim bytes As Byte() = Convert.FromBase64String(dc.Properties("Image"))
                        Dim ms As New IO.MemoryStream(bytes)
                        If .Image Is Nothing = False Then
                            .Image.Dispose()
                            .Image = Nothing
                        End If
                        Dim img As Image = New Bitmap(ms)
                        .Image = img
                    Catch ex As Exception
                        'don't do anything
                    End Try
                ElseIf dc.Properties("Picture").ToString.Trim <> "" Then
                    If .Image Is Nothing = False Then
                        .Image.Dispose()
                        .Image = Nothing
                    End If
                    Dim img As Image = New Bitmap(dc.Properties("Picture").ToString())
                    .Image = img
                End If

                If dc.Properties("SizeMode") = "Normal" Then
                    .SizeMode = PictureBoxSizeMode.Normal
                Else
                    .SizeMode = PictureBoxSizeMode.StretchImage
                End If

            End With
        End If

        ' Name is reassigned from Properties, so renaming there renames the control that
        ' FindDynamicControl matches on.
        With dc.Control
            .Name = dc.Properties("Name")
            .Height = dc.Properties("Height")
            .Width = dc.Properties("Width")
            .Top = dc.Properties("Top")
            .Left = dc.Properties("Left")
            .BackColor = ColorTranslator.FromOle(CInt(dc.Properties("BackColor").ToString.Replace("#", "&H")))
            ' Update forces an immediate repaint of invalidated areas before the control is shown.
            .Update()
            .Visible = True
        End With

    End Sub

    ''' <summary>
    ''' Accepts a Nothing table and absent keys, so callers can remove keys without checking first.
    ''' </summary>
    Private Sub RemoveUnsupportedEntry(ByVal ht As Hashtable, ByVal sKey As String)
        If Not IsNothing(ht) Then
            If ht.ContainsKey(sKey) Then
                ht.Remove(sKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the runtime type of ctrl is used. A fresh control of that type is built from defaults
    ''' and parented to ctlParent, and its generated name is returned.
    ''' </summary>
    Public Function AddDynamicControl(ByVal ctrl As Control, ByVal ctlParent As Control) As String 'creates a new dynamic control from the passed in control type
        ' Static keeps the counter across calls and across all types, and it grows only on a name
        ' clash. With Label0 present the next label is Label1, and a TextBox added after that is
        ' TextBox1.
        Static iNo As Integer = 0
        Dim dynCtrl As New DynamicControl
        Dim ht As Hashtable = CreateHashTableFromKeys(m_asProperties)
        Dim sCtrlType As String
        Dim sName As String
        Dim sDirtyCtrlType As String = ctrl.GetType.ToString()
        Dim asType() As String = Split(sDirtyCtrlType, ".")
        Dim existingCtrl As DynamicControl

        ' Takes the last segment of the full type name, so System.Windows.Forms.Label gives Label.
        ' A type outside the three supported ones makes CreateDynamicControlFromHashTable throw.
        sCtrlType = asType(asType.Length - 1)
        sName = sCtrlType & iNo.ToString
        existingCtrl = FindDynamicControl(sName)
        While (existingCtrl IsNot Nothing)
            iNo += 1
            sName = sCtrlType & iNo.ToString
            existingCtrl = FindDynamicControl(sName)
        End While

        ht.Item("Name") = sName
        ht.Item("ControlType") = sCtrlType
        ht.Item("Text") = sName
        ht.Item("TextAlign") = "Left"
        ' Defaults are stored as strings, and the builders convert FontSize and Multiline to
        ' numbers and Booleans.
        ht.Item("Multiline") = "True"
        ht.Item("FontName") = "Arial"
        ht.Item("FontSize") = "12"
        ht.Item("FontStyle") = "Bold"
        ht.Item("Top") = 50
        ht.Item("Left") = 50
        ht.Item("Height") = 100
        ht.Item("Width") = 100
        ht.Item("Picture") = ""
        ht.Item("SizeMode") = "Stretch"
        ' White background and black text in &H form, which every builder accepts.
        ht.Item("BackColor") = "&HFFFFFF"
        ht.Item("ForeColor") = "&H000000"
        ' Parent records the container name used when saved data is reloaded; the live parent
        ' comes from ctlParent.
        ht.Item("Parent") = "pnlFormPanel"
        ht.Item("DataField") = ""
        ht.Item("SQLStatement") = ""
        ht.Item("ReplaceToken") = ""

        dynCtrl = CreateDynamicControlFromHashTable(ht)
        dynCtrl.Control.Visible = True 		 'always visible!
        dynCtrl.Control.Parent = ctlParent 'assign our parent
        g_lstDynCtrls.Add(dynCtrl) 	 'add new dynamic control to our Object list
        Return sName
    End Function

    ''' <summary>
    ''' Searches depth-first, checking Root itself before its children in order. Returns
    ''' DBNull.Value rather than Nothing when absent, so callers test with IsDBNull or TryCast.
    ''' </summary>
    Public Function GetControlByName(ByVal Root As Control, ByVal Name As String) As Object 'searches the passed in control Root for the Name provided and returns it
        If (Root.Name = Name) Then
            Return Root
        End If

        For Each Child As Control In Root.Controls
            ' A subtree that holds the match is searched twice, once to test and once to return.
            If (Not IsDBNull(GetControlByName(Child, Name))) Then
                Return GetControlByName(Child, Name)
            End If

        Next
        Return DBNull.Value 	 'This will happen if the control is not found in the parent search.

    End Function

    ''' <summary>
    ''' Every key starts as an empty string; a duplicate key in asKeys throws from Hashtable.Add.
    ''' </summary>
    Public Function CreateHashTableFromKeys(ByVal asKeys() As String) As Hashtable 'creates a hashtable off the passed in array of keys, use to instantiate a dynamic control
        Dim HT As New Hashtable
        For Each sKey As String In asKeys
            HT.Add(sKey, "")
        Next
        Return HT
    End Function

    ''' <summary>
    ''' Pairs a live control with the Hashtable it was built from. Properties holds string values
    ''' keyed as in m_asProperties and is what save and update read.
    ''' </summary>
    Public Class DynamicControl
        Public Properties As Hashtable
        Public Control As Control
        Public Sub New()

        End Sub
    End Class
End Module
