'Modbus's state is global: the tests run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Read and Write through the window, against the stand-in device that `bash run.sh test` puts on DEVICE_PORT
Public Class JobTests

    'The default instance that Module2 reaches, opened and connected as a user does
    Private Shared Function Connect() As frmMain
        dtTest = New DataTable()
        Dim form As frmMain = My.MyProject.Forms.frmMain
        form.Show()
        form.cboPort.Text = Environment.GetEnvironmentVariable("DEVICE_PORT")
        form.btnConnect.PerformClick()
        Return form
    End Function

    'Runs the window's events until done holds
    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(5)
        While Not done() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(done())
    End Sub

    <Fact>
    Public Sub Read_puts_each_register_in_its_named_row()
        Dim form As frmMain = Connect()
        Try
            form.btnRead.PerformClick()
            WaitFor(Function() dtTest.Rows(3)("Value").ToString() = "2026")
            Assert.Equal("Year", dtTest.Rows(3)("Name"))
            Assert.Equal("Satellites in use", dtTest.Rows(1)("Name"))
            Assert.Equal("9", dtTest.Rows(1)("Value"))
            Assert.Equal("Modbus Stop bit", dtTest.Rows(35)("Name"))
            Assert.Equal("1", dtTest.Rows(35)("Value"))
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Write_sets_the_selected_register()
        Dim form As frmMain = Connect()
        Try
            'the second value is above 32767
            For Each change In {(row:=5, value:="21"), (row:=7, value:="40000")}
                dtTest.Rows(change.row)("Value") = DBNull.Value
                form.DataGridView1.CurrentCell = form.DataGridView1.Rows(change.row).Cells(1)
                form.txtValue.Text = change.value
                form.btnWrite.PerformClick()
                WaitFor(Function() Not IsDBNull(dtTest.Rows(change.row)("Value")))
                form.btnRead.PerformClick()
                WaitFor(Function() dtTest.Rows(change.row)("Value").ToString() = change.value)
            Next
            Assert.Equal("12", dtTest.Rows(4)("Value"))
            Assert.Equal("11", dtTest.Rows(6)("Value"))
        Finally
            form.Dispose()
        End Try
    End Sub
End Class
