' Shows a dialog where the user picks a trigger condition and a numeric threshold, and converts
' between those inputs and a TelviZa.Core.Trigger. The Trigger property reads and writes the form
' state by mapping combo index 0 to no trigger and indexes 1 to 4 to the four conditions. The base
' class pushes the live reading through OnNewValue into the current-value label.
Namespace UI
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class TriggerDialog
	Inherits DialogBase

	Friend Sub New()

		Image = Helper.GetImage("Auto_128.png")
		Text = App.L("TriggerDialogs.TriggerTitle")
		Help = App.L("TriggerDialogs.TriggerMessage")

		Controls.AddRange(New Control() {lblValue, cbType, nudValue, lblCurrentText, lblCurrent})

		lblValue.AutoSize = True
		lblValue.Text = App.L("TriggerDialogs.Value")
		lblValue.Location = New Point(Helper.OPadX, Helper.OPadY + 2)

		cbType.Bounds = New Rectangle(140 * Helper.MulX, Helper.OPadY, 210 * Helper.MulX, 21 * Helper.MulY)
		cbType.DropDownStyle = ComboBoxStyle.DropDownList
		' The combo items come from one localized string split on newline characters, with empty
		' entries dropped so CRLF pairs give no blank items; the Trigger property assumes this
		' order: none, then the four conditions.
		cbType.Items.AddRange(App.L("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
		cbType.SelectedIndex = 0

		nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + Helper.IPadY, cbType.Width, cbType.Height)
		nudValue.DecimalPlaces = 6
		nudValue.TextAlign = HorizontalAlignment.Right
		' The range spans the whole Decimal type so the control does not clamp the thresholds
		' users enter.
		nudValue.Minimum = Decimal.MinValue
		nudValue.Maximum = Decimal.MaxValue

		lblCurrentText.AutoSize = True
		lblCurrentText.Text = App.L("TriggerDialogs.Current")
		lblCurrentText.Location = New Point(Helper.OPadX, nudValue.Bottom + Helper.IPadY)

		lblCurrent.AutoSize = True
		lblCurrent.Text = App.L("TriggerDialogs.Unknown")
		lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + Helper.IPadY)

		ApplyLayout()
	End Sub

	Private Sub cbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbType.SelectedIndexChanged
		' Index 0 means no trigger, so the threshold has no meaning and is disabled.
		nudValue.Enabled = cbType.SelectedIndex > 0
	End Sub

	''' <summary>
	''' Replaces the "unknown" text with the value string the base dialog passes in.
	''' </summary>
	Protected Overrides Sub OnNewValue(ValueText As String)
		lblCurrent.Text = ValueText
	End Sub

	''' <summary>
	''' The getter builds a new Trigger on each read, or Nothing for index 0; for example, index 2
	''' with 1.5 entered gives SameOrHigherRising at 1.5. The setter resets to 0 and index 0 on
	''' Nothing; a condition outside the four cases leaves the selection unchanged.
	''' </summary>
	Friend Property Trigger As TelviZa.Core.Trigger
		Get
			Dim t = New TelviZa.Core.Trigger()
			t.UnitValue = CDbl(nudValue.Value)
			Select Case cbType.SelectedIndex
				Case 0
					Return Nothing
				Case 1
					t.Condition = TelviZa.Core.TriggerCondition.SameOrHigherAlways
				Case 2
					t.Condition = TelviZa.Core.TriggerCondition.SameOrHigherRising
				Case 3
					t.Condition = TelviZa.Core.TriggerCondition.LowerAlways
				Case 4
					t.Condition = TelviZa.Core.TriggerCondition.LowerFalling
				Case Else
					Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
			End Select
			Return t
		End Get
		Set(value As TelviZa.Core.Trigger)
			If value Is Nothing Then
				nudValue.Value = 0D
				cbType.SelectedIndex = 0
				Exit Property
			End If

			nudValue.Value = CDec(value.UnitValue)

			Select Case value.Condition
				Case TelviZa.Core.TriggerCondition.SameOrHigherAlways
					cbType.SelectedIndex = 1
				Case TelviZa.Core.TriggerCondition.SameOrHigherRising
					cbType.SelectedIndex = 2
				Case TelviZa.Core.TriggerCondition.LowerAlways
					cbType.SelectedIndex = 3
				Case TelviZa.Core.TriggerCondition.LowerFalling
					cbType.SelectedIndex = 4
			End Select
		End Set
	End Property

	Private lblValue As New Label()
	Private WithEvents cbType As New ComboBox()
	Private nudValue As New NumericUpDown()
	Private lblCurrentText As New Label()
	Private lblCurrent As New Label()
End Class
End Namespace
