' Holds one licence record as the server's web service sends it and accepts it back, for
' DataContractSerializer to read and write. Every property is a plain get/set over a private
' backing field. None of them validates, converts or checks one member against another, so callers
' read exactly what the service sent. Feature allowances and device counts travel as strings next
' to Date expiries, alongside two Long identifiers and free-text site and installer details.
' Elements this class does not declare, or that arrive out of ordinal order, are kept in
' ExtensionData. A record read from the service and sent back therefore keeps them.
Namespace GXSV
    ''' <summary>
    ''' Licence record as the server's web service sends and accepts it. Each licensed feature or
    ''' device count is a String value paired with a Date member named after it plus "Expiry". The
    ''' DataContract Name and Namespace must match the service's schema exactly. If either differs,
    ''' DataContractSerializer will not recognise the service's CLicenseData elements as this type.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="CLicenseData", [Namespace]:="http://schemas.datacontract.org/2004/07/GXSV")> _
    Public Class CLicenseData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject

        ''' <summary>
        ''' Backing store for ExtensionData. It holds any elements the service sends that this class
        ''' does not declare. Passing the same instance back to the service writes those elements
        ''' out again, so they survive a read-modify-send round trip.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' Allowances are strings on the wire, not integers. Callers must parse them and must
        ''' handle Nothing when the element was absent or sent as nil.
        ''' </summary>
        Private ActiveDirectoryOperatorsField As String

        ''' <summary>
        ''' Date is a value type, so an expiry element missing from a message leaves Date.MinValue
        ''' (1 January 0001). That cannot be told apart from a minimum date the service actually
        ''' sent. Code comparing expiries against today should treat MinValue with that in mind.
        ''' </summary>
        Private ActiveDirectoryOperatorsExpiryField As Date

        ''' <summary>
        ''' Pairs with ActiveDirectoryUsersExpiryField below. The serializer reads and writes both
        ''' through their same-named properties, because the DataMember attributes sit on the
        ''' properties and not on these fields.
        ''' </summary>
        Private ActiveDirectoryUsersField As String

        ''' <summary>
        ''' Written as an xs:dateTime element, and the serializer keeps the DateTimeKind when it
        ''' writes. A Utc value gets a trailing Z, a Local value gets its offset and an Unspecified
        ''' value gets neither. The same instant can therefore look different on the wire depending
        ''' on how the Date was built.
        ''' </summary>
        Private ActiveDirectoryUsersExpiryField As Date

        ''' <summary>
        ''' Stored separately from ApartmentsExpiryField, and nothing checks the two against each
        ''' other. A record can hold an allowance with a Date.MinValue expiry, or an expiry with a
        ''' Nothing allowance.
        ''' </summary>
        Private ApartmentsField As String

        Private ApartmentsExpiryField As Date

        ''' <summary>
        ''' Has no Expiry partner. It is serialized between ApartmentsExpiry and Attendance: "Apa"
        ''' sorts before "App" because 'a' 0x61 &lt; 'p' 0x70, and "App" sorts before "Att" because
        ''' 'p' 0x70 &lt; 't' 0x74.
        ''' </summary>
        Private ApplicationVersionField As String

        Private AttendanceField As String

        Private AttendanceExpiryField As Date

        ''' <summary>
        ''' BetaFeatures, Biometrics and BookingSystem are serialized in that order because their
        ''' second letters compare 'e' 0x65 &lt; 'i' 0x69 &lt; 'o' 0x6F.
        ''' </summary>
        Private BetaFeaturesField As String

        ''' <summary>
        ''' EmitDefaultValue is left at True, so the serializer writes this expiry even when it
        ''' holds Date.MinValue, as 0001-01-01T00:00:00. A record built from scratch and sent
        ''' therefore carries every expiry element, including ones the caller never set.
        ''' </summary>
        Private BetaFeaturesExpiryField As Date

        Private BiometricsField As String

        Private BiometricsExpiryField As Date

        Private BookingSystemField As String

        Private BookingSystemExpiryField As Date

        Private CSVImportField As String

        Private CSVImportExpiryField As Date

        Private CalendarActionsField As String

        Private CalendarActionsExpiryField As Date

        ''' <summary>
        ''' Serialized after the CalendarActions pair because 'C' 0x43 sorts before 'D' 0x44. No
        ''' member name between the two starts with any other letter.
        ''' </summary>
        Private DataSyncServiceField As String

        Private DataSyncServiceExpiryField As Date

        ''' <summary>
        ''' The EMailOnEvent expiry is singular and its value member EMailOnEvents is plural. Both
        ''' spellings are element names the service matches on, so neither can be renamed to agree
        ''' with the other.
        ''' </summary>
        Private EMailOnEventExpiryField As Date

        ''' <summary>
        ''' Declared after its expiry field only to mirror the wire order. Swapping these
        ''' declarations, or the property declarations, would change nothing on the wire, because
        ''' DataContractSerializer orders by member name and not by position in the source.
        ''' </summary>
        Private EMailOnEventsField As String

        ''' <summary>
        ''' 'O' 0x4F sorts before 'R' 0x52, so the EMailOnEvent pair is written before EMailReports
        ''' and its expiry.
        ''' </summary>
        Private EMailReportsField As String

        Private EMailReportsExpiryField As Date

        Private FloorPlansField As String

        Private FloorPlansExpiryField As Date

        ''' <summary>
        ''' Follows the FloorPlans pair because 'F' 0x46 &lt; 'G' 0x47. The capitalised GXSOAP
        ''' prefix only matters through the byte values of its characters.
        ''' </summary>
        Private GXSOAPInterfaceField As String

        Private GXSOAPInterfaceExpiryField As Date

        ''' <summary>
        ''' ID and Index are Long and default to 0 when their elements are absent. A 0 here does not
        ''' prove the service sent 0.
        ''' </summary>
        Private IDField As Long

        ''' <summary>
        ''' Index is serialized after ID because 'D' 0x44 sorts before 'n' 0x6E. If a Long element's
        ''' text is not a valid integer in range, deserialization of the whole record fails instead
        ''' of leaving 0. A String member, by contrast, accepts any text.
        ''' </summary>
        Private IndexField As Long

        ''' <summary>
        ''' Inovonics appears twice: once here as a feature value, and again as
        ''' NumberOfInovonicsIntegration. The two strings and their expiries are independent
        ''' members, and nothing in this class keeps them consistent.
        ''' </summary>
        Private InovonicsIntegrationField As String

        Private InovonicsIntegrationExpiryField As Date

        ''' <summary>
        ''' The six Installer fields are free text with no expiries. They serialize as Address,
        ''' Contact, Email, Fax, Name, Phone, which is both their ordinal order and their declared
        ''' order.
        ''' </summary>
        Private InstallerAddressField As String

        Private InstallerContactField As String

        Private InstallerEmailField As String

        Private InstallerFaxField As String

        Private InstallerNameField As String

        Private InstallerPhoneField As String

        Private KeyWatcherIntegrationField As String

        Private KeyWatcherIntegrationExpiryField As Date

        ''' <summary>
        ''' LicenseData and MachineData are carried as opaque strings. This class neither checks nor
        ''' interprets them.
        ''' </summary>
        Private LicenseDataField As String

        ''' <summary>
        ''' LicenseData precedes LicenseVersion on the wire because 'D' 0x44 &lt; 'V' 0x56.
        ''' </summary>
        Private LicenseVersionField As String

        Private MachineDataField As String

        Private MusterReportField As String

        Private MusterReportExpiryField As Date

        ''' <summary>
        ''' Name is written before Name2 because it is a prefix of Name2, and in ordinal comparison
        ''' a shorter prefix sorts first. Both are untyped strings, and no rule ties one to the
        ''' other.
        ''' </summary>
        Private NameField As String

        Private Name2Field As String

        ''' <summary>
        ''' Within the NumOf group the order is AllegionDoors, ControllerSNMP, SIP, from 'A' 0x41
        ''' &lt; 'C' 0x43 &lt; 'S' 0x53. Each value is followed directly by its own expiry.
        ''' </summary>
        Private NumOfAllegionDoorsField As String

        Private NumOfAllegionDoorsExpiryField As Date

        Private NumOfControllerSNMPField As String

        Private NumOfControllerSNMPExpiryField As Date

        Private NumOfSIPField As String

        Private NumOfSIPExpiryField As Date

        ''' <summary>
        ''' AperioDoors sorts before Areas because "Ap" and "Ar" compare 'p' 0x70 &lt; 'r' 0x72.
        ''' Both Aperio members therefore come before both Areas members.
        ''' </summary>
        Private NumberOfAperioDoorsField As String

        Private NumberOfAperioDoorsExpiryField As Date

        Private NumberOfAreasField As String

        Private NumberOfAreasExpiryField As Date

        Private NumberOfBiometricsField As String

        Private NumberOfBiometricsExpiryField As Date

        Private NumberOfCamerasField As String

        Private NumberOfCamerasExpiryField As Date

        Private NumberOfClientsField As String

        Private NumberOfClientsExpiryField As Date

        Private NumberOfControllersField As String

        Private NumberOfControllersExpiryField As Date

        ''' <summary>
        ''' DVRs is written before Doors. After "NumberOfD" the next characters are 'V' 0x56 and 'o'
        ''' 0x6F, and uppercase sorts first. Reordering the source so Doors comes above DVRs would
        ''' not change the wire order.
        ''' </summary>
        Private NumberOfDVRsField As String

        Private NumberOfDVRsExpiryField As Date

        Private NumberOfDoorsField As String

        Private NumberOfDoorsExpiryField As Date

        Private NumberOfElevatorHLIsField As String

        Private NumberOfElevatorHLIsExpiryField As Date

        ''' <summary>
        ''' ICT485Readers precedes InovonicsIntegration and Intercoms because 'C' 0x43 sorts before
        ''' 'n' 0x6E. Inovonics then precedes Intercoms because 'o' 0x6F &lt; 't' 0x74.
        ''' </summary>
        Private NumberOfICT485ReadersField As String

        Private NumberOfICT485ReadersExpiryField As Date

        Private NumberOfInovonicsIntegrationField As String

        Private NumberOfInovonicsIntegrationExpiryField As Date

        Private NumberOfIntercomsField As String

        Private NumberOfIntercomsExpiryField As Date

        Private NumberOfKabaLocksField As String

        Private NumberOfKabaLocksExpiryField As Date

        Private NumberOfOperatorsField As String

        Private NumberOfOperatorsExpiryField As Date

        Private NumberOfPTZEventTriggersField As String

        Private NumberOfPTZEventTriggersExpiryField As Date

        Private NumberOfRedwallIntegrationField As String

        Private NumberOfRedwallIntegrationExpiryField As Date

        ''' <summary>
        ''' Sallis precedes Salto because "Sall" and "Salt" differ at 'l' 0x6C &lt; 't' 0x74. Both
        ''' precede Sites because 'a' 0x61 &lt; 'i' 0x69.
        ''' </summary>
        Private NumberOfSallisDoorsField As String

        Private NumberOfSallisDoorsExpiryField As Date

        Private NumberOfSaltoDoorsField As String

        Private NumberOfSaltoDoorsExpiryField As Date

        Private NumberOfSitesField As String

        Private NumberOfSitesExpiryField As Date

        Private NumberOfThirdPartyGenericReadersField As String

        Private NumberOfThirdPartyGenericReadersExpiryField As Date

        ''' <summary>
        ''' NumberOfUsers is a separate element from ActiveDirectoryUsers. Each has its own value
        ''' and expiry, and neither is computed from the other.
        ''' </summary>
        Private NumberOfUsersField As String

        Private NumberOfUsersExpiryField As Date

        Private NumberOfWebOperatorsField As String

        Private NumberOfWebOperatorsExpiryField As Date

        ''' <summary>
        ''' PTZEventTrigger is singular while NumberOfPTZEventTriggers is plural. They are unrelated
        ''' members that are only close in name. PTZEventTrigger serializes before PhotoID because
        ''' 'T' 0x54 &lt; 'h' 0x68.
        ''' </summary>
        Private PTZEventTriggerField As String

        Private PTZEventTriggerExpiryField As Date

        Private PhotoIDField As String

        Private PhotoIDExpiryField As Date

        Private RedwallIntegrationField As String

        Private RedwallIntegrationExpiryField As Date

        ''' <summary>
        ''' SDK, Software and SoftwareMaintenance have expiry dates only, with no paired value
        ''' member.
        ''' </summary>
        Private SDKExpiryField As Date

        ''' <summary>
        ''' Follows SDKExpiry on the wire because 'D' 0x44 &lt; 'e' 0x65, and precedes every Site
        ''' member because 'e' 0x65 &lt; 'i' 0x69. It is a plain string with no format check.
        ''' </summary>
        Private SerialNumberField As String

        ''' <summary>
        ''' The six Site contact fields match the Installer ones in shape and sort in the same way:
        ''' Address, Contact, EMail, Fax, Name, Phone, from 'A' &lt; 'C' &lt; 'E' &lt; 'F' &lt; 'N'
        ''' &lt; 'P'.
        ''' </summary>
        Private SiteAddressField As String

        Private SiteContactField As String

        Private SiteEMailField As String

        Private SiteFaxField As String

        Private SiteNameField As String

        Private SitePhoneField As String

        ''' <summary>
        ''' The Site members come before Software because 'i' 0x69 &lt; 'o' 0x6F. SoftwareExpiry
        ''' comes before SoftwareMaintenanceExpiry because 'E' 0x45 &lt; 'M' 0x4D.
        ''' </summary>
        Private SoftwareExpiryField As Date

        Private SoftwareMaintenanceExpiryField As Date

        ''' <summary>
        ''' 'o' 0x6F &lt; 'u' 0x75, so both Software expiries are written ahead of SupportsComs and
        ''' its expiry.
        ''' </summary>
        Private SupportsComsField As String

        Private SupportsComsExpiryField As Date

        Private VideoIntegrationField As String

        ''' <summary>
        ''' The expiry paired with VideoIntegration is named VideoVerificationExpiry. Both names are
        ''' wire names and must stay as they are.
        ''' </summary>
        Private VideoVerificationExpiryField As Date

        ''' <summary>
        ''' The V members serialize as VideoIntegration, VideoVerificationExpiry, the VingCard pair,
        ''' then the VisitorManagement pair. Inside the Video prefix 'I' 0x49 &lt; 'V' 0x56, and at
        ''' the third letter 'd' 0x64 &lt; 'n' 0x6E &lt; 's' 0x73.
        ''' </summary>
        Private VingCardIntegrationField As String

        Private VingCardIntegrationExpiryField As Date

        Private VisitorManagementField As String

        Private VisitorManagementExpiryField As Date

        '''<summary>
        '''Gets or sets the additional XML data attached to this instance of the data contract.
        '''</summary>
        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' Nothing until a deserialized message contains undeclared elements. A freshly
                ' constructed instance therefore sends no extra data.
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                ' Assigning Nothing or another object's data replaces the preserved unknown
                ' elements. Whatever was there before is dropped on the next send.
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' DataMemberAttribute is given no Name, Order or IsRequired. Each property's own name is
        ''' therefore its XML element name, and renaming a property changes the wire contract.
        ''' Members are serialized in ordinal alphabetical order of those names, not in the order
        ''' they are declared. IsRequired defaults to False, so a message missing this element is
        ''' accepted and the field keeps its default. EmitDefaultValue defaults to True, so a
        ''' Nothing string is still written as a nil element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ActiveDirectoryOperators() As String
            Get
                ' Returns the stored reference unchanged. That is Nothing when the element was
                ' absent, sent as nil, or never set. The class carries DebuggerStepThrough, so
                ' stepping into this accessor in the debugger passes over it.
                Return Me.ActiveDirectoryOperatorsField
            End Get
            Set(value As String)
                ' Stores the value without trimming or validation. An empty string and Nothing are
                ' written differently on the wire: the first as an empty element, the second as a
                ' nil element.
                Me.ActiveDirectoryOperatorsField = value
            End Set
        End Property

        ''' <summary>
        ''' Each expiry property is named after its value property plus "Expiry". A new licensed
        ''' item needs both members added with matching names.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ActiveDirectoryOperatorsExpiry() As Date
            Get
                ' The Kind of a Date read back depends on the wire text: a trailing Z gives Utc,
                ' an offset gives Local, and no suffix gives Unspecified. Date comparisons ignore
                ' Kind, so comparing a Utc expiry with a local current time can be off by the UTC
                ' offset.
                Return Me.ActiveDirectoryOperatorsExpiryField
            End Get
            Set(value As Date)
                ' Date is a value type, so the assignment copies the value into the field. Later
                ' changes to the caller's variable do not reach this record.
                Me.ActiveDirectoryOperatorsExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Written after the ActiveDirectoryOperators pair because the names first differ at 'O'
        ''' 0x4F &lt; 'U' 0x55.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ActiveDirectoryUsers() As String
            Get
                Return Me.ActiveDirectoryUsersField
            End Get
            Set(value As String)
                Me.ActiveDirectoryUsersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ActiveDirectoryUsersExpiry() As Date
            Get
                Return Me.ActiveDirectoryUsersExpiryField
            End Get
            Set(value As Date)
                Me.ActiveDirectoryUsersExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Comes after both ActiveDirectory pairs because the second characters compare 'c' 0x63
        ''' &lt; 'p' 0x70.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Apartments() As String
            Get
                Return Me.ApartmentsField
            End Get
            Set(value As String)
                Me.ApartmentsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ApartmentsExpiry() As Date
            Get
                Return Me.ApartmentsExpiryField
            End Get
            Set(value As Date)
                Me.ApartmentsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ApplicationVersion() As String
            Get
                ' The version is returned as text with no parsing. As strings, "10.2" sorts before
                ' "9.1" because '1' 0x31 < '9' 0x39, which is the reverse of their numeric order.
                Return Me.ApplicationVersionField
            End Get
            Set(value As String)
                Me.ApplicationVersionField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Attendance() As String
            Get
                Return Me.AttendanceField
            End Get
            Set(value As String)
                Me.AttendanceField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property AttendanceExpiry() As Date
            Get
                Return Me.AttendanceExpiryField
            End Get
            Set(value As Date)
                Me.AttendanceExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property BetaFeatures() As String
            Get
                Return Me.BetaFeaturesField
            End Get
            Set(value As String)
                Me.BetaFeaturesField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property BetaFeaturesExpiry() As Date
            Get
                Return Me.BetaFeaturesExpiryField
            End Get
            Set(value As Date)
                Me.BetaFeaturesExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Biometrics() As String
            Get
                Return Me.BiometricsField
            End Get
            Set(value As String)
                Me.BiometricsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property BiometricsExpiry() As Date
            Get
                Return Me.BiometricsExpiryField
            End Get
            Set(value As Date)
                Me.BiometricsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property BookingSystem() As String
            Get
                Return Me.BookingSystemField
            End Get
            Set(value As String)
                Me.BookingSystemField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property BookingSystemExpiry() As Date
            Get
                Return Me.BookingSystemExpiryField
            End Get
            Set(value As Date)
                Me.BookingSystemExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Ordinal ordering puts CSVImport ahead of CalendarActions, because uppercase "S" (0x53)
        ''' sorts before lowercase "a" (0x61). The members are declared in that same sequence.
        ''' Keeping declaration order equal to serialization order makes the class easier to compare
        ''' with the service's schema.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CSVImport() As String
            Get
                Return Me.CSVImportField
            End Get
            Set(value As String)
                Me.CSVImportField = value
            End Set
        End Property

        ''' <summary>
        ''' CSVImport is a prefix of CSVImportExpiry, so the value is written immediately before its
        ''' expiry. The same prefix rule orders each pair whose expiry name extends its value name.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CSVImportExpiry() As Date
            Get
                Return Me.CSVImportExpiryField
            End Get
            Set(value As Date)
                Me.CSVImportExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CalendarActions() As String
            Get
                Return Me.CalendarActionsField
            End Get
            Set(value As String)
                Me.CalendarActionsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CalendarActionsExpiry() As Date
            Get
                Return Me.CalendarActionsExpiryField
            End Get
            Set(value As Date)
                Me.CalendarActionsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DataSyncService() As String
            Get
                Return Me.DataSyncServiceField
            End Get
            Set(value As String)
                Me.DataSyncServiceField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DataSyncServiceExpiry() As Date
            Get
                Return Me.DataSyncServiceExpiryField
            End Get
            Set(value As Date)
                Me.DataSyncServiceExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' EMailOnEventExpiry is serialized before EMailOnEvents because "E" (0x45) sorts before
        ''' "s" (0x73) in ordinal order. That ordering is why the expiry precedes its value here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EMailOnEventExpiry() As Date
            Get
                Return Me.EMailOnEventExpiryField
            End Get
            Set(value As Date)
                Me.EMailOnEventExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' The value name ends in "s" and the expiry name does not. Appending "Expiry" to
        ''' "EMailOnEvents" gives a name no member has, so code that pairs members by name must
        ''' handle this pair on its own.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EMailOnEvents() As String
            Get
                Return Me.EMailOnEventsField
            End Get
            Set(value As String)
                Me.EMailOnEventsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EMailReports() As String
            Get
                Return Me.EMailReportsField
            End Get
            Set(value As String)
                Me.EMailReportsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EMailReportsExpiry() As Date
            Get
                Return Me.EMailReportsExpiryField
            End Get
            Set(value As Date)
                Me.EMailReportsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FloorPlans() As String
            Get
                Return Me.FloorPlansField
            End Get
            Set(value As String)
                Me.FloorPlansField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FloorPlansExpiry() As Date
            Get
                Return Me.FloorPlansExpiryField
            End Get
            Set(value As Date)
                Me.FloorPlansExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property GXSOAPInterface() As String
            Get
                Return Me.GXSOAPInterfaceField
            End Get
            Set(value As String)
                Me.GXSOAPInterfaceField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property GXSOAPInterfaceExpiry() As Date
            Get
                Return Me.GXSOAPInterfaceExpiryField
            End Get
            Set(value As Date)
                Me.GXSOAPInterfaceExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' ID and Index are the only Long members; every other non-date member is a String.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ID() As Long
            Get
                Return Me.IDField
            End Get
            Set(value As Long)
                ' Accepts any Long, including 0 and negative values. Nothing here checks range or
                ' uniqueness across records.
                Me.IDField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Index() As Long
            Get
                Return Me.IndexField
            End Get
            Set(value As Long)
                Me.IndexField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InovonicsIntegration() As String
            Get
                Return Me.InovonicsIntegrationField
            End Get
            Set(value As String)
                Me.InovonicsIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InovonicsIntegrationExpiry() As Date
            Get
                Return Me.InovonicsIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.InovonicsIntegrationExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerAddress() As String
            Get
                Return Me.InstallerAddressField
            End Get
            Set(value As String)
                Me.InstallerAddressField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerContact() As String
            Get
                Return Me.InstallerContactField
            End Get
            Set(value As String)
                Me.InstallerContactField = value
            End Set
        End Property

        ''' <summary>
        ''' The element name is InstallerEmail with a lowercase "m", while SiteEMail uses an
        ''' uppercase "M". Making the two spellings match would stop the serializer recognising the
        ''' service's element for whichever one changed.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerEmail() As String
            Get
                Return Me.InstallerEmailField
            End Get
            Set(value As String)
                Me.InstallerEmailField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerFax() As String
            Get
                Return Me.InstallerFaxField
            End Get
            Set(value As String)
                Me.InstallerFaxField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerName() As String
            Get
                Return Me.InstallerNameField
            End Get
            Set(value As String)
                Me.InstallerNameField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InstallerPhone() As String
            Get
                Return Me.InstallerPhoneField
            End Get
            Set(value As String)
                Me.InstallerPhoneField = value
            End Set
        End Property

        ''' <summary>
        ''' Follows InstallerPhone because 'I' 0x49 &lt; 'K' 0x4B, and precedes LicenseData because
        ''' 'K' 0x4B &lt; 'L' 0x4C.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property KeyWatcherIntegration() As String
            Get
                Return Me.KeyWatcherIntegrationField
            End Get
            Set(value As String)
                Me.KeyWatcherIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property KeyWatcherIntegrationExpiry() As Date
            Get
                Return Me.KeyWatcherIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.KeyWatcherIntegrationExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Opaque string passed through unchanged. This class applies no format or length rule to
        ''' it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property LicenseData() As String
            Get
                Return Me.LicenseDataField
            End Get
            Set(value As String)
                Me.LicenseDataField = value
            End Set
        End Property

        ''' <summary>
        ''' LicenseVersion and ApplicationVersion are plain strings. Any version comparison must
        ''' parse them first.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property LicenseVersion() As String
            Get
                Return Me.LicenseVersionField
            End Get
            Set(value As String)
                Me.LicenseVersionField = value
            End Set
        End Property

        ''' <summary>
        ''' Follows LicenseVersion because 'L' 0x4C &lt; 'M' 0x4D, and precedes MusterReport because
        ''' 'a' 0x61 &lt; 'u' 0x75.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property MachineData() As String
            Get
                Return Me.MachineDataField
            End Get
            Set(value As String)
                Me.MachineDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property MusterReport() As String
            Get
                Return Me.MusterReportField
            End Get
            Set(value As String)
                Me.MusterReportField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property MusterReportExpiry() As Date
            Get
                Return Me.MusterReportExpiryField
            End Get
            Set(value As Date)
                Me.MusterReportExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set(value As String)
                Me.NameField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Name2() As String
            Get
                Return Me.Name2Field
            End Get
            Set(value As String)
                Me.Name2Field = value
            End Set
        End Property

        ''' <summary>
        ''' NumOf members are serialized before all NumberOf members because "O" (0x4F) sorts before
        ''' "b" (0x62). The mixed prefixes are part of the element names and cannot be made uniform
        ''' without changing the contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfAllegionDoors() As String
            Get
                Return Me.NumOfAllegionDoorsField
            End Get
            Set(value As String)
                Me.NumOfAllegionDoorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfAllegionDoorsExpiry() As Date
            Get
                Return Me.NumOfAllegionDoorsExpiryField
            End Get
            Set(value As Date)
                Me.NumOfAllegionDoorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfControllerSNMP() As String
            Get
                Return Me.NumOfControllerSNMPField
            End Get
            Set(value As String)
                Me.NumOfControllerSNMPField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfControllerSNMPExpiry() As Date
            Get
                Return Me.NumOfControllerSNMPExpiryField
            End Get
            Set(value As Date)
                Me.NumOfControllerSNMPExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Like every other count, this allowance arrives as text. An empty or non-numeric string
        ''' is stored as-is, with no validation here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfSIP() As String
            Get
                Return Me.NumOfSIPField
            End Get
            Set(value As String)
                Me.NumOfSIPField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumOfSIPExpiry() As Date
            Get
                Return Me.NumOfSIPExpiryField
            End Get
            Set(value As Date)
                Me.NumOfSIPExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' The first NumberOf member on the wire. Every NumberOf member follows NumOfSIPExpiry, the
        ''' last of the NumOf group.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfAperioDoors() As String
            Get
                Return Me.NumberOfAperioDoorsField
            End Get
            Set(value As String)
                Me.NumberOfAperioDoorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfAperioDoorsExpiry() As Date
            Get
                Return Me.NumberOfAperioDoorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfAperioDoorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfAreas() As String
            Get
                Return Me.NumberOfAreasField
            End Get
            Set(value As String)
                Me.NumberOfAreasField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfAreasExpiry() As Date
            Get
                Return Me.NumberOfAreasExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfAreasExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Biometrics exists both as a feature value and as this count. They are separate elements
        ''' far apart on the wire, and nothing links their values or their expiries.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfBiometrics() As String
            Get
                Return Me.NumberOfBiometricsField
            End Get
            Set(value As String)
                Me.NumberOfBiometricsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfBiometricsExpiry() As Date
            Get
                Return Me.NumberOfBiometricsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfBiometricsExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Cameras, Clients and Controllers sort by their second letters: 'a' 0x61 &lt; 'l' 0x6C
        ''' &lt; 'o' 0x6F.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfCameras() As String
            Get
                Return Me.NumberOfCamerasField
            End Get
            Set(value As String)
                Me.NumberOfCamerasField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfCamerasExpiry() As Date
            Get
                Return Me.NumberOfCamerasExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfCamerasExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfClients() As String
            Get
                Return Me.NumberOfClientsField
            End Get
            Set(value As String)
                Me.NumberOfClientsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfClientsExpiry() As Date
            Get
                Return Me.NumberOfClientsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfClientsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfControllers() As String
            Get
                Return Me.NumberOfControllersField
            End Get
            Set(value As String)
                Me.NumberOfControllersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfControllersExpiry() As Date
            Get
                Return Me.NumberOfControllersExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfControllersExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfDVRs() As String
            Get
                Return Me.NumberOfDVRsField
            End Get
            Set(value As String)
                Me.NumberOfDVRsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfDVRsExpiry() As Date
            Get
                Return Me.NumberOfDVRsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfDVRsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfDoors() As String
            Get
                Return Me.NumberOfDoorsField
            End Get
            Set(value As String)
                Me.NumberOfDoorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfDoorsExpiry() As Date
            Get
                Return Me.NumberOfDoorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfDoorsExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Sits between the Doors pair and the ICT485Readers pair because 'D' 0x44 &lt; 'E' 0x45
        ''' &lt; 'I' 0x49.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfElevatorHLIs() As String
            Get
                Return Me.NumberOfElevatorHLIsField
            End Get
            Set(value As String)
                Me.NumberOfElevatorHLIsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfElevatorHLIsExpiry() As Date
            Get
                Return Me.NumberOfElevatorHLIsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfElevatorHLIsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfICT485Readers() As String
            Get
                Return Me.NumberOfICT485ReadersField
            End Get
            Set(value As String)
                Me.NumberOfICT485ReadersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfICT485ReadersExpiry() As Date
            Get
                Return Me.NumberOfICT485ReadersExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfICT485ReadersExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfInovonicsIntegration() As String
            Get
                Return Me.NumberOfInovonicsIntegrationField
            End Get
            Set(value As String)
                Me.NumberOfInovonicsIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfInovonicsIntegrationExpiry() As Date
            Get
                Return Me.NumberOfInovonicsIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfInovonicsIntegrationExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfIntercoms() As String
            Get
                Return Me.NumberOfIntercomsField
            End Get
            Set(value As String)
                Me.NumberOfIntercomsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfIntercomsExpiry() As Date
            Get
                Return Me.NumberOfIntercomsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfIntercomsExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Written after the Intercoms pair because 'I' 0x49 &lt; 'K' 0x4B, and before the
        ''' Operators pair because 'K' 0x4B &lt; 'O' 0x4F.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfKabaLocks() As String
            Get
                Return Me.NumberOfKabaLocksField
            End Get
            Set(value As String)
                Me.NumberOfKabaLocksField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfKabaLocksExpiry() As Date
            Get
                Return Me.NumberOfKabaLocksExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfKabaLocksExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' NumberOfOperators is a separate element from ActiveDirectoryOperators and
        ''' NumberOfWebOperators. Each has its own expiry, and none is derived from the others.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfOperators() As String
            Get
                Return Me.NumberOfOperatorsField
            End Get
            Set(value As String)
                Me.NumberOfOperatorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfOperatorsExpiry() As Date
            Get
                Return Me.NumberOfOperatorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfOperatorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfPTZEventTriggers() As String
            Get
                Return Me.NumberOfPTZEventTriggersField
            End Get
            Set(value As String)
                Me.NumberOfPTZEventTriggersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfPTZEventTriggersExpiry() As Date
            Get
                Return Me.NumberOfPTZEventTriggersExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfPTZEventTriggersExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Like Inovonics, Redwall has both a feature member and this NumberOf member. Each carries
        ''' its own expiry, and the two may disagree.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfRedwallIntegration() As String
            Get
                Return Me.NumberOfRedwallIntegrationField
            End Get
            Set(value As String)
                Me.NumberOfRedwallIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfRedwallIntegrationExpiry() As Date
            Get
                Return Me.NumberOfRedwallIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfRedwallIntegrationExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSallisDoors() As String
            Get
                Return Me.NumberOfSallisDoorsField
            End Get
            Set(value As String)
                Me.NumberOfSallisDoorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSallisDoorsExpiry() As Date
            Get
                Return Me.NumberOfSallisDoorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfSallisDoorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSaltoDoors() As String
            Get
                Return Me.NumberOfSaltoDoorsField
            End Get
            Set(value As String)
                Me.NumberOfSaltoDoorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSaltoDoorsExpiry() As Date
            Get
                Return Me.NumberOfSaltoDoorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfSaltoDoorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSites() As String
            Get
                Return Me.NumberOfSitesField
            End Get
            Set(value As String)
                Me.NumberOfSitesField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfSitesExpiry() As Date
            Get
                Return Me.NumberOfSitesExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfSitesExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Follows the Sites pair because 'S' 0x53 &lt; 'T' 0x54, and precedes the Users pair
        ''' because 'T' 0x54 &lt; 'U' 0x55.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfThirdPartyGenericReaders() As String
            Get
                Return Me.NumberOfThirdPartyGenericReadersField
            End Get
            Set(value As String)
                Me.NumberOfThirdPartyGenericReadersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfThirdPartyGenericReadersExpiry() As Date
            Get
                Return Me.NumberOfThirdPartyGenericReadersExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfThirdPartyGenericReadersExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfUsers() As String
            Get
                Return Me.NumberOfUsersField
            End Get
            Set(value As String)
                Me.NumberOfUsersField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfUsersExpiry() As Date
            Get
                Return Me.NumberOfUsersExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfUsersExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' The last NumberOf member on the wire, since 'W' 0x57 is the highest first letter after
        ''' the prefix. The PTZEventTrigger pair follows it because "Nu" sorts before "PT".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfWebOperators() As String
            Get
                Return Me.NumberOfWebOperatorsField
            End Get
            Set(value As String)
                Me.NumberOfWebOperatorsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumberOfWebOperatorsExpiry() As Date
            Get
                Return Me.NumberOfWebOperatorsExpiryField
            End Get
            Set(value As Date)
                Me.NumberOfWebOperatorsExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PTZEventTrigger() As String
            Get
                Return Me.PTZEventTriggerField
            End Get
            Set(value As String)
                Me.PTZEventTriggerField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PTZEventTriggerExpiry() As Date
            Get
                Return Me.PTZEventTriggerExpiryField
            End Get
            Set(value As Date)
                Me.PTZEventTriggerExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PhotoID() As String
            Get
                Return Me.PhotoIDField
            End Get
            Set(value As String)
                Me.PhotoIDField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PhotoIDExpiry() As Date
            Get
                Return Me.PhotoIDExpiryField
            End Get
            Set(value As Date)
                Me.PhotoIDExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Follows PhotoIDExpiry because 'P' 0x50 &lt; 'R' 0x52, and precedes SDKExpiry because 'R'
        ''' 0x52 &lt; 'S' 0x53.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property RedwallIntegration() As String
            Get
                Return Me.RedwallIntegrationField
            End Get
            Set(value As String)
                Me.RedwallIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property RedwallIntegrationExpiry() As Date
            Get
                Return Me.RedwallIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.RedwallIntegrationExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Standalone expiry with no paired value member. Its only content is the date, defaulting
        ''' to Date.MinValue when absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SDKExpiry() As Date
            Get
                Return Me.SDKExpiryField
            End Get
            Set(value As Date)
                Me.SDKExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SerialNumber() As String
            Get
                Return Me.SerialNumberField
            End Get
            Set(value As String)
                Me.SerialNumberField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SiteAddress() As String
            Get
                Return Me.SiteAddressField
            End Get
            Set(value As String)
                Me.SiteAddressField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SiteContact() As String
            Get
                Return Me.SiteContactField
            End Get
            Set(value As String)
                Me.SiteContactField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SiteEMail() As String
            Get
                Return Me.SiteEMailField
            End Get
            Set(value As String)
                Me.SiteEMailField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SiteFax() As String
            Get
                Return Me.SiteFaxField
            End Get
            Set(value As String)
                Me.SiteFaxField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SiteName() As String
            Get
                Return Me.SiteNameField
            End Get
            Set(value As String)
                Me.SiteNameField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SitePhone() As String
            Get
                Return Me.SitePhoneField
            End Get
            Set(value As String)
                Me.SitePhoneField = value
            End Set
        End Property

        ''' <summary>
        ''' Software and maintenance expiries are separate dates. Neither is derived from the other
        ''' or from any feature expiry in this class.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SoftwareExpiry() As Date
            Get
                Return Me.SoftwareExpiryField
            End Get
            Set(value As Date)
                Me.SoftwareExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SoftwareMaintenanceExpiry() As Date
            Get
                Return Me.SoftwareMaintenanceExpiryField
            End Get
            Set(value As Date)
                Me.SoftwareMaintenanceExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SupportsComs() As String
            Get
                Return Me.SupportsComsField
            End Get
            Set(value As String)
                Me.SupportsComsField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property SupportsComsExpiry() As Date
            Get
                Return Me.SupportsComsExpiryField
            End Get
            Set(value As Date)
                Me.SupportsComsExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' Paired with VideoVerificationExpiry, not with a VideoIntegrationExpiry member. Any code
        ''' that looks up an expiry by appending "Expiry" to a value name will not find this pair.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VideoIntegration() As String
            Get
                Return Me.VideoIntegrationField
            End Get
            Set(value As String)
                Me.VideoIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VideoVerificationExpiry() As Date
            Get
                Return Me.VideoVerificationExpiryField
            End Get
            Set(value As Date)
                Me.VideoVerificationExpiryField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VingCardIntegration() As String
            Get
                Return Me.VingCardIntegrationField
            End Get
            Set(value As String)
                Me.VingCardIntegrationField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VingCardIntegrationExpiry() As Date
            Get
                Return Me.VingCardIntegrationExpiryField
            End Get
            Set(value As Date)
                Me.VingCardIntegrationExpiryField = value
            End Set
        End Property

        ''' <summary>
        ''' The last pair in the contract. When reading, any element after VisitorManagementExpiry
        ''' that this class does not declare ends up in ExtensionData instead of causing a failure.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VisitorManagement() As String
            Get
                Return Me.VisitorManagementField
            End Get
            Set(value As String)
                Me.VisitorManagementField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>
        Public Property VisitorManagementExpiry() As Date
            Get
                Return Me.VisitorManagementExpiryField
            End Get
            Set(value As Date)
                ' Like every setter here, this raises no change notification and takes no lock. An
                ' instance shared across threads gets no coordination from this class.
                Me.VisitorManagementExpiryField = value
            End Set
        End Property
    End Class

End Namespace
