' Designer-side declarations for the import/export form, which derives from frmRTLBase: layout
' panels, delegates typed to cStartupImportData's events, a preview rectangle, a source DataSet
' and a background worker.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmImportExportData
    Inherits Global.Ralvaria.Forms.frmRTLBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlMapping As Panel
    Friend WithEvents Panel12 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel

    Private m_LoggedEventHandler As cStartupImportData.LoggedEventEventHandler
    Private m_ImportHasRunHandler As cStartupImportData.ImportsRunEventHandler
    Private m_RAOUEH As cStartupImportData.RecordsAddedOrUpdatedEventHandler
    Private m_picPicturePreviewRect As Rectangle
    Private m_dsSource As DataSet
    ''' <summary>
    ''' Without WithEvents, its events can only be hooked with AddHandler, not Handles clauses.
    ''' </summary>
    Private bwTestQuery As System.ComponentModel.BackgroundWorker

End Class
