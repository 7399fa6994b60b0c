''' <summary>
''' Declares the entry points of rclib.dll for serial port I/O, frame exchange, byte-to-number
''' conversion and date packing, plus private constants for parity, stop bits and baud rates.
''' OpenPort writes a port handle through its ByRef argument. SetupPort, the send/receive calls, the
''' RS232 line calls and ClosePort then take that handle by value. Data buffers cross as a ByRef
''' Byte with separate length arguments. Most calls report through an Integer result.
''' </summary>
Module declare6

    ''' <summary>
    ''' Parity codes run 0 to 4, and SetupPort's parity argument is a single Byte.
    ''' </summary>
    Private Const NOPARITY As Integer = 0
    Private Const ODDPARITY As Integer = 1
    Private Const EVENPARITY As Integer = 2
    Private Const MARKPARITY As Integer = 3
    Private Const SPACEPARITY As Integer = 4

    ''' <summary>
    ''' Stop-bit codes are selectors, not counts: 1 selects 1.5 stop bits and 2 selects two.
    ''' </summary>
    Private Const ONESTOPBIT As Integer = 0               '1 stop bit
    Private Const ONE5STOPBITS As Integer = 1          '1.5 stop bit
    Private Const TWOSTOPBITS As Integer = 2              '2 stop bit

    '  Constants for the Baudrate
    ' Valeur de data-rate entre le PC et le Module
    Private Const CBR_110 As Integer = 110
    ''' <summary>
    ''' Each value equals the rate in bits per second, so CBR_9600 is simply 9600 for SetupPort's
    ''' baude argument.
    ''' </summary>
    Private Const CBR_300 As Integer = 300
    Private Const CBR_600 As Integer = 600
    Private Const CBR_1200 As Integer = 1200
    Private Const CBR_2400 As Integer = 2400
    Private Const CBR_4800 As Integer = 4800
    Private Const CBR_9600 As Integer = 9600
    Private Const CBR_14400 As Integer = 14400
    Private Const CBR_19200 As Integer = 19200
    Private Const CBR_38400 As Integer = 38400
    Private Const CBR_56000 As Integer = 56000
    Private Const CBR_57600 As Integer = 57600
    Private Const CBR_115200 As Integer = 115200
    Private Const CBR_128000 As Integer = 128000
    Private Const CBR_256000 As Integer = 256000

    ' Valeur for the COM Flags
    Private Const COMERR_NONE As Integer = 1


    'Fonctions de la librairie Rclib
    Public Declare Function OpenPort Lib "rclib.dll" (ByRef handle As Long, ByVal nport As Integer, ByVal inbuf As Integer, ByVal outbuf As Integer) As Integer

    ''' <summary>
    ''' Takes the handle that OpenPort wrote back through its ByRef argument.
    ''' </summary>
    Public Declare Function ClosePort Lib "rclib.dll" (ByVal handle As Long) As Integer

    ''' <summary>
    ''' After the handle and baud rate, data bits, parity, stop bits and protocol each go as a
    ''' single Byte.
    ''' </summary>
    Public Declare Function SetupPort Lib "rclib.dll" (ByVal handle As Long, ByVal baude As Long, ByVal nBits As Byte, ByVal parity As Byte, ByVal StopBits As Byte, ByVal Protocol As Byte) As Integer

    ''' <summary>
    ''' lentxBuf gives the number of bytes to send and maxlenrxBuf the room offered for the reply.
    ''' lenrxBuf is ByRef so the native side can report back how many bytes arrived.
    ''' </summary>
    Public Declare Function SendReceive Lib "rclib.dll" (ByVal handle As Long, ByRef txBuf As Byte, ByVal lentxBuf As Long, ByRef rxBuf As Byte, ByRef lenrxBuf As Long, ByVal maxlenrxBuf As Long, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Same parameters as SendReceive, minus the Mode argument.
    ''' </summary>
    Public Declare Function SendReceiveCom Lib "rclib.dll" (ByVal handle As Long, ByRef txBuf As Byte, ByVal lentxBuf As Long, ByRef rxBuf As Byte, ByRef lenrxBuf As Long, ByVal maxlenrxBuf As Long) As Integer

    ''' <summary>
    ''' Takes a buffer and its capacity but no port handle.
    ''' </summary>
    Public Declare Function SetReceiveBuffer Lib "rclib.dll" (ByRef rxBuf As Byte, ByVal maxlenrxBuf As Long) As Integer

    ''' <summary>
    ''' SendFrame and SendFrameCom share one signature, and neither takes a receive buffer.
    ''' </summary>
    Public Declare Function SendFrame Lib "rclib.dll" (ByVal handle As Long, ByRef txBuf As Byte, ByVal lentxBuf As Long, ByVal Mode As Integer) As Integer

    Public Declare Function SendFrameCom Lib "rclib.dll" (ByVal handle As Long, ByRef txBuf As Byte, ByVal lentxBuf As Long, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Takes no arguments and no handle, so its Integer result is its only output.
    ''' </summary>
    Public Declare Function RxFrameOK Lib "rclib.dll" () As Integer

    ''' <summary>
    ''' Each get...IeeeINV declaration has a getBytes... partner taking the same two types in
    ''' swapped order, byte s and value f.
    ''' </summary>
    Public Declare Function getSingleIeeeINV Lib "rclib.dll" (ByRef s As Byte, ByRef f As Single) As Integer
    Public Declare Function getBytesSingleIeeeINV Lib "rclib.dll" (ByRef f As Single, ByRef s As Byte) As Integer
    Public Declare Function getLongDIeeeINV Lib "rclib.dll" (ByRef s As Byte, ByRef f As Double) As Integer
    Public Declare Function getBytesLongDIeeeINV Lib "rclib.dll" (ByRef f As Double, ByRef s As Byte) As Integer
    Public Declare Function getULongDIeeeINV Lib "rclib.dll" (ByRef s As Byte, ByRef f As Double) As Integer
    Public Declare Function getBytesULongDIeeeINV Lib "rclib.dll" (ByRef f As Double, ByRef s As Byte) As Integer
    Public Declare Function getShortIeeeINV Lib "rclib.dll" (ByRef s As Byte, ByRef f As Integer) As Integer
    Public Declare Function getBytesShortIeeeINV Lib "rclib.dll" (ByRef f As Integer, ByRef s As Byte) As Integer
    ''' <summary>
    ''' The unsigned short form carries its value in a Long, while the signed form uses an Integer.
    ''' </summary>
    Public Declare Function getUShortIeeeINV Lib "rclib.dll" (ByRef s As Byte, ByRef f As Long) As Integer
    Public Declare Function getBytesUShortIeeeINV Lib "rclib.dll" (ByRef f As Long, ByRef s As Byte) As Integer

    ''' <summary>
    ''' Year goes in as an Integer and the other date parts as Bytes, with the packed Double
    ''' returned through dtserial. DTSerial2DT reverses this with every part ByRef.
    ''' </summary>
    Public Declare Function DT2DTSerial Lib "rclib.dll" (ByVal day As Byte, ByVal month As Byte, ByVal year As Integer, ByVal hour As Byte, ByVal minute As Byte, ByVal second As Byte, ByRef dtserial As Double) As Integer
    Public Declare Function DTSerial2DT Lib "rclib.dll" (ByRef day As Byte, ByRef month As Byte, ByRef year As Integer, ByRef hour As Byte, ByRef minute As Byte, ByRef second As Byte, ByVal dtserial As Double) As Integer

    ''' <summary>
    ''' Returns a Single rather than the Integer status most calls give.
    ''' </summary>
    Public Declare Function getRcDLLVersion Lib "rclib.dll" () As Single

    ''' <summary>
    ''' Both routines are passed as plain Long numbers, and the result is a Long.
    ''' </summary>
    Public Declare Function SetReceiveSub Lib "rclib.dll" (ByVal VBReceiveFunction As Long, ByVal VBTimeOutFunction As Long) As Long

    Public Declare Function RclibMainProcess Lib "rclib.dll" () As Integer

    Public Declare Function SetTimeouts Lib "rclib.dll" (ByVal RespTimeOut As Integer, ByVal ByteTimeOut As Integer) As Integer

    Public Declare Function GetNrRxByte Lib "rclib.dll" () As Integer

    ''' <summary>
    ''' DTR and RTS each have separate on and off calls that take only the port handle.
    ''' </summary>
    Public Declare Function RS232_dtr_on Lib "rclib.dll" (ByVal handle As Long) As Integer

    Public Declare Function RS232_dtr_off Lib "rclib.dll" (ByVal handle As Long) As Integer

    Public Declare Function RS232_rts_on Lib "rclib.dll" (ByVal handle As Long) As Integer

    Public Declare Function RS232_rts_off Lib "rclib.dll" (ByVal handle As Long) As Integer

End Module
