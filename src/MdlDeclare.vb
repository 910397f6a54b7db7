' Holds program-wide declarations: enumerations for instrument settings and error states, the
' serial port number and baud rate that MCAL_PROT.OpenSerial reads, and the debug path that
' switches logging on. Write_File appends one line per call to a text log, and MCAL_PROT uses it
' for each command outcome. GetDecSeparator asks Windows for the current user's decimal separator
' through the kernel32 locale functions.
Imports System.IO
Module MdlDeclare

    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds through the Win32 Sleep
    ''' function.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Value 5 is not defined, so an integer 5 cast to scaleEnum gives an unnamed value.
    ''' </summary>
    Public Enum scaleEnum
        scaleenum_v = 1
        scaleenum_ma = 2
        scaleenum_ohm = 3
        scaleenum_freq = 4
        scaleenum_tc = 6
        scaleenum_rtd = 7
    End Enum

    Public Enum directionenum
        directionenum_input = 0
        directionenum_output = 1
        directionenum_inout = 2
    End Enum

    Public Enum wiretypeenum    'only in MTC scale
        wiretypeenum_4w = 0
        wiretypeenum_3w = 1
        wiretypeenum_2w = 2
    End Enum

    Public Enum sensloopenum
        sensloopenum_internal = 0
        sensloopenum_external = 1
    End Enum

    'these data are only for MTC scale
    Public Enum tcrtdengenum    'only in MTC scale
        tcrtdengenum_c = 0
        tcrtdengenum_f = 1
        tcrtdengenum_k = 2
    End Enum
    Public Enum itstypeenum
        itstypeenum_68 = 0
        itstypeenum_90 = 1
    End Enum
    Public Enum tctypeenum
        tctypeenum_J = 0
        tctypeenum_K = 1
        tctypeenum_T = 2
        tctypeenum_F = 3
        tctypeenum_R = 4
        tctypeenum_S = 5
        tctypeenum_B = 6
        tctypeenum_U = 7
        tctypeenum_L = 8
        tctypeenum_N = 9
        tctypeenum_E = 10
        tctypeenum_C = 11
        tctypeenum_G = 12
        tctypeenum_D = 13
    End Enum
    Public Enum errormodeenum
        errormodeenum_reading = 0
        errormodeenum_scale = 1
    End Enum
    Public Enum rjtypeenum
        rjtypeenum_int = 0
        rjtypeenum_ext = 1
        rjtypeenum_rem = 2
    End Enum
    Public Enum rtdtypeenum
        rtdtypeenum_PT100 = 0
        rtdtypeenum_PTOIML = 1
        rtdtypeenum_PTUSLAB = 2
        rtdtypeenum_PTUS = 3
        rtdtypeenum_PTSAMA = 4
        rtdtypeenum_PTJIS = 5
        rtdtypeenum_PT200 = 6
        rtdtypeenum_PT500 = 7
        rtdtypeenum_PT1000 = 8
        rtdtypeenum_PT1KOIML = 9
        rtdtypeenum_NI100 = 10
        rtdtypeenum_NI120 = 11
        rtdtypeenum_CU10 = 12
        rtdtypeenum_CU100 = 13
        rtdtypeenum_Pt46spec = 14
        rtdtypeenum_Pt50 = 15
        rtdtypeenum_Pt53spec = 16
    End Enum
    '  End MTC scale only
    Public Enum errorsignenum
        errorsignenum_direct = 0
        errorsignenum_reverse = 1
    End Enum
    Public Enum certificatestatusEnum
        certificatestatusEnum_aborted = -1
        certificatestatusEnum_none = 0
        certificatestatusEnum_ok = 1
    End Enum
    Public Enum stabilitysrcenum
        stabilitysrcenum_none = 0
        stabilitysrcenum_stepval = 1
        stabilitysrcenum_generator = 2
        stabilitysrcenum_reference = 3
        stabilitysrcenum_tag = 4
        stabilitysrcenum_timed = 5
    End Enum
    Public Enum errorstatusenum
        errorstatusenum_none = 0
        errorstatusenum_overrange = 1
        errorstatusenum_underrange = 2
        errorstatusenum_highrj = 3
        errorstatusenum_lowrj = 4
        errorstatusenum_calc = 5
        errorstatusenum_notready = 6
        errorstatusenum_overflow = 7
        errorstatusenum_underflow = 8
        errorstatusenum_overvoltage = 9
        errorstatusenum_overcurrent = 10
        errorstatusenum_zero = 11
        errorstatusenum_freq = 12
        errorstatusenum_psfail = 13
        errorstatusenum_notavail = 14
        errorstatusenum_comm = 15
        errorstatusenum_nomodule = 16
        errorstatusenum_noactive = 17
        errorstatusenum_hightemp = 18
        errorstatusenum_lowtemp = 19
        errorstatusenum_phfail = 20
        errorstatusenum_plprot = 21
        errorstatusenum_others = 22
    End Enum
    Public Enum entitytypeenum
        entitytypeenum_generator = 1
        entitytypeenum_reference = 2
        entitytypeenum_tag = 3
    End Enum
    Public pClose As Boolean
    Public OkReceived As Boolean
    Public pAppPathDebug As String
    '-----------------------------------------------------
    'Variables used in Serial
    Public pPort As Byte
    Public pBaudRate As String
    '-----------------------------------------------------

    Private Const LOCALE_SLIST As Short = &HC                 '  list item separator
    Private Const LOCALE_SDECIMAL As Short = &HE              '  decimal separator
    Private Const LOCALE_STHOUSAND As Short = &HF             '  thousand separator

    Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer
    Private Declare Function GetUserDefaultLCID Lib "kernel32" () As Integer

    ''' <summary>
    ''' Appends sCommand as one line to DebugMC20.txt in the folder pAppPathDebug, creating the file
    ''' if needed. An empty or Nothing path skips logging, since VB compares Nothing equal to "".
    ''' Opening and closing the file on every call puts each line on disk before the next serial
    ''' step, at the cost of one file open per message.
    ''' </summary>
    Function Write_File(ByRef sCommand As String) As String
        Dim objStreamWriter As System.IO.StreamWriter

        If pAppPathDebug <> "" Then
            objStreamWriter = New StreamWriter(pAppPathDebug & "\DebugMC20.txt", True)
            objStreamWriter.WriteLine(sCommand)
            objStreamWriter.Flush()

            objStreamWriter.Close()
        End If
    End Function

    Public Function GetDecSeparator() As String
        'returns the decimal separator

        Dim BufLen As Integer

        Dim LCData As String

        ' The buffer goes to the API as a fixed-length ANSI string that it fills in place.
        LCData = New String(vbNullChar, 2048)
        BufLen = GetLocaleInfo(GetUserDefaultLCID, LOCALE_SDECIMAL, LCData, Len(LCData) - 1)

        ' The API writes the separator at the start of the buffer, so its first character is
        ' returned, e.g. "," for a locale using a decimal comma. BufLen is not checked; if the
        ' call writes nothing, the result is the null character the buffer was filled with.
        GetDecSeparator = LCData.Substring(0, 1)
    End Function

End Module
