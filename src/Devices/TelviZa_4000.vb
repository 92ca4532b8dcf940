' Decodes the 14-byte serial frames of a bench multimeter into primary and secondary readings.
' PreProcessData collects incoming bytes in a shared buffer, realigns it on a byte whose high
' nibble is &HA, and hands out one PacketSize-long packet per call. ApplyData then reads RawData:
' byte 1's low five bits pick unit and coupling, byte 0's low nibble picks decimal point and
' prefix, bytes 4–8 and 9–13 hold the digits of the two displays, and flag bits in bytes 1–3 give
' hold, overflow, sign, auto-range, REL, min/max/avg and the secondary unit. ApplyInfo only sets
' fixed metadata such as packet size, serial settings and driver path. Any byte combination
' outside the decoding tables raises UnknownDataException, mostly with the packet attached.
Imports System.IO

Namespace Devices
''' <summary>
''' Sealed Device subclass; apart from Buffer, all decoded state lives in inherited members.
''' </summary>
Public NotInheritable Class TelviZa_4000
    Inherits Device

    ''' <summary>
    ''' Holds bytes received but not yet returned as a packet; it persists between PreProcessData
    ''' calls, so a frame split across several serial reads is reassembled. The initial capacity of
    ''' 14 matches PacketSize, but the list grows if more bytes arrive.
    ''' </summary>
    Private Buffer As New List(Of Byte)(14)
    ''' <summary>
    ''' Passes the bytes straight to the Device constructor; no device-specific work happens here.
    ''' </summary>
    Public Sub New(ByVal Data() As Byte)
        MyBase.New(Data)
    End Sub

    ''' <summary>
    ''' Sets fixed metadata only; PacketSize set here is what PreProcessData slices on and must stay
    ''' 14, because ApplyData indexes bytes 0 through 13.
    ''' </summary>
    Public Overrides Sub ApplyInfo()
        Me.Model = "TelviZa 4000"
        Me.Chipset = "(not set)"
        Me.Type = DeviceType.TableDMM
        Me.Connection = ConnectionType.Serial
        Me.PacketSize = 14
        ' Port setting string: 2400 baud, 8 data bits, even parity, 1 stop bit.
        Me.ComSettings = "2400,8,E,1"
        ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, so the installer matching
        ' the running process is chosen; the path is relative, e.g.
        ' Driver\TelviZa_4000\SETUP_x64.exe on Windows.
        If IntPtr.Size = 8 Then
            Me.Driver = Path.Combine(Path.Combine("Driver", "TelviZa_4000"), "SETUP_x64.exe")
        Else
            Me.Driver = Path.Combine(Path.Combine("Driver", "TelviZa_4000"), "SETUP_x86.exe")
        End If
    End Sub

    ''' <summary>
    ''' Decodes one packet in a fixed order: validation, unit, coupling, digits, decimal point and
    ''' prefix, flag bits, base-unit scaling, then the optional secondary display. The order matters
    ''' because later steps read earlier results, e.g. the sign step checks AC and the
    ''' REL/Min/Max/Avg path copies Primary.Unit and Primary.Range.
    ''' </summary>
    Public Overrides Sub ApplyData()
        Try
            ' Bytes 1–3 carry flags and must have bit 7 clear; byte 0 is not checked because
            ' PreProcessData aligns packets on a byte whose high nibble is &HA, which sets bit 7.
            ' VB treats a nonzero And result as True.
            For a = 1 To 3
                If (RawData(a) And &H80) Then
                    Throw New UnknownDataException("MSB not 0!", RawData)
                End If
            Next

            ' Option 2 byte
            Select Case (RawData(1) And &H1F)
                ' Byte 1's low five bits are the function code; only 0–19 are accepted and any
                ' other value throws. Codes in one group share a unit and fixed prefix, e.g. 3–5
                ' are millivolts, and groups such as 0–2 or 3–5 differ only in coupling, decoded
                ' in the next block.
                Case 0, 1, 2
                    Primary.Unit = "V"
                Case 3, 4, 5
                    Primary.Unit = "V"
                    Primary.Range = "m"
                Case 6
                    Primary.Unit = "Hz"
                Case 7
                    Primary.Unit = "V"
                    ' Code 7 sets Diode; its decimal table below accepts only option 1 value 0.
                    Me.Diode = True
                Case 8, 9
                    Primary.Unit = "Ω"
                Case 10
                    Primary.Unit = "F"
                Case 11, 12, 13
                    Primary.Unit = "A"
                    Primary.Range = "µ"
                Case 14, 15, 16
                    Primary.Unit = "A"
                    Primary.Range = "m"
                ' Range is set to an empty prefix here; codes 0–2 and 7 never assign Range
                ' anywhere in ApplyData.
                Case 17, 18
                    Primary.Unit = "A"
                    Primary.Range = ""
                Case 19
                    Primary.Unit = "A"
                    Primary.Range = ""
                Case Else
                    Throw New UnknownDataException("Unknown or invalid option 2 byte!", RawData)
            End Select

            ' A second pass over the same code sets coupling: each group lists DC, AC and AC+DC
            ' members in varying order, e.g. 0 is AC, 1 DC, 2 both, but 3 is DC and 4 AC. Codes
            ' 6–10 match no case, so this method sets neither AC nor DC for them.
            Select Case (RawData(1) And &H1F)
                Case 0, 4, 12, 15, 18
                    Me.AC = True
                Case 1, 3, 11, 14, 17
                    Me.DC = True
                Case 2, 5, 13, 16, 19
                    Me.AC = True
                    Me.DC = True
            End Select

            ' Bytes 4–8 are the five primary digits, most significant first, one decimal digit per
            ' byte; values up to 10 pass, larger ones throw.
            For a = 4 To 8
                If (RawData(a) > 10) Then
                    Throw New UnknownDataException("Invalid primary value!", RawData)
                End If
            Next

            Try
                ' Builds the digits into an integer: 1,2,3,4,5 give 12345. A byte of 10 just adds
                ' ten times its weight, so 0,0,0,10,0 gives 100. Any exception while summing
                ' becomes an UnknownDataException with the packet.
                Primary.RawValue = (RawData(4) * 10000L)
                Primary.RawValue += (RawData(5) * 1000US)
                Primary.RawValue += (RawData(6) * 100US)
                Primary.RawValue += (RawData(7) * 10US)
                Primary.RawValue += RawData(8)
            Catch ex As Exception
                Throw New UnknownDataException("Can't parse main value.", RawData)
            End Try

            ' Option 1 byte

            Select Case (RawData(1) And &H1F)
                ' Byte 0's low nibble (option 1) picks the divisor and, for some functions, the
                ' prefix. DecimalPos is the count of digits before the point in every branch:
                ' RawValue 12345 with option 0 here becomes 1.2345 V with DecimalPos 1, option 3
                ' gives 1234.5 with DecimalPos 4.
                Case 0, 1, 2
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                        Case 1
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                        Case 2
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                        Case 3
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0R

                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Millivolt codes: option 0 turns 12345 into 12.345 mV, option 1 into 123.45 mV.
                Case 3, 4, 5, 30
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R

                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Frequency: options 0–1 are plain hertz, 2–4 kilohertz and 5–6 megahertz, each
                ' step moving the point right, e.g. option 4 turns 12345 into 123.45 kHz.
                Case 6
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = ""
                        Case 2
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                            Primary.Range = "k"
                        Case 3
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "k"
                        Case 4
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "k"

                        Case 5
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                            Primary.Range = "M"
                        Case 6
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "M"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Diode test accepts only option 0, giving one integer digit, e.g. 1.2345 V.
                Case 7
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Resistance: option 0 is ohms, 1–3 kilohms and 4–5 megohms; the table starts at
                ' three integer digits, so option 0 shows 123.45 Ω.
                Case 8
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                            Primary.Range = "k"
                        Case 2
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "k"
                        Case 3
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "k"

                        Case 4
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                            Primary.Range = "M"
                        Case 5
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "M"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Code 9 is resistance with Beep set and accepts only option 0; it shares code 8's
                ' unit but not its range table.
                Case 9
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = ""
                            Me.Beep = True
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Capacitance starts in nanofarads; option 5 divides by 1, so 12345 reads 12345 µF
                ' with DecimalPos 5.
                Case 10
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "n"
                        Case 1
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0R
                            Primary.Range = "n"
                        Case 2
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "µ"
                        Case 3
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "µ"
                        Case 4
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0R
                            Primary.Range = "µ"
                        Case 5
                            Primary.DecimalPos = 5
                            Primary.Value = Primary.RawValue / 1.0R
                            Primary.Range = "µ"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Microamp codes accept options 0–1 only; the Range assignment repeats what the
                ' unit block already set.
                Case 11, 12, 13
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "µ"
                        Case 1
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0R
                            Primary.Range = "µ"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                Case 14, 15, 16
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = "m"
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0R
                            Primary.Range = "m"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                ' Amp codes use one or two integer digits, e.g. option 1 turns 12345 into 12.345
                ' A.
                Case 17, 18, 19
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0R
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0R
                            Primary.Range = ""
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select

                Case Else
                    Throw New UnknownDataException("Unknown option 1 byte.", RawData)
            End Select

            ' Option 1 byte
            Me.Hold = (RawData(1) And &H40)
            ' Bit &H40 of byte 1 feeds Hold just above; bit &H20 marks overflow and replaces the
            ' computed value with positive infinity, which the scaling below carries into
            ' UnitValue unchanged.
            If (RawData(1) And &H20) Then
                Primary.Value = Double.PositiveInfinity
            End If
            ' Bit &H20 of byte 2 is the minus sign, applied only when AC is not set, so codes that
            ' set AC above (AC and AC+DC) are not negated here. An overflowed value becomes
            ' negative infinity.
            If (RawData(2) And &H20) Then
                If Not Me.AC Then
                    Primary.Value *= -1R
                End If
            End If

            ' Option2 byte
            Me.Auto = (RawData(2) And &H10) = 0
            ' Auto, just above, is True when bit &H10 of byte 2 is clear, so that flag is
            ' inverted.
            Me.REL = (RawData(2) And &H4)
            ' The secondary-unit bits are tested in the order dBm, Hz, %, so when several are set
            ' the last one wins: % beats Hz, Hz beats dBm.
            If (RawData(2) And &H2) Then
                Secondary.Unit = "dBm"
            End If
            If (RawData(2) And &H1) Then
                Secondary.Unit = "Hz"
            End If
            If (RawData(3) And &H8) Then
                Secondary.Unit = "%"
            End If
            ' Avg, Min and Max come from the low three bits of byte 3; its bit &H8 selects % and
            ' bits &H70 hold the secondary decimal code read later.
            Me.Avg = (RawData(3) And &H4)
            Me.Min = (RawData(3) And &H2)
            Me.Max = (RawData(3) And &H1)

            ' Converts the prefixed reading to base units: 12.345 with Range "k" becomes 12345,
            ' and with "m" becomes 0.012345.
            Select Case Primary.Range
                Case "n"
                    Primary.UnitValue = Primary.Value / 1000000000.0R
                Case "µ"
                    Primary.UnitValue = Primary.Value / 1000000.0R
                Case "m"
                    Primary.UnitValue = Primary.Value / 1000.0R
                Case ""
                    Primary.UnitValue = Primary.Value
                Case "k"
                    Primary.UnitValue = Primary.Value * 1000.0R
                Case "M"
                    Primary.UnitValue = Primary.Value * 1000000.0R
                Case Else
                    ' Unlike the other exceptions in this method, this one does not carry the
                    ' packet bytes.
                    Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
            End Select

            ' The secondary display is decoded only when a secondary unit was flagged or REL, Min,
            ' Max or Avg is on; otherwise bytes 9–13 are ignored and this method assigns nothing
            ' to Secondary.
            If Not String.IsNullOrEmpty(Secondary.Unit) OrElse Me.REL OrElse Me.Min OrElse Me.Max OrElse Me.Avg Then
                ' Bytes 9–13 are the secondary digits. A byte above 10 is reduced to its low
                ' nibble and the packet itself is modified, so &H13 becomes 3; a low nibble still
                ' above 10, as in &H1C, throws.
                For a = 9 To 13
                    If (RawData(a) > 10) Then
                        RawData(a) = (RawData(a) And &HF)
                    End If
                    If (RawData(a) > 10) Then
                        Throw New UnknownDataException("Invalid secondary value!", RawData)
                    End If
                Next

                Try
                    ' Same positional sum as the primary, e.g. 0,0,5,0,0 gives 500.
                    Secondary.RawValue = (RawData(9) * 10000UI)
                    Secondary.RawValue += (RawData(10) * 1000UI)
                    Secondary.RawValue += (RawData(11) * 100UI)
                    Secondary.RawValue += (RawData(12) * 10UI)
                    Secondary.RawValue += RawData(13)
                Catch ex As Exception
                    Throw New UnknownDataException("Can't parse second value.", RawData)
                End Try

                ' Percent always uses three integer digits: RawValue 500 reads 5.
                If (Secondary.Unit = "%") Then
                    Secondary.DecimalPos = 3
                    Secondary.Value = Secondary.RawValue / 100.0R
                    Secondary.IsSet = True
                ElseIf Secondary.Unit = "Hz" OrElse Secondary.Unit = "dBm" Then
                    ' For Hz and dBm, bits &H70 of byte 3 give decimal code 0–4; &H20 to &H40 add
                    ' the k prefix, e.g. &H30 with 12345 is 12.345 k. Cases 0 and &H10 do not
                    ' assign Range.
                    Select Case (RawData(3) And &H70)
                        Case 0
                            Secondary.DecimalPos = 2
                            Secondary.Value = Secondary.RawValue / 1000.0R
                            Secondary.IsSet = True
                        Case &H10
                            Secondary.DecimalPos = 3
                            Secondary.Value = Secondary.RawValue / 100.0R
                            Secondary.IsSet = True
                        Case &H20
                            Secondary.DecimalPos = 1
                            Secondary.Value = Secondary.RawValue / 10000.0R
                            Secondary.Range = "k"
                            Secondary.IsSet = True
                        Case &H30
                            Secondary.DecimalPos = 2
                            Secondary.Value = Secondary.RawValue / 1000.0R
                            Secondary.Range = "k"
                            Secondary.IsSet = True
                        Case &H40
                            Secondary.DecimalPos = 3
                            Secondary.Value = Secondary.RawValue / 100.0R
                            Secondary.Range = "k"
                            Secondary.IsSet = True
                        Case Else

                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                    End Select
                ElseIf Me.REL OrElse Me.Min OrElse Me.Max OrElse Me.Avg Then
                    ' With no secondary unit flag, REL, Min, Max or Avg make the secondary mirror
                    ' the primary's unit and prefix, and the tables below branch on those; only V,
                    ' A and Ω are accepted, other primary units throw.
                    Secondary.Unit = Primary.Unit
                    Secondary.Range = Primary.Range
                    Secondary.IsSet = True

                    Select Case Primary.Unit
                        Case "V", "A"
                            ' For volts and amps the allowed decimal codes depend on the prefix:
                            ' unprefixed allows up to &H20, milli up to &H20, micro up to &H10;
                            ' any other prefix throws.
                            Select Case Secondary.Range
                                Case ""
                                    Select Case (RawData(3) And &H70)
                                        Case 0
                                            Secondary.DecimalPos = 1
                                            Secondary.Value = Secondary.RawValue / 10000.0R
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 2
                                            Secondary.Value = Secondary.RawValue / 1000.0R
                                            Secondary.IsSet = True
                                        Case &H20
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100.0R
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case "m"
                                    Select Case (RawData(3) And &H70)
                                        Case 0
                                            Secondary.DecimalPos = 2
                                            Secondary.Value = Secondary.RawValue / 1000.0R
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100.0R
                                            Secondary.IsSet = True
                                        Case &H20
                                            Secondary.DecimalPos = 4
                                            Secondary.Value = Secondary.RawValue / 10.0R
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case "µ"
                                    Select Case (RawData(3) And &H70)
                                        Case 0
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100.0R
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 4
                                            Secondary.Value = Secondary.RawValue / 10.0R
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case Else
                                    Throw New UnknownDataException("Unknown range for secondary display!", RawData)
                            End Select
                        ' Resistance uses its own table, not the copied prefix: &H10 to &H30 set k
                        ' and &H40 to &H50 set M, while code 0 keeps the prefix copied from the
                        ' primary.
                        Case "Ω"

                            Select Case (RawData(3) And &H70)
                                Case 0
                                    Secondary.DecimalPos = 3
                                    Secondary.Value = Secondary.RawValue / 100.0R
                                    Secondary.IsSet = True
                                Case &H10
                                    Secondary.DecimalPos = 1
                                    Secondary.Value = Secondary.RawValue / 10000.0R
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H20
                                    Secondary.DecimalPos = 2
                                    Secondary.Value = Secondary.RawValue / 1000.0R
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H30
                                    Secondary.DecimalPos = 3
                                    Secondary.Value = Secondary.RawValue / 100.0R
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H40
                                    Secondary.DecimalPos = 1
                                    Secondary.Value = Secondary.RawValue / 10000.0R
                                    Secondary.IsSet = True
                                    Secondary.Range = "M"
                                Case &H50
                                    Secondary.DecimalPos = 2
                                    Secondary.Value = Secondary.RawValue / 1000.0R
                                    Secondary.IsSet = True
                                    Secondary.Range = "M"
                                Case Else
                                    Throw New UnknownDataException("Unknown secondary decimal position or range!", RawData)
                            End Select
                        Case Else
                            Throw New UnknownDataException("Unknown unit for secondary display!", RawData)
                    End Select
                End If
                ' Secondary overflow (byte 2 bit &H8) and sign (byte 2 bit &H40) follow whichever
                ' of the three decoding paths ran; unlike the primary, the sign is applied
                ' regardless of AC.
                If (RawData(2) And &H8) Then
                    Secondary.Value = Double.PositiveInfinity
                End If
                If (RawData(2) And &H40) Then
                    Secondary.Value *= -1R
                End If
            End If

            ' Reached only when no step threw, so a rejected packet leaves BargraphVisible as it
            ' was.
            Me.BargraphVisible = False
        Catch ex As Exception
            ' Throw without an argument rethrows the caught exception with its stack trace intact,
            ' so callers see the original UnknownDataException or runtime error.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Called with each chunk of received bytes; returns one PacketSize-byte packet once enough
    ''' bytes are buffered, otherwise Nothing. At most one packet leaves per call, so surplus bytes
    ''' wait in Buffer for the next call even if they already form a full packet.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
        Buffer.AddRange(Data)
        Try
            ' Finds the first byte whose high nibble is &HA, the frame start marker, and discards
            ' everything before it; e.g. a buffer 05 3A A1 ... is cut to start at A1. If no byte
            ' matches, nothing is discarded.
            For i = 0 To Buffer.Count - 1
                If (Buffer(i) And &HF0) = &HA0 Then
                    If i > 0 Then
                        Buffer.RemoveRange(0, i)
                    End If
                    Exit For
                End If
            Next

            ' The packet is the first PacketSize bytes after alignment; they are removed from
            ' Buffer so the next call starts with the bytes that follow.
            If Buffer.Count >= Me.PacketSize Then
                Dim Packet(PacketSize - 1) As Byte
                Buffer.CopyTo(0, Packet, 0, Packet.Length)
                Buffer.RemoveRange(0, Packet.Length)
                Return Packet
            End If
        Catch ex As Exception
            ' On an exception Debugger.Break is called and the method falls through to return
            ' Nothing, the same result as for an incomplete packet.
            Debugger.Break()
        End Try

        Return Nothing
    End Function

End Class
End Namespace
