' Five modal dialogs built on DialogBase: a feedback form that posts the user's text with system
' information to a web form, and editors for a time span, a protocol/IP/port string, and min/max
' value pairs. Each constructor sets image, title and help from localized strings, adds its
' controls, and stacks them top to bottom, placing each control from the Bottom of the one above,
' with Helper padding and scale factors. ApplyLayout is called last, once every control has its
' final position. Callers exchange values through the Friend properties, while the overridden
' hooks (OnValidate, LinkClicked, OnNewValue) answer calls from DialogBase.
Imports System.Net
Imports System.Net.Sockets

Imports TelviZa.Core

Imports TelviZa.UI.DialogBase

Namespace UI

''' <summary>
''' Collects a name, an email address and free feedback text, and sends them when OK is confirmed.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class FeedbackDialog
	Inherits TelviZa.UI.DialogBase

	'************************************
	Friend Sub New()
		Me.Image = Helper.GetImage("Feedback_128.png")
		Me.Text = App.L.Item("FeedbackDialog.Title")
		Me.Help = App.L.Item("FeedbackDialog.Message")
		Me.OkText = App.L.Item("FeedbackDialog.Send")

		Me.CustomLabel.Text = App.L.Item("PrivacyForm.Label")
		' The link spans the whole label text, so a click anywhere on it reaches LinkClicked.
		Me.CustomLabel.Links.Add(0, Me.CustomLabel.Text.Length)

		Me.Controls.AddRange(New System.Windows.Forms.Control(){Me.lblPrivateDataHeader, Me.lblUser, Me.txtUser, Me.lblEmail, Me.txtEmail, Me.lblFeedback, Me.txtFeedback})

		Me.lblPrivateDataHeader.AutoSize = True
		Me.lblPrivateDataHeader.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY)
		Me.lblPrivateDataHeader.Text = App.L.Item("FeedbackDialog.PrivateDataHeader")

		Me.lblUser.AutoSize = True
		' The extra 2 pixels lower the label so its text lines up with the text box placed beside
		' it at the same Top.
		Me.lblUser.Location = New System.Drawing.Point(Helper.OPadX, Me.lblPrivateDataHeader.Bottom + Helper.IPadY + 2)
		Me.lblUser.Text = App.L.Item("FeedbackDialog.YourName")

		' The text box starts at a scaled 140-pixel column plus padding and takes its height from
		' the label, e.g. MulX 1.5 gives x = 210 + IPadX and width 315.
		Me.txtUser.Bounds = New Rectangle(CInt(140F * Helper.MulX) + Helper.IPadX, Me.lblUser.Top, CInt(210F * Helper.MulX), Me.lblUser.Height)

		Me.lblEmail.AutoSize = True
		Me.lblEmail.Location = New System.Drawing.Point(Helper.OPadX, Me.txtUser.Bottom + Helper.IPadY + 2)
		Me.lblEmail.Text = App.L.Item("FeedbackDialog.YourEmail")

		Me.txtEmail.Bounds = New Rectangle(CInt(140F * Helper.MulX) + Helper.IPadX, Me.lblEmail.Top, CInt(210F * Helper.MulX), Me.lblEmail.Height)

		Me.lblFeedback.AutoSize = True
		Me.lblFeedback.Location = New System.Drawing.Point(Helper.OPadX, Me.txtEmail.Bottom + Helper.IPadY)
		Me.lblFeedback.Text = App.L.Item("FeedbackDialog.FeedbackHeader")

		Me.txtFeedback.Multiline = True
		Me.txtFeedback.Bounds = New Rectangle(Helper.OPadX, Me.lblFeedback.Bottom + Helper.IPadY, CInt(350F * Helper.MulX) - Helper.IPadX, CInt(100F * Helper.MulY))
		Me.txtFeedback.AcceptsReturn = True

		' Prefilled from the values OnValidate stored on the last attempt.
		Me.txtUser.Text = Settings.LastUser
		Me.txtEmail.Text = Settings.LastMail

		Me.ApplyLayout()
	End Sub

	'************************************
	Protected Overrides Function OnValidate() As Boolean
		' Trim makes whitespace-only feedback count as empty.
		If String.IsNullOrEmpty(Me.txtFeedback.Text.Trim()) Then
			MsgBox(App.L.Item("FeedbackDialog.NoData"), MsgBoxStyle.Exclamation)

			Return False
		End If

		' The padded keys are added to the system information collection; Dictionary.Add throws if
		' a key is already present, and that would happen before the Try below.
		Dim Data As Dictionary(Of String, String) = TelviZa.Core.Online.GetSystemInfoCollection()

		Data.Add("Name      ", Me.txtUser.Text.Trim())
		Data.Add("EMail     ", Me.txtEmail.Text.Trim())
		Data.Add("Feedback  ", Me.txtFeedback.Text.Trim())

		' The untrimmed entries are saved before sending, so they are kept even when the send
		' fails.
		Settings.LastUser = Me.txtUser.Text
		Settings.LastMail = Me.txtEmail.Text

		Try
			Dim strResult As String = TelviZa.Core.Online.SendForm(Data, New Uri("https://feedback.example/mailer/feedback.php"))

			' Any other reply, e.g. "500 Internal Error", is raised as an exception so the single
			' handler below reports it.
			If Not strResult.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then
				Throw New Exception(strResult)
			End If

			MsgBox(App.L.Item("FeedbackDialog.Success"), MsgBoxStyle.Information)
			Return True
		Catch E As Exception
			' The localized failure text receives E.ToString(), which includes the exception type
			' and stack trace, not only the server reply.
			MsgBox(String.Format(App.L.Item("FeedbackDialog.Failure"), E.ToString()), MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	'************************************
	Protected Overrides Sub LinkClicked(e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
		' Using disposes the privacy form once its modal loop returns.
		Using P As New PrivacyForm()
			P.ShowDialog()
		End Using
	End Sub

	Private lblPrivateDataHeader As New System.Windows.Forms.Label()
	Private lblUser As New System.Windows.Forms.Label()
	Private txtUser As New System.Windows.Forms.TextBox()
	Private lblEmail As New System.Windows.Forms.Label()
	Private txtEmail As New System.Windows.Forms.TextBox()
	Private lblFeedback As New System.Windows.Forms.Label()
	Private txtFeedback As New System.Windows.Forms.TextBox()
End Class

''' <summary>
''' Edits a TimeSpan as hours, minutes and seconds through a spinner-style time picker.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class IntervalDialog
	Inherits TelviZa.UI.DialogBase

	'************************************
	Friend Sub New()
		Me.Image = Helper.GetImage("Interval_128.png")
		Me.Text = App.L.Item("TriggerDialogs.IntervalTitle")
		Me.Help = App.L.Item("TriggerDialogs.IntervalMessage")

		Me.Controls.AddRange(New System.Windows.Forms.Control(){Me.lblValue, Me.dtpValue})

		Me.lblValue.AutoSize = True
		Me.lblValue.BackColor = Color.White
		Me.lblValue.Text = App.L.Item("TriggerDialogs.Value")
		Me.lblValue.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY + 2)

		Me.dtpValue.Bounds = New Rectangle(CInt(140F * Helper.MulX), Helper.OPadY, CInt(210F * Helper.MulX), CInt(21F * Helper.MulY))
		' The custom format with ShowUpDown shows a spinner over hours, minutes and seconds
		' instead of a calendar drop-down.
		Me.dtpValue.CustomFormat = "HH:mm:ss"
		Me.dtpValue.Format = Windows.Forms.DateTimePickerFormat.Custom
		Me.dtpValue.ShowUpDown = True

		Me.ApplyLayout()
	End Sub

	'************************************
	Friend Property Trigger() As TimeSpan
		Get
			' Only the time of day is read, so the picker's date and milliseconds are dropped,
			' e.g. 13:05:09.250 reads as 13:05:09.
			Return New TimeSpan(Me.dtpValue.Value.Hour, Me.dtpValue.Value.Minute, Me.dtpValue.Value.Second)
		End Get
		Set(ByVal Value As TimeSpan)
			' The span is placed on a fixed date using only its Hours, Minutes and Seconds parts,
			' so 1.02:03:04 shows as 02:03:04. A negative span gives negative parts, which the
			' DateTime constructor rejects.
			Me.dtpValue.Value = New DateTime(2000, 1, 1, Value.Hours, Value.Minutes, Value.Seconds)
		End Set
	End Property

	Private lblValue As New System.Windows.Forms.Label()
	Private dtpValue As New DateTimePicker()
End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class NetworkDialog
	Inherits TelviZa.UI.DialogBase

	'************************************
	Friend Sub New()
		Me.Image = Helper.GetImage("Connect_128.png")
		Me.Text = App.L.Item("ConnectLanDialog.Title")
		Me.Help = App.L.Item("ConnectLanDialog.Message")

		Me.Controls.AddRange(New System.Windows.Forms.Control(){Me.lblIP, Me.txtIP, Me.lblPort, Me.nudPort})

		Me.lblIP.AutoSize = True
		Me.lblIP.Text = App.L.Item("ConnectLanDialog.IP")
		Me.lblIP.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY + 2)

		Me.txtIP.Bounds = New Rectangle(CInt(140F * Helper.MulX), Helper.OPadY, CInt(210F * Helper.MulX), CInt(21F * Helper.MulY))

		Me.lblPort.AutoSize = True
		Me.lblPort.Text = App.L.Item("ConnectLanDialog.Port")
		Me.lblPort.Location = New System.Drawing.Point(Helper.OPadX, Me.txtIP.Bottom + Helper.IPadY + 2)

		Me.nudPort.Bounds = New Rectangle(Me.txtIP.Left, Me.txtIP.Bottom + Helper.IPadY, Me.txtIP.Width, Me.txtIP.Height)
		Me.nudPort.DecimalPlaces = 0
		Me.nudPort.Minimum = New Decimal(0)
		' The port range is 0 to 65535.
		Me.nudPort.Maximum = New Decimal(65535)

		Me.ApplyLayout()
	End Sub

	'************************************
	Private Sub txtIP_TextChanged(sender As Object, e As System.EventArgs) Handles txtIP.TextChanged
		Dim bolIsValidIP As Boolean = False

		Dim objIP As IPAddress = Nothing

		If App.IpTest.Match(Me.txtIP.Text).Length > 0 AndAlso IPAddress.TryParse(Me.txtIP.Text, objIP) Then
			If objIP.AddressFamily = AddressFamily.InterNetwork Then
				bolIsValidIP = True
			End If
		End If

		If bolIsValidIP Then
			' Valid text goes back to the dialog's own ForeColor.
			Me.txtIP.ForeColor = ForeColor
		Else
			Me.txtIP.ForeColor = Color.Red
		End If

		Me.OkEnabled = bolIsValidIP
	End Sub

	'************************************
	Dim Protocol As String = "UDP"

	Friend Property Settings() As String
		Get
			Return Protocol & "://" & Me.txtIP.Text & ":" & Me.nudPort.Value.ToString()
		End Get
		Set(ByVal Value As String)
			' The protocol is the text before the first "://". If that separator is absent,
			' IndexOf returns -1 and Substring throws.
			Protocol = Value.Substring(0, Value.IndexOf("://"))
			Me.txtIP.Text = Value.Substring(Protocol.Length + 3, Value.LastIndexOf(":"c) - Protocol.Length - 3)
			' The port starts after protocol, "://", address and ":" (3 + 8 + 4 = 15, giving
			' "80"). The string is converted implicitly to Decimal, and a value outside 0 to 65535
			' makes the NumericUpDown throw.
			Me.nudPort.Value = Value.Substring(Protocol.Length + Me.txtIP.Text.Length + 4)
		End Set
	End Property

	Private lblIP As New System.Windows.Forms.Label()
	Private WithEvents txtIP As New System.Windows.Forms.TextBox()
	Private lblPort As New System.Windows.Forms.Label()
	Private nudPort As New System.Windows.Forms.NumericUpDown()
