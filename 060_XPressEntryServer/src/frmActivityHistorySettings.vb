''' <summary>
''' Declares an empty class that adds no members or behavior here.
''' </summary>
Class frmActivityHistorySettings

End Class
