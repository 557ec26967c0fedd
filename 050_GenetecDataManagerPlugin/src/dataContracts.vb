' Defines the event payloads that are serialized and carried inside a GenetecMSMQEvent wrapper.
' The base class holds an entity guid and an add-or-update flag, and derived classes add
' cardholder, credential and access-activity data. The XmlInclude attributes let XmlSerializer
' accept the derived types wherever a base-typed field such as the wrapper's payload is
' serialized. PrintFieldValues renders public fields as text for inspection, and disposing the
' wrapper disposes its payload.
Imports Ralvaria.Utilities

<Serializable()>
<System.Xml.Serialization.XmlInclude(GetType(SerializableActivitySWEvent))>
<System.Xml.Serialization.XmlInclude(GetType(SerializableEntitySWEvent))>
<System.Xml.Serialization.XmlInclude(GetType(SerializableAccessLevelEntitySWEvent))>
Public Class SerializableSWEvent
	Implements IDisposable

	Public guid As Guid = Nothing
	Public bAddOrUpdate As Boolean

	''' <summary>
	''' Reflects over the runtime type, so derived-class fields are included, giving
	''' "&amp;name=value" pairs, each followed by a line break.
	''' </summary>
	Public Function PrintFieldValues() As String

		Dim sOut As String = ""
		For Each fieldinfo As System.Reflection.FieldInfo In Me.GetType().GetFields()
			Dim o As Object = fieldinfo.GetValue(Me)
			' A list that is Nothing fails both TypeOf tests and falls to the Else branch, where
			' it prints as an empty value.
			If (TypeOf o Is List(Of String)) OrElse (TypeOf o Is List(Of Guid)) Then

				sOut += "&" + fieldinfo.Name & "="
				' Each list item is followed by a comma and a line break, so a two-item list
				' prints two comma-terminated lines.
				For Each item As Object In CType(o, System.Collections.IEnumerable)
					sOut += item.ToString() + "," & vbCrLf
				Next

			Else
				sOut += "&" + fieldinfo.Name & "=" & modGeneral.NullToString(If(o Is Nothing, "", o.ToString()), "") & vbCrLf
			End If
		Next fieldinfo

		Return sOut
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean  ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Repeated calls clear guid only once, and the flag is set even when disposing is False.
		If Not Me.disposedValue Then
			If disposing Then
				guid = Nothing
			End If

		End If
		Me.disposedValue = True
	End Sub


	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub


#End Region
End Class


<Serializable()>
Public Class SerializableEntitySWEvent
	Inherits SerializableSWEvent

	Public Sub New()
		' required for serialization
	End Sub

	Public Sub New(g As Guid, bAddUpdate As Boolean)
		Me.guid = g
		Me.bAddOrUpdate = bAddUpdate
	End Sub

End Class


<Serializable()>
Public Class SerializableAccessLevelEntitySWEvent
	Inherits SerializableEntitySWEvent

	Public lcardholderGuids As List(Of Guid)
	''' <summary>
	''' The constructor below replaces this empty list with the caller's reference, which may be
	''' Nothing.
	''' </summary>
	Public lcredentialGuids As List(Of Guid) = New List(Of Guid)

	Public Sub New()
		' required for serialization
	End Sub

	Public Sub New(g As Guid, bAddUpdate As Boolean, lCardholders As List(Of Guid), lCredentials As List(Of Guid))
		MyBase.New(g, bAddUpdate)
		Me.lcardholderGuids = lCardholders
		Me.lcredentialGuids = lCredentials
	End Sub


#Region "IDisposable Support"
	' IDisposable
	Protected Overrides Sub Dispose(disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub

#End Region
End Class


<Serializable()>
<System.Xml.Serialization.XmlInclude(GetType(SerializableSWEvent))>
Public Class SerializableActivitySWEvent
	Inherits SerializableSWEvent
	Public eventType As Genetec.Sdk.EventType
	Public dtTimestamp As DateTime
	Public AccessPointGuid As String
	Public lCredentialsGuids As List(Of Guid)
	Public DoorSideGuid As String

	Public Sub New()
		' required for serialization
	End Sub

	''' <summary>
	''' eventType is not assigned here, so it keeps its default value.
	''' </summary>
	Public Sub New(e As Genetec.Sdk.Events.Cardholder.CardholderAccessGrantedEvent, g As Guid)
		Me.guid = g
		Me.bAddOrUpdate = True
		dtTimestamp = e.Timestamp
		AccessPointGuid = e.AccessPoint.ToString()
		' With no credentials the list stays Nothing rather than empty.
		If e.Credentials.Count > 0 Then

			lCredentialsGuids = New List(Of Guid)
			For Each c As Guid In e.Credentials
				lCredentialsGuids.Add(c)
			Next

		End If
		DoorSideGuid = e.DoorSide.ToString()
	End Sub


End Class

<Serializable()>
Public Class GenetecMSMQEvent
	Implements IDisposable

	''' <summary>
	''' The payload, typed as the base class so any XmlInclude-listed subtype can be serialized.
	''' </summary>
	Public o As SerializableSWEvent
	Public lType As DataManagerBase.modDataManagerEnums.LISTS
	Public bRemoveEvent As Boolean
	Public Sub New()
		' required
	End Sub


	Public Sub New(_o As SerializableSWEvent, _lType As DataManagerBase.modDataManagerEnums.LISTS, _bRemoveEvent As Boolean)
		Me.o = _o
		Me.lType = _lType
		Me.bRemoveEvent = _bRemoveEvent
	End Sub
#Region "IDisposable Support"
	Private disposedValue As Boolean  ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' Disposing the wrapper also disposes the payload, clearing its guid.
				If Me.o IsNot Nothing Then
					Me.o.Dispose()
				End If

			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub

#End Region

End Class
