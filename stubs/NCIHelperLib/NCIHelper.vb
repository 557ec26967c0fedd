' Stand-in for the WIN-PAK COM helper (type library NCIHelperLib, made with CreateObject("NCIHelper.NCIHelper")) that
' 032_WINPAKDataManagerPlugin calls: Login, accounts and sub-accounts, the card holders and cards of a sub-account.
' Its WIN-PAK server is a store file <directory>/winpak.json, the directory being the login's "directory":
' {"operators":{"name":"password"}, "accounts":[{"id","name","parent_id"}], "cardholders":[{"id","account_id",
' "first_name","last_name"}], "cards":[{"card_number","cardholder_id","status"}]} (status 1 = active).
' Under Mono, CreateObject finds a class of the program folder by its ProgId attribute: this class.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Public Interface IAccount
    ReadOnly Property AccountID As Integer
    ReadOnly Property AccountName As String
End Interface

Public Interface ICardHolder
    ReadOnly Property CardHolderID As Integer
    ReadOnly Property FirstName As String
    ReadOnly Property LastName As String
End Interface

Public Interface ICard
    ReadOnly Property CardNumber As String
    ReadOnly Property CardHolderID As Integer
    ReadOnly Property CardStatus As Integer
End Interface

Public Interface INCIHelper
    Function Login(sUserName As String, sPassword As String, sDirectory As String) As Boolean
    Sub GetAccounts(ByRef accounts As Object)
    Sub GetSubAccountsByAccountID(iAccountID As Integer, ByRef accounts As Object)
    Sub GetCardHoldersBySubAccountID(iAccountID As Integer, ByRef cardholders As Object)
    Sub GetCardsByCardHolderID(iCardHolderID As Integer, ByRef cards As Object)
End Interface

' One record of the store, seen through the helper's interfaces.
Friend Class cRecord
    Implements IAccount, ICardHolder, ICard
    Private ReadOnly j As JObject
    Sub New(jo As JObject)
        j = jo
    End Sub
    ReadOnly Property AccountID As Integer Implements IAccount.AccountID
        Get
            Return CInt(j("id"))
        End Get
    End Property
    ReadOnly Property AccountName As String Implements IAccount.AccountName
        Get
            Return CStr(j("name"))
        End Get
    End Property
    ReadOnly Property CardHolderID As Integer Implements ICardHolder.CardHolderID, ICard.CardHolderID
        Get
            Return CInt(If(j("cardholder_id"), j("id")))
        End Get
    End Property
    ReadOnly Property FirstName As String Implements ICardHolder.FirstName
        Get
            Return CStr(j("first_name"))
        End Get
    End Property
    ReadOnly Property LastName As String Implements ICardHolder.LastName
        Get
            Return CStr(j("last_name"))
        End Get
    End Property
    ReadOnly Property CardNumber As String Implements ICard.CardNumber
        Get
            Return CStr(j("card_number"))
        End Get
    End Property
    ReadOnly Property CardStatus As Integer Implements ICard.CardStatus
        Get
            Return CInt(j("status"))
        End Get
    End Property
End Class

<ProgId("NCIHelper.NCIHelper")>
Public Class NCIHelper
    Implements INCIHelper
    Private m_store As JObject = Nothing

    ' A logged-out helper answers Nothing, as when WIN-PAK refuses the operator.
    Private Function List(sName As String, sKey As String, oValue As Object) As Object
        If m_store Is Nothing Then Return Nothing
        Return m_store(sName).Cast(Of JObject)().Where(Function(r) CStr(r(sKey)) = CStr(oValue)).Select(Function(r) New cRecord(r)).ToArray()
    End Function

    Public Function Login(sUserName As String, sPassword As String, sDirectory As String) As Boolean Implements INCIHelper.Login
        m_store = Nothing
        Dim sFile = Path.Combine(sDirectory, "winpak.json")
        If Not File.Exists(sFile) Then Return False
        Dim jo = JObject.Parse(File.ReadAllText(sFile))
        If CStr(jo("operators")(sUserName)) <> sPassword Then Return False
        m_store = jo
        Return True
    End Function

    Public Sub GetAccounts(ByRef accounts As Object) Implements INCIHelper.GetAccounts
        ' Accounts are the records with no parent.
        accounts = List("accounts", "parent_id", Nothing)
    End Sub

    Public Sub GetSubAccountsByAccountID(iAccountID As Integer, ByRef accounts As Object) Implements INCIHelper.GetSubAccountsByAccountID
        accounts = List("accounts", "parent_id", iAccountID)
    End Sub

    Public Sub GetCardHoldersBySubAccountID(iAccountID As Integer, ByRef cardholders As Object) Implements INCIHelper.GetCardHoldersBySubAccountID
        cardholders = List("cardholders", "account_id", iAccountID)
    End Sub

    Public Sub GetCardsByCardHolderID(iCardHolderID As Integer, ByRef cards As Object) Implements INCIHelper.GetCardsByCardHolderID
        cards = List("cards", "cardholder_id", iCardHolderID)
    End Sub
End Class
