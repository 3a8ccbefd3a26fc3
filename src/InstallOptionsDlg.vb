' The main window: lists the add-ins, shows their descriptions as tooltips, and applies the choices on OK.
Public Class InstallOptionsDlg
    Inherits Form

    Friend m_toolTip As ToolTip = New ToolTip
    Friend m_checkListBoxAddIns As CheckListBoxAddIns = New CheckListBoxAddIns
    Friend m_statusBar As StatusBar = New StatusBar
    Friend WithEvents m_buttonOK As Button = New Button

    Public Sub New()
        Dim sDir As String = Application.StartupPath + "\"

        Text = "SIL Converters Install"
        m_checkListBoxAddIns.Dock = DockStyle.Fill
        m_buttonOK.Text = "OK"
        m_buttonOK.Dock = DockStyle.Bottom
        Controls.AddRange(New Control() {m_checkListBoxAddIns, m_buttonOK, m_statusBar})
        m_checkListBoxAddIns.InitializeComponent(sDir, sDir)
    End Sub

    Public Sub UpdateToolTip(ByVal ctrl As Control, ByVal sToolTip As String)
        m_toolTip.SetToolTip(ctrl, sToolTip)
    End Sub

    ' Removes what was unchecked, then installs what is checked.
    Private Sub m_buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_buttonOK.Click
        Dim arSavedState As ArrayList = New ArrayList

        m_checkListBoxAddIns.InstallSelected(m_statusBar, arSavedState, False)
        m_checkListBoxAddIns.InstallSelected(m_statusBar, arSavedState, True)
    End Sub
End Class
