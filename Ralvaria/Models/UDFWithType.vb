' Holds one user-defined field's Guid, name, type, global flag and lookup settings, and converts
' the record to and from text. ToString writes all seven fields as a JSON object through
' JavaScriptSerializer. The text constructor reads that JSON back, and otherwise falls back to a
' "::" three-part form or treats the whole text as a name. Equals and GetHashCode both work on the
' JSON text, so two records are equal only when all seven fields match.
Imports System.Runtime.Serialization

Namespace Models

    ''' <summary>A user or badge defined field as the settings keep it: its text form (ToString) round-trips through New(sText).</summary>
    <Serializable, DataContract>
    Public Class UDFWithType
        ' udfs.udf_type: 0 is the column's default, 4 a date
        Public Enum UDF_TYPES
            TextBox = 0
            CheckBox = 1
            DateTime = 4
        End Enum

        ''' <summary>
        ''' The initializer runs before every constructor body. A record built from empty text, or
        ''' from a name and type alone, therefore gets a new random Guid, and two such records do
        ''' not compare equal.
        ''' </summary>
        <DataMember> Public Guid As System.Guid = System.Guid.NewGuid
        <DataMember> Public sName As String = ""
        <DataMember> Public iType As UDF_TYPES = UDF_TYPES.TextBox
        <DataMember> Public bShowGlobally As Boolean
        <DataMember> Public sLookupTable As String = ""
        <DataMember> Public sLookupField As String = ""
        <DataMember> Public sLookupValue As String = ""

        ''' <summary>
        ''' From the text form, or the settings' default form "Guid::name::type" (an empty Guid reads as Guid.Empty, so
        ''' it stays the same on each read); another text (an older setting) is the field's name.
        ''' </summary>
        Public Sub New(sText As String)
            If String.IsNullOrEmpty(sText) Then Exit Sub
            Dim ht As Dictionary(Of String, Object) = Nothing
            Try
                ' Text the serializer rejects with ArgumentException leaves ht as Nothing, and
                ' control drops to the "::" and plain-name handling.
                ht = New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(sText)
            Catch ex As ArgumentException
            End Try
            If ht Is Nothing Then
                Dim aParts As String() = sText.Split({"::"}, StringSplitOptions.None)
                ' "x::Shift::4" gives sName "Shift" and iType DateTime. "Dept::Sales" has only two
                ' parts and "a::b::c" fails IsNumeric, so both become sName unchanged.
                If aParts.Length = 3 AndAlso IsNumeric(aParts(2)) Then
                    System.Guid.TryParse(aParts(0), Guid)
                    sName = aParts(1)
                    iType = CInt(aParts(2))
                Else
                    sName = sText
                End If
                Exit Sub
            End If
            ' Every key that ToString writes must be present, because indexing a missing key
            ' throws KeyNotFoundException.
            Guid = New System.Guid(CStr(ht("Guid")))
            sName = ht("sName")
            iType = CInt(ht("iType"))
            bShowGlobally = ht("bShowGlobally")
            sLookupTable = ht("sLookupTable")
            sLookupField = ht("sLookupField")
            sLookupValue = ht("sLookupValue")
        End Sub

        Public Sub New(sFieldName As String, eType As UDF_TYPES)
            sName = sFieldName
            iType = eType
        End Sub

        Public Sub New(sGuid As String, sFieldName As String, eType As UDF_TYPES, bGlobal As Boolean)
            ' An empty or null sGuid keeps the Guid from the initializer, while a malformed sGuid
            ' throws FormatException.
            If Not String.IsNullOrEmpty(sGuid) Then Guid = New System.Guid(sGuid)
            sName = sFieldName
            iType = eType
            bShowGlobally = bGlobal
        End Sub

        Public Overrides Function ToString() As String
            Return New Web.Script.Serialization.JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {
                {"Guid", Guid.ToString}, {"sName", sName}, {"iType", CInt(iType)}, {"bShowGlobally", bShowGlobally},
                {"sLookupTable", sLookupTable}, {"sLookupField", sLookupField}, {"sLookupValue", sLookupValue}})
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is UDFWithType AndAlso obj.ToString = ToString()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString.GetHashCode
        End Function
    End Class

End Namespace