End Class

''' <summary>
''' Edits a min/max pair with an invert flag and shows the latest value passed to OnNewValue.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class RangeDialog
	Inherits TelviZa.UI.DialogBase

	'************************************
	Friend Sub New()
		Me.Image = Helper.GetImage("Range_128.png")
		Me.Text = App.L.Item("TriggerDialogs.RangeTitle")
		Me.Help = App.L.Item("TriggerDialogs.RangeMessage")

		Me.Controls.AddRange(New System.Windows.Forms.Control(){Me.lblMaxValue, Me.nudMaxValue, Me.lblMinValue, Me.nudMinValue, Me.lblCurrentText, Me.chkInvert, Me.lblCurrent})

		Me.lblMaxValue.AutoSize = True
		Me.lblMaxValue.Text = App.L.Item("TriggerDialogs.ValueMax")
		Me.lblMaxValue.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY + 2)

		Me.nudMaxValue.Bounds = New Rectangle(CInt(140F * Helper.MulX), Helper.OPadY, CInt(210F * Helper.MulX), CInt(21F * Helper.MulY))
		Me.nudMaxValue.DecimalPlaces = 6
		Me.nudMaxValue.TextAlign = Windows.Forms.HorizontalAlignment.Right
		' Both boxes start unbounded; the ValueChanged handlers narrow each box's limit to the
		' other's value.
		Me.nudMaxValue.Minimum = Decimal.MinValue
		Me.nudMaxValue.Maximum = Decimal.MaxValue

		Me.lblMinValue.AutoSize = True
		Me.lblMinValue.Text = App.L.Item("TriggerDialogs.ValueMin")
		Me.lblMinValue.Location = New System.Drawing.Point(Helper.OPadX, Me.nudMaxValue.Bottom + Helper.IPadY + 2)

		Me.nudMinValue.Bounds = New Rectangle(Me.nudMaxValue.Left, Me.nudMaxValue.Bottom + Helper.IPadY, Me.nudMaxValue.Width, Me.nudMaxValue.Height)
		Me.nudMinValue.DecimalPlaces = 6
		Me.nudMinValue.TextAlign = Windows.Forms.HorizontalAlignment.Right
		Me.nudMinValue.Minimum = Decimal.MinValue
		Me.nudMinValue.Maximum = Decimal.MaxValue

		Me.chkInvert.Text = App.L.Item("TriggerDialogs.InvertTrigger")
		Me.chkInvert.Location = New System.Drawing.Point(Me.nudMinValue.Left, Me.nudMinValue.Bottom + Helper.IPadY)
		Me.chkInvert.AutoSize = True

		Me.lblCurrentText.AutoSize = True
		Me.lblCurrentText.Text = App.L.Item("TriggerDialogs.Current")
		Me.lblCurrentText.Location = New System.Drawing.Point(Helper.OPadX, Me.chkInvert.Bottom + Helper.IPadY)

		Me.lblCurrent.AutoSize = True
		Me.lblCurrent.Text = App.L.Item("TriggerDialogs.Unknown")
		Me.lblCurrent.Location = New System.Drawing.Point(Me.chkInvert.Left, Me.chkInvert.Bottom + Helper.IPadY)

		Me.ApplyLayout()
	End Sub

	'************************************
	Private Sub nudMaxValue_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudMaxValue.ValueChanged
		' Each box caps the other, so the UI cannot set the minimum above the maximum. E.g. with
		' the maximum at 10, the minimum box clamps at 10.
		Me.nudMinValue.Maximum = Me.nudMaxValue.Value
	End Sub

	Private Sub nudMinValue_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudMinValue.ValueChanged
		Me.nudMaxValue.Minimum = Me.nudMinValue.Value
	End Sub

	''' <summary>
	''' Shows the text exactly as it is passed in.
	''' </summary>
	Protected Overrides Sub OnNewValue(ByVal ValueText As String)
		Me.lblCurrent.Text = ValueText
	End Sub

	Friend Property MaxValue() As Double
		Get
			' An equal or inverted pair reads as 0 for both MaxValue and MinValue, e.g. max 5 and
			' min 5 give 0 and 0.
			If Me.nudMaxValue.Value <= Me.nudMinValue.Value Then
				Return 0
			Else
				Return Me.nudMaxValue.Value
			End If
		End Get
		Set(ByVal Value As Double)
			' The Double is converted to Decimal, and the box's limit from the other box still
			' applies: with the minimum at 5, setting MaxValue to 3 throws, so callers must order
			' their assignments.
			Me.nudMaxValue.Value = Value
		End Set
	End Property

	Friend Property MinValue() As Double
		Get
			If Me.nudMaxValue.Value <= Me.nudMinValue.Value Then
				Return 0
			Else
				Return Me.nudMinValue.Value
			End If
		End Get
		Set(ByVal Value As Double)
			Me.nudMinValue.Value = Value
		End Set
	End Property

	Friend Property Invert() As Boolean
		Get
			Return Me.chkInvert.Checked
		End Get
		Set(ByVal Value As Boolean)
			Me.chkInvert.Checked = Value
		End Set
	End Property

	Private lblMaxValue As New System.Windows.Forms.Label()
	Private WithEvents nudMaxValue As New System.Windows.Forms.NumericUpDown()

	Private lblMinValue As New System.Windows.Forms.Label()
	Private WithEvents nudMinValue As New System.Windows.Forms.NumericUpDown()

	Private lblCurrentText As New System.Windows.Forms.Label()
	Private lblCurrent As New System.Windows.Forms.Label()

	Private chkInvert As New System.Windows.Forms.CheckBox()
End Class

''' <summary>
''' Same min/max editing and live-value display as RangeDialog, without the invert flag, and it
''' reuses the range image.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class ScaleDialog
	Inherits TelviZa.UI.DialogBase

	'************************************
	Friend Sub New()
		Me.Image = Helper.GetImage("Range_128.png")
		Me.Text = App.L.Item("TriggerDialogs.ScaleTitle")
		Me.Help = App.L.Item("TriggerDialogs.ScaleMessage")

		Me.Controls.AddRange(New System.Windows.Forms.Control(){Me.lblMaxValue, Me.nudMaxValue, Me.lblMinValue, Me.nudMinValue, Me.lblCurrentText, Me.lblCurrent})

		Me.lblMaxValue.AutoSize = True
		Me.lblMaxValue.Text = App.L.Item("TriggerDialogs.ValueMax")
		Me.lblMaxValue.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY + 2)

		Me.nudMaxValue.Bounds = New Rectangle(CInt(140F * Helper.MulX), Helper.OPadY, CInt(210F * Helper.MulX), CInt(21F * Helper.MulY))
		Me.nudMaxValue.DecimalPlaces = 6
		Me.nudMaxValue.TextAlign = Windows.Forms.HorizontalAlignment.Right
		Me.nudMaxValue.Minimum = Decimal.MinValue
		Me.nudMaxValue.Maximum = Decimal.MaxValue

		Me.lblMinValue.AutoSize = True
		Me.lblMinValue.Text = App.L.Item("TriggerDialogs.ValueMin")
		Me.lblMinValue.Location = New System.Drawing.Point(Helper.OPadX, Me.nudMaxValue.Bottom + Helper.IPadY + 2)

		Me.nudMinValue.Bounds = New Rectangle(Me.nudMaxValue.Left, Me.nudMaxValue.Bottom + Helper.IPadY, Me.nudMaxValue.Width, Me.nudMaxValue.Height)
		Me.nudMinValue.DecimalPlaces = 6
		Me.nudMinValue.TextAlign = Windows.Forms.HorizontalAlignment.Right
		Me.nudMinValue.Minimum = Decimal.MinValue
		Me.nudMinValue.Maximum = Decimal.MaxValue

		Me.lblCurrentText.AutoSize = True
		Me.lblCurrentText.Text = App.L.Item("TriggerDialogs.Current")
		Me.lblCurrentText.Location = New System.Drawing.Point(Helper.OPadX, Me.nudMinValue.Bottom + Helper.IPadY)

		Me.lblCurrent.AutoSize = True
		Me.lblCurrent.Text = App.L.Item("TriggerDialogs.Unknown")
		Me.lblCurrent.Location = New System.Drawing.Point(Me.nudMinValue.Left, Me.nudMinValue.Bottom + Helper.IPadY)

		Me.ApplyLayout()
	End Sub

	'************************************
	Private Sub nudMaxValue_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudMaxValue.ValueChanged
		' Same mutual bounding as in RangeDialog: each box's value is the other box's limit.
		Me.nudMinValue.Maximum = Me.nudMaxValue.Value
	End Sub

	Private Sub nudMinValue_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudMinValue.ValueChanged
		Me.nudMaxValue.Minimum = Me.nudMinValue.Value
	End Sub

	Protected Overrides Sub OnNewValue(ByVal ValueText As String)
		Me.lblCurrent.Text = ValueText
	End Sub

	Friend Property MaxValue() As Double
		Get
			' As in RangeDialog, an empty or inverted range reads as 0 for both bounds.
			If Me.nudMaxValue.Value <= Me.nudMinValue.Value Then
				Return 0
			Else
				Return Me.nudMaxValue.Value
			End If
		End Get
		Set(ByVal Value As Double)
			Me.nudMaxValue.Value = Value
		End Set
	End Property

	Friend Property MinValue() As Double
		Get
			If Me.nudMaxValue.Value <= Me.nudMinValue.Value Then
				Return 0
			Else
				Return Me.nudMinValue.Value
			End If
		End Get
		Set(ByVal Value As Double)
			Me.nudMinValue.Value = Value
		End Set
	End Property

	Private lblMaxValue As New System.Windows.Forms.Label()
	Private WithEvents nudMaxValue As New System.Windows.Forms.NumericUpDown()

	Private lblMinValue As New System.Windows.Forms.Label()
	Private WithEvents nudMinValue As New System.Windows.Forms.NumericUpDown()

	Private lblCurrentText As New System.Windows.Forms.Label()
	Private lblCurrent As New System.Windows.Forms.Label()
End Class

End Namespace
