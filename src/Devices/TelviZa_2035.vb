Namespace Devices

    ''' <summary>
    ''' Decoder for 14-byte serial packets. PreProcessData rebuilds packets, and ApplyData decodes
    ''' one packet into a reading.
    ''' </summary>
    Public NotInheritable Class TelviZa_2035
        Inherits Device

        Private Buffer As New List(Of Byte)(16)

        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
        End Sub

        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 2035"
            Me.Chipset = "FS9922 DMM4"
            Me.Connection = TelviZa.Devices.ConnectionType.Serial
            Me.Type = DeviceType.HandDMM
            Me.ComSettings = "9600,8,N,1"
            Me.PacketSize = 14
            ' IntPtr.Size reflects the running process, so a 32-bit process on 64-bit Windows
            ' still gets the x86 installer.
            If IntPtr.Size = 4 Then
                'x86
                Me.Driver = IO.Path.Combine( _
                    IO.Path.Combine("Driver", "TelviZa_2035"), _
                    "CP210xVCPInstaller_x86.exe")
            Else
                'x64
                Me.Driver = IO.Path.Combine( _
                    IO.Path.Combine("Driver", "TelviZa_2035"), _
                    "CP210xVCPInstaller_x64.exe")
            End If
        End Sub

        '<fs9922_manual_v1.0_clean.pdf 7.3.2 P27/28>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.1 P29 Sign D1L D1M D1H D2L>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.2 P29/30 D2M D2H D3L D3M>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.3 P30 D3H D4L D4M D4H >
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.4 P31 D5L D5M D5H D6L>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.5 P31 D6M D6H D7L D7M>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.6 P32 D7H D8L D8M D8H>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.7 P32/33 D9L D9M D9H D10L>
        '<fs9922_manual_v1.0_clean.pdf 7.3.6.1 P33 S1/D10M>
        '<fs9922_manual_v1.0_clean.pdf 7.3.5.2 P33 S2/D10H>

        Public Overrides Sub ApplyData()

            '<fs9922_manual_v1.0_clean.pdf 7.3.2 P27/28>

            'Negative
            Me.Negative = RawData(0) = &H2D

            '#Disp
            ' 7.3.5.1 P29 Sign D1L D1M D1H D2L
            ' 7.3.5.2 P29 D2M D2H D3L D3M
            ' 7.3.5.3 P30 D3H D4L D4M D4H
            Me.Primary.RawValue = Me.ExtractRawValue( _
                {RawData(0), RawData(1), RawData(2), RawData(3), RawData(4)})

            '#Range
            ' 7.3.5.4 P31 D5L D5M D5H D6L
            ' 7.3.5.5 P31 D6M D6H D7L D7M
            ' 7.3.5.6 P32 D7H D8L D8M D8H 
            Me.Primary.Range = Me.ExtractRange( _
                {RawData(9), RawData(8)})

            '#DecimalPos
            ' 7.3.5.7 P32/33 D9L D9M D9H D10L
            Me.Primary.DecimalPos = Me.ExtractDecimalPosition( _
                RawData(6))

            '#Value
            If Primary.RawValue <= Integer.MinValue Then
                ' Only the overflow pattern produces Integer.MinValue or MaxValue. Decoded digits
                ' never exceed ±16665.
                Primary.Value = Double.NegativeInfinity
            ElseIf Primary.RawValue >= Integer.MaxValue Then
                Primary.Value = Double.PositiveInfinity
            Else
                ' Example: RawValue -507 with DecimalPos 1 gives -50.7.
                Primary.Value = Primary.RawValue / (10 ^ Primary.DecimalPos)
            End If
            Primary.UnitValue = Device.AdjustForUnitPrefix(Primary.Value, Primary.Range)

            '#Unit
            ' 7.3.6.1 P33 S1/D10M
            ' 7.3.5.2 P33 S2/D10H
            Me.Primary.Unit = Me.ExtractUnit( _
                {RawData(10), RawData(9)})

            '##States
            'Byte#7
            Me.BPN = (RawData(7) And &H1) <> 0
            Me.Hold = (RawData(7) And &H2) <> 0
            Me.REL = (RawData(7) And &H4) <> 0
            Me.AC = (RawData(7) And &H8) <> 0
            Me.DC = (RawData(7) And &H10) <> 0
            Me.Auto = (RawData(7) And &H20) <> 0

            'Byte#8
            Me.Batt = (RawData(8) And &H4) <> 0
            Me.APO = (RawData(8) And &H8) <> 0
            Me.Min = (RawData(8) And &H10) <> 0
            Me.Max = (RawData(8) And &H20) <> 0

            'Byte#9
            Me.Beep = (RawData(9) And &H8) <> 0
            Me.Diode = (RawData(9) And &H4) <> 0

            '#Additional data
            Me.AdditionalData = New Generic.Dictionary(Of String, String)
            'Byte#7
            If (RawData(7) And &H80) <> 0 Then
                AdditionalData.Add("Hi", "True")
            Else
                AdditionalData.Add("Hi", "False")
            End If
            If (RawData(7) And &H40) <> 0 Then
                AdditionalData.Add("RPM", "True")
            Else
                AdditionalData.Add("RPM", "False")
            End If
            'Byte#8
            If (RawData(8) And &H40) <> 0 Then
                AdditionalData.Add("RS232", "True")
            Else
                AdditionalData.Add("RS232", "False")
            End If
            If (RawData(8) And &H80) <> 0 Then
                AdditionalData.Add("NCV", "True")
            Else
                AdditionalData.Add("NCV", "False")
            End If

            '#Bargraph
            Me.BargraphVisible = True
            '<fs9922_manual_v1.0_clean.pdf 7.3.2 P27>
            Me.Bargraph = RawData(11) And &H7F
            ' Bits 0-6 hold the level, 0 to 127. The level is positive only when bit 7 is set.
            If (RawData(11) And &H80) = 0 Then
                Bargraph *= -1
            End If

        End Sub


        ''' <summary>
        ''' Clears the reassembly buffer so that a new packet search ignores earlier bytes.
        ''' </summary>
        Public Sub DeleteWrongDataInBuffer()
            If Buffer.Count > 0 Then
                For i As Integer = Buffer.Count - 1 To 0 Step -1
                    Buffer.RemoveAt(i)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gives a packet only once CR LF (13, 10) ends at least PacketSize bytes. Otherwise it
        ''' returns Nothing.
        ''' </summary>
        Public Overrides Function PreProcessData(Data() As Byte) As Byte()
            Buffer.AddRange(Data)
            For i As Integer = 1 To Buffer.Count - 1
                If Buffer.Count < 1 Then
                    Return Nothing
                End If
                If Buffer(i - 1) = 13 AndAlso Buffer(i) = 10 Then
                    'Check if message is complete or if the end marker is somewhere else in the data
                    If i + 1 < PacketSize Then
                        'WrongPos data in buffer, discard it
                        Buffer.RemoveRange(0, i + 1)
                        ' A terminator too early means a partial packet. The bytes up to the
                        ' terminator are discarded; any data after it stays.
                        Return Nothing
                    Else
                        'Message is complete
                        Dim Buf(PacketSize - 1) As Byte
                        ' The packet is the PacketSize bytes that end at the terminator. The
                        ' buffer is emptied up to it, so any trailing bytes stay.
                        Buffer.CopyTo(i + 1 - PacketSize, Buf, 0, Buf.Length)
                        Buffer.RemoveRange(0, i + 1)
                        Return Buf
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Exactly one of bits 4-7 of byte 9 selects M, k, m or µ. Failing that, byte 8's low bits
        ''' equal to 2 select n. Otherwise the result is a single space.
        ''' </summary>
        Private Function ExtractRange(ByVal RangeBytes() As Byte) As String
            RangeBytes(0) = RangeBytes(0) And &HF0
            RangeBytes(1) = RangeBytes(1) And &H3
            Select Case RangeBytes(0)
                Case &H10
                    Return "M"
                Case &H20
                    Return "k"
                Case &H40
                    Return "m"
                Case &H80
                    Return "µ"
                Case Else
                    Select Case RangeBytes(1)
                        Case &H2
                            Return "n"
                        Case Else
                            Return " "
                    End Select
            End Select
        End Function

        Private Function ExtractDecimalPosition(ByVal DecPosByte As Byte) As Integer
            Return DecPosByte And &HF
        End Function

        ''' <summary>
        ''' Depends on Negative, which ApplyData sets beforehand. Low nibbles of bytes 1 to 4 form
        ''' the digits: 0x30 0x35 0x30 0x37 gives 507, or -507 when Negative.
        ''' </summary>
        Private Function ExtractRawValue(ByVal ValueBytes() As Byte) As Integer
            Dim RawValue As Integer
            If ValueBytes(1) = &H20 AndAlso _
                ValueBytes(2) = &H4F AndAlso _
                ValueBytes(3) = &H4C AndAlso _
                ValueBytes(4) = &H20 Then
                'Overflow
                If Negative Then
                    Return Integer.MinValue
                Else
                    Return Integer.MaxValue
                End If
            Else
                RawValue += (ValueBytes(1) And &HF) * 1000
                RawValue += (ValueBytes(2) And &HF) * 100
                RawValue += (ValueBytes(3) And &HF) * 10
                RawValue += ValueBytes(4) And &HF
                If Negative Then
                    RawValue *= -1
                End If
                Return RawValue
            End If
        End Function

        ''' <summary>
        ''' Byte 10 must equal a single unit bit, and then byte 9 must be exactly 1 or 2. Otherwise
        ''' the last frame's unit is kept, and a space is returned if reading it throws.
        ''' </summary>
        Private Function ExtractUnit(ByVal UnitBytes() As Byte) As String
            Select Case UnitBytes(0)
                Case &H1
                    Return "°F"
                Case &H2
                    Return "°C"
                Case &H4
                    Return "F"
                Case &H8
                    Return "Hz"
                Case &H10
                    Return "hFE"
                Case &H20
                    Return "Ω"
                Case &H40
                    Return "A"
                Case &H80
                    Return "V"
                Case Else
                    Select Case UnitBytes(1)
                        Case &H1
                            Return "H"
                        Case &H2
                            Return "%"
                        Case Else
                            Try
                                Return App.LastFrame.Primary.Unit
                            Catch ex As Exception
                                Return " "
                            End Try
                    End Select
            End Select
        End Function

    End Class

End Namespace
