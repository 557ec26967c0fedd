''' <summary>
''' A small editor for an invalid-display color entry: a text box holds the reason, and two panels
''' whose background colors are the foreground and background colors. GetValues packs these into an
''' InvalidDisplayColor, storing the colors as ARGB integers. Edits set Dirty, and setting Dirty to
''' True raises RecordDirty. The m_bFillingFields flag stops the constructors' own Fill calls from
''' counting as edits.
''' </summary>
Public Class DynamicCustomColors
    Public Event RecordDirty()
    ''' <summary>
    ''' Starts True so the TextChanged that Fill causes during construction is ignored. Each
    ''' constructor sets it to False once filling is done.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Private m_bDirty As Boolean = False

    Public Function GetValues() As Object
        Return New InvalidDisplayColor(Me.txtInvalid.Text, Me.pnlFore.BackColor.ToArgb(), Me.pnlBack.BackColor.ToArgb())
    End Function
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.txtInvalid.TextChanged, Sub(a, b) SetDirty()
        AddHandler Me.pnlFore.Click, AddressOf PanelClick
        AddHandler Me.pnlBack.Click, AddressOf PanelClick
        Fill()
        m_bFillingFields = False
        ' The new entry is marked dirty so it gets saved, but RecordDirty fires before any outside
        ' handler can be attached, so only the flag records it.
        SetDirty()
    End Sub
    Public Sub New(idc As InvalidDisplayColor)
        InitializeComponent()

        AddHandler Me.txtInvalid.TextChanged, Sub(a, b) SetDirty()
        AddHandler Me.pnlFore.Click, AddressOf PanelClick
        AddHandler Me.pnlBack.Click, AddressOf PanelClick
        Fill(idc)
        m_bFillingFields = False
        ' Loaded from an existing value, so the entry starts clean; setting False never raises
        ' RecordDirty.
        Me.Dirty = False
    End Sub

    Public Sub Fill()
        Me.txtInvalid.Text = "Invalid"
        Me.pnlFore.BackColor = Color.White
        Me.pnlBack.BackColor = Color.Red
    End Sub

    Public Sub Fill(idc As InvalidDisplayColor)
        Me.txtInvalid.Text = idc.sInvalidReason
        Me.pnlFore.BackColor = idc.Forecolor
        Me.pnlBack.BackColor = idc.Backcolor
    End Sub
    ''' <summary>
    ''' Both panels share this handler; the clicked panel is the one that gets recolored.
    ''' </summary>
    Private Sub PanelClick(Sender As Object, e As EventArgs)
        Dim cd As New ColorDialog
        Dim o As Panel = CType(Sender, Panel)
        cd.Color = o.BackColor
        If cd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' A Transparent pick is stored as White.
            o.BackColor = CType(IIf(cd.Color = Color.Transparent, Color.White, cd.Color), Color)
            SetDirty()
        End If
    End Sub

    Private Sub SetDirty()
        If m_bFillingFields = False Then
            Me.Dirty = True
        End If
    End Sub

    Public Property Dirty() As Boolean
        Get
            Return Me.m_bDirty
        End Get
        Set
            Me.m_bDirty = Value
            'Propogate
            If Me.m_bDirty Then RaiseEvent RecordDirty()
        End Set
    End Property

    ''' <summary>
    ''' Raises RecordDirty before disposing, so the owner learns of the removal; disposing also
    ''' takes the control out of its parent.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        RaiseEvent RecordDirty()
        MyBase.Dispose()
    End Sub
End Class
