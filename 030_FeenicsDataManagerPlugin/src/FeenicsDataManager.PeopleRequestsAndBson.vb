Imports System.IO
Imports System.Runtime.CompilerServices
Imports DataManagerBase.modDataManagerEnums
Imports Feenics.Keep.WebApi.Model
Imports Newtonsoft.Json

' The part's list helpers that its callers name: a person's ID photo, an access level's people, a local area's people.
Partial Public Class FeenicsDataManager

    Private Function GetPeopleThumbnail(sPersonKey As String) As Task(Of ImageInfo)
        Return GetImage(New PersonInfo With {.Key = sPersonKey})
    End Function

    Private Function GetAccessLevelPeople(sAccessLevelKey As String) As Task(Of IEnumerable)
        Return GetFeenicsDataAsync(LISTS.GROUPS_USERS, accessLevelInfo:=New AccessLevelInfo With {.Key = sAccessLevelKey})
    End Function

    Private Function GetAllPeopleinLocalArea(localArea As LocalAreaInfo) As Task(Of IEnumerable)
        Return GetFeenicsDataAsync(LISTS.OCCUPANCY, localArea:=localArea)
    End Function

End Class

Friend Module modBsonExtensions
    ' A BSON document read into T (an Object reads as a JObject).
    <Extension>
    Public Function FromBson(Of T)(bytes As Byte()) As T
        Using r As New Bson.BsonReader(New MemoryStream(bytes))
            Return New JsonSerializer().Deserialize(Of T)(r)
        End Using
    End Function
End Module
