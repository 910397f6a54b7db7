' Drives a two-channel instrument over a serial line by sending text commands through the shared
' MCAL_PROT object and turning the replies into values for the EiDriver interface. setChn has to
' run before getMeasure. It fills sFondo, the range family and sub-range digits that getMeasure
' uses to rescale readings, and it records the direction and pressure port that getMeasure and
' setGenerate follow. Each member that sends commands opens the port, does its exchanges and
' closes the port again, unless setCom was called with PortOpen True, which keeps one connection
' open for the object's lifetime. Numbers go out with a dot decimal separator and come back
' converted to the local separator.
Imports System.Windows.Forms

Public Class clsDriver
    Implements EiDriver

    Private actualdecimals As Byte
    Private actualeu As String
    ''' <summary>
    ''' 0 for input, 1 for output, taken from the last setChn; setGenerate sends only when it is 1,
    ''' and getDirection returns it as the text "0" or "1".
    ''' </summary>
    Private actualdirection As Byte
    Private actualoutput
    ''' <summary>
    ''' Cleared by every setChn; after a pressure scale it holds the port name that getMeasure reads
    ''' with "in &lt;port&gt;", such as p2 or ph.
    ''' </summary>
    Private sPressureChn As String
    ''' <summary>
    ''' Fourth space-separated word of the last range command, such as 200mV from "set input 1
    ''' 200mV", or "Pressure" for pressure scales.
    ''' </summary>
    Private scaleinfo As String
    Private mSerialPort As Byte
    Private mBaudRate As String
    Private PMuxChn As Int16
    Private pstepvalue As Double
    ''' <summary>
    ''' Two one-character strings cut from the scale code: index 0 is the range family (1 voltage
    ''' through 9 mmHg), index 1 the sub-range.
    ''' </summary>
    Private sFondo() As String
    ''' <summary>
    ''' Single protocol object shared by all members, so one serial connection serves every call.
    ''' </summary>
    Private PROT As New MCAL_PROT
    ''' <summary>
    ''' Set True only by setCom with PortOpen True; while True no member opens or closes the port,
    ''' and nothing in this class sets it back to False.
    ''' </summary>
    Private ComPortForEverOpen As Boolean = False

    ''' <summary>
    ''' muxchn is ignored, so both channels report the direction of the last setChn.
    ''' </summary>
    Public ReadOnly Property getDirection(ByVal muxchn As Byte) As String Implements EiDriver.getDirection
        Get
            Return actualdirection
        End Get
    End Property

    Public ReadOnly Property getEu(ByVal muxchn As Byte) As String Implements EiDriver.getEu
        Get
            Return actualeu
        End Get
    End Property

    ''' <summary>
    ''' muxchn is ignored here as well; the value comes from the last setChn.
    ''' </summary>
    Public ReadOnly Property getScaleInfo(ByVal muxchn As Byte) As String Implements EiDriver.getScaleInfo
        Get
            Return scaleinfo
        End Get
    End Property

    Public ReadOnly Property IsMultiplexer() As Boolean Implements EiDriver.IsMultiplexer
        Get
            Return True
        End Get
    End Property

    Public Property AppPathDebug() As String Implements EiDriver.AppPathDebug
        Set(ByVal Value As String)
            pAppPathDebug = Value
            ' Each assignment of the path also calls Write_File with today's long date.
            Write_File(Today.ToLongDateString)
        End Set
        Get
            Return pAppPathDebug

        End Get
    End Property

    Public ReadOnly Property getChangeSN() As Boolean Implements EiDriver.getChangeSN
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property getVersion() As String Implements EiDriver.getVersion
        Get
            ' Reading this property does serial I/O through getSN; if that fails, only the dll
            ' version line remains.
            Return getSN(0) & vbNewLine & "Dll version :" & Application.ProductVersion
        End Get
    End Property

    Public Sub getMinMaxCH(ByRef minchn As Byte, ByRef maxchn As Byte) Implements EiDriver.getMinMaxCH
        ' Channel range is fixed at 1 to 2.
        minchn = 1
        maxchn = 2
    End Sub

    Public Function setCom(ByVal serialport As Byte, ByVal baudrate As String) As Boolean Implements EiDriver.setCom
        ' Passes False, so this overload never opens the port, and it returns True whatever the
        ' other overload returns.
        setCom(serialport, baudrate, False)
        Return True
    End Function

    Public Function setCom(ByVal serialport As Byte, ByVal baudrate As String, _
                           ByVal PortOpen As Boolean) As Object Implements EiDriver.setCom

        ' CLng throws for a non-numeric baud rate before anything is stored; the converted number
        ' itself is not used.
        Dim dummy As Long = CLng(baudrate)

        pBaudRate = baudrate
        pPort = serialport

        ' With PortOpen True the port opens once now and the OpenSerial result is returned; with
        ' False nothing is opened, and a flag set by an earlier call stays True.
        If PortOpen Then
            ComPortForEverOpen = True
            Return PROT.OpenSerial(2000)
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds one range command from the scale code and type parameters and sends it. For pressure
    ''' it then selects the pressure port, for TC and RTD it sets the temperature unit, and for
    ''' output it sends the step value. A failed exchange jumps to Errore; an exception is logged
    ''' and falls through to Errore too, so both close the port (unless kept open) and return False.
    ''' </summary>
    Public Function setChn(ByVal idchn As Byte, ByVal muxchn As Byte, ByVal scale As Byte, _
                            ByVal stepvalue As Double, ByVal direction As Byte, _
                            ByVal decimals As Byte, ByVal tctype As Byte, ByVal rtdtype As Byte, _
                            ByVal rj As Byte, ByVal its As Byte, ByVal tcrtdeng As Byte, _
                            ByVal ohmwire As Byte, ByVal sensloop As Byte) As Boolean Implements EiDriver.setChn

        Dim instruzione As String
        Dim msgRicevuto As String
        Dim msgInviare As String
        Dim ver As String
        Dim dummy As String
        Dim myErrorNumber As Int16

        Try
            scaleinfo = ""
            sPressureChn = ""
            ' Keeps stepvalue as passed, before the range scaling below changes the parameter.
            pstepvalue = stepvalue

            ' Terminate sets pClose to True; each setChn clears it again.
            pClose = False
            If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

            ' The version reply is read once here and reused below to choose how pressure ports
            ' are named.
            PROT.EseguiInstruzione("ver", ver, dummy)

            ' An empty reply triggers changeRTSEnable; ver is not read again, so it stays empty
            ' for the check below.
            If ver = "" Then PROT.changeRTSEnable()

            ' Only 0 and 1 update actualdirection; any other value leaves the previous direction
            ' in place.
            Select Case direction   '0 = input, 1 = output
                Case 0
                    instruzione = "set input " & muxchn & " "
                    actualdirection = direction
                Case 1
                    instruzione = "set output " & muxchn & " "
                    actualdirection = direction
            End Select

            PMuxChn = muxchn

            ReDim sFondo(1)                           'sFondo(0) = Fondo 

            ' The scale code is two digits: the tens digit picks the family, the units digit the
            ' sub-range. For example, 31 gives "3" and "1", which is 5KOhm, while a one-digit code
            ' such as 5 puts the same digit in both.
            sFondo(0) = Left(scale, 1)                'sFondo(1) = Stile  

            sFondo(1) = Right(scale, 1)

            scale = (sFondo(0) & sFondo(1))

            ' Families 1 to 4 append a range to "set input|output <muxchn> ", families 6 and 7
            ' append a sensor type, and 5, 8 and 9 replace the whole command with "set
            ' PressureScale <n>".
            Select Case CInt(sFondo(0))

                '1 = voltage
                Case 1

                    Select Case sFondo(1)

                        Case "0"
                            instruzione = instruzione + "200mV"
                            ' On the 200mV and 2V ranges stepvalue arrives in mV and is sent in
                            ' volts, so 150 becomes 0.15; getMeasure multiplies readings back by
                            ' 1000.
                            stepvalue = stepvalue / 1000
                        Case "1"
                            instruzione = instruzione + "2V"
                            stepvalue = stepvalue / 1000
                        Case "2"
                            instruzione = instruzione + "20V"

                    End Select

                    '2 = mA
                Case 2

                    ' sensloop 0 picks the 50mA range and 1 the 20mA range.
                    Select Case sensloop

                        Case 0
                            instruzione = instruzione + "50mA"
                        Case 1
                            instruzione = instruzione + "20mA"

                    End Select

                    ' mA to A, so 12 becomes 0.012; getMeasure multiplies back by 1000.
                    stepvalue = stepvalue / 1000

                    '3 = Ohm
                Case 3

                    Select Case sFondo(1)

                        Case "0"

                            instruzione = instruzione + "500Ohm"
                        Case "1"
                            instruzione = instruzione + "5KOhm"
                            ' kOhm to Ohm on the 5KOhm range, so 2.5 becomes 2500; getMeasure
                            ' divides back.
                            stepvalue = stepvalue * 1000

                    End Select

                    ' Only ohmwire 1 selects 3-wire; 0 and 2 both send 4W.
                    Select Case ohmwire
                        Case 0
                            instruzione += " 4W"
                        Case 1
                            instruzione += " 3W"
                        Case 2
                            instruzione += " 4W"
                    End Select

                    '4 = Hz
                Case 4

                    Select Case sFondo(1)

                        Case "0"

                            instruzione = instruzione + "200Hz"
                        Case "1"

                            instruzione = instruzione + "2000Hz"
                        ' Any sub-range other than 0 or 1 gives 20000Hz.
                        Case Else
                            instruzione = instruzione + "20000Hz"

                    End Select

                    ' The waveform is added only for output: sensloop 1 gives sin, 2 gives tri,
                    ' and anything else gives sqr.
                    If direction = 1 Then

                        Select Case sensloop

                            Case 0
                                instruzione += " sqr"
                            Case 1
                                instruzione += " sin"
                            Case 2
                                instruzione += " tri"
                            Case Else
                                instruzione += " sqr"
                        End Select

                    End If

                    '5 = Pressure
                Case 5

                    sPressureChn = "p"

                    ' There is no space after the keyword, so each case adds " n", giving three
                    ' words such as "set PressureScale 3"; the Split test below relies on that
                    ' count.
                    instruzione = "set PressureScale"

                    Select Case sFondo(1)

                        Case "0"
                            instruzione += " 0"
                        Case "1"
                            instruzione += " 1"
                        Case "2"
                            instruzione += " 2"
                        Case "3"
                            instruzione += " 3"
                        Case "4"
                            instruzione += " 4"
                        Case "5"
                            instruzione += " 5"
                        Case "6"
                            instruzione += " 6"
                        Case "7"
                            instruzione += " 7"
                        Case "8"
                            instruzione += " 8"
                        Case "9"
                            instruzione += " 9"

                    End Select

                    '6 = TC
                Case 6

                    ' Appended right after the trailing space of the prefix, giving for example
                    ' "set input 1 TcK".
                    Select Case tctype
                        Case 0
                            instruzione += "TcJ"
                        Case 1
                            instruzione += "TcK"
                        Case 2
                            instruzione += "TcT"
                        Case 3
                            instruzione += "TcF"
                        Case 4
                            instruzione += "TcR"
                        Case 5
                            instruzione += "TcS"
                        Case 6
                            instruzione += "TcB"
                        Case 7
                            instruzione += "TcU"
                        Case 8
                            instruzione += "TcL"
                        Case 9
                            instruzione += "TcN"
                        Case 10
                            instruzione += "TcE"
                        Case 11
                            instruzione += "TcC"
                        Case 12
                            instruzione += "TcG"
                        Case 13
                            instruzione += "TcD"

                    End Select

                    ' The reference junction letter follows, so rj 1 gives "set input 1 TcK e".
                    Select Case rj
                        Case 0
                            instruzione += " i"
                        Case 1
                            instruzione += " e"
                        Case 2
                            instruzione += " r"
                    End Select

                    '7 = RTD
                Case 7


                    ' For example "set input 1 Rtd Pt100iec 4W"; the fourth word, and so
                    ' scaleinfo, is "Rtd" for every RTD type.
                    Select Case rtdtype

                        Case 0
                            instruzione += "Rtd Pt100iec"
                        Case 1
                            instruzione += "Rtd Pt100oiml"
                        Case 2
                            instruzione += "Rtd Pt100uslab"
                        Case 3
                            instruzione += "Rtd Pt100us"
                        Case 4
                            instruzione += "Rtd Pt100sama"
                        Case 5
                            instruzione += "Rtd Pt100jis"
                        Case 6
                            instruzione += "Rtd Pt200"
                        Case 7
                            instruzione += "Rtd Pt500"
                        Case 8
                            instruzione += "Rtd Pt1000iec"
                        Case 9
                            instruzione += "Rtd Pt1000oiml"
                        Case 10
                            instruzione += "Rtd PtNi100"
                        Case 11
                            instruzione += "Rtd PtNi120"
                        Case 12
                            instruzione += "Rtd PtCu10"
                        Case 13
                            instruzione += "Rtd PtCu100"
                        Case 14
                            instruzione += "Rtd Pt46spec"
                        Case 15
                            instruzione += "Rtd Pt50"
                        Case 16
                            instruzione += "Rtd Pt53spec"

                    End Select

                    Select Case ohmwire
                        Case 0
                            instruzione += " 4W"
                        Case 1
                            instruzione += " 3W"
                        Case 2
                            instruzione += " 4W"
                    End Select

                    '8 = mmH2O
                Case 8

                    sPressureChn = "p"

                    ' Here the prefix ends with a space, so sub-range 3 gives "set PressureScale
                    ' 13", and family 9 gives 20 to 22.
                    instruzione = "set PressureScale "

                    Select Case sFondo(1)

                        Case "0"

                            instruzione += "10"

                        Case "1"
                            instruzione += "11"

                        Case "2"
                            instruzione += "12"

                        Case "3"
                            instruzione += "13"

                        Case "4"

                            instruzione += "14"

                        Case "5"

                            instruzione += "15"

                        Case "6"

                            instruzione += "16"

                        Case "7"

                            instruzione += "17"

                        Case "8"

                            instruzione += "18"

                        Case "9"

                            instruzione += "19"

                    End Select

                    '9 = mmHg
                Case 9

                    sPressureChn = "p"

                    instruzione = "set PressureScale "

                    Select Case sFondo(1)

                        Case "0"

                            instruzione += "20"

                        Case "1"

                            instruzione += "21"

                        Case "2"

                            instruzione += "22"

                    End Select

            End Select

            If Not PROT.EseguiInstruzione(instruzione, msgRicevuto, dummy) Then GoTo Errore

            ' Four or more words means a range command whose fourth word becomes scaleinfo ("set
            ' input 1 TcK i" gives TcK); the three-word pressure command takes the Else branch.
            If instruzione.Split(" ").Length >= 4 Then

                scaleinfo = instruzione.Split(" ")(3)

            Else

                scaleinfo = "Pressure"

                ' tctype serves as the pressure port index here, so tctype 1 sends "set inputp 2".
                sPressureChn = "set inputp " & (tctype + 1)

                If Not PROT.EseguiInstruzione(sPressureChn, msgRicevuto, dummy) Then GoTo Errore

                ' The version is read as a digit, a separator and three digits: "7.010" gives 7
                ' and 10, so the port is named p2 for tctype 1, while older firmware uses ph, pe
                ' or pl. And evaluates both sides, and a reply shorter than five characters makes
                ' Substring throw into the Catch.
                If CInt(ver.Substring(0, 1)) >= 7 And CInt(ver.Substring(2, 3)) > 0 Then

                    sPressureChn = "p" & (tctype + 1)

                Else

                    Select Case tctype
                        Case 1
                            sPressureChn = "ph"
                        Case 2
                            sPressureChn = "pe"
                        Case Else
                            sPressureChn = "pl"
                    End Select
                End If

            End If

            ' Only TC (6) and RTD (7) send a temperature setting; for example, tcrtdeng 0 with its
            ' 1 sends "set TempScale  C T90".
            If CInt(sFondo(0)) = 6 Or CInt(sFondo(0)) = 7 Then
                Select Case tcrtdeng
                    Case 0
                        msgInviare = "set TempScale  C"
                    Case 1
                        msgInviare = "set TempScale  F"
                    Case 2
                        msgInviare = "set TempScale  K"
                End Select

                Select Case its
                    Case 0
                        msgInviare += " T68"
                    Case 1
                        msgInviare += " T90"
                End Select

                If Not PROT.EseguiInstruzione(msgInviare, msgRicevuto, dummy) Then GoTo Errore

            End If

            If direction = 1 Then

                Dim outmeasure As String = ""

                ' ToString follows the current culture; where it gives "0,15", the parts are
                ' joined again with a dot as "0.15" before sending.
                If stepvalue.ToString.Split(",").Length > 1 Then

                    outmeasure = stepvalue.ToString.Split(",")(0) & "." & stepvalue.ToString.Split(",")(1)

                Else

                    outmeasure = stepvalue.ToString

                End If

                instruzione = "out " & outmeasure

                If Not PROT.EseguiInstruzione(instruzione, msgRicevuto, dummy) Then GoTo Errore

            End If

            If Not ComPortForEverOpen Then PROT.CloseSerial()

            Return True

        Catch ex As Exception
            ' After logging, control leaves the Try and reaches Errore, so the port is closed and
            ' False is returned.
            Write_File("SetChn Ex.message:" & ex.Message & " MYErrorMessege:" & CStr(myErrorNumber))

        End Try

Errore:
        If Not ComPortForEverOpen Then PROT.CloseSerial()
        Return False

    End Function

    ''' <summary>
    ''' Sends "out &lt;value&gt;" only when the last setChn chose output; with input it returns True
    ''' without sending. The value goes out without the range scaling that setChn applies to
    ''' stepvalue.
    ''' </summary>
    Public Function setGenerate(ByVal idchn As Byte, ByVal muxchn As Byte, _
                                 ByVal value As Double) As Boolean _
                                                        Implements EiDriver.setGenerate

        Dim instruzione As String
        Dim outmeasure As String = ""
        Dim dummy As String


        If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

        If actualdirection = 1 Then

            ' Same comma-to-dot rewrite as in setChn, so "1,5" is sent as "1.5".
            If value.ToString.Split(",").Length > 1 Then

                outmeasure = value.ToString.Split(",")(0) & "." & value.ToString.Split(",")(1)

            Else

                outmeasure = value.ToString

            End If

            instruzione = "out " & outmeasure

            ' The reply overwrites outmeasure and is not used afterwards.
            If Not PROT.EseguiInstruzione(instruzione, outmeasure, dummy) Then
                If Not ComPortForEverOpen Then PROT.CloseSerial()
                Return False
            End If

        End If
        If Not ComPortForEverOpen Then PROT.CloseSerial()
        Return True

    End Function

    ''' <summary>
    ''' Reads one value into measure(0) and a code into errornum(0): 0 means ok, 5 a non-numeric
    ''' reply, 16 an empty reply, and 15 a failed exchange or an exception. It returns True whenever
    ''' no exception occurs, even with a non-zero code; only the exception path and a missing setChn
    ''' return False.
    ''' </summary>
    Public Function getMeasure(ByVal idchn As Byte, ByVal muxchn As Byte, ByVal direction As Byte, _
                                ByRef measure() As Double, ByRef errornum() As Double) As Boolean _
                                               Implements EiDriver.getMeasure

        ' Both output arrays are replaced with fresh one-element arrays.
        ReDim measure(0)
        ReDim errornum(0)
        Dim instruzione As String
        Dim risposta As String
        Dim dummy As String

        ' sFondo stays Nothing until setChn has run its ReDim.
        If IsNothing(sFondo) Then

            Write_File("Not set channel mCal20")
            Return False

        Else

            Debug.WriteLine("mcal20 ch: " & muxchn & " ; dir:" & direction)

            Try

                If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

                ' sPressureChn is set only by a pressure setChn, and the value always starts with
                ' "p". Every setChn clears it first, so after a pressure scale, and only then, the
                ' read goes to that port whatever muxchn is.
                If Left(sPressureChn, 1) = "p" Then

                    instruzione = "in " & sPressureChn

                ElseIf direction = 1 And muxchn = 2 Then
                    instruzione = "out ?"

                Else

                    instruzione = "in " & muxchn

                End If

                If PROT.EseguiInstruzione(instruzione, risposta, dummy) Then

                    If risposta <> "" Then

                        ' The instrument replies with a dot; under a comma locale "12.345" becomes
                        ' "12,345" so IsNumeric and CDbl accept it, and only the first two
                        ' dot-separated parts are kept.
                        If GetDecSeparator.Equals(",") Then

                            Dim ss() As String
                            ss = risposta.Split(".")

                            If ss.Length > 1 Then

                                risposta = ss(0) & "," & ss(1)

                            Else

                                risposta = ss(0)

                            End If

                        End If

                        If IsNumeric(risposta) Then

                            measure(0) = CDbl(risposta)
                            errornum(0) = 0

                        Else

                            measure(0) = Double.NaN
                            errornum(0) = 5

                        End If

                    Else

                        measure(0) = Double.NaN
                        errornum(0) = 16

                    End If

                Else

                    measure(0) = Double.NaN
                    errornum(0) = 15

                End If

                If Not ComPortForEverOpen Then PROT.CloseSerial()

                ' Undoes the setChn scaling, and the first matching case wins. The 200mV, 2V and
                ' mA ranges multiply by 1000, so 0.15 is shown as 150; Ohm sub-ranges above 0
                ' divide, so 2500 is shown as 2.5. NaN stays NaN, and pressure families are left
                ' unchanged.
                Select Case True
                    Case CInt(sFondo(0)) = 1 And CInt(sFondo(1)) < 2
                        measure(0) = measure(0) * 1000
                    Case CInt(sFondo(0)) = 2
                        measure(0) = measure(0) * 1000
                    Case CInt(sFondo(0)) = 3 And CInt(sFondo(1)) > 0
                        measure(0) = measure(0) / 1000
                End Select

                Return True

            Catch ex As Exception
                Write_File("Ex.message:" & ex.Message)
                measure(0) = Double.NaN
                errornum(0) = 15

            End Try

            ' Reached only from the Catch block.
            If Not ComPortForEverOpen Then PROT.CloseSerial()
            Return False

        End If

    End Function

    ''' <summary>
    ''' Needs two successful exchanges, "ver" then "id", to build the multi-line firmware, serial
    ''' number and dll text; otherwise it returns "". Each exit closes the port unless it is kept
    ''' open.
    ''' </summary>
    Public ReadOnly Property getSN(ByVal idchn As Byte) As String Implements EiDriver.getSN
        Get

            If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

            Dim dummy As String
            Dim ver As String
            If Not PROT.EseguiInstruzione("ver", ver, dummy) Then

                If Not ComPortForEverOpen Then PROT.CloseSerial()

                Return ""

            Else

                Dim serialnumber As String

                If PROT.EseguiInstruzione("id", serialnumber, dummy) Then

                    If Not ComPortForEverOpen Then PROT.CloseSerial()

                    Return vbNewLine & "Fw:" & ver & vbNewLine & "Serial Number:" & serialnumber & _
                            vbNewLine & "Dll file: 5.0.0.2" & vbNewLine

                End If

                If Not ComPortForEverOpen Then PROT.CloseSerial()

                Return ""

            End If

        End Get

    End Property

    Public Function changeSN(ByVal ser As String) As Boolean Implements EiDriver.changeSN

    End Function

    Public ReadOnly Property getStatus(ByVal muxchn As Byte) As String Implements EiDriver.getStatus
        Get

            If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

            ' muxchn is ByVal, so the clamp is local: 0 or anything above 5 asks for channel 1,
            ' and 7 sends "status 1".
            If muxchn = 0 Or muxchn > 5 Then muxchn = 1
            Dim dummy As String
            Dim myStat As String

            If Not PROT.EseguiInstruzione("status " & muxchn.ToString, myStat, dummy) Then

                If Not ComPortForEverOpen Then PROT.CloseSerial()

                Return ""

            End If

            If Not ComPortForEverOpen Then PROT.CloseSerial()

            Return myStat

        End Get

    End Property

    Public ReadOnly Property IsDriver() As String Implements EiDriver.IsDriver
        Get

            If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

            Dim dummy As String
            Dim risposta As String

            ' Sends an empty command; any successful exchange counts as the instrument being
            ' present, whatever the reply says.
            If PROT.EseguiInstruzione("", risposta, dummy) Then
                If Not ComPortForEverOpen Then PROT.CloseSerial()
                Return "microCal20"
            Else
                If Not ComPortForEverOpen Then PROT.CloseSerial()
                Return ""
            End If

        End Get

    End Property

    ''' <summary>
    ''' Sends "format &lt;password&gt;" only when the firmware version starts with a digit above 5;
    ''' the password is appended as given after one space.
    ''' </summary>
    Public Function Format(ByVal sPassWord As String) As Boolean Implements EiDriver.Format
        If Not ComPortForEverOpen Then PROT.OpenSerial(2000)

        Dim ver As String
        Dim errcode As String
        Dim risposta As String

        ' The errcode filled here is always replaced by one of the branches below before the final
        ' check.
        PROT.EseguiInstruzione("ver", ver, errcode)

        ' Same RTS switch as in setChn on an empty version reply; ver is not read again.
        If ver = "" Then PROT.changeRTSEnable()

        Dim boolNewFw As Boolean

        boolNewFw = False

        ' Left, unlike Substring, gives "" for no or an empty version reply, so Format goes on to
        ' close the port and return False.
        If IsNumeric(Left(ver, 1)) AndAlso CInt(Left(ver, 1)) > 5 Then

            boolNewFw = True

        End If

        If boolNewFw Then

            If Not PROT.EseguiInstruzione("format " & sPassWord, risposta, errcode) Then errcode = "-99"

        Else

            errcode = "-999"

        End If

        If Not ComPortForEverOpen Then PROT.CloseSerial()

        ' Success requires the format exchange to set its errcode to "-1" (CH_OKRESP). "-99" and
        ' "-999" make sure that a failed exchange, or a format that was never sent, returns False.
        If errcode = "-1" Then

            Return True

        Else

            Return False

        End If

    End Function

    Public Sub Terminate() Implements EiDriver.Terminate

        ' Only sets the flag, which setChn clears again; the serial port is not closed here.
        pClose = True

    End Sub

End Class
