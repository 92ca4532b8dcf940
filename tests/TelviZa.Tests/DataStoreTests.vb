Imports TelviZa
Imports TelviZa.Core

Public Class DataStoreTests
    ''' <summary>
    ''' Base time for every entry built by Entry; its seconds argument is added to it.
    ''' </summary>
    Private Shared ReadOnly T0 As New Date(2024, 3, 15, 10, 20, 30)
    ''' <summary>
    ''' ChrW(8734) is the infinity sign that the text exports write for infinite values.
    ''' </summary>
    Private Shared ReadOnly Inf As String = ChrW(8734)

    ''' <summary>
    ''' A NaN Value means none was given, and the entry's Value then equals its UnitValue; Range
    ''' defaults to empty and Unit to V.
    ''' </summary>
    Private Shared Function Entry(ByVal Seconds As Double, ByVal UnitValue As Double, Optional ByVal Value As Double = Double.NaN, Optional ByVal Range As String = "", Optional ByVal Unit As String = "V") As DataStore.DataEntry
        Return New DataStore.DataEntry With {.DateTime = T0.AddSeconds(Seconds), .Value = If(Double.IsNaN(Value), UnitValue, Value), .Range = Range, .Unit = Unit, .UnitValue = UnitValue}
    End Function

    ''' <summary>
    ''' Adds the entries through AddEntry in the order given, so the statistics are those a store
    ''' gets by logging them.
    ''' </summary>
    Private Shared Function Store(ByVal ParamArray Entries As DataStore.DataEntry()) As DataStore
        Dim Result As New DataStore()
        For Each E As DataStore.DataEntry In Entries
            Result.AddEntry(E)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Five entries ten seconds apart with the values 0 to 4.
    ''' </summary>
    Private Shared Function Ramp() As DataStore
        ' Because each value equals its index, a sub-store's first UnitValue must equal its
        ' StartOffset.
        Return Store(Enumerable.Range(0, 5).Select(Function(I) Entry(I * 10, I)).ToArray())
    End Function

    ''' <summary>
    ''' Swaps every '.' for the decimal separator of App.SCul, so the expected strings hold under
    ''' any culture.
    ''' </summary>
    Private Shared Function Local(ByVal Text As String) As String
        Return Text.Replace(".", App.SCul.NumberFormat.NumberDecimalSeparator)
    End Function

#Region "Statistics"
    <Fact>
    Public Sub StatisticsKeepInfinitiesInMinMaxAverageFiniteValuesAndClearResetsThem()
        ' Worked through: -∞ at 20 s is the minimum, the first +∞ at 10 s sets MaxOccoured and the
        ' later one at 50 s does not move it, MaxNotInf is 8, and the average takes only the
        ' finite 6, 8 and -1, giving 13 / 3, with NaN skipped; over the last minute only 8 and -1
        ' remain, giving 3.5.
        Dim Data As DataStore = Store(Entry(0, 6), Entry(10, Double.PositiveInfinity), Entry(20, Double.NegativeInfinity), Entry(30, Double.NaN),
                                      Entry(40, 8), Entry(50, Double.PositiveInfinity), Entry(75, -1))

        Assert.Equal(Double.NegativeInfinity, Data.Min)
        Assert.Equal(T0.AddSeconds(20), Data.MinOccoured)
        Assert.Equal(Double.PositiveInfinity, Data.Max)
        Assert.Equal(T0.AddSeconds(10), Data.MaxOccoured)
        Assert.Equal(8.0, Data.MaxNotInf)
        Assert.Equal(13.0 / 3, Data.Average, 12)
        ' The last entry is at 75 s, so the entry at 0 s is outside the minute.
        Assert.Equal(3.5, Data.Average1Min, 12)

        ' Clear sets the statistics back to NaN and the times to Date.MinValue, and an entry added
        ' afterwards starts them afresh.
        Data.Clear()
        Assert.Equal(0, Data.Count)
        Assert.Equal(0, Data.GetLastData(TimeSpan.FromMinutes(1)).Count)
        Assert.True(Double.IsNaN(Data.Min) AndAlso Double.IsNaN(Data.Max) AndAlso Double.IsNaN(Data.MaxNotInf))
        Assert.True(Double.IsNaN(Data.Average) AndAlso Double.IsNaN(Data.Average1Min))
        Assert.Equal(Date.MinValue, Data.MinOccoured)
        Assert.Equal(Date.MinValue, Data.MaxOccoured)
        Data.AddEntry(Entry(100, 2))
        Assert.Equal(2.0, Data.Min)
        Assert.Equal(2.0, Data.Average1Min)
    End Sub

    ''' <summary>
    ''' The end index counts as inclusive: -5 to 100 clamps to all five entries, 1 to 3 gives three
    ''' entries starting at value 1, and a start after the end gives an empty store.
    ''' </summary>
    <Theory>
    <InlineData(-5, 100, 0, 5)>
    <InlineData(1, 3, 1, 3)>
    <InlineData(4, 2, 0, 0)>
    Public Sub GetRegionDataClampsToTheEntriesWithItsOwnStatistics(ByVal StartIndex As Integer, ByVal EndIndex As Integer, ByVal First As Integer, ByVal Count As Integer)
        Dim Region As DataStore = Ramp().GetRegionData(StartIndex, EndIndex)

        Assert.Equal(Count, Region.Count)
        If Count > 0 Then
            Assert.Equal(First, Region.StartOffset)
            Assert.Equal(CDbl(First), Region(0).UnitValue)
            Assert.Equal(CDbl(First), Region.Min)
            Assert.Equal(CDbl(First + Count - 1), Region.Max)
        End If
    End Sub

    <Fact>
    Public Sub StartOffsetAccumulatesOverSubStoresAndClearResetsIt()
        ' The outer region starts at offset 1; index 2 inside it is entry 3 of the ramp, so the
        ' offsets add up to 1 + 2 = 3.
        Dim Inner As DataStore = Ramp().GetRegionData(1, 4).GetRegionData(2, 2)

        Assert.Equal(3, Inner.StartOffset)
        Assert.Equal(3.0, Inner(0).UnitValue)
        Inner.Clear()
        Assert.Equal(0, Inner.StartOffset)
    End Sub

    ''' <summary>
    ''' Counting back from the last entry at 40 s: 25 s reaches 20 s, giving three entries from
    ''' offset 2; 0 s would hold only the last entry but at least two are kept, 30 s and 40 s from
    ''' offset 3; an hour holds all five.
    ''' </summary>
    <Theory>
    <InlineData(25, 3, 2)>
    <InlineData(0, 2, 3)>
    <InlineData(3600, 5, 0)>
    Public Sub GetLastDataCountsBackFromTheLastEntryAndKeepsTwo(ByVal SpanSeconds As Integer, ByVal Count As Integer, ByVal StartOffset As Integer)
        Dim Last As DataStore = Ramp().GetLastData(TimeSpan.FromSeconds(SpanSeconds))

        Assert.Equal(Count, Last.Count)
        Assert.Equal(StartOffset, Last.StartOffset)
        Assert.Equal(4.0, Last(Count - 1).UnitValue)
    End Sub
