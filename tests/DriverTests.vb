''' <summary>
''' Serial settings, detection, identification, format and the debug log through clsDriver as the
''' calibration program calls it, the stand-in calibrator on the other end of the port.
''' </summary>
Public Class DriverTests

    ''' <summary>
    ''' After setCom to COM9, where no link exists, IsDriver is expected to give an empty string.
    ''' </summary>
    <Fact>
    Public Sub IsDriverNamesTheDriverOnlyWhenACalibratorAnswers()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5)
            Assert.True(driver.setCom(5, "9600"))
            Assert.Equal("microCal20", driver.IsDriver)

            driver.setCom(9, "9600")
            Assert.Equal("", driver.IsDriver)
        End Using
    End Sub

    <Fact>
    Public Sub getSNAndGetVersionCarryTheFirmwareAndSerialNumber()
        Dim driver As EiDriver = New clsDriver

        ' These settings replace the stub's default ver of 7.010 and its empty id, which is what
        ' the "ver" and "id" commands answer.
        Using New CalibratorPort(5, "ver=6.123 id=A123")
            driver.setCom(5, "9600")

            Assert.Contains("Fw:6.123" & vbNewLine & "Serial Number:A123", driver.getSN(1))
            ' getVersion is expected to begin with getSN's whole text, then a new line and the DLL
            ' version label.
            Assert.StartsWith(driver.getSN(0) & vbNewLine & "Dll version :", driver.getVersion)
        End Using
    End Sub

    <Fact>
    Public Sub AppPathDebugLogsTheDateAndEachExchange()
        ' With a folder set, DebugMC20.txt there is expected to start with today's long date. Each
        ' exchange is logged as "strtx:" with the sent text, a CR, then "sResponse:" with the
        ' reply; 7.010 is the stub's default version.
        Dim driver As EiDriver = New clsDriver
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)

        IO.Directory.CreateDirectory(folder)
        Using New CalibratorPort(5, "id=A123")
            driver.setCom(5, "9600")
            driver.AppPathDebug = folder
            Assert.NotEqual("", driver.getSN(0))
            driver.AppPathDebug = ""
        End Using

        ' Read after Using: only the calibrator is stopped, and the log folder is left in place.
        Dim log As String = IO.File.ReadAllText(IO.Path.Combine(folder, "DebugMC20.txt"))
        Assert.StartsWith(Today.ToLongDateString, log)
        Assert.Contains("strtx:ver" & vbCr & "sResponse:7.010", log)
        Assert.Contains("strtx:id" & vbCr & "sResponse:A123", log)
    End Sub

    <Fact>
    Public Sub setComWithTrueKeepsThePortOpenAcrossCalls()
        Dim driver As EiDriver = New clsDriver

        Using cal As New CalibratorPort(6, "id=A123")
            Assert.True(driver.setCom(6, "9600", True))
            ' Without its link the port could not be opened again: each call goes on the open one.
            IO.File.Delete("COM6")

            Assert.Contains("Serial Number:A123", driver.getVersion)
            Assert.Equal("microCal20", driver.IsDriver)
            ' Calls that get no answer leave it open too.
            cal.Pause()
            ' While socat is stopped no reply arrives, and both calls are expected to give empty
            ' strings.
            Assert.Equal("", driver.getStatus(1))
            Assert.Equal("", driver.getSN(0))
            cal.Resume()
            ' The answers that arrive late, to the calls made during the pause, must not shift
            ' these replies.
            Assert.Equal("off", driver.getStatus(1))
            Assert.Contains("Serial Number:A123", driver.getSN(0))
        End Using
    End Sub

    ''' <summary>
    ''' With the matching password the stub clears every channel and answers, so channel 1 reads
    ''' "off" afterwards.
    ''' </summary>
    <Fact>
    Public Sub FormatWithTheRightPasswordMakesTheCalibratorForgetItsChannels()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5, "pwd=secret")
            driver.setCom(5, "9600")
            driver.setChn(1, 1, 60, 0, 0, 2, 1, 0, 0, 0, 0, 0, 0)

            Assert.True(driver.Format("secret"))
            Assert.Equal("off", driver.getStatus(1))
        End Using
    End Sub

    ''' <summary>
    ''' On a wrong password the stub sends no reply at all. The driver keeps COM5 from the first
    ''' setCom, so the second calibrator is reached without a new setCom; with firmware 5.900 only
    ''' "ver" may reach it. Once that calibrator is gone, no version can be read and Format is
    ''' expected to fail.
    ''' </summary>
    <Fact>
    Public Sub FormatFailsOnAWrongPasswordOrNoVersionAndIsNotSentToFirmware5()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5, "pwd=secret")
            driver.setCom(5, "9600")
            Assert.False(driver.Format("wrong"))
        End Using
        Using cal As New CalibratorPort(5, "ver=5.900 pwd=secret")
            Assert.False(driver.Format("secret"))
            Assert.Equal(New String() {"ver"}, cal.Received)
        End Using
        Assert.False(driver.Format("secret"))
    End Sub

End Class
