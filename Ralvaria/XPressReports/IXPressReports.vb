' Data contracts and the service contract shared by the reports engine and its remote clients, so
' both sides exchange the same serialized shapes over WCF. A ReportInformation carries a report's
' query and its filters with their default values. BuildDefaultReportValues copies those defaults
' into an XPRReportValues, which callers edit and pass back to GenerateReport. Sections group
' reports through parent_section_id. Most operations report failure as False or Nothing, with the
' reason in the ByRef sErr.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Global.XPressReports

    Public Module modXPressReportsEnums
        Public Enum GenerationModes
            Run = 0
            PDF = 1
        End Enum
    End Module

    <DataContract>
    Public Class XPRReportFilterValue
        <DataMember> Public name As String = ""
        <DataMember> Public sValue As String = ""
    End Class

    <DataContract>
    Public Class XPRReportValues
        ''' <summary>
        ''' The filter values for one generation; each entry's name selects the query parameter it
        ''' fills.
        ''' </summary>
        <DataMember> Public lstFilterDatas As New List(Of XPRReportFilterValue)
    End Class

    <DataContract>
    Public Class XPRReportSection
        <DataMember> Public id As Integer
        <DataMember> Public name As String = ""
    End Class

    ''' <summary>A report: a query whose @name parameters are filled from its filters.</summary>
    <DataContract>
    Public Class ReportInformation
        <DataMember> Public id As Integer
        <DataMember> Public name As String = ""
        ''' <summary>
        ''' Id of the owning row in xpr_report_sections; the engine reads NULL as -1.
        ''' </summary>
        <DataMember> Public parent_section_id As Integer
        <DataMember> Public query_string As String = ""
        ''' <summary>
        ''' Each filter with its default value in sValue, as read from xpr_filters.default_value.
        ''' </summary>
        <DataMember> Public lstFilters As New List(Of XPRReportFilterValue)

        ''' <summary>A fresh set of filter values holding each filter's default.</summary>
        Public Function BuildDefaultReportValues() As XPRReportValues
            Dim rv As New XPRReportValues()
            ' New objects are made per filter, so edits to the returned values leave the defaults
            ' in lstFilters untouched.
            For Each f In lstFilters
                rv.lstFilterDatas.Add(New XPRReportFilterValue With {.name = f.name, .sValue = f.sValue})
            Next
            Return rv
        End Function
    End Class

    ''' <summary>
    ''' Implemented both by the engine that serves it and by the client that forwards each call to
    ''' it, so callers can use either through this interface.
    ''' </summary>
    <ServiceContract>
    Public Interface IXPressReports
        ''' <summary>Not a service operation: whether the user of this instance may change reports.</summary>
        Property g_AllowReportsChanges As Boolean

        <OperationContract>
        Function InitializeXPressReports(sConn As String, sProvider As String, sReportsConn As String, sReportsProvider As String, bConnectOnly As Boolean, bUpdateDefaultReports As Boolean,
                                         sDefaultReportsFile As String, sDefaultReportFilesFile As String, sCulture As String, ByRef sErr As String) As Boolean
        <OperationContract>
        Sub ShutdownXPressReports()
        <OperationContract>
        Function LoadReportByName(sName As String, Optional sCulture As String = "") As ReportInformation
        <OperationContract>
        Function BuildDefaultReportName(sTitle As String) As String
        ''' <summary>
        ''' bData and sErr are ByRef, so WCF sends their values back to the caller along with the
        ''' result.
        ''' </summary>
        <OperationContract>
        Function GenerateReport(report As ReportInformation, values As XPRReportValues, mode As GenerationModes, ByRef bData As Byte(), sOutputFile As String, bOpenOutput As Boolean, ByRef sErr As String) As Boolean
        <OperationContract>
        Function SendEmailReport(sRecipients As String, sSubject As String, sBody As String, sAttachmentFile As String, bBodyIsHtml As Boolean, ByRef sErr As String) As Boolean
        <OperationContract>
        Sub UpdateEmailSettings(sServer As String, sAccount As String, sPassword As String, sPort As String, sFrom As String, sTestRecipient As String,
                                iAuthMethod As Integer, iAuthOption As Integer, iSslStartupMode As Integer, iSecurityProtocol As Integer)
        <OperationContract>
        Function GetVisibleReports(bIncludeHidden As Boolean, sSectionName As String, ByRef sErr As String) As List(Of ReportInformation)
        <OperationContract>
        Function GetVisibleSections(bIncludeEmpty As Boolean, ByRef sErr As String) As List(Of XPRReportSection)
    End Interface
End Namespace
