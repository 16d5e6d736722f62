''' <summary>
''' Lists add-ins described by XML files in an Add-Ins source folder as checked-list items, and
''' later runs each item's install or uninstall command line. InitializeComponent finds the XML
''' files and passes each one to GetXMLDetails, which adds one item per add-in row and fills the
''' per-item hashtables. InstallSelected then walks the items and reads those same tables. Command
''' tables are keyed by the index Items.Add returned, while descriptions and the
''' originally-installed set are keyed by item name, so the list order must stay fixed between
''' loading and installing.
''' </summary>
Public Class CheckListBoxAddIns
    Inherits ConvertersCheckListBox

    Const myExt = ".*"
    Const myFilter = "*.xml"
    Public Const mySubDir = "Add-Ins"

    Private m_hashInstlCmds As New Hashtable
    Private m_hashInstlArgs As New Hashtable
    Private m_hashUnstlCmds As New Hashtable
    Private m_hashUnstlArgs As New Hashtable
    Private m_hashDetailsFiles As New Hashtable

    Protected Sub GetXMLDetails(ByVal sDir As String, ByVal aFile As String)
        Dim cvtrs As New PelvaNoDetails
        Try
            Dim aNewItem As PelvaNoDetails._Add_inRow
            cvtrs.ReadXml(sDir + aFile)
            For Each aNewItem In cvtrs._Add_in
                ' An add-in starts Indeterminate when its proof key exists under HKLM and Checked
                ' when it does not. Only Checked names go into m_hashOriginallyInstalled, and
                ' InstallSelected never uninstalls a name found there.
                Dim nNewItem As CheckState = CheckState.Indeterminate
                Dim regkDetCvtr As Microsoft.Win32.RegistryKey = _
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                        aNewItem.regInstallProofKey)
                If regkDetCvtr Is Nothing Then
                    nNewItem = CheckState.Checked
                Else
                    regkDetCvtr.Close()
                End If
                Dim iNewIndex As Integer = Items.Add(aNewItem.name, nNewItem)
                If nNewItem = CheckState.Checked Then
                    ' A second row with the same name makes Add throw; the Catch below then shows
                    ' the message and skips the rest of this file's rows.
                    m_hashOriginallyInstalled.Add(aNewItem.name, aFile)
                End If
                m_hashInstlCmds.Add(iNewIndex, aNewItem.cmdlineProgInstall)
                m_hashInstlArgs.Add(iNewIndex, aNewItem.cmdLineAgrsInstall)
                m_hashUnstlCmds.Add(iNewIndex, aNewItem.cmdlineProgUninstall)
                m_hashUnstlArgs.Add(iNewIndex, aNewItem.cmdLineAgrsUninstall)
                m_hashDetailsFiles.Add(iNewIndex, aFile)
                m_hashDescriptions.Item(aNewItem.name) = aNewItem.description
            Next
        Catch e As Exception
            System.Windows.Forms.MessageBox.Show(e.Message, "SIL Converters Install")
        End Try
    End Sub

    Public Overloads Sub InitializeComponent(ByVal sSrcDir As String, ByVal sTargetDir As String)
        sTargetDir = sTargetDir & mySubDir
        MyBase.InitializeComponent(sSrcDir & mySubDir & "\", sTargetDir & "\", mySubDir)
        ' Clear all the hashes
        m_hashInstlCmds.Clear()
        m_hashInstlArgs.Clear()
        m_hashUnstlCmds.Clear()
        m_hashUnstlArgs.Clear()
        m_hashDetailsFiles.Clear()
        ' Initialize all the items from the xml files found in the source directory
        Dim aFile As String = Dir(m_sSrcDir & myFilter)

        If Len(aFile) <= 0 Then
            m_sSrcDir = TestingDir() & mySubDir & "\"
            aFile = Dir(m_sSrcDir & myFilter)
        End If

        Do While aFile <> ""
            GetXMLDetails(m_sSrcDir, aFile)
            aFile = Dir()
        Loop
    End Sub


    Public Sub InstallSelected(ByRef myStatusBar As StatusBar, _
               ByRef mySavedState As ArrayList, ByVal bDoInstall As Boolean)
        Dim i As Integer
        For i = 0 To Items.Count - 1
            Dim sCurItem As String = Items.Item(i)
            Dim sInstallCmdLine As String = Nothing
            Dim sUninstallCmdLine As String = Nothing
            Dim sInstlArgs As String = Nothing
            Dim sUninstlArgs As String = Nothing
            If m_hashUnstlCmds.ContainsKey(i) Then
                sUninstallCmdLine = m_hashUnstlCmds.Item(i)
            End If
            If m_hashUnstlArgs.ContainsKey(i) Then
                sUninstlArgs = m_hashUnstlArgs.Item(i)
            End If

            ' Indeterminate items match neither branch, so nothing runs for them.
            If GetItemCheckState(i) = CheckState.Checked And bDoInstall Then
                sInstallCmdLine = m_hashInstlCmds.Item(i)
                sInstlArgs = m_hashInstlArgs.Item(i)
            ElseIf GetItemCheckState(i) = CheckState.Unchecked And Not bDoInstall _
                            AndAlso Not m_hashOriginallyInstalled.ContainsKey(sCurItem) Then
                sInstallCmdLine = sUninstallCmdLine
                sInstlArgs = sUninstlArgs
            End If
            If Not sInstallCmdLine Is Nothing Then
                ' Example: args "/q {0}setup.ini" with m_sSrcDir "C:\Src\Add-Ins\" become "/q
                ' C:\Src\Add-Ins\setup.ini".
                If sInstlArgs.IndexOf("{0}") <> -1 Then
                    sInstlArgs = String.Format(sInstlArgs, m_sSrcDir)
                End If
                Try
                    myStatusBar.Text = String.Format("Executing '{0}'", _
                                 sInstallCmdLine & " " & sInstlArgs)
                    ' Refresh repaints the text at once instead of waiting for the message loop,
                    ' which does not run again until this loop ends.
                    myStatusBar.Refresh()
                    If DoCmdLine(sInstallCmdLine, sInstlArgs) <> 0 Then
                        ' This is caught just below, so a failed command shows a message and the
                        ' loop moves on to the next item without touching the registry.
                        Throw New Configuration.Install.InstallException( _
                           "Unable to run the " & vbLf & """" & _
                           sInstallCmdLine & " " & sInstlArgs & """ command!")
                    Else
                        Dim regkDetAddIns As Microsoft.Win32.RegistryKey = _
                                Microsoft.Win32.Registry.LocalMachine.CreateSubKey( _
                                "SOFTWARE\SIL\SilEncConverters22\Installer\Add-Ins")
                        ' Only installs that have an uninstall command get a subkey named after
                        ' the item, holding that command and its arguments.
                        If GetItemCheckState(i) = CheckState.Checked And bDoInstall _
                                    And Not sUninstallCmdLine Is Nothing Then
                            Dim regkDetItem As Microsoft.Win32.RegistryKey = _
                                    regkDetAddIns.CreateSubKey(sCurItem)
                            regkDetItem.SetValue("cmdLineProgUninstall", sUninstallCmdLine)
                            regkDetItem.SetValue("cmdLineAgrsUninstall", sUninstlArgs)
                            regkDetItem.Close()
                        ElseIf GetItemCheckState(i) = CheckState.Unchecked And Not bDoInstall Then
                            ' An add-in installed outside this tool has no record to delete.
                            regkDetAddIns.DeleteSubKey(sCurItem, False)
                        End If
                        regkDetAddIns.Close()
                    End If
                Catch ex As Configuration.Install.InstallException
                    System.Windows.Forms.MessageBox.Show(ex.Message, "SIL Converters Install")
                End Try
            End If
        Next i
    End Sub
End Class
