Imports System.Drawing
Imports System.Windows.Forms
Imports TelviZa

''' <summary>
''' The log list and the chart as readings reach MainForm the way the connection hands them over.
''' </summary>
Public Class ViewTests
    Inherits SimulatorForm

    ''' <summary>
    ''' Feeds forty readings rising evenly from 0.025 to 1, so every test starts with forty log
    ''' rows.
    ''' </summary>
    Public Sub New()
        For I As Integer = 1 To 40
            Feed(I / 40)
        Next
    End Sub

    <Fact>
    Public Sub LogScrollsToTheNewestRow()
        Dim Log As ListView = DirectCast(Program.Member(Form, "lvLog"), ListView)
        Assert.Equal(40, Log.Items.Count)
        ' A top row past index 0 means the list has scrolled down toward the newest rows instead
        ' of staying at the first.
        Assert.True(Log.TopItem.Index > 0)
    End Sub

    ''' <summary>
    ''' A selection as narrow as one sample clears the chart, which cannot plot it.
    ''' </summary>
    <Theory>
    <InlineData(60, New Integer() {1, 2, 3, 4, 5})>
    <InlineData(11, New Integer() {1})>
    Public Sub DetailZoomSelectsItsRowsAndShowsThemInTheLog(ByVal Right As Integer, ByVal Rows As Integer())
        Dim Chart As Object = Program.Member(Form, "Chart")
        ' Drag positions are measured from the plot's left edge, so they do not depend on any
        ' margin around it.
        Dim Left As Integer = DirectCast(Program.Member(Chart, "ChartBounds"), Rectangle).Left
        ' The drag starts 10 pixels into the plot: ending at 60 spans five rows, ending at 11 a
        ' single row.
        Program.Call(Chart, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Left + 10, 20, 0))
        Program.Call(Chart, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Left + Right, 20, 0))

        Dim Log As ListView = DirectCast(Program.Member(Form, "lvLog"), ListView)
        Assert.Equal(Rows, Log.SelectedIndices.Cast(Of Integer)().ToArray())
        ' Zooming scrolls the log back so its first row is on top.
        Assert.Equal(0, Log.TopItem.Index)
        Assert.Equal(Rows.Length > 1, Program.Member(Chart, "ChartImage") IsNot Nothing)
    End Sub

    <Fact>
    Public Sub CopiedChartImageShowsTheCurve()
        Dim Chart As Object = Program.Member(Form, "Chart")
        Dim Bounds As Rectangle = DirectCast(Program.Member(Chart, "ChartBounds"), Rectangle)
        Dim Curve As Bitmap = DirectCast(Program.Member(Chart, "ChartImage"), Bitmap)
        ' ChartImage holds only the plot, so each of its pixels appears in the copy shifted by the
        ' plot's Bounds position.
        Using Image As Bitmap = DirectCast(Program.Call(Chart, "CreateImage"), Bitmap)
            For Each P As Point In {New Point(Bounds.Width - 3, Bounds.Height - 3), New Point(Bounds.Width \ 2, Bounds.Height \ 2)}
                Assert.Equal(Curve.GetPixel(P.X, P.Y), Image.GetPixel(Bounds.X + P.X, Bounds.Y + P.Y))
            Next
        End Using
    End Sub
End Class
