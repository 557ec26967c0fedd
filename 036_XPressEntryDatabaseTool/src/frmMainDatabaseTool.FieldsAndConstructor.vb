' Holds the shared state and setup for a Windows Forms database tool window. The fields hold its
' run flags, the last known state of four services, SQL Server connection settings, the loading
' and dirty flags for two configuration editors, and the environment keys it checks. Three
' background workers are created with each form instance. The constructor builds the designer
' controls, and Dispose releases the designer's container before handing off to the base form.
Imports System.Security.Principal
Imports Ralvaria.Forms
Imports XPressEntry
Imports Ralvaria.RFID
Imports System.ServiceProcess
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Encryption
Imports Ralvaria.Certificates
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports Ralvaria.Models
Imports Ralvaria.Utilities


Partial Public Class frmMainDatabaseTool
    Inherits System.Windows.Forms.Form

    Private m_bCloseAfterConfig As Boolean = False
    Private m_bAutMigrate As Boolean = False

    Private m_bAutoRun As Boolean = True
    Private m_bRunningAsAdmin As Boolean = False

    ''' <summary>
    ''' Captured once, when the form instance is created, as year-month-day_hour_minute_second, with
    ''' no spaces or colons.
    ''' </summary>
    Private m_sAppRunTime As String = DateTime.Now.ToString("yyyy-MM-dd_HH_mm_ss")

    Private m_bFormLoading As Boolean = True

    Private m_sServiceCertIdentity As String = XPE_SERVICE_NAME   'Default value
    Private m_sSynchronizerMachineName As String = "localhost"       'Default value 
    Private m_iCurrentSynchronizerMethod As APIServicesState = APIServicesState.AS_SingleCabinet     'Default value
    Private m_sInitialSQLiteDB As String = ""
    Private m_bRunningFromOtherApp As Boolean = False

    ''' <summary>
    ''' Each service state starts as Unknown until code sets it.
    ''' </summary>
    Private m_XPEServiceState As ServiceState = ServiceState.Unknown
    Private m_WebServiceState As ServiceState = ServiceState.Unknown
    Private m_WebHostServiceState As ServiceState = ServiceState.Unknown
    Private m_WebQueueServiceState As ServiceState = ServiceState.Unknown
    ''' <summary>
    ''' SQL Server connection parts are kept as separate strings, with the port also held as text,
    ''' and start empty.
    ''' </summary>
    Private sServerName As String = ""
    Private sServerInstance As String = ""
    Private sServerDatabase As String = ""
    Private sPort As String = ""
    Private sServerUserName As String = ""
    Private sServerPassword As String = ""
    ''' <summary>
    ''' Defaults to Windows authentication.
    ''' </summary>
    Private bServerWinAuth As Boolean = True

    Private m_bDbChanged As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can bind to each worker's events.
    ''' </summary>
    Private WithEvents bwCheckDatabaseConnection As New System.ComponentModel.BackgroundWorker
    Private WithEvents bwCheckDbUserIsOwner As New System.ComponentModel.BackgroundWorker
    Private WithEvents bwRunDatabaseMigrations As New System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' The loading flags start True and the dirty flags start False.
    ''' </summary>
    Private m_bLoadingEnv As Boolean = True
    Private m_bLoadingNginx As Boolean = True

    Private m_bEnvDirty As Boolean = False
    Private m_bNginxDirty As Boolean = False

    Private m_asENVKeysNeeded() As String = {"CENTRAL_DOMAIN", "APP_NAME", "APP_DEBUG",
                                            "APP_URL", "APP_FORCE_HTTPS",
                                            "MAIL_MAILER", "MAIL_HOST",
                                            "MAIL_PORT", "MAIL_USERNAME",
                                            "MAIL_PASSWORD", "MAIL_ENCRYPTION",
                                            "MAIL_FROM_ADDRESS", "MAIL_FROM_NAME",
                                            "MAIL_SEND", "SHOW_RECAPTCHA", "RECAPTCHA_SITE_KEY",
                                            "RECAPTCHA_SECRET_KEY", "RECAPTCHA_VERSION",
                                            "MAX_ATTEMPTS", "BLOCKED_UNTIL_IN_MINUTES",
                                            "EXPIRATION_TIME_IN_MINUTES", "TWO_FACTOR_COOKIE_EXPIRATION_DAYS",
                                            "SCRIBE_SCHEME", "FIREBASE_CREDENTIALS", "PUBLIC_SCHEME", "PUBLIC_PORT"}

    ''' <summary>
    ''' Only CENTRAL_DOMAIN, APP_NAME and APP_URL also appear in the needed list; the three DB_ keys
    ''' are checked only here.
    ''' </summary>
    Private m_asENVKeysRequired() As String = {"CENTRAL_DOMAIN",
                                               "APP_NAME",
                                               "APP_URL",
                                               "DB_CONNECTION",
                                               "DB_HOST",
                                               "DB_DATABASE"}

    ''' <summary>
    ''' InitializeComponent must run before any designer control is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the components
        ' throws.
        Try
            ' The component container is released only on an explicit Dispose call, not during
            ' finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
