' Extends ItemWithID with a BaseData object supplied at construction, keeping the inherited value,
' ID and text unchanged.
Imports XPressEntry

Public Class ItemWithIDAndBaseData
    Inherits Ralvaria.Forms.ItemWithID
    Public data As Ralvaria.Models.BaseData = Nothing
    Sub New(sValue As String, sID As String, bd As Ralvaria.Models.BaseData)
        MyBase.New(sValue, sID)
        data = bd
    End Sub

    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function
End Class
