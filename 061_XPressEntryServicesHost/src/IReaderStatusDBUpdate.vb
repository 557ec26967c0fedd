' Contract for loading all reader statuses and asynchronously writing a batch of them.
Imports System.Threading.Tasks
Imports Ralvaria.Models

Public Interface IReaderStatusDBUpdate
    Function GetAllReaderStatus() As List(Of ReaderStatusData)
    Function BatchUpdateReaderStatusAsync(ByVal reader_statuses As IEnumerable(Of ReaderStatusData)) As Task(Of List(Of ReaderStatusData))

End Interface
