Imports System.Drawing
Imports System.Windows.Forms
Imports TelviZa

''' <summary>
''' The log list and the chart as readings reach MainForm the way the connection hands them over.
''' </summary>
Public Class ViewTests
    Implements IDisposable

    Private ReadOnly Form As UI.MainForm
    Private ReadOnly Device As Devices.Device = App.SelectedDevice

    Public Sub New()
        Program.Start()
        App.SelectedDevice = New Devices.Simulator(New Byte() {})
        App.Data = New Core.DataStore()
        App.LastFrame = Nothing
        App.LastUnit = "V"
        Form = New UI.MainForm()
        Assert.NotEqual(IntPtr.Zero, Form.Handle)
        For I As Integer = 1 To 40
            Dim Frame As New Devices.Simulator(New Byte() {})
            Frame.Primary.UnitValue = I / 40
            Program.Call(Form, "Connection_DataReceived", Nothing, New Connection.DataReceivedEventArgs(Frame))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        App.SelectedDevice = Device
        App.Data = New Core.DataStore()
        App.LastFrame = Nothing
        App.LastUnit = Nothing
    End Sub

    <Fact>
    Public Sub LogScrollsToTheNewestRow()
        Dim Log As ListView = DirectCast(Program.Member(Form, "lvLog"), ListView)
        Assert.Equal(40, Log.Items.Count)
        Assert.True(Log.TopItem.Index > 0)
    End Sub

    <Fact>
    Public Sub DetailZoomSelectsItsRowsAndShowsThemInTheLog()
        Dim Chart As Object = Program.Member(Form, "Chart")
        Dim Left As Integer = DirectCast(Program.Member(Chart, "ChartBounds"), Rectangle).Left
        Program.Call(Chart, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Left + 10, 20, 0))
        Program.Call(Chart, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Left + 60, 20, 0))

        Dim Log As ListView = DirectCast(Program.Member(Form, "lvLog"), ListView)
        Assert.Equal({1, 2, 3, 4, 5}, Log.SelectedIndices.Cast(Of Integer)().ToArray())
        Assert.Equal(0, Log.TopItem.Index)
    End Sub

    <Fact>
    Public Sub CopiedChartImageShowsTheCurve()
        Dim Chart As Object = Program.Member(Form, "Chart")
        Dim Bounds As Rectangle = DirectCast(Program.Member(Chart, "ChartBounds"), Rectangle)
        Dim Curve As Bitmap = DirectCast(Program.Member(Chart, "ChartImage"), Bitmap)
        Using Image As Bitmap = DirectCast(Program.Call(Chart, "CreateImage"), Bitmap)
            For Each P As Point In {New Point(Bounds.Width - 3, Bounds.Height - 3), New Point(Bounds.Width \ 2, Bounds.Height \ 2)}
                Assert.Equal(Curve.GetPixel(P.X, P.Y), Image.GetPixel(Bounds.X + P.X, Bounds.Y + P.Y))
            Next
        End Using
    End Sub
End Class
