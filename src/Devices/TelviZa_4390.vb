' Decodes 10-byte packets from a handheld meter that sends its display segments and indicators as
' bit fields. PreProcessData synchronizes on a 0xA5 0xA5 header and hands out one packet at a time
' from Buffer; ApplyData expects such a packet in RawData. Four digits are rebuilt from segment
' bits split across neighbouring bytes and mapped to values by Read7Segment. The decimal point,
' sign, unit, prefix and flags are then read from single bits. Units and prefixes are set by a
' chain of independent Ifs, so when several bits are set the last matching If wins.
Namespace Devices
    Public NotInheritable Class TelviZa_4390
        Inherits Device

        Private Buffer As List(Of Byte)

        Sub New(ByVal Data As Byte())
            MyBase.New(Data)
            Me.Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 4390"
            Me.Chipset = "(not set)"
            Me.Type = TelviZa.Devices.DeviceType.HandDMM
            Me.Connection = TelviZa.Devices.ConnectionType.Serial
            Me.PacketSize = 10
            Me.ComSettings = "4800,8,N,1"
            If IntPtr.Size = 8 Then
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4390"), "CP210xVCPInstaller_x64.exe")
            Else
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4390"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        Public Overrides Sub ApplyData()
            Try
                ' Length is checked first because every index below assumes exactly PacketSize
                ' bytes. A wrong length raises RankException, and bad content raises
                ' UnknownDataException.
                If Me.RawData.Length <> Me.PacketSize Then Throw New RankException("RawData packet length must be " & CStr(Me.PacketSize) & " bytes!")
                If Me.RawData(0) <> CByte(&HA5) Then Throw New UnknownDataException("Byte 0 must be 0xA5!", Me.RawData)
                If Me.RawData(1) <> CByte(&HA5) Then Throw New UnknownDataException("Byte 1 must be 0xA5!", Me.RawData)

                ' A first digit with no segment bits at all is taken as overload: the count
                ' becomes 0xFFFF and the value positive infinity. The other digits and the decimal
                ' point bits are not read in that case.
                If ((Me.RawData(2) And &H70) Or (Me.RawData(3) And &HF)) = 0 Then
                    'rawvalue infinity
                    Me.Primary.RawValue = &HFFFF
                    Me.Primary.Value = Double.PositiveInfinity
                Else
                    ' Each digit's segment code takes bits 0x70 from one byte and the low nibble
                    ' from the next, so digit k spans bytes 2+k and 3+k. Example: digits 1, 2, 3,
                    ' 4 give 1000 + 200 + 30 + 4 = 1234.
                    Me.Primary.RawValue = CUShort(Me.Read7Segment((Me.RawData(2) And &H70) Or (Me.RawData(3) And &HF)) * 1000)
                    Me.Primary.RawValue += CUShort(Me.Read7Segment((Me.RawData(3) And &H70) Or (Me.RawData(4) And &HF)) * 100)
                    Me.Primary.RawValue += CUShort(Me.Read7Segment((Me.RawData(4) And &H70) Or (Me.RawData(5) And &HF)) * 10)
                    Me.Primary.RawValue += CUShort(Me.Read7Segment((Me.RawData(5) And &H70) Or (Me.RawData(6) And &HF)))

                    ' The high bit of byte 3, 4 or 5 places the decimal point after the first,
                    ' second or third digit, and the first set bit wins. Example: 1234 with byte
                    ' 4's bit set gives 12.34 and DecimalPos 2.
                    If Me.RawData(3) > &H7F Then 'x.xxx
                        Me.Primary.Value = Me.Primary.RawValue / 1000
                        Me.Primary.DecimalPos = 1
                    ElseIf Me.RawData(4) > &H7F Then 'xx.xx
                        Me.Primary.Value = Me.Primary.RawValue / 100
                        Me.Primary.DecimalPos = 2
                    ElseIf Me.RawData(5) > &H7F Then 'xxx.x
                        Me.Primary.Value = Me.Primary.RawValue / 10
                        Me.Primary.DecimalPos = 3
                    Else
                        Me.Primary.Value = Me.Primary.RawValue
                        Me.Primary.DecimalPos = 0
                    End If

                    ' The high bit of byte 2 is the minus sign. It is applied only to finite
                    ' readings, so an overload stays positive.
                    If Me.RawData(2) > &H7F Then Me.Primary.Value *= -1
                End If

                Me.AC = (Me.RawData(2) And CByte(&H8)) <> 0
                Me.DC = (Me.RawData(2) And CByte(&H4)) <> 0
                Me.Auto = (Me.RawData(2) And CByte(&H2)) <> 0

                ' Properties are written only for set bits; a clear bit leaves the property
                ' unassigned here. The unit checks on byte 8 come last, so they override units set
                ' from bytes 6 and 7.
                If (Me.RawData(6) And CByte(&H80)) <> 0 Then Me.Primary.Unit = "F"
                If (Me.RawData(6) And CByte(&H40)) <> 0 Then Me.Primary.Unit = Unit.Ohm
                Me.REL = (Me.RawData(6) And CByte(&H20)) <> 0

                Me.Hold = (Me.RawData(6) And CByte(&H10)) <> 0

                If (Me.RawData(7) And CByte(&H80)) <> 0 Then Me.Primary.Range = "m"
                If (Me.RawData(7) And CByte(&H40)) <> 0 Then Me.Primary.Unit = "%"
                If (Me.RawData(7) And CByte(&H20)) <> 0 Then Me.Primary.Range = "M"
                Me.Beep = (Me.RawData(7) And CByte(&H10)) <> 0
                If (Me.RawData(7) And CByte(&H8)) <> 0 Then Me.Primary.Range = "µ"
                If (Me.RawData(7) And CByte(&H4)) <> 0 Then Me.Primary.Range = "n"
                If (Me.RawData(7) And CByte(&H2)) <> 0 Then Me.Primary.Range = "k"
                Me.Diode = (Me.RawData(7) And CByte(&H1)) <> 0


                If (Me.RawData(8) And CByte(&H80)) <> 0 Then Me.Primary.Unit = Unit.Fahrenheit
                If (Me.RawData(8) And CByte(&H40)) <> 0 Then Me.Primary.Unit = Unit.Celsius

                If (Me.RawData(8) And CByte(&H8)) <> 0 Then Me.Primary.Unit = "A"
                If (Me.RawData(8) And CByte(&H4)) <> 0 Then Me.Primary.Unit = "V"
                If (Me.RawData(8) And CByte(&H2)) <> 0 Then Me.Primary.Unit = "Hz"
                Me.Batt = (Me.RawData(8) And CByte(&H1)) <> 0

                Me.Min = (Me.RawData(9) And CByte(&H4)) <> 0
                Me.Max = (Me.RawData(9) And CByte(&H2)) <> 0

                Me.TRMS = Me.AC

                'Unit Value
                Select Case Me.Primary.Range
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
                    '-9999
                    Me.Bargraph = CInt(Me.Primary.RawValue \ 100) * -1
                Else
                    '9999
                    Me.Bargraph = CInt(Me.Primary.RawValue \ 100)
                End If
                ' Bargraph is the count divided by 100 and given the value's sign, so 1234 gives
                ' 12 and an overload gives 655. It is shown only for volts outside diode mode,
                ' resistance and current.
                Me.BargraphVisible = (Me.Primary.Unit = "V" AndAlso Not Me.Diode) OrElse
                    Me.Primary.Unit = Unit.Ohm OrElse Me.Primary.Unit = "A"
