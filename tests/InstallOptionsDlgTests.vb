' Each test writes its details files to Add-Ins\ under a new current folder, where the
' program looks through TestingDir() when its own folder has none.
Public Class InstallOptionsDlgTests
    Implements IDisposable

    ''' <summary>
    ''' Parent of the proof keys named in the test details; a test creates a subkey here to make an
    ''' add-in count as already installed.
    ''' </summary>
    Private Const sProofKeys As String = "SOFTWARE\SILConvertersInstallerTests\"
    ''' <summary>
    ''' Parent key where the program is expected to keep each installed add-in's uninstall command,
    ''' one subkey per add-in name.
    ''' </summary>
    Private Const sRecords As String = "SOFTWARE\SIL\SilEncConverters\Installer\Add-Ins\"
    ''' <summary>
    ''' A random name under the temp folder gives each test its own folder, since xUnit builds a new
    ''' instance of this class for each test.
    ''' </summary>
    Private m_sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private m_arMessages As ArrayList = New ArrayList

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_sDir, "Add-Ins"))
        ' Relative paths that the tests read, such as "trace", resolve against this folder.
        Directory.SetCurrentDirectory(m_sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False keeps DeleteSubKeyTree from throwing when a key is missing, so cleanup
        ' works whichever keys the test created.
        Registry.LocalMachine.DeleteSubKeyTree(sProofKeys, False)
        For Each sName As String In New String() {"TestA", "TestB"}
            Registry.LocalMachine.DeleteSubKeyTree(sRecords + sName, False)
        Next
        ' Moves out first so the folder being deleted is not the current directory.
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(m_sDir, True)
    End Sub

    ' An add-in whose commands are /bin/sh scripts, or sProgram where it is given.
    Private Function AddIn(ByVal sName As String, ByVal sInstall As String, ByVal sUninstall As String, _
                           Optional ByVal sProgram As String = "/bin/sh") As XElement
        ' For example, AddIn("TestA", "exit 3", "") gives install arguments -c "exit 3", uninstall
        ' arguments -c "" and proof key SOFTWARE\SILConvertersInstallerTests\TestA.
        Return <Add-in>
                   <name><%= sName %></name>
                   <description><%= sName %> description</description>
                   <regInstallProofKey><%= sProofKeys + sName %></regInstallProofKey>
                   <cmdlineProgInstall><%= sProgram %></cmdlineProgInstall>
                   <cmdLineAgrsInstall>-c "<%= sInstall %>"</cmdLineAgrsInstall>
                   <cmdlineProgUninstall><%= sProgram %></cmdlineProgUninstall>
                   <cmdLineAgrsUninstall>-c "<%= sUninstall %>"</cmdLineAgrsUninstall>
               </Add-in>
    End Function

    Private Sub WriteDetails(ByVal sFile As String, ByVal ParamArray arAddIns As XElement())
        ' Call is needed because a statement cannot start with an XML literal; the embedded array
        ' becomes one child element per add-in.
        Call <SILConvertersInstallerDetails><%= arAddIns %></SILConvertersInstallerDetails>.Save(Path.Combine(m_sDir, "Add-Ins", sFile))
    End Sub

    ' Runs act, closing each message box that it shows and keeping the box's text (Mono's
    ' MessageBox is a form).
    Private Sub CloseMessageBoxes(ByVal act As Action)
        ' A Windows Forms timer ticks on the UI thread, and the modal message box's own message
        ' loop keeps dispatching those ticks while act is blocked.
        Dim myTimer As Timer = New Timer
        myTimer.Interval = 100
        AddHandler myTimer.Tick, Sub()
                                     For Each myForm As Form In Application.OpenForms
                                         ' Exit For stops after one box, because closing a form
                                         ' changes Application.OpenForms while it is being
                                         ' enumerated.
                                         If myForm.Modal Then
                                             m_arMessages.Add(myForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(myForm))
                                             myForm.Close()
                                             Exit For
                                         End If
                                     Next
                                 End Sub
        myTimer.Start()
        Try
            act()
        Finally
            ' Disposing stops the timer even when act throws, so no tick fires after act returns.
            myTimer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ListsEachAddInCheckedUnlessItsProofKeyExists()
        ' Only TestB's proof key exists, so only TestB counts as already installed.
        Registry.LocalMachine.CreateSubKey(sProofKeys + "TestB")
        WriteDetails("a.xml", AddIn("TestA", "", ""))
        WriteDetails("b.xml", AddIn("TestB", "", ""))
        Using dlg As InstallOptionsDlg = New InstallOptionsDlg
            Dim myList As CheckListBoxAddIns = dlg.m_checkListBoxAddIns
            Assert.Equal(2, myList.Items.Count)
            Assert.Equal(CheckState.Checked, myList.GetItemCheckState(myList.Items.IndexOf("TestA")))
            Assert.Equal(CheckState.Indeterminate, myList.GetItemCheckState(myList.Items.IndexOf("TestB")))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheDescriptionOfTheItemUnderThePointer()
        WriteDetails("a.xml", AddIn("TestA", "", ""), AddIn("TestB", "", ""))
        Using dlg As InstallOptionsDlg = New InstallOptionsDlg
            Dim myList As CheckListBoxAddIns = dlg.m_checkListBoxAddIns
            Dim myMouseMove As MethodInfo = GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance)
            dlg.Show()
            Dim rect As Drawing.Rectangle = myList.GetItemRectangle(1)
            ' OnMouseMove is protected, so it is called by reflection, here with a point 5 pixels
            ' right of and 2 pixels below item 1's top-left corner.
            myMouseMove.Invoke(myList, New Object() {New MouseEventArgs(MouseButtons.None, 0, rect.X + 5, rect.Y + 2, 0)})
            Assert.Equal("TestB description", dlg.m_toolTip.GetToolTip(myList))
            ' A point 5 pixels above the bottom edge lies below both items, where the list's own
            ' tooltip text is expected.
            myMouseMove.Invoke(myList, New Object() {New MouseEventArgs(MouseButtons.None, 0, 5, myList.Height - 5, 0)})
            Assert.Equal("Add-Ins", dlg.m_toolTip.GetToolTip(myList))
        End Using
    End Sub

    <Fact>
    Public Sub OKInstallsTheCheckedAddInsAndRecordsTheirUninstall()
        ' TestB has no description or argument elements, so its uninstall arguments are recorded
        ' as the "" that _Add_inRow falls back to.
        WriteDetails("a.xml", <Add-in><name>TestB</name><regInstallProofKey>x</regInstallProofKey>
                                  <cmdlineProgInstall>/bin/true</cmdlineProgInstall><cmdlineProgUninstall>/bin/true</cmdlineProgUninstall>
                              </Add-in>, AddIn("TestA", "printf %s '{0}' > trace", "rm trace"))
        Using dlg As InstallOptionsDlg = New InstallOptionsDlg
            dlg.Show()
            dlg.m_buttonOK.PerformClick()
            ' The status bar is expected to show the command line being run.
            Assert.StartsWith("Executing '/bin/sh -c", dlg.m_statusBar.Text)
        End Using
        Assert.Equal(m_sDir + "\Add-Ins\", File.ReadAllText("trace"))
        Dim myRecord As RegistryKey = Registry.LocalMachine.OpenSubKey(sRecords + "TestA")
        ' The recorded uninstall command is the add-in's program and arguments exactly as the
        ' details file gives them.
        Assert.Equal("/bin/sh", myRecord.GetValue("cmdLineProgUninstall"))
        Assert.Equal("-c ""rm trace""", myRecord.GetValue("cmdLineAgrsUninstall"))
        Assert.Equal("", Registry.LocalMachine.OpenSubKey(sRecords + "TestB").GetValue("cmdLineAgrsUninstall"))
    End Sub

    ' Only an item that was indeterminate when listed is uninstalled when the user unchecks it,
    ' whether or not its install was recorded.
    <Fact>
    Public Sub OKUninstallsTheUncheckedAddInsThatWereInstalled()
        ' TestA and TestB count as installed, but only TestB has an uninstall record; TestC is
        ' neither.
        Registry.LocalMachine.CreateSubKey(sProofKeys + "TestA")
        Registry.LocalMachine.CreateSubKey(sProofKeys + "TestB")
        Registry.LocalMachine.CreateSubKey(sRecords + "TestB")
        WriteDetails("a.xml", AddIn("TestA", "", "printf A >> trace"), AddIn("TestB", "", "printf B >> trace"), AddIn("TestC", "", "printf C >> trace"))
        Using dlg As InstallOptionsDlg = New InstallOptionsDlg
            dlg.Show()
            For i As Integer = 0 To 2
                ' All three are unchecked, including TestC, which was listed Checked.
                dlg.m_checkListBoxAddIns.SetItemCheckState(i, CheckState.Unchecked)
            Next
            dlg.m_buttonOK.PerformClick()
        End Using
        ' A's uninstall runs before B's, and nothing runs for TestC, which was never installed.
        Assert.Equal("AB", File.ReadAllText("trace"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(sRecords + "TestB"))
    End Sub

    ' A command that exits nonzero, and one that cannot be started.
    <Fact>
    Public Sub OKReportsAFailedCommandAndLeavesTheRegistry()
        ' TestA's script exits with status 3, and TestB's program path does not exist, so its
        ' process cannot start.
        WriteDetails("a.xml", AddIn("TestA", "exit 3", ""), AddIn("TestB", "", "", "/nonexistent/program"))
        Using dlg As InstallOptionsDlg = New InstallOptionsDlg
            dlg.Show()
            ' OK is clicked inside CloseMessageBoxes so that each error box is closed and its text
            ' kept.
            CloseMessageBoxes(AddressOf dlg.m_buttonOK.PerformClick)
        End Using
        Assert.Equal(2, m_arMessages.Count)
        Assert.All(m_arMessages.Cast(Of String), Sub(sMessage) Assert.StartsWith("Unable to run the", sMessage))
        ' A failed install writes no uninstall record.
        Assert.Null(Registry.LocalMachine.OpenSubKey(sRecords + "TestA"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(sRecords + "TestB"))
    End Sub

    ' A file that cannot be read, and one that repeats a name: the rows read before stay listed.
    <Fact>
    Public Sub ListingReportsABadDetailsFileAndKeepsWhatWasRead()
        WriteDetails("a.xml", AddIn("TestA", "", ""), AddIn("TestA", "", ""), AddIn("TestB", "", ""))
        ' The root element is never closed, so this file cannot be parsed as XML.
        File.WriteAllText(Path.Combine(m_sDir, "Add-Ins", "b.xml"), "<SILConvertersInstallerDetails>")
        CloseMessageBoxes(Sub()
                              Using dlg As InstallOptionsDlg = New InstallOptionsDlg
                                  Assert.True(dlg.m_checkListBoxAddIns.Items.Contains("TestA"))
                                  ' TestB comes after the repeated TestA in a.xml, so it is not
                                  ' listed.
                                  Assert.False(dlg.m_checkListBoxAddIns.Items.Contains("TestB"))
                              End Using
                          End Sub)
        ' One message for each bad file.
        Assert.Equal(2, m_arMessages.Count)
    End Sub
End Class
