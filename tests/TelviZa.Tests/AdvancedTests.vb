Imports System.Windows.Forms
Imports TelviZa
Imports TelviZa.Core

''' <summary>
''' The Advanced menu (manual logging, alert, start trigger, range, interval, time region) and
''' Pause: set through their menu items and dialogs, then fed readings the way the connection
''' hands them to MainForm.
''' </summary>
Public Class AdvancedTests
    Inherits SimulatorForm

    ''' <summary>
    ''' Reads the UnitValue of every entry in App.Data in logging order, so each test can compare
    ''' the readings it fed with the ones that were kept.
    ''' </summary>
    Private Shared Function Logged() As Double()
        Return App.Data.Items.Select(Function(x) x.UnitValue).ToArray()
    End Function

    ''' <summary>
    ''' Runs the Advanced menu's popup handler directly, as opening the menu would; the time-region
    ''' test calls it before reading the item's Checked mark.
    ''' </summary>
    Private Sub Popup()
        Program.Call(Form, "MenuAdvanced_Popup", Nothing, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub ManualModeLogsOnlyWhatTheTriggerButtonTakes()
        Program.Click(Form, "MenuAdvancedManual")
        Feed(0.5, 0.7)
        Assert.Empty(Logged())
        Assert.True(DirectCast(Program.Member(Form, "btnTrigger"), Button).Enabled)

        ' The button logs only the latest reading, 0.7 and not the earlier 0.5, and the minimum
        ' label shows that value as UnitValueToString formats it with digits -3.
        Program.Call(Form, "btnTrigger_Click", Nothing, EventArgs.Empty)
        Assert.Equal({0.7}, Logged())
        Assert.Equal(DataStore.UnitValueToString(0.7, "V", -3), DirectCast(Program.Member(Form, "lblMin"), Label).Text)
    End Sub

    ''' <summary>
    ''' With the threshold at 10, the Always conditions look only at the current reading (10 counts
    ''' as same or higher, 9.99 as lower); the rising one passes from 9.4 but not from 9.6, nor when
    ''' it stays below, and the falling one passes from 10 but not from 9.2, which was already
    ''' lower.
    ''' </summary>
    <Theory>
    <InlineData(CInt(TriggerCondition.SameOrHigherAlways), 0.0, 10.0, True)>
    <InlineData(CInt(TriggerCondition.SameOrHigherAlways), 20.0, 9.9, False)>
    <InlineData(CInt(TriggerCondition.SameOrHigherRising), 9.4, 10.0, True)>
    <InlineData(CInt(TriggerCondition.SameOrHigherRising), 9.6, 10.0, False)>
    <InlineData(CInt(TriggerCondition.SameOrHigherRising), 5.0, 9.9, False)>
    <InlineData(CInt(TriggerCondition.LowerAlways), 0.0, 9.99, True)>
    <InlineData(CInt(TriggerCondition.LowerAlways), 0.0, 10.0, False)>
    <InlineData(CInt(TriggerCondition.LowerFalling), 10.0, 9.0, True)>
    <InlineData(CInt(TriggerCondition.LowerFalling), 9.2, 9.0, False)>
    Public Sub TriggerConditionComparesWithTheLastReading(ByVal Condition As Integer, ByVal LastValue As Double, ByVal CurrentValue As Double, ByVal Expected As Boolean)
        Dim T As New Trigger With {.UnitValue = 10, .Condition = CType(Condition, TriggerCondition)}
        Assert.Equal(Expected, T.Check(LastValue, CurrentValue))
    End Sub

    <Fact>
    Public Sub AlertShowsOnceWhenTheConditionIsMet()
        ' The alert dialog is answered with a threshold of 1 that holds for any reading of 1 or
        ' more.
        Answer(Sub() Program.Click(Form, "MenuAdvancedAlert"),
               Sub(f) DirectCast(f, UI.AlertDialog).Trigger = New Trigger With {.UnitValue = 1, .Condition = TriggerCondition.SameOrHigherAlways})

        ' Answer counts 0 while both readings stay below 1 and 1 for the feed of 1.2 and 1.3,
        ' although both of those meet the condition; the alert does not hold back logging, so all
        ' four readings are kept.
        Assert.Equal(0, Answer(Sub() Feed(0.5, 0.9)))
        Assert.Equal(1, Answer(Sub() Feed(1.2, 1.3)))
        Assert.Equal({0.5, 0.9, 1.2, 1.3}, Logged())
    End Sub

    <Fact>
    Public Sub StartTriggerLogsFromTheReadingThatMeetsIt()
        ' Logging starts at 1.2, the first reading that rises to 1 or more, and then keeps 0.3
        ' although it is below the threshold.
        Answer(Sub() Program.Click(Form, "MenuAdvancedTrigger"),
               Sub(f) DirectCast(f, UI.TriggerDialog).Trigger = New Trigger With {.UnitValue = 1, .Condition = TriggerCondition.SameOrHigherRising})

        Feed(0.5, 0.8, 1.2, 0.3)
        Assert.Equal({1.2, 0.3}, Logged())
    End Sub

    <Theory>
    <InlineData(False, New Double() {0.7})>
    <InlineData(True, New Double() {0.2, 1.5})>
    Public Sub RangeSetBeforeConnectingKeepsValuesInsideOrOutside(ByVal Invert As Boolean, ByVal Expected As Double())
        ' The range is 0.5 to 1: a plain range keeps only 0.7, which lies inside it, and an
        ' inverted one keeps 0.2 and 1.5, which lie outside it.
        Answer(Sub() Program.Click(Form, "MenuAdvancedMinMax"),
               Sub(f)
                   Dim Dialog As UI.RangeDialog = DirectCast(f, UI.RangeDialog)
                   Dialog.MaxValue = 1
                   Dialog.MinValue = 0.5
                   Dialog.Invert = Invert
               End Sub)
        ' Connecting and then disconnecting makes the range one that was set before the
        ' connection; the new DataStore leaves only the three readings below to count.
        Program.Click(Form, "MenuConnectionDisConnect")
        Program.Click(Form, "MenuConnectionDisConnect")
        App.Data = New DataStore()

        Feed(0.2, 0.7, 1.5)
        Assert.Equal(Expected, Logged())
    End Sub

    <Fact>
    Public Sub IntervalLogsOneReadingPerInterval()
        ' With a 1 s interval, 0.2 arrives in the same second as 0.1 and is skipped; after the
        ' wait runs past the interval, 0.3 is logged and 0.4 is skipped.
        Answer(Sub() Program.Click(Form, "MenuAdvancedInterval"),
               Sub(f) DirectCast(f, UI.IntervalDialog).Trigger = TimeSpan.FromSeconds(1))

        Feed(0.1, 0.2)
        Program.WaitFor(Function() False, 1.1)
        Feed(0.3, 0.4)
        Assert.Equal({0.1, 0.3}, Logged())
    End Sub

    <Theory>
    <InlineData(-1, 1, True)>
    <InlineData(1, 2, False)>
    <InlineData(-1, -2, True)>
    <InlineData(1, -1, False)>
    Public Sub TimeRegionLogsOnlyInsideItsHoursAcrossMidnight(ByVal StartHours As Integer, ByVal EndHours As Integer, ByVal Inside As Boolean)
        ' Hours are relative to now: -1 to 1 holds now and 1 to 2 does not; -1 to -2 starts after
        ' it ends, so it runs across midnight and covers now, while 1 to -1 across midnight leaves
        ' now out.
        Answer(Sub() Program.Click(Form, "MenuAdvancedTimeRegion"),
               Sub(f)
                   Dim Dialog As UI.TimeRegionDialog = DirectCast(f, UI.TimeRegionDialog)
                   Dialog.StartTime = Date.Now.AddHours(StartHours)
                   Dialog.EndTime = Date.Now.AddHours(EndHours)
               End Sub)

        Feed(0.1)
        Assert.Equal(Inside, App.Data.Count = 1)
    End Sub

    <Fact>
    Public Sub TimeRegionFromMidnightIsTickedAndItsItemClearsIt()
        ' Only the end time is given, so the region runs from the start the dialog already holds;
        ' once the popup has run, the item is ticked.
        Answer(Sub() Program.Click(Form, "MenuAdvancedTimeRegion"),
               Sub(f) DirectCast(f, UI.TimeRegionDialog).EndTime = New Date(1, 1, 1, 12, 0, 0))
        Popup()
        Assert.True(DirectCast(Program.Member(Form, "MenuAdvancedTimeRegion"), MenuItem).Checked)

        ' Clicking the ticked item shows no dialog (Answer counts 0) and clears the region, so the
        ' next popup leaves it unticked.
        Assert.Equal(0, Answer(Sub() Program.Click(Form, "MenuAdvancedTimeRegion")))
        Popup()
        Assert.False(DirectCast(Program.Member(Form, "MenuAdvancedTimeRegion"), MenuItem).Checked)
    End Sub

    <Fact>
    Public Sub PauseStopsLoggingUntilThePauseKey()
        Program.Click(Form, "MenuPause")
        Feed(0.1, 0.2)
        Assert.Empty(Logged())

        ' Only the pause key together with its modifier, as stored in Settings, ends the pause;
        ' the 0.3 fed afterwards is the only reading logged.
        Program.Call(Form, "MainForm_KeyDown", Form, New KeyEventArgs(Settings.PauseKey Or Settings.PauseModifier))
        Feed(0.3)
        Assert.Equal({0.3}, Logged())
    End Sub
End Class
