' Private async helpers that wrap Feenics client calls to read controllers, ID photos, access
' events and card formats, and to publish events. They share m_client, the folder and instance
' held on the data manager, and the m_bOverlyVerboseAPIData flag. When that flag is set, each
' returned item is written to the debug log, or a single "No Result" line when the call returned
' Nothing. Results, including Nothing, are returned unchanged so callers must handle an empty
' response.
Imports Ralvaria.Models
Imports FeenicsMQTT
Imports DataManagerBase
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.Extensions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports MongoDB.Bson.Serialization.Attributes
Imports Ralvaria.Utilities
Imports MongoDB.Bson
Imports Newtonsoft.Json.Linq
Imports Feenics.Keep.WebApi.Model
Imports System.Threading.Tasks
Imports Feenics.Keep.WebApi.Wrapper

Partial Public Class FeenicsDataManager
    Inherits cBaseDataManager

#Region "Private Functions"

    Private Async Function GetAllControllers() As Task(Of IEnumerable)

        ' Controllers are read from m_folderInfo, not m_currentInstance.
        Dim controllers = Await m_client.GetControllersAsync(m_folderInfo)

        If m_bOverlyVerboseAPIData Then
            If controllers IsNot Nothing Then
                ' One debug line per controller, so a large folder produces a large log.
                For Each resultObj In controllers
                    RaiseLoggedEvent("Feenics API Resutlt for All Controllers - " & resultObj.ToString, LOG_TYPE.DEBUG)
                Next
            Else
                RaiseLoggedEvent("Feenics API Resutlt for All Controllers- No Result", LOG_TYPE.DEBUG)
            End If
        End If

        Return controllers

    End Function

    Private Async Function GetImage(ByVal objectInfo As BaseInfo) As Task(Of ImageInfo)

        ' Only the image in the "ID Photo" category is requested; Nothing is returned when the
        ' object has none.
        Dim singleImage = Await m_client.GetImageByCategoryAsync(objectInfo, "ID Photo")

        If m_bOverlyVerboseAPIData Then
            If singleImage IsNot Nothing Then
                RaiseLoggedEvent("Feenics API Resutlt for " & LISTS.PICTURES.ToString & " - " & singleImage.ToString, LOG_TYPE.DEBUG)
            Else
                RaiseLoggedEvent("Feenics API Resutlt for " & LISTS.PICTURES.ToString & " - No Result", LOG_TYPE.DEBUG)
            End If
        End If

        Return singleImage

    End Function

    ''' <summary>
    ''' When omitted, page and pageSize are 0 and are passed to the client as 0.
    ''' </summary>
    Private Async Function GetEvents(Optional ByVal page As Integer = Nothing, Optional ByVal pageSize As Integer = Nothing) As Task(Of IEnumerable)

        ' Single throws if zero or several apps carry this ApiKey, or if either event type below
        ' is missing or duplicated; nothing here catches it, so the exception reaches the caller.
        Dim feenicsApp = (Await m_client.GetAppsAsync(m_currentInstance)).Single(Function(a) a.ApiKey = "MercuryService")
        Dim feenicsEvents = Await m_client.GetEventTypesAsync(feenicsApp)
        Dim accessGranted = feenicsEvents.Single(Function(x) x.CommonName = "Access Granted")
        Dim accessDenied = feenicsEvents.Single(Function(x) x.CommonName = "Access Denied")

        ' The key array limits the query to Access Granted and Access Denied events of that app.
        Dim events = Await m_client.GetEventsAsync(m_currentInstance, page, pageSize, False, False, False, False, Nothing, Nothing, Nothing, Nothing, Nothing, {accessGranted.Key, accessDenied.Key}, Nothing, Nothing, Nothing, Nothing)

        If m_bOverlyVerboseAPIData Then
            If events IsNot Nothing Then
                For Each resultObj In events
                    RaiseLoggedEvent("Feenics API Resutlt for " & LISTS.ACTIVITIES.ToString & " - " & resultObj.ToString, LOG_TYPE.DEBUG)
                Next
            Else
                RaiseLoggedEvent("Feenics API Resutlt for " & LISTS.ACTIVITIES.ToString & " - No Result", LOG_TYPE.DEBUG)
            End If
        End If

        Return events

    End Function

    Private Async Function GetCardFormats(controllerInfo As ControllerInfo) As Task(Of IEnumerable)

        ' No verbose logging is done here, unlike the other getters.
        Dim cardFormats = Await m_client.GetCardFormatsForControllerAsync(controllerInfo)

        Return cardFormats

    End Function

    Private Async Function PostEventData(ByVal eventTypeMoniker As MonikerItem, ByVal eventDate As Date, ByVal eventData As Object, ByVal readerInfo As ObjectLinkItem, ByVal cardFormatInfo As ObjectLinkItem, ByVal controllderInfo As ObjectLinkItem, ByVal personInfo As ObjectLinkItem) As Task(Of Boolean)

        Dim bResult = False
        Dim strMessage = ""

        Try

            ' The folder is used when set; otherwise publishing goes to the current instance only
            ' if GetStatus reports success.
            If m_folderInfo IsNot Nothing Then
                Await m_client.PublishEventAsync(m_folderInfo, "MercuryCommands", eventTypeMoniker, eventDate, eventData, {readerInfo, controllderInfo, personInfo})
                bResult = True
            ElseIf GetStatus(strMessage) = True Then
                Await m_client.PublishEventAsync(m_currentInstance, "MercuryCommands", eventTypeMoniker, eventDate, eventData, {readerInfo, controllderInfo, personInfo})
                bResult = True
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in PostEventData - " & " Can not connect to feenics server " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bResult = False
        End Try

        Return bResult

    End Function

#End Region

#Region "Request and Upload Data"

#End Region

End Class
