''' <summary>
''' Measuring through clsDriver as the calibration program calls it, the stand-in calibrator answering
''' "in &lt;port&gt;" with the values each test gives it.
''' </summary>
Public Class MeasureTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so these fields start as Nothing in every
    ''' test and are filled ByRef by getMeasure.
    ''' </summary>
    Private measure(), errornum() As Double

    ''' <summary>
    ''' The stub always replies 0.15. Expected readings: scales 10, 11 and 20 give 150, scales 12,
    ''' 30 and 60 give 0.15, and scale 31 gives 0.00015.
    ''' </summary>
    <Fact>
    Public Sub getMeasureGivesTheReadingInTheScalesOwnUnits()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5, "1=0.15")
            driver.setCom(5, "9600")
            ' scale, then the reading it gives for a reply of 0.15
            For Each expected As Double() In New Double()() { _
                    New Double() {10, 150}, New Double() {11, 150}, New Double() {12, 0.15}, New Double() {20, 150}, _
                    New Double() {30, 0.15}, New Double() {31, 0.00015}, New Double() {60, 0.15}}
                driver.setChn(1, 1, expected(0), 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)
                Assert.True(driver.getMeasure(1, 1, 0, measure, errornum))
                ' A precision of 9 compares after rounding to nine decimals, so a floating-point
                ' result of a scaling such as 0.00015 still matches.
                Assert.Equal(expected(1), measure(0), 9)
                Assert.Equal(0, errornum(0))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Expected reads are "in 2" for an input on channel 2, "out ?" for the output set on channel
    ''' 2, "in p2" for scale 53 (the same row gave "set inputp 2" in ChannelTests), and "in 1" for
    ''' scale 12 on channel 1. The "out 3" sent by the output's setChn is filtered out, since only
    ''' "out ?" is matched.
    ''' </summary>
    <Fact>
    Public Sub getMeasureReadsTheChannelTheOutputOnChannel2OrThePressurePort()
        Dim driver As EiDriver = New clsDriver

        Using cal As New CalibratorPort(5)
            driver.setCom(5, "9600")
            driver.setChn(1, 2, 12, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)
            driver.getMeasure(1, 2, 0, measure, errornum)
            driver.setChn(1, 2, 12, 3, 1, 2, 0, 0, 0, 0, 0, 0, 0)
            driver.getMeasure(1, 2, 1, measure, errornum)
            driver.setChn(1, 1, 53, 0, 0, 2, 1, 0, 0, 0, 0, 0, 0)
            driver.getMeasure(1, 1, 0, measure, errornum)
            driver.setChn(1, 1, 12, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)
            driver.getMeasure(1, 1, 0, measure, errornum)

            Assert.Equal(New String() {"in 2", "out ?", "in p2", "in 1"}, _
                         Array.FindAll(cal.Received, Function(line) line.StartsWith("in ") Or line = "out ?"))
        End Using
    End Sub

    <Fact>
    Public Sub getMeasureReadsTheCalibratorsDotUnderACommaCulture()
        Dim driver As EiDriver = New clsDriver

        Using New CalibratorPort(5, "1=0.15")
            driver.setCom(5, "9600")
            driver.setChn(1, 1, 12, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)
            ' The stub writes "0.15" with a dot, and under it-IT that must still read as 0.15.
            InItalian(Sub() driver.getMeasure(1, 1, 0, measure, errornum))

            Assert.Equal(0.15, measure(0))
        End Using
    End Sub

    <Fact>
    Public Sub getMeasureReportsEachFailureInErrornum()
        Dim driver As EiDriver = New clsDriver

        ' No setCom has been made yet, so no port is known and the call is expected to fail.
        Assert.False(driver.getMeasure(1, 1, 0, measure, errornum))
        Using New CalibratorPort(5, "1=abc")
            driver.setCom(5, "9600")
            driver.setChn(1, 1, 12, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0)

            Assert.True(driver.getMeasure(1, 1, 0, measure, errornum))
            ' xUnit compares with Double.Equals, which treats NaN as equal to NaN.
            Assert.Equal(Double.NaN, measure(0))
            Assert.Equal(5, errornum(0))
            ' Channel 2 was never set up, and the stub has no value for port 2.
            driver.getMeasure(1, 2, 0, measure, errornum)
            Assert.Equal(16, errornum(0))
            ' There is no COM9 link, so the port cannot be opened for this read.
            driver.setCom(9, "9600")
            driver.getMeasure(1, 1, 0, measure, errornum)
            Assert.Equal(15, errornum(0))
        End Using
    End Sub

End Class
