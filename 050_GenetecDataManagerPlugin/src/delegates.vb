' Declares delegate signatures for door lookup and log callbacks.
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Delegate Function GetDoorsDelegate(sFilter As String, ByRef sErr As String) As List(Of DoorData)
Public Delegate Sub LogDelegate(sVal As String, lvl As Logging.LOG_TYPE)
