' Lists the field names that can be mapped from the Maxxess API by reading the shape of one sample
' record. For users it reads one EmpPersonUdf record and returns its person property names, then
' its custom columns. For badges it reads the first EmpBadge record and returns its property
' names. Failures are logged at debug level and not rethrown, so callers get only the names
' gathered before the error.
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities

Partial Public Class MaxxessDataManager

    Public Overrides Function GetTableDataFields(iList As DataManagerBase.modDataManagerEnums.LISTS) As List(Of String)

        Dim udfList As New List(Of String)
        Select Case iList
            Case DataManagerBase.modDataManagerEnums.LISTS.USERS
                Try
                    RaiseLoggedEvent("Grabbing EmpPersonUDF to get Custom Fields ", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)

                    ' The names come from the properties present on this one record, so a missing
                    ' record yields an empty list.
                    Dim aCardHolder As JObject = GetMaxxessEmpUDF("/EmpPersonUdf/0")
                    If aCardHolder IsNot Nothing Then
                        RaiseLoggedEvent("EmpPersonUDF Record Exists", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                        Dim jPeopleData As JObject = aCardHolder("empPersonDTO")
                        Dim jUDFData As JObject = aCardHolder("udfDTO")
                        For Each obj As Newtonsoft.Json.Linq.JProperty In jPeopleData.Children()
                            udfList.Add(obj.Name)
                        Next
                        ' Each udfColumnList entry becomes "UDF:" plus its colName, so a column
                        ' "Dept" is returned as "UDF:Dept". The prefix keeps custom columns apart
                        ' from person properties with the same name.
                        For Each uObj As JObject In jUDFData.Item("udfColumnList")
                            udfList.Add("UDF:" & uObj.Item("colName").ToString())
                        Next
                    Else
                        RaiseLoggedEvent("No EmpPersonUDF Records!", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                    End If
                Catch ex As Exception
                    ' Names added before a failure stay in udfList, so a partial list is returned.
                    RaiseLoggedEvent("Error getting EmpPersonUDF Data for custom mappings." & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                End Try


            Case DataManagerBase.modDataManagerEnums.LISTS.BADGES

                Try
                    RaiseLoggedEvent("Grabbing EmpBadge to get Custom Fields ", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                    ' Page 0 with a page size of 1 fetches a single badge only to read its
                    ' property names.
                    Dim jArray As Newtonsoft.Json.Linq.JArray = GetMaxxessAPIData("/EmpBadge?pageId=0&pageSize=1", False, "", "")

                    If jArray IsNot Nothing AndAlso jArray.Count > 0 Then
                        RaiseLoggedEvent("EmpBadge Record Exists", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                        Dim jData As Newtonsoft.Json.Linq.JObject = jArray(0)
                        For Each obj As Newtonsoft.Json.Linq.JProperty In jData.Children()
                            udfList.Add(obj.Name)
                        Next
                    Else
                        RaiseLoggedEvent("No EmpBadge Records!", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                    End If
                Catch ex As Exception
                    RaiseLoggedEvent("Error getting EmpBadge Data for custom mappings." & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
                End Try


            ' Lists other than users and badges get an empty list.
            Case Else
                Return New List(Of String)
        End Select
        Return udfList

    End Function

End Class
