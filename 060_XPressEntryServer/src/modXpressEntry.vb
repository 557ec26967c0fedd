' Holds the server's shared global state and helpers: settings, debug and read-only flags,
' constants, Win32 imports for temp and special-folder paths, URL query parsing, SQL text for a
' door's in/out activity, text hashing, loading a user's picture from the database into a
' PictureBox, and a company-count check. The database helpers build connections from g_sConn;
' LoadImageFromDB also appends ReadOnlyString(), so setting g_bReadOnly before calling it changes
' how its own connection is opened. When a caller supplies a connection, LoadImageFromDB uses it
' and leaves it open.
Option Explicit On

Imports System.Runtime.InteropServices
Imports XPressEntryDatabase
Imports XPressEntryServer.modXpressEntry
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modByteFunctions
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports XPressReports

Partial Public Module modXpressEntry
    Public sRoot As String
    Public sStart As String
    Public g_sFileDefaultSQLiteDB As String

    Public Const MAX_PATH As Integer = 260

    Public g_ENCCSVENCODING As Encoding = Encoding.UTF8

    Public g_EquipmentTreeNode As TreeNode

    ''' <summary>
    ''' The subquery returns a badge id only when the user row has at least one badge, so the clause
    ''' is true exactly for users with one or more badges; LIMIT 1 stops the lookup at the first
    ''' match.
    ''' </summary>
    Public Const USERS_WITHOUT_BADGES_WHERE_CLAUSE As String = "((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"

    Public Const CSIDL_DESKTOP As Integer = 0
    Public Const CSIDL_PROGRAMS As Integer = 2
    Public Const CSIDL_CONTROLS As Integer = 3
    Public Const CSIDL_PRINTERS As Integer = 4
    Public Const CSIDL_DOCUMENTS As Integer = 5
    Public Const CSIDL_FAVORITES As Integer = 6
    Public Const CSIDL_STARTUP As Integer = 7
    Public Const CSIDL_RECENT As Integer = 8
    Public Const CSIDL_SENDTO As Integer = 9
    Public Const CSIDL_BITBUCKET As Integer = 10
    Public Const CSIDL_STARTMENU As Integer = 11
    Public Const CSIDL_DESKTOPFOLDER As Integer = 16
    Public Const CSIDL_DRIVES As Integer = 17
    Public Const CSIDL_NETWORK As Integer = 18
    Public Const CSIDL_NETHOOD As Integer = 19
    Public Const CSIDL_FONTS As Integer = 20
    Public Const CSIDL_SHELLNEW As Integer = 21

    Public Const ENTER_STRING As String = "1"
    Public Const EXIT_STRING As String = "0"

    Public Const EMPLOYEE_LIST_DT_SORT As String = "last_name ASC"
    Public Const NON_EMPLOYEE_LIST_DT_SORT As String = "name ASC"

    ''' <summary>
    ''' GetTempPathA writes an ANSI path into the caller's pre-sized string buffer and returns the
    ''' number of characters written.
    ''' </summary>
    Public Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Long
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpDest As IntPtr, ByRef lpSource As String, ByVal lBytes As Long)
    Public Declare Function SHGetSpecialFolderLocation Lib "Shell32.dll" (ByVal hwndOwner As Long, ByVal nFolder As Long, ByRef pidl As ITEMIDLIST) As Long
    Public Declare Function SHGetPathFromIDList Lib "Shell32.dll" Alias "SHGetPathFromIDListA" (ByVal pidl As Long, ByVal pszPath As String) As Long

    Public g_Settings As cProgramSettings = Nothing

    Public g_xpr As IXPressReports = Nothing

    Public g_iCurrentEventID As Integer = -1

    Public g_bDebugHTTPServer As Boolean = False

    Public g_bDebugRFID As Boolean = False

    Public g_bDebugBadgePrinting As Boolean = False

    Public bUseAppPathForData As Boolean = False

    ''' <summary>
    ''' Read by ReadOnlyString, which LoadImageFromDB appends to its connection string.
    ''' </summary>
    Public g_bReadOnly As Boolean = False

    Private g_SharedConnection As DbConnection = Nothing

    Private oRunPrintingLockObject As Object = New Object

    Private lstBadgePrinters As New SynchronizedCollection(Of XPEBadgePrinter)

    ''' <summary>
    ''' The parameter is untyped, so it arrives as Object and is handed to the late-bound
    ''' FileSystemObject. Returns True only when this call created the folder and False when it
    ''' already existed; errors from CreateFolder are not caught here.
    ''' </summary>
    Public Function CreateNewFolder(sPath) As Object
        Dim FSO As Object

        FSO = CreateObject("Scripting.FileSystemObject")
        If Not FSO.FolderExists(sPath) Then
            FSO.CreateFolder(sPath)
            CreateNewFolder = True
        Else
            CreateNewFolder = False
        End If

        FSO = Nothing
    End Function
    Public Function GetWindowsTempPath() As String
        Dim sTemp As String
        Dim lReturn As String

        ' A 255-space buffer is passed for the API to fill. Cutting at the last backslash drops
        ' the unused padding, so a filled buffer of "C:\Temp\" followed by filler yields
        ' "C:\Temp\". With no backslash, InStrRev gives 0 and the result is "".
        sTemp = Space(255)
        lReturn = GetTempPath(255, sTemp)
        sTemp = Mid(sTemp, 1, InStrRev(sTemp, "\"))
        GetWindowsTempPath = sTemp
    End Function

    Public Function fGetSpecialFolder(ByVal CSIDL As Long, frm As Form) As String
        Dim IDL As ITEMIDLIST
        Dim r As Long
        Dim sPath As String

        fGetSpecialFolder = ""
        ' The form's window handle is the owner. A return of 0 means the folder location was
        ' found; any other value leaves the result "".
        r = SHGetSpecialFolderLocation(frm.Handle, CSIDL, IDL)
        If (r = 0) Then
            sPath = Space(MAX_PATH)
            r = SHGetPathFromIDList(IDL.mkid.cb, sPath)
            If (r <> 0) Then
                ' The API result is null-terminated inside the MAX_PATH buffer, so everything from
                ' the first Chr(0) onward is dropped.
                fGetSpecialFolder = Ralvaria.Utilities.modByteFunctions.Left(sPath, InStr(sPath, Chr(0), CompareMethod.Binary) - 1)
            End If
        End If
        If fGetSpecialFolder Is Nothing Then
            fGetSpecialFolder = ""
        End If
    End Function


    ''' <summary>
    ''' Appends one timestamped line to server_log.txt in the app data folder, adding CRLF first
    ''' when missing so entries never run together.
    ''' </summary>
    Public Sub WriteHttpDebugData(sData As String)
        Dim sFuncName As String = ""

        Try
            If Not sData.EndsWith(vbCrLf) Then
                sData = sData & vbCrLf
            End If


            Ralvaria.Utilities.modFileFunctions.SaveTextToFile(DateAndTime.Now.ToLongTimeString & " : " & sData, Ralvaria.Utilities.modGeneral.GetAndCreateAppDataPath(True) & "server_log.txt", sFuncName, True)
        Catch ex As Exception
            ' sFuncName starts empty and is passed into SaveTextToFile; whatever it holds
            ' afterwards prefixes the exception text in the message box.
            MsgBox(sFuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a Read Only String that can be appended to database connection strings if g_bReadOnly is set.  
    ''' If g_bReadOnly is False, then "" is returned.
    ''' Otherwise, "Read Only=True;" is returned 
    ''' Note that ";" is appended to the value as necessary to create syntactically valid database connection strings.
    ''' </summary>
    ''' <returns></returns>
    Public Function ReadOnlyString() As String
        If g_bReadOnly Then
            Return "Read Only=True;"
        Else
            Return ""
        End If
    End Function


    Public Function App_Path() As String
        Return System.AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Returns the value of a name=value pair, matched case-insensitively, or "" when the name is
    ''' absent. It looks for the name after "&amp;" first, then "?", then "/". Requiring a delimiter
    ''' keeps "id" from matching inside "userid=".
    ''' </summary>
    Public Function ParseURL(ByVal sURL As String, ByVal sSection As String) As String
        Dim iPos As Integer
        Dim iLen As Integer
        Dim sResult As String
        Dim iTemp As Integer

        sResult = ""
        iPos = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If iPos <= 0 Then
            iPos = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)

            If iPos <= 0 Then
                iPos = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
            End If
        End If

        If iPos > 0 Then
            ' Skips the delimiter, the name and "=". For "/door?id=5&mode=x" and "id", "?id=" is
            ' at 6, so the value starts at 10. The next "&" is at 11, giving length 1 and "5".
            iPos = iPos + (Len(sSection) + 2)
            iTemp = InStr(iPos, sURL, "&", CompareMethod.Text)

            ' With no "&" after the value, it runs to the end of the URL.
            If iTemp <= 0 Then
                iTemp = Len(sURL) + 1
            End If
            iLen = iTemp - iPos
            sResult = Mid(sURL, iPos, iLen)
        End If

        ParseURL = sResult
    End Function

    ''' <summary>
    ''' Builds SQL that pairs each badge activity with the same user's next activity, provided the
    ''' later one starts in the zone where the first ended. It keeps pairs touching door iDoor, with
    ''' either timestamp inside the window, newest first. Unpaired entries still appear with empty
    ''' Out and Span because of the LEFT JOIN. Returns "" for database types other than MySQL and
    ''' SQLite.
    ''' </summary>
    Public Function GenerateManwayActivitySQL(iDoor As Integer) As String
        Dim t As String = ""
        ' The cutoff is 14 hours before the database UTC "now" helper's value, formatted into the
        ' SQL as a literal.
        Dim dt As Date = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert().AddHours(-14)

        ' The cutoff is written with the invariant culture as "MM/dd/yyyy hh:mm:ss tt", and
        ' str_to_date reads it back with the matching 12-hour pattern. This keeps the text the
        ' same on any machine locale. Name is the first letter of the first name, a dot, then the
        ' last name.
        If g_iConnType = DB_TYPES.MYSQL Then
            t = "SELECT CONCAT(SUBSTRING(first_name, 1, 1),'.',last_name) AS 'Name'," &
                "DATE_FORMAT(badge_in.timestamp, '%H:%i') AS 'In'," &
                "DATE_FORMAT(badge_out.timestamp, '%H:%i') AS 'Out', " &
                "TIME_FORMAT(TIMEDIFF(badge_out.timestamp, badge_in.timestamp),'%H:%i') AS 'Span' " &
                "FROM badge_activities AS badge_in " &
                "LEFT JOIN badge_activities AS badge_out ON (badge_in.user_id = badge_out.user_id AND badge_in.timestamp < badge_out.timestamp AND badge_out.id = (SELECT id FROM badge_activities AS badge_inner WHERE badge_inner.timestamp > badge_in.timestamp AND badge_inner.user_id = badge_in.user_id ORDER BY badge_inner.timestamp LIMIT 1) AND badge_in.zone_end_id = badge_out.zone_start_id) " &
                "LEFT JOIN users ON (users.id = badge_in.user_id) " &
                "LEFT JOIN doors As door_in ON (door_in.id = badge_in.door_id) " &
                "LEFT JOIN doors As door_out ON (door_out.id = badge_out.door_id) " &
                "WHERE badge_in.deleted_at IS NULL AND " &
                "badge_out.deleted_at IS NULL AND " &
                "(badge_out.door_id = " & iDoor & " OR badge_in.door_id = " & iDoor & ") " &
                "AND ((DATE(badge_out.timestamp) >= str_to_date('" & dt.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','%m/%d/%Y %h:%i:%s %p')) " &
                "OR (DATE(badge_in.timestamp) >= str_to_date('" & dt.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','%m/%d/%Y %h:%i:%s %p'))) " &
                "ORDER BY if(badge_out.timestamp IS NULL,badge_in.timestamp,badge_out.timestamp) DESC"
        ElseIf g_iConnType = DB_TYPES.SQLITE Then
            ' In and Out are shown in local time. Span turns the seconds between the two
            ' timestamps into an epoch time and prints only its hours and minutes, so 5400 seconds
            ' shows as 01:30. A span of 24 hours or more wraps around.
            t = "SELECT substr(first_name, 1, 1) || '.' || last_name AS 'Name'," &
                "strftime('%H:%M', badge_in.timestamp,'localtime') AS 'In'," &
                "strftime('%H:%M', badge_out.timestamp,'localtime') AS 'Out', " &
                "strftime('%H:%M', (strftime('%s', badge_out.timestamp) - strftime('%s', badge_in.timestamp)), 'unixepoch') AS 'Span' " &
                "FROM badge_activities badge_in " &
                "LEFT JOIN badge_activities badge_out ON        (badge_in.user_id = badge_out.user_id AND         badge_in.timestamp < badge_out.timestamp AND         badge_out.id =         (SELECT id FROM badge_activities badge_inner WHERE badge_inner.timestamp > badge_in.timestamp AND                      badge_inner.user_id = badge_in.user_id ORDER BY badge_inner.timestamp LIMIT 1) AND         badge_in.zone_end_id = badge_out.zone_start_id) " &
                "LEFT JOIN users ON (users.id = badge_in.user_id) " &
                "LEFT JOIN doors As door_in ON (door_in.id = badge_in.door_id) " &
                "LEFT JOIN doors As door_out ON (door_out.id = badge_out.door_id) " &
                "WHERE badge_in.deleted_at IS NULL AND " &
                "                 badge_out.deleted_at IS NULL AND " &
                "                 (badge_out.door_id = " & iDoor & " OR badge_in.door_id = " & iDoor & ") " &
                "AND ((DATETIME(badge_out.timestamp) >= DATETIME('" & dt.ToString("yyyy-MM-dd HH:mm:ss") & "')) " &
                "OR (DATETIME(badge_in.timestamp) >= DATETIME('" & dt.ToString("yyyy-MM-dd HH:mm:ss") & "'))) " &
                "ORDER BY CASE WHEN badge_out.timestamp IS NULL THEN badge_in.timestamp " &
                "ELSE badge_out.timestamp END DESC"
        End If

        Return t

    End Function
    ''' <summary>
    ''' Encodes the text as UTF-16 (UnicodeEncoding) before hashing. The same text therefore hashes
    ''' differently here than it would from UTF-8 bytes, and stored values must be compared with
    ''' this exact routine.
    ''' </summary>
    Public Function GenerateHash(SourceText As String) As String
        'Create a byte array from source data.
        Dim tmpSource As Byte() = New UnicodeEncoding().GetBytes(SourceText)
        'Compute hash based on source data.
        Dim tmpHash As Byte() = Ralvaria.Encryption.cMD5Crypt.RunMd5HashAsByteArray(tmpSource)
        Return Convert.ToBase64String(tmpHash)
    End Function
    ''' <summary>
    ''' UTF-8 bytes go through SHA-256. The 32-byte digest becomes a 44-character Base64 string.
    ''' </summary>
    Public Function GenerateSHA256Hash(SourceText As String) As String
        Dim utfEncoding As UTF8Encoding = New UTF8Encoding
        Dim bytesToHash() As Byte = utfEncoding.GetBytes(SourceText)
        Dim sha As New System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim hash() As Byte = sha.ComputeHash(bytesToHash)
        Return System.Convert.ToBase64String(hash)

    End Function

    ''' <summary>
    ''' Finds the user's picture through users.picture_id and draws each non-empty blob into pic,
    ''' fitted to rec. Returns True only if at least one image was set. Every exception is
    ''' swallowed, so a failed query or a bad image gives False.
    ''' </summary>
    Public Function LoadImageFromDB(ByVal iEmpID As Integer, ByVal pic As PictureBox, ByVal rec As Rectangle, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim sSql As String
        Dim rdr As DbDataReader = Nothing
        Dim cmd As DbCommand = Nothing
        ' Closing is skipped for a caller-supplied connection, and the caller's transaction is
        ' attached to the command. The caller keeps ownership of both.
        Dim bConnectionAlreadyOpen As Boolean = If(conn Is Nothing, False, True)

        Dim bReadImage As Boolean = False

        Try

            sSql = "SELECT CAST(pictures.picture AS BLOB) as picture, pictures.id FROM users left join pictures on pictures.id = users.picture_id WHERE users.id=" & iEmpID & " AND picture IS NOT NULL"
            If conn Is Nothing Then
                conn = NewDBConnection(g_sConn & ReadOnlyString(), DB_TYPES.UNSPECIFIED)
                conn.Open()
            Else
                bConnectionAlreadyOpen = True
            End If
            cmd = NewDbCommand(sSql, conn)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            rdr = cmd.ExecuteReader

            While rdr.Read
                Dim byteData() As Byte = CType(rdr("picture"), Byte())
                ' An empty blob ends reading at once; images already drawn from earlier rows stay
                ' and the result is unchanged.
                If byteData.Length = 0 Then
                    Exit While
                Else
                    Dim imageStream = New IO.MemoryStream(byteData)
                    Dim thisImage As Image = New Bitmap(imageStream)
                    Ralvaria.Forms.modImageProcessing.setImageIntoPicRect(thisImage, pic, rec)
                    bReadImage = True
                End If
            End While
            rdr.Close()

        Catch ex As Exception

        Finally
            ' Needed when an exception left the reader open, since the Try block closes it only on
            ' the success path.
            If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                rdr.Close()
            End If
            If Not bConnectionAlreadyOpen Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try

        Return bReadImage
    End Function

    ''' <summary>
    ''' Returns True when the companies table has at least one row. On any database error it shows a
    ''' message box and returns False, so "no companies" and "could not check" give the same result.
    ''' </summary>
    Public Function DoAnyCompaniesExist() As Boolean
        Dim sSql As String
        Dim rdr As DbDataReader
        Dim cmd As DbCommand
        Dim conn As DbConnection

        Dim bRetval As Boolean = False
        Try

            sSql = "Select COUNT(id) as counter FROM companies"
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            cmd = NewDbCommand(sSql, conn)
            rdr = cmd.ExecuteReader
            rdr.Read()
            If CInt(rdr("counter").ToString) > 0 Then
                bRetval = True
            Else
                bRetval = False
            End If
            rdr.Close()

        Catch ex As Exception
            MsgBox("Error accessing database: " & ex.Message)
        Finally
            CloseCmdAndConn(cmd, conn)
        End Try

        Return bRetval
    End Function

End Module
