' Stores employee pictures, builds raw badge data from Wiegand formats, derives reader key
' encryption, and prints badges on a background thread, alongside shared enums and constants.
' StoreImageInDB writes a resized picture plus two derived images into pictures and points the
' user row at it, optionally inside the caller's connection and transaction. CalculateRawBadgeData
' takes a format name, such as the one getFormatFromBadgeType reads for a badge type, and turns a
' badge number and facility code into padded hex. XPEBadgePrinter parses one badge layout when its
' thread starts, then drains a locked queue of SQL queries, rendering the first returned row and
' printing it with up to three attempts.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Data.SQLite
Imports System.Messaging
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports System.Threading
Imports System.Data.Odbc
Imports Ralvaria.Alerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.EmailManager
Imports Ralvaria.Encryption
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.MetricsEvent
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modBaseConversions
Imports Ralvaria.Utilities.modByteFunctions
Imports Ralvaria.Utilities.modFileFunctions
Imports Ralvaria.Utilities.modGeneral
Imports XPressBadge.Controls
Imports XPressBadge.VM
Imports XPressReportsBackend.Utils.enums

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Updates the user's existing picture row or inserts a new one, then sets users.picture_id;
    ''' iPictureID returns the row used and sErr the failure text.
    ''' </summary>
    Public Function StoreImageInDB(bImageData() As Byte, iEmpID As Integer, ByRef iPictureID As Integer,
                                   Optional bIgnoreSize As Boolean = False, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        ' True means the caller supplied the connection, so it is reused and left open; False
        ' means one is opened here and closed in Finally.
        Dim bNewConn As Boolean = conn IsNot Nothing
        Dim da As DbDataAdapter = Nothing
        Dim dbCmd As DbCommand = Nothing
        StoreImageInDB = False

        Try
            ' Only reached when no connection was passed in, using the global connection string.
            If Not bNewConn Then
                conn = NewDBConnection(g_sConn)
                conn.Open()
            End If

            Dim sSQL As String = "SELECT pictures.id, picture, thumbnail, tiny, users.id as user_id FROM pictures JOIN users on users.picture_id = pictures.id WHERE users.id=" & iEmpID

            'Update existing record
            Dim dtPictures As DataRowCollection = GetDataRowsBySQL("SELECT pictures.id FROM pictures JOIN users on users.picture_id = pictures.id WHERE users.id=" & iEmpID, conn, trans, "")

            dbCmd = NewDbCommand("", conn)
            ' Enlisting the command keeps the picture write in the same transaction as the users
            ' update and the identity lookup.
            If trans IsNot Nothing Then dbCmd.Transaction = trans

            If dtPictures IsNot Nothing AndAlso dtPictures.Count > 0 Then
                dbCmd.CommandText = "UPDATE pictures SET thumbnails_created=1,picture = @picture, thumbnail = @thumbnail,tiny = @tiny, user_id = @user_id WHERE id = @lookup_id"
                dbCmd.Parameters.Add(NewDbParameter("@lookup_id", DbType.Int32))
                ' The found id overwrites whatever the caller passed, so the identity lookup below
                ' is skipped on updates.
                iPictureID = dtPictures(0).Item("id")
                dbCmd.Parameters("@lookup_id").Value = iPictureID
            Else
                ' The insert leaves iPictureID as passed in, so callers must pass -1 for the new
                ' identity to be fetched.
                dbCmd.CommandText = "INSERT INTO pictures (picture, thumbnail, tiny, thumbnails_created, user_id) VALUES (@picture, @thumbnail, @tiny,1, @user_id)"
            End If
            dbCmd.Parameters.Add(NewDbParameter("@picture", DbType.Binary))
            dbCmd.Parameters.Add(NewDbParameter("@thumbnail", DbType.Binary))
            dbCmd.Parameters.Add(NewDbParameter("@tiny", DbType.Binary))
            dbCmd.Parameters.Add(NewDbParameter("@user_id", DbType.Int32))

            ' Data over 1,000,000 bytes is passed through ConvertPictureToThumbnail with 1024 and
            ' 85 first, unless bIgnoreSize is set.
            If bIgnoreSize = False Then
                If bImageData.Length > 1000000 Then 'We have a serious picture
                    bImageData = ConvertPictureToThumbnail(bImageData, 1024, 85, False, Nothing, Nothing)
                End If
            End If

            dbCmd.Parameters("@picture").Value = bImageData
            ' Thumbnail and tiny images are built from bImageData after any reduction above, so
            ' all three columns come from the same stored data.
            dbCmd.Parameters("@thumbnail").Value = ConvertPictureToThumbnail(bImageData, g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality, False, Nothing, Nothing)
            dbCmd.Parameters("@tiny").Value = ConvertPictureToThumbnail(bImageData, 50, 80, True, Nothing, Nothing)
            dbCmd.Parameters("@user_id").Value = iEmpID

            dbCmd.ExecuteNonQuery()

            ' Reads the identity on the same connection and transaction so it belongs to the
            ' insert just executed.
            If iPictureID = -1 Then
                iPictureID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), "", conn, trans, sErr)
            End If

            'Always update the picture ID in users
            Dim sSQLUpdatePic As String = "update users set updated_at = NOW(), picture_id=" & iPictureID & " WHERE id=" & iEmpID

            ' Success is the helper returning zero or more for the users update; the picture write
            ' alone does not make the function True.
            StoreImageInDB = (ExecuteNonQuery(sSQLUpdatePic, sErr, conn, trans) >= 0)


        Catch ex As Exception
            ' Any exception, including one from opening the connection, gives False and a message
            ' in sErr, and the full text is logged.
            StoreImageInDB = False
            sErr = "Error saving image to database: " & ex.Message
            AddToAppSpecificDatabaseLog(GetExceptionText(ex))
        Finally
            ' Closes the connection only when this function opened it; a caller's connection only
            ' loses the command.
            If bNewConn = False Then
                CloseCmdAndConn(dbCmd, conn)
            ElseIf dbCmd IsNot Nothing Then
                dbCmd.Dispose()
            End If
            If da IsNot Nothing Then da.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Wiegand format name for a badge type, or an empty string when no undeleted row
    ''' matches or the column is null.
    ''' </summary>
    Public Function getFormatFromBadgeType(iBadgeTypeId As Integer, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As String
        getFormatFromBadgeType = ""
        ' Soft-deleted badge types are excluded, so their id yields an empty result, just like an
        ' unknown id.
        Dim objTable As DataTable = GetDataTableBySQL("SELECT wiegand_format_name FROM badge_types WHERE id = " & iBadgeTypeId & " AND deleted_at IS NULL", conn, trans, sErr)
        If objTable IsNot Nothing AndAlso objTable.Rows.Count > 0 Then
            getFormatFromBadgeType = NullToString(objTable.Rows(0)("wiegand_format_name"))
        End If
    End Function



    'This works with our reader and wiegand 26 bit
    Public Function CalculateRawBadgeData(sBadgeNo As String, iFacilityCode As Integer, sWiegandFormatName As String, Optional bAddLeadingOne As Boolean = True) As String
        ' An empty format name short-circuits to an empty result, which is what
        ' getFormatFromBadgeType returns for unknown badge types.
        If String.IsNullOrEmpty(sWiegandFormatName) Then Return ""

        Dim sBinary As String = ""
        Dim sHex As String = ""

        ' Formats are parsed from settings once, on first use, and kept in g_aWF for later calls.
        If g_aWF Is Nothing Then ReadWiegandFormats(g_Settings.WiegandFormatData)

        If g_aWF IsNot Nothing Then
            Dim sFormat As WIEGAND_FORMAT = Nothing

            ' Names compare exactly and the first match wins; with no match sFormat stays Nothing,
            ' the Fields access below raises inside the Try, and the result is empty.
            For i As Integer = 0 To g_aWF.Length - 1
                If g_aWF(i) IsNot Nothing AndAlso g_aWF(i).Format_Name = sWiegandFormatName Then
                    sFormat = g_aWF(i)
                    Exit For
                End If
            Next

            Dim iBitCount As Integer = 26
            ' The reader object is built with the fixed 26 shown and the full format list; only
            ' its CreateBinaryFromFormat is used here.
            Dim oWID As cWiegandBadgeInput = New cWiegandBadgeInput(cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, iBitCount, 1, g_aWF)

            Try
                ' A negative facility code is replaced by 1 before encoding.
                If iFacilityCode < 0 Then iFacilityCode = 1

                Dim iBadgeId As Long = -1

                'Default to ignore the Wiegand format to see if we can find an Employee ID in here
                Long.TryParse(sBadgeNo, iBadgeId)

                ' A hexadecimal "Employee No" field makes the badge number be re-read with
                ' CSIDL_DESKTOPFOLDER as the Convert.ToInt64 base; an unparsable string throws and
                ' yields an empty result.
                For Each wField In sFormat.Fields
                    If wField.Field_Name.Contains("Employee No") AndAlso wField.Read_Conversion = WIEGAND_READ_CONVERSIONS.READ_HEXADECIMAL Then
                        iBadgeId = Convert.ToInt64(sBadgeNo, CSIDL_DESKTOPFOLDER)
                        Exit For
                    End If
                Next

                ' A zero or negative id, including the 0 left by a failed decimal TryParse with no
                ' hex field, yields an empty string.
                If iBadgeId > 0 Then
                    sBinary = oWID.CreateBinaryFromFormat(iBadgeId, iFacilityCode, sFormat) '"0100100000000000000000" '22 bits for 26 bits format
                Else
                    Return ""
                End If

            Catch ex As Exception
                Return ""
            End Try

            '1 = Freedom255 format.   0 = Kantech Format (need to put a 0 in front to work correctly)
            If bAddLeadingOne Then sBinary = "1" & sBinary

            ' Hex is taken after the optional leading "1" is prefixed, so that bit counts toward
            ' both the hex and the padding length.
            sHex = Conversions.BinToHex(sBinary)


            'Now, the most complicated part, fill in zeros until we match the same length as the format
            Dim iFillZeros As Integer = 8 - sBinary.Length Mod 8
            'Update the byte length
            Dim iBitsTotalLength As Integer = (sBinary.Length + iFillZeros) / 8
            ' Padding always adds 1 to 8 bits, so a multiple of 8 still gains a byte. Example: 27
            ' bits gives 5 fill zeros, 4 bytes and an 8-character target; a 6-character sHex gets
            ' one "00".
            Dim iHexLength As Integer = sHex.Length
            If (iHexLength < (iBitsTotalLength * 2)) Then
                'Fill in some extra zeros
                For iFillCount As Integer = 0 To (iBitsTotalLength * 2 - iHexLength) / 2 - 1
                    ' Zeros are added as whole byte pairs on the left, which keeps the numeric
                    ' value unchanged.
                    sHex = "00" & sHex
                Next
            End If

            Return sHex
        End If

        ' Reached only when the format list is still Nothing after the load attempt.
        Return ""
    End Function

    ''' <summary>
    ''' Encrypts a key for a reader with a second key derived from that reader's credential and
    ''' guid; any missing input returns an empty string.
    ''' </summary>
    Private Function EncryptMifareKey(readerObj As ReaderData, sUnEncryptedKey As String) As String
        If readerObj Is Nothing OrElse String.IsNullOrEmpty(sUnEncryptedKey) OrElse
            String.IsNullOrEmpty(readerObj.credential) OrElse String.IsNullOrEmpty(readerObj.guid) Then Return ""
        ' Static, so one cAES256 instance is created on first call and reused by every later call.
        Static g_cEncryption As New Ralvaria.Encryption.cAES256

        ' The credential is encrypted with the guid, and its Base64 output is decoded and
        ' rewritten as hex to form the second argument for the final Encrypt.
        Dim sUnsimplefied As String = g_cEncryption.Encrypt(readerObj.credential, readerObj.guid)
        Dim sUnhexed As String = BytesToHexString(Convert.FromBase64String(sUnsimplefied)).ToString()

        Return g_cEncryption.Encrypt(sUnEncryptedKey, sUnhexed)
    End Function


    ''' <summary>
    ''' Explicit values 0 to 3 describe the result of a credential check.
    ''' </summary>
    Public Enum CredentialResponse
        INVALID = 0
        VALID = 1
        SERVER_BUSY = 2
        BAD_REQUEST = 3
    End Enum

    ''' <summary>
    ''' Node kinds numbered from 0, so GROUP is 4.
    ''' </summary>
    Public Enum TREEVIEW_NODE
        ZONE = 0
        DOOR
        READER
        USER
        GROUP
    End Enum


    ''' <summary>
    ''' Owns one STA print thread for a single badge layout; callers queue SQL queries with RunPrint
    ''' and stop it with Close.
    ''' </summary>
    Private Class XPEBadgePrinter
        Private m_dvBadgePrinting As DrawingViewer
        Public sPrintSettings As System.Drawing.Printing.PageSettings

        Private m_tThreadedPrint As Thread

        ''' <summary>
        ''' Set while the print thread is alive; it drops back to False when the layout fails to
        ''' parse or the loop exits.
        ''' </summary>
        Public bRunning As Boolean
        Private bExit As Boolean

        Private m_sBadgeLayout As String = ""
        Private m_bmpToPrint As Bitmap = Nothing

        Private m_sConnString As String = ""
        Private m_sConnType As String = ""

        ''' <summary>
        ''' Pending queries, oldest first; every add and removal is done under a lock on this list
        ''' because RunPrint and the print thread both touch it.
        ''' </summary>
        Private lstPrintJobs As New List(Of String)

        ''' <summary>
        ''' Set by PrintThisPage and polled by the print loop to confirm a page was actually drawn.
        ''' </summary>
        Private m_bHasPrinted As Boolean = False

        Public Delegate Sub ToPrinterDelegate(ByVal sProvider As String, ByVal sConnString As String, ByVal sQuery As String, settings As System.Drawing.Printing.PageSettings)
        Public ReadOnly Property BadgeLayout As String
            Get
                Return m_sBadgeLayout
            End Get
        End Property

        ''' <summary>
        ''' Starts the print thread at once, so the layout is parsed as soon as the object exists.
        ''' </summary>
        Sub New(ByVal sConnString As String, sConnType As String, l As WriteLogDelegate, ByVal sBadgeLayout As String, ByVal ps As System.Drawing.Printing.PageSettings)
            sPrintSettings = ps

            Me.m_sBadgeLayout = sBadgeLayout
            Me.m_sConnString = sConnString
            Me.m_sConnType = sConnType

            m_tThreadedPrint = New Thread(AddressOf RunPrintLoop)
            ' Must be set before Start, because a running thread's apartment cannot be changed;
            ' the DrawingViewer is created on this thread.
            m_tThreadedPrint.SetApartmentState(ApartmentState.STA)
            m_tThreadedPrint.Name = "Print Badges Thread"
            m_tThreadedPrint.Start()

        End Sub

        Public Sub SetLayout()
            Dim sBadge As String = "Setting Badge Layout"
            AddToAppSpecificDatabaseLog(sBadge, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
        End Sub

        ''' <summary>
        ''' Only queues the query; printing happens later on the print thread, in order of arrival.
        ''' </summary>
        Public Sub RunPrint(ByVal sBadgeQuery As String)
            SyncLock lstPrintJobs
                lstPrintJobs.Add(sBadgeQuery)
            End SyncLock
            Dim sBadge As String = "Running Print on DataRow"
            AddToAppSpecificDatabaseLog(sBadge, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
        End Sub


        ''' <summary>
        ''' Parses the layout once, then loops every 300 ms, taking one queued query per pass until
        ''' bExit is set.
        ''' </summary>
        Private Sub RunPrintLoop(ByVal o As Object)
            Dim sErr As String = ""
            Dim bSuccess As Boolean = False
            Dim sBadge As String = "Starting Badge Printing Loop"
            AddToAppSpecificDatabaseLog(sBadge, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)

            bRunning = True
            Threading.Thread.Sleep(300)

            Try
                ' Viewer initialisation and layout parsing run once; any failure ends the thread
                ' and later queued jobs are never printed.
                If m_dvBadgePrinting Is Nothing Then
                    m_dvBadgePrinting = New DrawingViewer
                    m_dvBadgePrinting.InitializeComponent()
                End If

                'Parse Badge
                m_dvBadgePrinting.ClearBadge()
                bSuccess = m_dvBadgePrinting.Parse(m_sBadgeLayout, sErr, "XPressEntry")
                If Not bSuccess Then
                    AddToAppSpecificDatabaseLog("Error Parsing Badge Data: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                    bRunning = False

                    Exit Sub
                End If

            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Initializing DrawingViewer: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                bRunning = False
                Exit Sub
            End Try

            Do
                ' Count is read outside the lock; the removal itself is locked, so two threads
                ' never take the same entry.
                If lstPrintJobs.Count > 0 Then
                    Dim sQuery As String
                    SyncLock lstPrintJobs
                        sQuery = lstPrintJobs.Item(0)
                        lstPrintJobs.RemoveAt(0)
                    End SyncLock

                    ' Up to three attempts per query, numbered 0 to 2 in the log; only an
                    ' exception causes another attempt.
                    For i As Integer = 0 To 2
                        Dim bHasError As Boolean = False

                        AddToAppSpecificDatabaseLog(sPrintSettings.PrinterSettings.PrinterName & " Printing badge (Attempt " & i & ") for Query: " & sQuery, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
                        If Not String.IsNullOrEmpty(sQuery) Then
                            Try
                                Dim dt As DataTable = GetDataTableBySQL(sQuery, Nothing, Nothing, sErr)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        Dim dt1 As New DataTableSelect(dt)
                                        Dim dr As DataRowSelect = dt1.DefaultView.Item(0).Row

                                        ' The previous bitmap is disposed before a new one
                                        ' replaces it, since PrintThisPage reads this field.
                                        If m_bmpToPrint IsNot Nothing Then m_bmpToPrint.Dispose()
                                        m_bmpToPrint = m_dvBadgePrinting.ToBitmap(dr, True, g_Settings.BadgePrintResolution)

                                        Using pd As New System.Drawing.Printing.PrintDocument()
                                            ' The handler draws m_bmpToPrint and sets
                                            ' m_bHasPrinted, which the wait below checks.
                                            AddHandler pd.PrintPage, AddressOf PrintThisPage

                                            pd.PrinterSettings = sPrintSettings.PrinterSettings
                                            pd.DefaultPageSettings = sPrintSettings
                                            m_bHasPrinted = False
                                            pd.Print()
                                        End Using

                                        ' Polls 250 ms at a time; after the fifth sleep (about
                                        ' 1.25 s) without a drawn page, the attempt is treated as
                                        ' failed.
                                        Dim iPrTimeOut As Integer = 0
                                        bSuccess = True
                                        While m_bHasPrinted = False
                                            Threading.Thread.Sleep(250)
                                            iPrTimeOut += 1
                                            If iPrTimeOut > 4 Then
                                                bSuccess = False
                                                Exit While
                                            End If
                                        End While
                                        If Not bSuccess Then
                                            ' Thrown into the Catch below, which marks the attempt
                                            ' as an error so the loop retries.
                                            Throw New Exception("No Badge was sent to printer in time allotted.  Did we spit out a blank Badge?")
                                        End If
                                        bSuccess = True
                                        AddToAppSpecificDatabaseLog("Ran through print.  Exiting loop.", LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
                                        Exit For
                                    Else
                                        ' An empty result or a failed query is logged but is not
                                        ' an error, so the job is dropped with no retry.
                                        AddToAppSpecificDatabaseLog("No Rows Returned from Query: " & sQuery, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
                                    End If
                                Else
                                    AddToAppSpecificDatabaseLog("Query execution failed: " & sQuery, LOG_TYPE.DEBUG, LOG_SOURCE.DESKTOP)
                                End If
                            Catch ex As Exception
                                bHasError = True
                                Dim sEx As String = GetExceptionText(ex, 14)
                                If ex.InnerException IsNot Nothing Then
                                    sEx = sEx & vbCrLf & GetExceptionText(ex.InnerException, 14)
                                End If
                                AddToAppSpecificDatabaseLog("Error Retrieving Spitting out badge data. " & vbCrLf & m_sConnType & vbCrLf &
                                                            "Query:" & sQuery & vbCrLf &
                                                            "Error: " & sEx,
                                                            LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                            End Try
                        End If
                        ' Success, no rows and a failed query all leave bHasError False and end
                        ' the retries.
                        If bHasError = False Then
                            Exit For
                        Else
                            If i = 2 Then
                                AddToAppSpecificDatabaseLog("We tried Printing and got errors 3 times", LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                            End If
                        End If
                    Next
                End If

                ' Checked after each pass, so Close waits for at most the current job; entries
                ' still queued are not printed.
                If bExit Then
                    Exit Do
                End If
                Threading.Thread.Sleep(300)
            Loop

            bRunning = False
        End Sub

        ''' <summary>
        ''' Draws the prepared bitmap at the page origin and flags the page as printed for the
        ''' waiting loop.
        ''' </summary>
        Private Sub PrintThisPage(ByVal o As Object, e As System.Drawing.Printing.PrintPageEventArgs)
            e.Graphics.DrawImage(m_bmpToPrint, New System.Drawing.PointF(0.0F, 0.0F))
            m_bHasPrinted = True
        End Sub


        ''' <summary>
        ''' Signals the loop and waits for it, skipping the join when called from the print thread
        ''' itself to avoid waiting on itself.
        ''' </summary>
        Public Sub Close()
            bExit = True
            If m_tThreadedPrint IsNot Nothing AndAlso m_tThreadedPrint IsNot Thread.CurrentThread Then
                m_tThreadedPrint.Join()
            End If
            Finalize()

            If m_dvBadgePrinting IsNot Nothing Then
                m_dvBadgePrinting = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Explicit codes 0 to 15 for operating system versions.
    ''' </summary>
    Public Enum OS_VERSION As Integer
        UNKNOWN = 0
        WINDOWS_3_1 = 1
        WINDOWS_95 = 2
        WINDOWS_98 = 3
        WINDOWS_98_SECOND = 4
        WINDOWS_ME = 5
        WINDOWS_NT_3_51 = 6
        WINDOWS_NT_4 = 7
        WINDOWS_2000 = 8
        WINDOWS_XP = 9
        WINDOWS_2003 = 10
        WINDOWS_VISTA = 11
        WINDOWS_2008 = 12
        WINDOWS_7 = 13
        WINDOWS_CE = 14
        UNIX = 15
    End Enum

    ''' <summary>
    ''' Values equal the matching HTTP status codes.
    ''' </summary>
    Public Enum ResponseCodes
        HTTP_OK = 200
        HTTP_NOTFOUND = 404
        HTTP_SERVERERROR = 500
    End Enum

    Public Enum LIST_LOAD As Integer
        LL_ACTIVITIES_EXIST = 1
        LL_NO_ACTIVITIES_EXIST = -100
    End Enum

    ''' <summary>
    ''' Ordinal indexes 0 to 6 for the recent-activity time filters.
    ''' </summary>
    Public Enum RECENT_FILTER_TIME As Integer
        FIVEMINS = 0
        FIFTEENMINS = 1
        ONEHOUR = 2
        FOURHOURS = 3
        TWELVEHOURS = 4
        ONEDAY = 5
        SEVENDAYS = 6
    End Enum

    Public Enum CBO_FILTER As Integer
        CF_OCCUPANTS
        CF_ACTIVITY
    End Enum

    ''' <summary>
    ''' NONE is -1 and distinct from 0, which means no reader was detected.
    ''' </summary>
    Public Enum SMARTCARD_READER_TYPE As Integer
        NONE = -1
        READER_NOT_DETECTED = 0
        PCSC_READER = 1
        ICLASS_READER = 2
        GAO_READER = 3
        AT_HF_READER_360 = 4
        XPRESS_PROX = 5
        AT_HF_READER_346 = 6
        ICLASS_SE_READER = 7
        MIFARE_ANDROID = 8
    End Enum

End Module

''' <summary>
''' Shared highlight colours, mode enums and fixed strings for the entry application.
''' </summary>
Public Module modXPressEntryConstants
    ''' <summary>
    ''' Stored as ARGB integers with full alpha, since Color.FromArgb with three values sets alpha
    ''' to 255.
    ''' </summary>
    Public OCCUPANT_HIGHLIGHT_1 As Int32 = Color.FromArgb(255, 255, 153).ToArgb()
    Public OCCUPANT_HIGHLIGHT_2 As Int32 = Color.FromArgb(255, 215, 118).ToArgb()
    Public OCCUPANT_HIGHLIGHT_3 As Int32 = Color.FromArgb(255, 99, 99).ToArgb()
    ''' <summary>
    ''' Value 11 is unused; these numbers differ from StartupMode for the same names, so the two
    ''' enums cannot be cast into each other.
    ''' </summary>
    Public Enum EntryMode
        MODE_NOTSET = -1
        MODE_EXIT = 0
        MODE_ENTRY = 1
        MODE_LOGIN = 2
        MODE_MUSTER = 3
        MODE_MUSTER_ONLY = 4
        MODE_SETTINGS = 5
        MODE_ENROLLMENT = 6
        MODE_CERTIFICATES = 7
        MODE_VERIFICATION = 8
        MODE_FREEDOM_ENTRY = 9
        MODE_FREEDOM_EXIT = 10
        MODE_AUTO_ENTRY_EXIT = 12
        MODE_DOOR_CHANGE = 13
        MODE_ZONE_CHANGE = 14
    End Enum

    ''' <summary>
    ''' MODE_SETTINGS is 3 here but 5 in EntryMode; convert modes by name, not by number.
    ''' </summary>
    Public Enum StartupMode
        MODE_EXIT = 0
        MODE_ENTRY = 1
        MODE_AUTO_ENTRY_EXIT = 2
        MODE_SETTINGS = 3
        MODE_ENROLLMENT = 4
        MODE_MUSTER = 6
        MODE_VERIFICATION = 7
        MODE_EVENTS = 8
        MODE_FREEDOM_ENTRY = 9
        MODE_FREEDOM_EXIT = 10
        MODE_MULTI_USER = 12
        MODE_ENTRY_EXIT_ITEM = 13
        MODE_LIVE_VALIDATION = 14
    End Enum

    Public Enum PolyTable
        DOOR = 1
        READER = 2
        ZONE = 3
    End Enum


    ''' <summary>
    ''' Reads WF.INI from the path the helper returns, joined with no separator, so that path must
    ''' already end in one.
    ''' </summary>
    Public Function DEFAULT_WIEGAND() As String
        Dim sFile As String = GetApplicationExecutablePath() & "WF.INI"

        DEFAULT_WIEGAND = GetFileContents(sFile, "")
    End Function

    ''' <summary>
    ''' Fixed strings for the application's functions.
    ''' </summary>
    Public Const APP_FUNCTIONS_ENTRY_EXIT As String = "Entry / Exit"
    Public Const APP_FUNCTIONS_MUSTER As String = "Muster"
    Public Const APP_FUNCTIONS_EVENTS As String = "Events"
    Public Const APP_FUNCTIONS_QUESTIONNAIRE As String = "Questionnaire"
    Public Const APP_FUNCTIONS_ALARMS As String = "Alarms"

End Module
