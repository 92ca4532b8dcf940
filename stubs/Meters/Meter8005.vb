' Stand-in for the TelviZa 8005 sound level meter: streams live readings in its A5-prefixed
' messages and answers the data logger download poll (5A AC) with logger records made from the
' samples it is given.
Imports System.Globalization
Imports System.Threading

Class Meter8005
    Private ReadOnly Link As Link
    Private ReadOnly Records As New List(Of Byte())
    ''' <summary>True while a download runs: the live stream pauses.</summary>
    Private Downloading As Boolean
    ''' <summary>Polls that were already on the line when a download ended are not answered again.</summary>
    Private QuietUntil As Date

    ''' <summary>
    ''' Specs come in fours: unit (dBA or dBC), start time, interval in seconds, samples in dB
    ''' separated by commas.
    ''' </summary>
    Sub New(ByVal Link As Link, ByVal Specs As String())
        Me.Link = Link
        For i As Integer = 0 To Specs.Length - 4 Step 4
            Records.Add(Record(Specs(i), Date.Parse(Specs(i + 1), CultureInfo.InvariantCulture), CByte(Specs(i + 2)),
                               Specs(i + 3).Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture))))
        Next
    End Sub

    ''' <summary>
    ''' A logger record: AA (dBA) or CC (dBC); the start as BCD year - 2000, month, day, hour (units,
    ''' bit 4 adds 10, bit 5 adds 12), minute, second; the interval in seconds; AC; then each
    ''' sample as two BCD bytes of tenths of a dB (65.4 -> 06 54).
    ''' </summary>
    Private Shared Function Record(ByVal Unit As String, ByVal Start As Date, ByVal Interval As Byte, ByVal Samples As IEnumerable(Of Double)) As Byte()
        Dim Hour As Integer = Start.Hour
        Dim HourByte As Integer = If(Hour >= 12, &H20, 0)
        If Hour >= 12 Then Hour -= 12
        If Hour >= 10 Then HourByte += &H10 : Hour -= 10
        Dim R As New List(Of Byte) From {If(Unit = "dBC", CByte(&HCC), CByte(&HAA)), Bcd(Start.Year - 2000), Bcd(Start.Month), Bcd(Start.Day),
                                         CByte(HourByte + Hour), Bcd(Start.Minute), Bcd(Start.Second), Interval, &HAC}
        For Each Sample As Double In Samples
            R.AddRange(Level(Sample))
        Next
        Return R.ToArray()
    End Function

    Private Shared Function Bcd(ByVal Value As Integer) As Byte
        Return CByte((Value \ 10) * 16 + Value Mod 10)
    End Function

    Private Shared Function Level(ByVal Db As Double) As Byte()
        Dim Tenths As Integer = CInt(Math.Round(Db * 10))
        Return {Bcd(Tenths \ 100), Bcd(Tenths Mod 100)}
    End Function

    ''' <summary>
    ''' Live stream: dBA, Fast, range 30-80 and the level, one group every 60 ms.
    ''' </summary>
    Sub Run()
        Dim Reader As New Thread(AddressOf Listen)
        Reader.IsBackground = True
        Reader.Start()
        Dim T As Double
        Do
            Dim Db As Byte() = Level(60 + 5 * Math.Sin(T))
            T += 0.02
            SyncLock Me
                If Not Downloading Then Link.Send({&HA5, &H1B, &HA5, &H2, &HA5, &H30, &HA5, &HD, Db(0), Db(1), 0, &HB})
            End SyncLock
            Thread.Sleep(60)
        Loop
    End Sub

    Private Sub Listen()
        Dim Last As Byte
        Do
            For Each B As Byte In Link.Receive()
                If Last = &H5A AndAlso B = &HAC AndAlso Date.Now > QuietUntil Then Download()
                Last = B
            Next
        Loop
    End Sub

    ''' <summary>
    ''' BB on its own announces the download; the records follow, and DD ends it.
    ''' </summary>
    Private Sub Download()
        SyncLock Me
            Downloading = True
        End SyncLock
        Thread.Sleep(100)
        Link.Send({&HBB})
        Thread.Sleep(200)
        For Each R As Byte() In Records
            Link.Send(R)
        Next
        Link.Send({&HDD})
        Console.WriteLine("download: {0} records, {1} bytes", Records.Count, Records.Sum(Function(R) R.Length))
        QuietUntil = Date.Now.AddSeconds(1)
        Downloading = False
    End Sub
End Class
