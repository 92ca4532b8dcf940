' Drives a handheld multimeter over a serial link. It assembles received byte chunks into whole
' measurement frames, decodes each frame into up to four readings with units, prefixes and status
' flags, and sends remote-control key commands from menu items. PreProcessData collects bytes in
' Buffer and hands out one frame per call, sized by the content code in the frame's second byte;
' ApplyData then decodes that frame from RawData. ApplyData calls ProcessRangeUnit first, which
' sets the units and the AC, DC, Diode and Beep flags, and then calls PostProcessData once per
' reading, Primary first so the other readings can copy its final unit. Commands are short frames
' bracketed by 0xB0 and 0xB1.
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports System.Data
Imports System.IO


Namespace Devices
Public Class TelviZa_3440_BT3
    Inherits Device

#Region "Remote Control Menu"
    ''' <summary>
    ''' The menu items are created once per instance and reused on every menu build; WithEvents lets
    ''' the Handles clauses below wire their Click and Popup events.
    ''' </summary>
    Private WithEvents miRoot As New MenuItem
    Private WithEvents miHold As New MenuItem
    Private WithEvents miMinMax As New MenuItem
    Private WithEvents miRelative As New MenuItem
    Private WithEvents miPeak As New MenuItem
    Private WithEvents miRange As New MenuItem
    Private WithEvents miReplaceMode As New MenuItem
    Private WithEvents miGraphMode As New MenuItem
