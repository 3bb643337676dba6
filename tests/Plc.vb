''' <summary>
''' Runs the PLC stand-in (stubs/plc/plc.py) with its COM1 in the current folder, until disposed.
''' </summary>
Friend NotInheritable Class Plc
    Implements IDisposable

    Private ReadOnly process As Process

    Public Sub New(ByVal options As String)
        Dim script As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plc.py")
        Dim start As New ProcessStartInfo("/usr/bin/python3", script & " . " & options)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        process = Process.Start(start)
        ' Blocks until the child writes its first line; any other first line, or end of output,
        ' throws.
        If process.StandardOutput.ReadLine() <> "ready" Then
            Throw New InvalidOperationException("the PLC stand-in did not start")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM through the kill command and waits for that command, then waits for the
        ' child itself to exit.
        Process.Start("kill", "-TERM " & process.Id).WaitForExit()
        process.WaitForExit()
    End Sub
End Class
