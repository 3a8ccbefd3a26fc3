' Lists add-ins described by XML details files as checkable items and runs their install or
' uninstall command lines. InitializeComponent resets the list and the index-keyed tables, then
' passes each *.xml file of the Add-Ins source folder to GetXMLDetails, or those of the current
' folder's Add-Ins folder when the source has none. InstallSelected reads those tables by list
' position and records or deletes each add-in's uninstall command in the registry.
Imports System.Collections
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Configuration.Install

Public Class CheckListBoxAddIns
    Inherits ConvertersCheckListBox

    Private Const myExt As String = ".*"
    Private Const myFilter As String = "*.xml"
    Public Const mySubDir As String = "Add-Ins"

    ''' <summary>
    ''' Keyed by the index Items.Add returned for each row, which ties each command and its
    ''' arguments to a list position.
    ''' </summary>
    Private m_hashInstlCmds As Hashtable = New Hashtable
    Private m_hashInstlArgs As Hashtable = New Hashtable
    Private m_hashUnstlCmds As Hashtable = New Hashtable
    Private m_hashUnstlArgs As Hashtable = New Hashtable

    Private m_hashDetailsFiles As Hashtable = New Hashtable

    ''' <summary>
    ''' Adds one item per add-in row of a details file; sDir must end in a separator since the file
    ''' name is simply appended. An exception shows its message and skips the file's remaining rows.
    ''' </summary>
    Protected Sub GetXMLDetails(ByVal sDir As String, ByVal aFile As String)
        Dim mySDetails As SILConvertersInstallerDetails = New SILConvertersInstallerDetails
        Dim myTable As SILConvertersInstallerDetails._Add_inDataTable
        Dim myRow As SILConvertersInstallerDetails._Add_inRow
        Dim regInstlKey As Microsoft.Win32.RegistryKey
        Dim nIndex As Integer
        Dim eCheck As CheckState

        Try
            mySDetails.ReadXml(sDir + aFile)
            myTable = mySDetails._Add_in
            For Each myRow In myTable
                ' An add-in whose proof key is missing under HKLM starts Checked, ready to
                ' install; one whose key exists shows Indeterminate, which InstallSelected never
                ' acts on.
                eCheck = CheckState.Indeterminate
                regInstlKey = Registry.LocalMachine.OpenSubKey(myRow.regInstallProofKey)
                If (regInstlKey Is Nothing) Then
                    eCheck = CheckState.Checked
                Else
                    regInstlKey.Close()
                End If
                nIndex = Items.Add(myRow.name, eCheck)
                If (eCheck = CheckState.Checked) Then
                    ' Hashtable.Add throws on a name already present, so a second row with the
                    ' same name ends this file's loop through the catch below.
                    m_hashOriginallyNotInstalled.Add(myRow.name, aFile)
                End If
                m_hashInstlCmds.Add(nIndex, myRow.cmdlineProgInstall)
                m_hashInstlArgs.Add(nIndex, myRow.cmdLineAgrsInstall)
                m_hashUnstlCmds.Add(nIndex, myRow.cmdlineProgUninstall)
                m_hashUnstlArgs.Add(nIndex, myRow.cmdLineAgrsUninstall)
                m_hashDetailsFiles.Add(nIndex, aFile)
                ' Assigning through Item overwrites instead of throwing, so the last description
                ' read for a name wins.
                m_hashDescriptions.Item(myRow.name) = myRow.description
            Next myRow
        Catch ex As Exception
            MessageBox.Show(ex.Message, "SIL Converters Install")
        End Try
    End Sub
    Public Sub InitializeComponent(ByVal sSrcDir As String, ByVal sTargetDir As String)
        Dim sFile As String

        sTargetDir += mySubDir
        MyBase.InitializeComponent(sSrcDir + "Add-Ins\", sTargetDir + "\", mySubDir)

        m_hashInstlCmds.Clear()
        m_hashInstlArgs.Clear()
        m_hashUnstlCmds.Clear()
        m_hashUnstlArgs.Clear()

        m_hashDetailsFiles.Clear()
        sFile = Dir(m_sSrcDir + myFilter)
        If (Len(sFile) <= 0) Then
            m_sSrcDir = TestingDir() + "Add-Ins\"
            sFile = Dir(m_sSrcDir + myFilter)
        End If
        While (sFile <> "")
            GetXMLDetails(m_sSrcDir, sFile)
            sFile = Dir()
        End While

        Return

    End Sub

    ''' <summary>
    ''' Runs the install command for items that are checked when bDoInstall is set, and the
    ''' uninstall command for items that are unchecked when it is clear; Indeterminate items are
    ''' skipped in both modes.
    ''' </summary>
    Public Sub InstallSelected(ByRef myStatusBar As StatusBar, ByRef mySavedState As ArrayList, ByVal bDoInstall As Boolean)
        Dim i As Integer
        Dim sCmd As String
        Dim sArg As String
        Dim sKey As String
        Dim sUnApp As String
        Dim sUnArg As String
        Dim regWriteKey As Microsoft.Win32.RegistryKey
        Dim regAddInKey As Microsoft.Win32.RegistryKey

        For i = 0 To Items.Count - 1
            sKey = Items.Item(i)
            sUnApp = Nothing
            sUnArg = Nothing
            sCmd = Nothing
            sArg = Nothing
            If m_hashUnstlCmds.ContainsKey(i) Then
                sUnApp = m_hashUnstlCmds.Item(i)
            End If
            If m_hashUnstlArgs.ContainsKey(i) Then
                sUnArg = m_hashUnstlArgs.Item(i)
            End If
            If (GetItemCheckState(i) = CheckState.Checked) And bDoInstall Then
                sCmd = m_hashInstlCmds.Item(i)
                sArg = m_hashInstlArgs.Item(i)
            ElseIf (GetItemCheckState(i) = CheckState.Unchecked) And Not (bDoInstall) Then
                ' Items that were not installed when loaded are never uninstalled here.
                If ((Not m_hashOriginallyNotInstalled.ContainsKey(sKey))) Then
                    sCmd = sUnApp
                    sArg = sUnArg
                End If
            End If
            If (Not (sCmd Is Nothing)) Then
                ' A {0} in the arguments is filled with the source folder, e.g. /i {0}a.msi with
                ' source C:\src\Add-Ins\ becomes /i C:\src\Add-Ins\a.msi.
                If (sArg.IndexOf("{0}") <> -1) Then
                    sArg = String.Format(sArg, m_sSrcDir)
                End If
                Try
                    myStatusBar.Text = String.Format("Executing '{0}'", sCmd + " " + sArg)
                    myStatusBar.Refresh()
                    ' A nonzero exit code, including -1 when the command won't start, shows a
                    ' message and skips this item's registry update.
                    If (DoCmdLine(sCmd, sArg) <> 0) Then
                        Throw New InstallException( _
                        "Unable to run the " + vbLf + ControlChars.Quote + sCmd + " " + sArg + ControlChars.Quote + " command!")
                    End If
                    regWriteKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\SIL\SilEncConverters\Installer\" + mySubDir)
                    ' Only installs with a known uninstall command are recorded, under a subkey
                    ' named after the item's text.
                    If (GetItemCheckState(i) = CheckState.Checked) And bDoInstall And sUnApp IsNot Nothing Then
                        regAddInKey = regWriteKey.CreateSubKey(sKey)
                        regAddInKey.SetValue("cmdLineProgUninstall", sUnApp)
                        regAddInKey.SetValue("cmdLineAgrsUninstall", sUnArg)
                        regAddInKey.Close()
                    ElseIf (GetItemCheckState(i) = CheckState.Unchecked) And Not bDoInstall Then
                        ' An add-in installed without this program has no record to delete.
                        regWriteKey.DeleteSubKey(sKey, False)
                    End If
                    regWriteKey.Close()
                Catch ex As InstallException
                    MessageBox.Show(ex.Message, "SIL Converters Install")
                End Try
            End If
        Next
        Return
    End Sub

End Class