#End Region

    Private WithEvents miDownloadData As New MenuItem

    ''' <summary>
    ''' Content code found in the second frame byte, RawData(1). It fixes both the frame length in
    ''' PreProcessData and the byte offsets that ApplyData reads the floats from.
    ''' </summary>
    Private Enum FrameContent As Byte
        Normal = &H80 ' Value
        MinMax = &H81 ' Value + Min + Max 
        Relative = &H82 ' Value + Value
        PeakMinMax = &H83 ' Value + Peak+ + Peak-
        AcDc = &H84 ' AC + DC
        Frequency = &H86 ' Frequency + Duty cycle
    End Enum

    ''' <summary>
    ''' Measuring-function code found in the third frame byte, RawData(2). ProcessRangeUnit maps it
    ''' to unit, prefix and AC/DC flags, and PostProcessData reads it again to pick the prefix for
    ''' volts and amps.
    ''' </summary>
    Private Enum FrameUnit As Byte
        FrequencyRelative = &H0 ' Range&Unit = Value
        Voltage_AC = &H1
        Voltage_DC = &H2
        mVoltage_DC = &H3
        Resistance = &H4
        Capacity = &H5
        Temperature = &H6
        Current_DC = &H7
        mCurrent_DC = &H8
        µCurrent_DC = &H9
        mCurrent_420 = &HA
        mVoltage_AC = &HB
        Current_AC = &HC
        mCurrent_AC = &HD
        µCurrent_AC = &HE
        Diode_Voltage = &HF
        FrequencyDuty = &H10
        Voltage_AC_Lo = &H11
        Continuity = &H12
        Voltage_DCAC = &H15
        mVoltage_DCAC = &H16
        Current_DCAC = &H17
        mCurrent_DCAC = &H18
        µCurrent_DCAC = &H19
        FrequencyPeak = &H1F ' Range&Unit = Value
    End Enum

    ''' <summary>
    ''' Holds bytes received across calls of PreProcessData until a whole frame is there; bytes
    ''' beyond one frame stay here for the next call.
    ''' </summary>
    Private Buffer As New List(Of Byte)(Capacity:=58)

    ''' <summary>
    ''' Timestamp decoded from six BCD bytes of the frame; ApplyData does not assign it for AC/DC
    ''' frames.
    ''' </summary>
    Public DeviceDateTime As DateTime

    ''' <summary>
    ''' Four ASCII bytes from the frame with trailing NULs and spaces trimmed; PostProcessData
    ''' compares it to tell Celsius from Fahrenheit.
    ''' </summary>
    Public RangeUnitString As String
    ''' <summary>
    ''' Set by ProcessRangeUnit for peak frames.
    ''' </summary>
    Public Peak As Boolean

    Public Overrides Function CreateRemoteControlMenu() As MenuItem
        miRoot.Text = App.L("MainForm.Menu.Function.RemoteControl")
        miRoot.MenuItems.Clear()
        ' Clearing first keeps repeated calls from adding the same items twice; the "-" entry
        ' becomes a separator between the measuring keys and the two display modes.
        miRoot.MenuItems.AddRange(New MenuItem() {miHold, miMinMax, miRelative, miPeak, miRange, New MenuItem("-"), miReplaceMode, miGraphMode})

        SetText()

        Return miRoot
    End Function

    Public Overrides Function CreateReadInternalDeviceDataLoggerMenu() As MenuItem
        miDownloadData.Text = App.L("MainForm.Menu.Function.DataLogger")
        Return miDownloadData
    End Function

    ''' <summary>
    ''' The key labels are fixed English text, unlike the root and data-logger captions, which go
    ''' through App.L.
    ''' </summary>
    Private Sub SetText()
        miHold.Text = "Hold"
        miMinMax.Text = "MinMax"
        miRelative.Text = "Relative"
        miPeak.Text = "Peak"
        miRange.Text = "Range"
        miReplaceMode.Text = "Replace Mode"
        miGraphMode.Text = "Graph Mode"
    End Sub

    ''' <summary>
    ''' Wraps command bytes between the start byte 0xB0 and the end byte 0xB1, so the result is two
    ''' bytes longer than the input, e.g. {&amp;H92, &amp;H0} becomes {&amp;HB0, &amp;H92, &amp;H0,
    ''' &amp;HB1}.
    ''' </summary>
    Private Shared Shadows Function CreateDataSendFrame(ByVal CommandBytes As Byte()) As Byte()
        ' 0xB0 CommandBytes 0xB1

        Dim FrameData(CommandBytes.Length - 1 + 2) As Byte

        FrameData(0) = &HB0

        For i As Integer = 0 To CommandBytes.Length - 1
            FrameData(i + 1) = CommandBytes(i)
        Next

        ' With n command bytes at indexes 1 to n, index n + 1 is the last slot of the array.
        FrameData(CommandBytes.Length + 1) = &HB1

        Return FrameData
    End Function

    Private Sub miRoot_Popup(sender As Object, e As EventArgs) Handles miRoot.Popup

    End Sub

    Private Sub miHold_Click(sender As Object, e As EventArgs) Handles miHold.Click
        'Kurzer Beep, Anzeigebeleuchtung kurz an,aktueller Messwertbereich wird festgehalten,
        '"H" wird links im TelviZa®-Display angezeigt, bei MIN/MAX: Speichern angehalten,
        'Null-Nachführung abgeschaltet und Relativmessungsmodus, bei Leuchtröhrenmesser aktiv:
        'Messungsspeicher, Bereichsspeicher, Beleuchtung bleiben aktiv.
        'Anhalten der Dateneinspeicherung bei angeschlossener Datenauswertung,
        'Abschalten der Df/Duty cycle-, Peak-, Dmax/Dmin-, LPF-Funktionen
        Dim tmp_HOLD As Byte() = New Byte() {&HB0, &HA0, &H0, &HB1, &HB0, &H90, &H0, &HB1}
        ' Both frames go out in one write, the 0xA0 command first and then 0x90, each in the same
        ' start byte, code, zero parameter, end byte form.
        App.Connection.Write(tmp_HOLD)
    End Sub

    Private Sub miMinMax_Click(sender As Object, e As EventArgs) Handles miMinMax.Click
        ' A single four-byte frame: start byte, key code 0x91, zero parameter byte, end byte; the
        ' other key handlers differ only in the code.
        Dim tmp_MINMAX As Byte() = New Byte() {&HB0, &H91, &H0, &HB1}
        App.Connection.Write(tmp_MINMAX)
    End Sub

    Private Sub miRelative_Click(sender As Object, e As EventArgs) Handles miRelative.Click
        'Kurzer Beep, Anzeigebeleuchtung kurz an, wird neue Refferenz gesetzt, dort bleibt die
        'Anzeige, REL/ wird links im Display angezeigt. Durch erneutes drücken der "REL"-Taste
        'oder aufehmen einer weiteren Messung bzw. Messbereichswechsel erscheint die Gesamt-
        'abweichung. In Kombination mit MIN/MAX oder Peak: Relativen Wert des aktuellen
        'Messwerts anzeigen. In Kombination mit Dmax/Dmin: Erweiterung der Temperaturmessung,
        'Kelvin-Umrechung, Anzeige von Thermo-Kältegrößen
        'Abschalten der Df/Duty cycle-, LPF- Funktion
        Dim tmp_REL As Byte() = New Byte() {&HB0, &H92, &H0, &HB1}
        App.Connection.Write(tmp_REL)
    End Sub

    Private Sub miPeak_Click(sender As Object, e As EventArgs) Handles miPeak.Click
        'Kurzer Beep, Anzeigebeleuchtung kurz an, Aktivierung der Peak-Funktion, "PEAK" wird
        'links im TelviZa®-Display angezeigt, erfasst Kurzzeitwertspitzen mit einer minimalen
        'Dauer von 250µs. Kann mit MIN/MAX, Relative Messung, AC/DC Zweitfunktion aktiv sein.
        'Abschalten der Rel-, Df/Duty cycle, AC/DC & LPF-Funktionen
        Dim tmp_PEAK As Byte() = New Byte() {&HB0, &H93, &H0, &HB1}
        App.Connection.Write(tmp_PEAK)
    End Sub

    Private Sub miRange_Click(sender As Object, e As EventArgs) Handles miRange.Click
        'Kurzer Beep, Anzeigebeleuchtung kurz an, Aktivierung der voreingestellten Messbereichswerte
        'Suche oder Maximalmessbereich aktiv, Hinweisanzeige "RANGE" links im Display
        'Abschaltung der Datenspeicherung kosten Zustände von MIN/MAX, Relativtest und Spitzen-
        'anzeige, Abschalten DFfb cycle und LPF Funktion.
        Dim tmp_RANGE As Byte() = New Byte() {&HB0, &H94, &H0, &HB1}
        App.Connection.Write(tmp_RANGE)
    End Sub

    Private Sub miReplaceMode_Click(sender As Object, e As EventArgs) Handles miReplaceMode.Click
        'Aktivierung der Hauptwert-Anzeigeumkehr, Datenausertung/Displayanzeige ist auf dem Kopf
        'stehend
        Dim tmp_REPLACEMODE As Byte() = New Byte() {&HB0, &H97, &H0, &HB1}
        App.Connection.Write(tmp_REPLACEMODE)
    End Sub

    Private Sub miGraphMode_Click(sender As Object, e As EventArgs) Handles miGraphMode.Click
        'Aktivierung der Graph-Funktion - Grafische Anzeigen mit nun abweichenden Speicher-
        'und Übermittlungsraten, nicht peakkompatibel
        'https://telviza.de/product/telviza-3440-bt3-digitales-bluetooth-handmultimeter_1593
        Dim tmp_GRAPHMODE As Byte() = New Byte() {&HB0, &H98, &H0, &HB1}
        App.Connection.Write(tmp_GRAPHMODE)
    End Sub

    Private Sub miDownloadData_Click(sender As Object, e As EventArgs) Handles miDownloadData.Click
        Dim tmp_DOWNLOADDATA As Byte() = New Byte() {&HB0, &H91}
    End Sub

    Public Sub New(Data As Byte())
        MyBase.New(Data)
    End Sub

    ''' <summary>
    ''' Fixed description of the meter: model, chipset, device kind, serial line settings and which
    ''' driver installer to offer.
    ''' </summary>
    Public Overrides Sub ApplyInfo()
        Model = "TelviZa 3440 BT3"
        Chipset = "DT9989"
        Type = DeviceType.HandDMM
        Connection = ConnectionType.Serial
        PacketSize = 0
        ' Speed, data bits, parity and stop bits in one string, in that order.
        ComSettings = "19230,8,N,1"
        ' IntPtr.Size is 8 only in a 64-bit process, which picks the x64 installer, e.g.
        ' Driver\TelviZa_3440_BT3\CP210xVCPInstaller_x64.exe.
        If IntPtr.Size = 8 Then
            Driver = Path.Combine(Path.Combine("Driver", "TelviZa_3440_BT3"), "CP210xVCPInstaller_x64.exe")
        Else
            Driver = Path.Combine(Path.Combine("Driver", "TelviZa_3440_BT3"), "CP210xVCPInstaller_x86.exe")
        End If
    End Sub

    ''' <summary>
    ''' Decodes the frame in RawData. Byte 1 selects the layout, byte 2 the measuring function and
    ''' byte 3 the status bits; readings are 4-byte floats at layout-dependent offsets, e.g. a
    ''' Normal frame has the reading at 4, the overload limit at 8, the range text at 12 and the
    ''' timestamp at 17.
    ''' </summary>
    Public Overrides Sub ApplyData()

        Try
            ' Frame Content
            Select Case CType(RawData(1), FrameContent)
                ' Validation only: any code outside the six known ones stops decoding before any
                ' offset is read.
                Case FrameContent.Normal, FrameContent.MinMax, FrameContent.Relative, FrameContent.PeakMinMax, FrameContent.Frequency
                    Exit Select
                Case FrameContent.AcDc
                    Exit Select
                Case Else
                    Throw New UnknownDataException("Unknown frame content: 0x" + RawData(1).ToString("X2"), RawData)
            End Select

            ' Primary Value ( Always present )
            Select Case CType(RawData(1), FrameContent)
                Case FrameContent.Normal,
                        FrameContent.MinMax,
                        FrameContent.PeakMinMax,
                        FrameContent.Frequency

                    ' BitConverter reads the four bytes at offset 4 in the machine's byte order.
                    Primary.Value = BitConverter.ToSingle(RawData, 4)
                Case FrameContent.Relative,
                        FrameContent.AcDc

                    ' Relative and AC/DC frames put the main reading at 12, with further readings
                    ' at 8 and 4.
                    Primary.Value = BitConverter.ToSingle(RawData, 12)
            End Select

            ' Second Value
            Select Case CType(RawData(1), FrameContent)
                Case FrameContent.MinMax,
                     FrameContent.PeakMinMax,
                     FrameContent.Frequency

                    ' For Frequency frames this float is the duty cycle as a fraction, which
                    ' ApplyData multiplies by 100 further down.
                    Secondary.Value = BitConverter.ToSingle(RawData, 8)
                    Secondary.IsSet = True
                Case FrameContent.Relative,
                     FrameContent.AcDc

                    Secondary.Value = BitConverter.ToSingle(RawData, 8)
                    Secondary.IsSet = True
            End Select

            ' Tertiary Value
            Select Case CType(RawData(1), FrameContent)
                ' Normal and Frequency frames carry no third reading.
                Case FrameContent.Frequency, FrameContent.Normal
                    Exit Select
                Case FrameContent.MinMax,
                     FrameContent.PeakMinMax

                    ' The minimum: the fourth reading, below the average.
                    Quaternary.Value = BitConverter.ToSingle(RawData, 16)
                    Quaternary.IsSet = True
                Case FrameContent.Relative,
                     FrameContent.AcDc

                    ' Relative and AC/DC frames put their third reading at offset 4, in front of
                    ' the primary at 12.
                    Tertiary.Value = BitConverter.ToSingle(RawData, 4)
                    Tertiary.IsSet = True
            End Select

            ' For MinMax and PeakMinMax the Tertiary value, the average, is at offset 12.
            If RawData(1) = FrameContent.MinMax OrElse RawData(1) = FrameContent.PeakMinMax Then
                Tertiary.Value = BitConverter.ToSingle(RawData, 12)
                Tertiary.IsSet = True
            End If

            ' Overload
            Dim OverloadValue As Single = Single.NaN
            ' OverloadValue stays NaN for AC/DC and Frequency frames; the same limit is passed as
            ' OL to PostProcessData for every reading of the frame.
            Select Case CType(RawData(1), FrameContent)
                Case FrameContent.Normal
                    OverloadValue = BitConverter.ToSingle(RawData, 8)
                    Exit Select
                Case FrameContent.MinMax, FrameContent.PeakMinMax
                    OverloadValue = BitConverter.ToSingle(RawData, 20)
                    Exit Select
                Case FrameContent.Relative
                    OverloadValue = BitConverter.ToSingle(RawData, 16) ' Not Good
                    Exit Select
                Case FrameContent.AcDc
                    Exit Select
            End Select

            ' Date & Time
            Select Case CType(RawData(1), FrameContent)
                ' The six bytes from each offset are BCD year, month, day, hour, minute and
                ' second; AC/DC frames get no timestamp.
                Case FrameContent.Normal
                    DeviceDateTime = ReadDateTimeFrame(17)
                Case FrameContent.MinMax
                    DeviceDateTime = ReadDateTimeFrame(50)
                Case FrameContent.Relative
                    DeviceDateTime = ReadDateTimeFrame(25)
                Case FrameContent.PeakMinMax
                    DeviceDateTime = ReadDateTimeFrame(38)
                Case FrameContent.Frequency
                    DeviceDateTime = ReadDateTimeFrame(20)
            End Select

            ' Range & Unit ( only to read )
            Select Case CType(RawData(1), FrameContent)
                Case FrameContent.Normal
                    ' Only trailing NUL and space are trimmed, so a leading space survives, which
                    ' the degree check in PostProcessData relies on.
                    RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 12, 4).TrimEnd(ChrW(0), " "c)
                Case FrameContent.MinMax
                    RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 25, 4).TrimEnd(ChrW(0), " "c)
                Case FrameContent.Relative
                    RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 20, 4).TrimEnd(ChrW(0), " "c)
                Case FrameContent.PeakMinMax
                    RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 24, 4).TrimEnd(ChrW(0), " "c)
                Case FrameContent.Frequency
                    RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 16, 4).TrimEnd(ChrW(0), " "c)
            End Select

            ' Process Range/Unit
            ProcessRangeUnit(CType(RawData(2), FrameUnit), CType(RawData(1), FrameContent))

            ' Post Process Data
            PostProcessData(Primary, OverloadValue)

            ' Post Process Secondary/Tertiary
            If Secondary.IsSet Then
                ' PostProcessData scales by the unit, so the value takes Primary's unit first; the
                ' duty cycle keeps its "%".
                If CType(RawData(1), FrameContent) <> FrameContent.Frequency Then Secondary.Unit = Primary.Unit
                ' Runs after Primary, so the unit copied from Primary is already resolved, e.g.
                ' "°" has become "°C", and the degree lookup does not run a second time.
                PostProcessData(Secondary, OverloadValue)

                ' Special case for FrequencyDuty
                If CType(RawData(1), FrameContent) = FrameContent.Frequency Then
                    ' The duty cycle arrives as a fraction: e.g. 0.4999 becomes 49.99, and
                    ' UnitValue is rounded to two places to drop float noise such as 99.99100001.
                    Secondary.Value *= 100D

                    Secondary.UnitValue = Math.Round(Secondary.UnitValue * 100D, 2) ' 99.99100001
                    Secondary.Unit = "%"
                    ' Range and DecimalPos are overwritten because the automatic range choice in
                    ' PostProcessData worked on the fraction, not on the percentage.
                    Secondary.Range = ""
                    Secondary.DecimalPos = 2
                End If
            End If

            If Tertiary.IsSet Then
                ' Set before PostProcessData, which scales by the unit.
                Tertiary.Unit = Primary.Unit
                PostProcessData(Tertiary, OverloadValue)
            End If

            ' Quaternary takes the same path as Tertiary: it takes Primary's resolved unit before
            ' scaling.
            If Quaternary.IsSet Then
                Quaternary.Unit = Primary.Unit
                PostProcessData(Quaternary, OverloadValue)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Drops every buffered byte, so PreProcessData again accepts only a chunk starting with 0xA0.
    ''' </summary>
    Sub DeleteWrongDataOfBuffer()

        If Buffer.Count > 0 Then
            Buffer.Clear()
        End If

    End Sub


    ''' <summary>
    ''' Called with each received chunk; returns one complete frame, or Nothing while more bytes are
    ''' needed. A chunk arriving while the buffer is empty is dropped unless it starts with the
    ''' frame start byte 0xA0, so reception resynchronises on a frame start. E.g. a 40-byte chunk
    ''' starting A0 80 yields the 27-byte Normal frame and leaves 13 bytes buffered.
    ''' </summary>
    Public Overrides Function PreProcessData(Data As Byte()) As Byte()
        ' Is Buffer Empty & is a data frame?
        If Buffer.Count = 0 AndAlso Data(0) <> &HA0 Then Return Nothing

        ' Add new data to buffer
        Buffer.AddRange(Data)

        ' Data length must be at least 2 to continue
        If Buffer.Count < 2 Then Return Nothing

        ' Determinate full frame length
        Dim FrameLength As Integer
        ' The content code in the second byte decides the length, which counts both the 0xA0 start
        ' byte and the 0xA1 end byte.
        Select Case CType(Buffer(1), FrameContent)
            Case FrameContent.Normal
                FrameLength = 27
                Exit Select

            Case FrameContent.MinMax
                FrameLength = 59
                Exit Select

            Case FrameContent.Relative
                FrameLength = 35
                Exit Select
            Case FrameContent.PeakMinMax
                FrameLength = 47

                Exit Select
            Case FrameContent.AcDc
                FrameLength = 36

                Exit Select
            Case FrameContent.Frequency
                FrameLength = 30
                Exit Select
            Case Else
                ' Unknown content: everything buffered goes to the frame constructor, which
                ' rejects it as unknown data, and the buffer starts afresh.
                FrameLength = Buffer.Count
        End Select

        ' Buffer contains a full frame? Yes.
        If Buffer.Count < FrameLength Then Return Nothing

        ' Copy full frame from buffer
        Dim FrameBuffer = New Byte(FrameLength - 1) {}
        ' The frame is copied and not yet removed, so the end-byte check below can still hand out
        ' the whole buffer instead.
        Buffer.CopyTo(0, FrameBuffer, 0, FrameLength)

        ' A frame that does not end in 0xA1 is trash: everything buffered goes out with it.
        If FrameBuffer(FrameLength - 1) <> &HA1 Then
            FrameBuffer = Buffer.ToArray
            FrameLength = Buffer.Count
            Debugger.Break()
        End If

        ' Remove frame from buffer
        Buffer.RemoveRange(0, FrameLength)

        ' Only one frame is returned per call; any further complete frame stays in Buffer until
        ' the next call.
        Return FrameBuffer
    End Function

    ''' <summary>
    ''' Normalises one reading in place: chooses the prefix in Range, sets UnitValue, rounds to five
    ''' digits and fills DecimalPos and RawValue; ByRef writes the changes back into the caller's
    ''' variable. It reads RawData, RangeUnitString and Beep, so ProcessRangeUnit must already have
    ''' run for the current frame.
    ''' </summary>
    Private Sub PostProcessData(ByRef Data As SampleData, OL As Single)
        ' Set whenever the prefix is already settled; only readings still without a prefix get the
        ' automatic range choice further down.
        Dim SkipMultiplySetting As Boolean = False

        ' -- UNIT --

        ' Unit & Multiplier 
        Select Case Data.Unit
            ' These units reach the automatic range choice unless a prefix gets set below.
            Case "F", "Ω", "%", "Hz"
                ' Nothing to do!
                Exit Select
            ' Volts and amps take their prefix straight from the function code, so an AC, DC or
            ' DC+AC milli or micro function gets "m" or "µ" however it was reported.
            Case "V", "A" ' It its -AC +DC -DCAC | Work around
                Select Case CType(RawData(2), FrameUnit)
                    Case FrameUnit.Current_DC, FrameUnit.Current_AC, FrameUnit.Current_DCAC
                        Data.Range = ""

                    Case FrameUnit.mCurrent_DC, FrameUnit.mCurrent_AC, FrameUnit.mCurrent_DCAC
                        Data.Range = "m"

                    Case FrameUnit.µCurrent_DC, FrameUnit.µCurrent_AC, FrameUnit.µCurrent_DCAC
                        Data.Range = "µ"

                    Case FrameUnit.Voltage_AC, FrameUnit.Voltage_DC, FrameUnit.Diode_Voltage, FrameUnit.Voltage_AC_Lo, FrameUnit.Voltage_DCAC
                        Data.Range = ""

                    Case FrameUnit.mVoltage_DC, FrameUnit.mVoltage_AC, FrameUnit.mVoltage_DCAC
                        Data.Range = "m"

                    Case FrameUnit.mCurrent_420
                        Debugger.Break()
                End Select

                SkipMultiplySetting = True
            ' Any other unit, including "°", keeps its value unscaled.
            Case Else
                SkipMultiplySetting = True
        End Select

        ' A prefix set earlier, e.g. "m" or "µ" from ProcessRangeUnit, also blocks rescaling.
        If String.IsNullOrEmpty(Data.Range) Then
        Else
            SkipMultiplySetting = True
        End If

        ' An infinite resistance float is shown with the mega prefix.
        If Double.IsInfinity(Data.Value) Then
            Select Case (Data.Unit)
                Case "Ω"
                    Data.Range = "M"
                    SkipMultiplySetting = True
            End Select
        End If

        ' Check Overload
        If OL <> Single.NaN AndAlso Data.Value > OL Then Data.Value = Double.PositiveInfinity
        If OL <> Single.NaN AndAlso Data.Value < OL * -1.0F Then Data.Value = Double.NegativeInfinity

        ' Infinity Hack for CApa // Only this case caught :-)
        If Data.Unit = "F" AndAlso Data.Value = 0 Then
            Data.Range = "n"
            SkipMultiplySetting = True
        End If

        ' Infinity Hack for OHM
        If Data.Unit = "Ω" AndAlso Not Beep AndAlso Double.IsInfinity(Data.Value) Then
            Data.Range = "M"
            SkipMultiplySetting = True
        End If

        ' Determinate UnitValue
        Select Case CType(RawData(2), FrameUnit)
            ' The float is divided by 1e9 and used as UnitValue, e.g. 470 becomes 4.7e-7; the
            ' automatic range choice below then maps it back to 470 with prefix "n".
            Case FrameUnit.Capacity ' still valid?
                Data.Value /= 1000000000D

                Data.UnitValue = Data.Value
            Case Else
                ' UnitValue is derived before the automatic rescaling below, so it uses the prefix
                ' known at this point.
                Data.UnitValue = AdjustForUnitPrefix(Data.Value, If(Data.Range, ""))
        End Select

        ' ------------ MUL Replace Range
        ' Multiplier & Decimal Pos for value ( Skip if OL )
        If Not SkipMultiplySetting Then
            ' Picks a prefix from the magnitude, e.g. 4700 Ω becomes 4.7 with "k" and 0.0005
            ' becomes 500 with "µ"; magnitudes above 1e9 throw.
            Dim Value = Math.Abs(Data.Value)
            If Value <> Double.PositiveInfinity AndAlso Value <> Double.NegativeInfinity Then
                If Value >= 0.000000001 AndAlso Value <= 0.000001 Then
                    Data.Value *= 1000000000

                    Data.Range = "n"
                ElseIf Value >= 0.000001 AndAlso Value <= 0.001 Then
                    Data.Value *= 1000000

                    Data.Range = "µ"
                ElseIf Value >= 0.001 AndAlso Value <= 0.0 Then
                    Data.Value *= 1000

                    Data.Range = "m"
                ElseIf Value >= 0.0 AndAlso Value <= 1000 Then
                    Data.Range = ""
                ElseIf Value >= 1000 AndAlso Value <= 1000000 Then
                    Data.Value /= 1000

                    Data.Range = "k"
                ElseIf Value >= 1000000 AndAlso Value <= 1000000000 Then
                    Data.Value /= 1000000

                    Data.Range = "M"
                Else
                    Throw New App.DeveloperOutOfCoffeeException("P3440: Can't fix range.")
                End If
            End If
        End If
        ' DecimalPos counts the digits before the point, and rounding to 5 - DecimalPos places
        ' keeps five digits, e.g. 47.123456 gives DecimalPos 2 and 47.123. The first matching band
        ' wins, so exactly 1000 gives 4, and 10000 or more throws.
        If Not Double.IsInfinity(Data.Value) Then
            Dim Value = Math.Abs(Data.Value)
            If Value >= 1000 AndAlso Value <= 10000 Then
                Data.DecimalPos = 4
            ElseIf Value >= 100 AndAlso Value <= 1000 Then
                Data.DecimalPos = 3
            ElseIf Value >= 10 AndAlso Value <= 100 Then
                Data.DecimalPos = 2
            ElseIf Value >= 0 AndAlso Value <= 10 Then
                Data.DecimalPos = 1
            Else
                ' Debug important informations
                Throw New App.DeveloperOutOfCoffeeException("P3440: Can't get value.")
            End If

            Data.Value = Math.Round(Data.Value, 5 - Data.DecimalPos)
        End If

        ' The range text with its leading space decides the scale: " s" gives °C and " h" gives
        ' °F, anything else throws. In ApplyData only Primary reaches this, as the other readings
        ' take its resolved unit first.
        If Data.Unit = "°" Then
            If (RangeUnitString = " s") Then
                Data.Unit = "°C"
            ElseIf RangeUnitString = " h" Then
                Data.Unit = "°F"
            Else
                Throw New App.DeveloperOutOfCoffeeException("P3440: Can't determinate degree unit.")
            End If
        End If

        ' Determinate raw value
        Dim Value2 = Math.Abs(Data.Value)
        If Value2 = Double.PositiveInfinity OrElse Value2 = Double.NegativeInfinity Then
            Data.RawValue = Int64.MaxValue
        ElseIf Value2 >= 1000 AndAlso Value2 <= 10000 Then
            Data.RawValue = Math.Round(Math.Abs(Data.Value * 10))
        ElseIf Value2 >= 100 AndAlso Value2 <= 1000 Then
            Data.RawValue = Math.Round(Math.Abs(Data.Value * 100))
        ElseIf Value2 >= 10 AndAlso Value2 <= 100 Then
            Data.RawValue = Math.Round(Math.Abs(Data.Value * 1000))
        ElseIf Value2 >= 0 AndAlso Value2 <= 10 Then
            Data.RawValue = Math.Round(Math.Abs(Data.Value * 10000))
        Else
            Throw New App.DeveloperOutOfCoffeeException("P3440: Can't calculate raw value.")
        End If

        ' -- Determinate 4th state --
        Hold = (RawData(3) And 1) <> 0
        Auto = (RawData(3) And 2) = 0
        LPF = (RawData(3) And 8) <> 0
    End Sub

    ''' <summary>
    ''' Two BCD digits to a number, e.g. &amp;H59 gives 5 * 10 + 9 = 59.
    ''' </summary>
    Private Function Bcd2Dec(Value As Byte) As Byte
        Dim MSD As Byte = Value >> 4
        Dim LSD As Byte = Value And &HF
        Return MSD * 10 + LSD
    End Function

    ''' <summary>
    ''' Six consecutive BCD bytes from Index: two-digit year plus 2000, month, day, hour, minute,
    ''' second. A field out of range makes the DateTime constructor throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Private Function ReadDateTimeFrame(Index As Integer) As DateTime
        Dim Year As Byte = Bcd2Dec(RawData(Index + 0))
        Dim Month As Byte = Bcd2Dec(RawData(Index + 1))
        Dim Day As Byte = Bcd2Dec(RawData(Index + 2))
        Dim Hour As Byte = Bcd2Dec(RawData(Index + 3))
        Dim Minute As Byte = Bcd2Dec(RawData(Index + 4))
        Dim Second As Byte = Bcd2Dec(RawData(Index + 5))
        Return New DateTime(Year + 2000, Month, Day, Hour, Minute, Second)
    End Function

    ''' <summary>
    ''' Turns the function code into AC/DC flags, Primary's prefix and unit, and the content code
    ''' into mode flags. Every flag here is only ever set to True, never back to False; an unknown
    ''' function code throws UnknownDataException before the mode flags are touched.
    ''' </summary>
    Private Sub ProcessRangeUnit(FUnit As FrameUnit, Content As FrameContent)
        ' AC & DC Secondary
        Select Case FUnit
            Case FrameUnit.Voltage_AC, FrameUnit.mVoltage_AC, FrameUnit.Current_AC, FrameUnit.mCurrent_AC, FrameUnit.µCurrent_AC, FrameUnit.Voltage_AC_Lo
                AC = True
            Case FrameUnit.Voltage_DC, FrameUnit.mVoltage_DC, FrameUnit.Current_DC, FrameUnit.mCurrent_DC, FrameUnit.µCurrent_DC
                DC = True
            ' DC+AC functions set both flags.
            Case FrameUnit.Voltage_DCAC,
                FrameUnit.mVoltage_DCAC,
                FrameUnit.Current_DCAC,
                FrameUnit.mCurrent_DCAC,
                FrameUnit.µCurrent_DCAC

                AC = True
                DC = True
        End Select

        ' Unit Range
        Select Case FUnit
            Case FrameUnit.mVoltage_DC,
                FrameUnit.mCurrent_DC,
                FrameUnit.mVoltage_AC,
                FrameUnit.mCurrent_AC,
                FrameUnit.mVoltage_DCAC,
                FrameUnit.mCurrent_DCAC

                ' Only milli and micro functions set a prefix here; the others leave Primary.Range
                ' as it was.
                Primary.Range = "m"
                Exit Select
            Case FrameUnit.µCurrent_DC,
                FrameUnit.µCurrent_AC,
                FrameUnit.µCurrent_DCAC

                Primary.Range = "µ"
                Exit Select
            Case FrameUnit.mCurrent_420
                Exit Select ' Still not working
            Case FrameUnit.Current_AC

            Case FrameUnit.Current_DCAC

        End Select

        ' Unit
        Select Case FUnit
            Case FrameUnit.Voltage_AC,
                FrameUnit.Voltage_DC,
                FrameUnit.mVoltage_DC,
                FrameUnit.mVoltage_AC,
                FrameUnit.Diode_Voltage,
                FrameUnit.Voltage_AC_Lo,
                FrameUnit.Voltage_DCAC,
                FrameUnit.mVoltage_DCAC

                Primary.Unit = "V"
            Case FrameUnit.Resistance,
                FrameUnit.Continuity

                Primary.Unit = "Ω"
            Case FrameUnit.Capacity
                Primary.Unit = "F"
            Case FrameUnit.Temperature
                Primary.Unit = "°"
            Case FrameUnit.Current_DC,
                FrameUnit.mCurrent_DC,
                FrameUnit.µCurrent_DC,
                FrameUnit.Current_AC,
                FrameUnit.mCurrent_AC,
                FrameUnit.µCurrent_AC,
                FrameUnit.Current_DCAC,
                FrameUnit.mCurrent_DCAC,
                FrameUnit.µCurrent_DCAC

                Primary.Unit = "A"
            Case FrameUnit.mCurrent_420
                Primary.Unit = "%"
            ' Frequency functions also set Secondary's unit, which ApplyData keeps for Frequency
            ' frames; for other contents ApplyData copies Primary's unit over it.
            Case FrameUnit.FrequencyDuty,
                FrameUnit.FrequencyPeak

                Primary.Unit = "Hz"
                Secondary.Unit = "%"
            Case FrameUnit.FrequencyRelative
                Primary.Unit = "Hz"
                Secondary.Unit = "Hz"
                Tertiary.Unit = "Hz"

            Case Else
                Throw New UnknownDataException("Unknown frame unit: 0x" + RawData(2).ToString("X2"), RawData)
        End Select

        Select Case Content
            Case FrameContent.MinMax
                Min = True
                Max = True
            Case FrameContent.Relative
                REL = True
            Case FrameContent.PeakMinMax
                Peak = True
            Case FrameContent.Frequency
                RangeUnitString = System.Text.Encoding.ASCII.GetString(RawData, 16, 4).TrimEnd(ChrW(0), " "c)
        End Select

        ' Special Flags
        Select Case FUnit
            ' Beep is read by the ohm infinity check in PostProcessData, which is why ApplyData
            ' calls this method first.
            Case FrameUnit.Diode_Voltage
                Diode = True
            Case FrameUnit.Continuity
                Beep = True
        End Select
    End Sub

End Class

End Namespace
