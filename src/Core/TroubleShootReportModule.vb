' Records timestamped byte arrays in two buffers, raw and preprocessed, during a timed run, then
' assembles them with system information into one text report. Start arms a one-second repeating
' timer and sets IsRunning, and AddRawData and AddPreProcessedData store data only while that flag
' is set. Each timer elapse counts down and raises TimerTick. Once the count is spent, the timer
' stops, the report is built into Report and ReportCreated is raised. Reset drops both buffers and
' the countdown so that a later Start begins empty. Timer events arrive on a thread-pool thread,
' so every handler of the three events runs off the caller's thread.
Imports System.Text

Namespace Core
Module TroubleshootReportModule
    ''' <summary>
    ''' Entries stay in the order they were added. Reset replaces both lists instead of clearing
    ''' them.
    ''' </summary>
    Private PreProcessedDataBuffer As New List(Of Entry)
    Private RawDataBuffer As New List(Of Entry)
    ''' <summary>
    ''' WithEvents makes the Handles clause on Timer_Elapsed follow each new Timer that Start and
    ''' Reset assign.
    ''' </summary>
    Private WithEvents Timer As New Timers.Timer
    Private CurrentRepeatCount As Integer
    ''' <summary>
    ''' This is the number of ticks counted before the report is built. With the 1000 ms interval, a
    ''' run lasts about 21 seconds, because the report is built on the elapse after the count
    ''' reaches 0.
    ''' </summary>
    Friend Const StandardRepeatCount As Integer = 20
    Private _IsRunning As Boolean = False
    Private Const TimerInterval As Double = 1000.0
    Private _Report As String
    Public Event TimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
    Public Event TimerTick(sender As Object, e As TimerCurrentTickCountEvent)
    Public Event ReportCreated(sender As Object, e As EventArgs)

    Private Delegate Sub ReportCreatedDelegate(sender As Object, e As EventArgs)
    Private Delegate Sub TimerElapsedDelegate(sender As Object, e As Timers.ElapsedEventArgs)
    Private Delegate Sub TimerTickDelegate(sender As Object, e As TimerCurrentTickCountEvent)

    Public Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Private Set(value As Boolean)
            _IsRunning = value
        End Set
    End Property

    Public Property Report As String
        Get
            Return _Report
        End Get
        Private Set(value As String)
            _Report = value
        End Set
    End Property

    ''' <summary>
    ''' The text is rebuilt from the current buffer on every read, so it can be read mid-run and
    ''' shows only data added since the last Reset.
    ''' </summary>
    Public ReadOnly Property RawData As String
        Get
            Return CreateRawDataReport()
        End Get
    End Property

    Public ReadOnly Property PreprocessedData As String
        Get
            Return CreatePreprocessedDataReport()
        End Get
    End Property

    Public Sub Start()
        ' A second Start during a run is ignored; it does not restart the countdown or clear the
        ' buffers.
        If IsRunning Then Exit Sub
        CurrentRepeatCount = StandardRepeatCount
        ' Each run gets a fresh timer, so an earlier timer cannot carry a pending interval into
        ' the new run.
        Timer = New Timers.Timer(TimerInterval)
        Timer.AutoReset = True
        IsRunning = True
        Timer.Start()
    End Sub

    Public Sub Reset()
        ' Ends a run still going, so that the next Start begins a new one.
        Timer.Stop()
        IsRunning = False
        RawDataBuffer = New List(Of Entry)
        PreProcessedDataBuffer = New List(Of Entry)
        CurrentRepeatCount = StandardRepeatCount
        Timer = New Timers.Timer(TimerInterval)
        Timer.AutoReset = True
    End Sub

    Public Sub AddRawData(Data As Byte())
        ' Null input and data that arrives while no run is active are dropped silently. The array
        ' is stored by reference, so later changes the caller makes to it show up in the report.
        If Data Is Nothing OrElse Not IsRunning Then Exit Sub
        RawDataBuffer.Add(New Entry(DateTime.Now, Data))
    End Sub

    Public Sub AddPreProcessedData(Data As Byte())
        If Data Is Nothing OrElse Not IsRunning Then Exit Sub
        PreProcessedDataBuffer.Add(New Entry(DateTime.Now, Data))
    End Sub

    Private Sub Timer_Elapsed(sender As Object, e As EventArgs) Handles Timer.Elapsed
        ' Starting from 20, the first 20 elapses each decrement and raise TimerTick, with 19 down
        ' to 0. The 21st elapse finds 0, stops the timer and builds the report.
        If CurrentRepeatCount <= 0 Then
            Timer.Stop()
            IsRunning = False
            ' TimerElapsed is raised before the report is built, so handlers still see the
            ' previous run's Report, or Nothing on the first run. ReportCreated follows only after
            ' Report is set.
            RaiseEvent TimerElapsed(New Object, DirectCast(e, Timers.ElapsedEventArgs))
            Report = CreateReport()
            RaiseEvent ReportCreated(New Object, EventArgs.Empty)
        Else
            CurrentRepeatCount -= 1
            RaiseEvent TimerTick(New Object, New TimerCurrentTickCountEvent(CurrentRepeatCount))
        End If
    End Sub

    Private Function CreateReport() As String
        Dim StringBuilder As New StringBuilder

        StringBuilder.AppendLine("########## Troubleshoot report ###################################")
        StringBuilder.AppendLine("This is a report for debug and troubleshooting purposes created")
        StringBuilder.AppendLine("by the DMM Tool developed by TelviZa Prüf- und Messtechnik GmbH.")
        StringBuilder.AppendLine("This report does not contain any private or personal data, only raw")
        StringBuilder.AppendLine("and by the program preprocessed data that was received from a")
        StringBuilder.AppendLine("TelviZa device. Info about the executing system was also collected,")
        StringBuilder.AppendLine("as it helps improving the program and identifiying possible issues.")
        StringBuilder.AppendLine("---------- RawData -----------------------------------------------")
        ' Sections are written in the order raw, preprocessed, system info, with one line per
        ' entry.
        For Each Entry In RawDataBuffer
            StringBuilder.AppendLine(Entry.ToString)
        Next
        StringBuilder.AppendLine("---------- PreProcessedData --------------------------------------")
        For Each Entry In PreProcessedDataBuffer
            StringBuilder.AppendLine(Entry.ToString)
        Next
        StringBuilder.AppendLine("---------- System Info -------------------------------------------")
        Dim SysColl As Dictionary(Of String, String) = Online.GetSystemInfoCollection
        For Each Entry In SysColl
            ' Each system-info pair is written as "[key, value]".
            StringBuilder.AppendLine("[" & Entry.Key & ", " & Entry.Value & "]")
        Next
        StringBuilder.AppendLine("---------- Report End --------------------------------------------")
        Return StringBuilder.ToString
    End Function

    Private Function CreateRawDataReport() As String
        Dim StringBuilder As New StringBuilder
        For Each Entry In RawDataBuffer
            StringBuilder.AppendLine(Entry.ToString)
        Next
        Return StringBuilder.ToString
    End Function

    Private Function CreatePreprocessedDataReport() As String
        Dim StringBuilder As New StringBuilder
        For Each Entry In PreProcessedDataBuffer
            StringBuilder.AppendLine(Entry.ToString)
        Next
        Return StringBuilder.ToString
    End Function

    ''' <summary>
    ''' Pairs a data array with the local time at which AddRawData or AddPreProcessedData received
    ''' it.
    ''' </summary>
    Private Structure Entry
        Public Time As DateTime
        Public Data() As Byte

        Public Sub New(Time As DateTime, Data() As Byte)
            Me.Time = Time
            Me.Data = Data
        End Sub

        Public Overrides Function ToString() As String
            Dim StringBuilder As New StringBuilder
            StringBuilder.Append("[")
            StringBuilder.Append(Time.ToString(App.SCul))
            StringBuilder.Append(", ")
            ' Bytes are written as two uppercase hex digits with single spaces between them and
            ' none after the last. For example, 0A and FF give "[time, 0A FF]", and an empty array
            ' gives "[time, ]".
            For i = 0 To Data.Length - 1
                If i = Data.Length - 1 Then
                    StringBuilder.Append(Data(i).ToString("X2"))
                Else
                    StringBuilder.Append(Data(i).ToString("X2") & " ")
                End If
            Next
            StringBuilder.Append("]")
            Return StringBuilder.ToString
        End Function
    End Structure

    ''' <summary>
    ''' Carries the count that remains after the decrement, so successive ticks report 19 down to 0.
    ''' </summary>
    Friend Class TimerCurrentTickCountEvent : Inherits EventArgs
        Public CurrentTickCount As Integer

        Public Sub New(CurrentTickCount As Integer)
            Me.CurrentTickCount = CurrentTickCount
        End Sub
    End Class
End Module
End Namespace
