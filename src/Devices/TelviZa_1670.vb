' Turns BLE notification bytes from a clamp meter into decoded readings. Incoming chunks collect
' in a shared byte list. PreProcessData appends each chunk and cuts out at most one framed
' payload, which ApplyData then reads as RawData. ApplyData decodes the mode bytes first, then the
' flags, then the five-digit primary and secondary displays. The digit bytes are seven-segment
' patterns, and their spare bits carry flags. The main mode and sub mode choose the unit and
' whether the secondary reading is filled, and the unit prefix scales each shown value into
' UnitValue.
Namespace Devices
    Public NotInheritable Class TelviZa_1670
        Inherits Device

        Private Enum Command As Byte
            Initializer = &HD5
        End Enum

        Private Enum MainMode As Byte
            Curent_A_1000 = &HBF
            Current_A_50 = &HDF
            Current_uA = &HEF
            Voltage_mV = &HFE
            Voltage_V = &H7F
            Frequency_Hz = &HFB
            Multi_RCD = &HFD
            Temperature_FC = &HF7
            Unknown = &HFF
        End Enum

        Private Enum SubMode As Byte
            Resistance = &H0
            Diodetest = &H1
            Beep = &H2
            Capacity = &H3
            Unknown = &HFF
        End Enum

        Private HEAD_LENGTH As Integer = 3
        Private MIN_MESSAGE_LENGTH As Integer = 17 'Observed: 17,18
        Private TAIL_LENGTH As Integer = 1
        ''' <summary>
        ''' The frame is three head bytes, a length byte, the payload and one tail byte. The minimum
        ''' here works out to 3 + 17 + 1 = 21 bytes, and that total gates the scan in
        ''' ChopBufferIntoMessage.
        ''' </summary>
        Private MIN_OVERALL_LENGTH As Integer = HEAD_LENGTH + MIN_MESSAGE_LENGTH + TAIL_LENGTH
        Private EXTRA_EVALUABLE_DATA As Integer = 2 * MIN_OVERALL_LENGTH
        ''' <summary>
        ''' Keeps received bytes across PreProcessData calls, so a frame split over several chunks
        ''' is completed on a later call. Bytes ahead of a frame start are dropped from it as the
        ''' scan passes them.
        ''' </summary>
        Private Buffer As List(Of Byte) = New List(Of Byte)

        ''' <summary>
        ''' Both are set on each ApplyData from payload bytes 16 and 17, and both are copied as text
        ''' into AdditionalData.
        ''' </summary>
        Private mMode As MainMode
        Private sMode As SubMode

        Public Sub New(Data As Byte())
            MyBase.New(Data)
        End Sub

        ''' <summary>
        ''' Fills fixed descriptive fields only. Nothing in this class reads ComSettings or
        ''' PacketSize back.
        ''' </summary>
        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 1670"
            Me.Chipset = "DT3833, TI CC2540"
            Me.Type = DeviceType.Clamp
            Me.Connection = ConnectionType.BLE
            Me.PacketSize = 0
            Me.ComSettings = "19230,8,N,1"
            Me.HasExtraFunction = False
        End Sub

        ''' <summary>
        ''' Returns one complete payload or Nothing. Nothing means either that too few bytes are
        ''' buffered yet or that no frame start was found among the bytes scanned.
        ''' </summary>
        Public Overrides Function PreProcessData(Data As Byte()) As Byte()
            Buffer.AddRange(Data)
            Return ChopBufferIntoMessage()
        End Function

        Public Overrides Sub ApplyData()

            ' A payload shorter than 17 bytes leaves every reading untouched. A 17-byte payload
            ' has no index 17, so the catch in ExtractSubMode returns SubMode.Unknown, which
            ' throws below only when the main mode is Multi_RCD.
            If RawData.Length >= MIN_MESSAGE_LENGTH Then

                Primary.IsSet = True
                ' Secondary starts as set only when exactly one of Tertiary and Quaternary is set.
                ' The mode branches below switch it on through SetSecondary.
                Secondary.IsSet = If(Tertiary.IsSet = Quaternary.IsSet, False, True)

                mMode = ExtractMainMode(RawData)
                sMode = ExtractSubMode(RawData)

                AdditionalData = New Dictionary(Of String, String)
                AdditionalData.Add("mMode", mMode.ToString)
                AdditionalData.Add("sMode", sMode.ToString)

                ' Byte 6 packs several flags read here and below: bit 0 is auto range, bits 1 to 3
                ' the primary temperature label, bits 4 and 5 AC or DC, and bit 6 the primary
                ' minus sign.
                Auto = ExtractIsAuto(RawData)
                ' ExtractACDC returns a blank when both or neither of its bits are set, so AC and
                ' DC can both be False but never both True.
                AC = (ExtractACDC(RawData) = "AC")
                DC = (ExtractACDC(RawData) = "DC")
                TRMS = ExtractIsTrueRMS(RawData)
                Batt = ExtractBatteryAlmostEmpty(RawData)
                ' Diode and Beep are cleared for every payload and set again only in the matching
                ' Multi_RCD sub mode below.
                Diode = False
                Beep = False
                ' Zero, Peak, Hold and the primary MIN/MAX marks all sit in bit 0 of digit bytes 7
                ' to 11. GetPrimaryDigitValue masks that bit off before matching a digit.
                Zero = ExtractIsZero(RawData)
                Hold = ExtractIsHold(RawData)


                ' Must run before the mode switch, because the current and voltage branches read
                ' PMax to decide whether to fill the secondary reading. This call only ever sets
                ' PMax or PMin to True.
                DetermineMinMaxPeak(RawData)

                'Primary Value
                Dim secondaryMinMax As String = ExtractSecondaryMinMax(RawData)
                Dim primaryMinMax As String = ExtractPrimaryMinMax(RawData)
                Dim secondaryTemp As String = ExtractSecondaryTemp(RawData)
                Dim primaryTemp As String = ExtractPrimaryTemp(RawData)

                ' Worked example: digit bytes decoding to 0, 1, 2, 3, 4 give RawValue 1234. A low
                ' nibble of 4 in byte 5 gives DecimalPos 3, so Value is 1234 / 10^2 = 12.34,
                ' negated if byte 6 bit 6 is set. With prefix "m", UnitValue becomes 0.01234.
                Primary.RawValue = ExtractRawPrimaryValue(RawData)
                Primary.DecimalPos = ExtractPrimaryDecimalPosition(RawData)
                ' An overload pattern makes RawValue Integer.MaxValue, which
                ' AdjustDecimalPointValue maps to positive infinity before the sign is applied. A
                ' negative overload therefore ends as negative infinity.
                Primary.Value = AdjustDecimalPointValue(Primary.RawValue, Primary.DecimalPos) * ExtractPrimaryIsNegative(RawData)
                Primary.Range = ExtractPrimaryUnitPrefix(RawData, mMode, sMode)
                Primary.UnitValue = AdjustForRange(Primary.Value, Primary.Range)

                Select Case mMode
                    Case MainMode.Curent_A_1000, MainMode.Current_A_50, MainMode.Current_uA
                        Primary.Unit = "A"
                        ' Secondary.Range has to be assigned before SetSecondary, because
                        ' SetSecondary scales the secondary value with AdjustForRange using that
                        ' range. Here the secondary reading reuses the primary prefix.
                        If PMax Or Not String.IsNullOrEmpty(secondaryMinMax) Then
                            Secondary.Range = Primary.Range
                            SetSecondary()
                            Secondary.Unit = "A"
                        End If

                    Case MainMode.Voltage_V, MainMode.Voltage_mV
                        Primary.Unit = "V"
                        If PMax Or Not String.IsNullOrEmpty(secondaryMinMax) Then
                            Secondary.Range = Primary.Range
                            SetSecondary()
                            Secondary.Unit = "V"
                        End If

                    Case MainMode.Temperature_FC

                        ' Celsius only when byte 15 has bit 5 set and bit 1 clear; any other
                        ' combination, both bits included, shows Fahrenheit. In this mode the
                        ' secondary reading is always filled and shares the primary unit.
                        Primary.Unit = If(ExtractPrimaryIsCelsius(RawData), "°C", "°F")
                        SetSecondary()
                        Secondary.Unit = Primary.Unit

                    Case MainMode.Frequency_Hz
                        Primary.Unit = "Hz"
                        ' A blank range leaves the secondary value unscaled in AdjustForRange, so
                        ' it is shown as a plain percentage.
                        Secondary.Range = " "
                        SetSecondary()
                        Secondary.Unit = "%"

                    Case MainMode.Multi_RCD
                        ' Only Multi_RCD looks at the sub mode. Each of its four known sub modes
                        ' fills the secondary reading only when byte 5 carries a MIN or MAX mark;
                        ' PMax plays no part here.
                        Select Case sMode

                            Case SubMode.Resistance
                                Primary.Unit = "Ω"
                                If Not String.IsNullOrEmpty(secondaryMinMax) Then
                                    Secondary.Range = Primary.Range
                                    SetSecondary()
                                    Secondary.Unit = "Ω"
                                End If

                            Case SubMode.Beep
                                Primary.Unit = "Ω"
                                Beep = True
                                If Not String.IsNullOrEmpty(secondaryMinMax) Then
                                    Secondary.Range = Primary.Range
                                    SetSecondary()
                                    Secondary.Unit = "Ω"
                                End If

                            Case SubMode.Diodetest
                                Primary.Unit = "V"
                                Diode = True
                                If Not String.IsNullOrEmpty(secondaryMinMax) Then
                                    Secondary.Range = Primary.Range
                                    SetSecondary()
                                    Secondary.Unit = "V"
                                End If

                            Case SubMode.Capacity
                                Primary.Unit = "F"
                                If Not String.IsNullOrEmpty(secondaryMinMax) Then
                                    Secondary.Range = Primary.Range
                                    SetSecondary()
                                    Secondary.Unit = "F"
                                End If

                            Case SubMode.Unknown
                                ' SubMode.Unknown comes either from byte 17 holding &HFF or from
                                ' the catch in ExtractSubMode. Any other undefined byte matches no
                                ' case and may leave Primary.Unit unset.
                                Throw New UnknownDataException("Unkown SubMode!", RawData)
                        End Select

                End Select

                ' These four keys are added after the mode switch, so an UnknownDataException
                ' leaves AdditionalData holding only the two mode entries. An empty string means
                ' no mark was found.
                AdditionalData.Add("SecondaryMinMax", secondaryMinMax)
                AdditionalData.Add("PrimaryMinMax", primaryMinMax)
                AdditionalData.Add("SecondaryTemp", secondaryTemp)
                AdditionalData.Add("PrimaryTemp", primaryTemp)

                ' A main mode with no branch, such as Unknown, or an unmatched sub mode, can leave
                ' Primary.Unit as Nothing; in that case a single space is stored.
                If Primary.Unit Is Nothing Then Primary.Unit = " "
            End If

        End Sub

        Sub DeleteWrongDataInBuffer()
            'When going first into DataMode there is too much data being transmitted from the previous state.
            'As A result we delete parts of the buffer, so the real data can come through.
            If Me.Buffer.Count > 0 Then
                For i As Integer = 0 To Me.Buffer.Count
                    Me.Buffer.RemoveAt(i)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Scans for a frame that starts with Command.Initializer and returns the payload of the
        ''' first complete one, removing that frame from the buffer. Bytes ahead of a frame start
        ''' are discarded one at a time. The loop runs only while at least 21 bytes are held, so a
        ''' shorter complete frame waits for more data. Only one payload leaves per call, and
        ''' further frames stay buffered for the next PreProcessData.
        ''' </summary>
        Private Function ChopBufferIntoMessage() As Byte()
            Dim Message As Byte()
            Dim HEAD As Byte = Command.Initializer

            SyncLock Buffer
                While Buffer.Count >= MIN_OVERALL_LENGTH
                    If Buffer(0) = HEAD Then
                        ' The payload length is taken from the byte at index 3, and the payload is
                        ' copied from index 4; the frame ends one tail byte after it.
                        Dim payLoadLength As Byte = Buffer.Item(3)
                        ' Example: a length byte of 18 needs 3 + 1 + 18 + 1 = 23 buffered bytes.
                        ' With fewer, Nothing is returned and the partial frame, head byte
                        ' included, is kept for the next call.
                        If Buffer.Count < HEAD_LENGTH + 1 + payLoadLength + TAIL_LENGTH Then Return Nothing
                        'Payload is shorter than expected
                        ReDim Message(payLoadLength - 1)
                        Try
                            ' Any copy failure surfaces as a plain Exception with a fixed message
                            ' in place of the original one.
                            System.Buffer.BlockCopy(Buffer.ToArray, 4, Message, 0, payLoadLength)
                        Catch e As Exception
                            Throw New Exception("Buffer couldnt be block-copied.")
                        End Try
                        ' For a length of 18, payload indices 4 to 21 were copied, and all 23
                        ' frame bytes, tail included, are removed here.
                        Buffer.RemoveRange(0, HEAD_LENGTH + 1 + payLoadLength + TAIL_LENGTH)
                        Return Message
                    Else
                        Buffer.RemoveAt(0)
                    End If
                End While
            End SyncLock

            Return Nothing
        End Function

#Region "Extraction Functions"

        ''' <summary>
        ''' Bytes 7 to 11 are the five primary digits, most significant first, combined in base 10.
        ''' An overload digit anywhere wins over a minus digit, and either marker replaces the whole
        ''' number with a sentinel that AdjustDecimalPointValue maps to an infinity.
        ''' </summary>
        Private Shared Function ExtractRawPrimaryValue(Message As Byte()) As Integer
            Dim digit1 As Integer = GetPrimaryDigitValue(Message(7))
            Dim digit2 As Integer = GetPrimaryDigitValue(Message(8))
            Dim digit3 As Integer = GetPrimaryDigitValue(Message(9))
            Dim digit4 As Integer = GetPrimaryDigitValue(Message(10))
            Dim digit5 As Integer = GetPrimaryDigitValue(Message(11))

            If digit1 = Integer.MaxValue OrElse
                digit2 = Integer.MaxValue OrElse
                digit3 = Integer.MaxValue OrElse
                digit4 = Integer.MaxValue OrElse
                digit5 = Integer.MaxValue Then
                Return Integer.MaxValue
            End If
            If digit1 = Integer.MinValue OrElse
                digit2 = Integer.MinValue OrElse
                digit3 = Integer.MinValue OrElse
                digit4 = Integer.MinValue OrElse
                digit5 = Integer.MinValue Then
                Return Integer.MinValue
            End If

            Return digit1 * 10000 + digit2 * 1000 + digit3 * 100 + digit4 * 10 + digit5
        End Function

        ''' <summary>
        ''' Only a single set bit in the low nibble of byte 5 counts: 1, 2, 4 and 8 give positions 1
        ''' to 4. Zero or several bits give 0, which AdjustDecimalPointValue turns into a divisor of
        ''' 10^5.
        ''' </summary>
        Private Shared Function ExtractPrimaryDecimalPosition(Message As Byte()) As Integer

            Dim mask As Byte = &HF
            Select Case Message(5) And mask
                Case 1 : Return 1
                Case 2 : Return 2
                Case 4 : Return 3
                Case 8 : Return 4
                Case Else : Return 0
            End Select

        End Function

        Private Shared Function ExtractPrimaryIsNegative(Message As Byte()) As Integer
            Dim mask As Byte = &H40
            If (Message(6) And mask) = mask Then Return -1
            Return 1
        End Function

        ''' <summary>
        ''' The byte and bits read depend on the mode, so both modes must be decoded first. Where
        ''' two or three bits share a field, exactly one must be set; any mix falls to Case Else and
        ''' yields a blank, which means no scaling.
        ''' </summary>
        Private Shared Function ExtractPrimaryUnitPrefix(Message As Byte(), mMode As MainMode, sMode As SubMode) As String
            Select Case mMode
                Case MainMode.Voltage_V,
                    MainMode.Voltage_mV
                    Dim mask As Byte = &H1
                    If (Message(14) And mask) = mask Then Return "m"
                    Return " "
                Case MainMode.Curent_A_1000,
                    MainMode.Current_A_50,
                    MainMode.Current_uA
                    Dim mask1 As Byte = &H80
                    Dim mask2 As Byte = &H40
                    Select Case Message(15) And (mask1 Or mask2)
                        Case mask1 : Return "μ"
                        Case mask2 : Return "m"
                        Case Else : Return " "
                    End Select
                Case MainMode.Frequency_Hz
                    Dim mask1 As Byte = &H20
                    Dim mask2 As Byte = &H10
                    Select Case Message(14) And (mask1 Or mask2)
                        Case mask1 : Return "k"
                        Case mask2 : Return "M"
                        Case Else : Return " "
                    End Select
                Case MainMode.Multi_RCD
                    Select Case sMode
                        Case SubMode.Resistance
                            Dim mask1 As Byte = &H8
                            Dim mask2 As Byte = &H4
                            Select Case Message(14) And (mask1 Or mask2)
                                Case mask1 : Return "k"
                                Case mask2 : Return "M"
                                Case Else : Return " "
                            End Select
                        Case SubMode.Capacity
                            ' Capacitance uses byte 13 bits 0 to 2. Only the values 1, 2 and 4 map
                            ' to a prefix; 3, 5, 6 or 7 give a blank.
                            Dim mask1 As Byte = &H1 'Seems to be wrong
                            Dim mask2 As Byte = &H2
                            Dim mask3 As Byte = &H4
                            Select Case Message(13) And (mask1 Or mask2 Or mask3)
                                Case mask1 : Return "m"
                                Case mask2 : Return "μ"
                                Case mask3 : Return "n"
                                Case Else : Return " "
                            End Select
                        Case Else
                            Return " "
                    End Select
                Case Else
                    Return " "
            End Select
        End Function

        Private Shared Function ExtractPrimaryIsCelsius(Message As Byte()) As Boolean
            Dim mask1 As Byte = &H20
            Dim mask2 As Byte = &H2
            Dim result As Byte = Message(15) And (mask1 Or mask2)
            If result = mask1 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Reads bit 0 of bytes 9 and 11, which are also primary digit bytes. The digit decoder
        ''' masks that bit off, so the marks never change the digit.
        ''' </summary>
        Private Shared Function ExtractPrimaryMinMax(Message As Byte()) As String
            Dim mask As Integer = &H1

            If (Message(9) And mask) = mask And (Message(11) And mask) = mask Then Return "MINMAX" 'intentionally swapped!
            If (Message(9) And mask) = mask Then Return "MAX" 'intentionally swapped!
            If (Message(11) And mask) = mask Then Return "MIN" 'intentionally swapped!
            Return String.Empty
        End Function

        ''' <summary>
        ''' Reads bits 1 to 3 of byte 6. Only &amp;H2, &amp;H8 and all three bits together are
        ''' recognised; &amp;H4 alone or any other mix gives an empty string.
        ''' </summary>
        Private Shared Function ExtractPrimaryTemp(Message As Byte()) As String
            Dim mask1 As Byte = &H2
            Dim mask2 As Byte = &H4
            Dim mask3 As Byte = &H8
            Dim mask4 As Byte = (mask1 Or mask2 Or mask3)
            Dim result As Byte = (mask4) And Message(6)

            If result = mask1 Then Return "T1"
            If result = mask4 Then Return "T1-T2"
            If result = mask3 Then Return "T2"

            Return String.Empty
        End Function

        ''' <summary>
        ''' The secondary display's leading digit is byte 4, decoded with the primary table,
        ''' followed by bytes 0 to 3 decoded with the secondary table. Byte 4 bit 0 holds the
        ''' secondary minus sign, which the primary table ignores. The sentinel rules match the
        ''' primary value.
        ''' </summary>
        Private Shared Function ExtractRawSecondaryValue(Message As Byte()) As Integer
            Dim digit1 As Integer = GetPrimaryDigitValue(Message(4))
            Dim digit2 As Integer = GetSecondaryDigitValue(Message(0))
            Dim digit3 As Integer = GetSecondaryDigitValue(Message(1))
            Dim digit4 As Integer = GetSecondaryDigitValue(Message(2))
            Dim digit5 As Integer = GetSecondaryDigitValue(Message(3))

            If digit1 = Integer.MaxValue Or digit2 = Integer.MaxValue Or digit3 = Integer.MaxValue Or digit4 = Integer.MaxValue Or digit5 = Integer.MaxValue Then Return Integer.MaxValue
            If digit1 = Integer.MinValue Or digit2 = Integer.MinValue Or digit3 = Integer.MinValue Or digit4 = Integer.MinValue Or digit5 = Integer.MinValue Then Return Integer.MinValue

            Return digit1 * 10000 + digit2 * 1000 + digit3 * 100 + digit4 * 10 + digit5
        End Function

        ''' <summary>
        ''' Bit 4 of bytes 0 to 3 marks the secondary decimal point, and the secondary digit table
        ''' masks that bit off. The first byte found with it set decides the position.
        ''' </summary>
        Private Shared Function ExtractSecondaryDecimalPosition(Message As Byte()) As Integer
            Dim mask As Byte = &H10

            If (Message(0) And mask) = mask Then Return 1
            If (Message(1) And mask) = mask Then Return 2
            If (Message(2) And mask) = mask Then Return 3
            If (Message(3) And mask) = mask Then Return 4

            Return 0
        End Function

        Private Shared Function ExtractSecondaryIsNegative(Message As Byte()) As Integer
            Dim mask As Byte = &H1
            If (Message(4) And mask) = mask Then Return -1
            Return 1
        End Function

        ''' <summary>
        ''' Reads byte 12 bits 2 and 1; if both are set, the result is a blank.
        ''' </summary>
        Private Shared Function ExtractSecondaryUnitPrefix(Message As Byte()) As String
            Dim mask1 As Byte = &H4
            Dim mask2 As Byte = &H2

            Select Case Message(12) And (mask1 Or mask2)
                Case mask1 : Return "k"
                Case mask2 : Return "M"
                Case Else : Return " "
            End Select
        End Function

        Private Shared Function ExtractSecondaryIsCelsius(Message As Byte()) As Boolean
            Dim mask1 As Byte = &H20
            Dim mask2 As Byte = &H40
            Dim result As Byte = Message(13) And (mask1 Or mask2)
            If result = mask1 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Reads bits 6 and 7 of byte 5, above the nibble ExtractPrimaryDecimalPosition uses.
        ''' ApplyData tests for an empty result to decide on the secondary reading in most modes.
        ''' </summary>
        Private Shared Function ExtractSecondaryMinMax(Message As Byte()) As String
            Dim mask1 As Byte = &H40
            Dim mask2 As Byte = &H80

            Dim mask3 As Byte = (mask2 Or mask1)
            Dim result As Byte = (mask3) And Message(5)

            If result = mask3 Then Return "MINMAX"
            If result = mask2 Then Return "MAX"
            If result = mask1 Then Return "MIN"

            Return String.Empty
        End Function

        ''' <summary>
        ''' Reads bits 4 and 5 of byte 5. Both set gives "T1T2", spelled differently from the
        ''' primary "T1-T2".
        ''' </summary>
        Private Shared Function ExtractSecondaryTemp(Message As Byte()) As String

            Dim mask1 As Byte = &H10
            Dim mask2 As Byte = &H20
            Dim mask3 As Byte = (mask1 Or mask2)
            Dim result As Byte = (mask3) And Message(5)

            If result = mask3 Then Return "T1T2"
            If result = mask1 Then Return "T1"
            If result = mask2 Then Return "T2"

            Return String.Empty
        End Function

        ''' <summary>
        ''' CType does not check that the byte is a defined member, so an undefined value passes
        ''' through as its number and matches no branch in ApplyData.
        ''' </summary>
        Private Shared Function ExtractMainMode(Message As Byte()) As MainMode
            Try
                Return CType(Message(16), MainMode)
            Catch ex As Exception
                Return MainMode.Unknown
            End Try
        End Function

        ''' <summary>
        ''' The catch covers a 17-byte payload, which has no index 17.
        ''' </summary>
        Private Shared Function ExtractSubMode(Message As Byte()) As SubMode
            Try
                Return CType(Message(17), SubMode)
            Catch ex As Exception
                Return SubMode.Unknown
            End Try

        End Function

        ''' <summary>
        ''' Byte 15 also carries the current prefix in bits 6 and 7 and the Celsius bits 1 and 5;
        ''' only bit 0 is read here.
        ''' </summary>
        Private Shared Function ExtractBatteryAlmostEmpty(Message As Byte()) As Boolean
            Dim mask As Byte = &H1
            Dim result As Byte = Message(15) And mask

            If mask = result Then Return True
            Return False
        End Function

        Private Shared Function ExtractIsTrueRMS(Message As Byte()) As Boolean
            Dim mask As Byte = &H20
            If (mask And Message(12)) = mask Then Return True
            Return False
        End Function


        Private Shared Function ExtractACDC(Message As Byte()) As String
            Dim mask1 As Byte = &H10
            Dim mask2 As Byte = &H20
            Dim result As Byte = (mask1 Or mask2) And Message(6)

            If result = mask1 Then Return "AC"
            If result = mask2 Then Return "DC"

            Return " "
        End Function

        Private Shared Function ExtractIsAuto(Message As Byte()) As Boolean
            Dim mask1 As Byte = &H1
            If (mask1 And Message(6)) = mask1 Then Return True
            Return False
        End Function

        Private Shared Function ExtractIsZero(Message As Byte()) As Boolean
            Dim mask As Byte = &H1
            If (mask And Message(7)) = mask Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Reads bit 0 of byte 8, the second primary digit byte. This flag gates
        ''' DetermineMinMaxPeak.
        ''' </summary>
        Private Shared Function ExtractPeak(Message As Byte()) As Boolean
            Dim mask As Byte = &H1
            Return (mask And Message(8)) = mask
        End Function

        Private Shared Function ExtractIsHold(Message As Byte()) As Boolean
            Return (Message(10) And &H1) = &H1
        End Function