#End Region

#Region "Formatting"
    ''' <summary>
    ''' Digits apply to the prefixed number: 0.5 V is 500 mV, and 0.9999996 rounds to 1 before the
    ''' prefix is chosen, so it shows as 1 V; °C gets no prefix, a tiny negative value shows as 0
    ''' without a sign, and NaN shows -.--- with no unit.
    ''' </summary>
    <Theory>
    <InlineData(0.5, "V", -3, "500 mV")>
    <InlineData(1.224, "V", -3, "1.224 V")>
    <InlineData(0.9999996, "V", -3, "1 V")>
    <InlineData(-0.00001234, "A", -1, "-12.3 µA")>
    <InlineData(4700.0, "Ω", -3, "4.7 kΩ")>
    <InlineData(1234.5, "°C", -1, "1234.5 °C")>
    <InlineData(0.0, "V", -3, "0 V")>
    <InlineData(-0.0000000000000001, "V", -3, "0 V")>
    <InlineData(Double.PositiveInfinity, "V", -3, "∞ V")>
    <InlineData(Double.NegativeInfinity, "Hz", -3, "-∞ Hz")>
    <InlineData(Double.NaN, "V", -3, "-.---")>
    Public Sub UnitValueToStringPicksThePrefixAfterRounding(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer, ByVal Expected As String)
        Assert.Equal(Local(Expected), DataStore.UnitValueToString(UnitValue, Unit, Digits))
    End Sub

    ''' <summary>
    ''' Rounding happens in the prefixed unit: 0.12351 is 123.51 m and 0.12349 is 123.49 m, both
    ''' 123.5 m at one decimal, which is 0.1235.
    ''' </summary>
    <Theory>
    <InlineData(0.12351, 0.12349, -1, 0.1235)>
    <InlineData(0.0, -0.0000000000000001, -3, 0.0)>
    Public Sub RoundUnitValueGivesEqualResultsForEqualLabels(ByVal A As Double, ByVal B As Double, ByVal Digits As Integer, ByVal Expected As Double)
        Assert.Equal(Expected, DataStore.RoundUnitValue(A, Digits))
        Assert.Equal(Expected, DataStore.RoundUnitValue(B, Digits))
        ' Zero comes back as +0.0, never -0.0.
        If Expected = 0 Then Assert.Equal(Double.PositiveInfinity, 1 / DataStore.RoundUnitValue(B, Digits))
    End Sub

    <Fact>
    Public Sub ValueToStringTakesAMissingRange()
        ' A Nothing range is formatted like an empty one, with no prefix.
        Assert.Equal(Local("12 °C"), DataStore.ValueToString(12.0, Nothing, "°C"))
    End Sub
#End Region

#Region "DataDownloadBuffer"
    <Fact>
    Public Sub DownloadBufferRaisesStartedOnceFillingPerChunkAndFilledOnceOnClose()
        ' The handler closes the buffer when 0xDD arrives, which String.Join shows as 221;
        ' FillingStarted fires only for the first fill, Filled fires once on closing, and the fill
        ' of 9 after closing is neither stored nor reported.
        Dim Buffer As New DataDownloadBuffer()
        Dim Events As New List(Of String)
        AddHandler Buffer.FillingStarted, Sub(s, e) Events.Add("Started " & String.Join(",", e.RecentlyAddedData))
        AddHandler Buffer.Filling, Sub(s, e)
                                       Events.Add("Filling " & String.Join(",", e.RecentlyAddedData))
                                       If e.RecentlyAddedData.Contains(CByte(&HDD)) Then Buffer.IsOpen = False
                                   End Sub
        AddHandler Buffer.Filled, Sub(s, e) Events.Add("Filled")

        Buffer.Fill({1})
        Buffer.Fill({2, 3})
        Buffer.Fill({&HDD})
        Buffer.Fill({9})

        Assert.Equal({"Started 1", "Filling 1", "Filling 2,3", "Filling 221", "Filled"}, Events)
        Assert.Equal(New Byte() {1, 2, 3, &HDD}, Buffer.ToArray())
    End Sub
#End Region

#Region "Files"
    <Fact>
    Public Sub XmlRoundTripKeepsEveryFieldAndAnEmptyStoreLoadsEmpty()
        Dim File As String = IO.Path.GetTempFileName()
        Try
            ' The first entry has Local kind and a tick count that is not a whole second, so the
            ' check covers exact ticks and kind, besides a blank range, an empty range, infinities
            ' and a NaN Value.
            Dim Original As DataStore = Store(
                New DataStore.DataEntry With {.DateTime = New Date(638460000001234567, DateTimeKind.Local), .Value = 250, .Range = "m", .Unit = "V", .UnitValue = 0.25},
                New DataStore.DataEntry With {.DateTime = T0, .Value = 1.5, .Range = " ", .Unit = "Ω", .UnitValue = 1.5},
                New DataStore.DataEntry With {.DateTime = T0.AddSeconds(1), .Value = Double.PositiveInfinity, .Range = "", .Unit = "°C", .UnitValue = Double.PositiveInfinity},
                New DataStore.DataEntry With {.DateTime = T0.AddSeconds(2), .Value = -12.3, .Range = "µ", .Unit = "A", .UnitValue = -0.0000123},
                New DataStore.DataEntry With {.DateTime = T0.AddSeconds(3), .Value = Double.NaN, .Range = "", .Unit = "V", .UnitValue = Double.NegativeInfinity})
            Original.SaveAsXml(File)

            ' The target starts as the ramp, so the five loaded entries must replace its entries
            ' and not add to them.
            Dim Loaded As DataStore = Ramp()
            Loaded.LoadFromXml(File)

            Assert.Equal(Original.Count, Loaded.Count)
            For I As Integer = 0 To Original.Count - 1
                Assert.Equal(Original(I).DateTime.Ticks, Loaded(I).DateTime.Ticks)
                Assert.Equal(Original(I).DateTime.Kind, Loaded(I).DateTime.Kind)
                Assert.Equal(Original(I).Value, Loaded(I).Value)
                Assert.Equal(Original(I).Range, Loaded(I).Range)
                Assert.Equal(Original(I).Unit, Loaded(I).Unit)
                Assert.Equal(Original(I).UnitValue, Loaded(I).UnitValue)
            Next
            ' The statistics are worked out again from the loaded entries and must match the saved
            ' store's.
            Assert.Equal(Original.Min, Loaded.Min)
            Assert.Equal(Original.MaxNotInf, Loaded.MaxNotInf)
            Assert.Equal(Original.Average, Loaded.Average)
            Assert.Equal(Original.MaxOccoured, Loaded.MaxOccoured)

            ' Loading a file saved from an empty store leaves no entries and a NaN maximum.
            Call New DataStore().SaveAsXml(File)
            Loaded.LoadFromXml(File)
            Assert.Equal(0, Loaded.Count)
            Assert.True(Double.IsNaN(Loaded.Max))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    ''' <summary>
    ''' TXT is the clipboard copy with its header: tab-separated, CRLF, times with milliseconds when
    ''' they are shown. CSV uses the list separator and the culture's time. Both quote a field that
    ''' holds the separator or a quote, and number the rows as the log list does.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TxtAndCsvHoldTheLogListRows(ByVal Csv As Boolean)
        Program.Start()
        Dim File As String = IO.Path.GetTempFileName()
        Dim ShowMilliseconds As TriState = Settings.ShowMilliseconds
        Try
            ' TXT is checked with milliseconds shown and CSV without them.
            Settings.ShowMilliseconds = If(Csv, TriState.False, TriState.True)
            Dim Sep As String = If(Csv, App.SCul.TextInfo.ListSeparator, vbTab)
            ' The unit holds the separator and a quote, so it must come out quoted with the quote
            ' doubled: "x<sep>y""".
            Dim Odd As String = "x" & Sep & "y"""
            ' Taking entries 1 to 4 drops the first, yet the rows are still numbered from 1; the
            ' entry with Value 250 and range m is written as 250 mV, and the blank range gives the
            ' unit " V".
            Dim Data As DataStore = Store(Entry(0, 1), Entry(0.25, 0.25, 250, "m"), Entry(1, Double.PositiveInfinity), Entry(2, Double.NegativeInfinity, Unit:=Odd), Entry(3, 1.5, Range:=" ")).GetRegionData(1, 4)

            If Csv Then Data.SaveAsCsv(File) Else Data.SaveAsTxt(File)

            ' CSV writes times the way App.SCul formats a date by default; TXT uses the pattern
            ' with milliseconds under App.ICul.
            Dim Time As Func(Of Double, String) = Function(S) If(Csv, T0.AddSeconds(S).ToString(App.SCul), T0.AddSeconds(S).ToString("yyyy-MM-dd HH:mm:ss.fff", App.ICul))
            Dim Expected As String = String.Join(Sep, {"No.", "Time", "Value", "Unit"}) & vbCrLf &
                String.Join(Sep, {"1", Time(0.25), "250", "mV"}) & vbCrLf &
                String.Join(Sep, {"2", Time(1), Inf, "V"}) & vbCrLf &
                String.Join(Sep, {"3", Time(2), "-" & Inf, """x" & Sep & "y"""""""}) & vbCrLf &
                String.Join(Sep, {"4", Time(3), (1.5).ToString(App.SCul), " V"}) & vbCrLf
            Assert.Equal(Expected, IO.File.ReadAllText(File))
        Finally
            Settings.ShowMilliseconds = ShowMilliseconds
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub MeterLogReplacesTheEntriesWithTheLoggedTimes()
        Dim File As String = IO.Path.GetTempFileName()
        Try
            ' Each row's time is the start time plus (index - 1) times the interval, so the
            ' indexes 1, 2 and 4 become 0, 5 and 15 s; the text after the tab is dropped, and
            ' 1200.0V comes back as +∞.
            IO.File.WriteAllText(File, "SN: 40751234" & vbCrLf & "Main Function: Volt DC" & vbCrLf & "Interval: 00005" & vbCrLf &
                                 "Time: 2024-03-15 10-20-30" & vbCrLf & vbCrLf & "Index     Value" & vbCrLf &
                                 "         1 1.2345V" & vbCrLf & "         2 -0.5000V" & vbTab & "x" & vbCrLf & "         4 1200.0V" & vbCrLf)
            ' The store starts as the ramp, so the three logged entries must replace its five.
            Dim Data As DataStore = Ramp()

            Data.LoadFromP4075(File)

            Assert.Equal({T0, T0.AddSeconds(5), T0.AddSeconds(15)}, Data.Items.Select(Function(E) E.DateTime))
            Assert.Equal({1.2345, -0.5, Double.PositiveInfinity}, Data.Items.Select(Function(E) E.UnitValue))
            Assert.All(Data.Items, Sub(E) Assert.Equal("V", E.Unit))
            Assert.Equal(-0.5, Data.Min)
            Assert.Equal(1.2345, Data.MaxNotInf)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    ''' <summary>
    ''' A serial number unlike the one in the passing log, an unknown main function, an index that
    ''' is not a number, and a log with neither serial number nor rows each throw their own
    ''' exception, and every time the store keeps the ramp's five entries and its maximum of 4.
    ''' </summary>
    <Theory>
    <InlineData("SN: 20251234|Index|         1 1.2345V", GetType(InvalidOperationException))>
    <InlineData("SN: 40751234|Main Function: Pressure|Index|         1 1.2345V", GetType(Devices.UnknownDataException))>
    <InlineData("Main Function: Volt DC|Index|   garbage 1.2V", GetType(InvalidCastException))>
    <InlineData("Interval: 5|Index", GetType(ArgumentOutOfRangeException))>
    Public Sub MalformedMeterLogThrowsAndLeavesTheStoreAsItWas(ByVal Lines As String, ByVal Expected As Type)
        Dim File As String = IO.Path.GetTempFileName()
        Try
            ' A '|' in the data marks a line break in the log file.
            IO.File.WriteAllText(File, Lines.Replace("|", vbCrLf) & vbCrLf)
            Dim Data As DataStore = Ramp()

            Assert.Throws(Expected, Sub() Data.LoadFromP4075(File))

            Assert.Equal(5, Data.Count)
            Assert.Equal(4.0, Data.Max)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub
#End Region
End Class
