' Base class for meter device frames. Each subclass fills the descriptive fields in ApplyInfo and
' decodes a packet into the indicator flags and SampleData readings in ApplyData; the constructor
' calls both, in that order. The base builds a three-slot function menu from overridable factories
' and raises request events for its host. It also reacts to DownloadBuffer notifications through
' overridable handlers and offers shared helpers for byte reversal, SI unit prefixes and two-digit
' BCD.
Imports TelviZa.Connection
Imports TelviZa.Core

Namespace Devices
    Public MustInherit Class Device
        '-- Info ---------------------------------------------------------------
        Public Model As String
        Public Chipset As String
        Public Connection As ConnectionType
        Public Type As DeviceType
        <CLSCompliant(False)> Public VendorID As UShort
        <CLSCompliant(False)> Public ProductID As UShort
        Public ComSettings As String
        Public LanSettings As String
        Public PacketSize As Integer
        Public Driver As String
        Public HasExtraFunction As Boolean = False

        '-- Data ---------------------------------------------------------------
        Public RawData As Byte()

        Public Auto, DC, AC, REL, Hold, BPN, TRMS, Max, Min, Avg, Batt, Beep As Boolean
        Public Diode, APO, PMin, PMax, LPF As Boolean
        Public TrigPos, TrigNeg, Zero, Negative, Manual As Boolean
        Public AdditionalData As Dictionary(Of String, String)
        Public Bargraph As Integer
        Public BargraphVisible As Boolean

        ''' <summary>
        ''' Primary starts with IsSet True while the other three readings keep the default False, so
        ''' a frame that decodes nothing else still reports one set reading.
        ''' </summary>
        Public Primary As SampleData = New SampleData With {
            .IsSet = True}
        Public Secondary, Tertiary, Quaternary As SampleData

        ''' <summary>
        ''' SampleData is a structure, so this list holds copies of the four readings taken when
        ''' field initializers run, before ApplyInfo and ApplyData; later assignments to Primary and
        ''' the others do not change these entries.
        ''' </summary>
        Public Values As List(Of SampleData) = New List(Of SampleData) From {Primary, Secondary, Tertiary, Quaternary}

        '-- Functions --
        Public MustOverride Sub ApplyInfo()
        Public MustOverride Sub ApplyData()

        '-- Constructor --
        Public Sub New(Data As Byte())
            ' ApplyInfo runs first because it sets PacketSize, which the length check reads; since
            ' it runs inside the base constructor, a subclass's own field initializers have not
            ' run yet.
            ApplyInfo()
            ' For real devices an empty packet skips decoding, leaving RawData Nothing and every
            ' reading at its defaults; Simulator is decoded even then because it computes its
            ' values.
            If Data.Length <> 0 OrElse TypeOf Me Is Simulator Then
                RawData = Data
                If PacketSize > 0 Then
                    ' A PacketSize of zero or less disables this check; with PacketSize 14, a 13-
                    ' or 15-byte packet throws RankException before ApplyData sees it.
                    If Data.Length <> PacketSize Then Throw New RankException("Data packet length must be " & PacketSize & " bytes!")
                End If
                ApplyData()
            End If
        End Sub

        ''' <summary>
        ''' The default hooks pass the packet through unchanged, produce no initialization packet
        ''' and accept every device as valid.
        ''' </summary>
        Public Overridable Function PreProcessData(ByVal Data As Byte()
                                             ) As Byte()
            Return Data
        End Function
        Public Overridable Function CreateInitData(
                                             ) As Byte()
            Return Nothing
        End Function
        Public Overridable Function ValidateDevice(
                                             ) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Each default menu factory returns a disabled, hidden placeholder, so a device without
        ''' that feature still fills its slot in CreateFunctionMenu.
        ''' </summary>
        Public Overridable Function CreateRemoteControlMenu(
                                                      ) As MenuItem
            Return CreateMenuItemDummy()
        End Function
        Public Overridable Function CreateReadInternalDeviceDataLoggerMenu(
                                                                     ) As MenuItem
            Return CreateMenuItemDummy()
        End Function
        Public Overridable Function CreateInternalDeviceSettingsMenu(
                                                               ) As MenuItem
            Return CreateMenuItemDummy()
        End Function

        ''' <summary>
        ''' Rebuilds Root's submenu from scratch in a fixed order of remote control, data logger
        ''' read and device settings, so slot positions stay the same even when some entries are
        ''' hidden placeholders.
        ''' </summary>
        Public Sub CreateFunctionMenu(
                Root As MenuItem)
            Root.MenuItems.Clear()
            Root.MenuItems.Add(CreateRemoteControlMenu())
            Root.MenuItems.Add(CreateReadInternalDeviceDataLoggerMenu())
            Root.MenuItems.Add(CreateInternalDeviceSettingsMenu())
        End Sub

        Private Shared Function CreateMenuItemDummy(
                                              ) As MenuItem
            Return New MenuItem With {
                .Enabled = False,
                .Visible = False
            }
        End Function

