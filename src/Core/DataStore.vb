Namespace Core
  ''' <summary>
  ''' The logged readings of one measurement run with running statistics over UnitValue. App.Data is
  ''' shared with the chart and the network server, which reads it on a pool thread while the UI
  ''' appends, so list access is locked on Entries.
  ''' </summary>
  Friend Class DataStore

    ''' <summary>
    ''' One reading. Value is the displayed number in the scale of Range (an SI prefix such as "m"
    ''' or ""), Unit the base unit and UnitValue the value in base units, for example 250, "m", "V"
    ''' and 0.25. UnitValue may be +/-Infinity.
    ''' </summary>
    Friend Class DataEntry
      Friend [DateTime] As Date
      Friend Value As Double
      Friend Range As String
      Friend Unit As String
      Friend UnitValue As Double
    End Class

    Private ReadOnly Entries As List(Of DataEntry)
    Private ReadOnly EntriesView As IList(Of DataEntry)

    Private _Min, _Max, _MaxNotInf As Double
    Private _MinOccoured, _MaxOccoured As Date
    Private Sum As Double, SumCount As Integer
    ' Average1Min covers the entries from WindowStart to the end. WindowStart only moves forward,
    ' so the window is exact while the entries are in time order, as live logging appends them.
    Private WindowStart As Integer, WindowSum As Double, WindowCount As Integer
    Private _ContainsMultipleValues As Boolean
    Private _StartOffset As Integer

    Friend Sub New()
      Me.New(0)
    End Sub

    Friend Sub New(ByVal Capacity As Integer)
      Entries = New List(Of DataEntry)(Capacity)
      EntriesView = Entries.AsReadOnly()
      ResetStatistics()
    End Sub

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException for an index outside 0..Count-1.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal Index As Integer) As DataEntry
      Get
        SyncLock Entries
          Return Entries(Index)
        End SyncLock
      End Get
    End Property

    Friend ReadOnly Property Count As Integer
      Get
        SyncLock Entries
          Return Entries.Count
        End SyncLock
      End Get
    End Property

    ''' <summary>
    ''' A read-only live view of the entries.
    ''' </summary>
    Friend ReadOnly Property Items As IList(Of DataEntry)
      Get
        Return EntriesView
      End Get
    End Property

    ''' <summary>
    ''' Smallest UnitValue, infinities included. NaN on an empty store.
    ''' </summary>
    Friend ReadOnly Property Min As Double
      Get
        Return _Min
      End Get
    End Property

    ''' <summary>
    ''' Largest UnitValue; may be +Infinity. NaN on an empty store.
    ''' </summary>
    Friend ReadOnly Property Max As Double
      Get
        Return _Max
      End Get
    End Property

    ''' <summary>
    ''' Largest finite UnitValue, NaN when there is none.
    ''' </summary>
    Friend ReadOnly Property MaxNotInf As Double
      Get
        Return _MaxNotInf
      End Get
    End Property

    ''' <summary>
    ''' Mean of the finite UnitValues, NaN when there is none.
    ''' </summary>
    Friend ReadOnly Property Average As Double
      Get
        Return If(SumCount = 0, Double.NaN, Sum / SumCount)
      End Get
    End Property

    ''' <summary>
    ''' Mean of the finite UnitValues logged within one minute before the last entry.
    ''' </summary>
    Friend ReadOnly Property Average1Min As Double
      Get
        Return If(WindowCount = 0, Double.NaN, WindowSum / WindowCount)
      End Get
    End Property

    ''' <summary>
    ''' Time of the first entry that reached the minimum; Date.MinValue on an empty store.
    ''' </summary>
    Friend ReadOnly Property MinOccoured As Date
      Get
        Return _MinOccoured
      End Get
    End Property

    ''' <summary>
    ''' Time of the first entry that reached the maximum; Date.MinValue on an empty store.
    ''' </summary>
    Friend ReadOnly Property MaxOccoured As Date
      Get
        Return _MaxOccoured
      End Get
    End Property

    ''' <summary>
    ''' True once a frame with a secondary value was added through AddEntry(Device).
    ''' </summary>
    Friend ReadOnly Property ContainsMultipleValues As Boolean
      Get
        Return _ContainsMultipleValues
      End Get
    End Property

    ''' <summary>
    ''' Index of this store's first entry in the store it was taken from (cumulative), 0 for a root
    ''' store.
    ''' </summary>
    Friend ReadOnly Property StartOffset As Integer
      Get
        Return _StartOffset
      End Get
    End Property

    ''' <summary>
    ''' Stores the primary value of the frame with the given time, or the current time without one.
    ''' Nothing is ignored. Secondary values are not stored; they only set ContainsMultipleValues.
    ''' </summary>
    Friend Sub AddEntry(ByVal Frame As Devices.Device, Optional ByVal Time As Date = Nothing)
      If Frame Is Nothing Then Exit Sub
      If Frame.Secondary.IsSet Then _ContainsMultipleValues = True
      AddEntry(New DataEntry With {.DateTime = If(Time = Nothing, Date.Now, Time), .Value = Frame.Primary.Value, .Range = If(Frame.Primary.Range, ""), .Unit = If(Frame.Primary.Unit, ""), .UnitValue = Frame.Primary.UnitValue})
    End Sub

    Friend Sub AddEntry(ByVal Entry As DataEntry)
      SyncLock Entries
        Entries.Add(Entry)
        Dim V As Double = Entry.UnitValue
        If Not Double.IsNaN(V) Then
          If Double.IsNaN(_Min) OrElse V < _Min Then _Min = V : _MinOccoured = Entry.DateTime
          If Double.IsNaN(_Max) OrElse V > _Max Then _Max = V : _MaxOccoured = Entry.DateTime
        End If
        If App.IsNumeric(V) Then
          If Double.IsNaN(_MaxNotInf) OrElse V > _MaxNotInf Then _MaxNotInf = V
          Sum += V : SumCount += 1
          WindowSum += V : WindowCount += 1
        End If
        Dim Cutoff As Date = Entry.DateTime.AddMinutes(-1)
        Do While Entries(WindowStart).DateTime < Cutoff
          Dim Old As Double = Entries(WindowStart).UnitValue
          If App.IsNumeric(Old) Then WindowSum -= Old : WindowCount -= 1
          WindowStart += 1
        Loop
        ' Subtracting every value again can leave rounding residue, so an empty window restarts at 0.
        If WindowCount = 0 Then WindowSum = 0
      End SyncLock
    End Sub

    ''' <summary>
    ''' Removes all entries and resets the statistics, ContainsMultipleValues and StartOffset.
    ''' </summary>
    Friend Sub Clear()
      SyncLock Entries
        Entries.Clear()
        ResetStatistics()
        _ContainsMultipleValues = False
        _StartOffset = 0
      End SyncLock
    End Sub

    Private Sub ResetStatistics()
      _Min = Double.NaN : _Max = Double.NaN : _MaxNotInf = Double.NaN
      _MinOccoured = Date.MinValue : _MaxOccoured = Date.MinValue
      Sum = 0 : SumCount = 0
      WindowStart = 0 : WindowSum = 0 : WindowCount = 0
    End Sub

    ''' <summary>
    ''' A new store with the entries StartIndex..EndIndex (inclusive, clamped to the existing
    ''' entries) and its own statistics.
    ''' </summary>
    Friend Function GetRegionData(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As DataStore
      SyncLock Entries
        Dim First As Integer = Math.Max(0, StartIndex)
        Dim Last As Integer = Math.Min(EndIndex, Entries.Count - 1)
        Dim Result As New DataStore(Math.Max(0, Last - First + 1))
        For I As Integer = First To Last
          Result.AddEntry(Entries(I))
        Next
        Result._StartOffset = _StartOffset + First
        Return Result
      End SyncLock
    End Function

    ''' <summary>
    ''' The trailing entries not older than Span before the last entry, and at least two when the
    ''' store holds two, since the chart needs two points.
    ''' </summary>
    Friend Function GetLastData(ByVal Span As TimeSpan) As DataStore
      SyncLock Entries
        If Entries.Count = 0 Then Return GetRegionData(0, -1)
        Dim Cutoff As Date = Entries(Entries.Count - 1).DateTime - Span
        Dim First As Integer = Entries.Count - 1
        Do While First > 0 AndAlso Entries(First - 1).DateTime >= Cutoff
          First -= 1
        Loop
        Return GetRegionData(Math.Max(0, Math.Min(First, Entries.Count - 2)), Entries.Count - 1)
      End SyncLock
    End Function

#Region "Files"
    Friend Sub SaveAsXml(ByVal FileName As String)
      Throw New NotImplementedException()
    End Sub

    Friend Sub SaveAsCsv(ByVal FileName As String)
      Throw New NotImplementedException()
    End Sub

    Friend Sub SaveAsTxt(ByVal FileName As String)
      Throw New NotImplementedException()
    End Sub

    Friend Sub LoadFromXml(ByVal FileName As String)
      Throw New NotImplementedException()
    End Sub

    Friend Sub LoadFromP4075(ByVal FileName As String)
      Throw New NotImplementedException()
    End Sub
#End Region

#Region "Formatting"
    Private Shared ReadOnly Prefixes As String() = {"p", "n", "µ", "m", "", "k", "M", "G"}
    ' Index of the empty prefix in Prefixes; each step is a factor of 1000.
    Private Const NoPrefix As Integer = 4
    Private Shared ReadOnly Powers As Double() = {1.0, 1000.0, 1000000.0, 1000000000.0, 1000000000000.0}
    Private Shared ReadOnly ScaledUnits As String() = {"V", "A", "Ω", "Hz", "F", "H", "s"}

    ''' <summary>
    ''' Formats a base-unit value with an SI prefix that puts the number in [1, 1000) after
    ''' rounding to Digits (the power of ten of the last digit, -3 keeps up to three decimals).
    ''' Trailing zeros are dropped and exactly one space separates number and prefix plus unit,
    ''' for example 0.5, "V", -3 gives "500 mV". Only SI units (V, A, Ω, Hz, F, H, s) get a prefix.
    ''' Infinity gives "∞ " and the unit, NaN gives "-.---".
    ''' </summary>
    Friend Shared Function UnitValueToString(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer) As String
      If Double.IsNaN(UnitValue) Then Return "-.---"
      If Double.IsPositiveInfinity(UnitValue) Then Return ChrW(8734) & " " & Unit
      If Double.IsNegativeInfinity(UnitValue) Then Return "-" & ChrW(8734) & " " & Unit
      Dim Scaled As Double
      Dim Prefix As Integer = NoPrefix
      If Array.IndexOf(ScaledUnits, Unit) >= 0 Then
        Scaled = RoundScaled(UnitValue, Digits, Prefix)
      Else
        Scaled = Math.Round(UnitValue, -Digits, MidpointRounding.AwayFromZero) + 0.0
      End If
      Return Scaled.ToString("0." & New String("#"c, -Digits), App.SCul) & " " & Prefixes(Prefix) & Unit
    End Function

    ''' <summary>
    ''' Rounds like UnitValueToString with a prefix and returns the result in base units, for
    ''' example 0.123456 with -1 gives 0.1235 (123.5 m). Zero gives 0.0, infinities and NaN come
    ''' back unchanged.
    ''' </summary>
    Friend Shared Function RoundUnitValue(ByVal UnitValue As Double, ByVal Digits As Integer) As Double
      If Not App.IsNumeric(UnitValue) Then Return UnitValue
      Dim Prefix As Integer
      Dim Scaled As Double = RoundScaled(UnitValue, Digits, Prefix)
      Return Scale(Scaled, NoPrefix - Prefix)
    End Function

    ''' <summary>
    ''' Value.ToString in the current culture, a space, then the trimmed range and the unit.
    ''' </summary>
    Friend Shared Function ValueToString(ByVal Value As Double, ByVal Range As String, ByVal Unit As String) As String
      Return Value.ToString(App.SCul) & " " & Trim(Range) & Unit
    End Function

    ''' <summary>
    ''' Picks the prefix (returned in Prefix) for a finite value, rounds the scaled value to Digits
    ''' and moves one prefix up when rounding reaches 1000. A value that rounds to 0 gets no prefix.
    ''' </summary>
    Private Shared Function RoundScaled(ByVal UnitValue As Double, ByVal Digits As Integer, ByRef Prefix As Integer) As Double
      Prefix = NoPrefix
      If UnitValue = 0 Then Return 0.0
      Do While Prefix < Prefixes.Length - 1 AndAlso Math.Abs(Scale(UnitValue, Prefix - NoPrefix)) >= 1000
        Prefix += 1
      Loop
      Do While Prefix > 0 AndAlso Math.Abs(Scale(UnitValue, Prefix - NoPrefix)) < 1
        Prefix -= 1
      Loop
      Dim Rounded As Double = Math.Round(Scale(UnitValue, Prefix - NoPrefix), -Digits, MidpointRounding.AwayFromZero)
      If Math.Abs(Rounded) >= 1000 AndAlso Prefix < Prefixes.Length - 1 Then
        Prefix += 1
        Rounded = Math.Round(Scale(UnitValue, Prefix - NoPrefix), -Digits, MidpointRounding.AwayFromZero)
      End If
      If Rounded = 0 Then Prefix = NoPrefix
      ' Adding 0.0 turns -0.0 into 0.0.
      Return Rounded + 0.0
    End Function

    ''' <summary>
    ''' Divides Value by 1000^Steps, always through an exact power of ten, so 123.5 m becomes
    ''' 123.5 / 1000 rather than 123.5 * 0.001.
    ''' </summary>
    Private Shared Function Scale(ByVal Value As Double, ByVal Steps As Integer) As Double
      If Steps >= 0 Then Return Value / Powers(Steps)
      Return Value * Powers(-Steps)
    End Function
#End Region

  End Class
End Namespace
