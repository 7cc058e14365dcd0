''' <summary>Starts programs as the device's CreateProcess does, through the shell.</summary>
Friend Class Process

    Friend Shared Sub CreateProc(ByVal ExeName As String, ByVal CmdLine As String, ByVal ProcessInfo As Object)
        System.Diagnostics.Process.Start(ExeName, CmdLine)
    End Sub

    ''' <summary>Like CreateProc, and waits until the program has ended.</summary>
    Friend Shared Sub CreateProcWait(ByVal ExeName As String, ByVal CmdLine As String, ByVal ProcessInfo As Object)
        Using prc As System.Diagnostics.Process = System.Diagnostics.Process.Start(ExeName, CmdLine)
            prc.WaitForExit()
        End Using
    End Sub

End Class
