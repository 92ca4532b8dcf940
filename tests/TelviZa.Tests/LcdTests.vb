Imports System.Drawing
Imports System.Reflection
Imports TelviZa

''' <summary>
''' Each model's LCD as MainForm shows it: the frames that the model's decoder makes of the reads
''' (as in SerialDeviceTests) become its Data in turn, and it is drawn to an image.
''' </summary>
Public Class LcdTests
    Inherits AppState

    Public Sub New()
        Program.Start()
    End Sub

    ''' <summary>
    ''' A part of the LCD (x, y, width, height in pixels) after the reads looks as after the twin
    ''' reads: a 4075 secondary with three decimals, or in exponent form, shows as rounded to five
    ''' digits; a 4075 reading past five digits as overload; a 1670 overload beside a secondary
    ''' reading as beside an overloaded one; a 3445 negative overload as a positive one; an 8005
    ''' Min hold, or a Max hold entered again, starts at the live reading; a 3440 BT3 MinMax
    ''' frame's fourth line shows its minimum, whatever the average.
    ''' </summary>
    <Theory>
    <InlineData("TelviZa_4075", "M +230.01 V AC" & vbCrLf & "S +1234.567 Hz" & vbCrLf, "M +230.01 V AC" & vbCrLf & "S +1234.6 Hz" & vbCrLf, 0, 0, 236, 153)>
    <InlineData("TelviZa_4075", "M +230.01 V AC" & vbCrLf & "S +0.00001 Hz" & vbCrLf, "M +230.01 V AC" & vbCrLf & "S +0 Hz" & vbCrLf, 0, 0, 236, 153)>
    <InlineData("TelviZa_4075", "+5000000000000 Hz FREQ" & vbCrLf, "+700000000 OHM" & vbCrLf, 17, 41, 123, 44)>
    <InlineData("TelviZa_1670", "D5 00 00 11 00 00 00 00 00 82 21 70 0A BC 9E 4E 00 00 00 00 7F 00", "D5 00 00 11 07 00 00 00 00 82 21 70 0A BC 9E 4E 00 00 00 00 7F 00", 18, 35, 125, 50)>
    <InlineData("TelviZa_3445", "D5 F0 00 00 02 0B 0A 00 0B 03 01 00 80 50 00 0D", "D5 F0 00 00 02 0B 0A 00 0B 03 01 00 00 50 00 0D", 30, 30, 206, 75)>
    <InlineData("TelviZa_8005", "18*A5 1B A5 02 A5 05 A5 30 A5 0D 06 54 00 0B|18*A5 1B A5 02 A5 05 A5 30 A5 0D 07 02 00 0B", "18*A5 1B A5 02 A5 30 A5 0D 06 54 00 0B", 0, 66, 236, 55)>
    <InlineData("TelviZa_8005", "18*A5 1B A5 02 A5 04 A5 30 A5 0D 09 12 00 0B|18*A5 1B A5 02 A5 0E A5 30 A5 0D 06 54 00 0B|18*A5 1B A5 02 A5 04 A5 30 A5 0D 06 54 00 0B", "18*A5 1B A5 02 A5 30 A5 0D 06 54 00 0B", 0, 66, 236, 55)>
    <InlineData("TelviZa_3440_BT3", "A0 81 02 00 00 00 80 3F 00 00 00 40 00 00 C0 3F 00 00 00 3F 00 00 C0 40 00 36 56 20 20 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 24 06 15 12 30 45 00 00 A1", "A0 81 02 00 00 00 80 3F 00 00 00 40 00 00 00 3F 00 00 00 3F 00 00 C0 40 00 36 56 20 20 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 24 06 15 12 30 45 00 00 A1", 45, 91, 150, 14)>
    Public Sub ReadsShowAsTheirTwins(ByVal Model As String, ByVal Reads As String, ByVal Twin As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Dim Region As New Rectangle(X, Y, Width, Height)
        Assert.Equal(Pixels(Show(Model, Twin), Region), Pixels(Show(Model, Reads), Region))
    End Sub

    ''' <summary>
    ''' A 3440 BT3 AC+DC frame (three readings) takes the three-line layout, which starts its
    ''' lower lines at 37 pt; the four-line one starts them at 45 pt.
    ''' </summary>
    <Fact>
    Public Sub ThreeReadingsTakeTheThreeLineLayout()
        Dim Left As Integer() = Pixels(Show("TelviZa_3440_BT3", "A0 84 15 00 B6 F3 9D 3F 00 00 C0 40 00 00 00 40 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 A1"), New Rectangle(48, 62, 7, 45))
        Assert.Contains(Left, Function(P) Color.FromArgb(P).R > 128)
    End Sub

    ''' <summary>
    ''' A 4960 thermocouple reading of -100.0 °C keeps its minus sign.
    ''' </summary>
    <Fact>
    Public Sub ColdThermocoupleReadingKeepsItsSign()
        Dim Constructor As ConstructorInfo = SerialDeviceTests.SelectModel("TelviZa_4960")
        Dim Meter As Devices.Device = DirectCast(Constructor.Invoke({App.SelectedDevice.PreProcessData(SerialDeviceTests.Bytes("FF FF 5F 00 FA FC 18 00 00 00 00 00 00 00 00 00 AA"))}), Devices.Device)
        Assert.Equal("-100", Program.Call(New UI.LCD.TelviZa_4960(), "FormatValue", Meter.Secondary.Value, False))
    End Sub

    ''' <summary>
    ''' Selects the model, sets each frame its decoder makes of the reads ("|" between them) as
    ''' the Data of one LCD of the model, as MainForm does, and draws the LCD.
    ''' </summary>
    Private Shared Function Show(ByVal Model As String, ByVal Reads As String) As Bitmap
        Dim Constructor As ConstructorInfo = SerialDeviceTests.SelectModel(Model)
        Using Lcd As UI.LCD.LcdBase = DirectCast(Activator.CreateInstance(GetType(App).Assembly.GetType("TelviZa.UI.LCD." & Model)), UI.LCD.LcdBase)
            Dim Image As New Bitmap(Lcd.Width, Lcd.Height)
            For Each Read As String In Reads.Split("|"c)
                Dim Frame() As Byte = App.SelectedDevice.PreProcessData(SerialDeviceTests.Bytes(Read))
                If Frame Is Nothing Then Continue For
                Lcd.Data = DirectCast(Constructor.Invoke({Frame}), Devices.Device)
                App.LastFrame = Lcd.Data
                Lcd.DrawToBitmap(Image, New Rectangle(0, 0, Lcd.Width, Lcd.Height))
            Next
            Return Image
        End Using
    End Function

    ''' <summary>
    ''' The colours of the region's pixels, row by row.
    ''' </summary>
    Private Shared Function Pixels(ByVal Image As Bitmap, ByVal Region As Rectangle) As Integer()
        Using Image
            Return (From Y In Enumerable.Range(Region.Top, Region.Height) From X In Enumerable.Range(Region.Left, Region.Width) Select Image.GetPixel(X, Y).ToArgb()).ToArray()
        End Using
    End Function
End Class
