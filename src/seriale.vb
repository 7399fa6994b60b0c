' Wraps one shared SerialPort for callers that pass raw memory pointers and get integer status
' codes back. One of the three setup functions must run first. Each closes any open port, applies
' its own baud rate, parity and timeout pair, then opens it, so every later call uses whichever
' setup ran last. The binary exchange functions copy the request out of unmanaged memory, clear
' pending input, write, then poll until IsMessageCompleted sees a full frame, the limit is hit or
' _replyTimeOut passes, and copy the reply back. The string functions and two of the setups report
' to an optional log window that EEnableLog switches on.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Public Class Seriale

    ''' <summary>
    ''' One instance is shared by every method, so reconfiguring it in a setup function changes the
    ''' behaviour of all later calls.
    ''' </summary>
    Private Shared _port As New IO.Ports.SerialPort
    Private Shared _called As Boolean = False
    ''' <summary>
    ''' These defaults hold only until a setup function overwrites both values.
    ''' </summary>
    Private Shared _replyTimeOut As Integer = 100
    Private Shared _readTimeOut As Integer = 50
    ''' <summary>
    ''' Created lazily by AddLogMessage and replaced when the user has closed it.
    ''' </summary>
    Private Shared _formlog As frmLog = Nothing
    Private Shared _logEnabled As Boolean = False

    ''' <summary>
    ''' Returns 0 when the port opens. On any exception it shows the message and returns -1. The
    ''' port name comes from the number, so 3 gives "COM3".
    ''' </summary>
    Public Shared Function ESetupPort(ByVal nport As Integer) As Integer
        Try
            ' PortName cannot be changed on an open SerialPort, so an open port is closed before
            ' it is reconfigured.
            If _port.IsOpen Then
                _port.Close()
            End If
            _port.PortName = "COM" & nport.ToString
            _port.BaudRate = 57600
            _port.StopBits = IO.Ports.StopBits.One
            _port.Parity = IO.Ports.Parity.Odd
            _port.ReadBufferSize = 8192
            _port.DataBits = 8
            _port.Handshake = IO.Ports.Handshake.None
            ' _replyTimeOut is the total wait for a reply in ms, and _readTimeOut is the per-read
            ' timeout.
            _replyTimeOut = 100
            _readTimeOut = 50
            _port.ReadTimeout = _readTimeOut
            _port.Open()
            AddLogMessage("CT/FT port Open")
            Return 0
        Catch ex As Exception
            MsgBox(ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as ESetupPort with the same timeouts, but at 38400 baud with no parity.
    ''' </summary>
    Public Shared Function ESetupPortQT3(ByVal nport As Integer) As Integer
        Try
            If _port.IsOpen Then
                _port.Close()
            End If
            _port.PortName = "COM" & nport.ToString
            _port.BaudRate = 38400
            _port.StopBits = IO.Ports.StopBits.One
            _port.Parity = IO.Ports.Parity.None
            _port.ReadBufferSize = 8192
            _port.DataBits = 8
            _port.Handshake = IO.Ports.Handshake.None
            _replyTimeOut = 100
            _readTimeOut = 50
            _port.ReadTimeout = _readTimeOut
            _port.Open()
            AddLogMessage("qt port Open")
            Return 0
        Catch ex As Exception
            MsgBox(ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs at 1200 baud, odd parity, with RTS and DTR raised. It allows 2000 ms for a reply, 200
    ''' ms per read and 1000 ms per write. If the first open throws, the catch applies the same
    ''' settings and tries Open once more. Only a second failure shows a message and returns -1.
    ''' Nothing is logged.
    ''' </summary>
    Public Shared Function ESetupPortHart(ByVal nport As Integer) As Integer
        Try
            If _port.IsOpen Then
                _port.Close()
            End If
            _port.PortName = "COM" & nport.ToString
            _port.BaudRate = 1200
            _port.StopBits = IO.Ports.StopBits.One
            _port.Parity = IO.Ports.Parity.Odd
            _port.ReadBufferSize = 8192
            _port.DataBits = 8
            _port.Handshake = IO.Ports.Handshake.None
            _port.RtsEnable = True
            _port.DtrEnable = True
            _replyTimeOut = 2000
            _readTimeOut = 200
            _port.ReadTimeout = _readTimeOut
            _port.WriteTimeout = 1000
            _port.Open()
            Return 0
        Catch ex As Exception
            _port.PortName = "COM" & nport.ToString
            _port.BaudRate = 1200
            _port.StopBits = IO.Ports.StopBits.One
            _port.Parity = IO.Ports.Parity.Odd
            _port.ReadBufferSize = 8192
            _port.DataBits = 8
            _port.Handshake = IO.Ports.Handshake.None
            _port.RtsEnable = True
            _port.DtrEnable = True
            _replyTimeOut = 2000
            _readTimeOut = 200
            _port.ReadTimeout = _readTimeOut
            _port.WriteTimeout = 1000
            Try
                _port.Open()
            Catch ex2 As Exception
                MsgBox(ex2.Message)
                Return -1
            End Try
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sends lentxBuf bytes from txBufPtr and writes the reply to rxBufPtr, with its size in
    ''' lenrxBuf. It returns 0 even for a partial or empty reply, and 1 on an exception, without a
    ''' message box. lentxBuf is a Byte, which caps the request at 255 bytes.
    ''' </summary>
    Public Shared Function ESendReceiveCom(ByVal txBufPtr As IntPtr, ByVal lentxBuf As Byte, ByVal rxBufPtr As IntPtr, ByRef lenrxBuf As Integer _
                                           , ByVal maxlenrxBuf As Integer) As Integer

        ' Declared with an upper bound of lentxBuf, so it has one spare element. Only the first
        ' lentxBuf bytes are filled and sent.
        Dim txBuf(lentxBuf) As Byte
        Dim rxBuf(1000) As Byte
        Dim rBuf(200) As Byte
        Dim found As Boolean
        Dim bytespos As Integer
        Dim bytesread As Integer
        Dim posaddr As Integer

        Try
            For i = 0 To lentxBuf - 1
                txBuf(i) = Marshal.ReadByte(txBufPtr, i)
            Next
            ' Discarding first drops stale bytes, so the loop sees only the answer to this
            ' request. A zero-length request skips the write and just listens.
            _port.DiscardInBuffer()
            If lentxBuf > 0 Then
                _port.Write(txBuf, 0, lentxBuf)
            End If
            posaddr = 0
            bytespos = 0
            ' This pause comes before the stopwatch starts and is not counted against
            ' _replyTimeOut.
            System.Threading.Thread.Sleep(5)
            Dim stopwatch As New Stopwatch()
            stopwatch.Start()
            Dim ms = stopwatch.ElapsedMilliseconds()
            found = False
            While (bytespos < maxlenrxBuf And Not found And ms < _replyTimeOut)
                Dim nByte As Integer = _port.BytesToRead
                ' A pending chunk is taken only when all of it fits under maxlenrxBuf. Otherwise
                ' it is left unread.
                If nByte > 0 And nByte + bytespos <= maxlenrxBuf Then
                    bytesread = _port.Read(rxBuf, posaddr, nByte)
                    bytespos = bytespos + bytesread
                    posaddr = bytespos
                End If
                ' The whole buffer is rescanned from index 0 on each poll, so bytes before the FF
                ' run do not stop detection.
                If IsMessageCompleted(rxBuf, bytespos) Then
                    found = True
                Else
                    System.Threading.Thread.Sleep(5)
                End If
                ms = stopwatch.ElapsedMilliseconds
            End While
            ' Set whether or not a complete frame arrived.
            lenrxBuf = bytespos
            ms = stopwatch.ElapsedMilliseconds
            For i = 0 To bytespos - 1
                Marshal.WriteByte(rxBufPtr, i, rxBuf(i))
            Next
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Same exchange as ESendReceiveCom, but RTS is driven around the write, and an exception shows
    ''' a message box before returning 1.
    ''' </summary>
    Public Shared Function ESendReceiveComHart(ByVal txBufPtr As IntPtr, ByVal lentxBuf As Byte, ByVal rxBufPtr As IntPtr, ByRef lenrxBuf As Integer _
                                               , ByVal maxlenrxBuf As Integer) As Integer

        Dim txBuf(lentxBuf) As Byte
        Dim rxBuf(1000) As Byte
        Dim rBuf(200) As Byte
        Dim found As Boolean
        Dim bytespos As Integer
        Dim bytesread As Integer
        Dim posaddr As Integer

        Try
            For i = 0 To lentxBuf - 1
                txBuf(i) = Marshal.ReadByte(txBufPtr, i)
            Next
            _port.DiscardInBuffer()
            If lentxBuf > 0 Then
                ' RTS is held high while the request goes out and for 200 ms after Write returns.
                ' At 1200 baud with 11-bit frames, one byte takes about 9.2 ms, so 200 ms covers
                ' about 21 bytes, and longer requests get 10 ms a byte.
                _port.RtsEnable = True
                _port.Write(txBuf, 0, lentxBuf)
                System.Threading.Thread.Sleep(Math.Max(200, lentxBuf * 10))
                ' RTS is low before the reply loop starts and stays low while the reply is read.
                _port.RtsEnable = False
            End If
            posaddr = 0
            bytespos = 0
            System.Threading.Thread.Sleep(5)
            Dim stopwatch As New Stopwatch()
            stopwatch.Start()
            Dim ms = stopwatch.ElapsedMilliseconds()
            found = False
            ' The loop ends on a complete frame, when maxlenrxBuf is reached, or after _replyTimeOut
            ' ms. A timeout still returns 0, so callers must check lenrxBuf.
            While (bytespos < maxlenrxBuf And Not found And ms < _replyTimeOut)
                Dim nByte As Integer = _port.BytesToRead
                ' A chunk is read only if all of it fits within maxlenrxBuf. Otherwise it stays
                ' pending until the timeout.
                If nByte > 0 And nByte + bytespos <= maxlenrxBuf Then
                    bytesread = _port.Read(rxBuf, posaddr, nByte)
                    bytespos = bytespos + bytesread
                    posaddr = bytespos
                End If
                If IsMessageCompleted(rxBuf, bytespos) Then
                    found = True
                Else
                    System.Threading.Thread.Sleep(5)
                End If
                ms = stopwatch.ElapsedMilliseconds
            End While
            lenrxBuf = bytespos
            ms = stopwatch.ElapsedMilliseconds
            For i = 0 To bytespos - 1
                Marshal.WriteByte(rxBufPtr, i, rxBuf(i))
            Next
            Return 0
        Catch ex As Exception
            MsgBox(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns True once rbuf holds, in order: at least four 0xFF bytes, a delimiter, an address of
    ''' addrSize bytes, one more byte, a length byte, that many bytes, and at least one byte after
    ''' them. Each test that runs past l returns False, so a partial frame only means waiting
    ''' longer.
    ''' </summary>
    Private Shared Function IsMessageCompleted(rbuf() As Byte, l As Integer) As Boolean
        '  check message is completed
        If l < 6 Then
            Return False
        End If
        Dim f As Byte
        Dim i As Integer
        Dim mfl As Integer
        Dim byteCount As Byte
        i = 0
        Dim nheader As Integer = 0
        'search header
        While i < l And Not (rbuf(i) = &HFF)
            i = i + 1
        End While
        'search end header
        While i < l And rbuf(i) = &HFF
            i = i + 1
            nheader = nheader + 1
        End While
        ' The frame is incomplete if the run has fewer than four FF bytes, or if the buffer ends
        ' inside the run.
        If nheader < 4 Or i = l Then
            'message too short incompleted message
            Return False
        End If
        Dim addrSize As Integer = 0
        ' Bit 7 of the first byte after the FF run selects a 5-byte address; otherwise 1 is used.
        f = rbuf(i)
        If (f And &H80) = &H80 Then
            'long frame addresses
            addrSize = 5
        Else
            addrSize = 1
        End If
        ' Moves past the delimiter and the address to the byte that is read next.
        i = i + addrSize + 1
        If l <= i Then
            Return False
        End If
        ' This byte is read only to step the index forward, and its value is not used.
        f = rbuf(i)
        i = i + 1
        If l <= i Then
            Return False
        End If
        ' The byte at delimiter + addrSize + 2 is a length. With four FF bytes, a delimiter at 4
        ' with bit 7 clear and a length of 2 at 7, mfl is 10, so at least 11 bytes are needed.
        byteCount = rbuf(i)
        ' mfl is the index of the byte after the byteCount data bytes, so l must exceed it.
        mfl = i + byteCount + 1
        If l <= mfl Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Swallows any close error and returns 0 in every case.
    ''' </summary>
    Public Shared Function ClosePort() As Integer
        Try
            If _port.IsOpen Then
                _port.Close()
            End If
        Catch ex As Exception

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Writes the string with the port's encoding and has no error handling, so exceptions reach
    ''' the caller.
    ''' </summary>
    Public Shared Function EWritePort(ByVal WriteString As String) As Integer
        AddLogMessage("port Write:" & WriteString)
        _port.Write(WriteString)
        Return 0
    End Function


    ''' <summary>
    ''' Bytes before '$' are discarded. The reply is returned from '$' through '#' inclusive, and a
    ''' single stopwatch bounds both phases by _replyTimeOut.
    ''' </summary>
    Public Shared Function ESendReceiveQT3(ByVal WriteString As String, ByRef ReadString As String) As Integer
        Dim ReadByte As String
        Dim found As Boolean

        AddLogMessage("port Write:" & WriteString)
        ' Input is not discarded before this write, so bytes already buffered are scanned as part
        ' of the reply. EClearBuffer can clear them first.
        _port.Write(WriteString)
        Dim stopwatch As New Stopwatch()
        stopwatch.Start()
        Dim ms = stopwatch.ElapsedMilliseconds()

        found = False
        While (Not found)
            ' ReadByte waits at most ReadTimeout (_readTimeOut) and throws if nothing arrives, which
            ' counts as no byte. The elapsed time is checked after each wait.
            Try
                ReadByte = Chr(_port.ReadByte())
            Catch ex As TimeoutException
                ReadByte = ""
            End Try
            found = (ReadByte = "$")
            ' Returns 1 when no '$' arrives in time, and ReadString is left unchanged. For input
            ' "xx$12#", the "xx" is dropped here.
            ms = stopwatch.ElapsedMilliseconds
            If (ms > _replyTimeOut) Then
                AddLogMessage("timeout 1")
                Return 1
            End If
        End While
        ' The second loop shares the same stopwatch. On code 2, ReadString holds the partial reply
        ' received from '$' onward.
        ReadString = "$"
        found = False
        While (Not found)
            Try
                ReadByte = Chr(_port.ReadByte())
            Catch ex As TimeoutException
                ReadByte = ""
            End Try
            ' A timed-out read appends an empty string and leaves ReadString unchanged. The input
            ' "xx$12#" ends as "$12#".
            ReadString = ReadString & ReadByte
            found = (ReadByte = "#")
            ms = stopwatch.ElapsedMilliseconds
            If (ms > _replyTimeOut) Then
                AddLogMessage("timeout 2")
                Return 2
            End If
        End While
        AddLogMessage("Read:" & ReadString)
        Return 0
    End Function

    Public Shared Function EReadPort(ByRef ReadString As String) As Integer
        ' Returns whatever is already buffered without waiting, and may be empty.
        ' Mono's ReadExisting waits ReadTimeout and throws when nothing is buffered, so not then.
        ReadString = ""
        If _port.BytesToRead > 0 Then
            ReadString = _port.ReadExisting()
        End If
        If ReadString.Length > 0 Then
            AddLogMessage("port Read:" & ReadString)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Drops pending received bytes if the port is open, ignores any error and returns 0.
    ''' </summary>
    Public Shared Function EClearBuffer() As Integer
        Try
            If _port.IsOpen Then
                _port.DiscardInBuffer()
            End If
        Catch ex As Exception

        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Writes one byte per port number to portBufPtr and puts the count in numport. The caller's
    ''' buffer must hold numport bytes. Names that do not start with "COM" are skipped. Errors are
    ''' swallowed, always returning 0 with whatever was gathered so far.
    ''' </summary>
    Public Shared Function EPortList(ByVal portBufPtr As IntPtr, ByRef numport As Integer) As Integer
        Dim s As String
        Dim portnum(100) As Byte
        Dim ar() As String
        Dim arSep() As Char = "M".ToCharArray
        Try
            numport = 0
            For Each s In My.Computer.Ports.SerialPortNames
                If s.StartsWith("COM") Then
                    ' "COM12" splits on 'M' into "CO" and "12". The second part must fit in a
                    ' Byte, or the port is left out.
                    ar = s.Split(arSep, 5, StringSplitOptions.RemoveEmptyEntries)
                    If ar.Length > 1 AndAlso Byte.TryParse(ar(1), portnum(numport)) Then
                        numport = numport + 1
                        ' portnum holds indices 0 to 100, so the loop stops once 101 numbers are
                        ' stored.
                        If numport > 100 Then
                            Exit For
                        End If
                    End If
                End If
            Next
            For i = 0 To numport - 1
                Marshal.WriteByte(portBufPtr, i, portnum(i))
            Next
        Catch ex As Exception

        End Try
        Return 0

    End Function


    ''' <summary>
    ''' Switches the log window on (non-zero) or off (0).
    ''' </summary>
    Public Shared Function EEnableLog(ByVal enable As Integer) As Integer
        ' Affects only later messages. Turning logging off does not close an open window.
        _logEnabled = (enable <> 0)
        Return 0
    End Function

    ''' <summary>
    ''' Does nothing while logging is off. Otherwise the first message creates and shows frmLog, and
    ''' a window the user has closed is replaced by a new one before the text is added.
    ''' </summary>
    Private Shared Sub AddLogMessage(ByVal msg As String)
        If _logEnabled Then
            If _formlog Is Nothing OrElse _formlog.IsDisposed Then
                _formlog = New frmLog
                _formlog.Show()
            End If
            If _formlog.IsDisposed Then
                _formlog = New frmLog
                _formlog.Show()
            End If
            _formlog.AddLogMessage(msg)

        End If
    End Sub

End Class
