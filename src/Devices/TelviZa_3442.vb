' Turns a stream of notification bytes from the meter into complete frames, then decodes each
' frame into the primary reading, its unit and prefix, and the status flags. PreProcessData
' appends each incoming chunk to a shared buffer. ChopBufferIntoMessage returns one frame's bytes
' once a D5 F0 header and a later 0D finisher are both present, or Nothing while it waits for
' more. ApplyData then reads fixed positions of RawData through the Extract helpers to fill
' Primary, the flag properties and AdditionalData. ExtractFlags must run before the value is
' scaled, because SignFactor reads the Negative flag that it sets.
Namespace Devices
Public Class TelviZa_3442
    Inherits Device

    Sub New(Data As Byte())
        MyBase.New(Data)
    End Sub

    ''' <summary>
    ''' Holds bytes received across calls until a full frame can be cut out; bytes in front of a
    ''' header are dropped, and a frame's bytes are removed once returned.
    ''' </summary>
    Private Buffer As New List(Of Byte)
    ''' <summary>
    ''' Frame markers: a frame starts with D5 F0 and ends with a 0D byte.
    ''' </summary>
    Private Enum Controller As Byte
        Initializer1 = &HD5
        Initializer2 = &HF0
        Finisher = &HD
    End Enum
    Private HEAD_LENGTH As Integer = 2
    Private MIN_MESSAGE_LENGTH As Integer = 12
    Private TAIL_LENGTH As Integer = 1
    ''' <summary>
    ''' 15 bytes, the shortest frame (header, 12 payload bytes, finisher); the chopper does nothing
    ''' until the buffer holds at least this many.
    ''' </summary>
    Private TOTAL_LENGTH As Integer = HEAD_LENGTH + MIN_MESSAGE_LENGTH + TAIL_LENGTH

    ''' <summary>
    ''' Rotary switch codes read from RawData(2); a code not listed here is added to AdditionalData
    ''' as its number.
    ''' </summary>
    Private Enum Mode As Byte
        V_AC = 1
        V_AC_LP = 17
        V_DC = 2
        mV_DC = 3
        mV_AC = &HB
        Hz = &H10
        R = 4
        Diode = &HF
        C = 5
        Temp = 6
        A_DC = 7
        A_AC = &HC
        mA_DC = 8
        mA_AC = &HD
        mA_420 = &HA
        uA_DC = 9
        uA_AC = &HE
    End Enum
    ''' <summary>
    ''' Bit masks tested against RawData(11).
    ''' </summary>
    Private Enum Flags1 As Byte
        Negative = &H80
        A = &H40
        Hold = &H20
        LoPass = &H10
        HiRes = &H8
    End Enum
    ''' <summary>
    ''' Bit masks tested against RawData(12).
    ''' </summary>
    Private Enum Flags2 As Byte
        AC = &H80
        DC = &H40
        Manual = &H20
        Auto = &H10
        Min = &H8
        Max = &H4
        PMin = &H2
        PMax = &H1
    End Enum
    ''' <summary>
    ''' Prefix codes read from RawData(10); pairs such as Kilo1 and Kilo2 give the same symbol and
    ''' differ only in the UnitPrefixIsSecondary entry.
    ''' </summary>
    Private Enum Range As Byte
        None = 0
        Mega = 2
        Nano = 3
        Kilo1 = 1
        Kilo2 = 7
        Milli1 = &H50
        Milli2 = 5
        Micro1 = 4
        Micro2 = 6
        s = &HFF
    End Enum
    ''' <summary>
    ''' Unit codes read from RawData(9).
    ''' </summary>
    Private Enum Unit As Byte
        None = 0
        Volt = 1
        Ampere = 2
        Ohmega = 3
        Frequency = 4
        Capacity = 5
        ContinuityOhm = 6
        DiodeVolt = 7
        TempC = 8
        TempF = 9
        Percent = 10
    End Enum

    Public Overrides Sub ApplyInfo()
        Model = "TelviZa 3442"
        Chipset = "DT987, TI CC2540"
        Type = DeviceType.HandDMM
        Connection = ConnectionType.BLE
        PacketSize = 0
        ComSettings = "19230,8,N,1"
        HasExtraFunction = False
    End Sub

    Public Overrides Sub ApplyData()
        ' A new dictionary is needed for each frame because the helpers below use Add, which
        ' throws on a key that is already present.
        AdditionalData = New Dictionary(Of String, String)

        Dim ModeInfo As Mode = RawData(2)
        AdditionalData.Add("Rotary", ModeInfo.ToString)

        ' Runs before the value is scaled because SignFactor, called from AdjustDecimalPointValue,
        ' reads the Negative flag set here.
        ExtractFlags(RawData)
        Primary.RawValue = ExtractRawValue(RawData)
        Primary.DecimalPos = ExtractDecimalPointPosition(RawData)
        ' Example: raw 12345 with decimal position 3 gives 12.345, or -12.345 when the Negative
        ' bit is set.
        Primary.Value = AdjustDecimalPointValue(Primary.RawValue, Primary.DecimalPos)
        Primary.Range = ExtractRange(RawData)
        Primary.Unit = ExtractUnit(RawData)
        Primary.UnitValue = AdjustForUnitPrefix(Primary.Value, Primary.Range)
        Primary.IsSet = True
    End Sub

    Public Overrides Function PreProcessData(Data() As Byte) As Byte()
        ' Bytes are appended outside the lock; a call may return Nothing and leave a partial frame
        ' for the next call.
        Me.Buffer.AddRange(Data)
        Return ChopBufferIntoMessage()
    End Function

    Private Function ChopBufferIntoMessage() As Byte()
        SyncLock Buffer
            Dim MessageLength As Integer = 0

            ' Each pass either returns a frame, returns Nothing to wait for more bytes, or drops
            ' one byte, so the loop always ends.
            While Buffer.Count >= TOTAL_LENGTH
                If Buffer(0) = Controller.Initializer1 And Buffer(1) = Controller.Initializer2 Then
                    ' The finisher search starts at index 15, where the shortest frame ends, so a
                    ' 0D among the payload bytes is not taken as the end.
                    For I As Integer = TOTAL_LENGTH To Buffer.Count - 1
                        If Buffer(I) = Controller.Finisher Then
                            ' The payload length excludes the header and the finisher; a finisher
                            ' at index 15 gives 12.
                            MessageLength = I - HEAD_LENGTH - TAIL_LENGTH
                            Exit For
                        End If
                    Next

                    If Buffer.Count < HEAD_LENGTH + MessageLength + TAIL_LENGTH Then
                        Return Nothing
                    End If
                    ' When no finisher was found, MessageLength stays 0, so this returns Nothing
                    ' and the partial frame waits for more data.
                    If MessageLength < MIN_MESSAGE_LENGTH Then
                        Return Nothing
                    End If

                    ' A VB array is sized by its upper bound, so this holds MessageLength + 1
                    ' bytes: buffer indexes 2 up to the byte just before the finisher, for example
                    ' 2 to 14 when the finisher is at 15.
                    Dim Ret(MessageLength) As Byte

                    Try
                        System.Buffer.BlockCopy(Buffer.ToArray, HEAD_LENGTH, Ret, 0, MessageLength + 1)
                    Catch ex As Exception
                        Throw New Exception("Buffer couldnt be block-copied.")
                    End Try
                    ' Removes exactly the bytes up to the finisher's index, so the 0D itself stays
                    ' at the front and is dropped by the resync branch on a later pass.
                    Buffer.RemoveRange(0, HEAD_LENGTH + MessageLength + TAIL_LENGTH)

                    Return Ret
                Else
                    ' No header at the front: discard one byte and test the next position, which
                    ' resynchronizes after noise or a partial frame.
                    Buffer.RemoveAt(0)
                End If
            End While
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the prefix code in RawData(10) to a symbol and records in AdditionalData whether it was
    ''' the secondary code of a pair. None gives an empty symbol, and any byte without a Case, such
    ''' as &amp;HFF, throws UnknownDataException.
    ''' </summary>
    Private Function ExtractRange(RawData() As Byte) As String
        Dim Expo As Range = RawData(10)
        Dim Symbol As String = ""
        Dim IsSecondary As Boolean = False

        Select Case Expo
            Case Range.Kilo1
                Symbol = "k"
            Case Range.Kilo2
                Symbol = "k"
                IsSecondary = True
            Case Range.Mega
                Symbol = "M"
            Case Range.Nano
                Symbol = "n"
            Case Range.Micro1
                Symbol = "µ"
            Case Range.Micro2
                Symbol = "µ"
                IsSecondary = True
            Case Range.Milli1
                Symbol = "m"
            Case Range.Milli2
                Symbol = "m"
                IsSecondary = True
            Case Range.None
            Case Else
                Throw New UnknownDataException("Unknown Range!", RawData)
        End Select
        AdditionalData.Add("UnitPrefixIsSecondary", IsSecondary.ToString())
        Return Symbol
    End Function

    ''' <summary>
    ''' Maps RawData(9) to a unit symbol. None yields a single space, the continuity and diode codes
    ''' also set Beep or Diode, and any other byte throws.
    ''' </summary>
    Private Function ExtractUnit(RawData() As Byte) As String
        Dim Code As Unit = RawData(9)
        Dim Symbol As String
        Select Case Code
            Case Unit.None
                Symbol = " "
            Case Unit.Volt
                Symbol = "V"
            Case Unit.Ampere
                Symbol = "A"
            Case Unit.Ohmega
                Symbol = "Ω"
            Case Unit.Frequency
                Symbol = "Hz"
            Case Unit.ContinuityOhm
                Beep = True
                Symbol = "Ω"
            Case Unit.DiodeVolt
                Diode = True
                Symbol = "V"
            Case Unit.TempC
                Symbol = "°C"
            Case Unit.TempF
                Symbol = "°F"
            Case Unit.Percent
                Symbol = "%"
            Case Unit.Capacity
                Symbol = "F"
            Case Else
                Throw New UnknownDataException("Unknown unit!", RawData)
        End Select
        Return Symbol
    End Function

    ''' <summary>
    ''' Converts RawData(8) codes 0 to 4 into 1 to 5 decimal places; any other code means no decimal
    ''' places, so the raw digits are used unscaled.
    ''' </summary>
    Private Function ExtractDecimalPointPosition(RawData() As Byte) As Integer
        Dim Position As Byte = RawData(8)
        Dim ret As Integer
        Select Case Position
            Case 0
                ret = 1
            Case 1
                ret = 2
            Case 2
                ret = 3
            Case 3
                ret = 4
            Case 4
                ret = 5
            Case Else
                ret = 0
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Splits the two status bytes into the base class flag properties and also records each Flags1
    ''' bit by name in AdditionalData.
    ''' </summary>
    Private Sub ExtractFlags(RawData() As Byte)
        Dim Status1 As Flags1 = RawData(11)
        Dim Status2 As Flags2 = RawData(12)
        Negative = (Status1 And Flags1.Negative) <> 0
        Hold = (Status1 And Flags1.Hold) <> 0

        For Each f As Flags1 In [Enum].GetValues(GetType(Flags1))
            ' Keys look like Flags1:Hold, one for each of the five Flags1 members, with True or
            ' False as the value.
            AdditionalData.Add("Flags1:" & f.ToString, ((f And Status1) <> 0).ToString())
        Next

        AC = (Status2 And Flags2.AC) <> 0
        DC = (Status2 And Flags2.DC) <> 0
        Auto = (Status2 And Flags2.Auto) <> 0
        Manual = (Status2 And Flags2.Manual) <> 0
        ' No separate REL bit is read here; relative mode is taken as Auto and Manual both set,
        ' just as Avg below is Min and Max both set.
        REL = Auto And Manual
        Min = (Status2 And Flags2.Min) <> 0
        Max = (Status2 And Flags2.Max) <> 0
        Avg = Max And Min
        PMin = (Status2 And Flags2.PMin) <> 0
        PMax = (Status2 And Flags2.PMax) <> 0
    End Sub

    ''' <summary>
    ''' Builds the displayed number from digit bytes 3 to 7, least significant first, skipping any
    ''' byte above 9 without advancing the multiplier. Example: bytes 5, 4, 3, 2, 1 give 5 + 40 +
    ''' 300 + 2000 + 10000 = 12345.
    ''' </summary>
    Private Function ExtractRawValue(RawData() As Byte) As Long
        Dim ret As Long

        ' This digit pattern is mapped to 65535, which AdjustDecimalPointValue turns into positive
        ' infinity.
        If RawData(3) = &HB And RawData(4) = &HB And RawData(5) = &HA And RawData(6) = 0 And RawData(7) = &HB Then
            ret = 65535
        Else
            Dim mul As Integer = 1
            For I As Integer = 3 To 7
                If RawData(I) <= 9 Then
                    ret += RawData(I) * mul
                    mul *= 10
                End If
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Divides by ten to the power of the decimal position and then applies the sign; the 65535
    ''' value becomes positive infinity with no sign applied.
    ''' </summary>
    Private Function AdjustDecimalPointValue(RawValue As Long, DecimalPoint As Integer) As Double
        Dim ret As Double
        If RawValue = 65535 Then
            ret = Double.PositiveInfinity
        Else
            ret = (RawValue / (10 ^ DecimalPoint)) * SignFactor()
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Depends on Negative having been set by ExtractFlags for the current frame.
    ''' </summary>
    Private Function SignFactor() As Integer
        If Negative Then
            Return -1
        End If
        Return 1
    End Function
End Class
End Namespace