#End Region

#Region "Data Calculations"

        ''' <summary>
        ''' Fills the secondary reading from the same payload the primary used. The caller must
        ''' already have set Secondary.Range, because UnitValue is scaled with it. IsSet becomes
        ''' True whatever the earlier Tertiary/Quaternary rule gave.
        ''' </summary>
        Private Sub SetSecondary()
            Secondary.IsSet = True
            Secondary.RawValue = ExtractRawSecondaryValue(RawData)
            Secondary.DecimalPos = ExtractSecondaryDecimalPosition(RawData)
            Secondary.Value = AdjustDecimalPointValue(Secondary.RawValue, Secondary.DecimalPos) * ExtractSecondaryIsNegative(RawData)
            Secondary.UnitValue = AdjustForRange(Secondary.Value, Secondary.Range)
        End Sub

        ''' <summary>
        ''' Only "MAX" or "MIN" sets a flag; "MINMAX" or no mark sets neither. Nothing here clears a
        ''' flag that is already set.
        ''' </summary>
        Private Sub DetermineMinMaxPeak(Message As Byte())
            If ExtractPeak(Message) Then
                Dim MinMax = ExtractPrimaryMinMax(Message) 'intentionally swapped!
                If MinMax = "MAX" Then
                    PMax = True
                ElseIf MinMax = "MIN" Then
                    PMin = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Treats the raw five-digit number as a fraction of 10^5 and shifts it by the decimal
        ''' position. Example: raw 500 with position 2 gives 500 / 10^3 = 0.5.
        ''' </summary>
        Private Shared Function AdjustDecimalPointValue(ByVal RawValue As Integer, DecimalPoint As Integer) As Double
            If RawValue = Integer.MaxValue Then Return Double.PositiveInfinity
            If RawValue = Integer.MinValue Then Return Double.NegativeInfinity
            Return RawValue / (10 ^ (5 - DecimalPoint))
        End Function

        ''' <summary>
        ''' A blank or unknown prefix returns the value unchanged. Both the micro sign and the Greek
        ''' mu are accepted. Example: 12.34 with "k" gives 12340.
        ''' </summary>
        Private Shared Function AdjustForRange(RawValue As Double, Range As String) As Double
            Select Case Range
                Case "p" : Return RawValue * 1 * 10 ^ -12
                Case "n" : Return RawValue * 1 * 10 ^ -9
                Case "µ", "μ" : Return RawValue * 1 * 10 ^ -6
                Case "m" : Return RawValue * 1 * 10 ^ -3
                Case "c" : Return RawValue * 1 * 10 ^ -2
                Case "d" : Return RawValue * 1 * 10 ^ -1

                Case "k" : Return RawValue * 1 * 10 ^ 3
                Case "M" : Return RawValue * 1 * 10 ^ 6
                Case "G" : Return RawValue * 1 * 10 ^ 9
                Case Else
                    Return RawValue
            End Select
        End Function

#End Region

        ''' <summary>
        ''' Clears bit 0, which carries a flag, then matches the remaining seven bits against each
        ''' digit's lit-segment pattern. Example: &amp;H0B masks to &amp;H0A, which equals
        ''' DigitMask1 and decodes as 1. The overload and minus patterns return Integer.MaxValue and
        ''' Integer.MinValue as sentinels.
        ''' </summary>
        Private Shared Function GetPrimaryDigitValue(ByVal DigitByte As Byte) As Integer
            Dim DigitBitMask As Byte = &HFE

            Dim DigitMask0 As Integer = &H80 Or &H8 Or &H2 Or &H10 Or &H20 Or &H40
            Dim DigitMask1 As Integer = &H8 Or &H2
            Dim DigitMask2 As Integer = &H80 Or &H8 Or &H4 Or &H20 Or &H10
            Dim DigitMask3 As Integer = &H80 Or &H8 Or &H4 Or &H2 Or &H10
            Dim DigitMask4 As Integer = &H40 Or &H8 Or &H4 Or &H2
            Dim DigitMask5 As Integer = &H80 Or &H40 Or &H4 Or &H2 Or &H10
            Dim DigitMask6 As Integer = &H80 Or &H40 Or &H20 Or &H10 Or &H2 Or &H4
            Dim DigitMask7 As Integer = &H80 Or &H8 Or &H2
            Dim DigitMask8 As Integer = &H80 Or &H8 Or &H2 Or &H10 Or &H20 Or &H40 Or &H4
            Dim DigitMask9 As Integer = &H80 Or &H8 Or &H2 Or &H10 Or &H40 Or &H4

            Dim DigitMaskL As Integer = &H40 Or &H20 Or &H10
            Dim DigitMaskMI As Integer = &H4
            Select Case DigitByte And DigitBitMask

                ' Any pattern not listed, such as a blank position, decodes as 0.
                Case DigitMask0 : Return 0
                Case DigitMask1 : Return 1
                Case DigitMask2 : Return 2
                Case DigitMask3 : Return 3
                Case DigitMask4 : Return 4
                Case DigitMask5 : Return 5
                Case DigitMask6 : Return 6
                Case DigitMask7 : Return 7
                Case DigitMask8 : Return 8
                Case DigitMask9 : Return 9
                Case DigitMaskL : Return Integer.MaxValue 'L
                Case DigitMaskMI : Return Integer.MinValue 'Minus
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Decodes the secondary display, whose bit layout differs. Bit 4 carries the decimal point
        ''' and is cleared by the &amp;HEF mask. Example: &amp;HB0 masks to &amp;HA0, which equals
        ''' DigitMask1.
        ''' </summary>
        Private Shared Function GetSecondaryDigitValue(ByVal DigitByte As Byte) As Integer
            Dim DigitBitMask As Byte = &HEF

            Dim DigitMask0 As Integer = &H8 Or &H80 Or &H20 Or &H1 Or &H2 Or &H4
            Dim DigitMask1 As Integer = &H80 Or &H20
            Dim DigitMask2 As Integer = &H8 Or &H80 Or &H40 Or &H2 Or &H1
            Dim DigitMask3 As Integer = &H8 Or &H80 Or &H40 Or &H20 Or &H1
            Dim DigitMask4 As Integer = &H4 Or &H80 Or &H40 Or &H20
            Dim DigitMask5 As Integer = &H8 Or &H4 Or &H40 Or &H20 Or &H1
            Dim DigitMask6 As Integer = &H8 Or &H4 Or &H2 Or &H1 Or &H20 Or &H40
            Dim DigitMask7 As Integer = &H8 Or &H80 Or &H20
            Dim DigitMask8 As Integer = &H8 Or &H80 Or &H20 Or &H1 Or &H2 Or &H4 Or &H40
            Dim DigitMask9 As Integer = &H8 Or &H80 Or &H20 Or &H1 Or &H4 Or &H40

            Dim DigitMaskL As Integer = &H4 Or &H2 Or &H1
            Dim DigitMaskMI As Integer = &H40
            Select Case DigitByte And DigitBitMask

                Case DigitMask0 : Return 0
                Case DigitMask1 : Return 1
                Case DigitMask2 : Return 2
                Case DigitMask3 : Return 3
                Case DigitMask4 : Return 4
                Case DigitMask5 : Return 5
                Case DigitMask6 : Return 6
                Case DigitMask7 : Return 7
                Case DigitMask8 : Return 8
                Case DigitMask9 : Return 9
                Case DigitMaskL : Return Integer.MaxValue 'L
                Case DigitMaskMI : Return Integer.MinValue 'Minus
                Case Else
                    Return 0
            End Select
        End Function

    End Class
End Namespace
