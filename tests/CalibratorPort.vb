' MdlDeclare's serial settings are shared by every driver instance, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in calibrator with the given settings, joined by socat to a pseudo terminal
''' linked as COM&lt;port&gt; in the working folder, where the driver opens it. Dispose stops it.
''' </summary>
Public Class CalibratorPort
    Implements IDisposable

    Private ReadOnly link As String
    Private ReadOnly socat As Process

    Public Sub New(ByVal port As Byte, Optional ByVal settings As String = "")
        Dim start As New ProcessStartInfo("socat")

        link = "COM" & port
        IO.File.Delete(link)
        start.Arguments = "pty,raw,echo=0,link=" & link & " ""EXEC:mono " & _
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Calibrator.exe") & " " & settings & """"
        start.UseShellExecute = False
        socat = Process.Start(start)

        Do Until IO.File.Exists(link) OrElse socat.HasExited
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        IO.File.Delete(link)
    End Sub
End Class
