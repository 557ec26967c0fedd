' Keeps in-memory caches in Shared ConcurrentDictionary fields, so one copy per process is visible
' to every thread: reader profiles and readers keyed by integer id, readers keyed by a GUID
' string, and picture records keyed by user id. The lookup methods report a stored Nothing as a
' miss. The AddOrUpdate methods replace any existing entry with the caller's value, and
' RemoveRecord or ClearCache evict entries. The picture and table record classes stamp created_at
' with local time when built; PicturesTableCache.ClearOldCache ages pictures out by that stamp,
' and GetCacheSize sums their Length estimates. The two table record classes wrap prebuilt CSV
' text with its row count and response strings.
Imports System.Collections.Concurrent
Imports System.Messaging
Imports System.Text
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class InvalidLicenseException
    Inherits Exception
    Public Sub New(sMessage As String)
        MyBase.New(sMessage)
    End Sub


End Class
''' <summary>
''' Cache entry for one user's picture. created_at is the local time the entry was built, so age
''' checks measure time spent in the cache.
''' </summary>
Public Class CachedPictureRecord
    Public picture As Byte() = Nothing
    Public user_id As Integer = -1
    Public created_at As Date
    Public Sub New(pd As PictureData)
        ' Only the array reference is stored, so the record shares its thumbnail bytes with pd.
        picture = pd.thumbnail
        user_id = pd.user_id
        created_at = Now
    End Sub
    Public Sub New(dr As DataRow)
        user_id = modGeneral.NullToInteger(dr("user_id"), -1)
        ' A NULL picture column leaves picture as Nothing; GetCacheSize counts such records as
        ' empties instead of adding their size.
        If dr("picture") IsNot DBNull.Value Then
            picture = dr("picture")
        End If
        created_at = Now
    End Sub
    ''' <summary>
    ''' Approximate size in bytes: the picture bytes plus 4 for the Integer user_id. A 1000-byte
    ''' thumbnail gives 1004, and a record with no picture gives 4.
    ''' </summary>
    Public ReadOnly Property Length() As Long
        Get
            Dim iLength As Long = 0
            If picture IsNot Nothing Then
                iLength += picture.Length
            End If
            iLength += 4 'user_id
            Return iLength
        End Get
    End Property
