' A modal dialog that lets the user choose an X509 certificate by store location, store name, find
' type and search value, and shows details of the first match. ShowSetupSSLCertificateDialog
' copies the caller's ByRef settings into private fields before showing the form. The Load handler
' fills the combos from enum values, preselects the seeded entries and runs LookupCurrentSSLCert.
' LookupCurrentSSLCert reads the controls, searches the store, updates the label and buttons, and
' keeps the first match in _OutCert. Generating a self-signed certificate or picking one from the
' system dialog rewrites the search controls and repeats the lookup, and on OK the caller's
' arguments receive the final values.
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Encryption
Imports Ralvaria.Forms

Public Class frmSetupSSLCertificate
    Inherits Forms.frmRTLBase

    ''' <summary>
    ''' These fields hold the seed values that the Load handler reads to preselect controls, and
    ''' _OutCert holds the certificate kept by the last successful lookup.
    ''' </summary>
    Private _StoreLocation As StoreLocation = StoreLocation.CurrentUser
    Private _StoreName As StoreName = StoreName.My
    Private _SearchType As X509FindType = X509FindType.FindByIssuerName
    Private _SearchValue As String = "contoso.com"
    Private _OutCert As X509Certificate2 = Nothing

    Public Function ShowSetupSSLCertificateDialog(ByRef sl As StoreLocation,
                                                  ByRef sn As StoreName,
                                                  ByRef searchType As X509FindType,
                                                  ByRef searchValue As String,
                                                  ByRef outCert As X509Certificate2) As Windows.Forms.DialogResult


        ' The fields must be set before ShowDialog, because the Load handler raised by it reads
        ' them to preselect the combos and text box.
        _StoreLocation = sl
        _StoreName = sn
        _SearchType = searchType
        _SearchValue = searchValue
        _OutCert = outCert


        ' This blocks until the form closes, and btnUseCertificate_Click is the handler that
        ' produces OK.
        Dim result As Windows.Forms.DialogResult = MyBase.ShowDialog()

        ' The ByRef arguments are overwritten only on OK, so a cancel leaves all of the caller's
        ' values untouched, including outCert.
        If result = Windows.Forms.DialogResult.OK Then

            'read them back...

            sl = ItemWithID.GetComboIDValue(cboStoreLocation, StoreLocation.CurrentUser)
            sn = ItemWithID.GetComboIDValue(cboStoreName, StoreName.My)
            searchType = ItemWithID.GetComboIDValue(cboSearchType, X509FindType.FindByIssuerName)
            searchValue = txtSearchValue.Text()

            ' _OutCert is set only when a lookup finds a match, so a lookup with no match leaves
            ' the previous value in place.
            outCert = _OutCert

        End If


        Return result
    End Function


    Private Sub frmSetupSSLCertificate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()

        ''''''''''''''''''''''''''''''''''''''''''''''
        ' fill in the options..

        cboStoreLocation.Items.Clear()
        ' Each enum member becomes an item whose text is the member name and whose ID is the
        ' value, which lets SetComboEntry select the item matching the seeded field.
        For Each sl As StoreLocation In [Enum].GetValues(GetType(StoreLocation))
            cboStoreLocation.Items.Add(New ItemWithID(sl.ToString, sl))
        Next
        ItemWithID.SetComboEntry(cboStoreLocation, _StoreLocation, False)

        cboStoreName.Items.Clear()
        For Each sn As StoreName In [Enum].GetValues(GetType(StoreName))
            cboStoreName.Items.Add(New ItemWithID(sn.ToString, sn))
        Next
        ItemWithID.SetComboEntry(cboStoreName, _StoreName, False)

        cboSearchType.Items.Clear()
        For Each st As X509FindType In [Enum].GetValues(GetType(X509FindType))
            cboSearchType.Items.Add(New ItemWithID(st.ToString, st))
        Next
        ItemWithID.SetComboEntry(cboSearchType, _SearchType, False)

        txtSearchValue.Text = _SearchValue

        ' The lookup runs once at load, so the label and button states match the seeded settings
        ' before the user presses Find.
        LookupCurrentSSLCert()
    End Sub


    ''' <summary>
    ''' The settings come from the controls and not from the fields, so the lookup reflects whatever
    ''' the user currently has selected.
    ''' </summary>
    Private Function LookupCurrentSSLCert() As X509Certificate2
        Dim outCert As X509Certificate2 = Nothing

        ' get needed settings..
        Dim sl As StoreLocation
        Dim sn As StoreName
        Dim searchType As X509FindType
        Dim searchValue As String = ""

        ' These fallbacks are used only when a combo yields no ID.
        sl = ItemWithID.GetComboIDValue(cboStoreLocation, StoreLocation.LocalMachine)
        sn = ItemWithID.GetComboIDValue(cboStoreName, StoreName.My)
        searchType = ItemWithID.GetComboIDValue(cboSearchType, X509FindType.FindByIssuerName)
        searchValue = txtSearchValue.Text()

        Dim storeMy As X509Store = New X509Store(sn, sl)
        storeMy.Open(OpenFlags.ReadOnly)

        Dim certCol As X509CertificateCollection = Nothing

        Try
            ' With validOnly False the search returns expired or untrusted certificates too.
            ' Finally closes the store on both paths, and on an exception the method returns
            ' Nothing while the label and buttons keep their old state.
            certCol = storeMy.Certificates.Find(searchType, searchValue, False)
        Catch ex As Exception
            Return Nothing
        Finally
            storeMy.Close()
        End Try

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' if only one display it!
        If certCol.Count = 0 Then
            ' With no match, both buttons are disabled, so the dialog cannot be accepted and
            ' nothing can be shown.
            lblSelectedCertificateInfo.Text = GetLocalizedResource("frmSetupSSLCertificate_91_No_Certificates_found_for_search_parameters")
            btnUseCertificate.Enabled = False
            btnShowCertificate.Enabled = False
        Else
            ' Find on the store's certificate collection yields X509Certificate2 objects, so this
            ' cast holds, and only the first match is used.
            outCert = DirectCast(certCol.Item(0), X509Certificate2)
            Dim info As String = ""
            Dim raw = outCert.RawData

            info &= String.Format("Subject: {0}{1}", outCert.Subject, Environment.NewLine)
            info &= String.Format("Issuer: {0}{1}", outCert.Issuer, Environment.NewLine)
            info &= String.Format("Thumbprint: {0}{1}", outCert.Thumbprint, Environment.NewLine)
            info &= String.Format("Friendly Name: {0}{1}", outCert.FriendlyName, Environment.NewLine)
            ' Verify does chain validation against this machine's trust settings, so a self-signed
            ' certificate can show False here.
            info &= String.Format("Certificate Verified?: {0}{1}", outCert.Verify, Environment.NewLine)
            info &= String.Format("Simple Name: {0}{1}", outCert.GetNameInfo(X509NameType.SimpleName, True), Environment.NewLine)
            info &= String.Format("Signature Algorithm: {0}{1}", outCert.SignatureAlgorithm.FriendlyName, Environment.NewLine)
            info &= String.Format("Certificate Archived?: {0}{1}", outCert.Archived, Environment.NewLine)
            info &= String.Format("Length of Raw Data: {0}{1}", outCert.RawData.Length, Environment.NewLine)

            ' With several matches the warning is prefixed, but the first match is still the one
            ' displayed and kept.
            If certCol.Count > 1 Then
                lblSelectedCertificateInfo.Text = GetLocalizedResource("frmSetupSSLCertificate_109_More_than_One_Certificate_Found_This_can_be_a_big_problem") &
                                              vbCrLf & info
            Else
                lblSelectedCertificateInfo.Text = "Certificate Found!" & vbCrLf & info
            End If

            ' always pick the #1 cert
            _OutCert = outCert
            btnUseCertificate.Enabled = True
            btnShowCertificate.Enabled = True

        End If

        ' This returns Nothing when there is no match, and btnShowCertificate_Click relies on that
        ' to skip the display.
        Return outCert
    End Function


    ' regenerate the master SSL certificate
    Private Sub btnGenerateSelfSignedCert_Click(sender As Object, e As EventArgs) Handles btnGenerateSelfSignedCert.Click
        ' ask for certificate name...
        Dim certName As String = InputBox(GetLocalizedResource("frmSetupSSLCertificate_126_Enter_Certificate_Name"),
                                          GetLocalizedResource("frmSetupSSLCertificate_126_This_can_only_be_done_once"), "XPressEntryService")

        ' Cancelling the InputBox returns an empty string, so a cancel also ends here.
        If String.IsNullOrWhiteSpace(certName) Then
            Exit Sub
        End If

        Dim result As MsgBoxResult = MsgBox(GetLocalizedResource("frmSetupSSLCertificate_128_Press_Yes_to_use_SHA5122048_No_to_use_SHA2561024"),
                                            MsgBoxStyle.YesNo)

        Dim newCert As X509Certificate2 = Nothing

        ' Any answer other than No selects SHA512, and both branches pass a key size of 2048.
        If result = MsgBoxResult.No Then
            ' use SHA256
            newCert = CreateSelfSignedCertificate(certName, "SHA256", 2048)
        Else
            ' use SHA512
            newCert = CreateSelfSignedCertificate(certName, "SHA512", 2048)
        End If

        ' show default value on reload
        _StoreLocation = StoreLocation.LocalMachine
        ' The controls switch to LocalMachine, My and FindByThumbprint with the new thumbprint, so
        ' the lookup below searches for the new certificate.
        ItemWithID.SetComboEntry(cboStoreLocation, _StoreLocation, False)

        _StoreName = StoreName.My
        ItemWithID.SetComboEntry(cboStoreName, _StoreName, False)

        _SearchType = X509FindType.FindByThumbprint
        ItemWithID.SetComboEntry(cboSearchType, _SearchType, False)

        _SearchValue = newCert.Thumbprint
        txtSearchValue.Text = _SearchValue

        LookupCurrentSSLCert()

    End Sub


    Private Sub btnShowCertificate_Click(sender As Object, e As EventArgs) Handles btnShowCertificate.Click
        ' The lookup runs again here instead of using _OutCert, so the displayed certificate
        ' matches the current control settings.
        Dim searchCert As X509Certificate2 = LookupCurrentSSLCert()
        If searchCert IsNot Nothing Then
            X509Certificate2UI.DisplayCertificate(searchCert)
        End If
    End Sub

    Private Sub btnFindCertificate_Click(sender As Object, e As EventArgs) Handles btnFindCertificate.Click
        LookupCurrentSSLCert()
    End Sub

    Private Sub btnSelectWithDialog_Click(sender As Object, e As EventArgs) Handles btnSelectWithDialog.Click
        Dim sl As StoreLocation
        Dim sn As StoreName

        sl = ItemWithID.GetComboIDValue(cboStoreLocation, StoreLocation.CurrentUser)
        sn = ItemWithID.GetComboIDValue(cboStoreName, StoreName.My)

        Dim selectedCert As X509Certificate2 = Nothing
        ' The store is opened read-only, and the selection dialog lists every certificate in the
        ' chosen store.
        Dim storeMy As X509Store = New X509Store(sn, sl)
        storeMy.Open(OpenFlags.ReadOnly)
        Dim fcollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(storeMy.Certificates,
                                                                                                 "Select a Certificate",
                                                                                                 "Please",
                                                                                                 X509SelectionFlag.SingleSelection)
        ' Cancelling the selection dialog returns an empty collection, which leaves selectedCert
        ' as Nothing.
        If fcollection.Count > 0 Then
            selectedCert = fcollection(0)
        End If
        storeMy.Close()
        If selectedCert IsNot Nothing Then
            ' Only the search type and value change, and the store combos stay as they are, so the
            ' lookup below searches the same store by thumbprint.
            _SearchType = X509FindType.FindByThumbprint
            _SearchValue = selectedCert.Thumbprint
            ItemWithID.SetComboEntry(cboSearchType, _SearchType, False)
            txtSearchValue.Text = _SearchValue
            LookupCurrentSSLCert()
        End If
    End Sub

    Private Sub txtSearchValue_TextChanged(sender As Object, e As EventArgs) Handles txtSearchValue.TextChanged
        ' An empty search value disables Find, but the other lookup paths can still run with it.
        btnFindCertificate.Enabled = txtSearchValue.Text.Length > 0
    End Sub

    Private Sub btnUseCertificate_Click(sender As Object, e As EventArgs) Handles btnUseCertificate.Click
        ' Setting DialogResult on a modal form closes it, which makes ShowDialog return OK to
        ' ShowSetupSSLCertificateDialog.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
