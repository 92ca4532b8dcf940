' Decodes 17-byte packets from an environment meter that carry two signed temperature readings and
' a humidity byte. PreProcessData aligns Buffer on a 0xFF 0xFF header and cuts out one PacketSize
' block. ApplyData expects such a block in RawData, checks header, trailer and flag byte, and
' fills Primary, Secondary and Tertiary. Both temperatures share one unit chosen by a flag bit,
' and no unit conversion is done.
Namespace Devices
    Public NotInheritable Class TelviZa_4960
        Inherits Device

        Private Buffer As List(Of Byte)

        Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
            Me.Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 4960"
            Me.Chipset = "(not set)"
            Me.Connection = TelviZa.Devices.ConnectionType.Serial
            Me.Type = DeviceType.Environment
            Me.ComSettings = "9600,8,N,1"
            Me.PacketSize = 17
            Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4960"), "CP210xVCPInstaller.exe")
        End Sub

        Public Overrides Sub ApplyData()
            Try
                ' Frame rules: the header is 0xFF 0xFF, the trailer is 0xAA, and only the two low
                ' bits of byte 15 may be set; any other flag rejects the packet.
                If Me.RawData.Length <> Me.PacketSize Then Throw New RankException("RawData packet length must be " & CStr(Me.PacketSize) & " bytes!")
                If Me.RawData(0) <> CByte(&HFF) Then Throw New UnknownDataException("Byte 0 must be 0xFF!", Me.RawData)
                If Me.RawData(1) <> CByte(&HFF) Then Throw New UnknownDataException("Byte 1 must be 0xFF!", Me.RawData)

                If (Me.RawData(15) And &HFC) <> 0 Then Throw New UnknownDataException("Unknown mark byte!", Me.RawData)
                If Me.RawData(16) <> CByte(&HAA) Then Throw New UnknownDataException("Byte 16 must be 0xAA!", Me.RawData)

                Dim RH As Byte = Me.RawData(2)

                Dim PrimaryWord As Int16
                Dim SecondaryWord As Int16
                ' The temperature words are big-endian signed 16-bit values at bytes 3–4 and 5–6.
                ' On little-endian hosts their bytes are swapped into a small array before
                ' BitConverter reads them. Example: 0x00 0xFA gives 250, shown as 25.0, and 0xFF
                ' 0x38 gives -200, shown as -20.0.
                If BitConverter.IsLittleEndian Then
                    Dim WordData() As Byte = {Me.RawData(4), Me.RawData(3)}
                    PrimaryWord = BitConverter.ToInt16(WordData, 0)
                    WordData(0) = Me.RawData(6)
                    WordData(1) = Me.RawData(5)
                    SecondaryWord = BitConverter.ToInt16(WordData, 0)
                Else
                    PrimaryWord = BitConverter.ToInt16(Me.RawData, 3)
                    SecondaryWord = BitConverter.ToInt16(Me.RawData, 5)
                End If

                If (Me.RawData(15) And CByte(&H1)) = 0 Then
                    Me.Primary.Unit = Unit.Celsius
                    Me.Secondary.Unit = Unit.Celsius
                Else
                    Me.Primary.Unit = Unit.Fahrenheit
                    Me.Secondary.Unit = Unit.Fahrenheit
                End If
                Me.Tertiary.Unit = "E"

                'primary
                Me.Primary.RawValue = PrimaryWord
                Me.Primary.Range = String.Empty
                Me.Primary.DecimalPos = 3
                Me.Primary.Value = PrimaryWord / 10
                Me.Primary.UnitValue = Me.Primary.Value

                'secondary
                Me.Secondary.Range = String.Empty
                ' Bit 0x02 of byte 15 marks the second reading as unavailable, stored as count
                ' 0xFFFF and infinity. The first reading has no such flag.
                If (Me.RawData(15) And CByte(&H2)) <> 0 Then
                    Me.Secondary.RawValue = &HFFFF
                    Me.Secondary.Value = Double.PositiveInfinity
                    Me.Secondary.UnitValue = Double.PositiveInfinity
                Else
                    Me.Secondary.RawValue = SecondaryWord
                    Me.Secondary.Value = SecondaryWord / 10
                    Me.Secondary.UnitValue = Me.Secondary.Value
                End If

                'humidity
                Me.Tertiary.Range = String.Empty
                Me.Tertiary.RawValue = RH
                Me.Tertiary.DecimalPos = 1
                ' The humidity byte is used as it is and divided by 100, so 45 becomes 0.45.
                Me.Tertiary.Value = RH / 100
                Me.Tertiary.UnitValue = Me.Tertiary.Value

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' At least two bytes are needed to test the header. Leading bytes are dropped one by one
        ''' until 0xFF 0xFF sits at the front, which may leave a single byte. A packet is returned
        ''' and removed only once PacketSize bytes from the header are buffered, and only one per
        ''' call.
        ''' </summary>
        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            Me.Buffer.AddRange(Data)
            If Me.Buffer.Count >= 2 Then
                While Me.Buffer.Count > 1
                    If Me.Buffer(0) = CByte(&HFF) AndAlso Me.Buffer(1) = CByte(&HFF) Then Exit While
                    'remove wrong data
                    Me.Buffer.RemoveAt(0)
                End While
                If Me.Buffer.Count >= Me.PacketSize Then
                    Dim RetData(Me.PacketSize - 1) As Byte
                    Me.Buffer.CopyTo(0, RetData, 0, Me.PacketSize)
                    Me.Buffer.RemoveRange(0, Me.PacketSize)
                    Return RetData
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
