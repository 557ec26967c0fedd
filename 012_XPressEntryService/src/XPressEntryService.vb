' Runs the XPressEntry server either as a Windows service or, when started from a desktop session,
' as a console process that stays alive. Both routes go through Execute. Execute reads
' command-line switches and loads the database location. It then creates the shared oXPEService
' host, starts its listener and then its server classes, and can run one partial data sync.
' Cleanup undoes these steps in reverse order. WriteLog is the common sink: it prints colour-coded
' console text when interactive and writes every message to the event log.
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.ServiceModel
Imports XPressEntryServicesHost.modXpressEntry
Imports XPressEntryServicesHost.modServiceInterface
Imports XPressEntryServicesHost.modServiceOnly
Imports System.Threading

''' <summary>
''' Calls on a per-session instance may run at the same time and are not marshalled onto a
''' synchronization context.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated(), System.ComponentModel.DesignerCategory("code"), ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class XPressEntryService
    Inherits System.ServiceProcess.ServiceBase
    <MTAThread()>
    Public Shared Sub Main()
        ' In interactive mode Execute does the start-up directly. On success the main thread
        ' sleeps forever so the process lives on while the host serves requests on other threads.
        If Environment.UserInteractive Then
            Dim svc As New XPressEntryService
            Dim args As String()
            args = Nothing
            If svc.Execute(args) Then
                Thread.Sleep(Timeout.Infinite) 'Sleep Indefinately
            Else
                ConsoleWindow.SetForegroundColor(64)
                Console.WriteLine("----------------------------------------")
                ConsoleWindow.SetForegroundColor(ConsoleColor.Red)
                Console.WriteLine("Service has a Critical Error")
                ConsoleWindow.SetForegroundColor(64)
                Console.WriteLine("----------------------------------------")
                Console.WriteLine("----------------------------------------")
                Console.WriteLine("----------------------------------------")
                ConsoleWindow.SetForegroundColor(ConsoleColor.Red)
                Console.WriteLine("---------Press Any Key to Exit----------")
                ConsoleWindow.SetForegroundColor(64)
                Console.WriteLine("----------------------------------------")
                Console.WriteLine("----------------------------------------")
                Console.WriteLine("----------------------------------------")
                Console.WriteLine("----------------------------------------")
                ' Blocks so the operator can read the logged errors before the process exits with
                ' code -1.
                Console.ReadLine()
                ConsoleWindow.Hide()
                Environment.Exit(-1)
            End If
        Else
            ' More than one user Service may run within the same process. To add
            ' another service to this process, add a second service object
            ' to the array below.
            System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New XPressEntryService})
        End If
    End Sub

    'Required by the Service Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Service Designer
    ' It can be modified using the Service Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ' 
        ' XPressEntryService
        ' 
        Me.ServiceName = "XPressEntryService"
    End Sub

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the components
        ' throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Set things in motion so your service can do its work.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' A failed Execute has already logged its own reason. Calling Stop here keeps the service
        ' from being left half-started.
        If Not Execute(args) Then
            WriteLog("XPressEntry Service Failed to Start", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            Me.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Stop this service.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Cleanup()
    End Sub
    ''' <summary>
    ''' Reports the connection globals filled in by TryLoadDatabaseLocationFromGlobalINI. It is
    ''' appended to the final success and failure log lines.
    ''' </summary>
    Public Function SettingsToString() As String
        Return vbCrLf & "Connection String:" & g_sConn & vbCrLf & "Connection Type:" & g_iConnType & vbCrLf
    End Function
    Public Function Execute(ByVal args() As String) As Boolean
        If Environment.UserInteractive Then
            ConsoleWindow.Show(-1, True, 1600, -1, False)
            ConsoleWindow.SetForegroundColor(ConsoleColor.White)
            Console.Title = "XPressEntryService"
        End If
        ' Points the working directory at the executable's folder, so relative paths resolve there
        ' and not wherever the process was launched from.
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim strError As String = ""
        Dim bSinglePass As Boolean

        ' Upgrade runs only once, guarded by the saved SettingsUpdated flag, so later starts leave
        ' the current settings as they are.
        If Not My.Settings.SettingsUpdated Then
            My.Settings.Upgrade()
            My.Settings.SettingsUpdated = True
            My.Settings.Save()
        End If


        Dim strCertThumbPrint As String = ""
        Dim strDbConn As String = ""
        Dim strRecentDBs As String = ""
        Dim bPerformIDPAction As Boolean = False
        Dim strIDPAction As String = ""

        ' Switches come from Environment.GetCommandLineArgs, not from args. Matching uses Contains
        ' on lowercased text, and only the first matching branch of the chain applies to each
        ' argument. For example, db=server1 gives "Data Source=server1".
        If (Environment.GetCommandLineArgs.Length > 0) Then
            For Each sArg As String In Environment.GetCommandLineArgs
                If sArg.ToLower.Contains("debughttp") Then
                    g_bDebugHTTPServer = True
                    WriteHttpDebugData(Now.ToLongDateString & " Server Starting with debughttp enabled")
                End If
                If sArg.ToLower.Contains("db=") Then
                    strDbConn = "Data Source=" & sArg.Substring(3)
                ElseIf sArg.ToLower.Contains("dbtype=") Then
                    cDb.GetDbConnTypeFromName(sArg.Substring(7))
                ElseIf sArg.ToLower.Contains("service_cert_thumbprint=") Then
                    ' Strips the key and any quotes, so service_cert_thumbprint="AB12" becomes
                    ' AB12.
                    strCertThumbPrint = sArg.Replace("service_cert_thumbprint=", "")
                    strCertThumbPrint = strCertThumbPrint.Replace("""", "")
                ElseIf sArg.ToLower.Contains("recentdbs") Then 'Not Currently Used
                    strRecentDBs = sArg
                End If
                ' This check sits outside the chain above, so it is tested for every argument. For
                ' example, /a=DataManagerPartialSync sets the action to DataManagerPartialSync.
                If sArg.ToLower.Contains("/a=") Then
                    bPerformIDPAction = True
                    strIDPAction = sArg.Substring(3)
                End If
            Next
        End If

        ' bSinglePass carries success through the stages. Once any stage clears it, the later
        ' stages are skipped and Execute returns False.
        bSinglePass = True
        Try
            If Environment.UserInteractive Then Console.WriteLine("Starting Service host")
            System.Net.ServicePointManager.DefaultConnectionLimit = 200  ' Only affects clients.  200 not needed; just mimicking old code

            ' Without the INI data there is no connection to give the host, so Execute returns
            ' before anything is created.
            If TryLoadDatabaseLocationFromGlobalINI(strError) = False Then
                WriteLog("Could Not Load INI File: " & strError, LOG_TYPE.ERROR)
                Execute = False
                Exit Function
            End If


            ' WriteLog is passed as a delegate so the host logs through the same console and
            ' event-log sink.
            oXPEService = New XPressEntryServicesHost.cXPEServiceHost(AddressOf WriteLog, g_sConn, g_iConnType)
            ' A Nothing result means the listener on port 29999 did not start. The thumbprint
            ' stays empty unless the switch was supplied.
            If oXPEService.StartServiceHost(29999, strCertThumbPrint) Is Nothing Then bSinglePass = False

        Catch ex As Exception
            WriteLog("Error Starting XPressEntry Service : " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bSinglePass = False
        End Try

        ' The server classes start only after the host is running, and the optional action runs
        ' only after both are up.
        Try
            If bSinglePass = True Then
                If oXPEService IsNot Nothing Then
                    bSinglePass = oXPEService.StartServerAndClasses(strError)
                Else
                    strError = "SERVICE HOST DOES NOT EXIST"
                    bSinglePass = False
                End If
                If bSinglePass And bPerformIDPAction Then
                    If strIDPAction = "DataManagerPartialSync" Then
                        ' Guid.Empty with SyncType.PartialDataSync runs a one-off partial sync, and its
                        ' result decides whether start-up reports success.
                        bSinglePass = oXPEService.DataManagerRunSyncNow(Guid.Empty, SyncType.PartialDataSync)
                    Else
                        ' An unknown action is logged but leaves bSinglePass unchanged, so
                        ' start-up still reports success.
                        WriteLog("Unknown action passed to CLI", LOG_TYPE.ERROR)
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception at this stage returns False at once, skipping the generic failure
            ' message below.
            WriteLog(GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            WriteLog("Error Starting Server: " & ex.Message & SettingsToString, LOG_TYPE.ERROR)
            Execute = False
            Exit Function
        End Try

        If bSinglePass = False Then
            WriteLog("Error Starting XPressEntry Service!", LOG_TYPE.ERROR)
            Execute = False
        Else
            WriteLog("Server Running: " & SettingsToString, LOG_TYPE.INFORMATION)
            Execute = True
        End If


    End Function
    ''' <summary>
    ''' The null check lets OnStop call this even when Execute failed before the host was created.
    ''' The order is server classes, then host, then dispose.
    ''' </summary>
    Public Sub Cleanup()


        If oXPEService IsNot Nothing Then
            oXPEService.StopXPressEntryServerAndClasses()
            oXPEService.StopServiceHost()
            oXPEService.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' Console output happens only in interactive mode. The event-log write below happens on every
    ''' call.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal sMessage As String, Optional ByVal iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional ByVal iSource As LOG_SOURCE = LOG_SOURCE.SERVICE)
        If Environment.UserInteractive Then
            Dim OriginColour As ConsoleColor = Console.ForegroundColor
            If iType = LOG_TYPE.ERROR Then
                ConsoleWindow.SetForegroundColor(ConsoleColor.Magenta)
            ElseIf iType = LOG_TYPE.DEBUG Then
                ConsoleWindow.SetForegroundColor(ConsoleColor.Yellow)
            ElseIf iType = LOG_TYPE.ACTIONS Then
                ConsoleWindow.SetForegroundColor(ConsoleColor.Green)
            ElseIf iType = LOG_TYPE.VERBOSE Then
                ConsoleWindow.SetForegroundColor(ConsoleColor.Blue)
            Else
                ConsoleWindow.SetForegroundColor(ConsoleColor.White)
            End If
            Console.WriteLine(Now.ToString("HH:mm:ss.fff") & "-" & iType.ToString & " : " & iSource.ToString & " : " & sMessage)
            ConsoleWindow.SetForegroundColor(ConsoleColor.White)
        End If

        ' A new EventLog object is opened on each call, writing to the "XPressEntry Log" log under
        ' source "XPressEntry".
        Dim l As New System.Diagnostics.EventLog("XPressEntry Log")
        l.Source = "XPressEntry"
        ' Caps the text at 31000 characters to stay under the event log's size limit for one
        ' entry.
        If sMessage.Length >= 31000 Then
            sMessage = sMessage.Substring(0, 31000)
        End If
        ' Only ERROR becomes an Error entry. DEBUG, ACTIONS, VERBOSE and INFORMATION are all
        ' written as Information.
        Dim iLogType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information
        If iType = LOG_TYPE.ERROR Then
            iLogType = EventLogEntryType.Error
        End If
        l.WriteEntry(sMessage, iLogType)
    End Sub
    ''' <summary>
    ''' The exception handlers are registered before InitializeComponent, so failures from that
    ''' point on are logged.
    ''' </summary>
    Public Sub New()
        'set global thread exception handler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnThreadException
        'set global unhandled exception handler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionEventRaised


        ' With this policy, Thread.CurrentPrincipal reflects the Windows identity the process runs
        ' under.
        AppDomain.CurrentDomain.SetPrincipalPolicy(System.Security.Principal.PrincipalPolicy.WindowsPrincipal)
        InitializeComponent()

    End Sub
    Private Sub OnThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        ' Logged at INFORMATION level, so it appears as an Information entry in the event log.
        WriteLog(GetExceptionText(e.Exception, 25), LOG_TYPE.INFORMATION)
    End Sub
    Private Sub UnhandledExceptionEventRaised(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' Only exceptions that end the process are logged. TryCast yields Nothing when the thrown
        ' object is not an Exception, and the empty Catch keeps a formatting failure from throwing
        ' inside the handler.
        If e.IsTerminating Then
            WriteLog("Critical Application Error", LOG_TYPE.INFORMATION)
            Try
                WriteLog(GetExceptionText(TryCast(e.ExceptionObject, Exception), 25), LOG_TYPE.INFORMATION)
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
