' Plays the GMS event dispatcher's part: loads a listener assembly, tells the listener it runs on the active server,
' and hands it one event when the listener's filters admit it.
' Usage: mono PacomGMS.exe <listener.dll> access <facility/card> <siteNo> <readerNo> <txnType>
'        mono PacomGMS.exe <listener.dll> cardholder <facility/card> <actionCode>
Imports System.Reflection

Namespace Global.Pacom.Gms.EventDispatching

    Public Class cEventDispatcher
        Private ReadOnly m_listener As IListener

        Public Sub New(sListenerAssembly As String)
            Dim t = Assembly.LoadFrom(sListenerAssembly).GetTypes().First(Function(x) GetType(IListener).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            m_listener = DirectCast(Activator.CreateInstance(t), IListener)
            m_listener.UpdateGMSInfo(New GMSEnvironmentInfo With {.m_bActiveServer = True})
        End Sub

        Public Function Dispatch(ev As GMS_CARDACCESS_EVENT) As Boolean
            Dim f = m_listener.EventFilter?.CardAccessEventFilter
            If f Is Nothing OrElse ev.TxnType > 63 OrElse (f.TxnTypes.Value And (1UL << ev.TxnType)) = 0 Then Return False
            m_listener.OnCardAccessEvent(ev)
            Return True
        End Function

        Public Function Dispatch(ev As GMS_CARDHOLDER_DATA_CHANGE_EVENT) As Boolean
            Dim f = m_listener.EventFilter?.CardholderDataChangeFilter
            If f Is Nothing OrElse (f.ActionsBitmask And ev.ActionCode) = 0 Then Return False
            m_listener.OnCardholderDataChangeEvent(ev)
            Return True
        End Function

        Public Shared Function Main(args As String()) As Integer
            Dim dispatcher As New cEventDispatcher(args(0))
            Dim bSent As Boolean
            If args(1) = "access" Then
                bSent = dispatcher.Dispatch(New GMS_CARDACCESS_EVENT With {.CardID = GMS_CARD_ID.Parse(args(2)), .SiteNo = CUShort(args(3)),
                    .ReaderNo = CByte(args(4)), .TxnType = CByte(args(5)), .TxnTime = DateTime.Now})
            Else
                bSent = dispatcher.Dispatch(New GMS_CARDHOLDER_DATA_CHANGE_EVENT With {.CardID = GMS_CARD_ID.Parse(args(2)), .ActionCode = CByte(args(3))})
            End If
            Console.WriteLine(If(bSent, "dispatched", "filtered out"))
            Return If(bSent, 0, 1)
        End Function
    End Class

End Namespace
