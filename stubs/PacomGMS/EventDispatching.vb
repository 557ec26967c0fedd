' Stands in for the Pacom GMS event dispatcher's plug-in interface (Pacom.Gms.EventDispatching): the listener base
' class that the dispatcher loads, the environment and filter types it hands to a listener, and the events it
' passes on. The GMS host is not here; cEventDispatcher plays its part for one event.
Namespace Global.Pacom.Gms.EventDispatching

    Public Class GMSEnvironmentInfo
        Public m_GMSNetworkPath As String = ""
        Public m_GMSRootFolder As String = ""
        Public m_bActiveServer As Boolean
    End Class

    Public Class MyInt64
        Public ReadOnly Value As ULong
        Public Sub New(ulValue As ULong)
            Value = ulValue
        End Sub
    End Class

    Public Class GMS_CARDHOLDER_DATA_CHANGE_EVENT_FilterData
        Public ActionsBitmask As Integer
    End Class

    Public Class GMS_CARDACCESS_EVENT_FilterData
        Public TxnTypes As MyInt64
    End Class

    Public Class EventFiltersCollection
        Public CardholderDataChangeFilter As GMS_CARDHOLDER_DATA_CHANGE_EVENT_FilterData
        Public CardAccessEventFilter As GMS_CARDACCESS_EVENT_FilterData
    End Class

    Public Class GMS_ALMMSG
        Public FunctionCode As Byte
        Public RtuTime As DateTime
        Public Function CalculateRtuDateTime() As DateTime
            Return RtuTime
        End Function
    End Class

    ' A card as GMS names it: facility and number, written facility/number.
    Public Structure GMS_CARD_ID
        Public Facility As UShort
        Public Number As ULong
        Public Overrides Function ToString() As String
            Return Facility & "/" & Number
        End Function
        Public Shared Function Parse(s As String) As GMS_CARD_ID
            Dim parts = s.Split("/"c)
            Return New GMS_CARD_ID With {.Facility = CUShort(parts(0)), .Number = CULng(parts(1))}
        End Function
    End Structure

    Public Class GMS_CARDHOLDER_DATA_CHANGE_EVENT
        Public CardID As GMS_CARD_ID
        Public OperatorID As UShort
        Public ConsoleID As UShort
        Public ActionCode As Byte
        Public Overrides Function ToString() As String
            Return "Card " & CardID.ToString() & " action " & ActionCode
        End Function
    End Class

    Public Class GMS_CARDACCESS_EVENT
        Public CardID As GMS_CARD_ID
        Public SiteNo As UShort
        Public ReaderNo As Byte
        Public TxnType As Byte
        Public TxnTime As DateTime
        Public Overrides Function ToString() As String
            Return "Card " & CardID.ToString() & " site " & SiteNo & " reader " & ReaderNo & " txn " & TxnType
        End Function
    End Class

    Public Class OperatorActionedEventInfo
    End Class

    Public Class OperatorInactionedEventInfo
    End Class

    Public Class PointCallEventInfo
    End Class

    ' The dispatcher calls UpdateGMSInfo when it loads the listener, and passes it the events its filters admit.
    Public MustInherit Class IListener
        Protected m_eventFilter As EventFiltersCollection

        Public ReadOnly Property EventFilter As EventFiltersCollection
            Get
                Return m_eventFilter
            End Get
        End Property

        Public MustOverride Sub UpdateGMSInfo(gmsInfo As GMSEnvironmentInfo)
        Public MustOverride Sub RefreshEventFilters()
        Public MustOverride Sub OnGmsEvent(eventInfo As GMS_ALMMSG)
        Public MustOverride Sub OnCardholderDataChangeEvent(eventInfo As GMS_CARDHOLDER_DATA_CHANGE_EVENT)
        Public MustOverride Sub OnCardAccessEvent(eventInfo As GMS_CARDACCESS_EVENT)
        Public MustOverride Sub OnOperatorActionedEvent(eventInfo As OperatorActionedEventInfo)
        Public MustOverride Sub OnOperatorInActionedEvent(eventInfo As OperatorInactionedEventInfo)
        Public MustOverride Sub OnPointCallEvent(eventInfo As PointCallEventInfo)
    End Class

End Namespace
