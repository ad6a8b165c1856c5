''' <summary>
''' A serial Modbus master window. Load lists the ports and binds a table with one row per name in
''' registerlist. Connect reopens SerialPort1 with the chosen settings and starts Timer1. Read and
''' Write send requests to the address typed at connect time, and each timer tick parses any reply
''' and copies HoldRegs row by row into the table.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboPort.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        cboBaud.SelectedIndex = 3
        cboParity.SelectedIndex = 0
        dtTest.Columns.Add("Name")
        dtTest.Columns.Add("Value")
        For Each name As String In registerlist
            dtTest.Rows.Add(name)
        Next
        DataGridView1.DataSource = dtTest
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        baud = cboBaud.SelectedIndex
        parity = cboParity.SelectedIndex
        address = txtAddress.Text
        SerialPort1.Close()
        SerialPort1.PortName = cboPort.Text
        SerialPort1.BaudRate = cboBaud.Items(baud)
        ' The parity index is cast straight to the Parity enum, so the list's items must keep the
        ' enum's order.
        SerialPort1.Parity = parity
        SerialPort1.Open()
        Timer1.Enabled = True
    End Sub

    Private Sub btnRead_Click(sender As Object, e As EventArgs) Handles btnRead.Click
        readregstart = 0
        ReadHoldRegs_Modbus(address, readregstart, registerlist.Length)
    End Sub

    Private Sub btnWrite_Click(sender As Object, e As EventArgs) Handles btnWrite.Click
        ' Row index plus one is sent because WriteHoldReg_Modbus counts registers from one: row 5
        ' goes out on the wire as register 00 05.
        WriteHoldReg_Modbus(address, DataGridView1.CurrentRow.Index + 1, txtValue.Text)
    End Sub

    'Polls the port; a whole reply that passed its CRC puts HoldRegs into the value column
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If OldReadComPort_Modbus(0, address) = 1 Then
            For i As Integer = 0 To registerlist.Length - 1
                dtTest.Rows(i)("Value") = HoldRegs(i)
            Next
        End If
    End Sub
End Class
