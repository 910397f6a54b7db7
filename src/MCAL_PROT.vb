''' <summary>
''' Wraps one ClsCom20 serial link for sending text commands. OpenSerial sets the port from the
''' module-wide pPort and pBaudRate and opens it. EseguiInstruzione then converts a command to bytes
''' ending in a carriage return and sends it up to three times until the link answers "OK". It
''' returns the outcome as a Boolean, the ByRef reply text and a CH_ code in errcode, and logs
''' activity through Write_File.
''' </summary>
Friend Class MCAL_PROT
    Dim Comm As New ClsCom20

    ' messages to VMP ( Master is Cal )
    Const SER_TIMEOUT As Short = 3
    Const SER_TIMEOUTOTH As Short = 5
    Const MAX_RETRY As Short = 2
    ''' <summary>
    ''' Negative values are result codes for errcode; non-negative ones match ASCII control codes
    ''' such as STX 2, ACK 6 and NAK 21.
    ''' </summary>
    Const CH_TIMEOUTRX As Short = -4
    Const CH_CHECKSUM As Short = -3
    Const CH_OKSINGLE As Short = -2
    Const CH_OKRESP As Short = -1
    Const CH_NULL As Short = 0
    Const CH_STX As Short = 2
    Const CH_FAIL As Short = 5
    Const CH_ACK As Short = 6
    Const CH_BELL As Short = 7
    Const CH_NAK As Short = 21
    Const CH_SYN As Short = 22
    Const CH_ESC As Short = 27


    Public Function OpenSerial(Optional ByVal iTimeOut As Integer = 2000) As Boolean
        Dim res As Boolean
        Comm.Baudrate = pBaudRate
        Comm.ComPort = pPort
        Comm.Timeout = iTimeOut
        Comm.DTR = True
        Comm.RTS = True

        ' Closing first lets a repeat call reopen the port with the new settings.
        Comm.CloseCom()

        res = Comm.OpenCom()
        System.Threading.Thread.Sleep(100) '50 200906
        Return res
    End Function

    Public Sub CloseSerial()
        Comm.CloseCom()
    End Sub

    Public Function changeRTSEnable() As Boolean
        Dim res As Boolean
        Dim sDebug As String

        ' RTS is flipped only while the port is closed; the result is whether the reopen
        ' succeeded.
        Comm.CloseCom()

        If Comm.RTS = False Then
            Comm.RTS = True
            sDebug = "changeRTSEnable : True"
            Write_File(sDebug)
        Else
            Comm.RTS = False
            sDebug = "changeRTSEnable : False"
            Write_File(sDebug)
        End If
        res = Comm.OpenCom()

        System.Threading.Thread.Sleep(100) ' 50 200906

        Return res
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure 	:	EseguiInstruzione
    ' Description 	:	Esegue l'effettiva trasmissione
    '					sulla seriale del comando inviato.
    '---------------------------------------------------------------------------------------
    Public Function EseguiInstruzione(ByVal comando As String, ByRef sResponse As String, ByRef errcode As Integer) As Boolean
        Dim ris As Boolean
        Dim i As Integer, j As Short, nretry As Byte
        Dim inviaDati() As Byte
        Dim Response() As Byte
        Dim strTX As String
        Dim strReply As String
        Dim sInstruzioneLog As String

        sInstruzioneLog = "Tx<" & comando & ">;"

        comando = comando & Chr(13)

        ' One byte per character via Asc: "ABC" becomes 65, 66, 67, 13.
        ReDim inviaDati(Len(comando) - 1)
        For i = 0 To Len(comando) - 1
            inviaDati(i) = Asc(Mid(comando, i + 1, 1))
        Next i


        Do Until nretry = 3
            strTX = Comm.Tx(inviaDati, Response)

            If Not IsNothing(Response) Then
                strReply = ""
                ' Drops the last two bytes, so a reply of two bytes or fewer gives an empty
                ' string; a Nothing reply leaves sResponse holding its earlier value.
                For j = 0 To Response.Length - 3
                    strReply = strReply & Chr(Response(j))
                    Debug.Write(Chr(Response(j)))
                Next
                sResponse = strReply
            End If

            Select Case strTX
                Case "OK"
                    errcode = CH_OKRESP

                    Dim sDebug As String
                    sDebug = "strtx:" & comando & "sResponse:" & sResponse
                    Write_File(sDebug)

                    ris = True
                    Exit Do
                Case Else

            End Select

            '-------------- gestione del time out e dell'errch ------------

            errcode = CH_TIMEOUTRX

            ' After three tries without "OK", the function logs them and returns False with errcode
            ' set to CH_TIMEOUTRX.
            nretry = nretry + 1
            ' Each failed attempt appends its reply and count, so the final log entry covers all
            ' three attempts.
            sInstruzioneLog = sInstruzioneLog & "Rx<" & sResponse & ">;" & "volte=" & CStr(nretry)

            If nretry = 3 Then
                Dim sDebug As String
                sDebug = "ReadFalse:" & sInstruzioneLog
                Write_File(sDebug)
                ris = False
                Exit Do
            End If
        Loop

        EseguiInstruzione = ris
    End Function


End Class
