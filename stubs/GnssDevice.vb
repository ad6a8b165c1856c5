'Stand-in for the GNSS receiver, a device that is not rebuilt here: a Modbus RTU slave on a serial port.
'   mono GnssDevice.exe ADDRESS PORT REGISTERFILE
'Its holding registers start with the values of REGISTERFILE, one integer a line in registerlist's order.
'It answers function 3 (read holding registers) and function 6 (write single register, echoed);
'a request for another address, or with a bad CRC, gets no answer.
Module GnssDevice

    Sub Main(args As String())
        Dim address As Byte = args(0)
        Dim registers As Integer() = Array.ConvertAll(IO.File.ReadAllLines(args(2)), AddressOf Integer.Parse)
        Dim port As New IO.Ports.SerialPort(args(1))
        port.ReadTimeout = 20
        port.Open()
        Dim frame As New List(Of Byte)
        Do
            Try
                frame.Add(port.ReadByte())
            Catch ex As TimeoutException
                'a silence ends the request
                If frame.Count = 8 AndAlso frame(0) = address AndAlso Crc(frame, 6) = frame(6) + frame(7) * 256 Then
                    Dim register As Integer = frame(2) * 256 + frame(3)
                    Dim value As Integer = frame(4) * 256 + frame(5)
                    If frame(1) = 3 AndAlso register + value <= registers.Length Then
                        Dim reply As New List(Of Byte) From {address, 3, value * 2}
                        For i As Integer = register To register + value - 1
                            reply.Add(registers(i) \ 256)
                            reply.Add(registers(i) Mod 256)
                        Next
                        Send(port, reply)
                    ElseIf frame(1) = 6 AndAlso register < registers.Length Then
                        registers(register) = value
                        Send(port, frame.GetRange(0, 6))
                    End If
                End If
                frame.Clear()
            End Try
        Loop
    End Sub

    Sub Send(port As IO.Ports.SerialPort, reply As List(Of Byte))
        Dim check As Integer = Crc(reply, reply.Count)
        reply.Add(check Mod 256)
        reply.Add(check \ 256)
        port.Write(reply.ToArray(), 0, reply.Count)
    End Sub

    'The standard Modbus CRC-16 (polynomial A001, start FFFF) of the first count bytes
    Function Crc(bytes As List(Of Byte), count As Integer) As Integer
        Dim value As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            value = value Xor bytes(i)
            For bit As Integer = 1 To 8
                If (value And 1) = 1 Then
                    value = (value >> 1) Xor &HA001
                Else
                    value >>= 1
                End If
            Next
        Next
        Return value
    End Function
End Module
