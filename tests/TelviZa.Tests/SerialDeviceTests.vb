Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports TelviZa

''' <summary>
''' Each model's decoder as Serial.HandleDataReceived drives it: every read goes through
''' PreProcessData of App.SelectedDevice, and what that returns through the model's public
''' New(Byte()). Reads are separated by "|"; a read is hex bytes ("N*" in front repeats them N
''' times), or text when it ends in CR LF.
''' </summary>
Public Class SerialDeviceTests
    Inherits AppState

    ''' <summary>
    ''' Frames decoded as Serial decodes them, handed to MainForm as the connection raises them: the
    ''' first starts the store of its unit, the next ones show in the model's LCD, the labels and
    ''' the list.
    ''' </summary>
    <Fact>
    Public Sub DecodedFramesShowInTheModelsLcdLabelsAndList()
        Program.Start()
        Dim Constructor As ConstructorInfo = SelectModel("TelviZa_4090")
        App.LastUnit = Nothing
        Using Form As New UI.MainForm()
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Dim Meter As Devices.Device = Nothing
            For Each Read As String In {"30 33 31 34 31 35 3B 30 30 30 3A 30 0D 0A", "30 31 32 33 34 35 3B 30 30 30 3A 30 0D 0A", "30 33 31 34 31 35 3B 30 30 30 3A 30 0D 0A"}
                Meter = DirectCast(Constructor.Invoke({App.SelectedDevice.PreProcessData(Bytes(Read))}), Devices.Device)
                Program.Call(Form, "Connection_DataReceived", Nothing, New Connection.DataReceivedEventArgs(Meter))
            Next

            Dim Lcd As UI.LCD.LcdBase = DirectCast(Program.Member(Form, "Lcd"), UI.LCD.LcdBase)
            Assert.IsType(Of UI.LCD.TelviZa_4090)(Lcd)
            Assert.Same(Meter, Lcd.Data)
            Assert.Equal("3.1415 V", DirectCast(Program.Member(Form, "lblCurrent"), Label).Text)
            Assert.Equal("1.235 V", DirectCast(Program.Member(Form, "lblMin"), Label).Text)
            Assert.Equal(2, DirectCast(Program.Member(Form, "lvLog"), ListView).Items.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The sample frames of each model. Further rows: a 2040 frame read together with the next
    ''' frame's start, and one after a stray byte; two 3315 frames in one read; a 4000 leading
    ''' digit 7; 3442 and 3445 frames with a blank digit 0D; a 3440 BT3 frame read together with
    ''' the next frame's first byte; a 4075 resistance above the continuity limit; a 1670 frame
    ''' whose tail byte is D5, read together with the next frame. The 8005 decodes once it holds
    ''' more than 206 bytes, all its messages merged into one reading.
    ''' </summary>
    <Theory>
    <InlineData("TelviZa_2025", "2B 31 32 33 34 20 31 30 00 00 80 00 0D 0A|2D 30 35 36 37 20 32 10 00 40 80 00 0D 0A|2B 30 31 32 33 20 32 20 00 20 20 00 0D 0A", "1.234 V|-5.67 mV|1.23 kΩ")>
    <InlineData("TelviZa_2025_A", "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A|2D 30 35 36 37 20 31 10 00 40 80 05 0D 0A", "12.34 V|-56.7 mV")>
    <InlineData("TelviZa_2035", "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A|2D 30 35 36 37 20 31 10 00 40 80 05 0D 0A", "12.34 V|-56.7 mV")>
    <InlineData("TelviZa_2040", "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A|2D 30 35 36 37 20 31 10 00 40 80 05 0D 0A", "12.34 V|-56.7 mV")>
    <InlineData("TelviZa_2040", "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A 2D 30 35|36 37 20 31 10 00 40 80 05 0D 0A", "12.34 V|-56.7 mV")>
    <InlineData("TelviZa_2040", "30 2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A", "12.34 V")>
    <InlineData("TelviZa_3315", "31 31 32 33 34 3B 30 30 3A 0D 0A|31 31 32 33 34 3B 30 30 3A 0D 0A|31 30 35 36 37 33 30 30 32 0D 0A|31 30 35 36 37 33 30 30 32 0D 0A", "1.234 V|0.567 kΩ")>
    <InlineData("TelviZa_3315", "2*31 31 32 33 34 3B 30 30 3A 0D 0A", "1.234 V")>
    <InlineData("TelviZa_3415", "16 20 3A 4B 5D 68 7F 84 9E A0 B0 C0 D2 E0 F0|16 21 3A 4A 5D 69 7F 84 9E A0 B1 C0 D2 E0 F0", "1.234 V|-12.34 mV")>
    <InlineData("TelviZa_3430", "B0 B3 31 34 31 B5 3B B0 B0 B0 BA B0 0D 8A|31 B0 31 32 B3 34 B3 B0 B0 B0 32 B0 0D 8A", "3.1415 V|0.1234 kΩ")>
    <InlineData("TelviZa_4090", "30 33 31 34 31 35 3B 30 30 30 3A 30 0D 0A|31 30 31 32 33 34 33 30 30 30 32 30 0D 0A", "3.1415 V|0.1234 kΩ")>
    <InlineData("TelviZa_4000", "A0 01 00 00 01 02 03 04 05 00 00 00 00 00|A2 08 00 00 00 04 07 00 00 00 00 00 00 00|A2 00 01 10 02 03 00 00 00 00 05 00 00 00", "1.2345 V|4.7 kΩ|230 V, 50 Hz")>
    <InlineData("TelviZa_4000", "A0 01 00 00 07 02 03 04 05 00 00 00 00 00", "7.2345 V")>
    <InlineData("TelviZa_4390", "A5 A5 06 D5 1B 2F 07 00 04 00|A5 A5 86 55 9B 2F 07 80 04 00", "1.234 V|-12.34 mV")>
    <InlineData("TelviZa_4960", "FF FF 5F 00 FA 00 E6 00 00 00 00 00 00 00 00 00 AA", "25 °C, 23 °C")>
    <InlineData("TelviZa_3440_BT3", "A0 80 02 00 B6 F3 9D 3F 00 00 C0 40 36 56 20 20 00 24 06 15 12 30 45 00 00 00 A1|A0 80 04 00 00 E0 92 45 00 60 6A 47 36 30 6B 20 00 24 06 15 12 30 45 00 00 00 A1", "1.234 V|4.7 kΩ")>
    <InlineData("TelviZa_3440_BT3", "A0 80 02 00 B6 F3 9D 3F 00 00 C0 40 36 56 20 20 00 24 06 15 12 30 45 00 00 00 A1 A0|80 04 00 00 E0 92 45 00 60 6A 47 36 30 6B 20 00 24 06 15 12 30 45 00 00 00 A1", "1.234 V|4.7 kΩ")>
    <InlineData("TelviZa_4075", "+1.2345 V DC" & vbCrLf & "|-0.012345 mV DC" & vbCrLf & "|+470.00 OHM" & vbCrLf & "|M +230.01 V AC" & vbCrLf & "S +50.00 Hz" & vbCrLf, "1.2345 V|-12.345 mV|470 Ω|230.01 V, 50 Hz")>
    <InlineData("TelviZa_4075", "+700.00 OHM" & vbCrLf, "700 Ω")>
    <InlineData("TelviZa_3442", "D5 F0 00 00 02 05 04 03 02 01 03 01 00 00 50 0D", "1.2345 V")>
    <InlineData("TelviZa_3442", "D5 F0 00 00 02 05 04 03 02 0D 03 01 00 00 50 0D|D5 F0 00 00 02 05 04 03 02 01 03 01 00 00 50 0D", "0.2345 V|1.2345 V")>
    <InlineData("TelviZa_3445", "D5 F0 00 00 02 04 03 02 01 03 01 00 00 50 00 0D", "1.234 V")>
    <InlineData("TelviZa_3445", "D5 F0 00 00 02 04 03 02 0D 03 01 00 00 50 00 0D|D5 F0 00 00 02 04 03 02 01 03 01 00 00 50 00 0D", "0.234 V|1.234 V")>
    <InlineData("TelviZa_1670", "D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 7F 00", "1.234 V")>
    <InlineData("TelviZa_1670", "D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 7F D5 D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 7F 00|D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 7F 00", "1.234 V|1.234 V")>
    <InlineData("TelviZa_8005", "18*A5 1B A5 02 A5 30 A5 0D 06 54 00 0B|18*A5 1C A5 03 A5 4C A5 0D 09 12 00 0B", "65.4 dBA|91.2 dBC")>
    Public Sub SampleFramesGiveTheirReadings(ByVal Model As String, ByVal Reads As String, ByVal Readings As String)
        Assert.Equal(Readings.Split("|"c), Receive(SelectModel(Model), Reads))
    End Sub

    ''' <summary>
    ''' One frame each model rejects, then a good one. The 3440 BT3 frame has an unknown content
    ''' byte; the 1670 frame is a 17-byte Multi_RCD payload, which carries no sub-mode byte.
    ''' </summary>
    <Theory>
    <InlineData("TelviZa_2025", "2B 31 32 33 34 21 31 30 00 00 80 00 0D 0A", True, "2B 31 32 33 34 20 31 30 00 00 80 00 0D 0A", "1.234 V")>
    <InlineData("TelviZa_2025_A", "2B 31 32 33 20 32 30 00 00 80 80 0D 0A", False, "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A", "12.34 V")>
    <InlineData("TelviZa_2035", "2B 31 32 33 20 32 30 00 00 80 80 0D 0A", False, "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A", "12.34 V")>
    <InlineData("TelviZa_2040", "2B 31 32 33 20 32 30 00 00 80 80 0D 0A", False, "2B 31 32 33 34 20 32 30 00 00 80 80 0D 0A", "12.34 V")>
    <InlineData("TelviZa_3315", "31 31 32 33 34 3B 30 30 7A 0D 0A|31 31 32 33 34 3B 30 30 7A 0D 0A", True, "31 31 32 33 34 3B 30 30 3A 0D 0A|31 31 32 33 34 3B 30 30 3A 0D 0A", "1.234 V")>
    <InlineData("TelviZa_3415", "16 20 3A 4B 5D 68 7F 84 9E A0 B0 C0 D2 E0 00", False, "16 20 3A 4B 5D 68 7F 84 9E A0 B0 C0 D2 E0 F0", "1.234 V")>
    <InlineData("TelviZa_3430", "B0 33 31 34 31 B5 3B B0 B0 B0 BA B0 0D 8A", True, "B0 B3 31 34 31 B5 3B B0 B0 B0 BA B0 0D 8A", "3.1415 V")>
    <InlineData("TelviZa_4090", "30 33 31 34 31 35 3B 30 30 30 3A 40 0D 0A", True, "30 33 31 34 31 35 3B 30 30 30 3A 30 0D 0A", "3.1415 V")>
    <InlineData("TelviZa_4000", "A0 81 00 00 01 02 03 04 05 00 00 00 00 00", True, "A0 01 00 00 01 02 03 04 05 00 00 00 00 00", "1.2345 V")>
    <InlineData("TelviZa_4390", "A5 A5 06 FF 1B 2F 07 00 04 00", True, "A5 A5 06 D5 1B 2F 07 00 04 00", "1.234 V")>
    <InlineData("TelviZa_4960", "FF FF 5F 00 FA 00 E6 00 00 00 00 00 00 00 00 00 AB", True, "FF FF 5F 00 FA 00 E6 00 00 00 00 00 00 00 00 00 AA", "25 °C, 23 °C")>
    <InlineData("TelviZa_3440_BT3", "A0 85 04 00 00 E0 92 45 00 60 6A 47 36 30 6B 20 00 24 06 15 12 30 45 00 00 00 A1", True, "A0 80 02 00 B6 F3 9D 3F 00 00 C0 40 36 56 20 20 00 24 06 15 12 30 45 00 00 00 A1", "1.234 V")>
    <InlineData("TelviZa_4075", "+1.234 V XX" & vbCrLf, True, "+1.2345 V DC" & vbCrLf, "1.2345 V")>
    <InlineData("TelviZa_3442", "D5 F0 00 00 02 05 04 03 02 01 03 0F 00 00 50 0D", True, "D5 F0 00 00 02 05 04 03 02 01 03 01 00 00 50 0D", "1.2345 V")>
    <InlineData("TelviZa_3445", "D5 F0 00 00 02 04 03 02 01 03 0F 00 00 50 00 0D", True, "D5 F0 00 00 02 04 03 02 01 03 01 00 00 50 00 0D", "1.234 V")>
    <InlineData("TelviZa_1670", "D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 FD 00", True, "D5 00 00 11 00 00 00 00 00 02 21 FA 0A BC 9E 4E 00 00 00 00 7F 00", "1.234 V")>
    <InlineData("TelviZa_8005", "210*00", False, "18*A5 1B A5 02 A5 30 A5 0D 06 54 00 0B", "65.4 dBA")>
    Public Sub MalformedFrameIsRejectedAndTheNextDecodes(ByVal Model As String, ByVal Bad As String, ByVal AsUnknownData As Boolean, ByVal Good As String, ByVal Reading As String)
        Dim Constructor As ConstructorInfo = SelectModel(Model)
        If AsUnknownData Then
            ' Serial counts these towards the unknown-data dialog.
            Dim Thrown As TargetInvocationException = Assert.Throws(Of TargetInvocationException)(Sub() Receive(Constructor, Bad))
            Assert.IsType(Of Devices.UnknownDataException)(Thrown.InnerException)
        Else
            Assert.Empty(Receive(Constructor, Bad))
        End If
        Assert.Equal({Reading}, Receive(Constructor, Good))
    End Sub

    ''' <summary>
    ''' A 3440 BT3 MinMax frame gives its reading, maximum, average and minimum, the four lines of
    ''' its LCD.
    ''' </summary>
    <Fact>
    Public Sub Bt3MinMaxFrameGivesMaximumAverageAndMinimum()
        Dim Constructor As ConstructorInfo = SelectModel("TelviZa_3440_BT3")
        Dim Meter As Devices.Device = DirectCast(Constructor.Invoke({App.SelectedDevice.PreProcessData(Bytes("A0 81 02 00 00 00 80 3F 00 00 00 40 00 00 C0 3F 00 00 00 3F 00 00 C0 40 00 36 56 20 20 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 24 06 15 12 30 45 00 00 A1"))}), Devices.Device)
        Assert.Equal({1.0, 2.0, 1.5, 0.5}, {Meter.Primary.UnitValue, Meter.Secondary.UnitValue, Meter.Tertiary.UnitValue, Meter.Quaternary.UnitValue})
    End Sub

    ''' <summary>
    ''' A 3440 BT3 reading in the frame's milliamperes keeps its value in amperes for the
    ''' statistics and the chart; so do the 470 nF of a relative capacitance frame's other two
    ''' values, and a 1670 secondary (MAX) reading in the primary's millivolts.
    ''' </summary>
    <Fact>
    Public Sub PrefixedReadingsGiveTheirValuesInBaseUnits()
        Dim Constructor As ConstructorInfo = SelectModel("TelviZa_3440_BT3")
        Dim Frame() As Byte = App.SelectedDevice.PreProcessData(Bytes("A0 80 08 00 E3 A5 BB C1 00 00 70 42 36 30 6D 41 00 24 06 15 12 30 45 00 00 00 A1"))
        Dim Meter As Devices.Device = DirectCast(Constructor.Invoke({Frame}), Devices.Device)
        Assert.Equal("m", Meter.Primary.Range)
        Assert.Equal(-0.023456, Meter.Primary.UnitValue, 6)

        Frame = App.SelectedDevice.PreProcessData(Bytes("A0 82 05 00 00 00 EB 43 00 00 EB 43 00 00 EB 43 00 80 BB 45 20 20 6E 46 00 24 06 15 12 30 45 00 00 00 A1"))
        Meter = DirectCast(Constructor.Invoke({Frame}), Devices.Device)
        For Each Value As Devices.SampleData In {Meter.Secondary, Meter.Tertiary}
            Assert.Equal("470 nF", Value.Value & " " & Value.Range & Value.Unit)
            Assert.Equal(0.00000047, Value.UnitValue, 12)
        Next

        Constructor = SelectModel("TelviZa_1670")
        Frame = App.SelectedDevice.PreProcessData(Bytes("D5 00 00 11 B0 00 00 00 00 82 21 FA 0A BC 9E 4E 00 00 01 00 7F 00"))
        Meter = DirectCast(Constructor.Invoke({Frame}), Devices.Device)
        Assert.Equal("m", Meter.Secondary.Range)
        Assert.Equal(0.0001, Meter.Secondary.UnitValue, 9)
    End Sub

    ''' <summary>
    ''' Selects the model as the device dialog does and returns the frame constructor Serial uses.
    ''' </summary>
    Friend Shared Function SelectModel(ByVal Model As String) As ConstructorInfo
        Dim Constructor As ConstructorInfo = GetType(App).Assembly.GetType("TelviZa.Devices." & Model).GetConstructor({GetType(Byte())})
        App.SelectedDevice = DirectCast(Constructor.Invoke({New Byte() {}}), Devices.Device)
        Return Constructor
    End Function

    ''' <summary>
    ''' Text when the read ends in CR LF, else hex bytes, repeated when "N*" stands in front.
    ''' </summary>
    Friend Shared Function Bytes(ByVal Read As String) As Byte()
        If Read.EndsWith(vbCrLf) Then Return System.Text.Encoding.ASCII.GetBytes(Read)
        Dim Times As String() = Read.Split("*"c)
        If Times.Length = 2 Then Return Enumerable.Repeat(Bytes(Times(1)), CInt(Times(0))).SelectMany(Function(b) b).ToArray()
        Return Read.Split(" "c).Select(Function(x) Convert.ToByte(x, 16)).ToArray()
    End Function

    ''' <summary>
    ''' The readings the reads give, as "value prefix+unit", with ", " and the secondary one where
    ''' the frame has a secondary unit.
    ''' </summary>
    Private Shared Function Receive(ByVal Constructor As ConstructorInfo, ByVal Reads As String) As List(Of String)
        Dim Readings As New List(Of String)
        For Each Read As String In Reads.Split("|"c)
            Dim Frame() As Byte = App.SelectedDevice.PreProcessData(Bytes(Read))
            If Frame Is Nothing Then Continue For
            Dim Meter As Devices.Device = DirectCast(Constructor.Invoke({Frame}), Devices.Device)
            Dim Shown As String = Meter.Primary.Value.ToString(CultureInfo.InvariantCulture) & " " & If(Meter.Primary.Range, "").Trim() & Meter.Primary.Unit
            If Meter.Secondary.Unit IsNot Nothing Then Shown &= ", " & Meter.Secondary.Value.ToString(CultureInfo.InvariantCulture) & " " & If(Meter.Secondary.Range, "").Trim() & Meter.Secondary.Unit
            Readings.Add(Shown)
        Next
        Return Readings
    End Function
End Class
