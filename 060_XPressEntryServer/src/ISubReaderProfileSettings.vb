''' <summary>
''' Contract for a reader-profile settings panel: it loads from a data row and profile object, saves
''' through a database command, and raises a dirty flag after edits.
''' </summary>
Public Interface ISubReaderProfileSettings
    Event SetRecordDirty(bDirty As Boolean)
    Sub LoadReaderProfile(this_profile As DataRow, ByVal profileObj As Ralvaria.Models.ReaderProfileData)
    Sub SaveReaderProfile(ByVal updateCommand As Common.DbCommand, ByRef profileObj As Ralvaria.Models.ReaderProfileData)
End Interface
