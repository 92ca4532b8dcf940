Imports System.Windows.Forms
Imports TelviZa

Public Class MainFormTests
    <Fact>
    Public Sub SimulatorReadingsReachLabelsListAndChartUntilDisconnect()
        Program.Start()
        App.SelectedDevice = New Devices.Simulator(New Byte() {})
        Using Form As New UI.MainForm()
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Program.Click(Form, "MenuConnectionDisConnect")
            Assert.True(Program.WaitFor(Function() App.Data.Count >= 3))
            Assert.IsType(Of Connection.Simulator)(App.Connection)
            Assert.EndsWith("V", DirectCast(Program.Member(Form, "lblCurrent"), Label).Text)
            Assert.True(DirectCast(Program.Member(Form, "lvLog"), ListView).Items.Count >= 3)
            Assert.NotNull(Program.Member(Program.Member(Form, "Chart"), "ChartImage"))

            Program.Click(Form, "MenuConnectionDisConnect")
            Assert.Null(App.Connection)
            Dim Count As Integer = App.Data.Count
            Program.WaitFor(Function() False, 1.2)
            Assert.Equal(Count, App.Data.Count)
        End Using
    End Sub
End Class
