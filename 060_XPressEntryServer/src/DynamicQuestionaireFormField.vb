' Edits one questionnaire form field as a user control: its name, prompt, input type, required and
' Bluetooth flags, and a validation rule with one or two values. It is built either blank or from
' a DataRow through Fill, which pushes column values through the properties into the child
' controls. SetupFormValuesAndHandlers loads both combo lists and wires each direct child TextBox,
' ComboBox and CheckBox change to SetDirty, while m_bFillingFields keeps those changes from
' marking the record dirty until a constructor finishes. The two combo handlers show and hide the
' value boxes to suit the chosen type and method. The owner reads the edited state back through
' the properties and SuccessValue, and hears of edits and removal through the two events.
Imports Ralvaria.Utilities

Public Class DynamicQuestionaireFormField
    ' Events Passed back to owner of this control
    Public Event RecordDirty(ByVal bDirty As Boolean)
    ''' <summary>
    ''' Carries m_iRecordID, which is -1 when the field was never loaded from a row.
    ''' </summary>
    Public Event QuestionaireFormRemoved(ByVal iRecordIdDeleted As Integer)

    ''' <summary>
    ''' Values equal the item indexes of m_asValidationMethods, so SelectedIndex is compared to them
    ''' directly.
    ''' </summary>
    Enum FORM_FIELD_VALIDATION_METHOD
        NONE = 0
        EQUALS = 1
        GREATER = 2
        GREATER_OR_EQUAL = 3
        LESSER = 4
        LESSER_OR_EQUAL = 5
        RANGE = 6
    End Enum

    ''' <summary>
    ''' Values equal the item indexes of m_asFieldType; the data type handler treats 2 and 3 as the
    ''' numeric types.
    ''' </summary>
    Public Enum INPUT_FIELD_TYPE
        CHECKBOX = 0
        TEXTBOX = 1
        NUMERIC_INT = 2
        NUMERIC_DOUBLE = 3
        RADIO_BUTTON = 4
        DENYBUTTON = 5
        DISPLAY_TEXT = 6

    End Enum

    ''' <summary>
    ''' Starts True so the selections and values set during setup and Fill do not mark the record
    ''' dirty; each constructor clears it at the end.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Private m_iRecordID As Integer = -1
    Private m_sFieldTypeData As String = Nothing
    Private m_bDirty As Boolean = False

   
    ''' <summary>
    ''' Item order must stay in step with FORM_FIELD_VALIDATION_METHOD, since the selected index is
    ''' read as that enum.
    ''' </summary>
    Private m_asValidationMethods() As String = {"None", "=", ">", ">=", "<", "<=", "Range"}
    Private m_asFieldType() As String = {"Checkbox", "Text", "Number", "Number with Decimals", "Yes/No Radio Button", "Deny Button", "Display Text"}

    Public Sub New()
        InitializeComponent()
        ' Runs with m_bFillingFields still True, so its initial selections leave Dirty False.
        SetupFormValuesAndHandlers()

        m_bFillingFields = False
        ' A new blank field has no stored row, so it is marked dirty at once once the fill guard
        ' is off.
        SetDirty()

    End Sub

    Public Sub New(ByVal dr As DataRow)
        InitializeComponent()

        SetupFormValuesAndHandlers()
        Fill(dr)

        m_bFillingFields = False
        ' A loaded record starts clean; assigning False raises no RecordDirty event.
        Dirty = False
    End Sub

    Public Sub Fill(ByVal dr As DataRow)
        ' Null columns fall back to defaults; an input or validation type of -1 leaves that combo
        ' with no selection.
        m_iRecordID = modGeneral.NullToInteger(dr("id"), -1)
        m_sFieldTypeData = modGeneral.NullToString(dr("field_type_data"), Nothing)
        InputFieldName = modGeneral.NullToString(dr("name"), "")
        Prompt = modGeneral.NullToString(dr("prompt"), "")
        InputFieldType = modGeneral.NullToInteger(dr("input_field_type"), -1)
        IsRequired = modGeneral.NullToBoolean(dr("is_required"))
        SupportsBluetoothDevice = modGeneral.NullToBoolean(dr("support_bt_device"))
        ' This must run before the values below are filled in, because changing the selection
        ' clears the lower box. The type handler is then rerun so the boxes match the field type.
        ValidationType = modGeneral.NullToInteger(dr("validation_type"), -1)
        ' The type handler is rerun here so the box visibility matches the loaded type, even if
        ' the selection did not change.
        cboDataType_SelectedIndexChanged(Nothing, Nothing)
        Select Case ValidationType
            Case FORM_FIELD_VALIDATION_METHOD.RANGE
                ' A range is stored as upper then lower separated by one space, so "10 2" gives
                ' PrimaryValue "10" and LowerValue "2"; a value that does not split into exactly
                ' two parts, such as "10", clears both boxes.
                Dim sValues() As String = Split(modGeneral.NullToString(dr("validation_success_value"), ""), " ")
                If sValues.Length = 2 Then
                    PrimaryValue = sValues(0)
                    LowerValue = sValues(1)
                Else
                    PrimaryValue = ""
                    LowerValue = ""
                End If
            Case FORM_FIELD_VALIDATION_METHOD.EQUALS, FORM_FIELD_VALIDATION_METHOD.GREATER, FORM_FIELD_VALIDATION_METHOD.GREATER_OR_EQUAL,
                 FORM_FIELD_VALIDATION_METHOD.LESSER, FORM_FIELD_VALIDATION_METHOD.LESSER_OR_EQUAL
                PrimaryValue = modGeneral.NullToString(dr("validation_success_value"), "")
                LowerValue = ""
        End Select
    End Sub

    Private Sub btnRemoveCustomActivity_Click(sender As Object, e As EventArgs) Handles btnRemoveCustomActivity.Click

        ' The event is raised before Dispose so the owner receives the id while the control still
        ' exists.
        RaiseEvent QuestionaireFormRemoved(m_iRecordID)
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Shared handler for every wired child change; it sets Dirty only after construction has
    ''' finished.
    ''' </summary>
    Private Sub SetDirty()
        If Not m_bFillingFields Then
            Dirty = True
        End If
    End Sub

    Private Sub cboDataType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDataType.SelectedIndexChanged
        ' Show or hide the Validation combo box depending on wholether it is a numeric value or not
        Dim bIsNumericType As Boolean = (cboDataType.SelectedIndex = 2) Or (cboDataType.SelectedIndex = 3)
        cboFormFieldValidationTypes.Visible = bIsNumericType
        lblValidation.Visible = bIsNumericType
        lblLower.Visible = bIsNumericType
        txtLower.Visible = bIsNumericType
        lblValue.Visible = bIsNumericType
        txtValue.Visible = bIsNumericType
        If bIsNumericType Then
            ' The lines above show every value box. Rerunning the validation handler hides the
            ' boxes the current method does not use. The lower value is kept across the rerun.
            Dim sLower As String = txtLower.Text
            ' The validation handler clears txtLower, so the text is saved first and put back
            ' afterwards.
            cboFormFieldValidationTypes_SelectedIndexChanged(Nothing, Nothing)
            txtLower.Text = sLower
        End If
    End Sub

    ''' <summary>
    ''' Resets the layout before showing only the boxes the selected method needs; NONE and no
    ''' selection leave every value box hidden.
    ''' </summary>
    Private Sub cboFormFieldValidationTypes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFormFieldValidationTypes.SelectedIndexChanged
        txtLower.Text = ""
        lblLower.Visible = False
        txtLower.Visible = False
        lblValue.Visible = False
        txtValue.Visible = False
        ' The width is reset on each call so that leaving Range restores the full-width value box.
        txtValue.Width = cboFormFieldValidationTypes.Width
        Select Case cboFormFieldValidationTypes.SelectedIndex
            Case FORM_FIELD_VALIDATION_METHOD.EQUALS, FORM_FIELD_VALIDATION_METHOD.GREATER, FORM_FIELD_VALIDATION_METHOD.GREATER_OR_EQUAL,
                 FORM_FIELD_VALIDATION_METHOD.LESSER, FORM_FIELD_VALIDATION_METHOD.LESSER_OR_EQUAL
                lblValue.Text = "Value"
                lblValue.Visible = True
                txtValue.Visible = True
            Case FORM_FIELD_VALIDATION_METHOD.RANGE
                lblValue.Visible = True
                txtValue.Visible = True
                lblLower.Visible = True
                txtLower.Visible = True
                lblValue.Text = "Upper"
                ' Range narrows the value box to 50 so the upper and lower boxes fit side by side.
                txtValue.Width = 50

            Case FORM_FIELD_VALIDATION_METHOD.NONE

        End Select

        If cboFormFieldValidationTypes.SelectedIndex = FORM_FIELD_VALIDATION_METHOD.RANGE Then
            lblLower.Visible = True
            txtLower.Visible = True
            lblValue.Text = "Upper"
            txtValue.Width = 50
        End If
    End Sub

    Public Property InputFieldType As Integer
        Get
            Return cboDataType.SelectedIndex
        End Get
        Set(iType As Integer)
            ' -1 clears the selection; any other value outside the item list makes the ComboBox
            ' throw ArgumentOutOfRangeException.
            cboDataType.SelectedIndex = iType
        End Set
    End Property
    Public Property ValidationType As Integer
        Get
            Return cboFormFieldValidationTypes.SelectedIndex
        End Get
        Set(iVal As Integer)
            ' The change handler clears txtLower only when the index actually changes, so the
            ' lower text is cleared again below for any method other than Range.
            cboFormFieldValidationTypes.SelectedIndex = iVal
            If cboFormFieldValidationTypes.SelectedIndex <> FORM_FIELD_VALIDATION_METHOD.RANGE Then
                txtLower.Text = ""
            End If
        End Set
    End Property

    Public Property InputFieldName As String
        Get
            Return txtName.Text
        End Get
        Set(sName As String)
            txtName.Text = sName
        End Set
    End Property

    Public Property Prompt As String
        Get
            Return txtPrompt.Text
        End Get
        Set(sPrompt As String)
            txtPrompt.Text = sPrompt
        End Set
    End Property

    Public Property PrimaryValue As String
        Get
            Return txtValue.Text
        End Get
        Set(sValue As String)
            txtValue.Text = sValue
        End Set
    End Property

    Public Property LowerValue As String
        Get
            Return txtLower.Text
        End Get
        Set(sValue As String)
            txtLower.Text = sValue
        End Set
    End Property

    Public Property IsRequired As Boolean
        Get
            Return chkIsRequired.Checked
        End Get
        Set(bChecked As Boolean)
            chkIsRequired.Checked = bChecked
        End Set
    End Property

    Public Property Dirty As Boolean
        Get
            Return m_bDirty
        End Get
        Set(bDirty As Boolean)
            ' Only True raises RecordDirty; setting False clears the flag silently, for example
            ' after the owner saves.
            m_bDirty = bDirty
            If m_bDirty Then
                RaiseEvent RecordDirty(True)
            End If
        End Set
    End Property

    Public Property SupportsBluetoothDevice As Boolean
        Get
            Return chkBTDevice.Checked
        End Get
        Set(bEnable As Boolean)
            chkBTDevice.Checked = bEnable
        End Set
    End Property

    Public Property RecordID As Integer
        Get
            Return m_iRecordID
        End Get
        Set(iVal As Integer)
            m_iRecordID = iVal
        End Set
    End Property

    ''' <summary>
    ''' The stored field_type_data of the question, kept as loaded so a save writes it back.
    ''' </summary>
    Public ReadOnly Property FieldTypeData As String
        Get
            ' Fill stores this from the row, and nothing in the control edits it.
            Return m_sFieldTypeData
        End Get
    End Property

    Public ReadOnly Property SuccessValue As String
        Get

            ' For a range the upper and lower values are joined with a space, e.g. "10" and "2"
            ' give "10 2"; Trim drops the space when the lower box is empty, giving "10".
            If ValidationType = FORM_FIELD_VALIDATION_METHOD.RANGE Then
                Return Trim$(txtValue.Text + " " + txtLower.Text)

            Else
                If ValidationType = FORM_FIELD_VALIDATION_METHOD.NONE Then
                    ' NONE yields an empty value whatever is still typed in the value box; every
                    ' other index, including -1, returns the value box text.
                    Return ""
                Else
                    Return txtValue.Text
                End If

            End If

        End Get

    End Property

    Private Sub SetupFormValuesAndHandlers()

        ' Intialize the data values in the validation and input fields
        Me.cboFormFieldValidationTypes.Items.Clear()
        ' Items must be loaded before a SelectedIndex is assigned, or the assignment is out of
        ' range.
        Me.cboFormFieldValidationTypes.Items.AddRange(m_asValidationMethods)
        Me.cboFormFieldValidationTypes.SelectedIndex = 0
        Me.cboDataType.Items.Clear()
        Me.cboDataType.Items.AddRange(m_asFieldType)
        ' New fields default to Number with Decimals, which shows the validation area with the
        ' method set to None.
        cboDataType.SelectedIndex = 3

        ' Only direct children are walked, so inputs placed inside a container control are not
        ' wired to SetDirty.
        For Each ctlControl As Control In Controls
            If TypeOf (ctlControl) Is TextBox Then
                AddHandler ctlControl.TextChanged, AddressOf SetDirty
            Else
                If TypeOf (ctlControl) Is ComboBox Then
                    AddHandler CType(ctlControl, ComboBox).SelectedIndexChanged, AddressOf SetDirty
                Else
                    If TypeOf (ctlControl) Is CheckBox Then
                        AddHandler CType(ctlControl, CheckBox).CheckedChanged, AddressOf SetDirty
                    End If
                End If
            End If

        Next
    End Sub
End Class
