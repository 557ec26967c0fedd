' Runs a caller-supplied delegate over a list on a background thread, shows its reported
' percentage in a progress bar, then closes itself. ShowFrmProgress checks the inputs, stores them
' on the form's default instance and shows it. The Load handler builds a BackgroundWorker and
' starts it with a Parameters bundle. The delegate gets the worker so it can call ReportProgress,
' which moves the bar on the UI thread. On completion the title shows the outcome, a second worker
' waits three seconds, and its completion closes the form.
Imports System.ComponentModel
Imports XPressEntry
Imports System.Linq.Expressions

Public Class frmProgressBar
    Inherits Ralvaria.Forms.frmRTLBase
    Private m_p As Point = New Point
    Private m_sFormHeader As String = ""
    Private m_func As ProgressFunctionDelegate = Nothing
    Private m_Finishedfunc As FinishedFunctionDelegate = Nothing
    Private m_loCollection As List(Of Object)
    Private m_ico As Icon = Nothing
    ''' <summary>
    ''' Set only in bw_completed; once True, FormClosing skips the cancel prompt.
    ''' </summary>
    Private m_bFinished As Boolean = False

    Private m_bw As BackgroundWorker = Nothing
    Private m_bwFinished As BackgroundWorker = Nothing

    ''' <summary>
    ''' The delegate gets the worker so it can call ReportProgress; the values must stay within the
    ''' bar's 0 to 100 range set in Load.
    ''' </summary>
    Public Delegate Sub ProgressFunctionDelegate(lo As IEnumerable, ByRef bw As BackgroundWorker)

    Public Delegate Sub FinishedFunctionDelegate(bCancelled As Boolean)

    ''' <summary>
    ''' sErr is assigned only when validation fails, so on success it keeps whatever the caller
    ''' passed in.
    ''' </summary>
    Public Shared Sub ShowFrmProgress(sFormHeader As String, func As ProgressFunctionDelegate, loCollection As List(Of Object), ByRef sErr As String, Optional ico As Icon = Nothing, Optional pLocation As Point = Nothing, Optional finishedfunc As FinishedFunctionDelegate = Nothing)
        If func Is Nothing Then
            sErr = "Invalid Function.  Please contact Ralvaria for support on this issue."
            Return
        End If

        If loCollection Is Nothing Then
            sErr = "Invalid Collection.  Please contact Ralvaria for support on this issue."
            Return
        End If

        If String.IsNullOrEmpty(sFormHeader) Then
            sFormHeader = "Progress Bar"
        End If

        ' These assignments go through the form's default instance, and Load later reads them from
        ' that same instance.
        frmProgressBar.m_p = pLocation
        frmProgressBar.m_ico = ico
        frmProgressBar.m_sFormHeader = sFormHeader
        frmProgressBar.m_func = func
        frmProgressBar.m_loCollection = loCollection
        frmProgressBar.m_Finishedfunc = finishedfunc
        frmProgressBar.Show()
    End Sub

    Private Sub frmProgressBar_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' While work is unfinished, answering No keeps the form open and passes True to the
        ' finished callback. A finished run, or a Yes answer, falls through to the Else branch.
        If Not m_bFinished AndAlso MsgBox(Me.GetLocalizedResource("frmProgressBar_69_Would_you_like_to_cancel_Some_of_the_work_has_already_been_done"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            e.Cancel = True

            If m_Finishedfunc IsNot Nothing Then
                m_Finishedfunc.Invoke(True)
            End If
        Else
            ' This only requests cancellation; the delegate stops early only if it checks
            ' CancellationPending on the worker it was given.
            m_bw.CancelAsync()
            m_bw.Dispose()

            If m_Finishedfunc IsNot Nothing Then
                m_Finishedfunc.Invoke(False)
            End If
        End If
    End Sub

    Private Sub frmProgressBar_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.ApplyRTL()
        Me.Location = m_p
        Me.Text = m_sFormHeader

        If Me.Icon IsNot Nothing Then
            Me.Icon.Dispose()
            Me.Icon = Nothing
        End If
        Me.Icon = m_ico

        pb.Minimum = 0
        pb.Maximum = 100

        m_bw = New BackgroundWorker
        m_bw.WorkerReportsProgress = True
        m_bw.WorkerSupportsCancellation = True

        AddHandler m_bw.DoWork, AddressOf bw_DoWork
        AddHandler m_bw.ProgressChanged, AddressOf bw_ProgressChanged
        AddHandler m_bw.RunWorkerCompleted, AddressOf bw_completed

        ' The delegate and list are bundled into one object because RunWorkerAsync accepts a
        ' single argument.
        Dim sParams As New Parameters
        sParams.Func = m_func
        sParams.loCollection = m_loCollection

        m_bw.RunWorkerAsync(sParams)
    End Sub

    Private Sub bw_DoWork2(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim sParams As Parameters = TryCast(e.Argument, Parameters)
        If sParams Is Nothing Then
            Throw New Exception(Me.GetLocalizedResource("frmProgressBar_148_Background_worker_failed_to_get_parameters"))
        End If

        Dim func As ProgressFunctionDelegate = sParams.Func
        Dim lo As List(Of Object) = sParams.loCollection
        Dim i As Integer = 0
        Do While i <= lo.Count - 1
            Dim o As Object = lo.Item(i)
            i = i + 1
            If i Mod 10 = 0 Then
                Dim p As Double = 0
                p = i / lo.Count * 100
                m_bw.ReportProgress(CInt(p))
            End If
        Loop
    End Sub

    Private Sub bw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim sParams As Parameters = TryCast(e.Argument, Parameters)
        If sParams Is Nothing Then
            ' Throwing here ends DoWork, and the exception reaches bw_completed as e.Error.
            Throw New Exception(Me.GetLocalizedResource("frmProgressBar_148_Background_worker_failed_to_get_parameters"))
        End If

        Dim func As ProgressFunctionDelegate = sParams.Func
        Dim lo As List(Of Object) = sParams.loCollection
        ' Runs on the worker thread, and any exception from the delegate is delivered as e.Error.
        ' For example, reporting 50 fills half of the 0 to 100 bar.
        func.Invoke(lo, m_bw)
    End Sub

    Private Sub RaiseProgressChanged(iPercentage As Integer)
        m_bw.ReportProgress(iPercentage)
    End Sub

    Private Sub bw_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Dim percent As Integer = e.ProgressPercentage
        Dim percentTotal As Integer = pb.Maximum
        ' A percentage outside 0 to 100 makes the ProgressBar throw when Value is assigned.
        pb.Value = e.ProgressPercentage
    End Sub

    Private Sub bw_completed(sender As Object, e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            lblTitle.Text = Me.GetLocalizedResource("frmProgressBar_186_Cancelled")
        Else
            If e.Error IsNot Nothing Then
                lblTitle.Text = Me.GetLocalizedResource("frmProgressBar_188_Error")
                ' Only the exception message is logged, not the stack trace.
                AddToAppSpecificDatabaseLog(e.Error.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
            Else
                lblTitle.Text = Me.GetLocalizedResource("frmProgressBar_193_Success")
            End If
        End If

        ' This is set before the delayed close, so the close that follows does not prompt.
        m_bFinished = True

        'Close form
        m_bwFinished = New BackgroundWorker
        AddHandler m_bwFinished.DoWork, AddressOf bwFinished_DoWork
        AddHandler m_bwFinished.RunWorkerCompleted, AddressOf bwFinished_completed

        ' The three-second wait runs off the UI thread, which keeps the result label visible and
        ' the form responsive until it closes.
        m_bwFinished.RunWorkerAsync()
    End Sub

    Private Sub bwFinished_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Threading.Thread.Sleep(3000)
    End Sub

    Private Sub bwFinished_completed(sender As Object, e As RunWorkerCompletedEventArgs)
        ' RunWorkerCompleted is raised on the UI thread when the worker was started from it, so
        ' closing the form here is done on the correct thread.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Carries the delegate and list through DoWorkEventArgs.Argument; DoWork recovers it with
    ''' TryCast.
    ''' </summary>
    Private Class Parameters
        Public Func As ProgressFunctionDelegate
        Public loCollection As List(Of Object)
    End Class
End Class
