' MdlDeclare's serial settings are shared by every driver instance, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in calibrator with the given settings, joined by socat to a pseudo terminal
''' linked as COM&lt;port&gt; in the working folder, where the driver opens it. Its standard error, one
''' line per command received, goes to a file that Received reads. Pause and Resume hold its
''' answers back for a while; Dispose stops it.
''' </summary>
Public Class CalibratorPort
    Implements IDisposable

    Private ReadOnly link As String
    Private ReadOnly socat As Process
    Private ReadOnly log As String = IO.Path.GetTempFileName

    Public Sub New(ByVal port As Byte, Optional ByVal settings As String = "")
        Dim start As New ProcessStartInfo("socat")

        link = "COM" & port
        IO.File.Delete(link)
        start.Arguments = "pty,raw,echo=0,link=" & link & " ""SYSTEM:exec mono " & _
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Calibrator.exe") & " " & settings & _
            " 2>" & log & """"
        start.UseShellExecute = False
        socat = Process.Start(start)

        Do Until IO.File.Exists(link) OrElse socat.HasExited
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The commands received so far. The calibrator writes each one before it answers.
    ''' </summary>
    Public ReadOnly Property Received() As String()
        Get
            Return IO.File.ReadAllLines(log)
        End Get
    End Property

    ''' <summary>
    ''' Stops socat, so the calibrator gives no answer until Resume.
    ''' </summary>
    Public Sub Pause()
        Signal("STOP")
    End Sub

    ''' <summary>
    ''' Lets socat go on, and waits while the calibrator answers what was sent meanwhile.
    ''' </summary>
    Public Sub [Resume]()
        Signal("CONT")
        Threading.Thread.Sleep(1000)
    End Sub

    Private Sub Signal(ByVal name As String)
        Process.Start("kill", "-" & name & " " & socat.Id).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        IO.File.Delete(link)
        IO.File.Delete(log)
    End Sub
End Class