End Class
''' <summary>
''' Reader profile cache keyed by profile id.
''' </summary>
Public Class ReaderProfilesHTTPCache
    Private Shared rpCache As New ConcurrentDictionary(Of Integer, ReaderProfileData)
    Public Shared Sub ClearCache()
        rpCache.Clear()
    End Sub
    ''' <summary>
    ''' Returns True only when the key exists and its value is not Nothing, so an entry stored as
    ''' Nothing reads as a miss.
    ''' </summary>
    Public Shared Function GetRecord(iProileID As Integer, ByRef pd As ReaderProfileData) As Boolean
        Dim bRet As Boolean = False

        bRet = rpCache.TryGetValue(iProileID, pd)

        If bRet = True AndAlso pd Is Nothing Then
            bRet = False
        End If

        Return bRet
    End Function
    Public Shared Sub RemoveRecord(iProfileID As Integer)
        Dim record As ReaderProfileData = Nothing
        ' Stops when TryRemove succeeds or when ContainsKey shows the key is absent. While the key
        ' is still present, the thread yields with Sleep(0) and tries again, so a record re-added
        ' concurrently is also removed.
        While rpCache.TryRemove(iProfileID, record) = False
            If rpCache.ContainsKey(iProfileID) = False Then
                'Key not found in dictionary, already removed
                Exit While
            Else
                'We failed to remove the key, loop until we succeed (or we see that the key has been removed)
                System.Threading.Thread.Sleep(0)
            End If
        End While
    End Sub
    Public Shared Function AddOrUpdateRecords(iUserID As Integer, cpr As ReaderProfileData) As Boolean
        Dim record As ReaderProfileData = Nothing
        ' The same cpr is both the value to add and the result of the update lambda, so an
        ' existing entry is always overwritten. AddOrUpdate returns the stored value, which makes
        ' the result True unless cpr is Nothing.
        record = rpCache.AddOrUpdate(iUserID, cpr, Function(key As String, value As ReaderProfileData)
                                                       Return cpr
                                                   End Function)
        Return record IsNot Nothing

    End Function
End Class
Public Class PicturesTableCache


    Private Shared picturesCache As New ConcurrentDictionary(Of Integer, CachedPictureRecord)

    ''' <summary>
    ''' Adds to the caller's counters rather than resetting them, so pass zeros for a fresh count.
    ''' Only records with a picture add to the byte total: two 1000-byte pictures and one empty
    ''' record give 2008, with iNumWithData 2 and iNumEmpties 1.
    ''' </summary>
    Public Shared Function GetCacheSize(ByRef iNumEmpties As Long, ByRef iNumWithData As Integer) As Long
        Dim iLength As Long = 0

        For Each cpr As CachedPictureRecord In picturesCache.Values
            If cpr.picture Is Nothing Then
                iNumEmpties += 1
            Else
                iNumWithData += 1
                iLength += cpr.Length
            End If
        Next

        Return iLength
    End Function
    Public Shared Sub ClearCache()
        picturesCache.Clear()
    End Sub
    ''' <summary>
    ''' Collects expired keys first and removes them in a second pass. An entry expires when
    ''' created_at plus iNumMinutes is earlier than now: with 30, one created 31 minutes ago is
    ''' removed and one created 29 minutes ago stays.
    ''' </summary>
    Public Shared Sub ClearOldCache(iNumMinutes As Integer)
        Dim aKeys As New List(Of String)

        For Each iKey As Integer In picturesCache.Keys
            Dim cpr As CachedPictureRecord = Nothing
            picturesCache.TryGetValue(iKey, cpr)

            ' A key removed by another thread after the Keys snapshot leaves cpr as Nothing, and
            ' that key is skipped.
            If cpr IsNot Nothing Then
                If cpr.created_at.AddMinutes(iNumMinutes) < Now Then
                    aKeys.Add(iKey)
                End If
            End If
        Next

        For Each sKey As Integer In aKeys
            Dim cpr As CachedPictureRecord = Nothing
            picturesCache.TryRemove(sKey, cpr)
        Next
    End Sub
    ''' <summary>
    ''' True even when the stored record is Nothing, unlike GetPicture, which treats that as a miss.
    ''' </summary>
    Public Shared Function ContainsPicture(iUserID As Integer) As Boolean
        Return picturesCache.ContainsKey(iUserID)
    End Function
    Public Shared Function GetPicture(iUserID As Integer, ByRef pd As CachedPictureRecord) As Boolean
        Dim bRet As Boolean = False

        bRet = picturesCache.TryGetValue(iUserID, pd)

        If bRet = True AndAlso pd Is Nothing Then
            bRet = False
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Returns False when the user id was not cached.
    ''' </summary>
    Public Shared Function RemoveRecord(iUserID As Integer) As Boolean
        Dim pd As CachedPictureRecord = Nothing

        Return picturesCache.TryRemove(iUserID, pd)
    End Function
    Public Shared Function AddOrUpdatePicture(iUserID As Integer, pd As PictureData) As Boolean
        ' Ids of zero or below are rejected before pd is touched, so nothing is cached for them.
        If iUserID <= 0 Then
            Return False
        End If

        ' Writes the key into the caller's PictureData so that the cached record's user_id matches
        ' its key.
        pd.user_id = iUserID

        Return AddOrUpdatePicture(iUserID, New CachedPictureRecord(pd))
    End Function
    ''' <summary>
    ''' Overwrites any existing record for the user and returns True unless cpr is Nothing.
    ''' </summary>
    Public Shared Function AddOrUpdatePicture(iUserID As Integer, cpr As CachedPictureRecord) As Boolean
        Dim record As CachedPictureRecord

        record = picturesCache.AddOrUpdate(iUserID, cpr, Function(key As String, value As CachedPictureRecord)
                                                             Return cpr
                                                         End Function)
        Return record IsNot Nothing
    End Function

End Class
''' <summary>
''' Reader cache keyed by integer reader id. Get, remove and add follow the same rules as
''' ReaderProfilesHTTPCache.
''' </summary>
Public Class ReadersHTTPCache
    Private Shared rpCache As New ConcurrentDictionary(Of Integer, ReaderData)
    Public Shared Sub ClearCache()
        rpCache.Clear()
    End Sub
    Public Shared Function GetRecord(iProileID As Integer, ByRef pd As ReaderData) As Boolean
        Dim bRet As Boolean = False

        bRet = rpCache.TryGetValue(iProileID, pd)

        If bRet = True AndAlso pd Is Nothing Then
            bRet = False
        End If

        Return bRet
    End Function
    Public Shared Sub RemoveRecord(iProfileID As Integer)
        Dim record As ReaderData = Nothing
        While rpCache.TryRemove(iProfileID, record) = False
            If rpCache.ContainsKey(iProfileID) = False Then
                'Key not found in dictionary, already removed
                Exit While
            Else
                'We failed to remove the key, loop until we succeed (or we see that the key has been removed)
                System.Threading.Thread.Sleep(0)
            End If
        End While
    End Sub
    Public Shared Function AddOrUpdateRecords(iReaderID As Integer, cpr As ReaderData) As Boolean
        Dim record As ReaderData = Nothing
        record = rpCache.AddOrUpdate(iReaderID, cpr, Function(key As String, value As ReaderData)
                                                         Return cpr
                                                     End Function)
        Return record IsNot Nothing

    End Function
