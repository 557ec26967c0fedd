' HTTP GET contract for WCF web hosting that serves occupancy pages, downloads and static files;
' every operation returns a raw Stream body rather than a serialized object.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Web

<ServiceContract()>
Public Interface IWebOccupancy
    <OperationContract()> <WebGet(UriTemplate:="/")>
    Function BaseRoute() As Stream

    ''' <summary>
    ''' The download route and the page route share the zone_id segment and differ only in what
    ''' follows it.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="/{zone_id}/download")>
    Function DownloadOccupancy(ByVal zone_id As String) As Stream

    <OperationContract()> <WebGet(UriTemplate:="/{zone_id}/")>
    Function GetOccupancy(ByVal zone_id As String) As Stream

    ''' <summary>
    ''' Each file name binds to a single URL path segment.
    ''' </summary>
    <OperationContract()> <WebGet(UriTemplate:="/js/{js_file}")>
    Function GetJSFile(ByVal js_file As String) As Stream

    <OperationContract()> <WebGet(UriTemplate:="/img/{img_file}")>
    Function GetImgFile(ByVal img_file As String) As Stream

    <OperationContract()> <WebGet(UriTemplate:="/favicon.ico")>
    Function FavIcon() As Stream

End Interface
