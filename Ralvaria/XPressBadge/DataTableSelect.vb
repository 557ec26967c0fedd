Namespace Global.XPressBadge.VM

    ''' <summary>One record that a badge is drawn from: field values by column name.</summary>
    Public Class DataRowSelect
        Private ReadOnly m_dr As DataRow

        Public Sub New(ByVal dr As DataRow)
            m_dr = dr
        End Sub

        ''' <summary>The field's value, Nothing when the record has no such column or it is null.</summary>
        Default Public ReadOnly Property Item(ByVal sField As String) As Object
            Get
                If Not m_dr.Table.Columns.Contains(sField) OrElse IsDBNull(m_dr(sField)) Then Return Nothing
                Return m_dr(sField)
            End Get
        End Property
    End Class

    Public Class DataRowViewSelect
        Public ReadOnly Property Row As DataRowSelect

        Public Sub New(ByVal row As DataRowSelect)
            Me.Row = row
        End Sub
    End Class

    ''' <summary>The records of a query result, to pick the one a badge is drawn from.</summary>
    Public Class DataTableSelect
        Public ReadOnly Property Rows As New List(Of DataRowSelect)
        Public ReadOnly Property DefaultView As New List(Of DataRowViewSelect)

        Public Sub New(ByVal dt As DataTable)
            If dt Is Nothing Then Exit Sub
            For Each dr As DataRow In dt.Rows
                Rows.Add(New DataRowSelect(dr))
                DefaultView.Add(New DataRowViewSelect(Rows(Rows.Count - 1)))
            Next
        End Sub
    End Class
End Namespace

Namespace Global.XPressBadge
    ''' <summary>frmBadgePrinters keeps one of these; it calls no member of it.</summary>
    Public Class cRTBWrapper
    End Class
End Namespace
