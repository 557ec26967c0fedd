' Copies localized entries from an existing embedded resource into new per-culture resx files,
' keeping only the keys that belong to the controls and menu items of a chosen form. LoadData must
' run before a copy because it supplies the assembly the ResourceManager reads from. The copy
' button creates the form by name and, for each supported culture, loads that culture's resource
' set and opens a writer. It then walks the form's controls recursively and writes each matching
' entry. The recursive helpers share the current resource set and writer through the fields rather
' than through parameters.
Imports System.Resources
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Public Class frmCopyResx
    Implements ISubSettingsForm
    ''' <summary>
    ''' Set only by LoadData; the ResourceManager in the copy handler reads resources from this
    ''' assembly.
    ''' </summary>
    Private m_assembly As System.Reflection.Assembly = Nothing
    Private m_resManager As ResourceManager = Nothing
    Private m_culture As CultureInfo = Nothing
    Private m_entrySet As ResourceSet = Nothing
    Private m_resxFilename As String = ""
    Private m_resourceWriter As ResXResourceWriter = Nothing
    Private m_cultureList As List(Of KeyValuePair(Of String, String)) = Nothing
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_assembly = Me.[GetType]().Assembly
    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
    End Sub

    Private Sub frmCopyResx_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtResxToCopy.Text = "frmSettings"
        txtFrmName.Text = "frmLogging"
        ' Each entry's Key is used as a culture name, both to build the culture and in the output
        ' file name.
        m_cultureList = GetSupportedCultureNamesAndInfo()
    End Sub

    Public Event SetRecordDirty As ISubSettingsForm.SetRecordDirtyEventHandler Implements ISubSettingsForm.SetRecordDirty
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function
    Private Sub btnCopyRsx_Click(sender As Object, e As EventArgs) Handles btnCopyRsx.Click
        ' Both cultures are saved so the Finally block can restore them after the loop switches
        ' them per culture.
        Dim originalCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim originalUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim myform As Form = Nothing
        Try
            ' The resource base name is the project namespace plus the entered name, so
            ' "frmSettings" reads "XPressEntryServer.frmSettings".
            Dim resxName As String = "XPressEntryServer." & txtResxToCopy.Text.Trim
            m_resManager = New ResourceManager(resxName, m_assembly)
            Dim assemblyName As String = Assembly.GetExecutingAssembly().GetName().Name
            Dim nameSpaceWithForm As String = txtFrmName.Text.Trim
            ' If no type has this name, CreateInstance returns Nothing and the loop below fails;
            ' the Catch shows that error.
            myform = Assembly.GetExecutingAssembly().CreateInstance(assemblyName & "." & nameSpaceWithForm)

            For Each cultureKV In m_cultureList
                Dim culture As String = cultureKV.Key
                m_culture = CultureInfo.CreateSpecificCulture(culture)
                ' The thread culture is set to each culture in turn and restored when the copy
                ' ends.
                Thread.CurrentThread.CurrentCulture = m_culture
                Thread.CurrentThread.CurrentUICulture = m_culture
                ' With tryParents True, a culture without its own resources yields its parent's
                ' entries, so every culture still gets a file.
                m_entrySet = m_resManager.GetResourceSet(Thread.CurrentThread.CurrentCulture, True, True)
                ' For a base path "Settings\frmLogging" and culture "de-DE", the file is
                ' "Settings\frmLogging.de-DE.resx".
                m_resxFilename = Path.GetFullPath(txtFilePath.Text.Trim & "." & culture & ".resx")
                ' Create a ResXResourceWriter for the culture's resx file.
                m_resourceWriter = New ResXResourceWriter(m_resxFilename)
                ' Only top-level controls are listed here; CopyResxForControl recurses into child
                ' controls and menus.
                For Each ctrl As Control In myform.Controls
                    CopyResxForControl(ctrl)
                Next

                m_resourceWriter.Generate()
                m_resourceWriter.Close()
                MsgBox("Resx file copied for " & culture)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Thread.CurrentThread.CurrentCulture = originalCulture
            Thread.CurrentThread.CurrentUICulture = originalUICulture
            Try
                ' A writer whose file could not be opened throws again on Close; that error was shown above.
                If m_resourceWriter IsNot Nothing Then m_resourceWriter.Close()
            Catch ex As Exception
            End Try
            If myform IsNot Nothing Then myform.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes every entry of the current resource set that belongs to this menu item, then repeats
    ''' for its sub-items, using the writer opened for the current culture.
    ''' </summary>
    Private Sub CopyResxForMenu(mi As ToolStripMenuItem)
        Dim formtocheck As String = mi.Name
        ' An unnamed item is skipped along with all of its sub-items.
        If String.IsNullOrEmpty(formtocheck) Or formtocheck = "." Then
            Exit Sub
        Else
            For Each entry As DictionaryEntry In Me.m_entrySet
                ' Matching needs the item name followed by ".", so only this item's own keys are copied.
                If entry.Key.ToString.Contains(formtocheck & ".") Then
                    Dim rd As ResXDataNode = New ResXDataNode(entry.Key.ToString, entry.Value)
                    m_resourceWriter.AddResource(rd)
                End If
            Next

            ' Only exact ToolStripMenuItem sub-items are followed, so separators and other item
            ' types add nothing.
            If mi.HasDropDownItems Then
                For Each miDrop In mi.DropDownItems
                    If miDrop.GetType Is GetType(ToolStripMenuItem) Then
                        Dim itemtoadd As ToolStripMenuItem = CType(miDrop, ToolStripMenuItem)
                        CopyResxForMenu(itemtoadd)
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the entries for one control and its children. MenuStrips are handed to
    ''' CopyResxForMenu because their items are not in Controls.
    ''' </summary>
    Private Sub CopyResxForControl(ctrl As Control)
        ' The exact-type test sends a class derived from MenuStrip down the ordinary control
        ' branch.
        If ctrl.GetType() Is GetType(MenuStrip) Then
            Dim ms As MenuStrip = DirectCast(ctrl, MenuStrip)
            For Each i As ToolStripItem In ms.Items
                If TypeOf i Is ToolStripMenuItem Then
                    CopyResxForMenu(DirectCast(i, ToolStripMenuItem))
                End If
            Next
        Else
            If ctrl IsNot Nothing Then
                ' Appending the dot means an unnamed control gives ".", which the check below
                ' catches. A named one such as "btnSave." matches keys like "btnSave.Text".
                Dim formtocheck As String = ctrl.Name & "."
                If String.IsNullOrEmpty(formtocheck) Or formtocheck = "." Then
                    Exit Sub
                Else
                    For Each entry As DictionaryEntry In Me.m_entrySet
                        If entry.Key.ToString.Contains(formtocheck) Then
                            Dim rd As ResXDataNode = New ResXDataNode(entry.Key.ToString, entry.Value)
                            m_resourceWriter.AddResource(rd)
                        End If
                    Next

                    ' Children are visited even after matching entries are written, so nested
                    ' controls on panels and group boxes are copied too.
                    If ctrl.Controls.Count > 0 Then
                        For Each i As Control In ctrl.Controls
                            CopyResxForControl(i)
                        Next
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub txtFrmName_TextChanged(sender As Object, e As EventArgs) Handles txtFrmName.TextChanged

    End Sub

    ''' <summary>
    ''' Picks a .vb form file. Its name, without extension, becomes the form to copy, and the output
    ''' base path is that name in the same directory.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnSelectFile.Click
        OpenFileDialog1.InitialDirectory = "D:\Ralvaria\xpe\XpressEntry\Settings"
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Filter = "Visual Basic Files|*.vb"
        Dim result As DialogResult = OpenFileDialog1.ShowDialog()
        If (result = DialogResult.OK) Then
            Dim filename As String = OpenFileDialog1.SafeFileName
            txtFrmName.Text = Path.GetFileNameWithoutExtension(OpenFileDialog1.FileName)
            txtFilePath.Text = Path.GetDirectoryName(OpenFileDialog1.FileName) & "\" & txtFrmName.Text
            Console.WriteLine("******" & Path.GetDirectoryName(OpenFileDialog1.FileName))
        End If
    End Sub
End Class
