' Lists the add-ins of a source folder and installs or uninstalls them:
'   Example.exe <source folder> <target folder>
Module Example
    Sub Main(ByVal args() As String)
        Dim dlg As New InstallOptionsDlg
        Dim list As New CheckListBoxAddIns
        Dim statusBar As New StatusBar
        Dim btnInstall As New Button
        Dim btnUninstall As New Button
        dlg.Text = "Install Options"
        list.Dock = DockStyle.Fill
        btnInstall.Text = "Install"
        btnInstall.Dock = DockStyle.Bottom
        btnUninstall.Text = "Uninstall"
        btnUninstall.Dock = DockStyle.Bottom
        ' Both buttons share one list and one status bar; each click passes a fresh ArrayList,
        ' with True to run install commands and False to run uninstall commands.
        AddHandler btnInstall.Click, Sub() list.InstallSelected(statusBar, New ArrayList, True)
        AddHandler btnUninstall.Click, Sub() list.InstallSelected(statusBar, New ArrayList, False)
        dlg.Controls.AddRange(New Control() {list, btnInstall, btnUninstall, statusBar})
        ' args(0) is the source folder and args(1) the target; a missing argument throws
        ' IndexOutOfRangeException before the dialog opens.
        list.InitializeComponent(args(0), args(1))
        Application.Run(dlg)
    End Sub
End Module
