''' <summary>
''' The serial port of MCAL_PROT: "COM" & ComPort, 8 data bits, no parity, one stop bit. Baudrate,
''' DTR and RTS take effect when the port is opened.
''' </summary>
Friend Class ClsCom20
    Private mPort As IO.Ports.SerialPort

    Public Baudrate As String
    Public ComPort As Byte
    ''' <summary>
    ''' Milliseconds that Tx waits for the whole reply, and that a write may take.
    ''' </summary>
    Public Timeout As Integer = 2000
    Public DTR As Boolean
    Public RTS As Boolean

    ''' <summary>
    ''' Returns False when the port cannot be opened.
    ''' </summary>
    Public Function OpenCom() As Boolean
        Try
            mPort = New IO.Ports.SerialPort("COM" & ComPort, CInt(Baudrate), IO.Ports.Parity.None, 8, _
                                            IO.Ports.StopBits.One)
            mPort.DtrEnable = DTR
            mPort.RtsEnable = RTS
            mPort.WriteTimeout = Timeout
            mPort.Open()
            Return True

        Catch ex As Exception
            Write_File("OpenCom COM" & ComPort & " Ex.message:" & ex.Message)
            mPort = Nothing
            Return False

        End Try
    End Function

    Public Sub CloseCom()
        If IsNothing(mPort) Then Exit Sub

        Try
            mPort.Close()
        Catch ex As Exception
            Write_File("CloseCom Ex.message:" & ex.Message)
        End Try

        mPort = Nothing
    End Sub

    ''' <summary>
    ''' Sends data and reads the reply up to and including its LF. Returns "OK" with the reply in
    ''' Response, or "CLOSED", "TIMEOUT" or "ERROR" with Response set to Nothing; it never throws.
    ''' </summary>
    Public Function Tx(ByVal data() As Byte, ByRef Response() As Byte) As String
        Dim reply As New List(Of Byte)
        Dim watch As Stopwatch = Stopwatch.StartNew
        Dim remaining As Integer

        Response = Nothing
        If IsNothing(mPort) OrElse Not mPort.IsOpen Then Return "CLOSED"

        Try
            mPort.DiscardInBuffer()
            mPort.Write(data, 0, data.Length)

            ' Each read waits only for what is left of Timeout.
            Do
                remaining = Timeout - CInt(watch.ElapsedMilliseconds)
                If remaining <= 0 Then Return "TIMEOUT"
                mPort.ReadTimeout = remaining
                reply.Add(CByte(mPort.ReadByte()))
            Loop Until reply(reply.Count - 1) = 10

            Response = reply.ToArray
            Return "OK"

        Catch ex As TimeoutException
            Return "TIMEOUT"

        Catch ex As Exception
            Write_File("Tx Ex.message:" & ex.Message)
            Return "ERROR"

        End Try
    End Function

End Class
