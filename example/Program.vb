''' <summary>
''' Does a caller's part on the port given on the command line: a QT3 request, then a CT/FT frame.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim nport = CInt(args(0))
        Dim reply As String = Nothing
        Seriale.ESetupPortQT3(nport)
        Console.WriteLine("ESendReceiveQT3: " & Seriale.ESendReceiveQT3("$HELLO#", reply) & " " & reply)

        ' Four FF, a delimiter, one address byte, a command, a length of 0 and a check byte.
        Dim frame() As Byte = {&HFF, &HFF, &HFF, &HFF, &H2, &H80, &H0, &H0, &H82}
        Dim rxBuf(255) As Byte
        Dim lenrxBuf As Integer
        Dim txHandle = GCHandle.Alloc(frame, GCHandleType.Pinned)
        Dim rxHandle = GCHandle.Alloc(rxBuf, GCHandleType.Pinned)
        Seriale.ESetupPort(nport)
        Dim rc = Seriale.ESendReceiveCom(txHandle.AddrOfPinnedObject, frame.Length, rxHandle.AddrOfPinnedObject, lenrxBuf, rxBuf.Length)
        txHandle.Free()
        rxHandle.Free()
        Console.WriteLine("ESendReceiveCom: " & rc & " " & lenrxBuf & " " & BitConverter.ToString(rxBuf, 0, lenrxBuf))
        Seriale.ClosePort()
    End Sub

End Module