#If DEBUG Then
                ' In debug builds, execution stops in the debugger if Unit is still Nothing after
                ' all bits are read.
                If Me.Primary.Unit Is Nothing Then System.Diagnostics.Debugger.Break()
#End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Empties Buffer completely by removing the front element once for each element it held at
        ''' entry. PreProcessData calls it after a broken header, so everything buffered behind that
        ''' header is lost.
        ''' </summary>
        Public Sub DeleteWrongDataInBuffer()
            If Me.Buffer.Count > 0 Then
                For i As Integer = 0 To Me.Buffer.Count - 1
                    Me.Buffer.RemoveAt(0)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Appends the chunk and resynchronizes. Bytes before a 0xA5 are dropped one at a time. A
        ''' lone trailing 0xA5, or a full header with fewer than PacketSize bytes behind it, waits
        ''' for more data. A 0xA5 followed by any other byte discards the whole buffer. At most one
        ''' packet is returned and removed per call.
        ''' </summary>
        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            Me.Buffer.AddRange(Data)
            While Me.Buffer.Count > 0
                'Check if Byte==165 (A5 -> So we Found the beginning) use While, because the buffer could be empty (when the first is the end of one Byte and the other Byte1 is equal to165)
                If Me.Buffer(0) = CByte(&HA5) Then
                    'Check if the second Byte is 165 and Buffer.Count >= Packet size
                    If Me.Buffer.Count <= 1 Then Exit While
                    If Me.Buffer(1) = &HA5 Then
                        If Me.Buffer.Count < PacketSize Then
                            'wait for next data from serial port
                            Exit While
                        Else
                            Dim Packet(Me.PacketSize - 1) As Byte
                            Me.Buffer.CopyTo(0, Packet, 0, PacketSize)
                            Me.Buffer.RemoveRange(0, PacketSize)
                            Return Packet
                            'complete raw data
                        End If
                    Else
                        Me.Buffer.RemoveRange(0, 2)
                        Me.DeleteWrongDataInBuffer()
                    End If
                Else
                    Me.Buffer.RemoveAt(0)
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps a segment code to its digit. Only the ten listed codes are accepted; anything else
        ''' throws with the current RawData attached and aborts the packet.
        ''' </summary>
        Private Function Read7Segment(ByVal Segments As Byte) As Byte
            Select Case Segments
                Case CByte(&H7D) : Return 0
                Case CByte(&H5) : Return 1
                Case CByte(&H5B) : Return 2
                Case CByte(&H1F) : Return 3
                Case CByte(&H27) : Return 4
                Case CByte(&H3E) : Return 5
                Case CByte(&H7E) : Return 6
                Case CByte(&H15) : Return 7
                Case CByte(&H7F) : Return 8
                Case CByte(&H3F) : Return 9
                Case Else : Throw New UnknownDataException("Unknown / Invalid 7 segment value: " & CStr(Segments), Me.RawData)
            End Select
        End Function
    End Class
End Namespace
