' Caches SharedCacheTableRecord CSV results in one process-wide ConcurrentDictionary keyed by a
' caller-chosen string. Callers read with GetCache and store or replace with AddOrUpdateCache.
' ClearOldCache ages entries out by comparing each record's read-only created_at with the current
' local time.
Imports System.Collections.Concurrent

Public Class SharedCSVCache
    Private Shared csvCache As New ConcurrentDictionary(Of String, SharedCacheTableRecord)

    Public Shared Sub ClearCache()
        csvCache.Clear()
    End Sub

    ''' <summary>
    ''' Expired keys are gathered first and removed afterwards. With 10, an entry created 11 minutes
    ''' ago is removed and one created 9 minutes ago stays.
    ''' </summary>
    Public Shared Sub ClearOldCache(iNumMinutes As Integer)
        Dim aKeys As New List(Of String)

        For Each sKey As String In csvCache.Keys
            Dim stc As SharedCacheTableRecord = Nothing
            csvCache.TryGetValue(sKey, stc)

            If stc IsNot Nothing Then
                If stc.created_at.AddMinutes(iNumMinutes) < Now Then
                    aKeys.Add(sKey)
                End If
            End If
        Next

        For Each sKey As String In aKeys
            Dim record As SharedCacheTableRecord = Nothing
            csvCache.TryRemove(sKey, record)
        Next

    End Sub
    ''' <summary>
    ''' True only when the key exists and holds a non-null record.
    ''' </summary>
    Public Shared Function GetCache(sKey As String, ByRef stcOut As SharedCacheTableRecord) As Boolean

        Dim bRet As Boolean = False

        bRet = csvCache.TryGetValue(sKey, stcOut)

        If bRet = True AndAlso stcOut Is Nothing Then
            bRet = False
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Replaces any existing entry with stc and returns True unless stc is Nothing.
    ''' </summary>
    Public Shared Function AddOrUpdateCache(sKey As String, stc As SharedCacheTableRecord) As Boolean
        Dim record As SharedCacheTableRecord

        record = csvCache.AddOrUpdate(sKey, stc, Function(key As String, value As SharedCacheTableRecord)
                                                     Return stc
                                                 End Function)

        Return record IsNot Nothing
    End Function
End Class
