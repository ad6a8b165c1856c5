'The frames that Module2 builds and the rules it takes replies by
Public Class ModbusTests

    ''' <summary>
    ''' Only the first bytes of OutBuf are compared, so bytes left there from a longer earlier frame
    ''' don't matter.
    ''' </summary>
    Private Shared Sub AssertFrame(ParamArray expected As Byte())
        Assert.Equal(expected, OutBuf.Take(expected.Length).ToArray())
    End Sub

    <Fact>
    Public Sub Requests_carry_their_bytes_and_CRC()
        ReadCoils_Modbus(1, 19, 37)
        AssertFrame(&H1, &H1, &H0, &H13, &H0, &H25, &HC, &H14)
        ReadInputStatus_Modbus(0, 1, 197, 22)
        AssertFrame(&H1, &H2, &H0, &HC4, &H0, &H16, &HB8, &H39)
        ReadHoldRegs_Modbus(1, 0, 37)
        AssertFrame(&H1, &H3, &H0, &H0, &H0, &H25, &H84, &H11)
        ReadInputRegs_Modbus(1, 8, 1)
        AssertFrame(&H1, &H4, &H0, &H8, &H0, &H1, &HB0, &H8)
        ' Coil value 1 goes out as FF 00.
        WriteCoil_Modbus(1, 173, 1)
        AssertFrame(&H1, &H5, &H0, &HAC, &HFF, &H0, &H4C, &H1B)
        ' Register 2 goes out as 00 01 because WriteHoldReg_Modbus counts from one.
        ' WriteHoldRegs_Modbus below sends its start, 1, unchanged and takes its values from
        ' HoldRegs(1) on.
        WriteHoldReg_Modbus(1, 2, 3)
        AssertFrame(&H1, &H6, &H0, &H1, &H0, &H3, &H98, &HB)
        ' Ten coils pack low bit first into two bytes: 1,0,1,1,0,0,1,1 gives CD, and the last 1,0
        ' gives 01.
        WriteCoils_Modbus(1, 19, 10, New Byte() {1, 0, 1, 1, 0, 0, 1, 1, 1, 0})
        AssertFrame(&H1, &HF, &H0, &H13, &H0, &HA, &H2, &HCD, &H1, &H72, &HCB)
        HoldRegs(1) = 10
        HoldRegs(2) = 258
        WriteHoldRegs_Modbus(1, 1, 2)
        AssertFrame(&H1, &H10, &H0, &H1, &H0, &H2, &H4, &H0, &HA, &H1, &H2, &H92, &H30)
    End Sub

    'Replies come from the test's own end of the bare line LOOP_PORT - LOOP_PEER
    <Fact>
    Public Sub A_reply_with_a_bad_CRC_or_from_another_address_stores_nothing()
        Dim form As frmMain = My.MyProject.Forms.frmMain
        form.SerialPort1.PortName = Environment.GetEnvironmentVariable("LOOP_PORT")
        form.SerialPort1.Open()
        Dim peer As New IO.FileStream(Environment.GetEnvironmentVariable("LOOP_PEER"), IO.FileMode.Open, IO.FileAccess.Write)
        Dim receive = Function(reply As Byte()) As Int16
                          peer.Write(reply, 0, reply.Length)
                          peer.Flush()
                          Dim deadline As Date = Now.AddSeconds(5)
                          While form.SerialPort1.BytesToRead < reply.Length AndAlso Now < deadline
                              Threading.Thread.Sleep(20)
                          End While
                          Return OldReadComPort_Modbus(0, 1)
                      End Function
        Try
            readregstart = 0
            ' A read of two registers from 0, which the replies below answer.
            ReadHoldRegs_Modbus(1, 0, 2)
            HoldRegs(0) = 0
            HoldRegs(1) = 0
            ' This reply's CRC ends in F5 instead of F4, and the next reply is addressed to slave
            ' 2, so both return 0.
            Assert.Equal(0, receive({&H1, &H3, &H4, &H0, &H7, &H0, &H9, &H8B, &HF5}))
            Assert.Equal(0, receive({&H2, &H3, &H4, &H0, &H7, &H0, &H9, &HB8, &HF4}))
            Assert.Equal({0, 0}, HoldRegs.Take(2))
            Assert.Equal(1, receive({&H1, &H3, &H4, &H0, &H7, &H0, &H9, &H8B, &HF4}))
            Assert.Equal({7, 9}, HoldRegs.Take(2))
            'coils and input registers from a start above zero
            ReadCoils_Modbus(1, 3, 10)
            ' Coils 3 to 12 are stored from CoilStatus(3): byte 05 sets the first and third, and
            ' byte 02 sets the tenth.
            Assert.Equal(1, receive({&H1, &H1, &H2, &H5, &H2, &H3B, &H6D}))
            Assert.Equal(New Byte() {1, 0, 1, 0, 0, 0, 0, 0, 0, 1}, CoilStatus.Skip(3).Take(10))
            ' readregstart picks where InputRegs are stored. 9C 40 is kept as 40000, though it is
            ' above 32767.
            readregstart = 2
            ReadInputRegs_Modbus(1, 2, 2)
            Assert.Equal(1, receive({&H1, &H4, &H4, &H0, &H7, &H9C, &H40, &H22, &HB5}))
            Assert.Equal({7, 40000}, InputRegs.Skip(2).Take(2))
        Finally
            ' Disposing the form lets the next test's My.MyProject.Forms.frmMain make a new
            ' instance.
            peer.Dispose()
            form.Dispose()
        End Try
    End Sub
End Class
