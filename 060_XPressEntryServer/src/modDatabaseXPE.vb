Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Partial Public Module modDatabaseXPE

    Public Const CURRENTMAXDBVERSION As Integer = 349

    ' Should we run the create table statements?
    Public g_bRunCreateTableStatements As Boolean = False
    Public g_bMigrationCancelled As Boolean = False

    ' Expose a way to set callback functions.
    Public modDatabaseSplashLogCallback As SplashLogDelegate

    Private bJustChecking As Boolean = False

    ''' <summary>
    ''' Generates Splash Event Message and writes to Log
    ''' </summary>
    ''' <param name="sMsg"></param>
    ''' <param name="bSplash"></param>
    Private Sub SplashAndLogStatus(sMsg As String, Optional bSplash As Boolean = True)
        ' With no callback set, status messages are dropped.
        If Not modDatabaseSplashLogCallback Is Nothing Then
            modDatabaseSplashLogCallback(sMsg, bSplash)
        End If
    End Sub

    ''' <summary>
    ''' Get a list of UDFs
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <param name="trans"></param>
    ''' <returns></returns>
    Public Function GetListOfUDFs(conn As Common.DbConnection, trans As Common.DbTransaction) As List(Of Ralvaria.Models.UDFData)
        Dim rc As New List(Of Ralvaria.Models.UDFData)
        ' Soft-deleted fields are skipped, and the list keeps ascending display_index order.
        Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index asc", conn, trans)

        ' When no table comes back, an empty list is returned, never Nothing.
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                rc.Add(New Ralvaria.Models.UDFData(dr))
            Next
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Converts an array of bytes to a HEX string
    ''' </summary>
    ''' <param name="arr">Array of bytes</param>
    ''' <param name="bUpperCase">True for rendering UPPER case. Default = False</param>
    ''' <returns></returns>
    Public Function BytesToHex(arr() As Byte, Optional bUpperCase As Boolean = False) As String
        Dim sb As New Text.StringBuilder
        For Each b As Byte In arr
            ' X2 pads every byte to two digits, so bytes 10 and 255 give "0AFF" and the result
            ' is always twice the array length.
            sb.AppendFormat("{0:X2}", b)
        Next
        ' X2 already yields upper case, so only the lower-case branch changes the text; the
        ' default gives "0aff".
        If bUpperCase Then
            Return sb.ToString.ToUpper
        Else
            Return sb.ToString.ToLower
        End If

    End Function

End Module
