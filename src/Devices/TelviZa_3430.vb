' Decodes 14-byte frames from a handheld meter that arrive as 7-bit data with odd parity in bit 7
' and end in a CR LF pair. PreProcessData cuts one frame out of Buffer at a terminator and
' discards everything else buffered. ApplyData then checks parity and framing on the frame held in
' RawData, strips the parity bits, and builds the reading from five digit nibbles, a function byte
' that picks the unit, a range byte that picks prefix and decimal point, and flag bits.
' CalculateParityO7 and SimulateParityO7 are the parity helpers ApplyData depends on.
Namespace Devices

    Public NotInheritable Class TelviZa_3430
        Inherits Device

        ''' <summary>
        ''' Accumulates received bytes until a terminator appears; PreProcessData and
        ''' DeleteWrongDataInBuffer are what empty it.
        ''' </summary>
        Private Buffer As List(Of Byte)

        Public Sub New(Data As Byte())
            MyBase.New(Data)

            Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3430"
            Chipset = "ES51932/ES51922"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.Serial
            PacketSize = 14
            ComSettings = "19230,8,N,1"

            ' IntPtr.Size is 8 only in a 64-bit process, which selects the matching installer.
            If IntPtr.Size = 8 Then
                Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_3430"), "CP210xVCPInstaller_x64.exe")
            Else
                Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_3430"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        ''' <summary>
        ''' RawData is modified in place: bytes 0 and 11 are rebuilt and, once the parity loop
        ''' passes, bit 7 of every byte is clear.
        ''' </summary>
        Public Overrides Sub ApplyData()
            Dim Parity As ParityState

            ' Bytes 0 and 11 are rebuilt from their low nibble with upper nibble 3 and a bit 7
            ' that always satisfies the odd check below, so their received upper bits can never
            ' fail parity or the 0x30 check; e.g. low nibble 5 (two bits set) becomes 0xB5, then
            ' 0x35 after stripping.
            RawData(0) = SimulateParityO7(RawData(0))
            RawData(11) = SimulateParityO7(RawData(11))

            ' Odd parity over all eight bits: an even count in bits 0–6 requires bit 7 set and an
            ' odd count requires it clear; a mismatch aborts the reading, otherwise bit 7 is
            ' cleared so later comparisons work on 7-bit values.
            For i As Integer = 0 To RawData.Length - 1
                Parity = CalculateParityO7(RawData(i))

                If (Parity = ParityState.Even AndAlso (RawData(i) And &H80) = 0) OrElse (Parity = ParityState.Odd AndAlso (RawData(i) And &H80) <> 0) Then
                    Throw New UnknownDataException("Wrong parity bit in byte " & CStr(i) & "!", RawData)
                Else
                    RawData(i) = CByte(RawData(i) And &H7F)
                End If
            Next i

            ' After stripping, the frame must end in CR (0x0D) and LF (0x0A); PreProcessData
            ' matched that LF while its parity bit was still set (0x8A).
            If RawData(12) <> &HD Then
                Throw New UnknownDataException("Byte 12 must be 0x0D!", RawData)
            End If

            If RawData(13) <> &HA Then
                Throw New UnknownDataException("Byte 13 must be 0x0A!", RawData)
            End If

            ' Bits 4–6 of each data byte must be 011, so bytes 0–11 lie between 0x30 and 0x3F, the
            ' characters "0" to "?" that the function and range cases below compare against.
            For i As Integer = 0 To 11
                If (RawData(i) And &H70) <> &H30 Then
                    Throw New UnknownDataException("Byte " & CStr(i) & " upper nibble must be 0x30!", RawData)
                End If
            Next i

            ' Without the overload bit (byte 7 bit 0) the low nibbles of bytes 1–5 form a
            ' five-digit count, e.g. nibbles 1, 2, 3, 4, 5 give 12345; with it set, RawValue is
            ' replaced by UShort.MaxValue further down.
            If (RawData(7) And &H1) = 0 AndAlso (RawData(9) And &H100) = 0 Then
                'All Data is Primary Data
                Primary.RawValue = CUShort((RawData(1) And &HF) * 10000)

                Primary.RawValue += CUShort((RawData(2) And &HF) * 1000)

                Primary.RawValue += CUShort((RawData(3) And &HF) * 100)

                Primary.RawValue += CUShort((RawData(4) And &HF) * 10)

                Primary.RawValue += CUInt(RawData(5) And &HF)
            End If

            ' Byte 6 selects the function and so the unit; for multi-range functions byte 0
            ' selects prefix and decimal point. In every case divisor and DecimalPos agree so that
            ' DecimalPos is the number of digits before the point, e.g. 12345 with ";" and range
            ' "1" becomes 12.345 V with DecimalPos 2.
            Select Case RawData(6)
                Case &H30 '"0"
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.DecimalPos = 2
                    Primary.Value = CDbl(Primary.RawValue) / 1000
                Case &H31 '"1"
                    Primary.Unit = "V"
                    Primary.Range = ""
                    Primary.DecimalPos = 1
                    Primary.Value = CDbl(Primary.RawValue) / 10000
                    ' Function "1" sets Diode, which also keeps the bargraph hidden below.
                    Diode = True
                Case &H32 '"2"
                    ' Byte 7 bit 3 switches this function from frequency to percent; the percent
                    ' branch ignores byte 0 and always divides by 10, e.g. 12345 gives 1234.5 %.
                    If (RawData(7) And &H8) = 0 Then
                        Primary.Unit = "Hz"
                        Select Case RawData(0)
                            Case &H30 '"0"
                                Primary.Range = ""
                                Primary.DecimalPos = 3
                                Primary.Value = CDbl(Primary.RawValue) / 100
                            Case &H31 '"1"
                                Primary.Range = ""
                                Primary.DecimalPos = 4
                                Primary.Value = CDbl(Primary.RawValue) / 10
                            Case &H32 '"2"
                                Primary.Range = "k"
                                Primary.DecimalPos = 1
                                Primary.Value = CDbl(Primary.RawValue) / 10000
                            Case &H33 '"3"
                                Primary.Range = "k"
                                Primary.DecimalPos = 2
                                Primary.Value = CDbl(Primary.RawValue) / 1000
                            Case &H34 '"4"
                                Primary.Range = "k"
                                Primary.DecimalPos = 3
                                Primary.Value = CDbl(Primary.RawValue) / 100
                            Case &H35 '"5"
                                Primary.Range = "M"
                                Primary.DecimalPos = 1
                                Primary.Value = CDbl(Primary.RawValue) / 10000
                            Case &H36 '"6"
                                Primary.Range = "M"
                                Primary.DecimalPos = 2
                                Primary.Value = CDbl(Primary.RawValue) / 1000
                            Case &H37 '"7"
                                Primary.Range = "M"
                                Primary.DecimalPos = 3
                                Primary.Value = CDbl(Primary.RawValue) / 100
                            ' A byte 0 outside the listed characters aborts the reading with its
                            ' hex value in the message; the other range selects below do the same.
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Else
                        Primary.Unit = "%"
                        Primary.DecimalPos = 4
                        Primary.Value = CDbl(Primary.RawValue) / 10
                    End If
                Case &H33 '"3"
                    Primary.Unit = "Ω"
                    Select Case RawData(0)
                        Case &H30 '"0"
                            Primary.Range = ""
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H31 '"1"
                            Primary.Range = "k"
                            Primary.DecimalPos = 1
                            Primary.Value = CDbl(Primary.RawValue) / 10000
                        Case &H32 '"2"
                            Primary.Range = "k"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H33 '"3"
                            Primary.Range = "k"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H34 '"4"
                            Primary.Range = "M"
                            Primary.DecimalPos = 1
                            Primary.Value = CDbl(Primary.RawValue) / 10000
                        Case &H35 '"5"
                            Primary.Range = "M"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H36 '"6"
                            Primary.Range = "M"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case &H35 '"5"
                    Primary.Unit = "Ω"
                    Primary.Range = ""
                    Primary.DecimalPos = 3
                    Primary.Value = CDbl(Primary.RawValue) / 100
                    ' Function "5" is a fixed Ω range that also raises Beep.
                    Beep = True
                Case &H36 '"6"
                    Primary.Unit = "F"
                    Select Case RawData(0)
                        Case &H30 '"0"
                            Primary.Range = "n"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H31 '"1"
                            Primary.Range = "n"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H32 '"2"
                            Primary.Range = "µ"
                            Primary.DecimalPos = 1
                            Primary.Value = CDbl(Primary.RawValue) / 10000
                        Case &H33 '"3"
                            Primary.Range = "µ"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H34 '"4"
                            Primary.Range = "µ"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H35 '"5"
                            Primary.Range = "m"
                            Primary.DecimalPos = 1
                            Primary.Value = CDbl(Primary.RawValue) / 10000
                        Case &H36 '"6"
                            Primary.Range = "m"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H37 '"7"
                            Primary.Range = "m"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case &H39 '"9"
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.DecimalPos = 2
                    Primary.Value = CDbl(Primary.RawValue) / 1000
                Case &H3B '";"
                    Primary.Unit = "V"
                    Select Case RawData(0)
                        Case &H30 '"0"
                            Primary.Range = ""
                            Primary.DecimalPos = 1
                            Primary.Value = CDbl(Primary.RawValue) / 10000
                        Case &H31 '"1"
                            Primary.Range = ""
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H32 '"2"
                            Primary.Range = ""
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H33 '"3"
                            Primary.Range = ""
                            Primary.DecimalPos = 4
                            Primary.Value = CDbl(Primary.RawValue) / 10
                        Case &H34 '"4"
                            Primary.Range = "m"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case &H3D '"="
                    Primary.Unit = "A"
                    Primary.Range = "µ"
                    Select Case RawData(0)
                        Case &H30 '"0"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case &H31 '"1"
                            Primary.DecimalPos = 4
                            Primary.Value = CDbl(Primary.RawValue) / 10
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case &H3F '"?"
                    Primary.Unit = "A"
                    Primary.Range = "m"
                    Select Case RawData(0)
                        Case &H30 '"0"
                            Primary.DecimalPos = 2
                            Primary.Value = CDbl(Primary.RawValue) / 1000
                        Case &H31 '"1"
                            Primary.DecimalPos = 3
                            Primary.Value = CDbl(Primary.RawValue) / 100
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                ' Any function character not handled above aborts the reading before the flags are
                ' read.
                Case Else
                    Throw New UnknownDataException("Unknown function byte: 0x" & RawData(6).ToString("X2", App.ICul), RawData)
            End Select

            ' Byte 7 bit 2 is the minus sign, applied after scaling; bit 1 only ever raises Batt
            ' here.
            If (RawData(7) And &H4) <> 0 Then
                Primary.Value *= -1
            End If

            If (RawData(7) And &H2) <> 0 Then
                Batt = True
            End If

            ' Overload replaces both the count and the value; the sign bit picks negative or
            ' positive infinity, overriding the negation just applied.
            If ((RawData(7) And &H1) <> 0) OrElse ((RawData(9) And &H100) <> 0) Then
                'OL
                Primary.RawValue = UShort.MaxValue
                If (RawData(7) And &H4) <> 0 Then
                    'Negative OL
                    Primary.Value = Double.NegativeInfinity
                Else
                    'Positive OL
                    Primary.Value = Double.PositiveInfinity
                End If
            End If

            ' Remaining indicator bits: byte 8 holds Max, Min and REL, byte 9 the peak flags, byte
            ' 10 DC, AC and Auto, byte 11 Hold; TRMS simply follows AC.
            Max = (RawData(8) And &H8) <> 0
            Min = (RawData(8) And &H4) <> 0
            REL = (RawData(8) And &H2) <> 0

            PMax = (RawData(9) And &H4) <> 0
            PMin = (RawData(9) And &H2) <> 0

            DC = (RawData(10) And &H8) <> 0
            AC = (RawData(10) And &H4) <> 0
            Auto = (RawData(10) And &H2) <> 0

            Hold = (RawData(11) And &H8) <> 0

            TRMS = AC

            ' Scales the shown value to the base unit, e.g. 12.345 with "m" gives 0.012345;
            ' infinities pass through unchanged and an unexpected Range raises
            ' UnknownDataException.
            Select Case Primary.Range
                Case "n"
                    Primary.UnitValue = Primary.Value / 1000000000
                Case "µ"
                    Primary.UnitValue = Primary.Value / 1000000
                Case "m"
                    Primary.UnitValue = Primary.Value / 1000
                Case ""
                    Primary.UnitValue = Primary.Value
                Case "k"
                    Primary.UnitValue = Primary.Value * 1000
                Case "M"
                    Primary.UnitValue = Primary.Value * 1000000
                Case Else
                    Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
            End Select

            ' One bargraph step per 500 counts using integer division, signed like the value:
            ' 12345 gives 24, and an overload count of 65535 gives 131 or −131.
            If Primary.Value < 0 Then
                Bargraph = CInt(Primary.RawValue \ 500) * -1
            Else
                Bargraph = CInt(Primary.RawValue \ 500)
            End If
            ' Shown only for volts outside diode test, ohms and amps.
            BargraphVisible = (Primary.Unit = "V" AndAlso Not Diode) OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"
        End Sub

        ''' <summary>
        ''' Discards all buffered bytes; the next PreProcessData call starts only from bytes that
        ''' arrive after this.
        ''' </summary>
        Public Sub DeleteWrongDataInBuffer()
            If Not (Buffer.Count <= 0) Then
                Buffer.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Returns one frame when a CR followed by the parity-marked LF (0x0D, 0x8A) is found,
        ''' otherwise Nothing; while no terminator has arrived every byte stays buffered.
        ''' </summary>
        Public Overrides Function PreProcessData(Data() As Byte) As Byte()
            Dim Result() As Byte

            Buffer.AddRange(Data)

            ' Scans pairs from the front, so the first terminator wins; e.g. with 20 bytes and the
            ' terminator at 15–16, bytes 3–16 are copied as the frame and bytes 0–2 are dropped as
            ' leading noise.
            For i As Integer = 1 To Buffer.Count - 1
                If Buffer(i - 1) = &HD AndAlso Buffer(i) = &H8A Then
                    ' Fewer than 14 bytes up to and including the terminator means a truncated
                    ' frame, which is thrown away together with its terminator.
                    If i + 1 < PacketSize Then
                        Buffer.RemoveRange(0, i + 1)
                        Return Nothing
                    Else
                        'Packet detected
                        'Resize
                        ReDim Result(PacketSize - 1)

                        'Copy to Result
                        Buffer.CopyTo(i + 1 - PacketSize, Result, 0, Result.Length)

                        'Remove from Buffer
                        Buffer.RemoveRange(0, i + 1)

                        ' Whatever followed the terminator, even the start of the next frame, is
                        ' cleared as well, so one call yields at most one frame.
                        If Buffer.Count > 0 Then
                            Buffer.Clear()
                        End If

                        'Return Result
                        Return Result
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Toggles a flag for each set bit among bits 0–6 and ignores bit 7, so the result can be
        ''' compared against the received parity bit; e.g. 0x35 has four set bits and yields Even.
        ''' </summary>
        Private Shared Function CalculateParityO7(ByVal Value As Byte) As ParityState
            Dim Parity As Boolean = False

            If (Value And 1) <> 0 Then Parity = Not Parity

            If (Value And 2) <> 0 Then Parity = Not Parity

            If (Value And 4) <> 0 Then Parity = Not Parity

            If (Value And 8) <> 0 Then Parity = Not Parity

            If (Value And &H10) <> 0 Then Parity = Not Parity

            If (Value And &H20) <> 0 Then Parity = Not Parity

            If (Value And &H40) <> 0 Then Parity = Not Parity

            If Parity Then
                Return ParityState.Odd
            ElseIf Not Parity Then
                Return ParityState.Even
            Else
                Throw New ParityStateUnknownException("Parity of Byte """ & Hex(Value) & """ not calculatable.")
            End If
        End Function

        Private Shared Function InvertByteMSB(ByVal Value As Byte) As Byte
            Return CByte(Value Xor &H80)
        End Function

        ''' <summary>
        ''' Only the low nibble's bit count matters: an even count returns nibble Or 0xB0, an odd
        ''' count nibble Or 0x30. Since 0x30 adds two set bits, bits 0–6 keep the nibble's parity
        ''' and bit 7 is set exactly when that parity is even, which is what ApplyData's odd check
        ''' expects.
        ''' </summary>
        Private Shared Function SimulateParityO7(ByVal Value As Byte) As Byte
            Dim Parity As Boolean = False

            If (Value And 1) <> 0 Then Parity = Not Parity

            If (Value And 2) <> 0 Then Parity = Not Parity

            If (Value And 4) <> 0 Then Parity = Not Parity

            If (Value And 8) <> 0 Then Parity = Not Parity

            If Not Parity Then
                Return CByte((Value And &HF) Or &HB0)
            Else
                Return CByte((Value And &HF) Or &H30)
            End If
        End Function

    End Class

End Namespace
