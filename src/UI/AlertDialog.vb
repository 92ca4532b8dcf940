' Lets the user pick a trigger condition and a threshold, shown next to the latest reading passed
' in through OnNewValue. The Trigger property converts between the controls and a Trigger object.
' Combo index 0 stands for no trigger (Nothing), indices 1 to 4 map to four TriggerCondition
' values, and the numeric box holds UnitValue. The combo's selection also enables or disables the
' numeric box.
Imports TelviZa.Core
Imports TelviZa.Devices
Imports System.Windows.Forms.AnchorStyles
Imports System.Windows.Forms.DockStyle

Namespace UI

    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class AlertDialog
        Inherits DialogBase

        Private lblValue As New Label
        Private nudValue As New NumericUpDown
        Private lblCurrentText As New Label
        Private lblCurrent As New Label
        Private WithEvents cbType As New ComboBox

        Friend Sub New()
            MyBase.New()
            Image = Helper.GetImage("Alarm_128.png")

            Text = App.L("TriggerDialogs.AlertTitle")
            Help = App.L("TriggerDialogs.AlertMessage")

            Controls.AddRange({lblValue, cbType, nudValue, lblCurrentText, lblCurrent})

            ' lblValue
            lblValue.AutoSize = True
            lblValue.Text = App.L("TriggerDialogs.Value")
            lblValue.Location = New Point(Helper.OPadX, Helper.OPadX + 2)

            ' cbType
            cbType.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            cbType.DropDownStyle = ComboBoxStyle.DropDownList
            ' Each non-empty line of the TriggerValues text becomes one item, so the line order
            ' must match the index mapping in the Trigger property, with the no-trigger entry
            ' first.
            cbType.Items.AddRange(App.L("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries))
            ' Changing from the initial -1 raises SelectedIndexChanged, so the numeric box starts
            ' out disabled.
            cbType.SelectedIndex = 0

            ' nudValue
            nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + Helper.IPadY, cbType.Width, cbType.Height)
            nudValue.DecimalPlaces = 6
            nudValue.TextAlign = HorizontalAlignment.Right
            ' The full Decimal range with six decimal places lets any threshold be entered without
            ' the control clamping it.
            nudValue.Minimum = Decimal.MinValue
            nudValue.Maximum = Decimal.MaxValue

            ' lblCurrentText
            lblCurrentText.AutoSize = True
            lblCurrentText.Text = App.L("TriggerDialogs.Current")
            lblCurrentText.Location = New Point(Helper.OPadX, nudValue.Bottom + Helper.IPadY)

            ' lblCurrent
            lblCurrent.AutoSize = True
            ' This text stays until OnNewValue supplies a reading.
            lblCurrent.Text = App.L("TriggerDialogs.Unknown")
            lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + Helper.IPadY)

            ApplyLayout()
        End Sub

        ''' <summary>
        ''' The threshold only matters when a condition other than index 0 is chosen.
        ''' </summary>
        Private Sub cbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbType.SelectedIndexChanged
            nudValue.Enabled = cbType.SelectedIndex > 0
        End Sub

        Protected Overrides Sub OnNewValue(ValueText As String)
            lblCurrent.Text = ValueText
        End Sub

        Friend Property Trigger As Trigger
            Get
                ' UnitValue is filled in before the condition is chosen, and for index 0 the
                ' object is discarded and Nothing is returned. For example, 2.5 with index 2 gives
                ' UnitValue 2.5 and SameOrHigherRising.
                Dim T As New Trigger
                T.UnitValue = CDbl(nudValue.Value)
                Select Case cbType.SelectedIndex
                    Case 0
                        T = Nothing
                    Case 1
                        T.Condition = TriggerCondition.SameOrHigherAlways
                    Case 2
                        T.Condition = TriggerCondition.SameOrHigherRising
                    Case 3
                        T.Condition = TriggerCondition.LowerAlways
                    Case 4
                        T.Condition = TriggerCondition.LowerFalling
                    Case Else
                        ' This is reached only if the item list has more than five entries and one
                        ' past index 4 is selected.
                        Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
                End Select
                Return T
            End Get
            Set(value As Trigger)
                ' Nothing resets the value to 0 and the selection to index 0, which disables the
                ' numeric box through the change handler.
                If value Is Nothing Then
                    nudValue.Value = 0
                    cbType.SelectedIndex = 0
                Else
                    nudValue.Value = CDec(value.UnitValue)
                    ' A condition outside these four leaves the combo's previous selection in
                    ' place, while the numeric value is still updated.
                    Select Case value.Condition
                        Case TriggerCondition.SameOrHigherAlways
                            cbType.SelectedIndex = 1
                        Case TriggerCondition.SameOrHigherRising
                            cbType.SelectedIndex = 2
                        Case TriggerCondition.LowerAlways
                            cbType.SelectedIndex = 3
                        Case TriggerCondition.LowerFalling
                            cbType.SelectedIndex = 4
                    End Select
                End If
            End Set
        End Property
    End Class

End Namespace
