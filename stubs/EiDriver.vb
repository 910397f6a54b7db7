' Stand-in for the calibration program's driver interface, which is not to be had here: the
' members that clsDriver implements, in the forms its Implements clauses name.
Public Interface EiDriver
    ReadOnly Property getDirection(ByVal muxchn As Byte) As String
    ReadOnly Property getEu(ByVal muxchn As Byte) As String
    ReadOnly Property getScaleInfo(ByVal muxchn As Byte) As String
    ReadOnly Property IsMultiplexer() As Boolean
    Property AppPathDebug() As String
    ReadOnly Property getChangeSN() As Boolean
    ReadOnly Property getVersion() As String
    Sub getMinMaxCH(ByRef minchn As Byte, ByRef maxchn As Byte)
    Function setCom(ByVal serialport As Byte, ByVal baudrate As String) As Boolean
    Function setCom(ByVal serialport As Byte, ByVal baudrate As String, ByVal PortOpen As Boolean) As Object
    Function setChn(ByVal idchn As Byte, ByVal muxchn As Byte, ByVal scale As Byte, _
                    ByVal stepvalue As Double, ByVal direction As Byte, _
                    ByVal decimals As Byte, ByVal tctype As Byte, ByVal rtdtype As Byte, _
                    ByVal rj As Byte, ByVal its As Byte, ByVal tcrtdeng As Byte, _
                    ByVal ohmwire As Byte, ByVal sensloop As Byte) As Boolean
    Function setGenerate(ByVal idchn As Byte, ByVal muxchn As Byte, ByVal value As Double) As Boolean
    Function getMeasure(ByVal idchn As Byte, ByVal muxchn As Byte, ByVal direction As Byte, _
                        ByRef measure() As Double, ByRef errornum() As Double) As Boolean
    ReadOnly Property getSN(ByVal idchn As Byte) As String
    Function changeSN(ByVal ser As String) As Boolean
    ReadOnly Property getStatus(ByVal muxchn As Byte) As String
    ReadOnly Property IsDriver() As String
    Function Format(ByVal sPassWord As String) As Boolean
    Sub Terminate()
End Interface
