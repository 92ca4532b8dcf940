Imports System.Windows.Forms
Imports TelviZa

Public Class MainFormTests
    Inherits SimulatorForm

    <Fact>
    Public Sub SimulatorReadingsReachLabelsListAndChartUntilDisconnect()
        Program.Click(Form, "MenuConnectionDisConnect")
        Assert.True(Program.WaitFor(Function() App.Data.Count >= 3))
        Assert.IsType(Of Connection.Simulator)(App.Connection)
        Assert.EndsWith("V", DirectCast(Program.Member(Form, "lblCurrent"), Label).Text)
        Assert.True(DirectCast(Program.Member(Form, "lvLog"), ListView).Items.Count >= 3)
        Dim Chart As Control = DirectCast(Program.Member(Form, "Chart"), Control)
        Assert.True(Program.WaitFor(Function() Program.Member(Chart, "ChartImage") IsNot Nothing))
        Using Shot As New Drawing.Bitmap(Chart.Width, Chart.Height)
            Chart.DrawToBitmap(Shot, New Drawing.Rectangle(0, 0, Chart.Width, Chart.Height))
            Dim Plot As Drawing.Rectangle = DirectCast(Program.Member(Chart, "ChartBounds"), Drawing.Rectangle)
            Assert.Equal(Of Byte)(255, Shot.GetPixel(Plot.X + Plot.Width \ 2, Plot.Y + Plot.Height \ 2).A)
        End Using

        Program.Click(Form, "MenuConnectionDisConnect")
        Assert.Null(App.Connection)
        Dim Count As Integer = App.Data.Count
        Program.WaitFor(Function() False, 1.2)
        Assert.Equal(Count, App.Data.Count)
    End Sub

    ''' <summary>
    ''' A cancelled Save as leaves the readings unsaved, so Exit still asks about them.
    ''' </summary>
    <Fact>
    Public Sub CancelledSaveAsLeavesTheReadingsUnsaved()
        Feed(0.5)
        Assert.Equal(1, Answer(Sub() Program.Click(Form, "MenuFileSave"), Sub(f) f.DialogResult = DialogResult.Cancel))
        Assert.True(CBool(Program.Member(Form, "UnsavedData")))
    End Sub

    ''' <summary>
    ''' A troubleshooting run ended by Reset (as a cancelled report dialog does) can start again,
    ''' and its countdown ticks.
    ''' </summary>
    <Fact>
    Public Sub TroubleshootRunEndedByResetStartsAgain()
        Dim Ticks As Integer
        Dim Tick As Core.TroubleshootReportModule.TimerTickEventHandler = Sub(s, e) Ticks += 1
        Core.TroubleshootReportModule.Start()
        Core.TroubleshootReportModule.Reset()
        Assert.False(Core.TroubleshootReportModule.IsRunning)
        AddHandler Core.TroubleshootReportModule.TimerTick, Tick
        Try
            Core.TroubleshootReportModule.Start()
            Assert.True(Program.WaitFor(Function() Ticks > 0, 3))
        Finally
            RemoveHandler Core.TroubleshootReportModule.TimerTick, Tick
            Core.TroubleshootReportModule.Reset()
        End Try
    End Sub
End Class
