' Provides a custom-field mapping editor control and a two-column source-to-destination field
' mapping. The control loads saved mappings from a Hashtable into a grid and fills the two combo
' boxes with the available source and destination fields. For users, it then marks rows whose
' source field appears in a given set. OnGuardTableMapping keeps source and destination names in
' two parallel lists, so index i of one list pairs with index i of the other.
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Newtonsoft.Json
Imports Ralvaria.Models
Imports System.Net.Http

Public Class ctlOnguardCustomFields
    Inherits ctlCustomFields

    ''' <summary>
    ''' Each Hashtable entry becomes one grid row, with the key in the first column and the value in
    ''' the second. For "users" and "badges", the destination fields are rebuilt from the data
    ''' type's fields and the passed list is ignored.
    ''' </summary>
    Public Sub LoadDictionaryOfCustomFieldsGeneric(lr As Hashtable, sType As String, lsSourceFields As List(Of String), lsDestinationFields As List(Of String), Optional lDestinationUDFs As List(Of UDFData) = Nothing)
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("sourceField", GetType(String)))
        dt.Columns.Add(New DataColumn("xpeField", GetType(String)))

        If sType = "users" Then
            ' Only a "users" grid gets the third column, which LoadCustomFieldMappingCheckbox
            ' writes to.
            dt.Columns.Add(New DataColumn("Map ID to Value", GetType(Boolean)))
        End If

        Dim key As String
        For Each key In lr.Keys
            Dim r = dt.NewRow()
            r("sourceField") = key
            r("xpeField") = lr(key)
            dt.Rows.Add(r)
        Next
        dgvCustomFields.DataSource = dt

        If lsSourceFields Is Nothing Then lsSourceFields = New List(Of String)
        cboSourceFields.Items.Clear()
        cboSourceFields.Items.AddRange(lsSourceFields.ToArray)

        If sType = "users" Then
            lsDestinationFields = GetFieldsForDataType(GetType(UserData), True, True)
        ElseIf sType = "badges" Then
            lsDestinationFields = GetFieldsForDataType(GetType(BadgeData), True, True)
        End If

        'load the options for the destination fields
        cboDestinationFields.Items.Clear()
        cboDestinationFields.Items.AddRange(lsDestinationFields.ToArray)

        'add the user defined fields to the destination options
        If Not lDestinationUDFs Is Nothing Then
            Dim ludfList As New List(Of String)
            For Each custom In lDestinationUDFs
                ' For example, a UDF named Floor with id 3 is listed as "Floor (UDF3)".
                ludfList.Add(custom.name & " (UDF" & custom.id & ")")
            Next
            cboDestinationFields.Items.AddRange(ludfList.ToArray)
        End If
    End Sub

    ''' <summary>
    ''' Call this only after loading with sType "users", because Cells(2) exists only in that case.
    ''' Matching on the source field in the first cell is exact and case-sensitive.
    ''' </summary>
    Public Sub LoadCustomFieldMappingCheckbox(lstCustomFieldMappings As HashSet(Of String))
        For Each row As DataGridViewRow In dgvCustomFields.Rows
            Dim key As String = NullToString(row.Cells(0).Value, "")
            If lstCustomFieldMappings.Contains(key) Then
                row.Cells(2).Value = True
            End If
        Next
    End Sub
End Class

Public Class OnGuardTableMapping
    Private m_source As New List(Of String)
    Private m_dest As New List(Of String)
    ''' <summary>
    ''' The input is read as flat name pairs. For example, "a,b,,,c,d" gives sources a and c and
    ''' destinations b and d. A pair whose source is empty is skipped.
    ''' </summary>
    Public Sub New(ByVal callaRelMappings As String)
        ' parse the string given as callaRelMappings and
        ' fill in the list m_source with all the
        ' source fields and m_dest with all the corresponding
        ' destination fields

        Dim tableMap As String() = callaRelMappings.Split(","c)
        Dim i As Integer = 0

        m_source.Clear()
        m_dest.Clear()

        While i < tableMap.Length
            If tableMap(i) = "" Then
                i = i + 2
                Continue While
            End If

            m_source.Add(tableMap(i))
            m_dest.Add(tableMap(i + 1))

            i = i + 2
        End While
    End Sub

    Public Sub New(ByVal lstSource As List(Of String), ByVal lstDest As List(Of String))
        m_source.Clear()
        m_dest.Clear()

        ' The caller's lists are stored as references, not copies, so later changes to them show
        ' up here.
        m_source = lstSource
        m_dest = lstDest
    End Sub

    ''' <summary>
    ''' Both Exists checks are case-sensitive, while the get...From... lookups below ignore case.
    ''' </summary>
    Public Function SourceMappingExists(ByVal sCol As String) As Boolean
        Return m_source.Contains(sCol)
    End Function

    Public Function DestinationMappingExists(ByVal sCol As String) As Boolean
        Return m_dest.Contains(sCol)
    End Function

    Public Function getSize() As Integer
        Return m_source.Count
    End Function

    Public Function getSource(ByVal i As Integer) As String
        Return m_source(i)
    End Function

    ''' <summary>
    ''' Returns the source of the first pair whose destination matches, or "" if no pair matches.
    ''' </summary>
    Public Function getSourceFromDestination(ByVal sCol As String) As String
        Dim i As Integer

        For i = 0 To m_source.Count - 1
            If m_dest(i).Equals(sCol, StringComparison.OrdinalIgnoreCase) Then
                Return m_source(i)
            End If
        Next

        Return ""
    End Function

    Public Function getDestinationFromSource(ByVal sCol As String) As String
        Dim i As Integer

        For i = 0 To m_source.Count - 1
            If m_source(i).Equals(sCol, StringComparison.OrdinalIgnoreCase) Then
                Return m_dest(i)
            End If
        Next
        Return ""
    End Function

    Public Function getDestination(ByVal i As Integer) As String
        Return m_dest(i)
    End Function

    ''' <summary>
    ''' This returns the internal list itself, so changes made by callers alter this mapping.
    ''' </summary>
    Public Function getDestinationList() As List(Of String)
        Return m_dest
    End Function
End Class
