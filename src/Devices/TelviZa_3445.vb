' Reassembles framed notification bytes and decodes each frame into the primary reading and the
' meter's status. PreProcessData appends to the shared buffer, and ChopBufferIntoMessage hands
' back one frame's bytes, or Nothing while a frame is incomplete. ApplyData then decodes RawData
' through the Extract helpers. The sign is taken directly from bit &H80 of RawData(10) inside
' ExtractRealValue, so the value does not depend on the Negative property being set first. Diode
' and Beep come from the rotary code, while LOZ and the rotary name go to AdditionalData.
Namespace Devices
''' <summary>
''' Uses the same D5 F0, payload, 0D framing as TelviZa_3442, with a four-digit value. RawData
''' positions used: 2 rotary, 3 to 6 digits, 7 decimal point, 8 unit, 9 range prefix, 10 and 11 flag
''' bytes.
''' </summary>
Public NotInheritable Class TelviZa_3445
    Inherits Device

    Public Sub New(Data As Byte())
        MyBase.New(Data)
    End Sub

    ''' <summary>
    ''' Bytes collected across calls until a full frame is present; consumed bytes and any leading
    ''' non-header bytes are removed.
    ''' </summary>
    Private Buffer As New List(Of Byte)
    Private Enum Controller As Byte
        Initializer1 = &HD5
        Initializer2 = &HF0
        Finisher = &HD
    End Enum
    Private HEAD_LENGTH As Integer = 2
    Private MIN_MESSAGE_LENGTH As Integer = 12
    Private TAIL_LENGTH As Integer = 1
    ''' <summary>
    ''' 15, the shortest possible frame, so no frame is looked for while the buffer is shorter than
    ''' this.
    ''' </summary>
    Private TOTAL_LENGTH As Integer = HEAD_LENGTH + MIN_MESSAGE_LENGTH + TAIL_LENGTH

    ''' <summary>
    ''' Codes for RawData(2). ApplyData uses Multi_Diode and Multi_Cont to set Diode and Beep, and
    ''' stores the name under Rotary, or the number for an unlisted code.
    ''' </summary>
    Private Enum Rotary As Byte
        Current_A_DC = 7
        Current_A_AC = &HC
        Current_mA_DC = 8
        Current_mA_AC = &HD
        Current_uA_DC = 9
        Current_uA_AC = &HE
        Voltage_DC = 2
        Voltage_AC = 1
        Voltage_Hz = &H10
        Multi_Res = &H40
        Multi_Cont = &H20
        Multi_Diode = &HF
        Capacitance = 5
        Temperature_Main = 6
    End Enum
    ''' <summary>
    ''' Bits of RawData(10).
    ''' </summary>
    Private Enum Flags1 As Byte
        Negative = &H80
        Hold = &H40
        LOZ = &H20
    End Enum
    ''' <summary>
    ''' Bits of RawData(11); REL has its own bit here.
    ''' </summary>
    Private Enum Flags2 As Byte
        AC = &H80
        DC = &H40
        REL = &H20
        Auto = &H10
        Min = &H8
        Max = &H4
        PMin = &H2
        PMax = &H1
    End Enum
    ''' <summary>
    ''' Prefix codes for RawData(9); Milli1 and Milli2 both map to m.
    ''' </summary>
    Private Enum Range As Byte
        None = 0
        Kilo = 1
        Mega = 2
        Nano = 3
        Micro = 4
        Milli1 = 5
        Milli2 = 6
    End Enum
    Private Enum Unit As Byte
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
        Model = "TelviZa 3445"
        Chipset = "DT965, TI CC2540"
        Type = DeviceType.HandDMM
        Connection = ConnectionType.BLE
        PacketSize = 0
        ComSettings = "19230,8,N,1"
    End Sub

    Public Overrides Sub ApplyData()
        Dim State1 As Flags1 = RawData(10)
        Dim State2 As Flags2 = RawData(11)
        Dim ModeSwitch As Rotary = RawData(2)

        ' Created fresh for each frame, since the Add calls below throw on duplicate keys.
        AdditionalData = New Dictionary(Of String, String)

        Primary.RawValue = ExtractRawValue(RawData)
        Primary.DecimalPos = ExtractDecimalPointPosition(RawData)
        ' Example: raw 5678 with decimal position 2 gives 56.78, negated when bit &H80 of
        ' RawData(10) is set.
        Primary.Value = ExtractRealValue(RawData, Primary.RawValue, Primary.DecimalPos)
        Primary.Range = ExtractRange(RawData)
        ' Only Value and Range feed this call, so setting Unit afterwards does not affect it.
        Primary.UnitValue = AdjustForUnitPrefix(Primary.Value, Primary.Range)
        Primary.Unit = ExtractUnit(RawData)

        Auto = (State2 And Flags2.Auto) <> 0
        DC = (State2 And Flags2.DC) <> 0
        AC = (State2 And Flags2.AC) <> 0
        REL = (State2 And Flags2.REL) <> 0
        Hold = (State1 And Flags1.Hold) <> 0
        Max = (State2 And Flags2.Max) <> 0
        Min = (State2 And Flags2.Min) <> 0
        ' Avg has no bit of its own and is reported when Min and Max are both set.
        Avg = Min And Max
        PMax = (State2 And Flags2.PMax) <> 0
        PMin = (State2 And Flags2.PMin) <> 0
        Negative = (State1 And Flags1.Negative) <> 0

        ' In this method Diode and Beep are only ever set to True, and they come from the rotary
        ' code rather than the unit byte.
        If ModeSwitch = Rotary.Multi_Diode Then
            Diode = True
        End If
        If ModeSwitch = Rotary.Multi_Cont Then
            Beep = True
        End If

        AdditionalData.Add("LOZ", ((State1 And Flags1.LOZ) <> 0).ToString)
        AdditionalData.Add("Rotary", ModeSwitch.ToString)
    End Sub

    Public Overrides Function PreProcessData(Data() As Byte) As Byte()
        Buffer.AddRange(Data)
        Return ChopBufferIntoMessage()
    End Function

    ''' <summary>
    ''' Returns the bytes from just after the D5 F0 header up to just before the next 0D at or after
    ''' index 15. It returns Nothing while that finisher or enough bytes are missing, and drops
    ''' bytes that do not start a header one at a time.
    ''' </summary>
    Private Function ChopBufferIntoMessage() As Byte()
        SyncLock Buffer
            Dim MessageLength As Integer = 0

            While Buffer.Count >= TOTAL_LENGTH
                If Buffer(0) = Controller.Initializer1 And Buffer(1) = Controller.Initializer2 Then
                    ' The finisher search starts at index 15, where the shortest frame ends, so a
                    ' 0D among the payload bytes is not taken as the end.
                    For I As Integer = TOTAL_LENGTH To Buffer.Count - 1
                        If Buffer(I) = Controller.Finisher Then
                            MessageLength = I - HEAD_LENGTH - TAIL_LENGTH
                            Exit For
                        End If
                    Next

                    If Buffer.Count < HEAD_LENGTH + MessageLength + TAIL_LENGTH Then
                        Return Nothing
                    End If
                    ' MessageLength is still 0 when no finisher was found, so this returns Nothing
                    ' and keeps the partial frame for more data.
                    If MessageLength < MIN_MESSAGE_LENGTH Then
                        Return Nothing
                    End If

                    ' An upper bound of MessageLength gives MessageLength + 1 bytes, for example
                    ' 13 for a finisher at 15, covering buffer indexes 2 to 14.
                    Dim Ret(MessageLength) As Byte

                    Try
                        System.Buffer.BlockCopy(Buffer.ToArray, HEAD_LENGTH, Ret, 0, MessageLength + 1)
                    Catch ex As Exception
                        Throw New Exception("Buffer couldnt be block-copied.")
                    End Try
                    ' The 0D at the finisher index is not removed; it sits at the front and is
                    ' dropped by RemoveAt on a later pass.
                    Buffer.RemoveRange(0, HEAD_LENGTH + MessageLength + TAIL_LENGTH)

                    Return Ret
                Else
                    Buffer.RemoveAt(0)
                End If
            End While
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads digits 3 to 6, least significant first, skipping bytes above 9. Example: 8, 7, 6, 5
    ''' give 8 + 70 + 600 + 5000 = 5678; the UInt16 multiplier peaks at 10000.
    ''' </summary>
    Private Function ExtractRawValue(RawData() As Byte) As Long
        Dim ret As Long

        ' This digit pattern is mapped to 65535, which ExtractRealValue turns into infinity.
        If RawData(3) = &HB And RawData(4) = &HA And RawData(5) = 0 And RawData(6) = &HB Then
            ret = 65535
        Else
            Dim mul As UInt16 = 1
            For I As Integer = 3 To 6
                If RawData(I) <= 9 Then
                    ret += RawData(I) * mul
                    mul *= 10
                End If
            Next
        End If

        Return ret
    End Function

    Private Function ExtractRealValue(RawData() As Byte, RawValue As Long, DecimalPos As Integer) As Double
        Dim ret As Double
        If RawValue = 65535 Then
            ret = Double.PositiveInfinity
        Else
            ret = RawValue / (10 ^ DecimalPos)
        End If

        ' The sign is applied after the infinity case too, so 65535 with this bit set gives
        ' negative infinity.
        If (RawData(10) And &H80) <> 0 Then
            ret *= -1
        End If

        Return ret
    End Function

    ''' <summary>
    ''' A byte with no matching Case falls through to the throw, so only the seven listed codes are
    ''' accepted; None gives an empty prefix.
    ''' </summary>
    Private Function ExtractRange(RawData() As Byte) As String
        Select Case RawData(9)
            Case Range.Kilo
                Return "k"
            Case Range.Mega
                Return "M"
            Case Range.Nano
                Return "n"
            Case Range.Micro
                Return "µ"
            Case Range.Milli1
                Return "m"
            Case Range.Milli2
                Return "m"
            Case Range.None
                Return ""
        End Select
        Throw New UnknownDataException("Unknown range!", RawData)
    End Function

    ''' <summary>
    ''' Code 0 has no entry here and throws, as does any other unlisted byte. The continuity and
    ''' diode codes only pick the symbol, since Beep and Diode come from the rotary byte.
    ''' </summary>
    Private Function ExtractUnit(RawData() As Byte) As String
        Select Case RawData(8)
            Case Unit.Volt
                Return "V"
            Case Unit.Ampere
                Return "A"
            Case Unit.Ohmega
                Return "Ω"
            Case Unit.Frequency
                Return "Hz"
            Case Unit.ContinuityOhm
                Return "Ω"
            Case Unit.DiodeVolt
                Return "V"
            Case Unit.TempC
                Return "°C"
            Case Unit.TempF
                Return "°F"
            Case Unit.Percent
                Return "%"
            Case Unit.Capacity
                Return "F"
        End Select
        Throw New UnknownDataException("Unknown unit!", RawData)
    End Function

    ''' <summary>
    ''' Codes 1 and 4 give one decimal place, 2 gives two, 3 and 6 give three, and anything else
    ''' gives none. Example: code 6 with raw 5678 gives 5.678.
    ''' </summary>
    Private Function ExtractDecimalPointPosition(RawData() As Byte) As Integer
        Select Case RawData(7)
            Case 1, 4
                Return 1
            Case 2
                Return 2
            Case 3, 6
                Return 3
        End Select
        Return 0
    End Function
End Class
End Namespace
