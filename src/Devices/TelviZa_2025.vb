' Decodes readings from a handheld meter that sends 9-byte USB HID packets or 14-byte serial
' packets, and picks the path each time from the runtime type of App.Connection. ApplyInfo sets
' the device description and chooses PacketSize for the active connection. PreProcessData passes
' USB data through unchanged, but gathers serial bytes in Buffer until a CR LF ends a whole
' packet. ApplyData then sends RawData to the matching decoder. Each decoder fills Primary's raw
' value, scaled value, prefix and unit, and sets the mode flags and bargraph from a 32-bit word
' built from four packet bytes. The framing and the USB length check rely on PacketSize still
' matching the connection in use.
Namespace Devices

    Public NotInheritable Class TelviZa_2025
        Inherits Device

        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
        End Sub

        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 2025"
            Me.Chipset = "FS9922 DMM4"
            ' The two connection flags are combined with Or, so the device is described as usable
            ' over either transport.
            Me.Connection = TelviZa.Devices.ConnectionType.Serial Or TelviZa.Devices.ConnectionType.UsbHid
            Me.Type = DeviceType.HandDMM
            Me.VendorID = 9585
            Me.ProductID = 16640
            Me.ComSettings = "2400,8,N,1"
            'set expected length to 9 if USB, else set it's length to 14
            If TypeOf App.Connection Is TelviZa.Connection.UsbHid Then
                PacketSize = 9
            Else 'Serial or other
                PacketSize = 14
            End If
            ' IntPtr.Size is 4 in a 32-bit process, so the installer is chosen by the bitness of
            ' the running process, not of the operating system.
            If IntPtr.Size = 4 Then
                'x86
                Me.Driver = IO.Path.Combine( _
                    IO.Path.Combine("Driver", "TelviZa_2025"), _
                    "CP210xVCPInstaller_x86.exe")
            Else
                'x64
                Me.Driver = IO.Path.Combine( _
                     IO.Path.Combine("Driver", "TelviZa_2025"), _
                     "CP210xVCPInstaller_x64.exe")
            End If
        End Sub

        '<Telviza 2025 Communication_protocol - Fluke 233.pdf W-I>
        '<Telviza_2025_docu.pdf W2>
        Private Buffer As New List(Of Byte)(16)

        Public Overrides Sub ApplyData()
            ' Writes a diagnostic line to the console on every packet.
            System.Console.WriteLine("TypeOf App.Connection Is Connection.UsbHid = " + CStr(TypeOf App.Connection Is TelviZa.Connection.UsbHid))
            ' The decoder is chosen again on every call from the live connection object.
            ' PacketSize was fixed earlier by ApplyInfo.
            If TypeOf App.Connection Is TelviZa.Connection.UsbHid Then
                'TELVIZA_2025 Expected output via USB (9 bytes long)
                ApplyData_USB()
            Else
                'TELVIZA_2025 Expected output via Serial (14 bytes long)
                ApplyData_COM()
            End If

        End Sub

        ''' <summary>
        ''' Over USB the data is returned as it arrived. Over serial, the bytes are appended to
        ''' Buffer, which is kept across calls. The buffer is then scanned for CR LF. The function
        ''' returns Nothing until a terminator is found that has at least PacketSize bytes up to and
        ''' including it.
        ''' </summary>
        Public Overrides Function PreProcessData(Data() As Byte) As Byte()
            If TypeOf App.Connection Is TelviZa.Connection.UsbHid Then
                'by USB do not change anything
                Return Data
            End If

            '## PreProcessing
            Buffer.AddRange(Data)
            ' Any ArgumentOutOfRangeException from the buffer copy or removal is rewrapped below
            ' with a tag.
            Try
                '#wait for n ends
                For i As Integer = 1 To Buffer.Count - 1
                    ' i indexes the LF, so i + 1 is the number of buffered bytes through the
                    ' terminator.
                    If Buffer(i - 1) = 13 AndAlso Buffer(i) = 10 Then
                        '#Check if message is complete or if the end marker is somewhere else in the data
                        If i + 1 < PacketSize Then
                            '#Wrongpos data in buffer, discard it
                            Buffer.RemoveRange(0, i + 1)
                            ' After discarding, it returns at once even if a full packet follows.
                            ' For example, with 20 bytes and CR LF at indexes 4 and 5, 6 bytes go
                            ' and the other 14 wait for the next call's scan.
                            Return Nothing
                        Else
                            '#Message is complete
                            Dim Buf(PacketSize - 1) As Byte
                            ' Takes the PacketSize bytes that end at the marker and removes the
                            ' buffer up to it. Leftovers stay buffered, and only one packet is
                            ' returned per call even if more are complete.
                            Buffer.CopyTo(i + 1 - PacketSize, Buf, 0, Buf.Length)
                            ' Example: if 3 stale bytes precede a 14-byte packet, CR is at 15 and
                            ' LF at 16. So i = 16, the copy starts at index 3, and 17 bytes are
                            ' removed.
                            Buffer.RemoveRange(0, i + 1)
                            Return Buf
                        End If
                    End If
                Next
            Catch ex As ArgumentOutOfRangeException
                ' Only the text of the original exception survives, inside the new message after
                ' the tag.
                Throw New ArgumentOutOfRangeException("P2025_Exception[0]" & ex.ToString())
            End Try
            '#no end in buffer found
            Return Nothing
        End Function

        ''' <summary>
        ''' Decodes the 9-byte USB packet. Byte 0 must be 0x00. Byte 1 holds the sign in its high
        ''' nibble and the decimal code in its low nibble. Bytes 2 and 3 hold four BCD digits or the
        ''' OL pattern. Bytes 4 to 7 hold the flag word, and byte 8 holds the bargraph.
        ''' </summary>
        Private Sub ApplyData_USB()
            '##Checks
            Try
                '#Check if RawData array has the right size
                If RawData.Length <> PacketSize Then
                    ' Rejects any packet whose length differs from PacketSize, so this path needs
                    ' ApplyInfo to have run with a USB connection.
                    Throw New RankException("RawData packet length must be " & PacketSize & " bytes!")
                End If

                '#Check start marker
                If RawData(0) <> &H0 Then
                    Throw New UnknownDataException("Byte 0 must be 0x00!", RawData)
                End If

                Dim StateFlags As UInt32

                '#Disp
                '<Telviza_2025_docu.pdf W. byte#3>
                '<Telviza_2025_docu.pdf W. byte#4>
                If (RawData(2) = &H4F) And (RawData(3) = &H4C) Then
                    ' 65535 is outside the 0 to 9999 BCD range, so later steps use it to recognise
                    ' overload.
                    Primary.RawValue = UShort.MaxValue    'OL
                Else
                    '<Telviza_2025_docu.pdf W. byte#3>
                    Primary.RawValue = CUShort(CByte((RawData(2) And &HF0) >> 4) * 1000)
                    ' Each nibble is one decimal digit. Example: bytes 0x12 and 0x34 give 1000 +
                    ' 200 + 30 + 4 = 1234.
                    Primary.RawValue += CUShort((RawData(2) And &HF) * 100)
                    Primary.RawValue += CUShort(CByte((RawData(3) And &HF0) >> 4) * 10)
                    Primary.RawValue += CUInt(RawData(3) And &HF)
                End If

                '#Decimals & Sign
                '<Telviza_2025_docu.pdf W. byte#2>
                Select Case RawData(1) And &HF
                    ' DecimalPos counts the digits before the point. With RawValue 1234, code 1
                    ' gives 1.234, code 2 gives 12.34, and codes 3 and 4 both give 123.4.
                    Case &H0
                        Primary.Value = Primary.RawValue
                        Primary.DecimalPos = 0
                    Case &H1
                        Primary.Value = Primary.RawValue / 1000.0R
                        Primary.DecimalPos = 1
                    Case &H2
                        Primary.Value = Primary.RawValue / 100.0R
                        Primary.DecimalPos = 2
                    Case &H3
                        Primary.Value = Primary.RawValue / 10.0R
                        Primary.DecimalPos = 3
                    Case &H4
                        Primary.Value = Primary.RawValue / 10.0R
                        Primary.DecimalPos = 3
                    Case Else
                        Throw New UnknownDataException("Sign/Decimal byte unknown!", RawData)
                End Select

                '<Telviza_2025_docu.pdf W. byte#1>
                Select Case RawData(1) And &HF0
                    Case &HB0
                        If Primary.RawValue = UShort.MaxValue Then
                            'OL
                            Primary.Value = Double.PositiveInfinity
                        End If
                    Case &HD0
                        If Primary.RawValue = UShort.MaxValue Then
                            'OL
                            Primary.Value = Double.NegativeInfinity
                        Else
                            ' Only Value is negated. RawValue stays unsigned.
                            Primary.Value *= -1
                        End If
                    Case Else
                        Throw New UnknownDataException("Sign/Decimal byte unknown!", RawData)
                End Select

                '#Flags and combinations
                StateFlags = CType(0, UInt32)
                ' Bytes 4 to 7 are packed big-endian, with byte 4 in bits 24 to 31 and byte 7 in
                ' bits 0 to 7. The shifts never overlap, so the additions act like Or.
                StateFlags += CType(RawData(4), UInt32) << 24
                StateFlags += CType(RawData(5), UInt32) << 16
                StateFlags += CType(RawData(6), UInt32) << 8
                StateFlags += CType(RawData(7), UInt32)

                '#Bitmask of range
                '<Telviza_2025_docu.pdf W. byte#4>
                Primary.Range = String.Empty
                ' The mask keeps bit 17 and bits 12 to 15. Either none or exactly one of the
                ' listed bits may be set, and any other combination throws. UnitValue converts to
                ' the base unit, so 1.234 with k gives 1234.
                Select Case StateFlags And &H2F000
                    Case &H0
                        Primary.Range = String.Empty
                        Primary.UnitValue = Primary.Value
                    Case &H20000
                        Primary.Range = "n"
                        Primary.UnitValue = Primary.Value / 1000000000.0R
                    Case &H8000
                        Primary.Range = "µ"
                        Primary.UnitValue = Primary.Value / 1000000.0R
                    Case &H4000
                        Primary.Range = "m"
                        Primary.UnitValue = Primary.Value / 1000.0R
                    Case &H2000
                        Primary.Range = "k"
                        Primary.UnitValue = Primary.Value * 1000.0R
                    Case &H1000
                        Primary.Range = "M"
                        Primary.UnitValue = Primary.Value * 1000000.0R
                    Case Else
                        'Unknown range
                        Throw New UnknownDataException("Unknown range!", RawData)
                End Select

                '#Bitmask of unit
                Select Case (StateFlags And &H2FF)
                    '<Telviza_2025_docu.pdf W. byte#4>
                    Case &H1
                        ' The unit mask covers bits 0 to 7 and bit 9 but leaves out bit 8, and
                        ' exactly one listed bit must be set. The unit and range masks share no
                        ' bits.
                        Primary.Unit = "°F"
                    Case &H2
                        Primary.Unit = "°C"
                    Case &H4
                        Primary.Unit = "F"
                    Case &H8
                        Primary.Unit = "Hz"
                    Case &H10
                        Primary.Unit = "hFE"
                    Case &H20
                        Primary.Unit = "Ω"
                    Case &H40
                        Primary.Unit = "A"
                    Case &H80
                        Primary.Unit = "V"
                    Case &H200
                        Primary.Unit = "%"
                    Case Else
                        'Unknown unit
                        Throw New UnknownDataException("Unknown unit!", RawData)
                End Select

                '###States
                ' Byte:7
                Auto = ((StateFlags And &H20000000) <> 0)
                ' These flags come from RawData(4), which sits in bits 24 to 29 of the word.
                DC = ((StateFlags And &H10000000) <> 0)
                AC = ((StateFlags And &H8000000) <> 0)
                REL = ((StateFlags And &H4000000) <> 0)
                Hold = ((StateFlags And &H2000000) <> 0)
                BPN = ((StateFlags And &H1000000) <> 0)
                ' Byte:8
                Max = ((StateFlags And &H200000) <> 0)
                Min = ((StateFlags And &H100000) <> 0)
                ' Byte:9
                Batt = ((StateFlags And &H40000) <> 0)
                ' Bits 11 and 10 belong to RawData(6), whose high nibble is also read as the range
                ' bits above.
                Beep = ((StateFlags And 2048) <> 0)
                Diode = ((StateFlags And 1024) <> 0)
                ' This decoder always clears TRMS.
                TRMS = False 'Not available!

                '##Bargraph
                '<Telviza_2025_docu.pdf W. byte#8>
                If RawData(8) >= &H80 Then
                    ' Bit 7 is the sign and the low six bits are the magnitude, so bit 6 is
                    ' ignored. Example: 0x85 gives -5, and 0x3F gives 63, which is clamped to 61
                    ' below.
                    Bargraph = (RawData(8) And &H3F) * -1
                Else
                    Bargraph = RawData(8) And &H3F
                End If

                If Bargraph < -61 Then
                    Bargraph = -61
                End If
                If Bargraph > 61 Then
                    Bargraph = 61
                End If
                ' The bargraph is shown only for volts outside diode mode, ohms and amps.
                BargraphVisible = (Primary.Unit = "V" AndAlso Not Me.Diode) OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"

            Catch ex As ArgumentOutOfRangeException
                ' Only ArgumentOutOfRangeException is rewrapped with a tag. Every other exception,
                ' including UnknownDataException, is rethrown unchanged with its stack kept.
                Throw New ArgumentOutOfRangeException("P2025_Exception[1]" & ex.ToString())
            Catch ex As Exception
                '#Rethrow last exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Decodes the 14-byte serial packet. Byte 0 is '+' or '-', and bytes 1 to 4 are ASCII
        ''' digits, or byte 1 is '?' for overload. Byte 5 is a space, and byte 6 is the decimal code
        ''' as an ASCII digit. Bytes 7 to 10 are flags, byte 11 is the bargraph, and bytes 12 and 13
        ''' are CR LF.
        ''' </summary>
        Private Sub ApplyData_COM()
            ' Unit starts as "V" and is overwritten by the unit mask later. If a check throws
            ' first, "V" remains.
            Primary.Unit = "V"
            Try
                '##Checks
                '#Check Sign byte
                If RawData(0) <> &H2B AndAlso RawData(0) <> &H2D Then
                    Throw New UnknownDataException("Sign byte unknown!", RawData)
                End If

                '#Check digits
                If RawData(1) <> &H3F Then
                    ' The digit check is skipped when byte 1 is '?', so an overload packet may
                    ' carry any bytes in positions 2 to 4.
                    If RawData(1) < &H30 OrElse RawData(1) > &H39 Then
                        Throw New UnknownDataException("Digit 1 byte unknown or invalid!", RawData)
                    End If
                    If RawData(2) < &H30 OrElse RawData(2) > &H39 Then
                        Throw New UnknownDataException("Digit 2 byte unknown or invalid!", RawData)
                    End If
                    If RawData(3) < &H30 OrElse RawData(3) > &H39 Then
                        Throw New UnknownDataException("Digit 3 byte unknown or invalid!", RawData)
                    End If
                    If RawData(4) < &H30 OrElse RawData(4) > &H39 Then
                        Throw New UnknownDataException("Digit 4 byte unknown or invalid!", RawData)
                    End If
                End If

                '#Check space byte
                If RawData(5) <> &H20 Then
                    Throw New UnknownDataException("Space byte wrong!", RawData)
                End If

                '#Check status byte 1
                If (RawData(7) And &HC0) <> 0 Then
                    ' The top two bits of byte 7 would be bits 30 and 31 of the flag word, which
                    ' no flag uses. A packet with either bit set is rejected.
                    Throw New UnknownDataException("Invalid status byte 1 received!", RawData)
                End If

                '#Check end of packet
                If RawData(12) <> &HD Then
                    Throw New UnknownDataException("Invalid end of packet received!", RawData)
                End If

                If RawData(13) <> &HA Then
                    Throw New UnknownDataException("Invalid end of packet received!", RawData)
                End If

                '#Disp
                '<Telviza_2025_docu.pdf P3 Primary Disp>
                If RawData(1) <> &H3F Then
                    ' Example: the ASCII text "1234" gives 1234. On overload this line is skipped,
                    ' so RawValue keeps the previous packet's number until the sign step replaces
                    ' it.
                    Primary.RawValue = (RawData(1) - &H30) * 1000 + (RawData(2) - &H30) * 100 + (RawData(3) - &H30) * 10 + (RawData(4) - &H30) * 1
                End If

                Dim StateFlags As UInt32

                '#Decimals
                Select Case RawData(6)
                    ' This is the same decimal table as the USB path, keyed by the ASCII
                    ' characters '0' to '4'.
                    Case &H30
                        Primary.Value = Primary.RawValue
                        Primary.DecimalPos = 0
                    Case &H31
                        Primary.Value = Primary.RawValue / 1000.0R
                        Primary.DecimalPos = 1
                    Case &H32
                        Primary.Value = Primary.RawValue / 100.0R
                        Primary.DecimalPos = 2
                    Case &H33, &H34
                        'Messages have this values
                        Primary.Value = Primary.RawValue / 10.0R
                        Primary.DecimalPos = 3
                    Case Else
                        Throw New UnknownDataException("Decimal byte unknown!", RawData)
                End Select

                '#Sign
                '<Telviza_2025_docu.pdf P3 Byte#7>
                If RawData(1) = &H3F Then
                    ' An overload reading is always positive infinity whatever the sign byte says,
                    ' and Long.MaxValue marks RawValue.
                    Primary.RawValue = Long.MaxValue
                    Primary.Value = Double.PositiveInfinity
                ElseIf RawData(0) = &H2D Then
                    ' A '-' sign byte negates once. The bargraph sign below is tested only when
                    ' the sign byte is not '-', so the value is never negated twice.
                    Primary.Value *= -1
                ElseIf RawData(11) >= &H80 Then
                    ' Bit 7 of the bargraph byte also makes the reading negative, even under a '+'
                    ' sign byte.
                    Primary.Value *= -1
                End If

                '#Flags and combinations
                StateFlags = CType(0, UInt32)
                ' Packed the same way as the USB word but from RawData(7) to RawData(10), so every
                ' mask below has the same meaning on both paths.
                StateFlags += CType(RawData(7), UInt32) << 24
                StateFlags += CType(RawData(8), UInt32) << 16
                StateFlags += CType(RawData(9), UInt32) << 8
                StateFlags += CType(RawData(10), UInt32)

                '#Bitmask of range
                '<Telviza_2025_docu.pdf P4 byte#10>
                Primary.Range = String.Empty
                ' This uses the same range table and the same rule of one bit or none as the USB
                ' path. Value already carries its sign here, so UnitValue does too.
                Select Case StateFlags And &H2F000
                    Case &H0
                        Primary.Range = String.Empty
                        Primary.UnitValue = Primary.Value
                    Case &H20000
                        Primary.Range = "n"
                        Primary.UnitValue = Primary.Value / 1000000000.0R
                    Case &H8000
                        Primary.Range = "µ"
                        Primary.UnitValue = Primary.Value / 1000000.0R
                    Case &H4000
                        Primary.Range = "m"
                        Primary.UnitValue = Primary.Value / 1000.0R
                    Case &H2000
                        Primary.Range = "k"
                        Primary.UnitValue = Primary.Value * 1000.0R
                    Case &H1000
                        Primary.Range = "M"
                        Primary.UnitValue = Primary.Value * 1000000.0R
                    Case Else
                        'Unknown range
                        Throw New UnknownDataException("Unknown range!", RawData)
                End Select

                '#Bitmask of unit
                '<Telviza_2025_docu.pdf P4 byte#9>
                Select Case (StateFlags And &H2FF)
                    '<Telviza_2025_docu.pdf P4 byte#10>
                    Case &H1
                        ' Same unit table as the USB path, and any other combination of bits
                        ' throws.
                        Primary.Unit = "°F"
                    Case &H2
                        Primary.Unit = "°C"
                    Case &H4
                        Primary.Unit = "F"
                    Case &H8
                        Primary.Unit = "Hz"
                    Case &H10
                        Primary.Unit = "hFE"
                    Case &H20
                        Primary.Unit = "Ω"
                    Case &H40
                        Primary.Unit = "A"
                    Case &H80
                        Primary.Unit = "V"
                    Case &H200
                        Primary.Unit = "%"
                    Case Else
                        'Unknown unit
                        Throw New UnknownDataException("Unknown unit!", RawData)
                End Select

                '###States
                '<Telviza_2025_docu.pdf P4 Byte#9>
                Auto = ((StateFlags And &H20000000) <> 0)
                ' These state bits match the USB layout bit for bit, with Auto at bit 29 through
                ' Diode at bit 10.
                DC = ((StateFlags And &H10000000) <> 0)
                AC = ((StateFlags And &H8000000) <> 0)
                REL = ((StateFlags And &H4000000) <> 0)
                Hold = ((StateFlags And &H2000000) <> 0)
                BPN = ((StateFlags And &H1000000) <> 0)
                Max = ((StateFlags And &H200000) <> 0)
                Min = ((StateFlags And &H100000) <> 0)
                Batt = ((StateFlags And &H40000) <> 0)
                Beep = ((StateFlags And 2048) <> 0)
                Diode = ((StateFlags And 1024) <> 0)
                ' This decoder also always clears TRMS.
                TRMS = False 'Not available!

                '##Bargraph
                '<Telviza_2025_docu.pdf P4 byte#12>
                If RawData(11) >= &H80 Then
                    ' Bargraph comes from byte 11, whose bit 7 may already have negated the
                    ' reading above. Bit 6 is ignored and the magnitude is clamped to ±61.
                    Bargraph = (RawData(11) And &H3F) * -1
                Else
                    Bargraph = RawData(11) And &H3F
                End If

                If Bargraph < -61 Then
                    Bargraph = -61
                End If
                If Bargraph > 61 Then
                    Bargraph = 61
                End If
                ' The same visibility rule applies as on the USB path.
                BargraphVisible = (Primary.Unit = "V" AndAlso Not Me.Diode) OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"

            Catch ex As ArgumentOutOfRangeException
                ' The tag differs from the USB path's, so the two decoders' failures can be told
                ' apart.
                Throw New ArgumentOutOfRangeException("P2025_Exception[2]" & ex.ToString())
            Catch ex As Exception
                '#Rethrow last exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
