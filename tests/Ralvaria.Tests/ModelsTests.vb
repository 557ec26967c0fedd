Imports System.IO
Imports System.Runtime.Serialization
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntry
Imports XPressEntryServicesHost
Imports Xunit

Public Class ModelsTests

    ' UpdateOrCreateDataObject saves through UpdateOrCreate2 once the licence check has passed: called here directly.
    Private Shared Function Save(r As BaseData, ByRef sErr As String, ByRef iNewID As Integer) As Boolean
        Dim args As Object() = {r, sErr, iNewID, Nothing, Nothing}
        Save = GetType(cXPEServiceHost).GetMethod("UpdateOrCreate2", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
        sErr = args(1) : iNewID = args(2)
    End Function

    ' DeleteDataObject deletes through DeleteDataObjectHelper once the licence check has passed.
    Private Shared Function Delete(sWhere As String, ByRef sErr As String) As Boolean
        Dim host = FormatterServices.GetUninitializedObject(GetType(cXPEServiceHost))
        Dim args As Object() = {ApplicationDataTypes.user, sWhere, sErr}
        Delete = GetType(cXPEServiceHost).GetMethod("DeleteDataObjectHelper", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(host, args)
        sErr = args(2)
    End Function

    ' A user with a badge is saved, found, updated and deleted through the service host's record functions,
    ' in a SQLite database made by the program's schema code.
    <Fact>
    Public Sub UserWithBadgeIsSavedFoundUpdatedAndDeleted()
        modDatabase.SetGlobalConnString("Data Source=" & Path.Combine(Path.GetTempPath(), "xpe_models_" & Guid.NewGuid().ToString("N") & ".db3"), modDatabase.DB_TYPES.SQLITE)
        modXpressEntry.g_Settings = Nothing
        Dim sErr As String = ""
        Assert.True(modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        modXpressEntry.g_Settings = New cProgramSettings(modDatabase.GlobalDb())

        Dim iUserID As Integer = -1, iBadgeID As Integer = -1
        Dim user As BaseData = New UserData With {.first_name = "Grace", .last_name = "Hopper", .active = True}
        Assert.True(Save(user, sErr, iUserID), sErr)
        Dim badge As BaseData = New BadgeData With {.user_id = iUserID, .badge_no = "4711"}
        Assert.True(Save(badge, sErr, iBadgeID), sErr)

        Dim found = DirectCast(cXPEServiceHost.GetRecord(GetType(BadgeData), "badge_no = '4711'", sErr), BadgeData)
        Assert.Equal(iUserID, found.user_id)
        Dim saved = DirectCast(cXPEServiceHost.GetRecord(GetType(UserData), "id = " & iUserID, sErr), UserData)
        saved.last_name = "Murray Hopper"
        Assert.True(Save(saved, sErr, -1), sErr)
        Assert.Equal("Murray Hopper", DirectCast(cXPEServiceHost.GetRecord(GetType(UserData), "id = " & iUserID, sErr), UserData).last_name)

        Assert.True(Delete("id = " & iUserID, sErr), sErr)
        Assert.False(IsDBNull(modDatabase.GetDataTableBySQL("SELECT deleted_at FROM users WHERE id = " & iUserID, Nothing, Nothing, sErr).Rows(0)(0)))

        ' A record that is not there comes back as Nothing, and deleting it reports False.
        Assert.Null(cXPEServiceHost.GetRecord(GetType(UserData), "id = 987654", sErr))
        Assert.False(Delete("id = 987654", sErr))
    End Sub

End Class
