' Defines two serializable sets of on/off flags, each with change notification, so they can be
' sent as XML and bound to a user interface. Each public Boolean property stores its value in a
' private backing field. When a value actually changes, the setter fires PropertyChanged through
' RaisePropertyChanged, using the property's name as a string. DataContract and DataMember
' attributes control how DataContractSerializer names, orders and requires each element.
' Serializable, OptionalField and NonSerialized control the binary serialization path. Elements
' the contract does not know are kept in ExtensionData, so a round trip through
' DataContractSerializer does not drop them.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System
''' <summary>
''' The DataContract Name and Namespace set the XML element name and namespace, so renaming the CLR
''' class leaves the wire format unchanged. Changing either attribute value breaks exchange with
''' peers that use the current contract. DebuggerStepThrough makes the debugger step over these
''' accessors.
''' </summary>
<DebuggerStepThrough(), GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), DataContract([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="DoorOptions")>
<Serializable>
Public Class DoorOptions
	Implements IExtensibleDataObject, INotifyPropertyChanged

	''' <summary>
	''' NonSerialized leaves the extension data out of binary serialization. After a binary round
	''' trip this field is Nothing, so unknown XML members captured earlier are not carried through
	''' that path.
	''' </summary>
	<NonSerialized>
	Private extensionDataField As ExtensionDataObject
	''' <summary>
	''' Every backing field starts False. A new instance therefore reports every option off until a
	''' setter or the deserializer assigns it.
	''' </summary>
	Private AntiTailgateField As Boolean
	Private SilentOperationField As Boolean
	Private ChimeField As Boolean
	Private FreeExitField As Boolean
	Private InterlockField As Boolean
	Private ReleaseButtonField As Boolean
	Private ExitPinsField As Boolean
	Private GuestField As Boolean
	Private ExitPIRField As Boolean
	Private FailsafeRelayField As Boolean
	Private ToggleOpField As Boolean
	Private IntruderPanelField As Boolean
	Private AccessOnlyField As Boolean
	Private BreakGlassField As Boolean
	Private TokenTriggerField As Boolean
	Private NoFallbackModeField As Boolean
	Private HistoricLoggingEnabledField As Boolean
	Private MirrorOptGuestInternallyField As Boolean
	Private PermanentBacklightField As Boolean
	Private AutobacklightField As Boolean
	Private ElockFailSafeField As Boolean
	''' <summary>
	''' OptionalField lets binary streams written without this field still deserialize, leaving it
	''' False. The fields above, which lack the attribute, carry no such allowance in that path.
	''' </summary>
	<OptionalField>
	Private UnlockOnExitField As Boolean
	<OptionalField>
	Private BollardField As Boolean
	''' <summary>
	''' Unlike the OptionalField-marked fields around it, this field has no OptionalField attribute.
	''' Its DataMember below is also IsRequired.
	''' </summary>
	Private UnlockFirstAccessField As Boolean
	<OptionalField>
	Private AirlockField As Boolean
	<OptionalField>
	Private LockdownReaderField As Boolean
	<OptionalField>
	Private OP2_AjarField As Boolean
	<OptionalField>
	Private OP2_ForcedField As Boolean
	<OptionalField>
	Private OP3_AjarField As Boolean
	<OptionalField>
	Private OP3_ForcedField As Boolean
	<OptionalField>
	Private Deny_White_CardField As Boolean
	<OptionalField>
	Private DeadboltMonitorField As Boolean
	<OptionalField>
	Private DeadboltProblemOP2Field As Boolean
	<OptionalField>
	Private DeadboltProblemOP3Field As Boolean
	<OptionalField>
	Private CardAndPinForArmDisarmField As Boolean
	<OptionalField>
	Private AlarmPanelSetOP2Field As Boolean
	<OptionalField>
	Private AlarmPanelFailedSetOP2Field As Boolean
	<OptionalField>
	Private AlarmPanelSetOP3Field As Boolean
	<OptionalField>
	Private AlarmPanelFailedSetOP3Field As Boolean
	<OptionalField>
	Private SuppressDoorForcedAfterPBField As Boolean
	<OptionalField>
	Private ReaderBuzzerLEDDoorForcedField As Boolean
	<OptionalField>
	Private ReaderBuzzerLEDDoorAjarField As Boolean
	<OptionalField>
	Private ReaderBuzzerLEDDoorPreAjarField As Boolean
	''' <summary>
	''' Raised synchronously on the thread that calls a setter, and only after the backing field
	''' already holds the new value. Handlers that read the property back therefore see the updated
	''' state.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' DataContractSerializer puts elements it cannot match to a DataMember into this property when
	''' reading. It writes them back when serializing, so members added by a newer peer survive a
	''' pass through this class.
	''' </summary>
	Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
		Get
			Return Me.extensionDataField
		End Get
		Set(ByVal Value As ExtensionDataObject)
			Me.extensionDataField = Value
		End Set
	End Property
	''' <summary>
	''' A DataMember without Order is written before all ordered members. Members in that group are
	''' sorted alphabetically, so AntiTailgate is written first and SilentOperation second, before
	''' Chime at Order 2. IsRequired makes deserialization throw a SerializationException if the
	''' element is absent.
	''' </summary>
	<DataMember(IsRequired:=True)>
	Public Property AntiTailgate() As Boolean
		Get
			Return Me.AntiTailgateField
		End Get
		Set(ByVal value As Boolean)
			' The comparison makes re-assigning the current value a no-op. For example, setting
			' True on a flag that is already True raises nothing, so listeners see only real
			' transitions.
			If Not Me.AntiTailgateField.Equals(value) Then
				Me.AntiTailgateField = value
				' The string must match the property name exactly. Renaming the property without
				' updating this literal leaves data bindings listening for a name that never
				' arrives.
				Me.RaisePropertyChanged("AntiTailgate")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True)>
	Public Property SilentOperation() As Boolean
		Get
			Return Me.SilentOperationField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.SilentOperationField.Equals(value) Then
				Me.SilentOperationField = value
				Me.RaisePropertyChanged("SilentOperation")
			End If
		End Set
	End Property
	''' <summary>
	''' DataContractSerializer expects elements in this order when reading. If Chime arrived before
	''' SilentOperation, it would not bind to this member. Being required, its absence in sequence
	''' would then fail deserialization.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=2)>
	Public Property Chime() As Boolean
		Get
			Return Me.ChimeField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ChimeField.Equals(value) Then
				Me.ChimeField = value
				Me.RaisePropertyChanged("Chime")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=3)>
	Public Property FreeExit() As Boolean
		Get
			Return Me.FreeExitField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.FreeExitField.Equals(value) Then
				Me.FreeExitField = value
				Me.RaisePropertyChanged("FreeExit")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=4)>
	Public Property Interlock() As Boolean
		Get
			Return Me.InterlockField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.InterlockField.Equals(value) Then
				Me.InterlockField = value
				Me.RaisePropertyChanged("Interlock")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=5)>
	Public Property ReleaseButton() As Boolean
		Get
			Return Me.ReleaseButtonField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ReleaseButtonField.Equals(value) Then
				Me.ReleaseButtonField = value
				Me.RaisePropertyChanged("ReleaseButton")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=6)>
	Public Property ExitPins() As Boolean
		Get
			Return Me.ExitPinsField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ExitPinsField.Equals(value) Then
				Me.ExitPinsField = value
				Me.RaisePropertyChanged("ExitPins")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=7)>
	Public Property Guest() As Boolean
		Get
			Return Me.GuestField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.GuestField.Equals(value) Then
				Me.GuestField = value
				Me.RaisePropertyChanged("Guest")
			End If
		End Set
	End Property
	''' <summary>
	''' The same compare, assign, notify pattern repeats for every flag. Only the backing field and
	''' the name string differ, and these must stay paired when a property is copied to add a new
	''' option.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=8)>
	Public Property ExitPIR() As Boolean
		Get
			Return Me.ExitPIRField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ExitPIRField.Equals(value) Then
				Me.ExitPIRField = value
				Me.RaisePropertyChanged("ExitPIR")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=9)>
	Public Property FailsafeRelay() As Boolean
		Get
			Return Me.FailsafeRelayField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.FailsafeRelayField.Equals(value) Then
				Me.FailsafeRelayField = value
				Me.RaisePropertyChanged("FailsafeRelay")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=10)>
	Public Property ToggleOp() As Boolean
		Get
			Return Me.ToggleOpField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ToggleOpField.Equals(value) Then
				Me.ToggleOpField = value
				Me.RaisePropertyChanged("ToggleOp")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=11)>
	Public Property IntruderPanel() As Boolean
		Get
			Return Me.IntruderPanelField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.IntruderPanelField.Equals(value) Then
				Me.IntruderPanelField = value
				Me.RaisePropertyChanged("IntruderPanel")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=12)>
	Public Property AccessOnly() As Boolean
		Get
			Return Me.AccessOnlyField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AccessOnlyField.Equals(value) Then
				Me.AccessOnlyField = value
				Me.RaisePropertyChanged("AccessOnly")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=13)>
	Public Property BreakGlass() As Boolean
		Get
			Return Me.BreakGlassField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.BreakGlassField.Equals(value) Then
				Me.BreakGlassField = value
				Me.RaisePropertyChanged("BreakGlass")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=14)>
	Public Property TokenTrigger() As Boolean
		Get
			Return Me.TokenTriggerField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.TokenTriggerField.Equals(value) Then
				Me.TokenTriggerField = value
				Me.RaisePropertyChanged("TokenTrigger")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=15)>
	Public Property NoFallbackMode() As Boolean
		Get
			Return Me.NoFallbackModeField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.NoFallbackModeField.Equals(value) Then
				Me.NoFallbackModeField = value
				Me.RaisePropertyChanged("NoFallbackMode")
			End If
		End Set
	End Property
	''' <summary>
	''' Orders 2 through 20 are all IsRequired. A payload missing any one of them, such as
	''' HistoricLoggingEnabled, is rejected rather than defaulted.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=16)>
	Public Property HistoricLoggingEnabled() As Boolean
		Get
			Return Me.HistoricLoggingEnabledField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.HistoricLoggingEnabledField.Equals(value) Then
				Me.HistoricLoggingEnabledField = value
				Me.RaisePropertyChanged("HistoricLoggingEnabled")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=17)>
	Public Property MirrorOptGuestInternally() As Boolean
		Get
			Return Me.MirrorOptGuestInternallyField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.MirrorOptGuestInternallyField.Equals(value) Then
				Me.MirrorOptGuestInternallyField = value
				Me.RaisePropertyChanged("MirrorOptGuestInternally")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=18)>
	Public Property PermanentBacklight() As Boolean
		Get
			Return Me.PermanentBacklightField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.PermanentBacklightField.Equals(value) Then
				Me.PermanentBacklightField = value
				Me.RaisePropertyChanged("PermanentBacklight")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=19)>
	Public Property Autobacklight() As Boolean
		Get
			Return Me.AutobacklightField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AutobacklightField.Equals(value) Then
				Me.AutobacklightField = value
				Me.RaisePropertyChanged("Autobacklight")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=20)>
	Public Property ElockFailSafe() As Boolean
		Get
			Return Me.ElockFailSafeField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ElockFailSafeField.Equals(value) Then
				Me.ElockFailSafeField = value
				Me.RaisePropertyChanged("ElockFailSafe")
			End If
		End Set
	End Property
	''' <summary>
	''' Without IsRequired, an XML payload lacking this element deserializes successfully and the
	''' flag stays False. Bollard at Order 22 behaves the same way. Together with OptionalField on
	''' the backing field, this accepts both older XML and older binary streams.
	''' </summary>
	<DataMember(Order:=21)>
	Public Property UnlockOnExit() As Boolean
		Get
			Return Me.UnlockOnExitField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.UnlockOnExitField.Equals(value) Then
				Me.UnlockOnExitField = value
				Me.RaisePropertyChanged("UnlockOnExit")
			End If
		End Set
	End Property
	<DataMember(Order:=22)>
	Public Property Bollard() As Boolean
		Get
			Return Me.BollardField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.BollardField.Equals(value) Then
				Me.BollardField = value
				Me.RaisePropertyChanged("Bollard")
			End If
		End Set
	End Property
	''' <summary>
	''' Although it sits between optional members, this one is IsRequired. A payload that includes
	''' UnlockOnExit and Bollard but omits UnlockFirstAccess still fails to deserialize.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=23)>
	Public Property UnlockFirstAccess() As Boolean
		Get
			Return Me.UnlockFirstAccessField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.UnlockFirstAccessField.Equals(value) Then
				Me.UnlockFirstAccessField = value
				Me.RaisePropertyChanged("UnlockFirstAccess")
			End If
		End Set
	End Property
	''' <summary>
	''' From here to Order 42, every member is optional in both serialization paths. A payload from
	''' a peer that knows only the first 23 members deserializes with all of these left False.
	''' </summary>
	<DataMember(Order:=24)>
	Public Property Airlock() As Boolean
		Get
			Return Me.AirlockField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AirlockField.Equals(value) Then
				Me.AirlockField = value
				Me.RaisePropertyChanged("Airlock")
			End If
		End Set
	End Property
	<DataMember(Order:=25)>
	Public Property LockdownReader() As Boolean
		Get
			Return Me.LockdownReaderField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.LockdownReaderField.Equals(value) Then
				Me.LockdownReaderField = value
				Me.RaisePropertyChanged("LockdownReader")
			End If
		End Set
	End Property
	<DataMember(Order:=26)>
	Public Property OP2_Ajar() As Boolean
		Get
			Return Me.OP2_AjarField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.OP2_AjarField.Equals(value) Then
				Me.OP2_AjarField = value
				Me.RaisePropertyChanged("OP2_Ajar")
			End If
		End Set
	End Property
	<DataMember(Order:=27)>
	Public Property OP2_Forced() As Boolean
		Get
			Return Me.OP2_ForcedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.OP2_ForcedField.Equals(value) Then
				Me.OP2_ForcedField = value
				Me.RaisePropertyChanged("OP2_Forced")
			End If
		End Set
	End Property
	<DataMember(Order:=28)>
	Public Property OP3_Ajar() As Boolean
		Get
			Return Me.OP3_AjarField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.OP3_AjarField.Equals(value) Then
				Me.OP3_AjarField = value
				Me.RaisePropertyChanged("OP3_Ajar")
			End If
		End Set
	End Property
	<DataMember(Order:=29)>
	Public Property OP3_Forced() As Boolean
		Get
			Return Me.OP3_ForcedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.OP3_ForcedField.Equals(value) Then
				Me.OP3_ForcedField = value
				Me.RaisePropertyChanged("OP3_Forced")
			End If
		End Set
	End Property
	''' <summary>
	''' The underscores are part of the property name and of the XML element name, because no
	''' DataMember Name overrides them. Peers must spell the element Deny_White_Card.
	''' </summary>
	<DataMember(Order:=30)>
	Public Property Deny_White_Card() As Boolean
		Get
			Return Me.Deny_White_CardField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.Deny_White_CardField.Equals(value) Then
				Me.Deny_White_CardField = value
				Me.RaisePropertyChanged("Deny_White_Card")
			End If
		End Set
	End Property
	<DataMember(Order:=31)>
	Public Property DeadboltMonitor() As Boolean
		Get
			Return Me.DeadboltMonitorField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DeadboltMonitorField.Equals(value) Then
				Me.DeadboltMonitorField = value
				Me.RaisePropertyChanged("DeadboltMonitor")
			End If
		End Set
	End Property
	<DataMember(Order:=32)>
	Public Property DeadboltProblemOP2() As Boolean
		Get
			Return Me.DeadboltProblemOP2Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DeadboltProblemOP2Field.Equals(value) Then
				Me.DeadboltProblemOP2Field = value
				Me.RaisePropertyChanged("DeadboltProblemOP2")
			End If
		End Set
	End Property
	<DataMember(Order:=33)>
	Public Property DeadboltProblemOP3() As Boolean
		Get
			Return Me.DeadboltProblemOP3Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DeadboltProblemOP3Field.Equals(value) Then
				Me.DeadboltProblemOP3Field = value
				Me.RaisePropertyChanged("DeadboltProblemOP3")
			End If
		End Set
	End Property
	<DataMember(Order:=34)>
	Public Property CardAndPinForArmDisarm() As Boolean
		Get
			Return Me.CardAndPinForArmDisarmField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.CardAndPinForArmDisarmField.Equals(value) Then
				Me.CardAndPinForArmDisarmField = value
				Me.RaisePropertyChanged("CardAndPinForArmDisarm")
			End If
		End Set
	End Property
	''' <summary>
	''' AlarmPanelSetOP2 and AlarmPanelFailedSetOP2 at Orders 35 and 36, and the OP3 pair at 37 and
	''' 38, are separate independent flags. Setting one never changes the other.
	''' </summary>
	<DataMember(Order:=35)>
	Public Property AlarmPanelSetOP2() As Boolean
		Get
			Return Me.AlarmPanelSetOP2Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AlarmPanelSetOP2Field.Equals(value) Then
				Me.AlarmPanelSetOP2Field = value
				Me.RaisePropertyChanged("AlarmPanelSetOP2")
			End If
		End Set
	End Property
	<DataMember(Order:=36)>
	Public Property AlarmPanelFailedSetOP2() As Boolean
		Get
			Return Me.AlarmPanelFailedSetOP2Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AlarmPanelFailedSetOP2Field.Equals(value) Then
				Me.AlarmPanelFailedSetOP2Field = value
				Me.RaisePropertyChanged("AlarmPanelFailedSetOP2")
			End If
		End Set
	End Property
	<DataMember(Order:=37)>
	Public Property AlarmPanelSetOP3() As Boolean
		Get
			Return Me.AlarmPanelSetOP3Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AlarmPanelSetOP3Field.Equals(value) Then
				Me.AlarmPanelSetOP3Field = value
				Me.RaisePropertyChanged("AlarmPanelSetOP3")
			End If
		End Set
	End Property
	<DataMember(Order:=38)>
	Public Property AlarmPanelFailedSetOP3() As Boolean
		Get
			Return Me.AlarmPanelFailedSetOP3Field
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AlarmPanelFailedSetOP3Field.Equals(value) Then
				Me.AlarmPanelFailedSetOP3Field = value
				Me.RaisePropertyChanged("AlarmPanelFailedSetOP3")
			End If
		End Set
	End Property
	<DataMember(Order:=39)>
	Public Property SuppressDoorForcedAfterPB() As Boolean
		Get
			Return Me.SuppressDoorForcedAfterPBField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.SuppressDoorForcedAfterPBField.Equals(value) Then
				Me.SuppressDoorForcedAfterPBField = value
				Me.RaisePropertyChanged("SuppressDoorForcedAfterPB")
			End If
		End Set
	End Property
	<DataMember(Order:=40)>
	Public Property ReaderBuzzerLEDDoorForced() As Boolean
		Get
			Return Me.ReaderBuzzerLEDDoorForcedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ReaderBuzzerLEDDoorForcedField.Equals(value) Then
				Me.ReaderBuzzerLEDDoorForcedField = value
				Me.RaisePropertyChanged("ReaderBuzzerLEDDoorForced")
			End If
		End Set
	End Property
	<DataMember(Order:=41)>
	Public Property ReaderBuzzerLEDDoorAjar() As Boolean
		Get
			Return Me.ReaderBuzzerLEDDoorAjarField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ReaderBuzzerLEDDoorAjarField.Equals(value) Then
				Me.ReaderBuzzerLEDDoorAjarField = value
				Me.RaisePropertyChanged("ReaderBuzzerLEDDoorAjar")
			End If
		End Set
	End Property
	''' <summary>
	''' Order 42 is the highest used here. A member given a larger Order is written after this one.
	''' Leaving a new member not required keeps existing payloads that lack it deserializable.
	''' </summary>
	<DataMember(Order:=42)>
	Public Property ReaderBuzzerLEDDoorPreAjar() As Boolean
		Get
			Return Me.ReaderBuzzerLEDDoorPreAjarField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ReaderBuzzerLEDDoorPreAjarField.Equals(value) Then
				Me.ReaderBuzzerLEDDoorPreAjarField = value
				Me.RaisePropertyChanged("ReaderBuzzerLEDDoorPreAjar")
			End If
		End Set
	End Property
	''' <summary>
	''' Protected, so subclasses can announce changes with the same event. VB's RaiseEvent does
	''' nothing when no handler is attached, so calling this on an unobserved instance is harmless.
	''' </summary>
	Protected Sub RaisePropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
End Class

''' <summary>
''' Uses the same contract namespace as DoorOptions and follows the same pattern. This smaller flag
''' set has its own change event and its own extension data store.
''' </summary>
<DebuggerStepThrough(), GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), DataContract([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="DoorAuxOptions")>
<Serializable>
Public Class DoorAuxOptions
	Implements IExtensibleDataObject, INotifyPropertyChanged

	''' <summary>
	''' As in DoorOptions, extension data is excluded from binary serialization and is lost after
	''' that kind of round trip.
	''' </summary>
	<NonSerialized>
	Private extensionDataField As ExtensionDataObject
	''' <summary>
	''' The first eleven flags, DoorAjar through BreakGlass, have no OptionalField attribute.
	''' Deadbolt and ShuntAuxRelay do, so only those two may be missing from older binary streams.
	''' </summary>
	Private DoorAjarField As Boolean
	Private DoorForcedField As Boolean
	Private DoorOpenField As Boolean
	Private AccessDeniedField As Boolean
	Private AccessGrantedField As Boolean
	Private DuresscodeField As Boolean
	Private ExitGrantedField As Boolean
	Private ExitDeniedField As Boolean
	Private FollowMainRelayField As Boolean
	Private ArmIntruderPanelField As Boolean
	Private BreakGlassField As Boolean
	<OptionalField>
	Private DeadboltField As Boolean
	<OptionalField>
	Private ShuntAuxRelayField As Boolean
	''' <summary>
	''' Separate from the DoorOptions event. Subscribing to one instance gives no notice of changes
	''' on a DoorOptions object held alongside it.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
		Get
			Return Me.extensionDataField
		End Get
		Set(ByVal Value As ExtensionDataObject)
			Me.extensionDataField = Value
		End Set
	End Property
	''' <summary>
	''' DoorAjar, DoorForced and DoorOpen have no Order. They are emitted first, in alphabetical
	''' order, ahead of AccessDenied at Order 3. All three are required, so an XML payload missing
	''' any of them is rejected.
	''' </summary>
	<DataMember(IsRequired:=True)>
	Public Property DoorAjar() As Boolean
		Get
			Return Me.DoorAjarField
		End Get
		Set(ByVal value As Boolean)
			' Equal values short-circuit, so the setter fires PropertyChanged at most once per
			' actual change, with the name DoorAjar.
			If Not Me.DoorAjarField.Equals(value) Then
				Me.DoorAjarField = value
				Me.RaisePropertyChanged("DoorAjar")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True)>
	Public Property DoorForced() As Boolean
		Get
			Return Me.DoorForcedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DoorForcedField.Equals(value) Then
				Me.DoorForcedField = value
				Me.RaisePropertyChanged("DoorForced")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True)>
	Public Property DoorOpen() As Boolean
		Get
			Return Me.DoorOpenField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DoorOpenField.Equals(value) Then
				Me.DoorOpenField = value
				Me.RaisePropertyChanged("DoorOpen")
			End If
		End Set
	End Property
	''' <summary>
	''' Ordering resumes at 3, following the three unordered members. A reader expects AccessDenied
	''' immediately after DoorOpen.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=3)>
	Public Property AccessDenied() As Boolean
		Get
			Return Me.AccessDeniedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AccessDeniedField.Equals(value) Then
				Me.AccessDeniedField = value
				Me.RaisePropertyChanged("AccessDenied")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=4)>
	Public Property AccessGranted() As Boolean
		Get
			Return Me.AccessGrantedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.AccessGrantedField.Equals(value) Then
				Me.AccessGrantedField = value
				Me.RaisePropertyChanged("AccessGranted")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=5)>
	Public Property Duresscode() As Boolean
		Get
			Return Me.DuresscodeField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DuresscodeField.Equals(value) Then
				Me.DuresscodeField = value
				Me.RaisePropertyChanged("Duresscode")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=6)>
	Public Property ExitGranted() As Boolean
		Get
			Return Me.ExitGrantedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ExitGrantedField.Equals(value) Then
				Me.ExitGrantedField = value
				Me.RaisePropertyChanged("ExitGranted")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=7)>
	Public Property ExitDenied() As Boolean
		Get
			Return Me.ExitDeniedField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ExitDeniedField.Equals(value) Then
				Me.ExitDeniedField = value
				Me.RaisePropertyChanged("ExitDenied")
			End If
		End Set
	End Property
	''' <summary>
	''' Required like its neighbours. Deserializing a payload without FollowMainRelay throws rather
	''' than leaving it False.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=8)>
	Public Property FollowMainRelay() As Boolean
		Get
			Return Me.FollowMainRelayField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.FollowMainRelayField.Equals(value) Then
				Me.FollowMainRelayField = value
				Me.RaisePropertyChanged("FollowMainRelay")
			End If
		End Set
	End Property
	<DataMember(IsRequired:=True, Order:=9)>
	Public Property ArmIntruderPanel() As Boolean
		Get
			Return Me.ArmIntruderPanelField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ArmIntruderPanelField.Equals(value) Then
				Me.ArmIntruderPanelField = value
				Me.RaisePropertyChanged("ArmIntruderPanel")
			End If
		End Set
	End Property
	''' <summary>
	''' This BreakGlass is independent of DoorOptions.BreakGlass. Each class keeps its own field,
	''' and changing one raises no event on the other.
	''' </summary>
	<DataMember(IsRequired:=True, Order:=10)>
	Public Property BreakGlass() As Boolean
		Get
			Return Me.BreakGlassField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.BreakGlassField.Equals(value) Then
				Me.BreakGlassField = value
				Me.RaisePropertyChanged("BreakGlass")
			End If
		End Set
	End Property
	''' <summary>
	''' Not required and backed by an OptionalField field. Payloads from peers that predate
	''' Deadbolt, in either XML or binary form, still deserialize, with Deadbolt left False.
	''' </summary>
	<DataMember(Order:=11)>
	Public Property Deadbolt() As Boolean
		Get
			Return Me.DeadboltField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.DeadboltField.Equals(value) Then
				Me.DeadboltField = value
				Me.RaisePropertyChanged("Deadbolt")
			End If
		End Set
	End Property
	''' <summary>
	''' The last ordered member, at Order 12, and optional in the same way as Deadbolt. A new member
	''' placed after it needs a higher Order to keep the existing element sequence valid.
	''' </summary>
	<DataMember(Order:=12)>
	Public Property ShuntAuxRelay() As Boolean
		Get
			Return Me.ShuntAuxRelayField
		End Get
		Set(ByVal value As Boolean)
			If Not Me.ShuntAuxRelayField.Equals(value) Then
				Me.ShuntAuxRelayField = value
				Me.RaisePropertyChanged("ShuntAuxRelay")
			End If
		End Set
	End Property
	''' <summary>
	''' Mirrors DoorOptions.RaisePropertyChanged. The name passed in is forwarded unchanged in the
	''' event arguments, and nothing is raised when no handler is attached.
	''' </summary>
	Protected Sub RaisePropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
End Class
