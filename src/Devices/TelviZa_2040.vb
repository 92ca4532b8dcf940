' Decodes 14-byte frames from a serial handheld multimeter into the shared Device fields.
' PreProcessData collects incoming bytes in Buffer and returns one complete frame per call, cut at
' the 0x0D 0x0A pair; bytes that follow stay buffered for later calls. ApplyData reads the 14
' bytes in RawData. It sets Negative first, because ExtractRawValue reads that flag for both the
' overload marker and the sign. It then derives the range, decimal position, value, unit, status
' bits and bargraph from fixed byte positions. ApplyInfo only fills in fixed identity and port
' settings.
Imports System.IO
Namespace Devices
Public NotInheritable Class TelviZa_2040
    Inherits Device

    'This is a simple device
    'A frame always ends with 0x0D 0x0A
    'A frame always has a length of 14 bytes

    Private Buffer As New Generic.List(Of Byte)(16)

    Public Sub New(Data() As Byte)
        MyBase.New(Data)
    End Sub

    Public Overrides Sub ApplyInfo()
        Model = "TelviZa 2040"
        Chipset = "FS9922 DMM4"
        Me.Connection = ConnectionType.Serial
        Type = DeviceType.HandDMM
        ComSettings = "9600,8,N,1"
        PacketSize = 14
        ' IntPtr.Size is 4 in a 32-bit process, so the x86 installer is chosen there and the x64
        ' one otherwise; the path is relative, built from the folders Driver and TelviZa_2040.
        If IntPtr.Size = 4 Then
            Driver = Path.Combine(Path.Combine("Driver", "TelviZa_2040"), "CP210xVCPInstaller_x86.exe")
        Else
            Driver = Path.Combine(Path.Combine("Driver", "TelviZa_2040"), "CP210xVCPInstaller_x64.exe")
        End If
    End Sub

    Public Overrides Sub ApplyData()

        ' Byte 0 is the sign, and 45 is the ASCII code of '-'. This must run before
        ' ExtractRawValue, which reads Negative both to pick the overload marker and to negate the
        ' digits.
        Negative = RawData(0) = 45
        'if OL is shown: 20 4F 4C 20

        Primary.RawValue = ExtractRawValue({RawData(0), RawData(1), RawData(2), RawData(3), RawData(4), RawData(5)})

        ' The array literal builds a new array, so the masking inside ExtractRange leaves RawData
        ' unchanged; byte 9 is passed first and is checked before byte 8.
        Primary.Range = ExtractRange({RawData(9), RawData(8)})
        ' Only the low nibble of byte 6 counts, and Value below is RawValue divided by 10 to this
        ' power.
        Primary.DecimalPos = ExtractDecimalPosition(RawData(6))

        ' Only the overload markers from ExtractRawValue reach these bounds, since five nibbles
        ' give at most 15 * 11111 = 166665. Example: RawValue 1234 with DecimalPos 2 gives 12.34.
        If Primary.RawValue <= Integer.MinValue Then
            Primary.Value = Double.NegativeInfinity
        ElseIf Primary.RawValue >= Integer.MaxValue Then
            Primary.Value = Double.PositiveInfinity
        Else
            Primary.Value = Primary.RawValue / (10 ^ Primary.DecimalPos)
        End If

        Primary.UnitValue = AdjustForUnitPrefix(Primary.Value, Primary.Range)

        ' Byte 10 is checked first; byte 9 is consulted only when byte 10 matches none of the
        ' single-bit cases.
        Primary.Unit = ExtractUnit({RawData(10), RawData(9)})

        ' The status flags come from single bits of bytes 7, 8 and 9. The byte 9 bits sit in the
        ' low nibble that ExtractRange masks off, and the byte 8 bits sit outside the two bits it
        ' keeps.
        BPN = (RawData(7) And &H1) <> 0
        Hold = (RawData(7) And &H2) <> 0
        REL = (RawData(7) And &H4) <> 0
        AC = (RawData(7) And &H8) <> 0
        DC = (RawData(7) And &H10) <> 0
        Auto = (RawData(7) And &H20) <> 0

        Batt = (RawData(8) And &H4) <> 0
        APO = (RawData(8) And &H8) <> 0
        Min = (RawData(8) And &H10) <> 0
        Max = (RawData(8) And &H20) <> 0

        Beep = (RawData(9) And &H8) <> 0
        Diode = (RawData(9) And &H4) <> 0

        ' A new dictionary is made on every call, so each of the four keys is added once per frame
        ' and Add never meets a duplicate.
        AdditionalData = New Generic.Dictionary(Of String, String)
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

        If (RawData(8) And &H40) <> 0 Then
            'RS232
            AdditionalData.Add("RS232", "True")
        Else
            AdditionalData.Add("RS232", "False")
        End If

        If (RawData(8) And &H80) <> 0 Then
            'NCV?
            AdditionalData.Add("NCV", "True")
        Else
            AdditionalData.Add("NCV", "False")
        End If

        ' Bits 0 to 6 of byte 11 give the bar length, and a clear bit 7 makes it negative: 0x85
        ' gives 5 and 0x05 gives -5.
        BargraphVisible = True
        Bargraph = RawData(11) And &H7F
        If (RawData(11) And &H80) = 0 Then Bargraph *= -1

    End Sub

    ''' <summary>
    ''' Removes every byte, working from the end backwards so that no removal shifts the bytes still
    ''' to be removed; the result is an empty Buffer.
    ''' </summary>
    Public Sub DeleteWrongDataOfBuffer()
        If Buffer.Count > 0 Then

            For n As Integer = Buffer.Count - 1 To 0 Step -1
                Buffer.RemoveAt(n)
            Next
        End If
    End Sub

    Public Overrides Function PreProcessData(Data() As Byte) As Byte()

        ' Bytes persist in Buffer across calls, so later calls complete a frame that was split
        ' over several reads.
        Buffer.AddRange(Data)

        'Search packet in buffer
        For i = 1 To Buffer.Count - 1
            If Buffer.Count < 1 Then Return Nothing
            ' The scan stops at the first 0x0D 0x0A pair, and a later frame already in Buffer
            ' waits for the next call. Example: with 20 bytes and the pair at 18 and 19, bytes 6
            ' to 19 are returned and bytes 0 to 5 are dropped.
            If Buffer(i - 1) = &HD AndAlso Buffer(i) = &HA Then
                ' The 0x0A sits at index i, so the buffer holds i + 1 bytes up to it. With
                ' fewer than PacketSize bytes the frame is short, and those bytes are
                ' discarded.
                If i + 1 < PacketSize Then
                    Buffer.RemoveRange(0, i + 1)
                    Return Nothing
                Else
                    Dim Result(PacketSize - 1) As Byte
                    ' The frame is the 14 bytes that end at the 0x0D 0x0A pair; the check above
                    ' guarantees that they are present. Bytes before them go, and bytes after
                    ' them (the start of the next frame) stay buffered.
                    Buffer.CopyTo(i + 1 - PacketSize, Result, 0, Result.Length)
                    Buffer.RemoveRange(0, i + 1)
                    Return Result
                End If
            End If
        Next
        ' No terminator has arrived yet, so everything stays buffered for the next call.
        Return Nothing
    End Function


    Private Function ExtractRange(RangeBytes() As Byte) As String

        ' Only the high nibble of the first byte and bits 0 and 1 of the second byte count. A
        ' single bit in the high nibble names the prefix; any other pattern, including two bits at
        ' once, falls through to the second byte.
        RangeBytes(0) = RangeBytes(0) And &HF0 'range byte 0H
        RangeBytes(1) = RangeBytes(1) And &H3 'range byte 0L

        Select Case RangeBytes(0)
            Case &H10 ' 00010000b
                Return "M"
            Case &H20 ' 00100000b
                Return "k"
            Case &H40 ' 01000000b
                Return "m"
            Case &H80
                Return "µ"
            Case Else
                Select Case RangeBytes(1)
                    Case &H2
                        Return "n"
                    Case Else
                        ' A single space, not an empty string, marks the absence of a prefix here,
                        ' and this is the value AdjustForUnitPrefix receives.
                        Return " " 'empty or Sonderzeichen
                End Select
        End Select


    End Function

    Private Function ExtractDecimalPosition(DecPosByte As Byte) As Integer
        Return DecPosByte And &HF 'dec byte low
    End Function

    Private Function ExtractRawValue(ValueBytes() As Byte) As Integer
        ' When bytes 1 to 4 spell the overload text noted in ApplyData, a marker is returned
        ' instead of digits, and its sign follows Negative.
        If ValueBytes(1) = &H20 AndAlso ValueBytes(2) = &H4F AndAlso ValueBytes(3) = &H4C AndAlso ValueBytes(4) = &H20 Then
            If Negative Then
                Return Integer.MinValue
            Else
                Return Integer.MaxValue
            End If
        End If

        ' Only the low nibble of each byte counts, and byte 5 supplies the ten-thousands place.
        ' Example: low nibbles 1, 2, 3, 4 in bytes 1 to 4 and 0 in byte 5 give 1234, or -1234 when
        ' Negative is set.
        Dim value As Integer = 0

        'buffer 0 to 5

        value += (ValueBytes(5) And &HF) * 10000
        value += (ValueBytes(1) And &HF) * 1000
        value += (ValueBytes(2) And &HF) * 100
        value += (ValueBytes(3) And &HF) * 10
        value += ValueBytes(4) And &HF

        If Negative Then
            value *= -1
        End If

        Return value
    End Function

    Private Function ExtractUnit(UnitBytes() As Byte) As String

        ' Each case is a single bit. A byte with several bits set, or with none, passes to byte 9,
        ' which must equal 1 or 2 exactly.
        Select Case UnitBytes(0) 'unit byte high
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
                Select Case UnitBytes(1) 'unit byte low
                    Case &H1
                        Return "H"

                    Case &H2
                        Return "%"

                    Case Else
                        ' When the frame has no unit bit, the unit of App.LastFrame is reused; any
                        ' exception while reading it yields a single space.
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