#Region "Events"
        '-- Device --
        Public Event RequestDeviceDisconnectEvent(sender As Object,
                                                  args As System.EventArgs)
        ''' <summary>
        ''' The parameterless overloads raise their event with this device as sender and Nothing as
        ''' args, so handlers cannot rely on args being set.
        ''' </summary>
        Protected Sub RequestDeviceDisconnect()
            Me.RequestDeviceDisconnect(Me, Nothing)
        End Sub
        Protected Sub RequestDeviceDisconnect(sender As Object,
                                              args As EventArgs)
            RaiseEvent RequestDeviceDisconnectEvent(sender, args)
        End Sub

        '-- LogView --
        Public Event RequestLogViewResetEvent(sender As Object,
                                              args As System.EventArgs)
        Protected Sub RequestLogViewReset()
            Me.RequestLogViewReset(Me, Nothing)
        End Sub
        Protected Sub RequestLogViewReset(sender As Object,
                                          args As EventArgs)
            RaiseEvent RequestLogViewResetEvent(sender, args)
        End Sub

        '-- GuiLock --
        Public Event RequestGuiLockEvent(Lock As Boolean)
        Protected Sub RequestGuiLock(Lock As Boolean)
            RaiseEvent RequestGuiLockEvent(Lock)
        End Sub

        '-- WarningState --
        Public Event RequestWarningStateChangeEvent(State As Byte)
        Protected Sub RequestWarningStateChange(State As Byte)
            RaiseEvent RequestWarningStateChangeEvent(State)
        End Sub
