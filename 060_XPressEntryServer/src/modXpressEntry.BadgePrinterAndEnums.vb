' Provides a background badge printer, photo storage with derived thumbnails, Wiegand raw badge
' data calculation, MIFARE key encryption and several shared enums and structures. Callers pass
' SQL queries to XPEBadgePrinter.RunPrint, which adds them to a locked queue. A dedicated STA
' thread parses the badge layout once, then takes each query in turn, renders the first returned
' row to a bitmap and sends it through a PrintDocument whose PrintPage handler sets a completion
' flag. Close sets the exit flag and joins that thread, so the job in progress finishes first.
' StoreImageInDB and the Wiegand helpers use the shared database and settings helpers, and they
' share no state with the printer.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports Ralvaria.Certificates
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Email
Imports Ralvaria.Encryption
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports XPressBadge.Controls
Imports XPressBadge.VM
Imports XPressEntry
Imports XPressEntry.Models

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Owns one print thread for its lifetime. Each queued SQL query produces at most one printed
    ''' badge, built from the first row the query returns.
    ''' </summary>
    Private Class XPEBadgePrinter
        ''' <summary>
        ''' Created, initialized and parsed on the print thread only. It is not touched before
        ''' RunPrintLoop runs.
        ''' </summary>
        Private m_dvBadgePrinting As DrawingViewer = Nothing
        Public sPrintSettings As System.Drawing.Printing.PageSettings
        Private m_tThreadedPrint As Threading.Thread = Nothing
        ''' <summary>
        ''' True while the loop is alive. It is set to False when layout parsing fails, when
        ''' initialization throws, or after an exit request.
        ''' </summary>
        Public bRunning As Boolean
        ''' <summary>
        ''' Set only by Close and checked once per pass of the loop. A pending job is therefore
        ''' finished before the thread ends.
        ''' </summary>
        Private bExit As Boolean

        ' *****************************************************************************
        'Subroutine:    Sub New
        ' Description:  creates an instance of this class
        ' Parameters:   l as WriteLogDelegate:     sub for writing to log
        ' Returns:      None
        ' *****************************************************************************
        Sub New(ByVal sConnString As String, ByVal sConnType As String, l As Logging.WriteLogDelegate, ByVal sBadgeLayout As String, ps As System.Drawing.Printing.PageSettings)
            ' Fields must be assigned before Start, because the new thread reads the layout and
            ' settings at once.
            sPrintSettings = ps
            m_sBadgeLayout = sBadgeLayout
            m_sConnString = sConnString
            m_sConnType = sConnType
            ' RunPrintLoop takes an Object parameter, so this uses the parameterized thread form.
            ' Start with no argument passes Nothing.
            m_tThreadedPrint = New Threading.Thread(AddressOf RunPrintLoop)
            ' DrawingViewer is created and used on this thread, and UI components of this kind
            ' need a single-threaded apartment.
            m_tThreadedPrint.SetApartmentState(Threading.ApartmentState.STA)
            m_tThreadedPrint.Name = "Print Badges Thread"
            m_tThreadedPrint.Start()
        End Sub

        Private m_sBadgeLayout As String = ""
        ReadOnly Property BadgeLayout As String
            Get
                Return m_sBadgeLayout
            End Get
        End Property

        Private m_bmpToPrint As Bitmap = Nothing
        Private m_sConnString As String = ""
        Private m_sConnType As String = ""
        ''' <summary>
        ''' FIFO queue of badge queries. Both RunPrint and the loop lock on the list itself, so
        ''' adding and removing a job cannot interleave.
        ''' </summary>
        Private lstPrintJobs As New List(Of String)
        Private Sub RunPrintLoop(o As Object)
            Dim sErr As String = ""
            Dim bSuccess As Boolean = False

            AddToAppSpecificDatabaseLog("Starting Badge Printing Loop", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
            bRunning = True
            ' Short delay before building the viewer. bRunning is already True during this wait.
            Threading.Thread.Sleep(300)

            Try
                If (m_dvBadgePrinting Is Nothing) Then
                    m_dvBadgePrinting = New DrawingViewer
                    m_dvBadgePrinting.InitializeComponent()
                End If
                m_dvBadgePrinting.ClearBadge()
                ' The layout is parsed once per thread. A changed layout needs a new
                ' XPEBadgePrinter instance.
                bSuccess = m_dvBadgePrinting.Parse(m_sBadgeLayout, sErr, "XPressEntry")

                ' On a parse failure the thread ends with bRunning False. Jobs queued after that
                ' are never consumed.
                If Not bSuccess Then
                    AddToAppSpecificDatabaseLog("Error Parsing Badge Data: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                    bRunning = False
                    Return
                End If
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Initializing DrawingViewer: " & vbNewLine & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                bRunning = False
                Return
            End Try
            ' Polls every 300 ms and takes at most one job per pass.
            Do
                If lstPrintJobs.Count > 0 Then
                    Dim sBadgeQuery As String
                    SyncLock lstPrintJobs
                        ' The oldest query is removed under the lock, so jobs print in the order
                        ' they were added.
                        sBadgeQuery = lstPrintJobs(0)
                        lstPrintJobs.RemoveAt(0)
                    End SyncLock
                    ' Up to three attempts, with iCnt values 0, 1 and 2. Only an exception sets
                    ' bError and causes a retry. An empty query, a failed query or zero rows ends
                    ' the job after a single attempt.
                    For iCnt As Integer = 0 To 2
                        Dim bError As Boolean = False
                        AddToAppSpecificDatabaseLog(sPrintSettings.PrinterSettings.PrinterName & " Printing badge (Attempt " & iCnt & ") for Query: " & sBadgeQuery, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
                        If (Not String.IsNullOrEmpty(sBadgeQuery)) Then
                            Try
                                Dim dtBadgeData As DataTable = GetDataTableBySQL(sBadgeQuery, Nothing, Nothing, sErr)

                                If (Not dtBadgeData Is Nothing) Then
                                    If dtBadgeData.Rows.Count > 0 Then
                                        Dim dtsBadgeData As New DataTableSelect(dtBadgeData)
                                        ' Only the first row of the result is rendered, and any
                                        ' extra rows are ignored.
                                        Dim drBadgeDataRow As DataRowSelect = dtsBadgeData.DefaultView(0).Row
                                        ' The previous bitmap is disposed before it is replaced,
                                        ' so only one rendered badge is held at a time.
                                        If m_bmpToPrint IsNot Nothing Then m_bmpToPrint.Dispose()
                                        m_bmpToPrint = m_dvBadgePrinting.ToBitmap(drBadgeDataRow, True, g_Settings.BadgePrintResolution)
                                        Using printDoc As New System.Drawing.Printing.PrintDocument
                                            AddHandler printDoc.PrintPage, AddressOf PrintThisPage
                                            printDoc.PrinterSettings = sPrintSettings.PrinterSettings
                                            printDoc.DefaultPageSettings = sPrintSettings
                                            ' Reset before Print so the wait below sees only the
                                            ' PrintPage call for this document.
                                            m_bHasPrinted = False
                                            printDoc.Print()
                                        End Using

                                        Dim intX As Integer = 0
                                        bSuccess = True
                                        ' Waits for PrintThisPage to set the flag, checking every
                                        ' 250 ms. After the fifth check intX reaches 5, which is
                                        ' greater than 4, so the wait gives up after about 1.25 s
                                        ' and throws.
                                        While Not m_bHasPrinted
                                            Threading.Thread.Sleep(250)
                                            intX += 1
                                            If intX > 4 Then
                                                bSuccess = False
                                                Exit While
                                            End If
                                        End While
                                        If Not bSuccess Then
                                            ' This throw is caught below and marks the attempt as
                                            ' an error, so the badge is retried.
                                            Throw New Exception("No Badge was sent to printer in time allotted.  Did we spit out a blank Badge?")
                                        End If
                                        bSuccess = True
                                        AddToAppSpecificDatabaseLog("Ran through print.  Exiting loop.", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
                                        ' A successful print ends the retry loop at once.
                                        Exit For
                                    Else
                                        AddToAppSpecificDatabaseLog("No Rows Returned from Query: " & sBadgeQuery, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
                                    End If
                                Else
                                    AddToAppSpecificDatabaseLog("Query execution failed: " & sBadgeQuery, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
                                End If
                            Catch ex As Exception
                                'Possibly Network Connection failure...
                                bError = True
                                ' The outer and inner exception texts are combined so that
                                ' database or network causes appear in one log entry.
                                Dim sInnerError As String = GetExceptionText(ex, 14)
                                If Not (ex.InnerException Is Nothing) Then
                                    sInnerError = sInnerError & vbNewLine & GetExceptionText(ex.InnerException, 14)
                                End If
                                AddToAppSpecificDatabaseLog("Error Retrieving Spitting out badge data. " & vbNewLine & m_sConnType & vbNewLine & "Query:" & sBadgeQuery & vbNewLine & "Error: " & sInnerError, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                            End Try
                        End If
                        If bError Then
                            ' Logged only after the third failed attempt. The job is then dropped
                            ' and is not queued again.
                            If iCnt = 2 Then
                                AddToAppSpecificDatabaseLog("We tried Printing and got errors 3 times", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                            End If
                        Else
                            Exit For
                        End If
                    Next

                End If
                ' Exit is checked after a job is handled, so Close waits for any badge being
                ' printed.
                If bExit Then
                    Exit Do
                End If
                Threading.Thread.Sleep(300)
            Loop
            bRunning = False
        End Sub


        Private m_bHasPrinted As Boolean = False
        Private Sub PrintThisPage(o As Object, e As System.Drawing.Printing.PrintPageEventArgs)
            ' Draws the bitmap rendered for the current job at the page's top-left corner. The
            ' page settings passed to the constructor decide its placement on the card.
            e.Graphics.DrawImage(m_bmpToPrint, New PointF(0, 0))
            m_bHasPrinted = True
        End Sub

        ''' <summary>
        ''' Blocks until the print loop sees bExit and returns, which can take up to one full print
        ''' with retries. It skips the join when called from the print thread itself, which would
        ''' otherwise wait on itself forever.
        ''' </summary>
        Public Sub Close()
            bExit = True
            If m_tThreadedPrint IsNot Nothing AndAlso m_tThreadedPrint IsNot Threading.Thread.CurrentThread Then
                m_tThreadedPrint.Join()
            End If
            Me.Finalize()
            If Not m_dvBadgePrinting Is Nothing Then
                m_dvBadgePrinting = Nothing
            End If
        End Sub

        Delegate Sub ToPrinterDelegate(sProvider As String, sConnString As String, sQuery As String, settings As System.Drawing.Printing.PageSettings)


        ''' <summary>
        ''' Only writes a log entry. The layout stays fixed to the value given to the constructor.
        ''' </summary>
        Public Sub SetLayout()
            AddToAppSpecificDatabaseLog("Setting Badge Layout", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
        End Sub

        ''' <summary>
        ''' Queues the query and returns at once. Printing happens later on the print thread, and
        ''' the caller gets no result or error back.
        ''' </summary>
        Public Sub RunPrint(sBadgeQuery As String)
            SyncLock lstPrintJobs
                lstPrintJobs.Add(sBadgeQuery)
            End SyncLock
            AddToAppSpecificDatabaseLog("Running Print on DataRow", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.DESKTOP)
        End Sub

    End Class

    ''' <summary>
    ''' Stores a user's photo together with two smaller versions, then points users.picture_id at
    ''' the row. Returns False and fills sErr on any exception.
    ''' </summary>
    Public Function StoreImageInDB(bImageData() As Byte, iEmpID As Integer, ByRef iPictureID As Integer, Optional bIgnoreSize As Boolean = False, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        ' True when the caller supplied a connection. In that case the caller keeps ownership, and
        ' only the command is disposed in Finally.
        Dim bConnClosed As Boolean = (conn IsNot Nothing)
        Dim adptr As DbDataAdapter = Nothing
        Dim cmd As DbCommand = Nothing
        Dim bStored As Boolean = False
        Try
            If Not bConnClosed Then
                conn = NewDBConnection(g_sConn)
                conn.Open()
            End If

            Dim sSQL = "SELECT pictures.id, picture, thumbnail, tiny, users.id as user_id FROM pictures JOIN users on users.picture_id = pictures.id WHERE users.id=" & iEmpID

            ' Looks up the picture row already linked to this user, if there is one.
            sSQL = "SELECT pictures.id FROM pictures JOIN users on users.picture_id = pictures.id WHERE users.id=" & iEmpID
            Dim dtrEmp As DataRowCollection = GetDataRowsBySQL(sSQL, conn, trans)

            cmd = NewDbCommand("", conn)
            If (Not trans Is Nothing) Then cmd.Transaction = trans

            ' If the user has a picture, that row is updated in place and its id is returned
            ' through iPictureID. Otherwise a new row is inserted.
            If dtrEmp IsNot Nothing AndAlso dtrEmp.Count > 0 Then
                cmd.CommandText = "UPDATE pictures SET thumbnails_created=1,picture = @picture, thumbnail = @thumbnail,tiny = @tiny, user_id = @user_id WHERE id = @lookup_id"
                cmd.Parameters.Add(NewDbParameter("@lookup_id", DbType.Int32))
                iPictureID = dtrEmp(0).Item("id")
                cmd.Parameters("@lookup_id").Value = iPictureID
            Else
                cmd.CommandText = "INSERT INTO pictures (picture, thumbnail, tiny, thumbnails_created, user_id) VALUES (@picture, @thumbnail, @tiny,1, @user_id)"
            End If
            cmd.Parameters.Add(NewDbParameter("@picture", DbType.Binary))
            cmd.Parameters.Add(NewDbParameter("@thumbnail", DbType.Binary))
            cmd.Parameters.Add(NewDbParameter("@tiny", DbType.Binary))
            cmd.Parameters.Add(NewDbParameter("@user_id", DbType.Int32))

            ' Images over 1,000,000 bytes are converted before storage unless bIgnoreSize is set.
            ' The thumbnail and tiny versions are then made from the converted image.
            If Not bIgnoreSize AndAlso bImageData.Length > 1000000 Then
                'Shrink down more
                bImageData = ConvertPictureToThumbnail(bImageData, 1024, 85)
            End If
            cmd.Parameters("@picture").Value = bImageData
            cmd.Parameters("@thumbnail").Value = ConvertPictureToThumbnail(bImageData, g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality)
            cmd.Parameters("@tiny").Value = ConvertPictureToThumbnail(bImageData, 50, 80, True)
            cmd.Parameters("@user_id").Value = iEmpID
            cmd.ExecuteNonQuery()
            ' After an insert the new id is read back only when the caller passed -1. Callers must
            ' pass -1 to learn the new id.
            If iPictureID = -1 Then
                iPictureID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), "", conn, trans, sErr)
            End If

            sSQL = "update users set updated_at = NOW(), picture_id=" & iPictureID & " WHERE id=" & iEmpID
            ' Success means the users update did not report a negative count. A user id with no
            ' matching row still counts as stored.
            bStored = ExecuteNonQuery(sSQL, sErr, conn, trans) >= 0
        Catch ex As Exception
            bStored = False
            sErr = "Error saving image to database: " & ex.Message
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        Finally
            If Not bConnClosed Then
                CloseCmdAndConn(cmd, conn)
            ElseIf cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If adptr IsNot Nothing Then adptr.Dispose()
        End Try
        Return bStored
    End Function

    ''' <summary>
    ''' Returns the Wiegand format name of a badge type that is not deleted. It returns an empty
    ''' string when there is no row or the value is null, and CalculateRawBadgeData then returns an
    ''' empty string too.
    ''' </summary>
    Function getFormatFromBadgeType(ByVal iBadgeTypeId As Integer, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As String
        Dim sFD As String = ""
        Dim sSql As String = "SELECT wiegand_format_name FROM badge_types WHERE id = " & iBadgeTypeId & " AND deleted_at IS NULL"
        Dim dtData As DataTable = GetDataTableBySQL(sSql, conn, trans, sErr)
        If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
            sFD = NullToString(dtData.Rows(0).Item("wiegand_format_name"), "")
        End If

        Return sFD
    End Function

    ''' <summary>
    ''' Selects which filter a combo box applies.
    ''' </summary>
    Public Enum CBO_FILTER
        CF_OCCUPANTS
        CF_ACTIVITY
    End Enum
    ''' <summary>
    ''' Result codes of a list load. A negative value means no activities exist.
    ''' </summary>
    Public Enum LIST_LOAD
        LL_ACTIVITIES_EXIST = 1
        LL_NO_ACTIVITIES_EXIST = -100
    End Enum

    ''' <summary>
    ''' Kind of smart card reader in use. NONE and READER_NOT_DETECTED are separate states.
    ''' </summary>
    Public Enum SMARTCARD_READER_TYPE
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
    Public Enum TREEVIEW_NODE
        ZONE
        DOOR
        READER
        USER
        GROUP
    End Enum

    ''' <summary>
    ''' Time windows for recent activity filters, listed from shortest to longest.
    ''' </summary>
    Public Enum RECENT_FILTER_TIME
        FIVEMINS
        FIFTEENMINS
        ONEHOUR
        FOURHOURS
        TWELVEHOURS
        ONEDAY
        SEVENDAYS
    End Enum

    ''' <summary>
    ''' HTTP status codes used in responses.
    ''' </summary>
    Public Enum ResponseCodes
        HTTP_OK = 200
        HTTP_NOTFOUND = 404
        HTTP_SERVERERROR = 500
    End Enum

    ''' <summary>
    ''' Outcome of a credential check.
    ''' </summary>
    Public Enum CredentialResponse
        INVALID = 0
        VALID = 1
        SERVER_BUSY = 2
        BAD_REQUEST = 3
    End Enum

    ''' <summary>
    ''' Operating system identifiers, numbered in order starting from UNKNOWN at 0.
    ''' </summary>
    Public Enum OS_VERSION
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
    ''' Shell item ID layout. ITEMIDLIST below wraps a single SHITEMID.
    ''' </summary>
    Public Structure SHITEMID
        Public cb As Long
        Public abID As Byte
    End Structure

    Public Structure ITEMIDLIST
        Public mkid As SHITEMID
    End Structure

    ''' <summary>
    ''' Builds the hex credential string a reader would report for a badge number and facility code
    ''' under the named Wiegand format. Returns an empty string for a blank format name, an
    ''' unparsable badge number, a number of zero or less, or any exception.
    ''' </summary>
    Public Function CalculateRawBadgeData(sBadgeNo As String, iFacilityCode As Integer, sWiegandFormatName As String, Optional bAddLeadingOne As Boolean = True) As String
        If String.IsNullOrEmpty(sWiegandFormatName) Then Return ""

        Dim sDLBin As String = ""
        Dim sDLHex As String = ""
        ' Wiegand formats are loaded from settings the first time they are needed and then reused.
        If modWiegandFormats.g_aWF Is Nothing Then
            ReadWiegandFormats(g_Settings.WiegandFormatData)
        End If
        If Not modWiegandFormats.g_aWF Is Nothing Then
            Dim WF_Used As WIEGAND_FORMAT = Nothing
            For intCnt As Integer = 0 To modWiegandFormats.g_aWF.Length - 1
                If Not (modWiegandFormats.g_aWF(intCnt) Is Nothing) Then
                    If modWiegandFormats.g_aWF(intCnt).Format_Name = sWiegandFormatName Then
                        WF_Used = modWiegandFormats.g_aWF(intCnt)
                        Exit For
                    End If
                End If
            Next
            Dim iTotalBits As Integer = 26
            Dim cWB As New cWiegandBadgeInput(cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, iTotalBits, 1, g_aWF)
            Try
                ' A negative facility code is replaced with 1.
                If iFacilityCode < 0 Then iFacilityCode = 1
                Dim lBadgeNo As Int64 = -1
                ' TryParse leaves 0 on failure, which makes the function return an empty string
                ' below unless the hex path sets a value.
                Int64.TryParse(sBadgeNo, lBadgeNo)
                For Each wf As WIEGAND_FIELD In WF_Used.Fields
                    ' If the format reads the employee number field as hexadecimal, the badge
                    ' number is parsed as hex. An invalid hex string throws here, and the function
                    ' returns an empty string.
                    If wf.Field_Name.Contains("Employee No") AndAlso wf.Read_Conversion = WIEGAND_READ_CONVERSIONS.READ_HEXADECIMAL Then
                        lBadgeNo = Convert.ToInt64(sBadgeNo, 16)
                        Exit For
                    End If
                Next
                If lBadgeNo > 0 Then
                    sDLBin = cWB.CreateBinaryFromFormat(lBadgeNo, iFacilityCode, WF_Used)
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
            'We need to estimate what Credentials will be returned.  
            '   First we add a 1 at the beginning and then convert to Hex and then we estimate how many bytes would be used
            'Prepend 1 bit
            If bAddLeadingOne Then
                ' The leading 1 bit is prepended before the hex conversion.
                sDLBin = "1" & sDLBin
            End If
            'Convert to hex
            sDLHex = modBaseConversions.Conversions.BinToHex(sDLBin)
            'Round up to nearest byte
            Dim iHexCharsNeeded As Integer = (8 - (sDLBin.Length Mod 8)) Mod 8
            'Number of bytes
            Dim iByteCnt As Integer = (sDLBin.Length + iHexCharsNeeded) / 8
            ' Example: 26 data bits plus the leading 1 make 27 bits. (8 - 27 Mod 8) Mod 8 = 5 and
            ' (27 + 5) / 8 = 4 bytes, so 8 hex characters are expected. A 7-character BinToHex
            ' result gets one "0" prepended.
            Dim iHexCharCnt As Integer = sDLHex.Length
            If iHexCharCnt < (iByteCnt * 2) Then 'Should end up with something like TS + Emp No (2 words) + facility code (1 word) + end ts 
                'Need to pad to the left
                For intX As Integer = 0 To ((iByteCnt * 2) - iHexCharCnt) - 1
                    sDLHex = "0" & sDLHex
                Next
            End If
            Return sDLHex
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Encrypts a MIFARE key for one reader. Returns an empty string when the reader or any of its
    ''' inputs is missing.
    ''' </summary>
    Private Function EncryptMifareKey(readerObj As ReaderData, sUnEncryptedKey As String) As String
        If readerObj Is Nothing OrElse String.IsNullOrEmpty(sUnEncryptedKey) OrElse String.IsNullOrEmpty(readerObj.credential) OrElse String.IsNullOrEmpty(readerObj.guid) Then
            Return ""
        End If
        'In electron front end, the key decryption is done with a key of the credential received from the supa_readers table
        'In this process here, the credential has been stored already in encrypted format and readerObj.credential holds an encrypted value
        'So, we first, decrypt this credential with the guid of the reader and then again, get the original value--> which is an key
        'that is used for decrypting the real key. This is same as in electron front end.
        Static cAES As New cAES256
        ' The per-reader key is made by AES-encrypting the stored credential with the reader guid,
        ' then base64-decoding the result and writing it as hex. The Static cAES instance is
        ' created once and shared by every call.
        Dim sKey As String = BytesToHexString(Convert.FromBase64String(cAES.Encrypt(readerObj.credential, readerObj.guid))).ToString()
        Dim sEncrypted As String = cAES.Encrypt(sUnEncryptedKey, sKey)

        Return sEncrypted
    End Function

End Module
