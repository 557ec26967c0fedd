' Declares the peripheral type GetReaders treats as a reader, and a Monday-first day enum numbered
' like GetDayFromPaxtonDay's mapping. It also declares the delegates UpdateGenericTable takes to
' fetch, map, raise and remove a table's rows.
Partial Public Class PaxtonDataManager
    Inherits DataManagerBase.cBaseDataManager
#Region "Constants"
    Const READERTYPE As Integer = 1
#End Region
    Private Enum DayOfWeek As Integer
        MONDAY = 0
        TUESDAY
        WEDNESDAY
        THURSDAY
        FRIDAY
        SATURDAY
        SUNDAY
    End Enum

    Public Delegate Function getFunctDelegate(c As Paxton.Net2.OemClientLibrary.OemClient) As DataSet
    Public Delegate Function mapFunctDelegate(dr As DataRow) As Ralvaria.Models.BaseData
    Public Delegate Sub removeFunctDelegate(lData As List(Of Ralvaria.Models.BaseData))
    Public Delegate Sub updateFunctDelegate(lData As List(Of Ralvaria.Models.BaseData))
End Class
