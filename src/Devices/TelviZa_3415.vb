' Turns the serial stream of a handheld meter into readings: each byte of a 15-byte frame carries
' its position in the upper nibble and display segments or indicator bits in the lower nibble.
' PreProcessData collects incoming chunks in Buffer, aligns on a byte whose upper nibble is 1,
' checks every position nibble and requires at least one unit bit before handing out a frame.
' ApplyData reads the frame held in RawData, calling DecodeDigit for the four digits and mapping
' the remaining flag bits to unit, prefix and modes. ApplyInfo supplies the frame size both of
' them rely on.
Namespace Devices

    Public NotInheritable Class TelviZa_3415
        Inherits Device

        ''' <summary>
        ''' Keeps received bytes across PreProcessData calls, so a partial frame, or bytes left
        ''' after a taken frame, wait here for the next call.
        ''' </summary>
        Private Buffer As List(Of Byte)

        Public Sub New(Data As Byte())
            MyBase.New(Data)

            Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3415"
            Chipset = "(not set)"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.Serial
            PacketSize = 15
            ComSettings = "2400,8,N,1"
            Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_3415"), "PL2303_Prolific_DriverInstaller_v1.10.0.exe")
        End Sub

        Public Overrides Sub ApplyData()
            Try
                Auto = ((RawData(0) And &H4) = &H4)
                DC = ((RawData(0) And &H2) = &H2)
                AC = ((RawData(0) And &H1) = &H1)

                ' The low nibbles of bytes 1 and 2 hold the first digit's segment bits; when both
                ' are zero that digit is dark, and the reading is reported as positive infinity
                ' with RawValue 0 instead of being decoded.
                If (RawData(1) And &HF) = 0 AndAlso (RawData(2) And &HF) = 0 Then
                    Primary.RawValue = 0
                    Primary.Value = Double.PositiveInfinity
                Else
                    ' Digits are weighted 1000/100/10/1, e.g. decoded digits 1, 2, 3, 4 give
                    ' RawValue 1234.
                    Primary.RawValue = CUShort(DecodeDigit(0) * 1000)
                    Primary.RawValue += CUShort(DecodeDigit(1) * 100)
                    Primary.RawValue += CUShort(DecodeDigit(2) * 10)
                    Primary.RawValue += DecodeDigit(3)
                    ' Bit 0 of bytes 3, 5 and 7 is outside every digit pattern and marks the
                    ' decimal point; the first set one wins, turning 1234 into 1.234, 12.34 or
                    ' 123.4, so DecimalPos counts the digits before the point.
                    If (RawData(3) And &H1) = &H1 Then
                        Primary.DecimalPos = 1
                        Primary.Value = Primary.RawValue / 1000
                    ElseIf (RawData(5) And &H1) = &H1 Then
                        Primary.DecimalPos = 2
                        Primary.Value = Primary.RawValue / 100
                    ElseIf (RawData(7) And &H1) = &H1 Then
                        Primary.DecimalPos = 3
                        Primary.Value = Primary.RawValue / 10
                    Else
                        Primary.DecimalPos = 0
                        Primary.Value = Primary.RawValue
                    End If
                    ' Bit 0 of byte 1 is the minus sign, applied after scaling.
                    If (RawData(1) And &H1) = &H1 Then
                        Primary.Value *= -1
                    End If
                End If

                Diode = ((RawData(9) And &H8) = &H8)

                ' Each matching prefix bit overwrites Range, so the last match in this sequence
                ' through byte 10 decides the prefix.
                If (RawData(9) And &H4) = &H4 Then Primary.Range = "k"
                If (RawData(9) And &H2) = &H2 Then Primary.Range = "n"
                If (RawData(9) And &H1) = &H1 Then Primary.Range = "µ"

                Beep = ((RawData(10) And &H8) = &H8)
                If (RawData(10) And &H4) = &H4 Then Primary.Range = "M"
                ' Unit bits overwrite one another in test order through byte 13; they are exactly
                ' the bits of which PreProcessData requires at least one.
                If (RawData(10) And &H2) = &H2 Then Primary.Unit = "%"
                If (RawData(10) And &H1) = &H1 Then Primary.Range = "m"

                Hold = ((RawData(11) And &H8) = &H8)
                REL = ((RawData(11) And &H4) = &H4)
                If (RawData(11) And &H2) = &H2 Then Primary.Unit = "Ω"
                If (RawData(11) And &H1) = &H1 Then Primary.Unit = "F"

                Batt = ((RawData(12) And &H8) = &H8)
                If (RawData(12) And &H4) = &H4 Then Primary.Unit = "Hz"
                If (RawData(12) And &H2) = &H2 Then Primary.Unit = "V"
                If (RawData(12) And &H1) = &H1 Then Primary.Unit = "A"

                If (RawData(13) And &H2) = &H2 Then Primary.Unit = "°C"
                If (RawData(13) And &H1) = &H1 Then Primary.Unit = "°F"

                Max = ((RawData(14) And &H8) = &H8)
                Min = ((RawData(14) And &H2) = &H2)
                APO = ((RawData(14) And &H1) = &H1)

                ' Converts the shown value to the base unit by its prefix, e.g. 1.234 with "k"
                ' gives 1234; a Range outside these six strings raises UnknownDataException.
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

                ' This model's frame carries no bargraph, so it is zeroed and hidden on every
                ' reading.
                Bargraph = 0
                BargraphVisible = False

                If String.IsNullOrEmpty(Primary.Unit) Then
                    Throw New UnknownDataException("Unit not set!", RawData)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Overrides Function PreProcessData(Data() As Byte) As Byte()
            Dim Result() As Byte

            Buffer.AddRange(Data)

            ' Scans backwards, so alignment uses the last start byte in the buffer and everything
            ' before it is dropped; e.g. 20 buffered bytes with that byte at index 3 lose 3 bytes
            ' and the remaining 15 form the frame.
            For i As Integer = Buffer.Count - 1 To 0 Step -1
                If (Buffer(i) And &HF0) = &H10 Then
                    If i > 0 Then
                        Buffer.RemoveRange(0, i)
                    End If
                    ' With fewer than 15 bytes from the start byte on, the loop ends and the
                    ' partial frame stays buffered.
                    If Buffer.Count >= PacketSize Then
                        ReDim Result(PacketSize - 1)
                        Buffer.CopyTo(0, Result, 0, Result.Length)
                        ' The frame leaves the buffer before validation, so a frame rejected below
                        ' is consumed, not retried.
                        Buffer.RemoveRange(0, Result.Length)

                        For j As Integer = 0 To Result.Length - 1
                            ' Byte j must carry j+1 in its upper nibble: 0x1_ for byte 0 up to
                            ' 0xF_ for byte 14.
                            If (Result(j) And &HF0) <> ((j + 1) << 4) Then
                                Return Nothing
                            End If
                        Next

                        If (Result(10) And &H2) = 0 AndAlso
                           (Result(11) And &H2) = 0 AndAlso
                           (Result(11) And &H1) = 0 AndAlso
                           (Result(12) And &H4) = 0 AndAlso
                           (Result(12) And &H2) = 0 AndAlso
                           (Result(12) And &H1) = 0 AndAlso
                           (Result(13) And &H2) = 0 AndAlso
                           (Result(13) And &H1) = 0 Then
                            'no unit
                            Return Nothing
                        End If

                        Return Result
                    Else
                        Exit For
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads digit Index (0 to 3) from bits 3..1 of byte 1+2*Index and bits 3..0 of the next
        ''' byte, adds a weight for each set bit and looks the sum up; a sum matching no case, such
        ''' as an unlit digit, leaves Result at its default 0.
        ''' </summary>
        Private Function DecodeDigit(Index As Integer) As Byte
            Dim Segments As Byte = 0
            Dim Result As Byte

            If (RawData(1 + Index * 2 + 0) And &H8) = &H8 Then Segments += CByte(1) 'A
            If (RawData(1 + Index * 2 + 0) And &H4) = &H4 Then Segments += CByte(32) 'B
            If (RawData(1 + Index * 2 + 0) And &H2) = &H2 Then Segments += CByte(16) 'C
            If (RawData(1 + Index * 2 + 1) And &H8) = &H8 Then Segments += CByte(2) 'D
            If (RawData(1 + Index * 2 + 1) And &H4) = &H4 Then Segments += CByte(64) 'E
            If (RawData(1 + Index * 2 + 1) And &H2) = &H2 Then Segments += CByte(4) 'F
            If (RawData(1 + Index * 2 + 1) And &H1) = &H1 Then Segments += CByte(8) 'G

            Select Case Segments
                Case 63
                    Result = 0
                Case 6
                    Result = 1
                Case 91
                    Result = 2
                Case 79
                    Result = 3
                Case 102
                    Result = 4
                Case 109
                    Result = 5
                Case 125
                    Result = 6
                Case 7
                    Result = 7
                Case 127
                    Result = 8
                Case 111
                    Result = 9
            End Select

            Return Result
        End Function

    End Class

End Namespace
