<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverrideIntervals
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpStart1 = New System.Windows.Forms.DateTimePicker()
        Me.chk1 = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudHours1 = New System.Windows.Forms.NumericUpDown()
        Me.nudMinutes1 = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkEntryWhenClose1 = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkEntryWhenClose2 = New System.Windows.Forms.CheckBox()
        Me.nudMinutes2 = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudHours2 = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.dtpStart2 = New System.Windows.Forms.DateTimePicker()
        Me.chk2 = New System.Windows.Forms.CheckBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.chkEntryWhenClose3 = New System.Windows.Forms.CheckBox()
        Me.nudMinutes3 = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudHours3 = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.dtpStart3 = New System.Windows.Forms.DateTimePicker()
        Me.chk3 = New System.Windows.Forms.CheckBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.chkEntryWhenClose4 = New System.Windows.Forms.CheckBox()
        Me.nudMinutes4 = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudHours4 = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.dtpStart4 = New System.Windows.Forms.DateTimePicker()
        Me.chk4 = New System.Windows.Forms.CheckBox()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnAccept = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.nudHours1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinutes1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.nudMinutes2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHours2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        CType(Me.nudMinutes3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHours3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel4.SuspendLayout()
        CType(Me.nudMinutes4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHours4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel5.SuspendLayout()
        Me.SuspendLayout()
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel2)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel3)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel4)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 69)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(570, 295)
        Me.FlowLayoutPanel1.TabIndex = 1
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.chkEntryWhenClose1)
        Me.Panel2.Controls.Add(Me.nudMinutes1)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.nudHours1)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.dtpStart1)
        Me.Panel2.Controls.Add(Me.chk1)
        Me.Panel2.Location = New System.Drawing.Point(3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(566, 68)
        Me.Panel2.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Enabled = False
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(45, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 20)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Start Time"
        '
        'dtpStart1
        '
        Me.dtpStart1.Enabled = False
        Me.dtpStart1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpStart1.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStart1.Location = New System.Drawing.Point(49, 34)
        Me.dtpStart1.Name = "dtpStart1"
        Me.dtpStart1.Size = New System.Drawing.Size(114, 26)
        Me.dtpStart1.TabIndex = 1
        '
        'chk1
        '
        Me.chk1.AutoSize = True
        Me.chk1.Location = New System.Drawing.Point(12, 26)
        Me.chk1.Name = "chk1"
        Me.chk1.Size = New System.Drawing.Size(15, 14)
        Me.chk1.TabIndex = 0
        Me.chk1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Enabled = False
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(202, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Hours"
        '
        'nudHours1
        '
        Me.nudHours1.Enabled = False
        Me.nudHours1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudHours1.Location = New System.Drawing.Point(206, 31)
        Me.nudHours1.Name = "nudHours1"
        Me.nudHours1.Size = New System.Drawing.Size(59, 29)
        Me.nudHours1.TabIndex = 4
        '
        'nudMinutes1
        '
        Me.nudMinutes1.Enabled = False
        Me.nudMinutes1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudMinutes1.Location = New System.Drawing.Point(280, 31)
        Me.nudMinutes1.Name = "nudMinutes1"
        Me.nudMinutes1.Size = New System.Drawing.Size(59, 29)
        Me.nudMinutes1.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Enabled = False
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(276, 11)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 20)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Minutes"
        '
        'chkEntryWhenClose1
        '
        Me.chkEntryWhenClose1.AutoSize = True
        Me.chkEntryWhenClose1.Enabled = False
        Me.chkEntryWhenClose1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEntryWhenClose1.Location = New System.Drawing.Point(371, 21)
        Me.chkEntryWhenClose1.Name = "chkEntryWhenClose1"
        Me.chkEntryWhenClose1.Size = New System.Drawing.Size(181, 28)
        Me.chkEntryWhenClose1.TabIndex = 8
        Me.chkEntryWhenClose1.Text = "Entry When Close"
        Me.chkEntryWhenClose1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.chkEntryWhenClose2)
        Me.Panel1.Controls.Add(Me.nudMinutes2)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.nudHours2)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.dtpStart2)
        Me.Panel1.Controls.Add(Me.chk2)
        Me.Panel1.Location = New System.Drawing.Point(3, 77)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(566, 68)
        Me.Panel1.TabIndex = 1
        '
        'chkEntryWhenClose2
        '
        Me.chkEntryWhenClose2.AutoSize = True
        Me.chkEntryWhenClose2.Enabled = False
        Me.chkEntryWhenClose2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEntryWhenClose2.Location = New System.Drawing.Point(371, 21)
        Me.chkEntryWhenClose2.Name = "chkEntryWhenClose2"
        Me.chkEntryWhenClose2.Size = New System.Drawing.Size(181, 28)
        Me.chkEntryWhenClose2.TabIndex = 8
        Me.chkEntryWhenClose2.Text = "Entry When Close"
        Me.chkEntryWhenClose2.UseVisualStyleBackColor = True
        '
        'nudMinutes2
        '
        Me.nudMinutes2.Enabled = False
        Me.nudMinutes2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudMinutes2.Location = New System.Drawing.Point(280, 31)
        Me.nudMinutes2.Name = "nudMinutes2"
        Me.nudMinutes2.Size = New System.Drawing.Size(59, 29)
        Me.nudMinutes2.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Enabled = False
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(276, 11)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 20)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Minutes"
        '
        'nudHours2
        '
        Me.nudHours2.Enabled = False
        Me.nudHours2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudHours2.Location = New System.Drawing.Point(206, 31)
        Me.nudHours2.Name = "nudHours2"
        Me.nudHours2.Size = New System.Drawing.Size(59, 29)
        Me.nudHours2.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Enabled = False
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(202, 11)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 20)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Hours"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Enabled = False
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(45, 11)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(82, 20)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Start Time"
        '
        'dtpStart2
        '
        Me.dtpStart2.Enabled = False
        Me.dtpStart2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpStart2.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStart2.Location = New System.Drawing.Point(49, 34)
        Me.dtpStart2.Name = "dtpStart2"
        Me.dtpStart2.Size = New System.Drawing.Size(114, 26)
        Me.dtpStart2.TabIndex = 1
        '
        'chk2
        '
        Me.chk2.AutoSize = True
        Me.chk2.Location = New System.Drawing.Point(12, 26)
        Me.chk2.Name = "chk2"
        Me.chk2.Size = New System.Drawing.Size(15, 14)
        Me.chk2.TabIndex = 0
        Me.chk2.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.chkEntryWhenClose3)
        Me.Panel3.Controls.Add(Me.nudMinutes3)
        Me.Panel3.Controls.Add(Me.Label7)
        Me.Panel3.Controls.Add(Me.nudHours3)
        Me.Panel3.Controls.Add(Me.Label8)
        Me.Panel3.Controls.Add(Me.Label9)
        Me.Panel3.Controls.Add(Me.dtpStart3)
        Me.Panel3.Controls.Add(Me.chk3)
        Me.Panel3.Location = New System.Drawing.Point(3, 151)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(566, 68)
        Me.Panel3.TabIndex = 2
        '
        'chkEntryWhenClose3
        '
        Me.chkEntryWhenClose3.AutoSize = True
        Me.chkEntryWhenClose3.Enabled = False
        Me.chkEntryWhenClose3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEntryWhenClose3.Location = New System.Drawing.Point(371, 21)
        Me.chkEntryWhenClose3.Name = "chkEntryWhenClose3"
        Me.chkEntryWhenClose3.Size = New System.Drawing.Size(181, 28)
        Me.chkEntryWhenClose3.TabIndex = 8
        Me.chkEntryWhenClose3.Text = "Entry When Close"
        Me.chkEntryWhenClose3.UseVisualStyleBackColor = True
        '
        'nudMinutes3
        '
        Me.nudMinutes3.Enabled = False
        Me.nudMinutes3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudMinutes3.Location = New System.Drawing.Point(280, 31)
        Me.nudMinutes3.Name = "nudMinutes3"
        Me.nudMinutes3.Size = New System.Drawing.Size(59, 29)
        Me.nudMinutes3.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Enabled = False
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(276, 11)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 20)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Minutes"
        '
        'nudHours3
        '
        Me.nudHours3.Enabled = False
        Me.nudHours3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudHours3.Location = New System.Drawing.Point(206, 31)
        Me.nudHours3.Name = "nudHours3"
        Me.nudHours3.Size = New System.Drawing.Size(59, 29)
        Me.nudHours3.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Enabled = False
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(202, 11)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(52, 20)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "Hours"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Enabled = False
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(45, 11)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(82, 20)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Start Time"
        '
        'dtpStart3
        '
        Me.dtpStart3.Enabled = False
        Me.dtpStart3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpStart3.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStart3.Location = New System.Drawing.Point(49, 34)
        Me.dtpStart3.Name = "dtpStart3"
        Me.dtpStart3.Size = New System.Drawing.Size(114, 26)
        Me.dtpStart3.TabIndex = 1
        '
        'chk3
        '
        Me.chk3.AutoSize = True
        Me.chk3.Location = New System.Drawing.Point(12, 26)
        Me.chk3.Name = "chk3"
        Me.chk3.Size = New System.Drawing.Size(15, 14)
        Me.chk3.TabIndex = 0
        Me.chk3.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.chkEntryWhenClose4)
        Me.Panel4.Controls.Add(Me.nudMinutes4)
        Me.Panel4.Controls.Add(Me.Label10)
        Me.Panel4.Controls.Add(Me.nudHours4)
        Me.Panel4.Controls.Add(Me.Label11)
        Me.Panel4.Controls.Add(Me.Label12)
        Me.Panel4.Controls.Add(Me.dtpStart4)
        Me.Panel4.Controls.Add(Me.chk4)
        Me.Panel4.Location = New System.Drawing.Point(3, 225)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(566, 68)
        Me.Panel4.TabIndex = 3
        '
        'chkEntryWhenClose4
        '
        Me.chkEntryWhenClose4.AutoSize = True
        Me.chkEntryWhenClose4.Enabled = False
        Me.chkEntryWhenClose4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEntryWhenClose4.Location = New System.Drawing.Point(371, 21)
        Me.chkEntryWhenClose4.Name = "chkEntryWhenClose4"
        Me.chkEntryWhenClose4.Size = New System.Drawing.Size(181, 28)
        Me.chkEntryWhenClose4.TabIndex = 8
        Me.chkEntryWhenClose4.Text = "Entry When Close"
        Me.chkEntryWhenClose4.UseVisualStyleBackColor = True
        '
        'nudMinutes4
        '
        Me.nudMinutes4.Enabled = False
        Me.nudMinutes4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudMinutes4.Location = New System.Drawing.Point(280, 31)
        Me.nudMinutes4.Name = "nudMinutes4"
        Me.nudMinutes4.Size = New System.Drawing.Size(59, 29)
        Me.nudMinutes4.TabIndex = 6
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Enabled = False
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(276, 11)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(65, 20)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "Minutes"
        '
        'nudHours4
        '
        Me.nudHours4.Enabled = False
        Me.nudHours4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudHours4.Location = New System.Drawing.Point(206, 31)
        Me.nudHours4.Name = "nudHours4"
        Me.nudHours4.Size = New System.Drawing.Size(59, 29)
        Me.nudHours4.TabIndex = 4
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Enabled = False
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(202, 11)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(52, 20)
        Me.Label11.TabIndex = 3
        Me.Label11.Text = "Hours"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Enabled = False
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(45, 11)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(82, 20)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Start Time"
        '
        'dtpStart4
        '
        Me.dtpStart4.Enabled = False
        Me.dtpStart4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpStart4.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStart4.Location = New System.Drawing.Point(49, 34)
        Me.dtpStart4.Name = "dtpStart4"
        Me.dtpStart4.Size = New System.Drawing.Size(114, 26)
        Me.dtpStart4.TabIndex = 1
        '
        'chk4
        '
        Me.chk4.AutoSize = True
        Me.chk4.Location = New System.Drawing.Point(12, 26)
        Me.chk4.Name = "chk4"
        Me.chk4.Size = New System.Drawing.Size(15, 14)
        Me.chk4.TabIndex = 0
        Me.chk4.UseVisualStyleBackColor = True
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.btnAccept)
        Me.Panel5.Controls.Add(Me.btnCancel)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(570, 69)
        Me.Panel5.TabIndex = 4
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(289, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(278, 63)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnAccept
        '
        Me.btnAccept.Location = New System.Drawing.Point(3, 3)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.Size = New System.Drawing.Size(280, 63)
        Me.btnAccept.TabIndex = 1
        Me.btnAccept.Text = "Accept"
        Me.btnAccept.UseVisualStyleBackColor = True
        '
        'frmOverrideIntervals
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(570, 364)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.Panel5)
        Me.MaximumSize = New System.Drawing.Size(586, 403)
        Me.MinimumSize = New System.Drawing.Size(586, 403)
        Me.Name = "frmOverrideIntervals"
        Me.Text = "frmOverrideIntervals"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.nudHours1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinutes1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.nudMinutes2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHours2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.nudMinutes3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHours3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        CType(Me.nudMinutes4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHours4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents dtpStart1 As DateTimePicker
    Friend WithEvents chk1 As CheckBox
    Friend WithEvents chkEntryWhenClose1 As CheckBox
    Friend WithEvents nudMinutes1 As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents nudHours1 As NumericUpDown
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents chkEntryWhenClose2 As CheckBox
    Friend WithEvents nudMinutes2 As NumericUpDown
    Friend WithEvents Label4 As Label
    Friend WithEvents nudHours2 As NumericUpDown
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents dtpStart2 As DateTimePicker
    Friend WithEvents chk2 As CheckBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents chkEntryWhenClose3 As CheckBox
    Friend WithEvents nudMinutes3 As NumericUpDown
    Friend WithEvents Label7 As Label
    Friend WithEvents nudHours3 As NumericUpDown
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents dtpStart3 As DateTimePicker
    Friend WithEvents chk3 As CheckBox
    Friend WithEvents Panel4 As Panel
    Friend WithEvents chkEntryWhenClose4 As CheckBox
    Friend WithEvents nudMinutes4 As NumericUpDown
    Friend WithEvents Label10 As Label
    Friend WithEvents nudHours4 As NumericUpDown
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents dtpStart4 As DateTimePicker
    Friend WithEvents chk4 As CheckBox
    Friend WithEvents Panel5 As Panel
    Friend WithEvents btnAccept As Button
    Friend WithEvents btnCancel As Button
End Class
