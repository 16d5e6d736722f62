''' <summary>
''' Drives the add-in list through a dialog, using details files written to a fresh temporary
''' folder, and checks its items, check states, tooltips, log lines and registry records. Each
''' add-in's commands run /bin/sh to append a line to one shared log file, so the log shows which
''' commands ran and in what order. Registry keys under RecordKey mark add-ins as installed. Tests
''' create them beforehand to make an add-in count as installed, and read them afterwards to see
''' what an install recorded or an uninstall removed. Each test uses its own add-in names, so their
''' keys and log lines don't collide.
''' </summary>
Public Class JobTests
    Const RecordKey = "SOFTWARE\SIL\SilEncConverters22\Installer\Add-Ins\"

    ' Reaches the protected members as a subclass would.
    Private Class AddInsList
        Inherits CheckListBoxAddIns

        ''' <summary>
        ''' This sends a move event at x 5 and the given y, as if the pointer rested over the list
        ''' at that height.
        ''' </summary>
        Public Sub MoveMouseTo(ByVal y As Integer)
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, 5, y, 0))
        End Sub

        ''' <summary>
        ''' This exposes the protected InitializeCheckBoxList so a test can replace the items
        ''' directly.
        ''' </summary>
        Public Sub Fill(ByVal arItems As ArrayList, ByVal state As CheckState)
            InitializeCheckBoxList(arItems, state)
        End Sub
    End Class

    ''' <summary>
    ''' The trailing slash lets paths be built by plain concatenation, as the log path below is.
    ''' </summary>
    Private ReadOnly m_sSrcDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly m_sLog As String = m_sSrcDir & "log"

    ' One add-in whose commands append a line to the log; its proof key is its own record unless given.
    Private Function AddIn(ByVal sName As String, ByVal bUninstall As Boolean, _
                           Optional ByVal sProofKey As String = Nothing) As String
        ' The install arguments keep '{0}'; sh drops the quotes, so with {0} set to the source
        ' Add-Ins folder the log line reads "install Install-a <src>Add-Ins\".
        Dim sXml As String = "<Add-in><name>" & sName & "</name><description>About " & sName & _
            "</description><regInstallProofKey>" & If(sProofKey, RecordKey & sName) & "</regInstallProofKey>" & _
            "<cmdlineProgInstall>/bin/sh</cmdlineProgInstall><cmdLineAgrsInstall>-c ""echo install " & _
            sName & " '{0}' >> " & m_sLog & """</cmdLineAgrsInstall>"
        ' Without bUninstall the uninstall elements are left out, so that row's uninstall
        ' properties read Nothing.
        If bUninstall Then
            sXml &= "<cmdlineProgUninstall>/bin/sh</cmdlineProgUninstall><cmdLineAgrsUninstall>-c " & _
                """echo uninstall " & sName & " >> " & m_sLog & """</cmdLineAgrsUninstall>"
        End If
        Return sXml & "</Add-in>"
    End Function

    ' Writes the add-ins into a details file in sDir's Add-Ins folder.
    Private Sub WriteDetails(ByVal sDir As String, ByVal ParamArray aAddIns() As String)
        ' CreateDirectory is harmless if the folder already exists, and WriteAllText overwrites,
        ' so repeated calls just replace the details file.
        Directory.CreateDirectory(sDir & "Add-Ins")
        File.WriteAllText(sDir & "Add-Ins/details.xml", _
                          "<PelvaNoDetails>" & String.Join("", aAddIns) & "</PelvaNoDetails>")
    End Sub

    ''' <summary>
    ''' Hosting the list in a dialog gives it the TopLevelControl that the tooltip test reads; the
    ''' target folder is always the temporary source folder.
    ''' </summary>
    Private Function LoadList(ByVal sSrcDir As String) As AddInsList
        Dim dlg As New InstallOptionsDlg
        Dim list As New AddInsList
        dlg.Controls.Add(list)
        list.InitializeComponent(sSrcDir, m_sSrcDir)
        Return list
    End Function

    ''' <summary>
    ''' This gives an empty string instead of throwing when no command has run yet.
    ''' </summary>
    Private Function Log() As String
        Return If(File.Exists(m_sLog), File.ReadAllText(m_sLog), "")
    End Function

    <Fact>
    Public Sub LoadsAddInsWithStatesAndFallsBackToProgramFolder()
        ' A record created before loading marks Load-installed as installed; the test expects it
        ' shown Indeterminate and the new one Checked.
        Registry.LocalMachine.CreateSubKey(RecordKey & "Load-installed").Close()
        WriteDetails(m_sSrcDir, AddIn("Load-new", False), AddIn("Load-installed", False))
        Dim list As AddInsList = LoadList(m_sSrcDir)
        Assert.Equal(New Object() {"Load-new", "Load-installed"}, list.Items.Cast(Of Object).ToArray())
        Assert.Equal(CheckState.Checked, list.GetItemCheckState(0))
        Assert.Equal(CheckState.Indeterminate, list.GetItemCheckState(1))

        ' A source folder holding no XML reads the Add-Ins folder beside the program.
        WriteDetails(TestingDir(), AddIn("Load-beside", False))
        Try
            list = LoadList(m_sSrcDir & "empty/")
            Assert.Equal(New Object() {"Load-beside"}, list.Items.Cast(Of Object).ToArray())
        Finally
            ' Deleting in Finally stops the details file beside the program from reaching later
            ' tests, even when an assertion fails.
            Directory.Delete(TestingDir() & "Add-Ins", True)
        End Try
    End Sub

    <Fact>
    Public Sub InstallsCheckedAddInsAndRecordsUninstallCommand()
        WriteDetails(m_sSrcDir, AddIn("Install-a", True), AddIn("Install-b", False))
        Dim list As AddInsList = LoadList(m_sSrcDir)
        Dim statusBar As New StatusBar
        ' Both add-ins load Checked, so both install commands run in list order.
        list.InstallSelected(statusBar, New ArrayList, True)

        ' Each line ends with vbLf because echo writes it, and '{0}' became the source Add-Ins
        ' folder with a backslash.
        Assert.Equal("install Install-a " & m_sSrcDir & "Add-Ins\" & vbLf & _
                     "install Install-b " & m_sSrcDir & "Add-Ins\" & vbLf, Log())
        ' The status bar is left showing the last command run, which is Install-b's.
        Assert.StartsWith("Executing '/bin/sh -c ""echo install Install-b", statusBar.Text)
        ' Install-a's record keeps its uninstall program and arguments for a later uninstall.
        Using record As RegistryKey = Registry.LocalMachine.OpenSubKey(RecordKey & "Install-a")
            Assert.Equal("/bin/sh", record.GetValue("cmdLineProgUninstall"))
            Assert.Equal("-c ""echo uninstall Install-a >> " & m_sLog & """", record.GetValue("cmdLineAgrsUninstall"))
        End Using
        ' Install-b has no uninstall command, and the test expects no record for it.
        Assert.Null(Registry.LocalMachine.OpenSubKey(RecordKey & "Install-b"))
    End Sub

    <Fact>
    Public Sub UninstallsUncheckedInstalledAddInsOnly()
        Registry.LocalMachine.CreateSubKey(RecordKey & "Uninstall-installed").Close()
        ' Installed outside this tool: its proof key exists but it has no record.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Uninstall-outside").Close()
        WriteDetails(m_sSrcDir, AddIn("Uninstall-outside", True, "SOFTWARE\Uninstall-outside"), _
                     AddIn("Uninstall-installed", True), AddIn("Uninstall-new", True))
        Dim list As AddInsList = LoadList(m_sSrcDir)
        ' All three are unchecked, but only those the list counts as installed should be
        ' uninstalled.
        For i As Integer = 0 To 2
            list.SetItemCheckState(i, CheckState.Unchecked)
        Next
        list.InstallSelected(New StatusBar, New ArrayList, False)

        ' Uninstall-outside counts as installed through its proof key alone, and Uninstall-new was
        ' never installed, so only two lines appear, in list order.
        Assert.Equal("uninstall Uninstall-outside" & vbLf & "uninstall Uninstall-installed" & vbLf, Log())
        ' Uninstalling deletes the add-in's record key.
        Assert.Null(Registry.LocalMachine.OpenSubKey(RecordKey & "Uninstall-installed"))
    End Sub

    <Fact>
    Public Sub MouseMoveShowsDescriptionAsToolTip()
        WriteDetails(m_sSrcDir, AddIn("Tip-a", False))
        Dim list As AddInsList = LoadList(m_sSrcDir)
        Dim dlg As InstallOptionsDlg = list.TopLevelControl

        ' y = 2 falls in the first item, so the index is 0 and the tip is that add-in's
        ' description.
        list.MoveMouseTo(2)
        Assert.Equal(0, list.LastPointClicked())
        Assert.Equal("About Tip-a", dlg.ToolTip1.GetToolTip(list))

        ' Near the bottom, below the only item, the index is -1 and the tip falls back to
        ' "Add-Ins".
        list.MoveMouseTo(list.Height - 2)
        Assert.Equal(-1, list.LastPointClicked())
        Assert.Equal("Add-Ins", dlg.ToolTip1.GetToolTip(list))
    End Sub

    <Fact>
    Public Sub InitializeCheckBoxListReplacesItemsInOrder()
        WriteDetails(m_sSrcDir, AddIn("Fill-old", False))
        Dim list As AddInsList = LoadList(m_sSrcDir)
        list.InitializeComponent(m_sSrcDir, m_sSrcDir, "Converters")
        ' Fill replaces the loaded items and keeps the given order unsorted, giving each item the
        ' given state.
        list.Fill(New ArrayList(New String() {"b", "a"}), CheckState.Unchecked)

        Assert.Equal(New Object() {"b", "a"}, list.Items.Cast(Of Object).ToArray())
        Assert.Equal(CheckState.Unchecked, list.GetItemCheckState(1))
    End Sub
End Class
