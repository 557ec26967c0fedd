' Carries the replies and records the plugin exchanges with the DTU service through
' DataContractSerializer. There are status replies for sites, subpanels, version and badge or card
' queries, plus an auto-increment value and area occupancy. Each PwStatus… reply extends PwStatus
' and adds a result array or values; PwStatusAutoInc, PwAreaOccupant, PwArea and PwAreaLogDev
' stand alone and declare their own ExtensionData and PropertyChanged. Data links one way: an
' occupant points to a PwArea, whose LogDevs array holds PwAreaLogDev entries, each naming a
' PwLogDev and an in, out or internal direction. Every data property setter stores the value and
' raises PropertyChanged with the property's name only when the new value is not the one already
' held, so listeners hear nothing for repeated assignments.
Namespace PwDtuServiceReference

    ''' <summary>
    ''' Adds a Sites array to whatever PwStatus carries. The contract name and StatusContracts
    ''' namespace must match the XML the service sends, or DataContractSerializer will not map the
    ''' element to this type. PwStatus members are written before Sites, since base-type members
    ''' always come first.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusGetSites")>  _
    Public Class PwStatusGetSites
        Inherits ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        ''' <summary>
        ''' OptionalField lets a binary-formatted stream (the class is also Serializable) that lacks
        ''' this field still deserialize, leaving the array Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SitesField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSite

        ''' <summary>
        ''' The getter hands out the stored array itself, so changing its elements alters this
        ''' object without raising PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Sites() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSite()
            Get
                Return Me.SitesField
            End Get
            Set
                ' The comparison is by reference: assigning a new array with identical sites still
                ' raises the event, while reassigning the held instance, or Nothing when already
                ' Nothing, does not. RaisePropertyChanged here is the one PwStatus provides.
                If (Object.ReferenceEquals(Me.SitesField, value) <> True) Then
                    Me.SitesField = value
                    Me.RaisePropertyChanged("Sites")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The Name argument is split over two lines with &amp;, which still yields the single contract
    ''' name PwStatusGetSubpanels; both halves must stay together when editing.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusGetSubpan"& _ 
            "els")>  _
    Public Class PwStatusGetSubpanels
        Inherits ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SubpanelsField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSubpanel

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Subpanels() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSubpanel()
            Get
                Return Me.SubpanelsField
            End Get
            Set
                ' Same reference test as Sites: reassigning the array already held is a no-op and
                ' sends no notification.
                If (Object.ReferenceEquals(Me.SubpanelsField, value) <> True) Then
                    Me.SubpanelsField = value
                    Me.RaisePropertyChanged("Subpanels")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Three version strings on top of PwStatus. None has an Order, so after the PwStatus members
    ''' they serialize alphabetically: DtuServiceVersion, ProWatchBuild, ProWatchVersion.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusGetVersio"& _ 
            "n")>  _
    Public Class PwStatusGetVersion
        Inherits ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        ''' <summary>
        ''' Each of these strings stays Nothing when the reply omits its element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DtuServiceVersionField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProWatchBuildField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProWatchVersionField As String

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DtuServiceVersion() As String
            Get
                Return Me.DtuServiceVersionField
            End Get
            Set
                ' Strings are compared by reference, not content: setting "2.1" while a different
                ' string instance "2.1" is held still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.DtuServiceVersionField, value) <> True) Then
                    Me.DtuServiceVersionField = value
                    Me.RaisePropertyChanged("DtuServiceVersion")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ProWatchBuild() As String
            Get
                Return Me.ProWatchBuildField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProWatchBuildField, value) <> True) Then
                    Me.ProWatchBuildField = value
                    Me.RaisePropertyChanged("ProWatchBuild")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ProWatchVersion() As String
            Get
                Return Me.ProWatchVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProWatchVersionField, value) <> True) Then
                    Me.ProWatchVersionField = value
                    Me.RaisePropertyChanged("ProWatchVersion")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs QueryCount with a Badges array. QueryCount has no Order and Badges has Order 1, and
    ''' unordered members are written first, so the wire order is the PwStatus members, then
    ''' QueryCount, then Badges.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusQueryBadg"& _ 
            "es")>  _
    Public Class PwStatusQueryBadges
        Inherits ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        ''' <summary>
        ''' An Integer defaults to 0 when the element is absent, so a missing count reads the same
        ''' as a count of zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private QueryCountField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgesField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge

        ''' <summary>
        ''' Nothing here ties QueryCount to the length of Badges; the two are set independently.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property QueryCount() As Integer
            Get
                Return Me.QueryCountField
            End Get
            Set
                ' Value comparison: setting 5 while 5 is held raises nothing; changing it to 6
                ' raises exactly one PropertyChanged("QueryCount").
                If (Me.QueryCountField.Equals(value) <> True) Then
                    Me.QueryCountField = value
                    Me.RaisePropertyChanged("QueryCount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Order 1 places Badges after QueryCount; the serializer expects the elements in that
        ''' sequence.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property Badges() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge()
            Get
                Return Me.BadgesField
            End Get
            Set
                ' Reference test, as with the other arrays: a fresh array raises the event even
                ' when its contents match the old one.
                If (Object.ReferenceEquals(Me.BadgesField, value) <> True) Then
                    Me.BadgesField = value
                    Me.RaisePropertyChanged("Badges")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same layout as PwStatusQueryBadges with PwCard entries: PwStatus members, then QueryCount,
    ''' then Cards at Order 1.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusQueryCard"& _ 
            "s")>  _
    Public Class PwStatusQueryCards
        Inherits ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private QueryCountField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardsField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property QueryCount() As Integer
            Get
                Return Me.QueryCountField
            End Get
            Set
                ' Equal counts raise nothing; any different integer raises one notification.
                If (Me.QueryCountField.Equals(value) <> True) Then
                    Me.QueryCountField = value
                    Me.RaisePropertyChanged("QueryCount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Order 1 keeps Cards after QueryCount on the wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property Cards() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard()
            Get
                Return Me.CardsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardsField, value) <> True) Then
                    Me.CardsField = value
                    Me.RaisePropertyChanged("Cards")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Does not derive from PwStatus, so it declares its own ExtensionData, PropertyChanged and
    ''' RaisePropertyChanged. With no Order set, ColumnName and AutoIncValue serialize
    ''' alphabetically as AutoIncValue then ColumnName.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts", Name:="PwStatusAutoInc"& _ 
            "")>  _
    Public Class PwStatusAutoInc
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps extension data out of binary serialization; only
        ''' DataContractSerializer fills and uses it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AutoIncValueField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ColumnNameField As String

        ''' <summary>
        ''' For IExtensibleDataObject, elements the service sends that this class does not declare
        ''' are kept here and written back out when the object is serialized again, so a round trip
        ''' does not drop them. Its setter raises no PropertyChanged.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AutoIncValue() As Integer
            Get
                Return Me.AutoIncValueField
            End Get
            Set
                ' Holds 0 until set or deserialized; assigning 0 to a fresh object therefore
                ' raises no event.
                If (Me.AutoIncValueField.Equals(value) <> True) Then
                    Me.AutoIncValueField = value
                    Me.RaisePropertyChanged("AutoIncValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ColumnName() As String
            Get
                Return Me.ColumnNameField
            End Get
            Set
                ' ColumnName uses the same reference test as every other string setter here.
                If (Object.ReferenceEquals(Me.ColumnNameField, value) <> True) Then
                    Me.ColumnNameField = value
                    Me.RaisePropertyChanged("ColumnName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raised synchronously from the data setters, so handlers run on whichever thread assigned
        ''' the property.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected, so only this class and its subclasses can raise the event. RaiseEvent does
        ''' nothing when no handler is attached, so no null check is needed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' One occupancy record: the area, event time and logical device, plus badge, name and card
    ''' details. It uses the DataContracts namespace rather than StatusContracts. Unordered members
    ''' serialize first, alphabetically (Area, EventTime, LogDevID), then LogDevDesc through EventID
    ''' by their Order values 3 to 9.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwAreaOccupant")>  _
    Public Class PwAreaOccupant
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' Holds a reference to a PwArea, so occupants given the same PwArea instance share it and
        ''' see each other's changes to it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AreaField As PwArea

        ''' <summary>
        ''' A Date defaults to Date.MinValue when the element is absent, not Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventTimeField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevIDField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevDescField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirstNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MiddleNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNumberField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventIDField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Reference comparison: assigning a different PwArea object with the same AreaID still
        ''' raises the event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Area() As PwArea
            Get
                Return Me.AreaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AreaField, value) <> True) Then
                    Me.AreaField = value
                    Me.RaisePropertyChanged("Area")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventTime() As Date
            Get
                Return Me.EventTimeField
            End Get
            Set
                ' Date.Equals compares ticks only, so assigning the same instant with a different
                ' Kind (Local versus Utc) raises no event and keeps the previously stored Kind.
                If (Me.EventTimeField.Equals(value) <> True) Then
                    Me.EventTimeField = value
                    Me.RaisePropertyChanged("EventTime")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevID() As String
            Get
                Return Me.LogDevIDField
            End Get
            Set
                ' LogDevID is a string here, while PwAreaLogDev holds a PwLogDev object; nothing
                ' in this class links the two.
                If (Object.ReferenceEquals(Me.LogDevIDField, value) <> True) Then
                    Me.LogDevIDField = value
                    Me.RaisePropertyChanged("LogDevID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No member uses Order 1 or 2, but the gap is harmless: Order 3 still follows the three
        ''' unordered members.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property LogDevDesc() As String
            Get
                Return Me.LogDevDescField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevDescField, value) <> True) Then
                    Me.LogDevDescField = value
                    Me.RaisePropertyChanged("LogDevDesc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Order 4 puts BadgeID after LogDevDesc and before the name fields.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeIDField, value) <> True) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The name parts serialize as LastName, FirstName, MiddleName (Orders 5 to 7), not in
        ''' reading order.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Public Property LastName() As String
            Get
                Return Me.LastNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LastNameField, value) <> True) Then
                    Me.LastNameField = value
                    Me.RaisePropertyChanged("LastName")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Public Property FirstName() As String
            Get
                Return Me.FirstNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FirstNameField, value) <> True) Then
                    Me.FirstNameField = value
                    Me.RaisePropertyChanged("FirstName")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property MiddleName() As String
            Get
                Return Me.MiddleNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MiddleNameField, value) <> True) Then
                    Me.MiddleNameField = value
                    Me.RaisePropertyChanged("MiddleName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CardNumber is kept as a string, so leading zeros or non-digit characters from the
        ''' service survive unchanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Public Property CardNumber() As String
            Get
                Return Me.CardNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardNumberField, value) <> True) Then
                    Me.CardNumberField = value
                    Me.RaisePropertyChanged("CardNumber")
                End If
            End Set
        End Property

        ''' <summary>
        ''' EventID has the highest Order and is written last.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property EventID() As String
            Get
                Return Me.EventIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EventIDField, value) <> True) Then
                    Me.EventIDField = value
                    Me.RaisePropertyChanged("EventID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Separate from the PropertyChanged event declared in every other class here; a handler
        ''' must subscribe to each object it watches.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' An area with an ID, a description and its device entries. No member has an Order, so they
    ''' serialize alphabetically: AreaID, Description, LogDevs.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwArea")>  _
    Public Class PwArea
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AreaIDField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String

        ''' <summary>
        ''' Each PwAreaLogDev entry carries its own AreaID as well; nothing here checks that it
        ''' matches this area's AreaID.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevsField() As PwAreaLogDev

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AreaID() As String
            Get
                Return Me.AreaIDField
            End Get
            Set
                ' String reference test: the same text in a new string instance still counts as a
                ' change.
                If (Object.ReferenceEquals(Me.AreaIDField, value) <> True) Then
                    Me.AreaIDField = value
                    Me.RaisePropertyChanged("AreaID")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> True) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevs() As PwAreaLogDev()
            Get
                Return Me.LogDevsField
            End Get
            Set
                ' The getter returns the stored array, so editing entries in place raises nothing
                ' here; only replacing the array notifies.
                If (Object.ReferenceEquals(Me.LogDevsField, value) <> True) Then
                    Me.LogDevsField = value
                    Me.RaisePropertyChanged("LogDevs")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Each property passes its own name, so a handler can tell which member changed by reading
        ''' PropertyName.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Links one PwLogDev to an area and marks the reader's direction. AreaID and LogDev, which
    ''' have no Order, are written alphabetically first, then InOut at Order 2.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwAreaLogDev")>  _
    Public Class PwAreaLogDev
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AreaIDField As String

        ''' <summary>
        ''' Holds a reference to a PwLogDev; changes made inside that object raise no event on this
        ''' entry.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevField As PwLogDev

        ''' <summary>
        ''' An enum field starts at 0, which is In, so an entry whose reply omits InOut reads as In.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InOutField As pwInOutReader

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AreaID() As String
            Get
                Return Me.AreaIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AreaIDField, value) <> True) Then
                    Me.AreaIDField = value
                    Me.RaisePropertyChanged("AreaID")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDev() As PwLogDev
            Get
                Return Me.LogDevField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevField, value) <> True) Then
                    Me.LogDevField = value
                    Me.RaisePropertyChanged("LogDev")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property InOut() As pwInOutReader
            Get
                Return Me.InOutField
            End Get
            Set
                ' Enum values compare by value: setting In on a new entry raises nothing, because
                ' the field already holds In; switching to Out raises one notification.
                If (Me.InOutField.Equals(value) <> True) Then
                    Me.InOutField = value
                    Me.RaisePropertyChanged("InOut")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' The enum is nested, so its contract name is PwAreaLogDev.pwInOutReader. EnumMember makes
        ''' DataContractSerializer write the member names In, Out and Internal rather than numbers,
        ''' so a value cast from any other integer cannot be serialized.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwAreaLogDev.pwInO"& _ 
                "utReader")>  _
        Public Enum pwInOutReader As Integer

            ''' <summary>
            ''' In is a Visual Basic keyword, hence the brackets; the serialized name is still In.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            [In] = 0

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Out = 1

            ''' <summary>
            ''' Internal is the third direction, besides In and Out, that a reader can take within
            ''' an area.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Internal = 2
        End Enum

    End Class

End Namespace
