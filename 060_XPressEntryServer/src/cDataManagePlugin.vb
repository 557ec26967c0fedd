' Finds data manager plugin classes by scanning folders for DLLs whose names contain
' "datamanagerplugin". It loads those assemblies and keeps the concrete classes that implement
' IDataManager and derive from cBaseDataManager. ScanForDatamanagers builds the folder list and
' stores the result of BuildAssemblyList in the shared lstDMTypesAvailable under
' lstDMTypesAvailableLock. GetDataManagerList and GetTypeForDataManager each rescan first, then
' read that list under the same lock, mapping each class name to a DATAMANAGER_TYPE. Load and
' reflection failures are logged to the database log, and to the console when interactive, and
' scanning goes on.
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.IO
Imports System.Reflection
Imports System.Text

Public Class cDataManagePlugin
    ''' <summary>
    ''' Every access to lstDMTypesAvailable in this class takes this lock.
    ''' </summary>
    Public Shared lstDMTypesAvailableLock As New Object
    ''' <summary>
    ''' Stays Nothing until the first scan; each scan replaces the whole list object.
    ''' </summary>
    Public Shared lstDMTypesAvailable As List(Of Type) = Nothing

    ''' <summary>
    ''' Works in three passes: collect matching DLL paths, load each assembly, then filter its
    ''' types. A failing file or assembly is logged and skipped, so the result holds only what
    ''' loaded; with no existing folder it is empty.
    ''' </summary>
    Public Shared Function BuildAssemblyList(sPaths As List(Of String)) As List(Of Type)
        Dim lstPaths2Scan As New List(Of String)
        Dim lstFinalTypes As New List(Of Type)
        Dim lstRealPaths As New List(Of String)

        DatabaseLogger.AddToDatabaseLog("Building Assembly List")
        If Environment.UserInteractive Then Console.WriteLine("Building Assembly List")
        For Each sPath In sPaths
            ' Missing folders are dropped so GetFiles is never called on them.
            If Directory.Exists(sPath) Then
                lstRealPaths.Add(sPath)
            End If
        Next
        If lstRealPaths.Count > 0 Then
            ' Like treats "*" as any run of characters, so "xdatamanagerplugin_sql.dll" matches
            ' while "datamanager.dll" does not.
            Dim sPattern = "*datamanagerplugin*.dll"
            For Each sPath In lstRealPaths
                ' Subfolders are searched too; the pattern is matched on the lower-cased name, so a case-sensitive file system finds them too.
                lstPaths2Scan.AddRange(IO.Directory.GetFiles(sPath, "*.dll", IO.SearchOption.AllDirectories).Where(Function(f) IO.Path.GetFileName(f).ToLower() Like sPattern))
            Next
        End If

        Dim tDM = GetType(IDataManager)
        Dim lstThisTypeList As ICollection(Of Type) = New List(Of Type)
        Dim lstAssemblies As ICollection(Of Reflection.Assembly) = New List(Of Reflection.Assembly)(lstPaths2Scan.Count)
        For Each sPath In lstPaths2Scan

            Dim sAssemblyName As String = ""
            Try
                ' The name is read first so the error log can show it; if GetAssemblyName itself
                ' throws, sAssemblyName is still empty in the message.
                Dim name = AssemblyName.GetAssemblyName(sPath)
                sAssemblyName = name.FullName
                Dim myAssembly As Assembly
                myAssembly = Assembly.Load(name)
                lstAssemblies.Add(myAssembly)
            Catch ex As Exception
                DatabaseLogger.AddToDatabaseLog("Error Loading Assembly: " & sAssemblyName & " " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                If Environment.UserInteractive Then Console.WriteLine("Error Loading Assembly: " & sAssemblyName & " " & modGeneral.GetExceptionText(ex, 25))
            End Try
        Next
        For Each myAssembly In lstAssemblies
            Try
                If myAssembly IsNot Nothing Then
                    ' If any type cannot be loaded, GetTypes throws ReflectionTypeLoadException
                    ' before returning, and that assembly adds no types.
                    For Each iType In myAssembly.GetTypes
                        ' Interfaces and abstract classes are skipped by the empty Then branch,
                        ' leaving only concrete classes for the Else.
                        If iType.IsInterface Or iType.IsAbstract Then
                        Else
                            ' GetInterface matches by simple name, so an interface called
                            ' IDataManager in another namespace would also pass; the
                            ' cBaseDataManager check below narrows the result.
                            If iType.GetInterface(tDM.Name) IsNot Nothing Then
                                ' Guards against adding the same type twice, for example when one
                                ' assembly is found in two scanned folders.
                                If Not lstThisTypeList.Contains(iType) Then
                                    lstThisTypeList.Add(iType)
                                End If
                            End If
                        End If
                    Next
                End If
            Catch rfle As ReflectionTypeLoadException
                Dim sbMsg As New Text.StringBuilder()
                ' LoaderExceptions holds the per-type failures behind the outer exception, so each
                ' one is appended to the same log entry.
                sbMsg.AppendLine("Type Loader Exception Thrown: " & myAssembly.FullName & " " & modGeneral.GetExceptionText(rfle, 25))
                If rfle IsNot Nothing AndAlso rfle.LoaderExceptions IsNot Nothing Then
                    For Each rfl In rfle.LoaderExceptions
                        sbMsg.AppendLine("Loader Exception: " & myAssembly.FullName & " " & modGeneral.GetExceptionText(rfl, 25))
                    Next
                End If
                DatabaseLogger.AddToDatabaseLog(sbMsg.ToString, LOG_TYPE.ERROR)
                If Environment.UserInteractive Then Console.WriteLine(sbMsg.ToString)
            Catch ex As Exception
                DatabaseLogger.AddToDatabaseLog("Error Loading DLL Information: " & myAssembly.FullName & " " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                If Environment.UserInteractive Then Console.WriteLine("Error Loading DLL Information: " & myAssembly.FullName & " " & modGeneral.GetExceptionText(ex, 25))
            End Try
        Next
        For Each type In lstThisTypeList
            Dim sName As String = ""
            Try
                sName = type.AssemblyQualifiedName
                Dim sAssemblyfilename As String
                sAssemblyfilename = type.Assembly.CodeBase
                sAssemblyfilename = sAssemblyfilename.Replace("file:///", "").Replace("/", "\")
                ' Final filter: only direct or indirect subclasses of cBaseDataManager are
                ' returned.
                If type.IsSubclassOf(GetType(cBaseDataManager)) Then
                    lstFinalTypes.Add(type)
                End If
            Catch ex As Exception
                DatabaseLogger.AddToDatabaseLog("Error Finding Assembly Codebase: " & sName & " " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                If Environment.UserInteractive Then Console.WriteLine("Error Finding Assembly Codebase: " & sName & " " & modGeneral.GetExceptionText(ex, 25))
            End Try
        Next
        Return lstFinalTypes
    End Function


    Public Shared Sub ScanForDatamanagers()
        ' The relative debug folders are appended to this path without a separator, so they rely
        ' on it ending with one.
        Dim sThisAppPath As String = modGeneral.GetApplicationExecutablePath()
        Dim lstPaths As New List(Of String)
        lstPaths.Add(sThisAppPath)
        DatabaseLogger.AddToDatabaseLog("Loading Data Managers from: '" & sThisAppPath & "'", LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)

        ' Under a debugger the services host's DataManager folder, relative to the build output,
        ' is scanned too; the test app sits one folder deeper.
        If Debugger.IsAttached Then
            If My.Application.Info.AssemblyName.Equals("XPressEntryDataManagerTestApp") Then
                lstPaths.Add(sThisAppPath & "..\..\..\..\XPressEntryServicesHost\DataManager")
            Else
                lstPaths.Add(sThisAppPath & "..\..\..\XPressEntryServicesHost\DataManager")
            End If
        End If

        Dim sbMsg As New StringBuilder()
        ' Scanning inside the lock keeps readers from seeing a half-built list; concurrent callers
        ' wait for the whole scan.
        SyncLock lstDMTypesAvailableLock
            lstDMTypesAvailable = BuildAssemblyList(lstPaths)
            For Each iType In lstDMTypesAvailable
                sbMsg.AppendLine("DM Type Found: " & iType.ToString())
                If Environment.UserInteractive Then Console.WriteLine("DM Type Found: " & iType.ToString)
            Next
        End SyncLock
        ' All found types go into one log entry, written after the lock is released.
        DatabaseLogger.AddToDatabaseLog(sbMsg.ToString(), LOG_TYPE.DEBUG)
    End Sub


    ''' <summary>
    ''' Rescans on every call, then pairs each type with the DATAMANAGER_TYPE derived from its class
    ''' name, stored as an Integer key.
    ''' </summary>
    Public Shared Function GetDataManagerList(ByRef sErr As String) As List(Of KeyValuePair(Of Integer, Type))
        Dim vDMs As New List(Of KeyValuePair(Of Integer, Type))
        ScanForDatamanagers()

        SyncLock lstDMTypesAvailableLock
            If lstDMTypesAvailable IsNot Nothing Then
                For Each Type In lstDMTypesAvailable
                    Dim iDMType As DATAMANAGER_TYPE = DataManagerBase.GetDMTypeFromTypeName(Type.Name)
                    vDMs.Add(New KeyValuePair(Of Integer, Type)(iDMType, Type))
                Next
            End If
        End SyncLock

        Return vDMs
    End Function

    ''' <summary>
    ''' Rescans, then returns the first type whose class name maps to the requested
    ''' DATAMANAGER_TYPE, or Nothing when none does; returning inside SyncLock still releases the
    ''' lock.
    ''' </summary>
    Public Shared Function GetTypeForDataManager(iDataManagerType As DATAMANAGER_TYPE) As Type
        ScanForDatamanagers()
        SyncLock lstDMTypesAvailableLock
            If lstDMTypesAvailable IsNot Nothing Then
                For Each Type In lstDMTypesAvailable
                    Dim iDMType As DATAMANAGER_TYPE = DataManagerBase.GetDMTypeFromTypeName(Type.Name)
                    If iDMType = iDataManagerType Then
                        Return Type
                    End If
                Next
            End If
        End SyncLock
        Return Nothing
    End Function

End Class
