' Shows a modal dialog where the user picks which user profiles to use. The shared entry point
' puts the comma-separated starting IDs and the label text on the form's default instance, then
' shows it. Load fills the left list from non-deleted user_profiles rows and copies the matching
' starting IDs into the right list. The arrow buttons move items between the two lists. Accept
' copies the right list into m_lIwi, which the entry point returns only on an OK result, and
' Nothing otherwise.
Imports System.Windows.Forms
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync.modDatabase

Public Class frmUserProfilesForNC

    ''' <summary>
    ''' Holds the result, which stays Nothing until Accept fills it.
    ''' </summary>
    Private m_lIwi As List(Of ItemWithID) = Nothing
    ''' <summary>
    ''' Set by the entry point before ShowDialog, because Load reads it.
    ''' </summary>
    Private m_sUserProfileIDs As String = ""

    Public Shared Function GetfrmUserProfilesForNC(ByRef sUserProfileIDs As String, ByVal sUDFName As String) As List(Of ItemWithID)
        frmUserProfilesForNC.m_sUserProfileIDs = sUserProfileIDs
        frmUserProfilesForNC.lblUserProfilesThatUse.Text = "User Profiles that use " & sUDFName
        ' ShowDialog blocks until Accept or Cancel sets DialogResult and closes the form.
        If (frmUserProfilesForNC.ShowDialog = Windows.Forms.DialogResult.OK) Then
            Return (frmUserProfilesForNC.m_lIwi)
        Else
            frmUserProfilesForNC.m_lIwi = Nothing
            Return (frmUserProfilesForNC.m_lIwi)
        End If
    End Function

    Private Sub frmUserProfilesForNC_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim sSQL As String = "SELECT id, name FROM user_profiles WHERE deleted_at IS NULL"
        lbAllUserProfiles.Items.Clear()
        Dim sError As String = ""
        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        ' With no table, the left list stays empty, so none of the stored IDs can match below.
        If Not (dt Is Nothing) Then
            For Each row As DataRow In dt.Rows
                lbAllUserProfiles.Items.Add(New ItemWithID(CStr(row.Item("name")), CStr(row.Item("id"))))
            Next
        End If

        Dim lAlreadyAdded As New List(Of String)
        lbUserProfilesToUse.Items.Clear()
        If Not (String.IsNullOrEmpty(m_sUserProfileIDs)) Then
            ' For "3,5,3" the loop adds 3 and 5 once each; an ID with no exactly equal profile ID,
            ' such as " 5" with a space, is skipped silently.
            Dim sIDs As String() = m_sUserProfileIDs.Split(CChar(","))
            For Each sID As String In sIDs
                If Not (lAlreadyAdded.Contains(sID)) Then

                    ' Adds the same item object that is in the left list, so both lists hold one
                    ' instance.
                    For Each iwiX As ItemWithID In lbAllUserProfiles.Items
                        If (iwiX.ID = sID) Then
                            lAlreadyAdded.Add(sID)
                            lbUserProfilesToUse.Items.Add(iwiX)
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object,  e As EventArgs) Handles btnCancel.Click

        m_lIwi = Nothing
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    Private Sub btnAccept_Click(sender As Object,  e As EventArgs) Handles btnAccept.Click

        If (m_lIwi Is Nothing) Then
            m_lIwi = New List(Of ItemWithID)
        Else
            m_lIwi.Clear()
        End If

        For Each userProfile As ItemWithID In lbUserProfilesToUse.Items
            m_lIwi.Add(userProfile)
        Next

        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnRight_Click(sender As Object,  e As EventArgs) Handles btnRight.Click

        If Not (lbAllUserProfiles.SelectedItems Is Nothing) Then
            For Each userProfile As ItemWithID In lbAllUserProfiles.SelectedItems

                Dim bAlreadyAdded As Boolean = False

                ' Matches by ID, so pressing the right arrow again for a profile already chosen
                ' adds nothing.
                For Each userProfileToUse As ItemWithID In lbUserProfilesToUse.Items
                    If (userProfile.ID = userProfileToUse.ID) Then
                        bAlreadyAdded = True
                        Exit For
                    End If
                Next
                If Not (bAlreadyAdded) Then
                    lbUserProfilesToUse.Items.Add(userProfile)
                End If

            Next
        End If

    End Sub

    Private Sub btnLeft_Click(sender As Object,  e As EventArgs) Handles btnLeft.Click

        ' Walks backwards so that RemoveAt does not shift the indexes still to be checked; with
        ' items 0 and 2 selected, item 2 goes first and index 0 stays valid.
        For iIDX As Integer = (lbUserProfilesToUse.Items.Count - 1) To 0 Step -1
            If (lbUserProfilesToUse.GetSelected(iIDX)) Then
                lbUserProfilesToUse.Items.RemoveAt(iIDX)
            End If
        Next

    End Sub
End Class