End Class
''' <summary>
''' Reader cache keyed by GUID string. The default string comparer is case-sensitive, so the same
''' GUID in different letter case is stored under separate keys.
''' </summary>
Public Class ReadersHTTPGuidCache
    Private Shared rpCache As New ConcurrentDictionary(Of String, ReaderData)
    Public Shared Sub ClearCache()
        rpCache.Clear()
    End Sub
    Public Shared Function GetRecord(sGUID As String, ByRef pd As ReaderData) As Boolean
        Dim bRet As Boolean = False

        bRet = rpCache.TryGetValue(sGUID, pd)

        If bRet = True AndAlso pd Is Nothing Then
            bRet = False
        End If

        Return bRet
    End Function
    Public Shared Sub RemoveRecord(sGUID As String)
        Dim record As ReaderData = Nothing
        While rpCache.TryRemove(sGUID, record) = False
            If rpCache.ContainsKey(sGUID) = False Then
                'Key not found in dictionary, already removed
                Exit While
            Else
                'We failed to remove the key, loop until we succeed (or we see that the key has been removed)
                System.Threading.Thread.Sleep(0)
            End If
        End While
    End Sub
    Public Shared Function AddOrUpdateRecords(sGUID As String, cpr As ReaderData) As Boolean
        Dim record As ReaderData = Nothing
        record = rpCache.AddOrUpdate(sGUID, cpr, Function(key As String, value As ReaderData)
                                                     Return cpr
                                                 End Function)
        Return record IsNot Nothing

    End Function
End Class
''' <summary>
''' Cached CSV result for a shared table: the built text, its row count and the updated-at response
''' string. created_at is read-only and set once in the constructor, so an entry's age can only be
''' reset by replacing the entry.
''' </summary>
Public Class SharedCacheTableRecord
    Public sbCSVData As StringBuilder


    Public iNumRecords As Integer
    Public sUpdatedAtResponse As String
    Public ReadOnly Property created_at() As Date
        Get
            Return _created_at
        End Get
    End Property

    Private _created_at As Date
    Public Sub New(sb As StringBuilder, iRecords As Integer, sUpdatedat As String)
        sbCSVData = sb
        iNumRecords = iRecords
        sUpdatedAtResponse = sUpdatedat
        _created_at = Now
    End Sub
    ''' <summary>
    ''' Size estimate in characters plus 4 for the record count: 500 CSV characters and a
    ''' 19-character updated-at string give 523. sUpdatedAtResponse must not be Nothing, or reading
    ''' Length throws.
    ''' </summary>
    Public ReadOnly Property Length() As Long
        Get

            Dim lSize As Long = 0
            If Me.sbCSVData IsNot Nothing Then
                lSize += Me.sbCSVData.Length
            End If
            lSize += Me.sUpdatedAtResponse.Length
            lSize += 4 'integers
            Return lSize

        End Get
    End Property
End Class
''' <summary>
''' Cached CSV page of users, holding an offset string and a more-data count alongside the text.
''' </summary>
Public Class CachedUserTableRecord
    Public sbCSVData As StringBuilder


    Public iNumRecords As Integer
    Public sUpdatedAtResponse As String
    Public sUsersOffset As String
    Public iMoreData As Integer
    Public created_at As Date
    ''' <summary>
    ''' Zero and negative counts both mean no more data.
    ''' </summary>
    Public ReadOnly Property MoreDataEmpty() As Boolean
        Get
            Return (Me.iMoreData <= 0)
        End Get
    End Property

    Public Sub New(sb As StringBuilder, iRecords As Integer, sUpdatedat As String, soffset As String, iMore As Integer)
        sbCSVData = sb
        iNumRecords = iRecords
        sUpdatedAtResponse = sUpdatedat
        sUsersOffset = soffset
        iMoreData = iMore
        created_at = Now
    End Sub
    ''' <summary>
    ''' Same estimate as SharedCacheTableRecord, plus the length of sUsersOffset and 8 for the two
    ''' Integer fields. Both strings must be non-null.
    ''' </summary>
    Public ReadOnly Property Length() As Long
        Get

            Dim lSize As Long = 0
            If Me.sbCSVData IsNot Nothing Then
                lSize += Me.sbCSVData.Length
            End If
            lSize += Me.sUpdatedAtResponse.Length
            lSize += Me.sUsersOffset.Length
            lSize += 8 'integers

            Return lSize

        End Get
    End Property
End Class
