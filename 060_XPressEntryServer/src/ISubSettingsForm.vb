Public Interface ISubSettingsForm
    ''' <summary>
    ''' This matches the signature of the SetRecordDirty event used by settings screens.
    ''' </summary>
    Delegate Sub SetRecordDirtyEventHandler(bDirty As Boolean)
    Function GetForm() As Form
    Sub LoadData()
    Sub SaveData()
End Interface
