' TEMPORARY (H60): lets the build reach method bodies; to be replaced.
Namespace Global.XPressEntryForms
Public Class frmEvents : Inherits Form : End Class
Public Class frmMuster : Inherits Form : End Class
Public Class frmAlarms : Inherits Form : End Class
Public Class frmAddEditInfo : Inherits Form : End Class
Public Class frmQuestionnaire : Inherits Form : End Class
End Namespace
