' Stands in for the Paxton Net2 OEM SDK's ImportUserSet: the user import set (User rows, their cards in Token and
' their access levels in AccessLevel) that OemClient.ImportAddUsersToBatch takes.
Namespace Paxton.Net2.OemClientLibrary
    Public Class ImportUserSet
        Public ReadOnly User As New UserTable
        Public ReadOnly Token As New TokenTable
        Public ReadOnly AccessLevel As New AccessLevelTable

        Public Class UserRow
            Public Property rw_id As Integer
            Public Property s_nm As String
            Public Property f_nm As String
            Public Property m_nm As String
            Public Property dpt_id As Integer
            Public Property dpt_nm As String
            Public Property pin As String
            Public Property act_dt As String
            Public Property exp_dt As String
            Public Property ext As String
            Public Property phn As String
            Public Property fax As String
            Public Property alm_usr As Boolean
            Public Property ld_exmpt As Boolean
            Public Property apb_usr As Boolean
            Public Property img_nm As String
            Public Property fld_1 As String
            Public Property fld_2 As String
            Public Property fld_3 As String
            Public Property fld_4 As String
            Public Property fld_5 As String
            Public Property fld_6 As String
            Public Property fld_7 As String
            Public Property fld_8 As String
            Public Property fld_9 As String
            Public Property fld_10 As String
            Public Property fld_11 As String
            Public Property fld_12 As String
            Public Property fld_13 As String
            Public Property fld_14 As String
        End Class
        Public Class TokenRow
            Public Property UserRow As UserRow
            Public Property cd_no As Integer
            Public Property cd_typ As Integer
            Public Property cd_lst As Boolean
        End Class
        Public Class AccessLevelRow
            Public Property UserRow As UserRow
            Public Property acc_lvl_id As Integer
            Public Property acc_lvl_nm As String
            Public Property ordinal As Integer
        End Class

        Public Class UserTable
            Inherits List(Of UserRow)
            Public Function NewUserRow() As UserRow
                Return New UserRow
            End Function
            Public Sub AddUserRow(r As UserRow)
                Add(r)
            End Sub
        End Class
        Public Class TokenTable
            Inherits List(Of TokenRow)
            Public Function NewTokenRow() As TokenRow
                Return New TokenRow
            End Function
            Public Sub AddTokenRow(r As TokenRow)
                Add(r)
            End Sub
        End Class
        Public Class AccessLevelTable
            Inherits List(Of AccessLevelRow)
            Public Function NewAccessLevelRow() As AccessLevelRow
                Return New AccessLevelRow
            End Function
            Public Sub AddAccessLevelRow(r As AccessLevelRow)
                Add(r)
            End Sub
        End Class
    End Class
End Namespace
