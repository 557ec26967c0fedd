' Turns one access-control event into a flat, serializable record. It can be built from a live
' IEventView or from a DataRow of stored event data. In the DataRow path, null columns become -1
' or an empty string through the NullTo helpers.
Imports Paxton.Net2.OemClientLibrary
Imports Ralvaria.Utilities.modGeneral
<Serializable>
Public Class cPaxtonSerializableActivity
    Public iEventID As Integer = -1
    Public iUserID As Integer = -1
    Public iEventTypeEnumerated As Integer = -1
    Public iAddress As Integer = -1
    Public iSubAddress As Short = 0
    Public sDeviceName As String = ""
    Public iCardNumber As Integer = -1
    Public sUserName As String = ""
    Public dtEventDateTime As DateTime

    Sub New(ev As IEventView)
        iEventID = ev.EventId
        iUserID = ev.UserId
        iEventTypeEnumerated = ev.EventTypeEnumerated
        iAddress = ev.Address
        iSubAddress = ev.SubAddress
        sDeviceName = ev.DeviceName
        iCardNumber = ev.CardNumber
        sUserName = ev.Username
        dtEventDateTime = ev.EventDateTime
    End Sub
    Sub New(dr As DataRow)
        iEventID = NullToInteger(dr("EventID"), -1)
        iUserID = NullToInteger(dr("UserID"), -1)
        iEventTypeEnumerated = NullToInteger(dr("EventTypeID"), -1)
        ' The device address comes from the SerialNumber column.
        iAddress = NullToInteger(dr("SerialNumber"), -1)
        ' A null sub-address becomes -1 here, unlike the field's initial 0.
        iSubAddress = NullToInteger(dr("SubAddress"), -1)
        sDeviceName = NullToString(dr("PeripheralName"), "")
        iCardNumber = NullToInteger(dr("CardNumber"), -1)
        ' The two name parts are always joined with a space, so "Ann" with a null surname gives
        ' "Ann ", and two nulls give " ".
        sUserName = NullToString(dr("FirstName"), "") + " " + NullToString(dr("Surname"), "")
        dtEventDateTime = NullToDate(dr("EventTime"))

    End Sub
End Class
