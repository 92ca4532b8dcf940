' Runs a step-by-step troubleshooting wizard: an introduction, four instruction pages, a
' data-collection page, a report page, then closing. The nested StateMachine holds the current and
' previous state and raises StateChanged on each step. The handler swaps the view in the group box
' and sets the buttons, and it may step again from inside itself. The Collecting state starts
' TroubleshootReportModule, whose ReportCreated event, marshalled to the UI thread, stores the
' report and advances to ShowReport. Handlers on the module's shared events are removed in
' Dispose.
Namespace UI
Class TroubleshootReportDialog : Inherits DialogBase

	''' <summary>
	''' Moves one state at a time between Introduction and Finish. A step past either end is ignored
	''' and raises no event. The previous state is recorded so the handler can tell the direction of
	''' travel.
	''' </summary>
	Private Class StateMachine
		Private _CurrentState As TroubleshootReportDialog.State
		Private _PreviousState As TroubleshootReportDialog.State

		''' <summary>
		''' These bounds are 0 and 7, so the sentinel values at the ends of the Integer range always
		''' fall outside them.
		''' </summary>
		Private Const MinState As Integer = CInt(TroubleshootReportDialog.State.Introduction)
		Private Const MaxState As Integer = CInt(TroubleshootReportDialog.State.Finish)

		Private Delegate Sub StateChangedDelegate(Sender As Object, eArgs As EventArgs)
		Public Event StateChanged(Sender As Object, eArgs As EventArgs)

		''' <summary>
		''' Returns a sentinel instead of an invalid value: at Introduction, 0 - 1 = -1 is below 0,
		''' so OutOfLowerBounds is returned and the Previous button is disabled.
		''' </summary>
		ReadOnly Property StateBeforeCurrent As TroubleshootReportDialog.State
			Get
				Dim retState = CInt(_CurrentState) - 1
				If retState < MinState Then
					Return TroubleshootReportDialog.State.OutOfLowerBounds
				End If
				Return CType(retState, TroubleshootReportDialog.State)
			End Get
		End Property
		ReadOnly Property CurrentState As TroubleshootReportDialog.State
			Get
				Return _CurrentState
			End Get
		End Property
		''' <summary>
		''' At Finish, 7 + 1 = 8 is above 7, so OutOfUpperBounds is returned.
		''' </summary>
		ReadOnly Property StateAfterCurrent As TroubleshootReportDialog.State
			Get
				Dim retState = CInt(_CurrentState) + 1
				If retState > MaxState Then
					Return TroubleshootReportDialog.State.OutOfUpperBounds
				End If
				Return CType(retState, TroubleshootReportDialog.State)
			End Get
		End Property
		ReadOnly Property PreviousState As TroubleshootReportDialog.State
			Get
				Return _PreviousState
			End Get
		End Property

		''' <summary>
		''' Raises no event, so the dialog renders its first state itself. PreviousState starts as
		''' the default value 0, which is Introduction.
		''' </summary>
		Public Sub New(initState As TroubleshootReportDialog.State)
			_CurrentState = initState
		End Sub
		Public Sub StepForward()
			Dim target = CInt(_CurrentState)
			target += 1
			If target > MaxState Then
				Exit Sub
			End If
			_PreviousState = _CurrentState
			_CurrentState = CType(target, TroubleshootReportDialog.State)
			' The event is raised synchronously, so a handler that calls StepBackwards here causes
			' a nested StateChanged before this call returns.
			RaiseEvent StateChanged(Me, EventArgs.Empty)
		End Sub
		Public Sub StepBackwards()
			Dim target = CInt(_CurrentState)
			target -= 1
			If target < MinState Then
				Exit Sub
			End If
			_PreviousState = _CurrentState
			_CurrentState = CType(target, TroubleshootReportDialog.State)
			RaiseEvent StateChanged(Me, EventArgs.Empty)
		End Sub
	End Class

	Private Enum State
		OutOfLowerBounds = Integer.MinValue
		Introduction = 0
		Instruction1
		Instruction2
		Instruction3
		Instruction4
		Collecting
		ShowReport
		Finish
		OutOfUpperBounds = Integer.MaxValue
	End Enum

	Private WithEvents StateController As StateMachine
	''' <summary>
	''' Filled by Finished just before the step to ShowReport, which displays it.
	''' </summary>
	Private Report As String

	''' <summary>
	''' The width is 80 and the height is twice the outer vertical padding.
	''' </summary>
	Public StandardButtonSize As New System.Drawing.Size(80, Helper.OPadY*2)

	Private sIntroductionText As String
	Private sInstruction1Text As String
	Private sInstruction2Text As String
	Private sInstruction3Text As String
	Private sInstruction4Text As String

	Private GroupBoxTitle_Introduction As String
	Private GroupBoxTitle_Instruction1 As String
	Private GroupBoxTitle_Instruction2 As String
	Private GroupBoxTitle_Instruction3 As String
	Private GroupBoxTitle_Instruction4 As String
	Private GroupBoxTitle_Collecting As String
	Private GroupBoxTitle_Report As String

	Public Sub New()
		MyBase.New()
		' The module event is shared, so Dispose removes this handler to stop a closed dialog from
		' receiving it.
		AddHandler Core.TroubleshootReportModule.ReportCreated, AddressOf Finished
		Image = Helper.GetImage("Logger_128.png")
		Text = App.L("TroubleshootDialog.Title")
		' The localized help text uses {0} as a line break.
		Help = String.Format(App.L("TroubleshootDialog.Help"), vbCrLf)
		Controls.AddRange(New Control(){grpbxControls, btnPrev, btnNext})

		StateController = New StateMachine(State.Introduction)
		InitializeInstructionLabels()
		InitializeFormGui()
		InitializeGuiComponents()
		ApplyLayout()
		' The constructor sets the initial state without raising StateChanged, so the handler is
		' called once by hand to build the introduction page.
		StateController_StateChanged(Me, EventArgs.Empty)
	End Sub
	Private Sub InitializeInstructionLabels()
		sIntroductionText = App.L("TroubleshootDialog.Steps.0.Message")
		sInstruction1Text = String.Format(App.L("TroubleshootDialog.Steps.1.Message"), App.GetCleanSelectedModelName)
		sInstruction2Text = App.L("TroubleshootDialog.Steps.2.Message")
		sInstruction3Text = App.L("TroubleshootDialog.Steps.3.Message")
		sInstruction4Text = App.L("TroubleshootDialog.Steps.4.Message")

		GroupBoxTitle_Introduction = App.L("TroubleshootDialog.Steps.0.Header")
		GroupBoxTitle_Instruction1 = App.L("TroubleshootDialog.Steps.1.Header")
		GroupBoxTitle_Instruction2 = App.L("TroubleshootDialog.Steps.2.Header")
		GroupBoxTitle_Instruction3 = App.L("TroubleshootDialog.Steps.3.Header")
		GroupBoxTitle_Instruction4 = App.L("TroubleshootDialog.Steps.4.Header")
		GroupBoxTitle_Collecting = App.L("TroubleshootDialog.Steps.5.Header")
		GroupBoxTitle_Report = App.L("TroubleshootDialog.Steps.6.Header")
	End Sub
	Private Sub InitializeFormGui()
		' The base dialog's single button is relabelled Cancel; OnOk closes with
		' DialogResult.Cancel.
		OkOnly = True
		OkText = App.L("TroubleshootDialog.Cancel")
	End Sub
	Private Sub InitializeGuiComponents()
		grpbxControls.Size = New System.Drawing.Size(500, 250)
		grpbxControls.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY)
		grpbxControls.Text = App.L("TroubleshootDialog.Introduction")

		btnNext.Size = StandardButtonSize
		' Next is right-aligned with the group box, and Previous sits to its left with an OPadX
		' gap.
		btnNext.Location = New System.Drawing.Point(grpbxControls.Right - btnNext.Width, grpbxControls.Bottom + Helper.OPadY)
		btnNext.BackColor = System.Drawing.SystemColors.ButtonFace
		btnNext.UseVisualStyleBackColor = True
		btnNext.Text = App.L("TroubleshootDialog.Next")

		btnPrev.Size = StandardButtonSize
		btnPrev.Location = New System.Drawing.Point(btnNext.Left - btnPrev.Width - Helper.OPadX, grpbxControls.Bottom + Helper.OPadY)
		btnPrev.BackColor = System.Drawing.SystemColors.ButtonFace
		btnPrev.UseVisualStyleBackColor = True
		btnPrev.Text = App.L("TroubleshootDialog.Previous")
	End Sub

	''' <summary>
	''' Copies the child list with ToArray before disposing, because disposing a control removes it
	''' from the Controls collection being enumerated.
	''' </summary>
	Private Sub UpdateView(ByRef View As UserControl)
		' The group box shows exactly one view at a time; the view it replaces is disposed.
		For Each Old As Control In grpbxControls.Controls.Cast(Of Control)().ToArray()
			Old.Dispose()
		Next
		grpbxControls.Controls.Add(View)
	End Sub

	Private Sub StateController_StateChanged(ByVal sender As Object, ByVal eArgs As EventArgs) Handles StateController.StateChanged
		Dim CurrentState = StateController.CurrentState
		' These defaults come from the bounds alone; the cases below override them for special
		' states.
		btnPrev.Enabled = (StateController.StateBeforeCurrent <> State.OutOfLowerBounds)
		btnNext.Enabled = (StateController.StateAfterCurrent <> State.OutOfUpperBounds)
		Select Case CurrentState
			Case State.Introduction
				grpbxControls.Text = GroupBoxTitle_Introduction
				UpdateView(New InstructionView(grpbxControls, sIntroductionText))
				btnNext.Enabled = True
				btnNext.Text = App.L("TroubleshootDialog.Next")
			Case State.Instruction1
				grpbxControls.Text = GroupBoxTitle_Instruction1
				UpdateView(New InstructionView(grpbxControls, sInstruction1Text))
				btnNext.Text = App.L("TroubleshootDialog.Next")
			Case State.Instruction2
				grpbxControls.Text = GroupBoxTitle_Instruction2
				UpdateView(New InstructionView(grpbxControls, sInstruction2Text))
				btnNext.Text = App.L("TroubleshootDialog.Next")
			Case State.Instruction3
				grpbxControls.Text = GroupBoxTitle_Instruction3
				UpdateView(New InstructionView(grpbxControls, sInstruction3Text))
				btnNext.Text = App.L("TroubleshootDialog.Next")
			Case State.Instruction4
				grpbxControls.Text = GroupBoxTitle_Instruction4
				' Arriving forward from step 3 with no connection shows a warning and steps back;
				' the nested event then renders Instruction3 again. Arriving back from Collecting
				' skips this check.
				If (StateController.PreviousState = State.Instruction3) And (App.Connection Is Nothing) Then
					System.Windows.Forms.MessageBox.Show(App.L("TroubleshootDialog.Steps.4.DeviceNotConnected.Message"), App.L("TroubleshootDialog.Steps.4.DeviceNotConnected.Header"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
					StateController.StepBackwards()
				Else
					UpdateView(New InstructionView(grpbxControls, sInstruction4Text))
					btnNext.Text = App.L("TroubleshootDialog.Start")
				End If
			Case State.Collecting
				btnNext.Text = App.L("TroubleshootDialog.Next")
				' Only forward entry starts collection, with both buttons locked until the report
				' arrives. Going back from ShowReport lands here and steps back again, so the user
				' reaches Instruction4 (previous Collecting) and the progress page is skipped.
				If StateController.PreviousState = State.Instruction4 Then
					grpbxControls.Text = GroupBoxTitle_Collecting
					UpdateView(New ProgressView(grpbxControls))
					btnPrev.Enabled = False
					btnNext.Enabled = False
					CollectData()
				ElseIf StateController.PreviousState = State.ShowReport Then
					StateController.StepBackwards()
				End If
			Case State.ShowReport
				grpbxControls.Text = GroupBoxTitle_Report
				UpdateView(New ReportView(grpbxControls, Report))
				btnNext.Text = App.L("TroubleshootDialog.Finish")
			Case State.Finish
				' Reached by Next on the report page, whose button reads Finish.
				Me.Close()
		End Select
		' Lets pending window messages, such as the repaint of the new view, run before control
		' returns.
		System.Windows.Forms.Application.DoEvents()
	End Sub

	Private Sub btnNext_Click() Handles btnNext.Click
		StateController.StepForward()
	End Sub
	Private Sub btnPrev_Click() Handles btnPrev.Click
		StateController.StepBackwards()
	End Sub
	Protected Overrides Sub OnOk()
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	Private Sub CollectData()
		' Resets before starting so a second run begins from a fresh state; the result arrives
		' later through ReportCreated.
		Core.TroubleshootReportModule.Reset()
		Core.TroubleshootReportModule.Start()
	End Sub
	''' <summary>
	''' May be raised off the UI thread; Invoke re-enters on the UI thread. It reads the report and
	''' advances from Collecting to ShowReport.
	''' </summary>
	Private Sub Finished(sender As Object, e As EventArgs)
		If Me.InvokeRequired Then
			Me.Invoke(New EventHandler(AddressOf Finished), sender, e)
		Else
			Report = Core.TroubleshootReportModule.Report
			StateController.StepForward()
		End If
	End Sub
	Protected Overrides Sub Dispose(disposing As Boolean)
		RemoveHandler Core.TroubleshootReportModule.ReportCreated, AddressOf Finished
		MyBase.Dispose(disposing)
	End Sub
	Protected Overrides Sub DialogBase_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
		' Gives Next the focus so Enter moves the wizard forward.
		btnNext.Select()
	End Sub

	Private WithEvents grpbxControls As New System.Windows.Forms.GroupBox
	Private WithEvents btnNext As New Button()
	Private WithEvents btnPrev As New Button()
End Class

Friend Class InstructionView : Inherits UserControl
	''' <summary>
	''' Fills the parent group box minus the padding and shows the text in a borderless, read-only,
	''' wrapping text box.
	''' </summary>
	Public Sub New(ByRef Parent As GroupBox, Instruction As String)
		MyBase.New()

		Me.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY)
		Me.Size = New System.Drawing.Size(Parent.Width - 2 * Helper.OPadX, Parent.Height - 2 * Helper.OPadX)
		Me.BackColor = System.Drawing.Color.Transparent
		Me.Visible = True

		txtInstruction = New TextBox()

		With txtInstruction
			.ReadOnly = True
			.AcceptsTab = False
			.Multiline = True
			.WordWrap = True
			.AutoSize = False

			.Location = New Point(1, Helper.IPadY)
			.Size = New Size(Width - 2 * Helper.OPadX, Height - 2 * Helper.OPadX)
			.BackColor = SystemColors.Window
			.BorderStyle = BorderStyle.None
			.Visible = True
			.Text = Instruction
		End With
		Controls.Add(txtInstruction)
	End Sub

	Private txtInstruction As TextBox
End Class

''' <summary>
''' Shows a progress bar driven by the module's shared TimerTick event. The bar is set to Maximum
''' minus the tick count, so with Maximum 10 and a tick count of 3 it shows 7, and it fills as the
''' count falls.
''' </summary>
Public Class ProgressView : Inherits UserControl
	Private Delegate Sub TroubleshootModule_OnTimerTick_Delegate(sender As Object, args As Core.TroubleshootReportModule.TimerCurrentTickCountEvent)

	Public Sub New(ByRef Parent As GroupBox)
		MyBase.New()

		Me.Location = New System.Drawing.Point(Helper.OPadX, Helper.OPadY)
		Me.Size = New System.Drawing.Size(Parent.Width - 2 * Helper.OPadX, Parent.Height - 2 * Helper.OPadX)
		Me.BackColor = System.Drawing.Color.Transparent
		Me.Visible = True
		AddHandler Core.TroubleshootReportModule.TimerTick, AddressOf TroubleshootReportModule_OnTimerTick

		Me.Controls.Add(lblPlsWait)
		Me.Controls.Add(pbProgress)

		lblPlsWait.Location = New Point(Helper.OPadX, Helper.OPadY)
		lblPlsWait.AutoSize = True
		lblPlsWait.Text = App.L("TroubleshootDialog.Steps.5.Message")

		pbProgress.Location = New Point(lblPlsWait.Location.X, lblPlsWait.Bottom + Helper.IPadY)
		pbProgress.Size = New Size(Width - 2 * Helper.OPadX, pbProgress.PreferredSize.Height)
		pbProgress.Maximum = Core.TroubleshootReportModule.StandardRepeatCount
	End Sub

	Private Sub TroubleshootReportModule_OnTimerTick(sender As Object, args As Core.TroubleshootReportModule.TimerCurrentTickCountEvent)
		' Tick events may come from another thread, so the call is marshalled to the UI thread
		' before the bar is touched.
		If Me.InvokeRequired Then
			Me.Invoke(New TroubleshootModule_OnTimerTick_Delegate(AddressOf TroubleshootReportModule_OnTimerTick), sender, args)
		Else
			pbProgress.Value = pbProgress.Maximum - args.CurrentTickCount
		End If
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		' UpdateView disposes this view when the page changes, which detaches it from the shared
		' event so it stops receiving updates.
		RemoveHandler Core.TroubleshootReportModule.TimerTick, AddressOf TroubleshootReportModule_OnTimerTick
		MyBase.Dispose(disposing)
	End Sub

	Private WithEvents pbProgress As New ProgressBar()
	Private WithEvents lblPlsWait As New Label()
End Class
End Namespace
