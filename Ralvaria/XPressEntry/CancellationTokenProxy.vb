Imports System.Runtime.Serialization
Imports System.Threading

Namespace Cancellation

    ' Stands in a contract signature for a CancellationToken, which cannot cross the wire; on the
    ' service side it turns into the token of its own source.
    <DataContract>
    Public Class CancellationTokenProxy
        Private m_cts As New CancellationTokenSource

        Public Shared Widening Operator CType(p As CancellationTokenProxy) As CancellationToken
            If p Is Nothing Then Return CancellationToken.None
            If p.m_cts Is Nothing Then p.m_cts = New CancellationTokenSource
            Return p.m_cts.Token
        End Operator
    End Class

End Namespace
