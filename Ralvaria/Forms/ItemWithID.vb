Namespace Forms
    Public Class ItemWithID
        ''' <summary>Properties, so that list bindings (DisplayMember "Name", ValueMember "ID") find them; the ID is text, as callers join it with "+".</summary>
        Public Property Name As String = ""
        Public Property ID As String = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal sName As String, ByVal oID As Object)
            Name = sName
            ID = oID
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Private Shared Function SameID(ByVal oItem As Object, ByVal oID As Object) As Boolean
            Dim item As ItemWithID = TryCast(oItem, ItemWithID)
            If item Is Nothing OrElse item.ID Is Nothing OrElse oID Is Nothing Then Return False
            Return CStr(item.ID) = CStr(oID)
        End Function

        ''' <summary>The ID of the selected item, or oDefault when nothing is selected.</summary>
        Public Shared Function GetComboIDValue(ByVal cbo As Object, Optional ByVal oDefault As Object = Nothing) As String
            Dim item As ItemWithID = TryCast(cbo.SelectedItem, ItemWithID)
            If item Is Nothing Then Return oDefault
            Return item.ID
        End Function

        ''' <summary>Selects the item with the given ID; when none has it, the first item or none.</summary>
        Public Shared Sub SetComboEntry(ByVal cbo As Object, ByVal oID As Object, Optional ByVal bSelectFirstIfNotFound As Boolean = True)
            Dim iIndex As Integer = GetListEntryIndex(oID, cbo)
            If iIndex < 0 AndAlso bSelectFirstIfNotFound AndAlso cbo.Items.Count > 0 Then iIndex = 0
            cbo.SelectedIndex = iIndex
        End Sub

        ''' <summary>Index of the item with the ID of oEntry (an ItemWithID or an ID), -1 when not listed.</summary>
        Public Shared Function GetListEntryIndex(ByVal oEntry As Object, ByVal lst As Object) As Integer
            If TypeOf oEntry Is ItemWithID Then oEntry = DirectCast(oEntry, ItemWithID).ID
            For i As Integer = 0 To lst.Items.Count - 1
                If SameID(lst.Items(i), oEntry) Then Return i
            Next
            Return -1
        End Function
    End Class

    Public Class ItemWithIDAndDataRow
        Inherits ItemWithID
        Public DRData As DataRow

        Public Sub New(ByVal sName As String, ByVal oID As Object, ByVal dr As DataRow)
            MyBase.New(sName, oID)
            DRData = dr
        End Sub
    End Class
End Namespace
