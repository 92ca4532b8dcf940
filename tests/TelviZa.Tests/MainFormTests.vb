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

    ''' <summary>
    ''' A log rebuilt from the store (after opening a file) keeps the secondary columns of a log with
    ''' secondary values, empty, and Copy all copies them.
    ''' </summary>
    <Fact>
    Public Sub RebuiltLogWithSecondaryColumnsIsCopied()
        Dim Frame As New Devices.Simulator(New Byte() {})
        Frame.Primary.UnitValue = 0.5
        Frame.Secondary.IsSet = True
        Program.Call(Form, "Connection_DataReceived", Nothing, New Connection.DataReceivedEventArgs(Frame))
        Program.Call(Form, "ResetListview")
        Program.Click(Form, "MenuFileCopyAll")
        Assert.Equal(String.Join(vbTab, App.Data.RowText(0)) & vbTab & vbTab & Environment.NewLine, Clipboard.GetText())
    End Sub

    ''' <summary>
    ''' Closing the window ends only this instance: another process under the program's name keeps
    ''' running.
    ''' </summary>
    <Fact>
    Public Sub ClosingLeavesOtherInstancesRunning()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        IO.File.Copy("/bin/sleep", IO.Path.Combine(Folder, "DMM Tool"))
        Using Other As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(IO.Path.Combine(Folder, "DMM Tool"), "30") With {.UseShellExecute = False})
            Try
                Program.Call(Form, "Me_FormClosing", Form, New FormClosingEventArgs(CloseReason.UserClosing, False))
                Assert.False(Other.WaitForExit(500))
            Finally
                If Not Other.HasExited Then Other.Kill()
                IO.Directory.Delete(Folder, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The debug console only hides when the user closes it; application exit closes it.
    ''' </summary>
    <Theory>
    <InlineData(CloseReason.UserClosing, True)>
    <InlineData(CloseReason.ApplicationExitCall, False)>
    Public Sub DebugConsoleHidesOnlyWhenTheUserClosesIt(ByVal Reason As CloseReason, ByVal Cancelled As Boolean)
        Using Window As New UI.DebugConsoleForm()
            Dim Closing As New FormClosingEventArgs(Reason, False)
            Program.Call(Window, "LogForm_FormClosing", Window, Closing)
            Assert.Equal(Cancelled, Closing.Cancel)
        End Using
    End Sub
End Class
