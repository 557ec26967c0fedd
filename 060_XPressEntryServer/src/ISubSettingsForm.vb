''' <summary>
''' Contract for an embedded settings panel that hands over its form, loads and saves its data, and
''' reports unsaved edits.
''' </summary>
Public Interface ISubSettingsForm
    Delegate Sub SetRecordDirtyEventHandler(bDirty As Boolean)
    Event SetRecordDirty As SetRecordDirtyEventHandler
    Function GetForm() As Form
    Sub LoadData()
    Sub SaveData()
End Interface
