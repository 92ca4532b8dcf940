' Decodes 14-byte serial packets from a bench multimeter into the shared Device reading fields.
' PreProcessData receives raw serial chunks and keeps them in Buffer. It cuts out one packet at
' each 0x0A terminator. ApplyData works on RawData and expects it to hold one such packet. It
' checks the frame, builds a five-digit count from bytes 1–5 and picks unit, prefix and scale from
' function byte 6 and range byte 0. It then applies sign, overload, Fahrenheit conversion, flag
' bits, prefix scaling and the bargraph, in that order.
Namespace Devices
    Public NotInheritable Class TelviZa_4090
        Inherits Device

        ''' <summary>
        ''' Holds serial bytes across PreProcessData calls until a terminated packet is present; the
        ''' initial capacity of 16 covers one 14-byte packet.
        ''' </summary>
        Private Buffer As List(Of Byte)

        Sub New(ByVal Data As Byte())
            MyBase.New(Data)
            Me.Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            ' PacketSize set here is what PreProcessData uses to size packets and to tell a
            ' complete packet from a fragment.
            Me.Model = "TelviZa 4090"
            Me.Chipset = "(not set)"
            Me.Type = TelviZa.Devices.DeviceType.TableDMM
            Me.Connection = TelviZa.Devices.ConnectionType.Serial
            Me.PacketSize = 14
            Me.ComSettings = "19230,7,O,1"
            ' IntPtr.Size is 8 only in a 64-bit process, so the x64 installer path is chosen there
            ' and the x86 one otherwise; the combined path is relative.
            If IntPtr.Size = 8 Then
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4090"), "CP210xVCPInstaller_x64.exe")
            Else
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4090"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        Public Overrides Sub ApplyData()
            Try
                ' The frame is checked first: bytes 12 and 13 must be the CR LF pair, and
                ' PreProcessData splits on the LF. Any mismatch rejects the whole packet before a
                ' field is written.
                If Me.RawData(12) <> CByte(&HD) Then
                    Throw New UnknownDataException("Byte 12 must be 0x0D!", Me.RawData)
                End If

                If Me.RawData(13) <> CByte(&HA) Then
                    Throw New UnknownDataException("Byte 13 must be 0x0A!", Me.RawData)
                End If

                ' Bytes 0–11 must each have 0x3 in the upper nibble, so every payload byte lies in
                ' 0x30–0x3F; only the low nibble is used as a value below.
                For i As Integer = 0 To 11
                    If (Me.RawData(i) And CByte(&HF0)) <> CByte(&H30) Then
                        Throw New UnknownDataException("Byte " & CStr(i) & " upper nibble must be 0x30!", Me.RawData)
                    End If
                Next

                'Digit
                Me.Primary.RawValue = CUShort((Me.RawData(1) And CByte(&HF)) * 10000)
                ' Byte 0 is the range selector, not a digit; bytes 1–5 are the digits, most
                ' significant first. Example: bytes 31 32 33 34 35 give 1*10000 + 2*1000 + 3*100 +
                ' 4*10 + 5 = 12345.
                Me.Primary.RawValue += CUShort((Me.RawData(2) And CByte(&HF)) * 1000)
                Me.Primary.RawValue += CUShort((Me.RawData(3) And CByte(&HF)) * 100)
                Me.Primary.RawValue += CUShort((Me.RawData(4) And CByte(&HF)) * 10)
                Me.Primary.RawValue += CUShort(Me.RawData(5) And CByte(&HF))


                ' Byte 6 selects the function and, for most functions, byte 0 selects the range.
                ' Each range divides the count by a power of ten and sets DecimalPos to the
                ' matching number of digits before the point. Example: function 0x32 with range
                ' 0x32 and count 12345 gives 12345/10000 = 1.2345 with prefix k.
                Select Case Me.RawData(6)
                    ' Functions 0x30 and 0x31 ignore byte 0 and use one fixed scale. 0x31 also
                    ' sets Diode, which later hides the bargraph.
                    Case CByte(&H30) : Me.Primary.Unit = "A" : Me.Primary.Range = "" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                    Case CByte(&H31) : Me.Primary.Unit = "V" : Me.Primary.Range = "" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000 : Me.Diode = True
                    Case CByte(&H32)
                        ' In function 0x32, bit 0x08 of byte 7 chooses between frequency with
                        ' eight ranges and a percentage reading with a single scale of tenths.
                        If (Me.RawData(7) And CByte(&H8)) = 0 Then
                            Me.Primary.Unit = "Hz"
                            Select Case Me.RawData(0)
                                Case CByte(&H30) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                                Case CByte(&H31) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                                Case CByte(&H32) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                                Case CByte(&H33) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                                Case CByte(&H34) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                                Case CByte(&H35) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                                Case CByte(&H36) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                                Case CByte(&H37) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                                ' A range byte outside the listed codes aborts decoding and
                                ' attaches the raw packet, rather than falling back to some scale.
                                Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                            End Select
                        Else
                            Me.Primary.Unit = "%" : Me.Primary.DecimalPos = 4 : Me.Primary.Value = Me.Primary.RawValue / 10
                        End If
                    ' Resistance has seven ranges spanning the base unit, k and M. Function 0x35
                    ' below reuses the lowest resistance scale and also sets Beep.
                    Case CByte(&H33) : Me.Primary.Unit = Unit.Ohm
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H31) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H32) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H33) : Me.Primary.Range = "k" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H34) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H35) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H36) : Me.Primary.Range = "M" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    Case CByte(&H34)
                        ' Temperature uses the same byte 7 bit 0x08 as function 0x32, here to
                        ' choose Fahrenheit. The count is still scaled as tenths and converted
                        ' further down.
                        If (Me.RawData(7) And CByte(&H8)) = 0 Then
                            Me.Primary.Unit = Unit.Celsius
                        Else
                            Me.Primary.Unit = Unit.Fahrenheit
                        End If
                        Me.Primary.Range = "" : Me.Primary.DecimalPos = 4 : Me.Primary.Value = Me.Primary.RawValue / 10
                    Case CByte(&H35) : Me.Primary.Unit = Unit.Ohm : Me.Primary.Range = "" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100 : Me.Beep = True
                    Case CByte(&H36) : Me.Primary.Unit = "F"
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.Range = "n" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H31) : Me.Primary.Range = "n" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H32) : Me.Primary.Range = "µ" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H33) : Me.Primary.Range = "µ" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H34) : Me.Primary.Range = "µ" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H35) : Me.Primary.Range = "m" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H36) : Me.Primary.Range = "m" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H37) : Me.Primary.Range = "m" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    ' For 0x39 the prefix stays fixed and only the decimal position moves. Range
                    ' 0x34 uses the count unscaled, so 12345 stays 12345.
                    Case CByte(&H39) : Me.Primary.Unit = "A" : Me.Primary.Range = ""
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H31) : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H32) : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H33) : Me.Primary.DecimalPos = 4 : Me.Primary.Value = Me.Primary.RawValue / 10
                            Case CByte(&H34) : Me.Primary.DecimalPos = 0 : Me.Primary.Value = Me.Primary.RawValue
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    Case CByte(&H3B)
                        Me.Primary.Unit = "V"
                        ' Ranges 0x30–0x33 keep the base unit, and only 0x34 switches to the m
                        ' prefix.
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 1 : Me.Primary.Value = Me.Primary.RawValue / 10000
                            Case CByte(&H31) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H32) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H33) : Me.Primary.Range = "" : Me.Primary.DecimalPos = 4 : Me.Primary.Value = Me.Primary.RawValue / 10
                            Case CByte(&H34) : Me.Primary.Range = "m" : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    Case CByte(&H3D) : Me.Primary.Unit = "A" : Me.Primary.Range = "µ"
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case CByte(&H31) : Me.Primary.DecimalPos = 4 : Me.Primary.Value = Me.Primary.RawValue / 10
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    Case CByte(&H3F) : Me.Primary.Unit = "A" : Me.Primary.Range = "m"
                        Select Case Me.RawData(0)
                            Case CByte(&H30) : Me.Primary.DecimalPos = 2 : Me.Primary.Value = Me.Primary.RawValue / 1000
                            Case CByte(&H31) : Me.Primary.DecimalPos = 3 : Me.Primary.Value = Me.Primary.RawValue / 100
                            Case Else : Throw New UnknownDataException("Unknown range byte: 0x" & Me.RawData(0).ToString("X2", App.ICul), Me.RawData)
                        End Select
                    ' An unlisted function byte rejects the packet. A new meter mode needs a Case
                    ' here, plus any new prefix added to the UnitValue Select below.
                    Case Else : Throw New UnknownDataException("Unknown function byte: 0x" & Me.RawData(6).ToString("X2", App.ICul), Me.RawData)
                End Select

                ' Bit 0x04 of byte 7 is the sign. It is applied after scaling so every function
                ' shares it, and it is read again below to give an overload its sign.
                If (Me.RawData(7) And CByte(&H4)) <> 0 Then Me.Primary.Value *= -1
                If (Me.RawData(7) And CByte(&H2)) <> 0 Then Me.Batt = True

                ' Overload replaces both the count and the value. RawValue becomes 0xFFFF, and
                ' Value becomes an infinity whose sign follows the same 0x04 bit.
                If (Me.RawData(7) And CByte(&H1)) <> 0 OrElse (Me.RawData(9) And &H100) <> 0 Then
                    'raw value infinity
                    Me.Primary.RawValue = &HFFFFL

                    If (Me.RawData(7) And CByte(&H4)) <> 0 Then
                        'negative infinity
                        Me.Primary.Value = Double.NegativeInfinity
                    Else
                        'positive infinity
                        Me.Primary.Value = Double.PositiveInfinity
                    End If
                End If


                'update temperature
                If Me.Primary.Unit = Unit.Fahrenheit AndAlso App.IsNumeric(Me.Primary.Value) Then
                    ' The count is treated as Celsius and converted only when the unit is
                    ' Fahrenheit and App.IsNumeric accepts the value. Example: raw 250 means 25.0,
                    ' which becomes 25*1.8 + 32 = 77.0, and RawValue becomes Ceiling(77.0*10) =
                    ' 770.
                    Me.Primary.Value = Math.Round((Me.Primary.Value * 1.8) + 32, 1)
                    Me.Primary.RawValue = CUShort(Math.Ceiling((((Me.Primary.RawValue / 10) * 1.8) + 32) * 10))
                End If

                'Button Flags
                Me.Max = (Me.RawData(8) And CByte(&H8)) <> 0
                Me.Min = (Me.RawData(8) And CByte(&H4)) <> 0
                Me.REL = (Me.RawData(8) And CByte(&H2)) <> 0

                ' Each flag of bytes 8, 10 and 11 is reassigned on every packet, so a cleared bit
                ' also clears its property.
                Me.DC = (Me.RawData(10) And CByte(&H8)) <> 0
                Me.AC = (Me.RawData(10) And CByte(&H4)) <> 0
                Me.Auto = (Me.RawData(10) And CByte(&H2)) <> 0

                Me.Hold = (Me.RawData(11) And CByte(&H2)) <> 0

                ' TRMS only mirrors AC; no bit of its own is decoded for it.
                Me.TRMS = Me.AC

                'Unit Value
                Select Case Me.Primary.Range
                    ' UnitValue brings the value to the base unit using the prefix in Range, so
                    ' 1.2345 with k becomes 1234.5. An unlisted Range string throws, so every
                    ' prefix assigned above must appear here.
                    Case "n" : Me.Primary.UnitValue = Me.Primary.Value / 1000000000
                    Case "µ" : Me.Primary.UnitValue = Me.Primary.Value / 1000000
                    Case "m" : Me.Primary.UnitValue = Me.Primary.Value / 1000
                    Case "" : Me.Primary.UnitValue = Me.Primary.Value
                    Case "k" : Me.Primary.UnitValue = Me.Primary.Value * 1000
                    Case "M" : Me.Primary.UnitValue = Me.Primary.Value * 1000000
                    Case Else : Throw New UnknownDataException("Unknown range detected: " & Me.Primary.Range)
                End Select

                'Bargraph
                If Me.Primary.Value < 0 Then
                    '-999
                    Me.Bargraph = CInt(Me.Primary.RawValue \ 1000) * -1
                Else
                    '999
                    Me.Bargraph = CInt(Me.Primary.RawValue \ 1000)
                End If
                ' Bargraph is the count integer-divided by 1000 and given the value's sign, so
                ' 12345 gives 12 and an overload count of 65535 gives 65. It is visible only for
                ' volts outside diode mode, resistance, current and frequency.
                Me.BargraphVisible = (Me.Primary.Unit = "V" AndAlso Me.Diode = False) OrElse Me.Primary.Unit = Unit.Ohm OrElse Me.Primary.Unit = "A" OrElse Me.Primary.Unit = "Hz"
            Catch ex As Exception
                ' The exception is rethrown unchanged with its original stack trace.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Appends the new chunk, then scans from the front for the first 0x0A. A terminator found
        ''' before index 13 marks a short fragment: the fragment is dropped through the terminator
        ''' and Nothing is returned. Otherwise the first PacketSize bytes are returned and removed,
        ''' and later bytes wait for the next call. With no terminator everything stays buffered. At
        ''' most one packet comes out per call. Example: 0x0A at index 5 discards 6 bytes.
        ''' </summary>
        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            Me.Buffer.AddRange(Data)
            For i As Integer = 0 To Me.Buffer.Count - 1
                If Me.Buffer(i) = CByte(&HA) Then
                    'check if packet is complete
                    If (i + 1) < Me.PacketSize Then
                        Me.Buffer.RemoveRange(0, i + 1)
                        Return Nothing
                    Else
                        Dim RetData(Me.PacketSize - 1) As Byte
                        Me.Buffer.CopyTo(0, RetData, 0, RetData.Length)
                        Me.Buffer.RemoveRange(0, RetData.Length)
                        Return RetData
                    End If
                End If
            Next i
            Return Nothing
        End Function
    End Class
End Namespace
