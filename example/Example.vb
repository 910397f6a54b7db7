''' <summary>
''' The calibration program's part, and no more: it creates clsDriver as an EiDriver and, for each
''' line it reads, makes the call that the line names with the arguments that follow, and prints
''' what comes back.
''' </summary>
Module Example

    ''' <summary>
    ''' Reads commands from standard input until ReadLine returns Nothing at end of input; a blank
    ''' line falls through to Make, which skips it without printing.
    ''' </summary>
    Sub Main()
        Dim driver As EiDriver = New clsDriver
        Dim line As String = Console.ReadLine

        Do Until IsNothing(line)
            Try
                ' Repeated spaces give no empty words because of RemoveEmptyEntries; any
                ' exception, such as IndexOutOfRangeException from too few words or
                ' InvalidCastException from a word that does not convert, is printed as its type
                ' name and message, and the loop goes on to the next line.
                Make(driver, line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                Console.WriteLine(ex.GetType.Name & ": " & ex.Message)
            End Try
            line = Console.ReadLine
        Loop
    End Sub

    ''' <summary>
    ''' w(0) names the call and the rest are its arguments, passed as strings; VB converts them
    ''' implicitly to the Byte and Double parameters, so "abc" where a Byte is wanted throws to
    ''' Main's handler.
    ''' </summary>
    Private Sub Make(ByVal driver As EiDriver, ByVal w() As String)
        Dim minchn, maxchn As Byte
        Dim measure(), errornum() As Double

        If w.Length = 0 Then Exit Sub

        Select Case w(0)
            Case "AppPathDebug"
                driver.AppPathDebug = w(1)
            Case "setCom"
                ' A fourth word chooses the three-argument overload; CBool accepts "True" or
                ' "False" as well as numbers.
                If w.Length > 3 Then
                    Console.WriteLine(driver.setCom(w(1), w(2), CBool(w(3))))
                Else
                    Console.WriteLine(driver.setCom(w(1), w(2)))
                End If
            Case "IsDriver"
                Console.WriteLine(driver.IsDriver)
            Case "getSN"
                Console.WriteLine(driver.getSN(w(1)))
            Case "getVersion"
                Console.WriteLine(driver.getVersion)
            Case "getMinMaxCH"
                driver.getMinMaxCH(minchn, maxchn)
                Console.WriteLine(minchn & " " & maxchn)
            Case "IsMultiplexer"
                Console.WriteLine(driver.IsMultiplexer)
            Case "getChangeSN"
                Console.WriteLine(driver.getChangeSN)
            Case "changeSN"
                Console.WriteLine(driver.changeSN(w(1)))
            Case "setChn"
                ' setChn takes thirteen arguments, so its line needs fourteen words.
                Console.WriteLine(driver.setChn(w(1), w(2), w(3), w(4), w(5), w(6), w(7), w(8), w(9), _
                                                w(10), w(11), w(12), w(13)))
            Case "getDirection"
                Console.WriteLine(driver.getDirection(w(1)))
            Case "getEu"
                Console.WriteLine(driver.getEu(w(1)))
            Case "getScaleInfo"
                Console.WriteLine(driver.getScaleInfo(w(1)))
            Case "getStatus"
                Console.WriteLine(driver.getStatus(w(1)))
            Case "setGenerate"
                Console.WriteLine(driver.setGenerate(w(1), w(2), w(3)))
            Case "getMeasure"
                ' measure and errornum come back ByRef, and only their first elements are printed.
                Console.WriteLine(driver.getMeasure(w(1), w(2), w(3), measure, errornum))
                Console.WriteLine(measure(0))
                Console.WriteLine(errornum(0))
            Case "Format"
                Console.WriteLine(driver.Format(w(1)))
            Case "Terminate"
                driver.Terminate()
            ' An unknown name prints a message and throws nothing.
            Case Else
                Console.WriteLine("unknown call: " & w(0))
        End Select
    End Sub

End Module
