''' <summary>
''' Lists the machine's IPv4/IPv6 addresses by asking WMI for every network adapter configuration
''' and keeping only the first entry of each IP-enabled adapter's IPAddress array, skipping adapters
''' whose array is null. getStringListOfIPs builds on GetIPs by joining those addresses with the
''' delimiter and returning the count through ByRef iCount. It trims spaces, CR, LF, tab, the
''' delimiter's first character and , : ; | from both ends, and returns "No IP Address Found" when
''' nothing remains.
''' </summary>
Module modGetIPs
    Public Function GetIPs() As List(Of String)
        Dim query As New Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")
        Dim queryCollection As Management.ManagementObjectCollection
        queryCollection = query.Get()
        Dim wmi As Management.ManagementObject
        Dim lstIPs As New List(Of String)
        For Each wmi In queryCollection
            If CBool(wmi("IPEnabled")) = True Then
                Dim ips As String() = wmi("IPAddress")
                Dim subnets As String() = wmi("IPSubnet")

                Dim i As Integer = 0
                For Each ip As String In If(ips, New String() {})
                    lstIPs.Add(ip)
                    i += 1
                    If i = 1 Then Exit For
                Next
            End If
        Next
        queryCollection.Dispose()
        query.Dispose()
        Return lstIPs
    End Function

    Public Function getStringListOfIPs(Optional sDelimiter As String = vbNewLine, Optional ByRef iCount As Integer = -1) As String
        Dim lstIPs = GetIPs()
        Dim sIPs As String = ""
        Dim setTrimChars() As Char = {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, CChar(sDelimiter), ","c, ":"c, ";"c, "|"c}

        iCount = 0
        For Each sIP In lstIPs
            iCount += 1
            sIPs &= sIP & sDelimiter
        Next
        sIPs = sIPs.Trim(setTrimChars)

        If sIPs.Length = 0 Then sIPs = "No IP Address Found"

        Return sIPs
    End Function

End Module
