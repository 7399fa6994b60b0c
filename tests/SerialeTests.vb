''' <summary>
''' Runs Seriale against the loopback of stubs/loopback.sh, which links COM7 in the test host's
''' folder; every byte written comes back. The tests share Seriale's one port, so they stay in one
''' class and run one after another.
''' </summary>
Public Class SerialeTests

    Private Const Loopback As Integer = 7
    Private Const Missing As Integer = 9

    ' A stray byte, four FF, a delimiter with bit 7 clear, one address byte, a command, a length of
    ' 2, two data bytes and a check byte. Read with three address bytes, its length would be &H20.
    Private Shared ReadOnly ShortAddressFrame() As Byte = {&H55, &HFF, &HFF, &HFF, &HFF, &H2, &H80, &H1, &H2, &H10, &H20, &H33}
    ' Four FF, a delimiter with bit 7 set, five address bytes, a command, a length of 1, one data
    ' byte and a check byte. Read with one address byte, its length would be &H20.
    Private Shared ReadOnly LongAddressFrame() As Byte = {&HFF, &HFF, &HFF, &HFF, &H82, &H80, &H1, &H20, &H3, &H4, &H0, &H1, &H10, &H44}

    Private Delegate Function SendReceive(ByVal txBufPtr As IntPtr, ByVal lentxBuf As Byte, ByVal rxBufPtr As IntPtr, ByRef lenrxBuf As Integer, ByVal maxlenrxBuf As Integer) As Integer

    ''' <summary>
    ''' Passes frame and a receive buffer of maxlenrxBuf bytes pinned, as a caller does; reply gets
    ''' the lenrxBuf bytes received and elapsed the time the call took in ms.
    ''' </summary>
    Private Shared Function Exchange(ByVal sendReceive As SendReceive, ByVal frame() As Byte, ByRef reply() As Byte, Optional ByRef elapsed As Long = 0, Optional ByVal maxlenrxBuf As Integer = 256) As Integer
        Dim rxBuf(maxlenrxBuf - 1) As Byte
        Dim txHandle = GCHandle.Alloc(frame, GCHandleType.Pinned)
        Dim rxHandle = GCHandle.Alloc(rxBuf, GCHandleType.Pinned)
        Dim lenrxBuf As Integer
        Dim stopwatch = Diagnostics.Stopwatch.StartNew()
        Try
            Exchange = sendReceive(txHandle.AddrOfPinnedObject, CByte(frame.Length), rxHandle.AddrOfPinnedObject, lenrxBuf, rxBuf.Length)
        Finally
            elapsed = stopwatch.ElapsedMilliseconds
            txHandle.Free()
            rxHandle.Free()
        End Try
        reply = rxBuf.Take(lenrxBuf).ToArray()
    End Function

    <Fact>
    Public Sub SendReceiveComGivesBackAWholeFrame()
        Dim reply() As Byte = Nothing
        Dim elapsed As Long
        Assert.Equal(0, Seriale.ESetupPort(Loopback))
        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveCom, ShortAddressFrame, reply, elapsed))
        Assert.Equal(ShortAddressFrame, reply)
        Assert.True(elapsed < 100, "the frame was not recognised before the 100 ms budget: " & elapsed)

        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveCom, ShortAddressFrame, reply, elapsed, ShortAddressFrame.Length))
        Assert.Equal(ShortAddressFrame, reply)
        Assert.True(elapsed < 100, "a reply that just fills the buffer was not read: " & elapsed)
    End Sub

    <Fact>
    Public Sub SendReceiveComRecognisesLongAddressesAndStopsAtTheBudget()
        Dim reply() As Byte = Nothing
        Dim elapsed As Long
        Assert.Equal(0, Seriale.ESetupPort(Loopback))
        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveCom, LongAddressFrame, reply, elapsed))
        Assert.Equal(LongAddressFrame, reply)
        Assert.True(elapsed < 100, "the long-address frame was not recognised: " & elapsed)

        Dim cut = ShortAddressFrame.Take(ShortAddressFrame.Length - 1).ToArray()
        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveCom, cut, reply, elapsed))
        Assert.Equal(cut, reply)
        Assert.True(elapsed >= 100, "a frame cut short was taken as complete: " & elapsed)
    End Sub

    <Fact>
    Public Sub SendReceiveQT3GivesTheReplyFromDollarToHash()
        Dim reply As String = Nothing
        Assert.Equal(0, Seriale.ESetupPortQT3(Loopback))
        Assert.Equal(0, Seriale.ESendReceiveQT3("xx$ABC#", reply))
        Assert.Equal("$ABC#", reply)

        ' No '$' comes back, then no '#': the two timeouts.
        Assert.Equal(1, Seriale.ESendReceiveQT3("xx", reply))
        Assert.Equal(2, Seriale.ESendReceiveQT3("$AB", reply))
    End Sub

    <Fact>
    Public Sub SendReceiveComHartGivesBackAWholeFrame()
        Dim reply() As Byte = Nothing
        Dim elapsed As Long
        Assert.Equal(0, Seriale.ESetupPortHart(Loopback))
        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveComHart, ShortAddressFrame, reply))
        Assert.Equal(ShortAddressFrame, reply)

        ' 40 bytes with a length of 30 take about 368 ms at 1200 baud; RTS must stay up that long.
        ' The reply just fills the buffer.
        Dim request = ShortAddressFrame.Take(8).Concat({CByte(30)}).Concat(New Byte(30) {}).ToArray()
        Assert.Equal(0, Exchange(AddressOf Seriale.ESendReceiveComHart, request, reply, elapsed, request.Length))
        Assert.Equal(request, reply)
        Assert.True(elapsed >= 368, "RTS dropped before the request was sent: " & elapsed)
    End Sub

    <Fact>
    Public Sub ReadPortGivesWhatCameAndNothingAfterClearBuffer()
        Dim text As String = Nothing
        Assert.Equal(0, Seriale.ESetupPort(Loopback))
        Seriale.EWritePort("hello")
        Threading.Thread.Sleep(100)
        Seriale.EReadPort(text)
        Assert.Equal("hello", text)

        Seriale.EWritePort("stale")
        Threading.Thread.Sleep(100)
        Seriale.EClearBuffer()
        Seriale.EReadPort(text)
        Assert.Equal("", text)
    End Sub

    <Fact>
    Public Sub SendReceiveComFailsAfterClosePort()
        Dim reply() As Byte = Nothing
        Assert.Equal(0, Seriale.ESetupPort(Loopback))
        Assert.Equal(0, Seriale.ClosePort())
        Assert.Equal(1, Exchange(AddressOf Seriale.ESendReceiveCom, ShortAddressFrame, reply))
    End Sub

    <Fact>
    Public Sub PortListCountsTheComPorts()
        Dim portBuf(100) As Byte
        Dim handle = GCHandle.Alloc(portBuf, GCHandleType.Pinned)
        Dim numport As Integer = -1
        Try
            Assert.Equal(0, Seriale.EPortList(handle.AddrOfPinnedObject, numport))
        Finally
            handle.Free()
        End Try
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().Count(Function(s) s.StartsWith("COM")), numport)
    End Sub

    <Fact>
    Public Sub SetupPortHartShowsTheErrorOnAMissingPort()
        ' The error shows in a modal message box, which a timer on this thread closes.
        Dim shown As Integer = 0
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                        box.Close()
                                        shown += 1
                                    Next
                                End Sub
        closer.Start()
        Try
            Assert.Equal(-1, Seriale.ESetupPortHart(Missing))
        Finally
            closer.Dispose()
        End Try
        Assert.True(shown > 0, "no message box showed the error")
    End Sub

    <Fact>
    Public Sub LogWindowShowsThePortTraffic()
        Dim reply As String = Nothing
        Assert.Equal(0, Seriale.EEnableLog(1))
        Try
            Assert.Equal(0, Seriale.ESetupPortQT3(Loopback))
            Assert.Equal(0, Seriale.ESendReceiveQT3("$A#", reply))
            Dim form = Application.OpenForms.OfType(Of frmLog)().Single()
            Dim log As TextBox = form.Controls(0)
            Assert.Contains("qt port Open", log.Lines)
            Assert.Contains("port Write:$A#", log.Lines)
            Assert.Contains("Read:$A#", log.Lines)

            ' From another thread, AddLogMessage goes through Invoke, which this thread serves.
            Dim other As New Threading.Thread(Sub() form.AddLogMessage("from another thread"))
            Dim stopwatch = Diagnostics.Stopwatch.StartNew()
            other.Start()
            While other.IsAlive And stopwatch.ElapsedMilliseconds < 5000
                Application.DoEvents()
            End While
            Assert.Contains("from another thread", log.Lines)
            form.Close()
        Finally
            Seriale.EEnableLog(0)
        End Try
    End Sub

End Class
