' Shows in a read-only grid the questionnaire answers the service returns between two chosen
' dates, reloading whenever either date changes. The dates start at a week ago and at tomorrow.
Namespace Global.XPressEntryForms

    ''' <summary>The questionnaire answers given at the readers over the chosen days.</summary>
    Public Class frmQuestionnaire
        Inherits Ralvaria.Forms.frmRTLBase

        Private ReadOnly m_oApi As XPressEntry.IXPressEntryAPI
        Private ReadOnly m_dtpFrom As New DateTimePicker With {.Dock = DockStyle.Top}
        Private ReadOnly m_dtpTo As New DateTimePicker With {.Dock = DockStyle.Top}
        Private ReadOnly m_dgv As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

        Public Sub New(ByVal oApi As XPressEntry.IXPressEntryAPI, ByVal settings As XPressEntry.cSettingsVariables)
            m_oApi = oApi
            Text = "Questionnaire"
            Size = New Size(820, 480)
            m_dtpFrom.Value = Today.AddDays(-7)
            ' Tomorrow at midnight, so today's answers fall in the range by default.
            m_dtpTo.Value = Today.AddDays(1)
            Controls.Add(m_dgv)
            ' Adding the pickers after the grid puts From above To at the top.
            Controls.Add(m_dtpTo)
            Controls.Add(m_dtpFrom)
            AddHandler m_dtpFrom.ValueChanged, Sub() LoadHistory()
            AddHandler m_dtpTo.ValueChanged, Sub() LoadHistory()
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ApplyRTL()
            LoadHistory()
        End Sub

        Private Sub LoadHistory()
            Dim sErr As String = ""
            ' The answers to each of the questions (the service lists answers only of the fields it is given).
            Dim dtFields As DataTable = m_oApi.GetActivityFormFields(False, sErr)
            ' The field list is Nothing when the fields could not be read; the service takes the
            ' To date before the From date.
            m_dgv.DataSource = m_oApi.GetQuestionnaireHistory(dtFields?.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))).ToList, sErr, m_dtpTo.Value, m_dtpFrom.Value)
            ' Both calls share sErr, and any text left in it shows in the title.
            Text = If(sErr = "", "Questionnaire", "Questionnaire - " & sErr)
        End Sub
    End Class
End Namespace
