' Builds a dialog that configures and controls logging on the device in App.SelectedDevice, which
' is cast to TelviZa_4075. The constructor lays out a storage list, a trackbar and numeric box for
' each of the sample count and the interval, a duration label and three buttons, each placed
' relative to earlier controls and scaled by Helper.MulX and Helper.MulY. Each trackbar and its
' numeric box copy values to one another, and every change calls UpdateInfo to refresh the
' estimated log duration. Apply sends the settings as one LogInfo, while Start and Stop pass only
' whether the first storage entry is selected.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports TelviZa.Devices

#End Region

Namespace UI

	<ComVisible(False)>
	Friend NotInheritable Class P4075LoggingDialog : Inherits DialogBase

#Region "Additional Controls"

		Private lblStorage As New Label
		Private WithEvents cboStorage As New ComboBox

		Private lblSamples As New Label
		''' <summary>
		''' WithEvents is what lets the Handles clauses below bind to these controls.
		''' </summary>
		Private WithEvents tbSamples As New TrackBar
		Private WithEvents nudSamples As New NumericUpDown

		Private lblInterval As New Label
		Private WithEvents tbInterval As New TrackBar
		Private WithEvents nudInterval As New NumericUpDown

		Private lblResult As New Label

		Private WithEvents btnApply As New Button
		Private WithEvents btnStart As New Button
		Private WithEvents btnStop As New Button

#End Region

#Region "Constructor"

		Friend Sub New()
			Image = Helper.GetImage("Logger_128.png")
			Text = App.L("Devices.TelviZa4075.Logging.Title")
			Help = App.L("Devices.TelviZa4075.Logging.Message")

			Controls.AddRange({lblStorage, cboStorage, lblSamples, tbSamples, nudSamples, lblInterval, tbInterval, nudInterval, lblResult, btnApply, btnStart, btnStop})

			With lblStorage
				.AutoSize = True
				.Text = App.L("Devices.TelviZa4075.Logging.Storage")
				.Location = New Point(Helper.OPadX, Helper.OPadX + 2)
			End With
			With cboStorage
				.Bounds = New Rectangle(CInt(140.0F * Helper.MulX), Helper.OPadY, CInt(210.0F * Helper.MulX), CInt(21.0F * Helper.MulY))
				.DropDownStyle = ComboBoxStyle.DropDownList
				' The localized list is split on CR and LF separately, so RemoveEmptyEntries drops
				' the blank item each CRLF would leave; the order of entries must match the index
				' mapping in btnApply_Click.
				.Items.AddRange(App.L("Devices.TelviZa4075.Logging.Storages").Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
				.SelectedIndex = 0
			End With

			With lblSamples
				.AutoSize = True
				.Text = App.L("Devices.TelviZa4075.Logging.Samples")
				.Location = New Point(lblStorage.Left, cboStorage.Bottom + Helper.IPadY)
			End With
			With tbSamples
				' The trackbar starts 8 scaled pixels left of the combo and its box ends exactly
				' at the combo's right edge; with MulX = 1 and a combo spanning 140–350, the
				' trackbar spans 132–298 and the box overlaps its last 8 pixels.
				.Bounds = New Rectangle(cboStorage.Left - CInt(8.0F * Helper.MulX), lblSamples.Top, cboStorage.Width - CInt(60.0F * Helper.MulX) + CInt(16.0F * Helper.MulX), cboStorage.Height)
			End With
			With nudSamples
				.Bounds = New Rectangle(tbSamples.Right - CInt(8.0F * Helper.MulX) + Helper.IPadX, lblSamples.Top, CInt(60.0F * Helper.MulX) - Helper.IPadX, cboStorage.Height)
				.TextAlign = HorizontalAlignment.Right
			End With

			' These limits equal the index-0 case of cboStorage_SelectedIndexChanged, matching the
			' initial selection.
			tbSamples.Minimum = 1
			tbSamples.Maximum = 31424
			tbSamples.TickStyle = TickStyle.None

			nudSamples.Minimum = 1
			nudSamples.Maximum = 31424L

			With lblInterval
				.AutoSize = True
				.Text = App.L("Devices.TelviZa4075.Logging.Interval")
				.Location = New Point(lblStorage.Left, nudSamples.Bottom + Helper.IPadY)
			End With
			With tbInterval
				.Bounds = New Rectangle(tbSamples.Left, lblInterval.Top, tbSamples.Width, cboStorage.Height)
			End With
			With nudInterval
				.Bounds = New Rectangle(nudSamples.Left, lblInterval.Top, nudSamples.Width, cboStorage.Height)
				.TextAlign = HorizontalAlignment.Right
			End With

			tbInterval.Minimum = 1
			tbInterval.Maximum = 65535
			tbInterval.TickStyle = TickStyle.None

			nudInterval.Minimum = 1
			nudInterval.Maximum = 65535L

			With lblResult
				.AutoSize = True
				' The arguments are hours, minutes and seconds, as in UpdateInfo; 0, 0, 1 is the
				' duration for the minimum of one sample at an interval of one.
				.Text = String.Format(App.ICul, App.L("Devices.TelviZa4075.Logging.Result"), 0, 0, 1)
				.Location = New Point(lblStorage.Left, nudInterval.Bottom + Helper.IPadY)
			End With

			tbInterval.BringToFront()
			lblResult.BringToFront()

			' The numeric boxes overlap the wider trackbars, so they are raised last to stay
			' clickable.
			nudInterval.BringToFront()
			nudSamples.BringToFront()

			' Integer division; a span of 8 to 350 gives 114 per button, and the two IPadX gaps
			' make the row slightly wider than the span.
			Dim ButtonWidth As Integer = (cboStorage.Right - lblStorage.Left) \ 3

			With btnApply
				.Bounds = New Rectangle(lblStorage.Left, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
				.Text = App.L("Devices.TelviZa4075.Logging.Apply")
				.BackColor = SystemColors.Control
				.UseVisualStyleBackColor = True
			End With
			With btnStart
				.Bounds = New Rectangle(btnApply.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
				.Text = App.L("Devices.TelviZa4075.Logging.Start")
				.BackColor = SystemColors.Control
				.UseVisualStyleBackColor = True
			End With
			With btnStop
				.Bounds = New Rectangle(btnStart.Right + Helper.IPadX, lblResult.Bottom + Helper.IPadY, ButtonWidth, btnApply.Height)
				.Text = App.L("Devices.TelviZa4075.Logging.Stop")
				.BackColor = SystemColors.Control
				.UseVisualStyleBackColor = True
			End With

			OkOnly = True

			ApplyLayout()
		End Sub

#End Region

#Region "Event Handler"

		Private Sub cboStorage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboStorage.SelectedIndexChanged
			' Only the sample limit depends on storage: 31424 for the first entry and 65535
			' otherwise. Lowering Maximum below the current value clamps it, which raises
			' ValueChanged and resyncs the partner control.
			If cboStorage.SelectedIndex = 0 Then
				tbSamples.Maximum = 31424
				nudSamples.Maximum = 31424L

				tbInterval.Maximum = 65535
				nudInterval.Maximum = 65535L
			Else
				tbSamples.Maximum = 65535
				nudSamples.Maximum = 65535L

				tbInterval.Maximum = 65535
				nudInterval.Maximum = 65535L
			End If
		End Sub

		''' <summary>
		''' The mirrored handlers stop recursing because assigning a control its current value
		''' raises no further ValueChanged.
		''' </summary>
		Private Sub tbSamples_ValueChanged_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles tbSamples.ValueChanged, tbSamples.Scroll
			nudSamples.Value = tbSamples.Value
			UpdateInfo()
		End Sub

		Private Sub nudSamples_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudSamples.ValueChanged
			tbSamples.Value = Convert.ToInt32(nudSamples.Value)
			UpdateInfo()
		End Sub

		Private Sub tbInterval_ValueChanged_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles tbInterval.ValueChanged, tbInterval.Scroll
			nudInterval.Value = tbInterval.Value
			UpdateInfo()
		End Sub

		Private Sub nudInterval_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudInterval.ValueChanged
			tbInterval.Value = Convert.ToInt32(nudInterval.Value)
			UpdateInfo()
		End Sub

		Private Sub btnApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApply.Click
			Try
				Dim dev As TelviZa_4075 = CType(App.SelectedDevice, TelviZa_4075)
				Dim li As TelviZa_4075.LogInfo = Nothing

				' An index outside 0–2 leaves Target at whatever li already holds.
				Select Case cboStorage.SelectedIndex
					Case 0
						li.Target = TelviZa_4075.LoggingTarget.Internal
					Case 1
						li.Target = TelviZa_4075.LoggingTarget.ExternalSD
					Case 2
						li.Target = TelviZa_4075.LoggingTarget.ExternalUSB
				End Select
				' Both limits stop at 65535, so these UInt16 conversions fit.
				li.Interval = Convert.ToUInt16(nudInterval.Value)
				li.Samples = Convert.ToUInt16(nudSamples.Value)

				dev.LoggingConfig = li

				MsgBox(App.L("Devices.TelviZa4075.Logging.ApplyOk"), MsgBoxStyle.Information)
			Catch
				Throw
			End Try
		End Sub

		Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
			Try
				' True is passed for the first storage entry only; the SD and USB entries both
				' pass False.
				CType(App.SelectedDevice, TelviZa_4075).StartLog( cboStorage.SelectedIndex = 0 )
				MsgBox(App.L("Devices.TelviZa4075.Logging.StartOk"), MsgBoxStyle.Information)
			Catch
				Throw
			End Try
		End Sub

		Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
			Try
				' Uses the same selection rule as Start, so stopping targets what is currently
				' selected, not what logging was started with.
				CType(App.SelectedDevice, TelviZa_4075).StopLog( cboStorage.SelectedIndex = 0 )
				MsgBox(App.L("Devices.TelviZa4075.Logging.StopOk"), MsgBoxStyle.Information)
			Catch
				Throw
			End Try
		End Sub

#End Region

#Region "Private Methods"

		Private Sub UpdateInfo()
			' Duration in seconds is samples times interval. For example, 100 × 60 = 6000 s shows
			' as 1, 40, 0.
			Dim LogDuration As TimeSpan = TimeSpan.FromSeconds(Convert.ToDouble(nudSamples.Value * nudInterval.Value))
			' Flooring TotalHours keeps hours from wrapping at a day: 31424 × 10 = 314240 s shows
			' as 87 h 17 m 20 s.
			Me.lblResult.Text = String.Format(App.ICul, App.L("Devices.TelviZa4075.Logging.Result"), Math.Floor(LogDuration.TotalHours), LogDuration.Minutes, LogDuration.Seconds)
		End Sub

#End Region

	End Class

End Namespace
