' Stand-in for the TelviZa 4075 bench meter: answers the text commands that TelviZa_4075.vb sends
' (one per line, CRLF), keeps the state they set, and streams readings for the function that is set.
Imports System.Globalization
Imports System.Text
Imports System.Threading

Class Meter4075
    Private Shared ReadOnly Enc As Encoding = Encoding.GetEncoding("iso-8859-1")
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' CONF code -> CONFIG? reply, reading line ({0} the value, {1} CEL or FER) and the value at
    ''' rest (temperatures in degrees Celsius).
    ''' </summary>
    Private Shared ReadOnly Functions As New Dictionary(Of String, Object()) From {
        {"VOLT", {"Voltage V DC", "{0} V DC", 1.2345}},
        {"VOLT:AC", {"Voltage V AC", "M {0} V AC" & vbCrLf & "S +50.00 Hz", 230.01}},
        {"MVOLT", {"Voltage mV DC", "{0} mV DC", 0.012345}},
        {"MVOLT:AC", {"Voltage mV AC", "M {0} mV AC" & vbCrLf & "S +50.00 Hz", 0.1234}},
        {"CURR", {"Current A DC", "{0} A DC", 1.234}},
        {"CURR:AC", {"Current A AC", "M {0} A AC" & vbCrLf & "S +50.00 Hz", 2.5}},
        {"MCUR", {"Current mA DC", "{0} A DC", 0.01234}},
        {"MCUR:AC", {"Current mA AC", "M {0} A AC" & vbCrLf & "S +50.00 Hz", 0.0456}},
        {"UCUR", {"Current uA DC", "{0} A DC", 0.000123}},
        {"UCUR:AC", {"Current uA AC", "M {0} A AC" & vbCrLf & "S +50.00 Hz", 0.000456}},
        {"RES", {"Resistance OHM", "{0} OHM", 470.0}},
        {"FREQ", {"Frequence Hz", "{0} Hz FREQ", 1000.0}},
        {"CAP", {"Capacitance pF", "{0} pF CAP", 4700.0}},
        {"DIOD", {"Diode V", "{0} V", 0.5123}},
        {"CONT", {"Continue OHM", "{0} OHM", 12.3}},
        {"TCK", {"Thermocouple K type", "{0} {1} TCK", 23.4}},
        {"TCJ", {"Thermocouple J type", "{0} {1} TCJ", 23.5}},
        {"TCR", {"Thermocouple R type", "{0} {1} TCR", 23.6}},
        {"TCN", {"Thermocouple N type", "{0} {1} TCN", 23.7}},
        {"TCB", {"Thermocouple B type", "{0} {1} TCB", 23.8}},
        {"TCS", {"Thermocouple S type", "{0} {1} TCS", 23.9}},
        {"TCT", {"Thermocouple T type", "{0} {1} TCT", 24.0}},
        {"PT1H", {"RTD Pt100", "{0} {1} PT100", 21.1}},
        {"PT5H", {"RTD Pt500", "{0} {1} PT500", 21.2}},
        {"PT1K", {"RTD Pt1000", "{0} {1} PT1000", 21.3}},
        {"CU50", {"RTD Cu50", "{0} {1} CU50", 21.4}},
        {"NI1H", {"RTD Ni120", "{0} {1} NI120", 21.5}}}

    Private ReadOnly Link As Link
    Private ReadOnly Noise As New Random()
    Private Func As String = "VOLT"
    Private Fahrenheit As Boolean
    ''' <summary>Readings still to stream; Integer.MaxValue streams on (READ:GOON).</summary>
    Private ToSend As Integer
    Private Ip As String = "192.168.1.25"
    Private Mac As String = "00:1A:2B:3C:4D:5E"
    Private ClockOffset As TimeSpan
    Private LogMemory As String = "INTERNAL", LogSamples As Integer = 100, LogInterval As Integer = 1
    Private LogStarted As Date = Date.MaxValue

    Sub New(ByVal Link As Link)
        Me.Link = Link
    End Sub

    Sub Run()
        Dim Reader As New Thread(AddressOf Listen)
        Reader.IsBackground = True
        Reader.Start()
        Do
            If ToSend > 0 Then
                If ToSend <> Integer.MaxValue Then ToSend -= 1
                Send(Reading())
            End If
            Thread.Sleep(500)
        Loop
    End Sub

    ''' <summary>
    ''' The reading line of the set function: the value at rest with a little noise, to five
    ''' significant digits.
    ''' </summary>
    Private Function Reading() As String
        Dim F As Object() = Functions(Func)
        Dim Value As Double = CDbl(F(2)) * (1 + (Noise.NextDouble() - 0.5) / 500)
        If Fahrenheit Then Value = Value * 9 / 5 + 32
        Value = Math.Round(Value, Math.Max(0, 4 - CInt(Math.Floor(Math.Log10(Math.Abs(Value))))))
        Return String.Format(Inv, CStr(F(1)), Value.ToString("+0.0#####;-0.0#####", Inv), If(Fahrenheit, "FER", "CEL"))
    End Function

    Private Sub Listen()
        Dim Pending As String = ""
        Do
            Pending &= Enc.GetString(Link.Receive())
            Dim EndPos As Integer = Pending.IndexOf(vbLf)
            While EndPos >= 0
                Dim Command As String = Pending.Substring(0, EndPos).Trim()
                Pending = Pending.Substring(EndPos + 1)
                Dim Reply As String = Answer(Command)
                Console.WriteLine("< " & Command & If(Reply Is Nothing, "", "   > " & Reply))
                If Reply IsNot Nothing Then Send(Reply)
                EndPos = Pending.IndexOf(vbLf)
            End While
        Loop
    End Sub

    ''' <summary>
    ''' Applies one command; returns its reply line, or Nothing for the commands the program sends
    ''' without waiting (CONF:, IP:SET, MAC:SET, UNIT:, READ:).
    ''' </summary>
    Private Function Answer(ByVal Command As String) As String
        Dim Space As Integer = Command.IndexOf(" "c)
        Dim Head As String = If(Space < 0, Command, Command.Substring(0, Space))
        Dim Arg As String = If(Space < 0, "", Command.Substring(Space + 1))
        Select Case Head
            Case "*IDN?"
                Return "TELVIZA PRUEF-UND,TelviZa 4075,40750001,1.00"
            Case "READ:GOON"
                ToSend = Integer.MaxValue
            Case "READ:?"
                ToSend = 1
            Case "READ:NUMBER"
                ToSend = Integer.Parse(Arg, Inv)
            Case "CONFIG?"
                Return CStr(Functions(Func)(0))
            Case "UNIT?"
                Return "TEMP UNIT=" & If(Fahrenheit, "FER", "CEL")
            Case "UNIT:C", "UNIT:F"
                Fahrenheit = Head = "UNIT:F"
            Case "IP?"
                Return "IP:" & Ip
            Case "IP:SET"
                Ip = Arg
            Case "MAC?"
                Return "MAC:" & Mac
            Case "MAC:SET"
                Mac = Arg.Replace("."c, ":"c)
            Case "TIME?"
                Return "SYSTIME:" & (Date.Now + ClockOffset).ToString("yyyy-MM-dd HH:mm", Inv)
            Case "TIME:SET"
                ClockOffset = Date.ParseExact(Arg, "yyyy-MM-dd-HH-mm", Inv) - Date.Now
                Return "TIME SET OK"
            Case "MEM:INTERNAL", "MMEM:SD", "MMEM:USB"
                LogMemory = Head.Substring(Head.IndexOf(":"c) + 1)
                Dim Parts As String() = Arg.Split(","c)
                LogSamples = Integer.Parse(Parts(0), Inv)
                LogInterval = Integer.Parse(Parts(1), Inv)
                Return If(LogMemory = "INTERNAL", "INT", If(LogMemory = "SD", "SD", "USBdisk")) & " Logger set OK"
            Case "MEM:START", "MMEM:START"
                LogStarted = Date.Now
                Console.WriteLine(String.Format(Inv, "logging to {0}: {1} samples every {2} s", LogMemory, LogSamples, LogInterval))
                Return "Logger Start"
            Case "MEM:STOP", "MMEM:STOP"
                Dim Logged As Integer = CInt(Math.Min(LogSamples, Math.Floor(Math.Max(0, (Date.Now - LogStarted).TotalSeconds) / LogInterval)))
                LogStarted = Date.MaxValue
                Console.WriteLine(String.Format(Inv, "logging stopped: {0} of {1} samples in {2}", Logged, LogSamples, LogMemory))
                Return "Logger Stop"
            Case Else
                If Head.StartsWith("CONF:") AndAlso Functions.ContainsKey(Head.Substring(5)) Then Func = Head.Substring(5)
        End Select
        Return Nothing
    End Function

    Private Sub Send(ByVal Line As String)
        Link.Send(Enc.GetBytes(Line & vbCrLf))
    End Sub
End Class
