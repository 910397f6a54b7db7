''' <summary>
''' Channel set-up, generating and channel status through clsDriver as the calibration program calls
''' it, the stand-in calibrator on the other end of the port.
''' </summary>
Public Class ChannelTests

    ''' <summary>
    ''' Each row gives one setChn call on idchn 1, and the expected list maps them in order. The
    ''' first eight rows give one input command each, and scale 20 gives "20mA" instead of "50mA"
    ''' when sensloop is 1. The direction-1 row 42 gives "set output 2 ..." followed by "out 0".
    ''' Rows 60 and 70 each add a TempScale command, and rows 53, 81 and 92 each give a
    ''' PressureScale plus an inputp command, 20 commands for 14 rows.
    ''' </summary>
    <Fact>
    Public Sub setChnSendsOneCommandPerScaleFamily()
        Dim driver As EiDriver = New clsDriver
        Dim sent As New List(Of String)

        Using cal As New CalibratorPort(5)
            driver.setCom(5, "9600")
            ' scale, direction, tctype, rtdtype, rj, its, tcrtdeng, ohmwire, sensloop
            For Each a As Byte() In New Byte()() { _
                    New Byte() {10, 0, 0, 0, 0, 0, 0, 0, 0}, New Byte() {11, 0, 0, 0, 0, 0, 0, 0, 0}, _
                    New Byte() {12, 0, 0, 0, 0, 0, 0, 0, 0}, New Byte() {20, 0, 0, 0, 0, 0, 0, 0, 0}, _
                    New Byte() {20, 0, 0, 0, 0, 0, 0, 0, 1}, New Byte() {30, 0, 0, 0, 0, 0, 0, 1, 0}, _
                    New Byte() {31, 0, 0, 0, 0, 0, 0, 2, 0}, New Byte() {40, 0, 0, 0, 0, 0, 0, 0, 1}, _
                    New Byte() {42, 1, 0, 0, 0, 0, 0, 0, 1}, New Byte() {60, 0, 1, 0, 2, 1, 1, 0, 0}, _
                    New Byte() {70, 0, 0, 8, 0, 0, 2, 1, 0}, New Byte() {53, 0, 1, 0, 0, 0, 0, 0, 0}, _
                    New Byte() {81, 0, 0, 0, 0, 0, 0, 0, 0}, New Byte() {92, 0, 0, 0, 0, 0, 0, 0, 0}}
                ' muxchn is 1 + direction, so only the output row goes to channel 2; stepvalue 0
                ' and decimals 2 throughout.
                Assert.True(driver.setChn(1, 1 + a(1), a(0), 0, a(1), 2, a(2), a(3), a(4), a(5), a(6), a(7), a(8)))
            Next
            ' The expected scale info follows the last row, scale 92.
            Assert.Equal("Pressure", driver.getScaleInfo(1))
            ' Read inside Using, because Dispose deletes the log file.
            sent.AddRange(cal.Received)
        End Using

        ' Version queries are dropped so the assertion does not depend on how often the driver
        ' asks "ver".
        sent.RemoveAll(Function(line) line = "ver")
        Assert.Equal(New String() { _
            "set input 1 200mV", "set input 1 2V", "set input 1 20V", "set input 1 50mA", "set input 1 20mA", _
            "set input 1 500Ohm 3W", "set input 1 5KOhm 4W", "set input 1 200Hz", _
            "set output 2 20000Hz sin", "out 0", _
            "set input 1 TcK r", "set TempScale  F T90", "set input 1 Rtd Pt1000iec 3W", "set TempScale  K T68", _
            "set PressureScale 3", "set inputp 2", "set PressureScale 11", "set inputp 1", _
            "set PressureScale 22", "set inputp 1"}, sent)
    End Sub

    ''' <summary>
    ''' The expected "out" values trace the first value of each output: 150 on scale 10 becomes
    ''' 0.15, 1500 on 11 becomes 1.5, 12.5 on 12 stays 12.5, 4 on 20 with sensloop 1 becomes 0.004,
    ''' and 2.5 on 31 becomes 2500.
    ''' </summary>
    <Fact>
    Public Sub setChnOnAnOutputSendsTheFirstValueInTheCalibratorsUnitsWithADot()
        Dim driver As EiDriver = New clsDriver

        Using cal As New CalibratorPort(5)
            driver.setCom(5, "9600")
            ' Under it-IT, Double.ToString would write commas, so a dot in each received line
            ' shows the value is not formatted in the thread's culture.
            InItalian(Sub()
                          driver.setChn(1, 1, 10, 150, 1, 2, 0, 0, 0, 0, 0, 0, 0)
                          driver.setChn(1, 1, 11, 1500, 1, 2, 0, 0, 0, 0, 0, 0, 0)
                          driver.setChn(1, 1, 12, 12.5, 1, 2, 0, 0, 0, 0, 0, 0, 0)
                          driver.setChn(1, 1, 20, 4, 1, 2, 0, 0, 0, 0, 0, 0, 1)
                          driver.setChn(1, 1, 31, 2.5, 1, 2, 0, 0, 0, 0, 0, 0, 0)
                      End Sub)

            ' Both expectations follow the last call, scale 31 with direction 1; "5KOhm" is the
            ' same name the first test expects in scale 31's set command.
            Assert.Equal("1", driver.getDirection(1))
            Assert.Equal("5KOhm", driver.getScaleInfo(1))
            Assert.Equal(New String() {"out 0.15", "out 1.5", "out 12.5", "out 0.004", "out 2500"}, _
                         Array.FindAll(cal.Received, Function(line) line.StartsWith("out ")))
        End Using
    End Sub

    ''' <summary>
    ''' Only the first setChn is an output, on channel 2, and it sends "out 0". The test expects
    ''' setGenerate to send 4.25 as given, with no scaling. Once channel 1 is set as an input,
    ''' setGenerate(1, 1, 3) still returns True, but no "out 3" may appear.
    ''' </summary>
    <Fact>
    Public Sub setGenerateSendsTheValueOnlyAfterAnOutputWasSet()
        Dim driver As EiDriver = New clsDriver

        Using cal As New CalibratorPort(5)
            driver.setCom(5, "9600")
            driver.setChn(1, 2, 20, 0, 1, 2, 0, 0, 0, 0, 0, 0, 1)
            InItalian(Sub() Assert.True(driver.setGenerate(1, 2, 4.25)))
            driver.setChn(1, 1, 12, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)
            Assert.True(driver.setGenerate(1, 1, 3))

            Assert.Equal("0", driver.getDirection(1))
            Assert.Equal(New String() {"out 0", "out 4.25"}, _
                         Array.FindAll(cal.Received, Function(line) line.StartsWith("out ")))
        End Using
    End Sub

    ''' <summary>
    ''' The stub answers "status n" with what channel n was set to, or "off". Channel 2 was never
    ''' set, and channels 0 and 7 are expected to get channel 1's answer.
    ''' </summary>
    <Fact>
    Public Sub getStatusAsksTheChannelAndChannel1ForAnyOutsideOneToFive()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5)
            driver.setCom(5, "9600")
            ' The stub stores "input" followed by the words after the channel number of the set
            ' command, which is the status expected below.
            driver.setChn(1, 1, 60, 0, 0, 2, 1, 0, 0, 0, 0, 0, 0)

            Assert.Equal("off", driver.getStatus(2))
            Assert.Equal("input TcK i", driver.getStatus(1))
            Assert.Equal("input TcK i", driver.getStatus(0))
            Assert.Equal("input TcK i", driver.getStatus(7))
        End Using
    End Sub

    ''' <summary>
    ''' No CalibratorPort makes a COM9 link, so nothing answers there; setCom's result is not
    ''' checked.
    ''' </summary>
    <Fact>
    Public Sub setChnReturnsFalseWhenNoCalibratorAnswers()
        Dim driver As EiDriver = New clsDriver

        driver.setCom(9, "9600")
        Assert.False(driver.setChn(1, 1, 10, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0))
    End Sub

End Class
