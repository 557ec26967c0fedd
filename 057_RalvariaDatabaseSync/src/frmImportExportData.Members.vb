' Declares part of the import/export form: a constructor that builds its controls, disposal of the
' designer's component container, and the form's state fields with their starting values.
#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Ralvaria.DatabaseSync.DatabaseSettings
Imports Ralvaria.Encryption
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities

Imports System.Data.SQLite
Imports System.ServiceModel
Imports MessageBox = Ralvaria.Forms.MessageBox

#End Region

Partial Public Class frmImportExportData
    Inherits frmRTLBase
#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer

    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Finally makes sure the base form still disposes even if disposing the component
        ' container throws.
        Try
            ' Components are released only when disposing is True, never when disposing is False.
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Starts True, while the other Boolean flags start False.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Public g_bDatabasePasswordRequired As Boolean = False
    Private m_bRecordDirty As Boolean = False
    Private m_bDropChanges As Boolean = False
    ''' <summary>
    ''' Starts at -1 rather than an assigned ID.
    ''' </summary>
    Private m_iSelectedStartupID As Integer = -1
    Private m_bPaused As Boolean = False


#End Region

End Class
