' Decodes 11-byte frames from a handheld multimeter whose data arrives either as serial bytes or
' as USB HID reports. PreProcessData rebuilds a byte stream in Buffer, cuts frames at 0x0A and
' returns only every second complete frame, using DoubledFrame as state kept between calls.
' CreateInitData supplies the HID start-up report, which carries the baud rate taken from
' ComSettings. ApplyData checks the frame layout in RawData and builds a four-digit reading. Byte
' 5 chooses the quantity and byte 0 the range, and the overload and sign flags from byte 6 are
' applied before prefix scaling. Malformed frames raise UnknownDataException.
Namespace Devices
Public NotInheritable Class TelviZa_3315
    Inherits Device

    Public Sub New(Data() As Byte)
        MyBase.New(Data)
    End Sub

    Public Overrides Sub ApplyInfo()
        Model = "TelviZa 3315"
        Chipset = "ES51972"
        Type = DeviceType.HandDMM
        ' Both connection kinds are combined with Or; PreProcessData and CreateInitData choose
        ' their path by testing the type of App.Connection.
        Me.Connection = ConnectionType.UsbHid Or ConnectionType.Serial
        PacketSize = 11
        ' CreateInitData parses the first comma-separated field of this string as the baud rate.
        ComSettings = "2400,7,O,1"
        VendorID = &H1A86&
        ProductID = &HE008&
        Driver = Nothing
    End Sub

    Public Overrides Sub ApplyData()
        Try
            ' Bytes 9 and 10 must be 0x0D 0x0A, and bytes 0 to 8 must have 0x3 as their high
            ' nibble, so only the low nibbles carry data in the decoding below.
            If RawData(9) <> &HD Then Throw New UnknownDataException("Byte 9 must be 0x0D!", RawData)
            If RawData(10) <> &HA Then Throw New UnknownDataException("Byte 10 must be 0x0A!", RawData)

            ' An ArgumentOutOfRangeException here is rewrapped with a tag naming the spot. Any
            ' other exception, such as the UnknownDataException above, is rethrown unchanged, and
            ' Throw keeps its stack trace.
            Try
                For i = 0 To 8
                    If (RawData(i) And &HF0) <> &H30 Then Throw New UnknownDataException("Byte " & i & " upper nibble must be 0x30!", RawData)
                Next
            Catch ex As ArgumentOutOfRangeException
                Throw New ArgumentOutOfRangeException("P3315_Exception[-1]." & ex.ToString)
            Catch ex As Exception
                Throw
            End Try

            ' The low nibbles of bytes 1 to 4 form a four-digit reading; for example, 1, 2, 3, 4
            ' give 1234. A reading of exactly 4000 becomes the overload marker 65535 before the
            ' function switch, so the value computed there is later replaced by an infinity.
            Primary.RawValue = (RawData(1) And &HF) * 1000US
            Primary.RawValue += (RawData(2) And &HF) * 100US
            Primary.RawValue += (RawData(3) And &HF) * 10US
            Primary.RawValue += (RawData(4) And &HF)
            If Primary.RawValue = 4000 Then Primary.RawValue = 65535

            ' Both flags start False on every frame, and only the diode and continuity functions
            ' set one of them.
            Beep = False
            Diode = False

            ' The low nibble of byte 5 selects the quantity, and the low nibble of byte 0 selects
            ' its range. In every branch DecimalPos equals 4 minus the power of ten that RawValue
            ' is divided by: dividing by 1000 gives 1, and no division gives 4. An unlisted
            ' function or range throws UnknownDataException.
            Select Case (RawData(5) And &HF)
                Case 1
                    Primary.Unit = "V"
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 1000
                    Primary.DecimalPos = 1
                    Diode = True

                Case 2
                    ' Bit 3 of byte 6 switches this function between RPM and Hz, and switches
                    ' function 4 between °C and °F.
                    If (RawData(6) And &H8) = &H8 Then
                        Primary.Unit = "RPM"
                        Select Case (RawData(0) And &HF)
                            Case 0
                                Primary.Range = ""
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case 1
                                Primary.Range = ""
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case 2
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case 3
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case 4
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case 5
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue
                                Primary.DecimalPos = 4
                            Case Else
                                Throw New UnknownDataException("Unknown range!", RawData)
                        End Select

                    Else

                        Primary.Unit = "Hz"
                        Select Case (RawData(0) And &HF)
                            Case 0
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case 1
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case 2
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3

                            Case 3
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case 4
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case 5
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case Else
                                Throw New UnknownDataException("Unknown range!", RawData)
                        End Select

                    End If

                Case 3
                    Primary.Unit = "Ω"

                    ' Example: reading 1234 gives 123.4 Ω in range 0 and 1.234 kΩ in range 1.
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.Range = ""
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 1
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case 2
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case 3
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 4
                            Primary.Range = "M"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case 5
                            Primary.Range = "M"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select


                Case 4
                    If (RawData(6) And &H8) = &H8 Then
                        Primary.Unit = "°C"
                    Else
                        Primary.Unit = "°F"
                    End If
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue
                    Primary.DecimalPos = 4

                Case 5
                    Primary.Unit = "Ω"
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 10
                    Primary.DecimalPos = 3
                    Beep = True

                Case 6
                    Primary.Unit = "F"
                    ' Example: reading 1234 in range 4 gives 12.34 µF.
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1

                        Case 1
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case 2
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 3
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1

                        Case 4
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case 5
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 6
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1

                        Case 7
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select

                Case 9
                    Primary.Unit = "A"
                    Primary.Range = "m"

                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case 1
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select

                Case 11
                    Primary.Unit = "V"
                    Primary.Range = ""

                    ' Range 0 is the only one with a prefix: 1234 reads as 123.4 mV there and as
                    ' 1.234 V in range 1.
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 1
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1

                        Case 2
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2

                        Case 3
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3

                        Case 4
                            Primary.Value = Primary.RawValue
                            Primary.DecimalPos = 4

                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select

                Case 13
                    Primary.Unit = "A"
                    Primary.Range = "µ"

                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case 1
                            Primary.Value = Primary.RawValue
                            Primary.DecimalPos = 4
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select

                Case 15
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 100
                    Primary.DecimalPos = 2

                Case Else
                    Throw New UnknownDataException("Unknown unit!", RawData)
            End Select

            ' Bit 0 of byte 6 is a second source of overload. It sets the same marker after Value
            ' was computed, so the checks below still turn it into an infinity.
            If (RawData(6) And &H1) = &H1 Then
                Primary.RawValue = 65535
            End If

            ' Bit 2 of byte 6 is the minus sign. An overloaded reading becomes negative or
            ' positive infinity, and any other reading keeps the magnitude computed above and is
            ' negated only here.
            If (RawData(6) And &H4) = &H4 Then
                If Primary.RawValue = 65535 Then
                    Primary.Value = Double.NegativeInfinity
                Else
                    Primary.Value *= -1
                End If
            Else
                If Primary.RawValue = 65535 Then
                    Primary.Value = Double.PositiveInfinity
                End If
            End If

            ' Example: 12.34 with the prefix µ gives a UnitValue of 0.00001234. Infinities pass
            ' through every case unchanged.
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

            ' The remaining flags come from single bits of bytes 6, 7 and 8, and TRMS is always
            ' set False for this model.
            Batt = (RawData(6) And &H2) <> 0
            Min = (RawData(7) And &H4) <> 0
            Max = (RawData(7) And &H8) <> 0

            Auto = (RawData(8) And &H2) <> 0
            AC = (RawData(8) And &H4) <> 0
            DC = (RawData(8) And &H8) <> 0

            TRMS = False

            ' Integer division of the reading by 100 gives the bar length, signed by Value: 1234
            ' gives 12, and an overload (65535) gives 655, or -655 when Value is negative
            ' infinity.
            If Primary.Value < 0 Then
                Bargraph = (Primary.RawValue \ 100) * -1
            Else
                Bargraph = Primary.RawValue \ 100
            End If

            ' AndAlso binds tighter than OrElse, so the bar shows for volts outside diode mode,
            ' for ohms including continuity, and for amps.
            BargraphVisible = Primary.Unit = "V" AndAlso Diode = False OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"

        Catch ex As ArgumentOutOfRangeException
            ' This is the same rewrapping as in the inner check: an ArgumentOutOfRangeException
            ' gets a tag, and every other exception is rethrown.
            Throw New ArgumentOutOfRangeException("P3315_Exception[0]." & ex.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Holds bytes between calls until a 0x0A closes a frame; 16 is only the initial capacity.
    ''' </summary>
    Private Buffer As New Generic.List(Of Byte)(16)
    ''' <summary>
    ''' Flips on each complete frame and persists between calls. It starts False, so the first frame
    ''' flips it to True and is dropped, and the second flips it back and is returned: frames A, B,
    ''' C, D yield B and D.
    ''' </summary>
    Private DoubledFrame As Boolean
    Public Overrides Function PreProcessData(Data() As Byte) As Byte()
        'DoubledFrame is a workaround for usb data
        'At USB 0xF0 and 0xF1

        If TypeOf App.Connection Is Connection.UsbHid Then
            Try
                ' In USB mode each report carries at most one data byte. Type 0xF0 adds nothing
                ' but still runs the scan, 0xF1 adds Data(2) with bit 7 cleared, and any other
                ' type returns Nothing without scanning.
                Select Case Data(1)
                    Case &HF0
                        'Nothing

                    Case &HF1
                        Buffer.Add(Data(2) And &H7F)

                    Case Else
                        Return Nothing
                End Select

            Catch ex As ArgumentOutOfRangeException
                Throw New ArgumentOutOfRangeException("P3315_Exception[0xF1]." & ex.ToString)
            End Try
        Else
            ' Serial chunks are appended whole.
            Buffer.AddRange(Data)
        End If

        'Buffer 0-10

        Try
            'Search packet in buffer
            For i = 0 To Buffer.Count - 1
                ' The bound was fixed when the loop began; a frame removed below shortens the
                ' buffer, and the scan stops at its new end.
                If i >= Buffer.Count Then Exit For
                ' Only 0x0A is searched for, and ApplyData checks the 0x0D later. Example: with
                ' PacketSize 11, a 0x0A at index 12 takes bytes 2 to 12 and drops bytes 0 and 1.
                If Buffer(i) = &HA Then


                    ' Fewer than 11 bytes up to the 0x0A cannot form a frame, so they are dropped
                    ' and the call ends.
                    If i + 1 < PacketSize Then
                        'Packet to short
                        Try

                            Buffer.RemoveRange(0, i + 1)
                        Catch ex As ArgumentOutOfRangeException
                            Throw New ArgumentOutOfRangeException("[0]" & ex.ToString)
                        End Try
                        Return Nothing
                    Else
                        'Doubled frame check
                        'Toggle state of DoubledFrame
                        DoubledFrame = Not DoubledFrame

                        'Just let every second frame pass
                        If DoubledFrame = False Then

                            'Extract and cache packet
                            Dim Result(PacketSize - 1) As Byte
                            Try

                                ' The toggle above runs for serial input too, so on every
                                ' connection only every second complete frame is returned and the
                                ' frame before it is dropped. The frame is the PacketSize bytes
                                ' that end at the 0x0A; stray bytes before them go with it.
                                Buffer.CopyTo(i + 1 - PacketSize, Result, 0, Result.Length)
                            Catch ex As ArgumentOutOfRangeException
                                Throw New ArgumentOutOfRangeException("[1]" & ex.ToString)
                            End Try
                            'Delete frame from buffer
                            Try

                                Buffer.RemoveRange(0, i + 1)
                            Catch ex As ArgumentOutOfRangeException
                                Throw New ArgumentOutOfRangeException("[2]" & ex.ToString)
                            End Try
                            Return Result
                        Else
                            'Delete the doubled frame from buffer
                            Try

                                ' This removes the i + 1 bytes that end at the 0x0A, and the
                                ' scan starts again at the front of what is left.
                                Buffer.RemoveRange(0, i + 1)
                                ' Next adds 1, so the scan resumes at index 0 of the shortened
                                ' buffer.
                                i = -1
                            Catch ex As ArgumentOutOfRangeException
                                Throw New ArgumentOutOfRangeException("[3]" & ex.ToString)
                            End Try
                        End If
                    End If
                End If
            Next

            'Nothing found
            Return Nothing

        Catch ex As ArgumentOutOfRangeException
            ' Errors from the scan are tagged with the current DoubledFrame state, which decides
            ' whether the next complete frame is dropped or returned.
            Throw New ArgumentOutOfRangeException("(DoubledFrame = " & DoubledFrame & ") P3315_Exception[1]" & ex.ToString)
        End Try
    End Function

    Public Overrides Function CreateInitData() As Byte()
        ' Only USB HID gets a start-up report; on serial the method returns Nothing.
        If TypeOf App.Connection Is Connection.UsbHid Then
            ' The baud rate comes from the first field of the selected device's ComSettings and is
            ' parsed with App.ICul.
            Dim BaudRate As Integer =
                Integer.Parse(App.SelectedDevice.ComSettings.Split(","c)(0), App.ICul)
            Dim InitData(5) As Byte

            InitData(0) = 0
            ' The rate is written little-endian into bytes 1 to 4: 2400 is 0x960, which gives
            ' 0x60, 0x09, 0x00, 0x00.
            InitData(1) = CByte(BaudRate And &HFF)
            InitData(2) = CByte((BaudRate >> 8) And &HFF)
            InitData(3) = CByte((BaudRate >> 16) And &HFF)
            ' No mask is needed for a non-negative rate, because its top byte is at most 0x7F.
            InitData(4) = CByte((BaudRate >> 24))
            InitData(5) = &H3

            Return InitData
        Else
            Return Nothing
        End If
    End Function
End Class
End Namespace
