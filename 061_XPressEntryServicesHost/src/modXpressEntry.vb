Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Encryption
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modFileFunctions
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modStringFunctions
Imports MailBee
Imports System.IO
Imports System.Data.Common
Imports System.Windows
Imports Ralvaria.Utilities.modSettings
Imports Ralvaria.Utilities.modByteFunctions
Partial Public Module modXpressEntry

    Public Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpBuffer As String) As Long
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpDest As IntPtr, ByRef lpSource As String, ByVal lBytes As Long)
    Public Structure ITEMIDLIST
        Dim mkid As SHITEMID

    End Structure
    ''' <summary>
    ''' Buffer size in characters for SHGetPathFromIDList.
    ''' </summary>
    Public Const MAX_PATH As Integer = 260
    Public Structure SHITEMID
        Dim cb As Long ' Size of the structure.
        Dim abID As Byte ' The item ID (variable length ).
    End Structure

    Public sRoot As String, sStart As String
    Public Declare Function SHGetSpecialFolderLocation Lib "Shell32.dll" (ByVal hwndOwner As Long, ByVal nFolder As Long, ByRef pidl As ITEMIDLIST) As Long
    Public Declare Function SHGetPathFromIDList Lib "Shell32.dll" Alias "SHGetPathFromIDListA" (ByVal pidl As Long, ByVal pszPath As String) As Long

    Public g_sFileDefaultSQLiteDB As String

    Public g_EquipmentTreeNode As TreeNode

    ''' <summary>
    ''' Matches users that have at least one badge row.
    ''' </summary>
    Public Const USERS_WITHOUT_BADGES_WHERE_CLAUSE As String = "((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"

    Public Const CSIDL_DESKTOP As Integer = &H0         ' The Windows Desktop - virtual folder at the root of the namespace.
    Public Const CSIDL_PROGRAMS As Integer = &H2         ' The file system directory that contains the user's program groups (which are also file system directories).
    Public Const CSIDL_CONTROLS As Integer = &H3         '  The Control Panel - virtual folder containing icons for the control panel applets.
    Public Const CSIDL_PRINTERS As Integer = &H4         ' The Printers folder - virtual folder containing installed printers.
    Public Const CSIDL_DOCUMENTS As Integer = &H5        ' The file system directory used to physically store a user's common document files. (also MYDOCUMENTS)
    Public Const CSIDL_FAVORITES As Integer = &H6        ' The file system directory that serves as a common repository for the user's favorite items.
    Public Const CSIDL_STARTUP As Integer = &H7          ' The file system directory that corresponds to the user's Startup program group.
    Public Const CSIDL_RECENT As Integer = &H8           ' The file system directory that contains the user's most recently used documents. (also RECENTDOCUMENTS)
    Public Const CSIDL_SENDTO As Integer = &H9           ' The file system directory that contains Send To menu items.
    Public Const CSIDL_BITBUCKET As Integer = &HA        ' The file system directory containing file objects in the user's Recycle Bin. The location of this directory is not in the registry; it is marked with the hidden and system attributes to prevent the user from moving or deleting it.
    Public Const CSIDL_STARTMENU As Integer = &HB        ' The file system directory containing Start menu items.
    Public Const CSIDL_DESKTOPFOLDER As Integer = &H10   ' The file system directory used to physically store file objects on the desktop (which should not be confused with the desktop folder itself).
    Public Const CSIDL_DRIVES As Integer = &H11          ' My Computer - virtual folder containing everything on the local computer: storage devices, printers, and Control Panel. The folder may also contain mapped network drives.
    Public Const CSIDL_NETWORK As Integer = &H12         ' Network Neighborhood - virtual folder representing the top level of the network hierarchy.
    Public Const CSIDL_NETHOOD As Integer = &H13         ' A file system directory containing the link objects that may exist in the My Network Places virtual folder.
    Public Const CSIDL_FONTS As Integer = &H14           ' The virtual folder containing font files.
    Public Const CSIDL_SHELLNEW As Integer = &H15        ' file system directory that contains the templates for new files.

    Public Const ENTER_STRING As String = "1"
    Public Const EXIT_STRING As String = "0"
    Public Const EMPLOYEE_LIST_DT_SORT As String = "last_name ASC"
    Public Const NON_EMPLOYEE_LIST_DT_SORT As String = "name ASC"

    Public g_ENCCSVENCODING As Text.Encoding = Text.Encoding.UTF8

    Public g_Settings As cProgramSettings = Nothing
    Public g_xpr As XPressReports.IXPressReports = Nothing
    Public g_iCurrentEventID As Integer = -1
    Public g_bDebugHTTPServer As Boolean = False
    Public g_bDebugRFID As Boolean = False
    Public g_bDebugBadgePrinting As Boolean = False
    Public bUseAppPathForData As Boolean = False
    Public g_bReadOnly As Boolean = False
    Private g_SharedConnection As DbConnection = Nothing
    Private oRunPrintingLockObject As Object = New Object
    Private lstBadgePrinters As New SynchronizedCollection(Of XPEBadgePrinter)

    ''' <summary>
    ''' Returns True only when the folder was created here, and False when it already existed.
    ''' </summary>
    Public Function CreateNewFolder(ByVal sPath)
        ' create datafile folder if it doesn't exit
        Dim oScripting
        oScripting = CreateObject("Scripting.FileSystemObject")
        If Not oScripting.FolderExists(sPath) Then
            oScripting.CreateFolder(sPath)
            CreateNewFolder = True
        Else
            CreateNewFolder = False
        End If
        ' tidy up
        oScripting = Nothing
    End Function


    Public Function GetWindowsTempPath() As String

        Dim sTempPath As String

        Dim lReturnCode As String


        ' The buffer length must stay equal to the 255 passed to GetTempPath.
        sTempPath = Space(255)

        ' now get the actual path

        lReturnCode = GetTempPath(255, sTempPath)


        ' Cutting at the last backslash drops the null terminator and the padding spaces but keeps
        ' the trailing "\", e.g. "C:\Temp\" plus a null and spaces gives "C:\Temp\". With no
        ' backslash in the buffer the result is "".
        sTempPath = Mid(sTempPath, 1, InStrRev(sTempPath, "\"))


        ' return the temp path (having stripped off the trailing '\0')

        GetWindowsTempPath = sTempPath

    End Function

    Public Function fGetSpecialFolder(ByVal CSIDL As Long, ByVal frm As Windows.Forms.Form) As String

        Dim r As Long
        Dim IDL As ITEMIDLIST
        Dim sPath As String

        r = SHGetSpecialFolderLocation(CLng(frm.Handle), CSIDL, IDL)

        ' A zero return means the folder location was found. Any other value gives "".
        If r = 0 Then

            sPath = Space(MAX_PATH)

            r = SHGetPathFromIDList(IDL.mkid.cb, sPath)

            If r Then

                ' Keeps only the text before the first null character in the fixed-size buffer.
                fGetSpecialFolder = Left(sPath, InStr(sPath, vbNullChar) - 1) & ""

            Else

                fGetSpecialFolder = ""

            End If

        Else

            fGetSpecialFolder = ""

        End If

    End Function

    Public Sub WriteHttpDebugData(sData As String)

        Dim sFilename As String = ""

        Try

            ' Every entry ends with a line break so appended entries don't run together.
            If sData.EndsWith(vbCrLf) = False Then
                sData &= vbCrLf
            End If

            ' Entries carry only the time of day, not the date, and are appended to
            ' server_log.txt.
            SaveTextToFile(Now.ToLongTimeString & " : " & sData, GetAndCreateAppDataPath(True) & "server_log.txt", sFilename, True)

        Catch ex As Exception

            MsgBox(sFilename & " : " & ex.Message)

        End Try


    End Sub
    ''' <summary>
    ''' Appended to connection strings. The empty result leaves them unchanged, and the trailing ";"
    ''' lets more settings follow.
    ''' </summary>
    Public Function ReadOnlyString() As String
        If g_bReadOnly Then
            Return "Read Only=True;"
        Else
            Return ""
        End If
    End Function
    Public Function App_Path() As String

        Return AppDomain.CurrentDomain.BaseDirectory

    End Function

    Public Function ParseURL(ByVal sURL As String, ByVal sSection As String) As String


        ' does the URL parameter have the supplied section?

        Dim lStart As Integer = 0
        Dim lEnd As Integer = 0
        Dim sTemp As String = ""

        ' Each name must follow "&", "?" or "/" and be followed by "=", so a search for "id" does
        ' not match "userid=". Matching ignores case and only the first hit is used.
        lStart = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)

        If lStart <= 0 Then

            lStart = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)

            If lStart <= 0 Then

                lStart = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)

            End If

        End If

        ' The +2 skips the separator and the "=". For "a?id=5&x=1" and "id", the match is at 2, so
        ' the value starts at 6 and ends before the "&" at 7, giving "5". The value is not
        ' URL-decoded, and "" means the name was not found.
        If lStart > 0 Then

            ' move past the section name and its separators

            lStart = lStart + Len(sSection) + 2

            ' temporarily figure out at which point the Auth token should end

            lEnd = InStr(lStart, sURL, "&", CompareMethod.Text)


            ' if the Auth token is at the end of the URL, it has no left over parameters at the end

            If lEnd <= 0 Then lEnd = Len(sURL) + 1


            ' extract the Auth token only

            sTemp = Mid(sURL, lStart, lEnd - lStart)

        End If


        ' return the Auth token

        Return sTemp


    End Function

    Public Function GenerateManwayActivitySQL(ByVal iDoor As Integer) As String

        Dim sSQL_ManwayReport As String = ""



        ' The report window starts 14 hours before the time UtcNowForDBInsert returns.
        Dim dtDateTime As Date = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert.AddHours(-14)

        ' Any connection type other than MySQL or SQLite returns an empty string.
        Select Case g_iConnType

            Case modDatabase.DB_TYPES.MySQL

                ' The out row is the same user's very next activity after the in row, and only
                ' counts when it starts in the zone the in row ended in. Otherwise the LEFT JOIN
                ' leaves Out and Span null, and those rows sort by their in time.
                sSQL_ManwayReport = "SELECT CONCAT(SUBSTRING(first_name, 1, 1),'.',last_name) AS 'Name',DATE_FORMAT(badge_in.timestamp, '%H:%i') AS 'In'," &
                    "DATE_FORMAT(badge_out.timestamp, '%H:%i') AS 'Out', TIME_FORMAT(TIMEDIFF(badge_out.timestamp, badge_in.timestamp),'%H:%i') AS 'Span' " &
                    "FROM badge_activities AS badge_in " &
                    "LEFT JOIN badge_activities AS badge_out ON " &
                    "(badge_in.user_id = badge_out.user_id AND " &
                    "badge_in.timestamp < badge_out.timestamp AND " &
                    "badge_out.id = " &
                    "(SELECT id FROM badge_activities AS badge_inner WHERE badge_inner.timestamp > badge_in.timestamp AND " &
                    "badge_inner.user_id = badge_in.user_id ORDER BY badge_inner.timestamp LIMIT 1) AND " &
                    "badge_in.zone_end_id = badge_out.zone_start_id) " &
                    "LEFT JOIN users ON (users.id = badge_in.user_id) " &
                    "LEFT JOIN doors As door_in ON (door_in.id = badge_in.door_id) " &
                    "LEFT JOIN doors As door_out ON (door_out.id = badge_out.door_id) " &
                    "WHERE badge_in.deleted_at IS NULL AND " &
                    "badge_out.deleted_at IS NULL AND " &
                    "(badge_out.door_id = " & iDoor & " OR badge_in.door_id = " & iDoor & ") AND " &
                    "((DATE(badge_out.timestamp) >= str_to_date('" & dtDateTime.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','%m/%d/%Y %h:%i:%s %p')) OR " &
                    "(DATE(badge_in.timestamp) >= str_to_date('" & dtDateTime.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','%m/%d/%Y %h:%i:%s %p'))) " &
                    "ORDER BY if(badge_out.timestamp IS NULL,badge_in.timestamp,badge_out.timestamp) DESC"

            Case modDatabase.DB_TYPES.SQLite

                ' Same pairing as the MySQL query. Stored timestamps are shown in local time, and
                ' the cutoff is written as yyyy-MM-dd HH:mm:ss so DATETIME compares it as text in
                ' the same layout.
                sSQL_ManwayReport = "SELECT substr(first_name, 1, 1) || '.' || last_name AS 'Name',strftime('%H:%M', badge_in.timestamp,'localtime') AS 'In'," &
                    "strftime('%H:%M', badge_out.timestamp,'localtime') AS 'Out', strftime('%H:%M', (strftime('%s', badge_out.timestamp) - strftime('%s', badge_in.timestamp)), 'unixepoch') AS 'Span' " &
                    "FROM badge_activities badge_in " &
                    "LEFT JOIN badge_activities badge_out ON" &
                    "        (badge_in.user_id = badge_out.user_id AND" &
                    "         badge_in.timestamp < badge_out.timestamp AND" &
                    "         badge_out.id =" &
                    "         (SELECT id FROM badge_activities badge_inner WHERE badge_inner.timestamp > badge_in.timestamp AND" &
                    "                      badge_inner.user_id = badge_in.user_id ORDER BY badge_inner.timestamp LIMIT 1) AND" &
                    "         badge_in.zone_end_id = badge_out.zone_start_id)" &
                    " LEFT JOIN users ON (users.id = badge_in.user_id)" &
                    " LEFT JOIN doors As door_in ON (door_in.id = badge_in.door_id)" &
                    " LEFT JOIN doors As door_out ON (door_out.id = badge_out.door_id)" &
                    " WHERE badge_in.deleted_at IS NULL AND" &
                    "                  badge_out.deleted_at IS NULL AND" &
                    "                  (badge_out.door_id = " & iDoor & " OR badge_in.door_id = " & iDoor & ")" &
                    " AND ((DATETIME(badge_out.timestamp) >= DATETIME('" & dtDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "')) OR" &
                    " (DATETIME(badge_in.timestamp) >= DATETIME('" & dtDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "')))" &
                    " ORDER BY CASE WHEN badge_out.timestamp IS NULL THEN badge_in.timestamp ELSE badge_out.timestamp END DESC"

        End Select

        Return sSQL_ManwayReport

    End Function

    ''' <summary>
    ''' The text is hashed as UTF-16 bytes, so results only match other values made by this
    ''' function, not UTF-8 or SHA-256 hashes.
    ''' </summary>
    Public Function GenerateHash(ByVal SourceText As String) As String

        ' this function calls cMD5Crypt to generate an MD5 hash

        Dim Ue As New Text.UnicodeEncoding()

        Dim ByteSourceText() As Byte = Ue.GetBytes(SourceText)

        Dim ByteHash() As Byte = cMD5Crypt.RunMd5HashAsByteArray(ByteSourceText)

        Dim ByteHashText As String = Convert.ToBase64String(ByteHash)

        Return ByteHashText

    End Function

    ''' <summary>
    ''' The 32-byte SHA-256 digest of the UTF-8 bytes becomes a 44-character Base64 string ending in
    ''' "=".
    ''' </summary>
    Public Function GenerateSHA256Hash(ByVal SourceText As String) As String

        'Create a byte array from source data.  
        Dim ByteSourceText() As Byte = (New Text.UTF8Encoding).GetBytes(SourceText)

        Dim SHA As New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Dim hash As Byte() = SHA.ComputeHash(ByteSourceText)
        Return Convert.ToBase64String(hash)

    End Function

    ''' <summary>
    ''' Returns True only when a non-empty picture was drawn into the box. Errors are swallowed and
    ''' give False. A passed connection stays open for the caller, and trans must belong to that
    ''' connection.
    ''' </summary>
    Public Function LoadImageFromDB(ByVal iEmpID As Integer, ByVal pic As PictureBox, rec As System.Drawing.Rectangle, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As Boolean

        Dim bPassedConn As Boolean
        Dim m_DataReader As DbDataReader = Nothing

        Dim sSQL As String
        Dim bReturn As Boolean = False
        Dim m_Cmd As DbCommand = Nothing
        Try

            bPassedConn = (conn IsNot Nothing)

            ' Users with no picture return no rows, so the function returns False.
            sSQL = "SELECT CAST(pictures.picture AS BLOB) as picture, pictures.id FROM users left join pictures on pictures.id = users.picture_id WHERE users.id=" & iEmpID & " AND picture IS NOT NULL"

            If conn Is Nothing Then
                ' Opening its own connection adds "Read Only=True;" when g_bReadOnly is set.
                conn = NewDBConnection(g_sConn & ReadOnlyString, CType(-1, DB_TYPES))
                conn.Open()
            Else
                bPassedConn = True
            End If
            m_Cmd = NewDbCommand(sSQL, conn)

            If trans IsNot Nothing Then
                m_Cmd.Transaction = trans
            End If

            m_DataReader = m_Cmd.ExecuteReader()
            While m_DataReader.Read
                Dim arr() As Byte = m_DataReader("picture")
                ' An empty blob stops the loop and leaves the result False.
                If arr.Length = 0 Then
                    Exit While
                End If
                Dim mstr As New MemoryStream(arr)

                setImageIntoPicRect(New Drawing.Bitmap(mstr), pic, rec)

                bReturn = True
            End While
            m_DataReader.Close()
        Catch ex As Exception

        Finally
            If m_DataReader IsNot Nothing AndAlso Not m_DataReader.IsClosed Then
                m_DataReader.Close()
            End If
            ' Only a connection this function opened is closed here.
            If Not bPassedConn Then
                CloseCmdAndConn(m_Cmd, conn)
            End If
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' COUNT always returns one row. Any error is shown in a message box and the result is False.
    ''' </summary>
    Public Function DoAnyCompaniesExist() As Boolean

        Dim sSQL As String
        Dim bReturn As Boolean = False
        Dim m_Cmd As DbCommand = Nothing
        Dim m_DataReader As DbDataReader
        Dim conn As DbConnection = Nothing
        Try

            sSQL = "Select COUNT(id) as counter FROM companies"

            conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
            conn.Open()


            m_Cmd = NewDbCommand(sSQL, conn)
            m_DataReader = m_Cmd.ExecuteReader()

            m_DataReader.Read()

            If CInt(m_DataReader("counter").ToString) > 0 Then
                bReturn = True
            Else
                bReturn = False
            End If

            m_DataReader.Close()

        Catch ex As Exception
            MsgBox("Error accessing database: " & ex.Message)

        Finally
            CloseCmdAndConn(m_Cmd, conn)
        End Try

        Return bReturn

    End Function

End Module
