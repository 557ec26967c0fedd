' Finds data manager plugin classes in DLLs on disk and keeps them in a shared list that is
' guarded by a lock. ScanForDatamanagers builds the folder list and passes it to
' BuildAssemblyList. BuildAssemblyList filters files by name, loads each assembly, and keeps the
' concrete classes that implement IDataManager and derive from cBaseDataManager.
' GetDataManagerList and GetTypeForDataManager each rescan first, then read the shared list under
' the same lock, mapping each type to a DATAMANAGER_TYPE through its class name. Failures are
' logged and the item is skipped; in interactive sessions they are also written to the console.
Imports System.IO
Imports System.Reflection
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.Logging.DatabaseLogger
Imports Ralvaria.Utilities.modGeneral

Public Class cDataManagePlugin

    ''' <summary>
    ''' Guards both replacing and reading lstDMTypesAvailable.
    ''' </summary>
    Public Shared lstDMTypesAvailableLock As New Object
    ''' <summary>
    ''' Stays Nothing until the first scan; each scan replaces the whole list rather than adding to
    ''' it.
    ''' </summary>
    Public Shared lstDMTypesAvailable As List(Of Type) = Nothing

    ''' <summary>
    ''' Load possible plugins in the lib folder (cherry pick out only types we care about).
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function BuildAssemblyList(sPaths As List(Of String)) As List(Of Type)

        Dim lstDMAssemblyFiles As New List(Of String)

        Dim lstPluginList As New List(Of Type)
        Dim lstAllFilesToSearch As New List(Of String)
        AddToDatabaseLog("Building Assembly List", LOG_TYPE.VERBOSE, LOG_SOURCE.SERVICE)
        If Environment.UserInteractive Then
            Console.WriteLine("Building Assembly List")
        End If

        For Each sPath In sPaths
            ' Folders that don't exist are skipped without a log entry; if none exist, no files
            ' are searched and an empty list comes back.
            If Directory.Exists(sPath) Then
                lstAllFilesToSearch.Add(sPath)

            End If
        Next

        'Now add in all driver plugin DLLs
        If lstAllFilesToSearch.Count > 0 Then
            ' A VB Like pattern where each * matches any run of characters, so
            ' "My.DataManagerPlugin.Sql.dll", lower-cased, matches.
            Dim sSearchPattern = ("*datamanagerplugin*.dll")


            For Each sFolderName In lstAllFilesToSearch
                ' Searches subfolders too. The same DLL found under several paths loads to one
                ' assembly, and the Contains check below keeps its types from being listed twice.
                ' The pattern is matched on the lower-cased name, so a case-sensitive file system finds them too.
                lstDMAssemblyFiles.AddRange(Directory.GetFiles(sFolderName, "*.dll", SearchOption.AllDirectories).Where(Function(f) Path.GetFileName(f).ToLower() Like sSearchPattern))
            Next
        End If


        'Ok, now loop through all the opne assembliesI just ID'ed as also compatible. Load them all in
        'Populate a broad list of anything related to PluginType
        '--------------------------------------------------------

        Dim oInterface = GetType(IDataManager)
        Dim lstClasses As New List(Of Type)
        ' The capacity is only a size hint; files that fail to load are simply not added.
        Dim lstAssemblies As New List(Of Assembly)(lstDMAssemblyFiles.Count)
        For Each assemblyFile In lstDMAssemblyFiles
            Dim sAssName As String = ""
            Try
                'assembly must be loaded into AppDomain...so we can check the types.
                Dim assmName = AssemblyName.GetAssemblyName(assemblyFile)
                ' The name is captured before Load, so a failed load is logged with it; if
                ' GetAssemblyName itself throws, the logged name is empty.
                sAssName = assmName.FullName
                Dim oAssembly As Assembly = Assembly.Load(assmName)
                lstAssemblies.Add(oAssembly)
            Catch ex As Exception
                AddToDatabaseLog($"Error Loading Assembly: {sAssName} {GetExceptionText(ex, 25)}", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                If Environment.UserInteractive Then
                    Console.WriteLine($"Error Loading Assembly: {sAssName} {GetExceptionText(ex, 25)}")
                End If

            End Try
        Next

        For Each oLoadedAssembly In lstAssemblies
            Try

                If oLoadedAssembly Is Nothing = False Then
                    ' GetTypes throws ReflectionTypeLoadException if any type in the assembly
                    ' cannot load, and then none of that assembly's types are taken.
                    For Each pluginType In oLoadedAssembly.GetTypes()
                        If pluginType.IsInterface = True Then Continue For
                        If pluginType.IsAbstract = True Then Continue For
                        ' GetInterface matches by simple name, including interfaces inherited
                        ' through base types, so any interface named IDataManager qualifies
                        ' regardless of namespace.
                        If pluginType.GetInterface(oInterface.Name) IsNot Nothing Then
                            If lstClasses.Contains(pluginType) = False Then
                                lstClasses.Add(pluginType)
                            End If
                        End If
                    Next pluginType
                End If

            Catch ex2 As ReflectionTypeLoadException
                Dim oSB As New Text.StringBuilder()
                oSB.AppendLine($"Type Loader Exception Thrown: {oLoadedAssembly.FullName} {GetExceptionText(ex2, 25)}")

                If ex2 IsNot Nothing AndAlso ex2.LoaderExceptions IsNot Nothing Then
                    ' Each loader exception is appended, so one log entry holds the full cause
                    ' list for the assembly.
                    For Each oEx2 In ex2.LoaderExceptions

                        oSB.AppendLine($"Loader Exception: {oLoadedAssembly.FullName} {GetExceptionText(oEx2, 25)}")
                    Next
                End If
                AddToDatabaseLog(oSB.ToString(), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                If Environment.UserInteractive Then
                    Console.WriteLine(oSB.ToString())
                End If
            Catch ex3 As Exception
                AddToDatabaseLog($"Error Loading DLL Information: {oLoadedAssembly.FullName} {GetExceptionText(ex3, 25)}", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                If Environment.UserInteractive Then
                    Console.WriteLine($"Error Loading DLL Information: {oLoadedAssembly.FullName} {GetExceptionText(ex3, 25)}")
                End If
            End Try
        Next

        For Each cls In lstClasses
            Dim sTypeAndAssemblyName As String = ""
            Try
                sTypeAndAssemblyName = cls.AssemblyQualifiedName

                Dim sTempCodeBase = cls.Assembly.CodeBase.Replace("file:///", "").Replace("/", "\")

                ' A second filter: the class must derive, directly or further down, from
                ' cBaseDataManager; implementing IDataManager alone is not enough, and the base
                ' class itself is excluded.
                If cls.IsSubclassOf(GetType(DataManagerBase.cBaseDataManager)) Then
                    lstPluginList.Add(cls)
                End If

            Catch ex As Exception
                ' One bad type is logged and skipped without stopping the rest.
                AddToDatabaseLog($"Error Finding Assembly Codebase: {sTypeAndAssemblyName} {GetExceptionText(ex, 25)}", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                If Environment.UserInteractive Then
                    Console.WriteLine($"Error Finding Assembly Codebase: {sTypeAndAssemblyName} {GetExceptionText(ex, 25)}")
                End If
            End Try

        Next

        Return lstPluginList
    End Function


    Public Shared Sub ScanForDatamanagers()


        Dim sAppPath = GetApplicationExecutablePath()
        Dim lstPluginPaths As New List(Of String)
        ' The relative debug paths below are appended directly, so sAppPath is expected to end
        ' with a path separator.
        lstPluginPaths.Add(sAppPath)
        AddToDatabaseLog($"Loading Data Managers from: '{sAppPath}'", LOG_TYPE.INFORMATION, LOG_SOURCE.DATA_MANAGER)

        If Debugger.IsAttached Then

            ' The test app sits one folder level deeper than the host, hence the extra "..\".
            If My.Application.Info.AssemblyName.Equals("XPressEntryDataManagerTestApp") Then
                lstPluginPaths.Add($"{sAppPath}..\..\..\..\XPressEntryServicesHost\DataManager")
            Else
                lstPluginPaths.Add($"{sAppPath}..\..\..\XPressEntryServicesHost\DataManager")
            End If

        End If

        Dim oSB As New System.Text.StringBuilder

        ' The whole scan runs inside the lock, so concurrent callers wait and readers never see a
        ' half-built list.
        SyncLock lstDMTypesAvailableLock
            lstDMTypesAvailable = BuildAssemblyList(lstPluginPaths)

            For Each dmType In lstDMTypesAvailable
                oSB.AppendLine("DM Type Found: " & dmType.ToString)

                If Environment.UserInteractive Then
                    Console.WriteLine("DM Type Found: " & dmType.ToString)
                End If

            Next
        End SyncLock

        ' Logged after the lock is released, so slow logging does not hold up readers.
        AddToDatabaseLog(oSB.ToString, LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)

    End Sub

    ''' <summary>
    ''' Using the master reference of all loaded DataManagers, pass back each one with its DataManager type
    ''' </summary>
    ''' <param name="sErr">An error string containing an out parameter</param>
    ''' <returns>A list of Key/Value pairs with DataManager Type => Type</returns>
    ''' <remarks>Datamanager Type is currently enumerated and Type is used to find other branded versions</remarks>
    Public Shared Function GetDataManagerList(ByRef sErr As String) As List(Of KeyValuePair(Of Integer, Type))
        Dim oList As New List(Of KeyValuePair(Of Integer, Type))
        ' Every call rescans the disk, so newly added plugin DLLs show up, at the cost of
        ' repeating the load work.
        ScanForDatamanagers()

        SyncLock lstDMTypesAvailableLock
            If lstDMTypesAvailable IsNot Nothing Then
                For Each oDMType In lstDMTypesAvailable
                    Dim eType As DATAMANAGER_TYPE
                    ' The enum value comes only from the class name; the pair stores it widened to
                    ' Integer. sErr is not assigned here.
                    eType = GetDMTypeFromTypeName(oDMType.Name)
                    oList.Add(New KeyValuePair(Of Integer, Type)(eType, oDMType))
                Next
            End If
        End SyncLock

        Return oList
    End Function

    Public Shared Function GetTypeForDataManager(ByVal iDataManagerType As DATAMANAGER_TYPE) As Type
        'Build and scan list
        ScanForDatamanagers()

        SyncLock lstDMTypesAvailableLock
            If lstDMTypesAvailable IsNot Nothing Then
                For Each oDMType In lstDMTypesAvailable
                    ' The first type in list order whose name maps to the requested value wins, so
                    ' two classes mapping to the same value return only the earlier one.
                    If GetDMTypeFromTypeName(oDMType.Name) = iDataManagerType Then
                        Return oDMType
                    End If

                Next
            End If
        End SyncLock

        ' Reached when the list is empty or no class name maps to iDataManagerType.
        Return Nothing

    End Function

End Class
