Public Module Utilities
    ''' <summary>
    ''' The running program's folder, ending in its separator.
    ''' </summary>
    Public Function TestingDir() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Runs sCmd with sArgs, waits for it to end and returns its exit code; nonzero when it
    ''' cannot be started.
    ''' </summary>
    Public Function DoCmdLine(ByVal sCmd As String, ByVal sArgs As String) As Integer
        Dim psi As New ProcessStartInfo(sCmd, sArgs)
        psi.UseShellExecute = False
        Try
            Using myProcess As Process = Process.Start(psi)
                myProcess.WaitForExit()
                Return myProcess.ExitCode
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Module
