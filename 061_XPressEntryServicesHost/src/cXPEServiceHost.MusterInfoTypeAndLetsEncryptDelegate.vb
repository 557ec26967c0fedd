' Declares, on the service host class, a two-value enum for kinds of muster information, a
' delegate type for parameterless asynchronous Boolean-returning functions, and a private Async
' Sub. That Async Sub awaits CheckAndRenewLetsEncryptCertificate. Callers therefore get a plain
' Sub they can start without awaiting, while the awaited method runs on.
#Region "Imports"
Imports System.IdentityModel.Selectors
Imports System.Runtime.Remoting.Channels
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.X509Certificates
Imports ServiceModel.Cancellation
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities.Database
Imports XPressEntry.Columns
Imports System.ServiceModel.Web
Imports System.Net.Security
Imports System.Data.SqlClient
Imports System.IdentityModel.Claims
Imports Ralvaria.Utilities
Imports TwilioApi = Twilio 'To fix conflicts between Twilio.Api and Ralvaria.Utilities
Imports System.Data.Common
Imports QRCoder
Imports XPressEntry
Imports Ralvaria.Relays
Imports Ralvaria.Twilio
Imports System.Data.OleDb
Imports System.Drawing
Imports Application = System.Windows.Forms.Application
Imports Ralvaria.EntryThreadExe
Imports System.ServiceProcess
Imports GenericParsing
Imports globalVariables = XPressEntryServicesHost.modGlobal
Imports LogAdapter = Ralvaria.Utilities.Logging.LogAdapterBase
Imports Humanizer
Imports System.ComponentModel.Design
Imports Ralvaria.Alerts
Imports System.ServiceModel.Security
Imports System.ServiceModel.Dispatcher
Imports System.Messaging
Imports System.Threading.Tasks
Imports Ralvaria.Encryption
Imports Certes
Imports Certes.Acme
Imports System.Net.Mail
Imports System.Web.Util
Imports System.Xml.Serialization
Imports Ralvaria.Models
Imports Ralvaria.Models.Config
Imports Ralvaria.Models.Departments
Imports Ralvaria.Models.Traveler
Imports Ralvaria.Models.Buildings
Imports Ralvaria.Models.UDVs
Imports Ralvaria.Models.Bundles
Imports Ralvaria.Models.Locks

Imports System.Globalization.CultureInfo
Imports Ralvaria.Models.Inventories
Imports Ralvaria.Models.AccessEventLogs
Imports System.Threading.Channels

Imports Ralvaria.Models.HotelEvents
Imports XPressEntryServicesHost.cConstants

Imports Ralvaria.Models.MobileEvents

Imports Ralvaria.Models.Licensing
Imports System.Net.Http
Imports System.Web.Caching

Imports XPressReportsBackend
Imports XPressEntryServicesHost.cModuleInfo
Imports System.Text.Encodings.Web
Imports XPressEntryServicesHost.modDatabase
Imports System.Threading.Tasks.Task
Imports XPressEntryServicesHost.cOdataHelper
Imports Microsoft.Diagnostics.Runtime
Imports XPressBadge.Controls
Imports XPressBadge.VM
Imports XPressEntryServicesHost.modDeviceReset
Imports Ralvaria.Models.Forms
Imports XPressEntryServicesHost.modXpressEntry
Imports System.Drawing.Printing
#End Region
''' <summary>
'''Main service class that performs all processing and communication with the Database
''' </summary>
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI, XPressEntry.IXPressEntryAPICallbacks, XPressEntry.IXPressEntryCommonAPI

    ''' <summary>
    ''' The values are fixed explicitly at 0 and 1, so reordering or inserting members does not
    ''' change the integers stored or passed for scanned and missing users.
    ''' </summary>
    Public Enum MUSTER_INFO_TYPE
        SCANNED_USERS = 0
        MISSING_USERS = 1
    End Enum

#Region "Constructor"

    ''' <summary>
    ''' Any method taking no arguments and returning Task(Of Boolean) can be bound to this delegate,
    ''' which lets such a check be passed around or invoked without naming the method directly.
    ''' </summary>
    Public Delegate Function CheckAndRenewLetsEncryptCertificateDelegate() As Task(Of Boolean)
#End Region


    ''' <summary>
    ''' Being an Async Sub, this returns to its caller at the first incomplete await, and the caller
    ''' cannot await it or observe its completion, result or exceptions.
    ''' </summary>
    Private Async Sub RunCheckAndRenewLetsEncryptCertificate()
        ' The Boolean carried by the awaited task, if any, is discarded here, so nothing in this
        ' method branches on success or failure.
        Await CheckAndRenewLetsEncryptCertificate()

    End Sub


End Class