#End Region

        '-- Buffer --------------------------------------------------------------
        Friend WithEvents DownloadBuffer As New DataDownloadBuffer

        Private _IsDownloading As Boolean
        ''' <summary>
        ''' Readable across the assembly but settable only from Device and its subclasses; the base
        ''' class never sets it, so it stays False unless a subclass changes it.
        ''' </summary>
        Protected Friend Property IsDownloading As Boolean
            Get
                Return _IsDownloading
            End Get
            Protected Set(value As Boolean)
                _IsDownloading = value
            End Set
        End Property

        '-- External data transfer --
        Friend Sub ManualDataEntry(DataFrame As Device,
                          Optional Time As Date = Nothing)
            ' A Nothing frame is ignored. An omitted Time arrives as the default Date value and is
            ' replaced by the current time, so that default value itself can never be recorded.
            If DataFrame Is Nothing Then Exit Sub
            If Time = Nothing Then Time = Date.Now
            App.Connection.RaiseDataReceived(New DataReceivedEventArgs(DataFrame, Time))
        End Sub

        ''' <summary>
        ''' These handlers are wired to DownloadBuffer by Handles and are empty here; a subclass
        ''' that overrides one receives the event without subscribing again.
        ''' </summary>
        Friend Overridable Sub OnDownloadBufferFilled(Sender As Object,
                                                      Args As BufferEventArgs) Handles DownloadBuffer.Filled
        End Sub
        Friend Overridable Sub OnDownloadBufferFillingStarted(Sender As Object,
                                                              Args As BufferEventArgs) Handles DownloadBuffer.FillingStarted
        End Sub
        Friend Overridable Sub OnDownloadBufferFilling(Sender As Object,
                                                       Args As BufferEventArgs) Handles DownloadBuffer.Filling
        End Sub

        ''' <summary>
        ''' Returns a new array in reverse order and leaves the input untouched; {&amp;H12,
        ''' &amp;H34} becomes {&amp;H34, &amp;H12}.
        ''' </summary>
        Public Function ChangeEndianness(ByVal Data As Byte()) As Byte()
            Dim Result As Byte() = New Byte(Data.Length - 1) {}

            For i As Integer = 0 To Data.Length - 1
                Result(Data.Length - i - 1) = Data(i)
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Reverses the Length bytes starting at Start in place: Start 1 and Length 2 turn {A, B,
        ''' C, D} into {A, C, B, D}. A temporary buffer is used because reversing directly would
        ''' overwrite bytes not yet read.
        ''' </summary>
        Public Sub ChangeEndianness(ByRef Data As Byte(), Start As Integer, Length As Integer)
            Dim Result As Byte() = New Byte(Length - 1) {}

            For i As Integer = 0 To Length - 1
                Result(i) = Data(Start + Length - 1 - i)
            Next

            Array.Copy(Result, 0, Data, Start, Length)
        End Sub


        Friend Class ParityStateUnknownException
            Inherits Exception

            Public Sub New()
            End Sub

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        ''' <summary>
        ''' Each member is a distinct single bit, so members combine with Or; Auto Or DC is 3.
        ''' </summary>
        <Flags()>
        Public Enum DisplaySigns As Long
            Auto = 2 ^ 0
            DC = 2 ^ 1
            AC = 2 ^ 2
            Relative = 2 ^ 3
            Hold = 2 ^ 4
            BPN = 2 ^ 5
            TrueRMS = 2 ^ 6
            Maximum = 2 ^ 7
            Minimum = 2 ^ 8
            Average = 2 ^ 9
            Battery = 2 ^ 10
            Continuity = 2 ^ 11
            Diode = 2 ^ 12
            AutoPowerOff = 2 ^ 13
            PeakMinimum = 2 ^ 14
            PeakMaximum = 2 ^ 15
            Zero = 2 ^ 16
            Negative = 2 ^ 17
            Manual = 2 ^ 18
        End Enum

        ''' <summary>
        ''' Trims the prefix and multiplies by its power of ten: 2.5 with "k" gives 2500, 47 with
        ''' "m" gives 0.047. Both "k" and "K" mean kilo, and "mu", "u" and "µ" all mean micro. A
        ''' blank prefix leaves the value unchanged. Any other prefix throws ArgumentException, so
        ''' the NaN start value is never returned.
        ''' </summary>
        Public Shared Function AdjustForUnitPrefix(InValue As Double,
                                                   UnitPrefix As String) As Double
            Dim Result As Double = Double.NaN
            UnitPrefix = UnitPrefix.Trim()
            Select Case UnitPrefix
                Case "Y" : Result = InValue * 1 * 10 ^ 24
                Case "Z" : Result = InValue * 1 * 10 ^ 21
                Case "E" : Result = InValue * 1 * 10 ^ 18
                Case "P" : Result = InValue * 1 * 10 ^ 15
                Case "T" : Result = InValue * 1 * 10 ^ 12
                Case "G" : Result = InValue * 1 * 10 ^ 9
                Case "M" : Result = InValue * 1 * 10 ^ 6
                Case "k", "k".ToUpper() : Result = InValue * 1 * 10 ^ 3
                Case "h" : Result = InValue * 1 * 10 ^ 2
                Case "da" : Result = InValue * 1 * 10 ^ 1
                'no prefix
                Case "d" : Result = InValue * 1 * 10 ^ -1
                Case "c" : Result = InValue * 1 * 10 ^ -2
                Case "m" : Result = InValue * 1 * 10 ^ -3
                Case "mu", "u", "µ" : Result = InValue * 1 * 10 ^ -6
                Case "n" : Result = InValue * 1 * 10 ^ -9
                Case "p" : Result = InValue * 1 * 10 ^ -12
                Case "f" : Result = InValue * 1 * 10 ^ -15
                Case "a" : Result = InValue * 1 * 10 ^ -18
                Case "z" : Result = InValue * 1 * 10 ^ -21
                Case "y" : Result = InValue * 1 * 10 ^ -24
                Case " ", "" : Result = InValue * 1
                Case Else : Throw New ArgumentException("Unit prefix [" & UnitPrefix & "] either does not exist or is not known.")
            End Select
            Return Result
        End Function

        Friend Enum ParityState
            Unknown
            Odd
            Even
        End Enum


        ''' <summary>
        ''' Packs the truncated input's tens into the upper nibble and its units into the lower, so
        ''' 47.9 gives &amp;H47. Inputs outside 0–99 are not rejected: 123 has tens 12, which falls
        ''' to Case Else and gives &amp;H03, and -5 gives &amp;H00.
        ''' </summary>
        Public Shared Function EncodeBcd(ByVal Input As Double) As Byte
            Dim Result As Byte

            Input = Math.Truncate(Input)

            Dim hi As Double = Math.Truncate(Input / 10)
            Dim lo As Double = Input - (hi * 10)

            Select Case hi
                Case 0 : Result = &H0
                Case 1 : Result = &H10
                Case 2 : Result = &H20
                Case 3 : Result = &H30
                Case 4 : Result = &H40
                Case 5 : Result = &H50
                Case 6 : Result = &H60
                Case 7 : Result = &H70
                Case 8 : Result = &H80
                Case 9 : Result = &H90
                Case Else : Result = &H0
            End Select

            Select Case lo
                Case 0 : Result = (Result And &HF0) Or &H0
                Case 1 : Result = (Result And &HF0) Or &H1
                Case 2 : Result = (Result And &HF0) Or &H2
                Case 3 : Result = (Result And &HF0) Or &H3
                Case 4 : Result = (Result And &HF0) Or &H4
                Case 5 : Result = (Result And &HF0) Or &H5
                Case 6 : Result = (Result And &HF0) Or &H6
                Case 7 : Result = (Result And &HF0) Or &H7
                Case 8 : Result = (Result And &HF0) Or &H8
                Case 9 : Result = (Result And &HF0) Or &H9
                Case Else : Result = (Result And &HF0) Or &H0
            End Select

            Return Result
        End Function

        ''' <summary>
        ''' Reverses EncodeBcd, so &amp;H47 gives 47. A nibble above 9 counts as 0, so &amp;H4A
        ''' gives 40, &amp;HA3 gives 3, and results stay within 0–99.
        ''' </summary>
        Public Shared Function DecodeBcd(ByVal Input As Byte) As Integer
            Dim hi As Integer
            Dim lo As Integer

            Select Case CByte(Input And &HF)
                Case &H0 : lo = 0
                Case &H1 : lo = 1
                Case &H2 : lo = 2
                Case &H3 : lo = 3
                Case &H4 : lo = 4
                Case &H5 : lo = 5
                Case &H6 : lo = 6
                Case &H7 : lo = 7
                Case &H8 : lo = 8
                Case &H9 : lo = 9
                Case Else : lo = 0
            End Select

            Select Case CByte(Input And &HF0)
                Case &H0 : hi = 0
                Case &H10 : hi = 1
                Case &H20 : hi = 2
                Case &H30 : hi = 3
                Case &H40 : hi = 4
                Case &H50 : hi = 5
                Case &H60 : hi = 6
                Case &H70 : hi = 7
                Case &H80 : hi = 8
                Case &H90 : hi = 9
                Case Else : hi = 0
            End Select

            Return hi * 10 + lo
        End Function

        Public Overrides Function ToString(
                                     ) As String
            Return MyBase.ToString()
        End Function

        ''' <summary>
        ''' Frames are equal only with exactly the same runtime type and matching Primary fields;
        ''' the other readings and all indicator flags are ignored.
        ''' </summary>
        Public Overrides Function Equals(
            obj As Object
                                  ) As Boolean
            If Not obj.GetType.Equals(Me.GetType) Then Return False
            Dim Other As Device = DirectCast(obj, Device)

            Return Primary.Value = Other.Primary.Value AndAlso
                    Primary.Unit = Other.Primary.Unit AndAlso
                    Primary.UnitValue = Other.Primary.UnitValue AndAlso
                    Primary.DecimalPos = Other.Primary.DecimalPos AndAlso
                    Primary.Range = Other.Primary.Range AndAlso
                    Primary.IsSet = Other.Primary.IsSet
        End Function
    End Class

    Public Structure SampleData
        Public RawValue As Long
        Public DecimalPos As Integer
        Public Value As Double
        Public UnitValue As Double
        Public Range As String
        Public Unit As String
        Public IsSet As Boolean

        ''' <summary>
        ''' UnitValue is printed with eight decimals using App.ICul, but Value uses the current
        ''' culture. The unit follows Range with no space between them, and both unit appends are
        ''' skipped when Unit is Nothing.
        ''' </summary>
        Public Overrides Function ToString(
                                     ) As String
            Dim Result As New Text.StringBuilder

            Result.Append("[ (")
            Result.Append("IsSet = " & IsSet)
            Result.Append(" | ")

            Result.Append("DecPos = " & DecimalPos)
            Result.Append(" | ")

            Result.Append("Raw = " & RawValue)
            Result.Append(" | ")

            Result.Append("UnitVal = ")
            Result.Append(String.Format(App.ICul, "{0:F8}", UnitValue))
            If Unit IsNot Nothing Then Result.Append(String.Format(" {0}", Unit.ToString(App.ICul)))
            Result.Append(" ) ")

            Result.Append(String.Format("{0} {1}", Value, Range))
            If Unit IsNot Nothing Then Result.Append(String.Format("{0}", Unit.ToString(App.ICul)))
            Result.Append(" ]")
            Return Result.ToString()
        End Function
    End Structure
End Namespace
