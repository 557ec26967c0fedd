' Builds, installs and drops per-table triggers that log each INSERT, UPDATE and DELETE as text
' row snapshots in an audit table, for SQLite or SQL Server depending on g_iConnType.
' AddAuditTriggerForTable reads column names and types from the catalog and passes them to
' AuditTriggerText. AuditTriggerText wraps the audit INSERT built by AuditUpdateText in a CREATE
' TRIGGER statement. AuditUpdateText gets each row snapshot from GetSelectText, which uses
' AuditJsonListText to join the columns into one text value. Trigger names come from
' GetAuditTrailTriggerName, so removal drops the same names that creation made.
Imports System.Data.Common

Module modAuditTrail
  'So, this functionality will do this, for some designated tables we will have an accompanming table called 
  'AUDIT_TRAIL, this VERY IMPORTANT functionality does 2 things:
  '1) Replicates DB transactions for undo/redo
  '2) Provides data for syncing ONLY changed records
  'The audit trail table will be populated via TRIGGERS added to the designated tables, triggers will be added
  'to INSERT/UPDATE/DELETE, each trigger will add a record to the audit trail table that contains the following:
  'table_name
  'action
  'data_old the original record data from the table as JSON
  'data_new the new/updated data from the table as JSON

  Public Function CreateAuditTrailTable(sAuditTable As String) As Boolean
    ' Registers the column definition under the given key before CreateTableIfNecessary runs; its
    ' error text is discarded and only the Boolean is returned.
    g_htTableCreateStatements(sAuditTable) = "(id INTEGER PRIMARY KEY, table_name TEXT, action VARCHAR(6), data_old TEXT, data_new TEXT, created_at TICKS)"
    Dim sErr As String = ""
    Return CreateTableIfNecessary("audit_trail", sErr)
  End Function

  Public Function AddAuditTriggerForTable(sTable As String, sAuditTable As String, ByRef sErr As String,
                                   Optional bInsert As Boolean = True, Optional bUpdate As Boolean = True, Optional bDelete As Boolean = True) As Boolean
    Dim sSQL As String = ""
    ' Both catalog queries return columns named column_name and TYPE_NAME, which AuditJsonListText
    ' reads; single quotes in the table name are doubled.
    If (g_iConnType = DB_TYPES.SQLITE) Then
      sSQL = "SELECT name AS column_name, type AS TYPE_NAME FROM pragma_table_info('" & Replace(sTable, "'", "''") & "')"
    ElseIf (g_iConnType = DB_TYPES.SQLSERVER) Then
      sSQL = "EXEC sp_columns @table_name = N'" & Replace(sTable, "'", "''") & "',  
   @table_owner = N'dbo';  "
    End If
    Dim dt As DataTable = GetDataTableBySQL(sSQL)
    ' Triggers are created in the order UPDATE, INSERT, DELETE; the first negative result returns
    ' False with sErr set, and triggers already created stay in place.
    If (bUpdate) Then
      sSQL = AuditTriggerText(sTable, "UPDATE", dt, sAuditTable)
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If
    If (bInsert) Then
      sSQL = AuditTriggerText(sTable, "INSERT", dt, sAuditTable)
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If
    If (bDelete) Then
      sSQL = AuditTriggerText(sTable, "DELETE", dt, sAuditTable)
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If

    Return True
  End Function

  Public Function RemoveAuditTriggerForTable(sTable As String, ByRef sErr As String,
                                   Optional bInsert As Boolean = True, Optional bUpdate As Boolean = True, Optional bDelete As Boolean = True) As Boolean
    Dim sSQL As String
    If (bUpdate) Then
      sSQL = "DROP TRIGGER " & GetAuditTrailTriggerName(sTable, "UPDATE")
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If
    If (bInsert) Then
      sSQL = "DROP TRIGGER " & GetAuditTrailTriggerName(sTable, "INSERT")
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If
    If (bDelete) Then
      sSQL = "DROP TRIGGER " & GetAuditTrailTriggerName(sTable, "DELETE")
      Dim iRet As Integer = ExecuteNonQuery(sSQL, sErr)
      If (iRet < 0) Then Return False
    End If

    Return True
  End Function

  Private Function AuditJsonListText(dtColumns As DataTable, sOldorNew As String) As String
    ' An empty column list, for example from a table that does not exist, throws instead of
    ' producing an empty object.
    If (dtColumns Is Nothing OrElse dtColumns.Rows.Count = 0) Then Throw New Exception("SQLite Column Error")
    Dim sRet As String = ""
    For iIdx As Integer = 0 To dtColumns.Rows.Count - 1
      Dim sColumn As String = dtColumns.Rows(iIdx).Item("column_name")
      ' Each column adds a literal of its quoted name plus a colon. A column name with value Bob
      ' gives 'name':'Bob', a null gives 'name':NULL, and pairs are joined by commas inside
      ' braces.
      sRet &= " ||  '''" & sColumn & "'':' || " '{"column name":"'
      ' Image columns log the fixed marker IMAGE_DATA in place of their content.
      If (dtColumns.Rows(iIdx).Item("TYPE_NAME").ToString.ToLower = "image") Then
        sRet &= "'IMAGE_DATA'"
      Else
        sRet &= "CASE WHEN " & sOldorNew & "." & sColumn & " IS NULL THEN 'NULL' ELSE '''' || "
        ' datetime2 values are converted with SQL Server style 120, a yyyy-mm-dd hh:mi:ss text.
        If (dtColumns.Rows(iIdx).Item("TYPE_NAME").ToString.ToLower = "datetime2") Then
          sRet &= "convert(varchar(25), " & sOldorNew & "." & sColumn & ", 120) "
        Else
          sRet &= "CAST(" & sOldorNew & "." & sColumn & " AS " & If(g_iConnType = DB_TYPES.SQLITE, "TEXT", "NVARCHAR(MAX)") & ") "
        End If
        sRet &= " || '''' END || ''"
      End If
      If (iIdx < dtColumns.Rows.Count - 1) Then sRet &= " || ','"
    Next
    sRet = "'{' " & sRet & " || '}'"
    Return sRet
  End Function

  Private Function GetSelectText(sTable As String, dtColumns As DataTable, sOldOrNew As String) As String
    Dim sRet As String
    If (g_iConnType = DB_TYPES.SQLITE) Then
      ' SQLite reads the row back from the table itself through the rowid of the OLD or NEW row.
      sRet = "(SELECT " & AuditJsonListText(dtColumns, sOldOrNew) & " FROM " & sTable & " WHERE rowid=" & sOldOrNew & ".rowid)"
    ElseIf (g_iConnType = DB_TYPES.SQLSERVER) Then
      ' SQL Server refers directly to the NEW and OLD aliases that the trigger's FROM clause puts
      ' on inserted and deleted.
      sRet = " " & AuditJsonListText(dtColumns, sOldOrNew) & " "
    Else
      sRet = ""
    End If
    Return sRet
  End Function

  ''' <summary>
  ''' Nothing or the text NULL becomes a bare SQL NULL; any other value is wrapped in single quotes
  ''' unchanged.
  ''' </summary>
  Private Function AddSqliteQuote(sValue As String) As String
    If (sValue Is Nothing OrElse sValue = "NULL") Then Return "NULL"
    Return "'" & sValue & "'"
  End Function
  Private Function AuditUpdateText(sTable As String, sOp As String, dtColumns As DataTable, sAuditTableName As String) As String
    ' The side with no row stays NULL, so INSERT logs no old data and DELETE logs no new data.
    Dim sOld As String = "NULL"
    Dim sNew As String = "NULL"
    Dim sJoin As String = ""
    If (sOp = "UPDATE") Then
      sNew = GetSelectText(sTable, dtColumns, "NEW")
      sOld = GetSelectText(sTable, dtColumns, "OLD")
      ' Updated rows are paired on the id column, giving one audit row per updated row.
      sJoin = "inserted NEW INNER JOIN deleted OLD on old.id=new.id"
    ElseIf (sOp = "DELETE") Then
      sOld = GetSelectText(sTable, dtColumns, "OLD")
      sJoin = "DELETED old"
    Else
      sNew = GetSelectText(sTable, dtColumns, "NEW")
      sJoin = "inserted NEW"
    End If
    Dim sSQL As String = ""
    ' SQLite triggers fire once per row, so one VALUES row is enough; SQL Server triggers fire
    ' once per statement, so INSERT…SELECT over the pseudo-tables logs every affected row.
    If (g_iConnType = DB_TYPES.SQLITE) Then
      sSQL = "INSERT INTO " & sAuditTableName & "(table_name,action,data_old,data_new,created_at) " & 'Add table name and operation (constants)
        "VALUES(" & AddSqliteQuote(sTable) & "," & AddSqliteQuote(sOp) & "," & 'Insert constants into table
        sOld & "," & sNew & ",NOW());"
    ElseIf (g_iConnType = DB_TYPES.SQLSERVER) Then
      sSQL = "INSERT INTO " & sAuditTableName & "(table_name,action,data_old,data_new,created_at) " &
        " SELECT " & AddSqliteQuote(sTable) & "," & AddSqliteQuote(sOp) & "," & 'Insert constants into table
        sOld & "," & sNew & ",NOW() " &
        " FROM " & sJoin
    End If
    Return sSQL
  End Function

  Private Function GetAuditTrailTriggerName(sTable As String, sOp As String) As String
    ' For example, table items with op UPDATE gives audit_items_UPDATE.
    Return "audit_" & sTable & "_" & sOp
  End Function
  Private Function AuditTriggerText(sTable As String, sOp As String, dtColumns As DataTable, sAuditTable As String) As String
    Dim sSQL As String
    Dim sName As String = GetAuditTrailTriggerName(sTable, sOp)
    ' On SQLite, DELETE must fire BEFORE, because the rowid subquery would find nothing once the
    ' row is gone. SQL Server uses FOR, which reads the deleted pseudo-table.
    Dim sBeforeAfter As String = " AFTER "
    If (sOp = "DELETE") Then
      If (g_iConnType = DB_TYPES.SQLSERVER) Then sBeforeAfter = "FOR" Else sBeforeAfter = "BEFORE"
    End If
    If (g_iConnType = DB_TYPES.SQLSERVER) Then
      sSQL = "CREATE TRIGGER [dbo]." & sName & " ON [dbo]." & sTable & " " & sBeforeAfter & " " & sOp &
        " AS BEGIN " & AuditUpdateText(sTable, sOp, dtColumns, "audit_trail") & " END;"
    ElseIf (g_iConnType = DB_TYPES.SQLITE) Then
      sSQL = "CREATE TRIGGER " & sName & " " & sBeforeAfter & " " & sOp & " ON " & sTable &
       " BEGIN " & AuditUpdateText(sTable, sOp, dtColumns, "audit_trail") & " END;"
    Else
      ' Any connection type other than SQLite or SQL Server throws.
      Throw New NotImplementedException("SPECIFY FOR YOUR DB TYPE")
    End If
    Return sSQL
  End Function

End Module
