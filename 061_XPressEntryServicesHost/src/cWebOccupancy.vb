' Hosts a web service that serves hazard-zone occupancy pages, occupant CSV downloads and static
' image and script files. StartHost builds the one shared ServiceHost, first closing an opened
' one. It adds a WebHttpBinding endpoint on the given port, with optional Basic authentication
' through the supplied validator and the supplied certificate, then opens the host; StopHost
' aborts or closes it and clears the shared field. BaseRoute lists the zones the caller's login
' may see, and GetOccupancy and DownloadOccupancy render one zone's occupants as HTML or CSV, both
' from GetOccupantsDataTable. Log text leaves the class only through the LoggedEvent event.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Security
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Web
Imports System.Windows
Imports DataManagerBase
Imports System.IdentityModel.Selectors
Imports System.Security.Principal
Imports System.Threading
Imports System.Security.Permissions

''' <summary>
''' Multiple concurrency with no synchronization context lets requests run in parallel on WCF worker
''' threads instead of being marshalled to the thread that opened the host; exception details are
''' sent back to clients inside faults.
''' </summary>
<ServiceBehavior(IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class cWebOccupancy
    Implements IWebOccupancy


    ''' <summary>
    ''' Raised only by RaiseLoggedEvent; when no handler is attached the message is simply dropped.
    ''' </summary>
    Public Event LoggedEvent(ByVal sEvent As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)

    ''' <summary>
    ''' Shared, so the process has at most one occupancy host no matter how many instances exist;
    ''' StartHost replaces it and StopHost sets it back to Nothing.
    ''' </summary>
    Private Shared OccupancyServiceHost As ServiceHost = Nothing

    Sub New()

    End Sub


    ''' <summary>
    ''' With iSSLPort zero or negative no endpoint is added here, and the endpoint log at the end
    ''' lists whatever endpoints the description holds. The Faulted and Closed events are raised on
    ''' the instance that calls this method.
    ''' </summary>
    Public Sub StartHost(ByVal iSSLPort As Integer, ByVal basicAuthenticator As UserNamePasswordValidator, ByVal cert As X509Certificate2)

        If OccupancyServiceHost IsNot Nothing AndAlso OccupancyServiceHost.State = CommunicationState.Opened Then
            OccupancyServiceHost.Close()
        End If


        ' Built from the type rather than an instance, so WCF creates the cWebOccupancy objects
        ' that serve requests itself.
        OccupancyServiceHost = New ServiceHost(GetType(cWebOccupancy))
        If iSSLPort > 0 Then

            ' Mono's WCF binds no certificate to an HTTP listener: there plain HTTP is the nearest it serves.
            Dim bMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            Dim binding_https = New WebHttpBinding(If(bMono, WebHttpSecurityMode.None, WebHttpSecurityMode.Transport))

            ' Int32.MaxValue, the largest size the binding accepts, so request bodies are limited
            ' only to about 2 GB.
            binding_https.MaxReceivedMessageSize = 2147483647


            binding_https.Security.Mode = If(bMono, WebHttpSecurityMode.None, WebHttpSecurityMode.Transport)
            If basicAuthenticator IsNot Nothing Then
                ' Basic makes the transport demand a user name and password, which reach the
                ' custom validator registered further down.
                binding_https.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic


            Else

                binding_https.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
            End If

            Dim webEndpS As ServiceEndpoint = OccupancyServiceHost.AddServiceEndpoint(GetType(IWebOccupancy), binding_https, If(bMono, "http", "https") & "://localhost:" & iSSLPort & "/")


            ' Automatic format selection lets WCF answer in XML or JSON according to the request's
            ' Accept header or content type.
            Dim ssb = New WebHttpBehavior() With {
                .AutomaticFormatSelectionEnabled = True
            }

            webEndpS.Behaviors.Add(ssb)

        End If

        AddHandler OccupancyServiceHost.Faulted, AddressOf OccupancyServiceHost_Faulted
        AddHandler OccupancyServiceHost.Closed, AddressOf OccupancyServiceHost_Closed

        If basicAuthenticator IsNot Nothing Then
            Dim sc2 As ServiceCredentials = New ServiceCredentials()

            ' Custom mode hands every Basic credential to the supplied validator instead of
            ' Windows accounts.
            sc2.UserNameAuthentication.UserNamePasswordValidationMode = UserNamePasswordValidationMode.Custom
            sc2.UserNameAuthentication.CustomUserNamePasswordValidator = basicAuthenticator
            OccupancyServiceHost.Description.Behaviors.Add(sc2)

        End If


        ' The certificate is assigned even when no HTTPS endpoint was added or no authenticator
        ' was given.
        OccupancyServiceHost.Credentials.ServiceCertificate.Certificate = cert
        RaiseLoggedEvent("Certificate for Occupancy set to " & Ralvaria.Encryption.modX509Cert.PrintCertInfo(cert), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)


        Try
            OccupancyServiceHost.Open()
        Catch
            ' Abort releases whatever Open had acquired, and the rethrow lets the caller see the
            ' failure; the shared field still refers to the aborted host.
            OccupancyServiceHost.Abort()
            Throw
        End Try

        Dim sEndpoints As String = ""
        For Each endpoint In OccupancyServiceHost.Description.Endpoints
            sEndpoints &= String.Format("{0} ({1})", endpoint.Address.ToString(), endpoint.Binding.Name) & vbCrLf
        Next

        RaiseLoggedEvent("The Occupancy service is running and is listening on:" & vbCrLf & sEndpoints, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

    End Sub

    ''' <summary>
    ''' Must follow StartHost, because the shared field is used without a Nothing check.
    ''' </summary>
    Public Overridable Sub StopHost()

        ' WCF's Close throws on a faulted communication object, so a faulted host is aborted
        ' instead.
        If OccupancyServiceHost.State = CommunicationState.Faulted Then
            OccupancyServiceHost.Abort()
        Else
            OccupancyServiceHost.Close()
        End If

        ' Clearing the field lets the next StartHost build a fresh host.
        OccupancyServiceHost = Nothing

    End Sub

    Public Sub OccupancyServiceHost_Faulted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseLoggedEvent("Occupancy Service Host Faulted " & e.ToString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)

    End Sub

    Public Sub OccupancyServiceHost_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseLoggedEvent("Occupancy Service Host Closed " & e.ToString, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)

    End Sub

    Private Sub SetResponseContentTypeToHtml()
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/html"
    End Sub

    Public Function FavIcon() As System.IO.Stream Implements IWebOccupancy.FavIcon
        ' set the content type to image/x-icon
        WebOperationContext.Current.OutgoingResponse.ContentType = "image/x-icon"
        Return New System.IO.MemoryStream(Ralvaria.Utilities.modByteFunctions.ConvertIconToByteArray(My.Resources.FAVICON))

    End Function

    Public Sub RaiseLoggedEvent(ByVal sVal As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)

        RaiseEvent LoggedEvent(sVal, lvl)


    End Sub


    ''' <summary>
    ''' Reads the Occupancy.html template under the application folder and fills its placeholders
    ''' with the configured zone terms and an HTML table of zones with current occupant counts.
    ''' </summary>
    Public Function BaseRoute() As System.IO.Stream Implements IWebOccupancy.BaseRoute

        SetResponseContentTypeToHtml()

        Dim sHtml As String = IO.File.ReadAllText(Ralvaria.Utilities.modGeneral.GetAppPath() & "\web\occupancy\Occupancy.html")

        Dim sLogin As String = ""
        ' This default makes the zone query's WHERE clause false, so a request without a login, a
        ' login with no zones or a failed lookup lists no zones.
        Dim sPertToLogin As String = " AND 0 "

        Try
            ' The primary identity name is the user name that passed Basic authentication; a
            ' missing security context throws here and lands in the Catch.
            sLogin = System.ServiceModel.OperationContext.Current.ServiceSecurityContext.PrimaryIdentity.Name
            If String.IsNullOrEmpty(sLogin) = False Then

                ' Unions zones reached through group membership with zones assigned to the user
                ' directly, skipping soft-deleted rows at every join; UNION also removes duplicate
                ' ids.
                Dim sSQL2 As String = "SELECT zones.id from zones " &
    " INNER JOIN groups_zones ON groups_zones.zone_id = zones.id AND groups_zones.deleted_at IS NULL " &
    "INNER JOIN groups_users ON groups_users.group_id = groups_zones.group_id AND groups_users.deleted_at IS NULL INNER JOIN groups ON groups_users.group_id = groups.id  AND groups.deleted_at IS NULL " &
    " INNER JOIN users ON groups_users.user_id = users.id  WHERE users.deleted_at IS NULL AND zones.deleted_at IS NULL and users.login=@login " &
    "UNION " &
    " SELECT zones.id from zones " &
    " INNER JOIN users_zones ON users_zones.zone_id = zones.id AND users_zones.deleted_at IS NULL INNER JOIN users ON users_zones.user_id = users.id " &
    " WHERE users.deleted_at IS NULL AND zones.deleted_at IS NULL and users.login=@login"
                Dim sErr As String = ""
                Dim loginParams As List(Of System.Data.Common.DbParameter) = New List(Of System.Data.Common.DbParameter)
                loginParams.Add(Ralvaria.DatabaseSync.modDatabase.NewDbParameter("login", DbType.String, sLogin, -1))
                Dim dtProfTable As DataTable = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL(sSQL2, loginParams, Nothing, Nothing, sErr)
                Dim dtProf As DataRowCollection = Nothing
                If dtProfTable IsNot Nothing Then dtProf = dtProfTable.Rows
                If dtProf IsNot Nothing AndAlso dtProf.Count > 0 Then
                    ' Zone ids 3 and 7 give "AND zones.id IN (3,7," and, after the trailing comma
                    ' is trimmed and the bracket closed, "AND zones.id IN (3,7)".
                    sPertToLogin = "AND zones.id IN ("
                    For Each row As DataRow In dtProf
                        sPertToLogin &= Ralvaria.Utilities.modGeneral.NullToString(row(0), "") & ","
                    Next
                    sPertToLogin = sPertToLogin.TrimEnd(",")
                    sPertToLogin &= ")"
                End If
            End If
        Catch ex As Exception
            ' Each request runs on an instance of its own, which no LoggedEvent handler reaches.
            AddToAppSpecificDatabaseLog("Occupancy zone permission lookup failed for login '" & sLogin & "': " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING, Ralvaria.Utilities.Logging.LOG_SOURCE.SYSTEM)
        End Try


        Dim sWhereZones As String = " order by name asc"


        ' Only hazard zones, those with a nonzero is_hazard_area, are listed, sorted by name.
        Dim sql2 As String = "SELECT * from zones where deleted_at IS NULL AND is_hazard_area <> 0 " & sPertToLogin & sWhereZones
        Dim sErr2 As String = ""
        ' When this query fails and returns Nothing, no table header is written, yet the closing
        ' tags below still are, because bError stays False.
        Dim dt As DataRowCollection = Ralvaria.DatabaseSync.modDatabase.GetDataRowsBySQL(sql2, Nothing, Nothing, sErr2, -1)

        Dim sSB As New StringBuilder
        Dim bError As Boolean = False
        If dt IsNot Nothing Then
            sSB.AppendLine("<table id=""customers""><THEAD><tr><th>Name</th><th>Occupants</th></tr></THEAD><tbody>")
            For Each row As DataRow In dt
                Dim sName As String = Ralvaria.Utilities.modGeneral.NullToString(row("name"), "")

                Dim id As Integer = Ralvaria.Utilities.modGeneral.NullToInteger(row("id"), -1)
                Dim iOccupant As Integer = modXpressEntry.GetZoneOccupancy(id)

                ' Each zone links to its own path by numeric id; only the name is text from the
                ' database, so only it is HTML-encoded.
                sSB.Append("<tr><td><a href=""/" & id & "/"">" & System.Net.WebUtility.HtmlEncode(sName) & "</a></td><td>" & iOccupant & "</td></tr>" & vbCrLf)
            Next

            ' The message follows the opened table, and the closing tags are then skipped.
            If dt.Count = 0 Then
                sSB.Append("<h2 style=""color:red"">Either No Hazard Zones defined or Login does not have permission for any zones</h1>")
                bError = True
            End If

        End If
        If bError = False Then
            sSB.AppendLine("</tbody></table>")
        End If

        ' Both placeholders take the configured singular and plural words for a zone.
        sHtml = sHtml.Replace("ZONES_REPLACE", modXpressEntry.g_Settings.NCPluralZone)
        sHtml = sHtml.Replace("ZONE_REPLACE", modXpressEntry.g_Settings.NCZone)
        sHtml = sHtml.Replace("LIST_REPLACE", sSB.ToString)

        Return New System.IO.MemoryStream(Ralvaria.Utilities.modByteFunctions.ConvertStringToByteArray(sHtml))

    End Function

    ''' <summary>
    ''' A non-numeric zone_id returns Nothing. Otherwise this streams the zone's occupants as a CSV
    ''' attachment named after the zone, followed by an underscore and a local timestamp down to
    ''' milliseconds.
    ''' </summary>
    Public Function DownloadOccupancy(ByVal zone_id As String) As System.IO.Stream Implements IWebOccupancy.DownloadOccupancy


        Dim iZoneId As Integer = -1
        If Integer.TryParse(zone_id, iZoneId) = False Then
            Return Nothing
        End If

        Dim sel As String = ""
        ' Without pictures, the columns carry display names such as 'Time in Zone', which the CSV
        ' writer uses as headers and formatting keys.
        Dim dt As DataTable = GetOccupantsDataTable(iZoneId, False, sel)
        Dim csv As String = ""
        Dim zn As String = Ralvaria.DatabaseSync.modDatabase.GetFieldFromID(iZoneId, "zones", "name", "", Nothing, Nothing, "id", "", True) & DateAndTime.Now.ToString("_yyyyMMddHHmmssfff")
        Try

            If dt IsNot Nothing Then
                ' sel is passed as the writer's error text, so a CSV failure overwrites the query
                ' error; a Nothing result leaves csv empty, and an empty file is sent.
                Dim sb As StringBuilder = SaveWebOccupancyDataTableToStringBuilder(dt, sel)
                If sb IsNot Nothing Then
                    csv = sb.ToString
                End If
            End If

        Catch ex As Exception
            csv = ""
        End Try

        Dim csvBytes As Byte() = Ralvaria.Utilities.modByteFunctions.ConvertStringToByteArray(csv)

        ' Double quotes are stripped from the zone name so it cannot end the quoted filename
        ' early.
        WebOperationContext.Current.OutgoingResponse.Headers.Add("Content-Disposition", "attachment; filename=""" & zn.Replace("""", "") & ".csv""")

        WebOperationContext.Current.OutgoingResponse.ContentType = "application/csv"
        WebOperationContext.Current.OutgoingResponse.ContentLength = csvBytes.Length

        Return New System.IO.MemoryStream(csvBytes)


    End Function

    ''' <summary>
    ''' Writes a header line of column names, then one line per row. Nulls become empty fields,
    ''' 'Time in Zone' seconds become a TimeSpan (3725 gives 01:02:05), strings are quoted with
    ''' inner quotes doubled (Smith "Jr" gives "Smith ""Jr"""), and other values use ToString. Any
    ''' exception sets serr and returns Nothing.
    ''' </summary>
    Private Function SaveWebOccupancyDataTableToStringBuilder(ByVal dt As DataTable, ByRef serr As String) As StringBuilder
        Dim sb As StringBuilder = New StringBuilder()
        Try

            ' For each column
            Dim col_index As Integer = 0
            For Each c As DataColumn In dt.Columns
                If col_index = dt.Columns.Count - 1 Then
                    ' last column
                    sb.AppendLine(c.ColumnName)
                Else
                    sb.Append(c.ColumnName & ",")
                End If
                col_index = col_index + 1
            Next

            ' For each row
            For Each row As DataRow In dt.Rows
                ' For each column
                col_index = 0
                For myColumnIndex As Integer = 0 To dt.Columns.Count - 1
                    Dim s As Object = row(myColumnIndex)
                    If s Is DBNull.Value = True Then
                        sb.Append("")
                    ElseIf dt.Columns.Item(myColumnIndex).ColumnName = "Time in Zone" Then
                        ' The TimeSpan constructor takes Integer seconds, so a Long outside
                        ' Integer range throws and the whole CSV is abandoned through the Catch.
                        Dim secs As Long = Ralvaria.DatabaseSync.modDatabase.NullToLong(s, -1)
                        Dim ts = New TimeSpan(0, 0, secs)
                        sb.Append(ts.ToString)
                    ElseIf dt.Columns.Item(myColumnIndex).DataType Is GetType(String) Then
                        ' s is typed Object, so Replace is late-bound here and runs only on the
                        ' String stored in the cell.
                        sb.Append("""" & s.replace("""", """""") & """")
                    Else
                        sb.Append(s.ToString)
                    End If
                    ' Commas go only between columns, so no line ends with one.
                    If myColumnIndex < dt.Columns.Count - 1 Then sb.Append(",")
                Next
                sb.Append(vbCrLf)
            Next

        Catch ex As Exception
            serr = "Error Creating .csv File: " & ex.Message
            Return Nothing
        End Try

        Return sb
    End Function

    ''' <summary>
    ''' Renders one zone's occupants into the Occupants.html template; 16 is passed straight through
    ''' as the log type for this and the final page dump.
    ''' </summary>
    Public Function GetOccupancy(ByVal zone_id As String) As System.IO.Stream Implements IWebOccupancy.GetOccupancy
        RaiseLoggedEvent("GetOccupancy for zone_id=" & zone_id, 16) 'LogType.DEBUG_)
        Dim prin As System.Security.Principal.IPrincipal = System.Threading.Thread.CurrentPrincipal

        Dim iZoneId As Integer = -1
        ' A non-numeric zone_id returns Nothing before the content type is set.
        If Integer.TryParse(zone_id, iZoneId) = False Then
            Return Nothing
        End If

        SetResponseContentTypeToHtml()


        Dim sHtml As String = ""
        Dim params As List(Of System.Data.Common.DbParameter) = New List(Of System.Data.Common.DbParameter)
        params.Add(Ralvaria.DatabaseSync.modDatabase.NewDbParameter("current_zone_id", DbType.Int32, iZoneId, -1))

        Dim sZone As String = ""
        Dim sErr As String = ""
        Dim dtz As DataTable = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL("SELECT * from zones where deleted_at IS NULL and id=@current_zone_id LIMIT 1", params, Nothing, Nothing, sErr)
        ' An unknown or soft-deleted zone gets plain text in place of the template, though still
        ' labelled text/html.
        If dtz Is Nothing OrElse dtz.Rows.Count = 0 Then
            sHtml = "Invalid Zone ID"
        Else
            ' The heading pairs the name with the current count, for example "Tank A (4)".
            sZone = Ralvaria.Utilities.modGeneral.NullToString(dtz.Rows(0).Item("name"), "") & " (" & modXpressEntry.GetZoneOccupancy(iZoneId) & ")"
            sHtml = IO.File.ReadAllText(Ralvaria.Utilities.modGeneral.GetAppPath() & "\web\occupancy\Occupants.html")

            Dim sSB As New StringBuilder


            Dim sel As String = ""
            ' With pictures included, the snake_case aliases read below are used instead of the
            ' display names.
            Dim dt As DataTable = GetOccupantsDataTable(iZoneId, True, sel)
            If dt IsNot Nothing Then
                sSB.AppendLine("<table id=""customers""><THEAD><tr><th>Name</th><th>Badge</th><th>Time in Zone</th><th>Company</th><th>Picture</th></tr></THEAD><tbody>")
                For Each row As DataRow In dt.Rows
                    Dim sFName As String = Ralvaria.Utilities.modGeneral.NullToString(row("first_name"), "")
                    Dim sLName As String = Ralvaria.Utilities.modGeneral.NullToString(row("last_name"), "")
                    Dim sBadgeNo As String = Ralvaria.Utilities.modGeneral.NullToString(row("badge_no"), "")
                    Dim sC As String = Ralvaria.Utilities.modGeneral.NullToString(row("company_name"), "")

                    Dim sFullName As String = sLName & ", " & sFName
                    ' A null duration becomes -1, which displays as -00:00:01.
                    Dim seconds As Long = Ralvaria.DatabaseSync.modDatabase.NullToLong(row("seconds_in_zone"), -1)
                    Dim ts = New TimeSpan(0, 0, seconds)
                    Dim sPictureData As String = ""
                    If row.Item("picture") IsNot DBNull.Value Then

                        Dim rowBytes As Byte() = row.Item("picture")
                        Try
                            sPictureData = Convert.ToBase64String(rowBytes, Base64FormattingOptions.None)
                        Catch ex As Exception

                        End Try
                    End If

                    Dim sImage As String = ""
                    If String.IsNullOrWhiteSpace(sPictureData) = False Then
                        ' A Base64 string contains only letters, digits, +, / and =, so it is
                        ' placed in the attribute without encoding.
                        sImage = "<img style='display:block;' id='base64image'src='data:image/jpeg;base64," & sPictureData & "' />"

                    End If
                    sSB.Append("<tr><td>" & System.Net.WebUtility.HtmlEncode(sFullName) & "</td><td>" & System.Net.WebUtility.HtmlEncode(sBadgeNo) & "</td><td>" & ts.ToString & "</td><td>" & System.Net.WebUtility.HtmlEncode(sC) & "</td><td>" & sImage & "</td></tr>" & vbCrLf)


                Next

                sSB.AppendLine("</tbody></table>")

            Else
                ' On a failed query, sel holds the error text filled in by the query call, which
                ' is encoded before it is shown.
                sSB.Append("BAD USERS QUERY: " & System.Net.WebUtility.HtmlEncode(sel))
            End If

            ' zone_id has passed Integer.TryParse, so it holds only an optional sign, digits and
            ' surrounding white space.
            sHtml = sHtml.Replace("ZONE_ID", zone_id)

            sHtml = sHtml.Replace("ZONE_NAME", System.Net.WebUtility.HtmlEncode(sZone))

            sHtml = sHtml.Replace("ZONE_REPLACE", modXpressEntry.g_Settings.NCZone)
            sHtml = sHtml.Replace("LIST_REPLACE", sSB.ToString)
        End If
        RaiseLoggedEvent("GetOccupancy page=" & vbCrLf & sHtml, 16) 'Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

        Return New System.IO.MemoryStream(Ralvaria.Utilities.modByteFunctions.ConvertStringToByteArray(sHtml))
    End Function

    ''' <summary>
    ''' Selects users whose user_occupancy.current_zone_id is the zone, sorted by last name, either
    ''' with display-named columns for CSV or with snake_case columns plus a small picture for HTML.
    ''' Time in zone is the SQLite strftime('%s') difference between now and last_seen_timestamp, so
    ''' a user last seen 90 seconds ago shows 90. With no As clause, the function returns Object.
    ''' </summary>
    Private Function GetOccupantsDataTable(ByVal iZoneID As Integer, ByVal bIncludePictures As Boolean, ByRef sErr As String)
        Dim params As List(Of System.Data.Common.DbParameter) = New List(Of System.Data.Common.DbParameter)
        params.Add(Ralvaria.DatabaseSync.modDatabase.NewDbParameter("current_zone_id", DbType.Int32, iZoneID, -1))
        Dim sPic As String = ""
        Dim sSelect As String = ""

        If bIncludePictures = False Then
            sPic = ""
            ' The badge shown is the first non-deleted badge whose invalid flag is empty or null.
            sSelect = "first_name as 'First', last_name as 'Last'" &
", strftime('%s', 'now') - strftime('%s',user_occupancy.last_seen_timestamp) as 'Time in Zone'," &
"companies.name as 'Company', (SELECT badge_no from badges where badges.user_id= users.id  AND badges.deleted_at IS NULL and (badges.invalid='' or badges.invalid IS NULL) limit 1) as 'Badge #' "
        Else
            sSelect = "first_name, last_name" &
", strftime('%s', 'now') - strftime('%s',user_occupancy.last_seen_timestamp) as seconds_in_zone," &
    "companies.name as company_name, pictures.tiny  as picture, (SELECT badge_no from badges where badges.user_id= users.id  AND badges.deleted_at IS NULL and (badges.invalid='' or badges.invalid IS NULL) limit 1) as badge_no "
            ' The pictures join is added only when picture bytes are wanted.
            sPic = "LEFT JOIN pictures on pictures.id = users.picture_id "
        End If
        Dim sql As String = "SELECT  " & sSelect & " from users " &
    " LEFT JOIN user_occupancy on user_occupancy.id=users.id" &
    " LEFT JOIN companies on companies.id = users.company_id " & sPic &
    "where users.deleted_at IS NULL and user_occupancy.current_zone_id=@current_zone_id order by last_name asc"

        Return Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)


    End Function
    ''' <summary>
    ''' Stripping slashes, backslashes, ".." and colons keeps the name inside web\img; "..\..\x.png"
    ''' becomes "x.png". A file that does not exist returns Nothing.
    ''' </summary>
    Public Function GetImgFile(ByVal img_file As String) As Stream Implements IWebOccupancy.GetImgFile
        img_file = img_file.Replace("\", "").Replace("/", "").Replace("..", "").Replace(":", "")
        Dim spath As String = ""
        spath = Ralvaria.Utilities.modGeneral.GetAppPath() & "\web\img\" & img_file

        If (File.Exists(spath)) Then
            Return New FileStream(spath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same name stripping as GetImgFile, applied under web\js.
    ''' </summary>
    Public Function GetJSFile(ByVal js_file As String) As Stream Implements IWebOccupancy.GetJSFile
        js_file = js_file.Replace("\", "").Replace("/", "").Replace("..", "").Replace(":", "")
        Dim spath As String = ""
        spath = Ralvaria.Utilities.modGeneral.GetAppPath() & "\web\js\" & js_file

        If (File.Exists(spath)) Then
            Return New FileStream(spath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Else
            Return Nothing
        End If

    End Function


End Class
