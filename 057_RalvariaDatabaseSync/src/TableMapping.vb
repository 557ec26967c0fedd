' Holds column name pairs that map source columns to destination columns. They are kept as two
' parallel lists in which the same index links a source to its destination. Pairs come either from
' a comma-separated string or from two prepared lists, and every lookup reads both lists by that
' shared index.
Option Explicit On

Imports Ralvaria.Utilities.modGeneral

Public Class TableMapping
    Private m_source As New List(Of String)
    Private m_dest As New List(Of String)

    Public Sub New(ByVal callaRelMappings As String)
        ' Entries are read two at a time, source then destination, so "a,b,c,d" maps a to b and c
        ' to d. An empty source entry drops its pair, so "a,b,,x" keeps only a to b. The entry
        ' count must be even.
        Dim sMapSplit() As String = callaRelMappings.Split(",")

        Dim i As Integer = 0
        m_source.Clear()
        m_dest.Clear()

        While i < sMapSplit.Length
            If sMapSplit(i) = "" Then
                i += 2
            Else
                m_source.Add(sMapSplit(i))
                m_dest.Add(sMapSplit(i + 1))
                i += 2
            End If
        End While
    End Sub

    Public Sub New(ByVal lstSource As List(Of String), ByVal lstDest As List(Of String))
        m_source.Clear()
        m_dest.Clear()

        ' The passed lists are used as they are rather than copied. Both must have the same
        ' length, and later changes by the caller show up here.
        m_source = lstSource
        m_dest = lstDest
    End Sub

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

    Public Function getSourceFromDestination(ByVal sCol As String) As String
        For i = 0 To m_source.Count - 1
            ' Matching ignores case and the first match wins, while the two Exists checks use
            ' List.Contains and are case-sensitive. When nothing matches, the result is an empty
            ' string.
            If m_dest(i).Equals(sCol, StringComparison.OrdinalIgnoreCase) Then
                Return m_source(i)
            End If
        Next
        Return ""
    End Function

    Public Function getDestinationFromSource(ByVal sCol As String) As String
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

    Public Function getDestinationList() As List(Of String)
        Return m_dest
    End Function
End Class
