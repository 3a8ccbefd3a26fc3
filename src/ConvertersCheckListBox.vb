' Base checked list that keeps the source and target folders and per-item descriptions, and runs
' external commands to completion. As the pointer moves, it shows the description of the item
' under it through the hosting dialog's tooltip.
Imports System.Collections
Imports System.Windows.Forms

Public Class ConvertersCheckListBox
    Inherits CheckedListBox

    Protected m_sSrcDir As String
    Protected m_sTargetDir As String
    Protected m_sDefDescription As String
    Protected m_sLastToolTip As String

    Public Sub InitializeComponent(ByVal sSrcDir As String, ByVal sTargetDir As String, ByVal sDefDescription As String)
        m_sSrcDir = sSrcDir
        m_sTargetDir = sTargetDir
        m_sDefDescription = sDefDescription

        Me.Items.Clear()

        m_hashOriginallyNotInstalled.Clear()
        m_hashDescriptions.Clear()
    End Sub

    Protected Sub InitializeCheckBoxList(ByVal arItems As ArrayList, ByVal bStartCheckedState As CheckState)
        Dim sLine As String

        For Each sLine In arItems
            Items.Add(sLine, bStartCheckedState)
        Next
    End Sub

    ' The current folder, where the details folder is looked for when the program's own has none.
    Protected Function TestingDir() As String
        Return CurDir() + "\"
    End Function

    ' Runs sCmd with the arguments sArg and returns its exit code, or -1 when it cannot be started.
    Protected Function DoCmdLine(ByVal sCmd As String, ByVal sArg As String) As Integer
        Dim myStartInfo As ProcessStartInfo = New ProcessStartInfo(sCmd, sArg)
        Dim myProcess As Process

        ' With shell execution off, sCmd must name an executable rather than a document to open.
        myStartInfo.UseShellExecute = False
        Try
            myProcess = Process.Start(myStartInfo)
        Catch ex As Exception
            Return -1
        End Try
        ' Blocks until the program ends, so commands run one after another.
        myProcess.WaitForExit()
        Return myProcess.ExitCode
    End Function

    Protected m_hashDescriptions As Hashtable = New Hashtable
    ''' <summary>
    ''' Keyed by item text and filled by the derived list for items that were absent when loaded.
    ''' </summary>
    Protected m_hashOriginallyNotInstalled As Hashtable = New Hashtable

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim idx As Integer
        Dim key As Object
        Dim sToolTip As String
        Dim ipod As InstallOptionsDlg

        ' IndexFromPoint gives -1 away from any item, leaving the default description.
        idx = IndexFromPoint(e.X, e.Y)
        sToolTip = m_sDefDescription
        If (idx >= 0) Then
            key = Items.Item(idx)
            If (m_hashDescriptions.ContainsKey(key)) Then
                sToolTip = m_hashDescriptions(key)
            End If
        End If
        ' The cast requires the control to sit in an InstallOptionsDlg; the tooltip is only pushed
        ' when its text changes.
        ipod = CType(Me.TopLevelControl, InstallOptionsDlg)
        If (sToolTip <> m_sLastToolTip) Then
            m_sLastToolTip = sToolTip
            ipod.UpdateToolTip(Me, sToolTip)
        End If
        Return

    End Sub

End Class
