' Draws one series of measured values as a filled line chart, with a value legend on the left,
' drag-to-zoom detail views, a hover tooltip and a context menu for scale, time range, quality and
' image export. Update is the entry point. It rebuilds the bordered background when the size
' changes or a redraw is forced, and picks ChartData from App.Data (all of it, the last DataRange,
' or a zoomed region). When the value range or size requires it, it recomputes legend values and
' layout through PrepareLegend and CreateLegend, then sets PtWidth and renders the curve into
' ChartImage. OnPaint only copies the cached background, chart and legend bitmaps and paints the
' selection band, details header and tooltip over them. PrepareLegend must run before CreateChart,
' because it sets ChartBounds, LegendPositions and MinToUse/MaxToUse, which GetYPos and the chart
' drawing read.
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class ChartControl
	Inherits Control

#Region " private constants "
	Private Const LineWidth As Single = 2.0F
	Private Const GridWidth As Single = 1.0F
	Private Const HalfBorderWidth As Single = BorderWidth / 2.0F
	''' <summary>
	''' With BorderWidth 1, HalfBorderWidth is 0.5, and converting it to Integer rounds to even,
	''' which gives 0.
	''' </summary>
	Private Const HalfBorderWidthInt As Integer = HalfBorderWidth
#Region " private colors "
	Private Shared ReadOnly ZeroColor As Color = Color.Gray
	Private Shared ReadOnly VoltColor As Color = Color.Blue
	Private Shared ReadOnly AmpereColor As Color = Color.Red
	Private Shared ReadOnly OtherColor As Color = Color.Green
	Private Shared ReadOnly MouseLineColor As Color = Color.Gray
	Private Shared ReadOnly GridLineColor As Color = Color.LightGray
#End Region
#Region " private pens/brushes "
	''' <summary>
	''' Pens and brushes are shared by every instance and live for the whole process, so nothing
	''' here disposes them.
	''' </summary>
	Private Shared ReadOnly ZeroPen As Pen = New Pen(ZeroColor, GridWidth)
	Private Shared ReadOnly VoltPen As Pen = New Pen(VoltColor, LineWidth)
	Private Shared ReadOnly AmperePen As Pen = New Pen(AmpereColor, LineWidth)
	Private Shared ReadOnly OtherPen As Pen = New Pen(OtherColor, LineWidth)
	Private Shared ReadOnly MouseLinePen As Pen = New Pen(MouseLineColor, GridWidth) With {.DashStyle = Drawing2D.DashStyle.Dot}
	Private Shared ReadOnly GridLinePen As Pen = New Pen(GridLineColor, GridWidth)
	''' <summary>
	''' Per instance, because its gradient rectangle is this control's ChartBounds; SetupFillBrush
	''' replaces it whenever the chart bitmap changes size.
	''' </summary>
	Private FillBrush As LinearGradientBrush
#Region " private brush colors "
	''' <summary>
	''' Shared fields initialise in declaration order, so the pens above already exist here. Worked
	''' values: blue (0,0,255) gives Max (170,170,255) and Min (204,204,255); red gives Max
	''' (255,170,170) and Min (255,204,204); green (0,128,0) gives Max (170,213,170) and Min
	''' (204,230,204).
	''' </summary>
	Private Shared ReadOnly VoltColorMax As Color = LightColorMax(VoltPen.Color)
	Private Shared ReadOnly VoltColorMin As Color = LightColorMin(VoltPen.Color)
	Private Shared ReadOnly AmpereColorMax As Color = LightColorMax(AmperePen.Color)
	Private Shared ReadOnly AmpereColorMin As Color = LightColorMin(AmperePen.Color)
	Private Shared ReadOnly OtherColorMax As Color = LightColorMax(OtherPen.Color)
	Private Shared ReadOnly OtherColorMin As Color = LightColorMin(OtherPen.Color)
#End Region
#End Region
#End Region

#Region " private members: chart variables "
	''' <summary>
	''' Horizontal pixels per sample, set in Update. It stays 0 until the first successful Update,
	''' which OnMouseUp checks before dividing by it.
	''' </summary>
	Private PtWidth As Double
	''' <summary>
	''' Control-coordinate area to the right of the legend, set by PrepareLegend; ChartImage is
	''' drawn into exactly this rectangle.
	''' </summary>
	Private ChartBounds As Rectangle
	Private ChartImage As Bitmap
	''' <summary>
	''' Either App.Data, its tail for the chosen DataRange, or a region picked by dragging while
	''' IsInDetail is true.
	''' </summary>
	Private ChartData As Core.DataStore
#End Region

#Region " private members: selection variables "
	Private WithEvents RefreshTimer As New Windows.Forms.Timer With {.Interval = 50}
	Friend Event DetailsViewChanged As EventHandler(Of DetailsViewChangedEventArgs)
	''' <summary>
	''' IsMouseDown is true during a left-button drag that began inside the chart. IsInDetail stays
	''' true from a completed drag until the detail view is closed from the menu.
	''' </summary>
	Private IsMouseDown, IsInDetail As Boolean
	''' <summary>
	''' X positions of the drag in control pixels; the end follows the mouse while the button is
	''' held.
	''' </summary>
	Private MouseDownStart, MouseDownEnd As Integer
	''' <summary>
	''' True while the context menu is up and for one second after it closes; mouse presses and
	''' releases are ignored meanwhile.
	''' </summary>
	Private ContextOpen As Boolean
	Private ShowTooltips As Boolean = True
	''' <summary>
	''' Screen coordinates from Control.MousePosition, compared on each timer tick.
	''' </summary>
	Private LastMousePosition As Point
#End Region

#Region " private members: legend variables "
	''' <summary>
	''' Only ever enlarged in PrepareLegend, so the legend keeps the width of the widest label
	''' measured so far.
	''' </summary>
	Private LegendTextMaxDimension As Size
	Private LegendBounds As Rectangle
	Private LegendImage As Bitmap
	''' <summary>
	''' Parallel arrays with one entry per legend label, sorted from the largest value (index 0, at
	''' the top) down.
	''' </summary>
	Private LegendValues() As Double
	Private LegendTexts() As String
	Private LegendPositions() As Single
#End Region

#Region " private members: quality/layout variables "
	Private Const BorderWidth As Single = 1.0F
	Private Const TextContrast As Integer = 10
	''' <summary>
	''' Starts as Normal, the enum's first member.
	''' </summary>
	Private Quality As QualityMode

	Private ControlBackground As Bitmap
	''' <summary>
	''' Value range the Y mapping uses; MaxNumToUse is the largest finite value, used when the
	''' maximum is not a number. DestroyContent sets them to extremes so the next Update rebuilds
	''' the legend.
	''' </summary>
	Private MinToUse, MaxToUse, MaxNumToUse As Double
	Private LastSize As Size
#End Region

#Region " private members for synchronisation/threading "
	''' <summary>
	''' One lock per cached bitmap, held while it is replaced or drawn, so OnPaint never draws a
	''' bitmap that is being disposed.
	''' </summary>
	Private BackLock As New Object()
	Private LegendLock As New Object()
	Private ChartLock As New Object()
#End Region

#Region " private members: contextmenu "
	Private WithEvents Context As New ContextMenu
	Private WithEvents ContextCloseDetail As New MenuItem
	Private WithEvents ContextAutoScale As New MenuItem
	Private WithEvents ContextShow As New MenuItem
	Private WithEvents ContextShowAll As New MenuItem
	Private WithEvents ContextShowLastMin As New MenuItem
	Private WithEvents ContextShowLast10Min As New MenuItem
	Private WithEvents ContextShowLast30Min As New MenuItem
	Private ContextSeparator1 As New MenuItem
	Private WithEvents ContextQuality As New MenuItem
	Private WithEvents ContextQualityLow As New MenuItem
	Private WithEvents ContextQualityNormal As New MenuItem
	Private WithEvents ContextQualityHigh As New MenuItem
	Private ContextSeparator2 As New MenuItem
	Private WithEvents ContextShowTooltips As New MenuItem
	Private ContextSeparator3 As New MenuItem
	Private WithEvents ContextCopyImage As New MenuItem
	Private WithEvents ContextSaveImage As New MenuItem
#End Region

#Region " Constructor "
	Friend Sub New()
		' Construction is refused unless the caller is this same assembly.
		If (Not Reflection.Assembly.GetCallingAssembly() Is Reflection.Assembly.GetExecutingAssembly()) Then _
			Throw New InvalidProgramException()
		' These styles make WinForms double-buffer OnPaint and repaint the whole control on
		' resize. Mono's double buffer drops 24bpp images and SourceCopy drawing, so there the
		' chart paints straight onto the control.
		Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
		Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, OS.Runtime <> OS.Runtimes.Mono)
		Me.SetStyle(ControlStyles.ResizeRedraw, True)
		Me.SetStyle(ControlStyles.UserPaint, True)
		Me.Cursor = Cursors.Cross
		' Fills every menu caption from the localisation lookup; it can be called again to relabel
		' the menu.
		Me.SetText()
		Me.ContextCloseDetail.Visible = False
		Me.ContextShow.MenuItems.AddRange(New MenuItem() {Me.ContextShowAll, Me.ContextShowLastMin, Me.ContextShowLast10Min, Me.ContextShowLast30Min})
		Me.ContextSeparator1.Text = "-"
		Me.ContextQualityNormal.Checked = True
		Me.ContextQuality.MenuItems.AddRange(New MenuItem() {Me.ContextQualityHigh, Me.ContextQualityNormal, Me.ContextQualityLow})
		Me.ContextSeparator2.Text = "-"
		Me.ContextShowTooltips.Checked = Me.ShowTooltips
		Me.ContextSeparator3.Text = "-"
		' Items appear in this order; the "-" captions set earlier render as separators.
		Me.Context.MenuItems.AddRange(New MenuItem() {Me.ContextCloseDetail, Me.ContextAutoScale, Me.ContextShow, Me.ContextSeparator1, Me.ContextQuality, Me.ContextSeparator2, Me.ContextShowTooltips, Me.ContextSeparator3, Me.ContextCopyImage, Me.ContextSaveImage})
		Me.ContextMenu = Me.Context
		' Checked means the scale follows the data; unchecking happens only through the scale
		' dialog.
		Me.ContextAutoScale.Checked = True
	End Sub
#End Region

#Region " Methods: language support "
	''' <summary>
	''' Each caption comes from App.L by its resource key, so changing the language only needs this
	''' method called again.
	''' </summary>
	Friend Sub SetText()
		Me.ContextCloseDetail.Text = App.L("ChartControl.Context.CloseDetail")
		Me.ContextAutoScale.Text = App.L("ChartControl.Context.AutoScale")
		Me.ContextShow.Text = App.L("ChartControl.Context.Show")
		Me.ContextShowAll.Text = App.L("ChartControl.Context.ShowAll")
		Me.ContextShowLastMin.Text = App.L("ChartControl.Context.LastMinute")
		Me.ContextShowLast10Min.Text = App.L("ChartControl.Context.Last10minutes")
		Me.ContextShowLast30Min.Text = App.L("ChartControl.Context.Last30minutes")
		Me.ContextQuality.Text = App.L("ChartControl.Context.Quality")
		Me.ContextQualityHigh.Text = App.L("ChartControl.Context.QualityHigh")
		Me.ContextQualityNormal.Text = App.L("ChartControl.Context.QualityNormal")
		Me.ContextQualityLow.Text = App.L("ChartControl.Context.QualityLow")
		Me.ContextShowTooltips.Text = App.L("ChartControl.Context.ShowTooltips")
		Me.ContextCopyImage.Text = App.L("ChartControl.Context.CopyImage")
		Me.ContextSaveImage.Text = App.L("ChartControl.Context.SaveImage")
	End Sub
#End Region

#Region " Events core "
	Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
		MyBase.OnSizeChanged(e)
		' The size now differs from LastSize, so Update rebuilds the background, legend layout and
		' chart for the new size.
		Me.Update()
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		' All cached bitmaps are opaque 24bpp images drawn at their own size, so plain copy with
		' no blending or filtering is enough. Mono's copy also clears the clip outside each image,
		' so there they are blended, which gives the same pixels.
		If OS.Runtime <> OS.Runtimes.Mono Then e.Graphics.CompositingMode = CompositingMode.SourceCopy
		' The bitmaps are drawn into rectangles of their own size, so no smoothing filter is
		' needed.
		e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
		' Drawing order is background, chart, legend, then the overlays; each overlay switches to
		' SourceOver to blend and then sets SourceCopy again.
		If (Not Me.ControlBackground Is Nothing) Then
			SyncLock (Me.BackLock)
				e.Graphics.DrawImage(Me.ControlBackground, 0, 0, Me.Width, Me.Height)
			End SyncLock
		End If
		If (Not Me.ChartImage Is Nothing) Then
			SyncLock (Me.ChartLock)
				e.Graphics.DrawImage(Me.ChartImage, Me.ChartBounds.X, Me.ChartBounds.Y, Me.ChartBounds.Width, Me.ChartBounds.Height)
			End SyncLock
		End If
		If (Not Me.LegendImage Is Nothing) Then
			SyncLock (Me.LegendLock)
				e.Graphics.DrawImage(Me.LegendImage, Me.LegendBounds.X, Me.LegendBounds.Y, Me.LegendBounds.Width, Me.LegendBounds.Height)
			End SyncLock
		End If
		Me.DrawSelection(e.Graphics)
		Me.DrawDetailsText(e.Graphics)
		' The tooltip is drawn only on the .NET runtime, only when the owner has set Form, only
		' when that form is the active window, and only while tooltips are enabled.
		If (Not Me.Form Is Nothing AndAlso OS.Runtime = OS.Runtimes.DotNet AndAlso Me.Form.Handle = NativeMethods.GetActiveWindow() AndAlso Me.ShowTooltips) Then
			Me.DrawTooltip(e.Graphics)
		End If
	End Sub
#End Region

#Region " chart generation "
	''' <summary>
	''' Renders ChartData into ChartImage, using chart-local coordinates that start at 0,0. The
	''' bitmap is kept while its size matches ChartBounds; otherwise it is replaced and the fill
	''' brush is rebuilt for the new bounds.
	''' </summary>
	Private Sub CreateChart()
		If (Me.ChartImage Is Nothing OrElse Me.ChartImage.Size <> Me.ChartBounds.Size) Then
			If (Not Me.ChartImage Is Nothing) Then Me.ChartImage.Dispose()
			Me.ChartImage = New Bitmap(Me.ChartBounds.Width, Me.ChartBounds.Height, Imaging.PixelFormat.Format24bppRgb)
			Me.SetupFillBrush()
		End If
		Using g As Graphics = Graphics.FromImage(Me.ChartImage)
			g.Clear(ChartControl.BackgroundColor)
			Dim LineStep As Integer
			If (Me.Quality = QualityMode.HQ) Then
				LineStep = 1
			Else
				' Outside HQ the samples are thinned to about two per pixel column. For example,
				' 10000 samples in a 400-pixel chart give 10000 \ 800 = 12, so every 12th sample
				' is plotted.
				LineStep = ((Me.ChartData.Items.Count) \ (Me.ChartBounds.Width * 2))
				If (LineStep < 1) Then LineStep = 1
			End If
			' Sized Count \ LineStep. With 10000 samples and step 12 that is 833 slots, and the
			' loop fills indexes 0 to 832 (i up to 9984).
			Dim Points(0 To (Me.ChartData.Count \ LineStep) - 1) As PointF
			For i As Integer = 0 To Me.ChartData.Count - LineStep Step LineStep
				' X uses the real sample index times PtWidth, so thinning drops points without
				' shifting them in time.
				Points(i \ LineStep) = New PointF(i * Me.PtWidth, Me.GetYPos(Me.ChartData.Items(i).UnitValue))
			Next
			' Y of the value 0, rounded to a whole pixel. It closes the filled area and places the
			' zero line.
			Dim ZeroPos As Integer = GetYPos(0)
			If (Quality <> QualityMode.LQ) Then
				g.SmoothingMode = SmoothingMode.AntiAlias
			Else
				g.SmoothingMode = SmoothingMode.None
			End If
			Using gp As New GraphicsPath
				gp.AddLines(Points)

				If (Quality <> QualityMode.LQ) Then
					If (Me.FillBrush Is Nothing) Then Me.SetupFillBrush()
					' A copy of the curve is closed back along the zero line, so the fill covers
					' the area between the curve and zero while the stroked curve stays open.
					Using gp2 As GraphicsPath = DirectCast(gp.Clone(), GraphicsPath)
						' When zero sits on the lowest plotted row (Height - 2, which GetYPos
						' gives for the minimum), the fill is extended 2 pixels so it reaches the
						' bottom edge.
						If (ZeroPos = ChartBounds.Height - 2.0F) Then
							gp2.AddLine(Me.ChartBounds.Width, ZeroPos + 2.0F, 0, ZeroPos + 2.0F)
						Else
							gp2.AddLine(Me.ChartBounds.Width, ZeroPos, 0, ZeroPos)
						End If
						gp2.CloseAllFigures()
						' The zero line is the lightest point of the fill blend, whose positions
						' run over the brush's height, ChartBounds.Height. Clamping keeps that
						' stop a few pixels inside the chart, so it stays between 0 and 1.
						Dim ZeroPosClipped As Integer = ZeroPos
						If (ZeroPosClipped < 3) Then ZeroPosClipped = 3
						If (ZeroPosClipped > Me.ChartBounds.Height - 3) Then ZeroPosClipped = Me.ChartBounds.Height - 3
						' The darker Max colour sits at both ends and the lighter Min colour at
						' the zero line. For example, with Height 300 and ZeroPos 150 the middle
						' stop is 0.5, and ZeroPos -40 is clamped to 3, giving 0.01. The colours
						' are chosen from the unit of the first sample: "V", "A" or anything else.
						Select Case (Me.ChartData.Items(0).Unit)
							Case "V"
								Me.FillBrush.InterpolationColors = New ColorBlend() With { _
									.Colors = New Color() {Me.VoltColorMax, Me.VoltColorMin, Me.VoltColorMax}, _
									.Positions = New Single() {0, ZeroPosClipped / Me.ChartBounds.Height, 1} _
								}
							Case "A"
								Me.FillBrush.InterpolationColors = New ColorBlend() With { _
									.Colors = New Color() {Me.AmpereColorMax, Me.AmpereColorMin, Me.AmpereColorMax}, _
									.Positions = New Single() {0, ZeroPosClipped / Me.ChartBounds.Height, 1} _
								}
							Case Else
								Me.FillBrush.InterpolationColors = New ColorBlend() With { _
									.Colors = New Color() {Me.OtherColorMax, Me.OtherColorMin, Me.OtherColorMax}, _
									.Positions = New Single() {0, ZeroPosClipped / Me.ChartBounds.Height, 1} _
								}
						End Select
						' The fill is drawn before the stroke so the curve stays on top of it.
						g.FillPath(Me.FillBrush, gp2)
					End Using
				End If

				Select Case (Me.ChartData.Items(0).Unit)
					Case "V"
						g.DrawPath(ChartControl.VoltPen, gp)
					Case "A"
						g.DrawPath(ChartControl.AmperePen, gp)
					Case Else
						g.DrawPath(ChartControl.OtherPen, gp)
				End Select
			End Using
			' Grid and zero lines are drawn without antialiasing, after the curve, so they stay
			' one crisp pixel wide over the fill.
			g.SmoothingMode = SmoothingMode.None
			Me.DrawGridLines(g)
			' The zero line is drawn only when it falls clearly inside the chart, away from the
			' border rows.
			If (ZeroPos > 3 AndAlso ZeroPos < ChartBounds.Height - 6) Then
				g.DrawLine(ChartControl.ZeroPen, 0, ZeroPos, Me.ChartBounds.Width, ZeroPos)
			End If
		End Using
	End Sub

	''' <summary>
	''' Mixes each channel with four parts of white: (c + 1024) \ 5 maps 0 to 204 and 255 to 255.
	''' Alpha is kept.
	''' </summary>
	Private Shared Function LightColorMin(ByVal Color As Color) As Color
		Dim Alpha As Byte = Color.A
		Dim R As Integer = (Color.R + 1024) \ 5
		Dim G As Integer = (Color.G + 1024) \ 5
		Dim B As Integer = (Color.B + 1024) \ 5
		Return Drawing.Color.FromArgb(Alpha, R, G, B)
	End Function

	''' <summary>
	''' Mixes each channel with two parts of white, giving a darker tint than LightColorMin: (c +
	''' 512) \ 3 maps 0 to 170 and 255 to 255.
	''' </summary>
	Private Shared Function LightColorMax(ByVal Color As Color) As Color
		Dim Alpha As Byte = Color.A
		Dim R As Integer = (Color.R + 512) \ 3
		Dim G As Integer = (Color.G + 512) \ 3
		Dim B As Integer = (Color.B + 512) \ 3
		Return Drawing.Color.FromArgb(Alpha, R, G, B)
	End Function

	''' <summary>
	''' The unit is read from App.Data, not ChartData. The two colours given here are replaced by
	''' the three-stop blend set in CreateChart before every fill. With no data the previous brush
	''' is kept.
	''' </summary>
	Private Sub SetupFillBrush()
		If (Not App.Data Is Nothing) Then
			If (Not Me.FillBrush Is Nothing) Then Me.FillBrush.Dispose()
			Select Case (App.Data.Items(0).Unit)
				Case "V"
					Me.FillBrush = New LinearGradientBrush(Me.ChartBounds, Me.VoltColorMax, Me.VoltColorMin, LinearGradientMode.Vertical)
				Case "A"
					Me.FillBrush = New LinearGradientBrush(Me.ChartBounds, Me.AmpereColorMax, Me.AmpereColorMin, LinearGradientMode.Vertical)
				Case Else
					Me.FillBrush = New LinearGradientBrush(Me.ChartBounds, Me.OtherColorMax, Me.OtherColorMin, LinearGradientMode.Vertical)
			End Select
		End If
	End Sub

	''' <summary>
	''' Draws one full-width horizontal line at each legend position except 0, which lies on the top
	''' border.
	''' </summary>
	Private Sub DrawGridLines(ByVal g As Graphics)
		For Each Pos As Single In Me.LegendPositions
			If (Pos <> 0.0F AndAlso App.IsNumeric(Pos)) Then
				Try
					g.DrawLine(ChartControl.GridLinePen, 0, Pos, Me.ChartBounds.Width, Pos)
				Catch ex As Exception
					Debugger.Break()
				End Try
			End If
		Next
	End Sub

	''' <summary>
	''' Maps a value to a Y pixel inside ChartImage, with a 2-pixel margin at the top and bottom.
	''' For example, with Height 302, Min 0 and Max 10: value 5 gives 300 - 0.5 * 298 = 151, 0 gives
	''' 300, and 10 gives 2.
	''' </summary>
	Private Function GetYPos(ByVal Value As Double) As Single
		Dim YPos As Single
		' A flat range, or a legend with a single label, cannot be scaled, so every value goes to
		' the vertical middle.
		If (Me.MinToUse = Me.MaxNumToUse) Then
			YPos = Me.ChartBounds.Height \ 2
		ElseIf (Me.LegendPositions.Length <= 1) Then
			YPos = Me.ChartBounds.Height \ 2
		Else
			Dim ToReduce As Single = Me.ChartBounds.Height - 2.0F
			If (App.IsNumeric(Me.MaxToUse)) Then
				YPos = ToReduce - CSng((((Value - Me.MinToUse) / (Me.MaxToUse - Me.MinToUse)) * (ToReduce - 2.0F)))
			Else
				' With an infinite maximum, the band above LegendPositions(1) is kept for
				' infinity, and finite values are scaled below it up to MaxNumToUse. For example,
				' with a band of 60, MaxNum maps to 240 - 238 + 60 = 62 and Min maps to 300, while
				' infinite values go to row 1.
				If (App.IsNumeric(Value)) Then
					Dim LastLineHeight As Single = Me.LegendPositions(1)
					ToReduce -= LastLineHeight
					YPos = ToReduce - CSng((((Value - Me.MinToUse) / (Me.MaxNumToUse - Me.MinToUse)) * (ToReduce - 2.0F))) + LastLineHeight
				Else
					YPos = 1
				End If
			End If
		End If
		Return YPos
	End Function
#End Region

#Region " Methods: OnMouseDown/OnMouseMove/OnMouseUp "
	''' <summary>
	''' A left press records the drag start. IsMouseDown is set only when X passes the range test,
	''' so a press on the legend starts no selection. Presses are ignored entirely while the menu
	''' guard is on.
	''' </summary>
	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		If (Not Me.ContextOpen) Then
			If (e.Button = Windows.Forms.MouseButtons.Left AndAlso Not Me.IsMouseDown) Then
				Me.MouseDownStart = e.Location.X
				Me.MouseDownEnd = e.Location.X
			End If
			If (e.Location.X >= Me.ChartBounds.Left AndAlso e.Location.X <= Me.ChartBounds.Width) Then
				Me.IsMouseDown = (e.Button = Windows.Forms.MouseButtons.Left)
				Me.Invalidate()
			End If
			MyBase.OnMouseDown(e)
		End If
	End Sub

	''' <summary>
	''' Turns a finished drag into a detail view. For example, with ChartBounds.Left 50 and PtWidth
	''' 2.5, a drag from x 100 to 300 gives chart offsets 50 and 250, which select samples 20 to 100
	''' of the current ChartData.
	''' </summary>
	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		If (Not Me.ContextOpen AndAlso Me.PtWidth <> 0.0) Then
			If (e.Button = Windows.Forms.MouseButtons.Left) Then
				Me.IsMouseDown = False
				Me.MouseDownEnd = e.Location.X
				' A click with no horizontal movement returns early, so no zoom happens and the
				' base MouseUp is not raised.
				If (Me.MouseDownStart <> Me.MouseDownEnd) Then
					Dim Start As Integer = Math.Min(Me.MouseDownStart, Me.MouseDownEnd)
					Dim [End] As Integer = Math.Max(Me.MouseDownStart, Me.MouseDownEnd)
					If (Start < Me.ChartBounds.Left) Then Start = Me.ChartBounds.Left
					If ([End] > Me.ChartBounds.Right) Then [End] = Me.ChartBounds.Right
					Dim TrueStart As Integer = Start - Me.ChartBounds.Left, TrueEnd As Integer = [End] - Me.ChartBounds.Left
					Dim IndexStart As Integer = CInt(TrueStart / Me.PtWidth), IndexEnd As Integer = CInt(TrueEnd / Me.PtWidth)
					' Read before ChartData is replaced, so the event reports the new indexes
					' relative to the data shown before this zoom.
					Dim StartOffset As Integer = Me.ChartData.StartOffset
					Me.ChartData = Me.ChartData.GetRegionData(IndexStart, IndexEnd)
					Me.IsInDetail = True
					Me.ContextCloseDetail.Visible = True
					Me.ContextShow.Visible = False
					' Forces the legend and background to be rebuilt for the narrower region.
					Me.ForceRedraw = True
					Me.Update()
					Me.Invalidate()
					RaiseEvent DetailsViewChanged(Me, New DetailsViewChangedEventArgs(IndexStart + StartOffset, StartOffset + IndexEnd))
				Else
					Return
				End If
			End If
			MyBase.OnMouseUp(e)
		End If
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		If (e.Button = Windows.Forms.MouseButtons.Left AndAlso Me.IsMouseDown) Then
			Me.MouseDownEnd = e.Location.X
		End If
		MyBase.OnMouseMove(e)
		' Every move repaints, so the selection band and tooltip follow the cursor.
		Me.Invalidate()
	End Sub
#End Region

#Region " Methods: Draw selection/detail text "
	''' <summary>
	''' Clamps the band to the chart's horizontal span and blends it as a half-transparent highlight
	''' over the full control height.
	''' </summary>
	Private Sub DrawSelection(ByVal g As Graphics)
		If (Me.IsMouseDown) Then
			Dim Start As Integer = Math.Min(Me.MouseDownStart, Me.MouseDownEnd)
			Dim [End] As Integer = Math.Max(Me.MouseDownStart, Me.MouseDownEnd)
			If (Start < Me.ChartBounds.Left) Then Start = Me.ChartBounds.Left
			If ([End] > Me.ChartBounds.Right) Then [End] = Me.ChartBounds.Right
			g.CompositingMode = CompositingMode.SourceOver
			g.FillRectangle(Me.DetailsSelectionBrush, Start, 0, [End] - Start, Me.Height)
			g.CompositingMode = CompositingMode.SourceCopy
		End If
	End Sub

	''' <summary>
	''' Draws the localised details header in a padded box at the top-right corner: 3 pixels of
	''' padding on each side, plus one pixel for the right border (hence the 7).
	''' </summary>
	Private Sub DrawDetailsText(ByVal g As Graphics)
		If (Me.IsInDetail) Then
			Me.SetupTextQuality(g)
			Dim TextSize As SizeF = g.MeasureString(App.L("ChartControl.Details.Header"), Me.DetailsFont)
			Dim DetailsBounds As New Rectangle(Me.Width - CInt(TextSize.Width) - 7, 0, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
			g.CompositingMode = CompositingMode.SourceOver
			g.FillRectangle(Me.DetailsBackBrush, DetailsBounds)
			g.DrawString(App.L("ChartControl.Details.Header"), Me.DetailsFont, Me.DetailsTextBrush, DetailsBounds.X + 3, DetailsBounds.Y + 3)
			g.CompositingMode = CompositingMode.SourceCopy
			g.DrawRectangle(ChartControl.BorderPen, DetailsBounds)
		End If
	End Sub

	Private Sub Context_Collapse(ByVal sender As Object, ByVal e As EventArgs) Handles Context.Collapse
		' Clearing the flag is pushed to a pool thread so the UI thread is not held during the
		' one-second wait.
		ThreadPool.QueueUserWorkItem(AddressOf Me.Context_Collapsed, Nothing)
	End Sub

	Private Sub Context_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles Context.Popup
		Me.ContextOpen = True
	End Sub

	''' <summary>
	''' Runs on a thread-pool thread. Until the flag clears, the mouse handlers ignore input, so the
	''' click that dismissed the menu does not start a selection.
	''' </summary>
	Private Sub Context_Collapsed(ByVal state As Object)
		Thread.Sleep(1000)
		Me.ContextOpen = False
	End Sub

#End Region

#Region " Methods: Create Legend "
	''' <summary>
	''' Builds the legend labels and then the layout. The legend starts at x 1 and is the widest
	''' label plus 2 pixels wide; the chart fills the rest inside the 1-pixel border. Label
	''' positions are spread evenly: for a legend height of 300 and 6 labels, they are 0, 60, 120,
	''' 180, 240 and 300.
	''' </summary>
	Private Sub PrepareLegend()
		Me.LegendValues = Me.CalculateLegendValues()
		ReDim Me.LegendTexts(0 To Me.LegendValues.Length - 1)
		ReDim Me.LegendPositions(0 To Me.LegendValues.Length - 1)
		For i As Integer = 0 To Me.LegendValues.Length - 1
			Me.LegendTexts(i) = Core.DataStore.UnitValueToString(Me.LegendValues(i), App.Data(0).Unit, -1)
			' Text is measured on a shared 1x1 bitmap graphics, so no control Graphics is needed
			' outside painting.
			Dim TextSize As SizeF = Me.DummyG.MeasureString(Me.LegendTexts(i), Me.LegendFont)
			TextSize.Width += 1
			If (TextSize.Width > Me.LegendTextMaxDimension.Width) Then Me.LegendTextMaxDimension.Width = CInt(Math.Ceiling(TextSize.Width))
			If (TextSize.Height > Me.LegendTextMaxDimension.Height) Then Me.LegendTextMaxDimension.Height = CInt(Math.Ceiling(TextSize.Height))
		Next
		Me.LegendBounds = New Rectangle(1, 1, Me.LegendTextMaxDimension.Width + 2, Me.Height - 2)
		Me.ChartBounds = New Rectangle(Me.LegendBounds.Right, 1, Me.Width - Me.LegendBounds.Right - 1, Me.Height - 2)
		Me.LastSize = Me.Size
		ReDim Me.LegendPositions(0 To Me.LegendValues.Length - 1)
		' With a single label the divisor is 0; GetTextRect and GetYPos take their own path when
		' there are one or fewer positions.
		Dim PosDiff As Single = CSng(Me.LegendBounds.Height / CDbl(Me.LegendValues.Length - 1))
		For i As Integer = 0 To Me.LegendValues.Length - 1
			Me.LegendPositions(i) = PosDiff * i
		Next
	End Sub

	''' <summary>
	''' Renders the labels into a new legend bitmap under its lock, then draws the separating line
	''' on the legend's rightmost column.
	''' </summary>
	Private Sub CreateLegend()
		SyncLock (Me.LegendLock)
			If (Not LegendImage Is Nothing) Then LegendImage.Dispose()
			LegendImage = New Bitmap(LegendBounds.Width, LegendBounds.Height, Imaging.PixelFormat.Format24bppRgb)
			Using g As Graphics = Graphics.FromImage(LegendImage)
				g.Clear(ChartControl.BackgroundColor)
				Me.SetupTextQuality(g)
				For i As Integer = 0 To Me.LegendValues.Length - 1
					Dim TextBounds As Rectangle = GetTextRect(i)
					' The zero label is drawn bold, in a rectangle one pixel narrower than the
					' others.
					If (Me.LegendValues(i) = 0.0) Then
						g.DrawString(Me.LegendTexts(i), Me.LegendFontBold, Me.LegendTextBrush, TextBounds, Me.LegendAlign)
					Else
						g.DrawString(Me.LegendTexts(i), Me.LegendFont, Me.LegendTextBrush, TextBounds, Me.LegendAlign)
					End If
				Next
				g.DrawLine(ChartControl.BorderPen, Me.LegendBounds.Width - 1, 0, Me.LegendBounds.Width - 1, Me.LegendBounds.Height)
			End Using
		End SyncLock
	End Sub

	''' <summary>
	''' The legend is rebuilt when forced, missing, after a resize, or when App.Data moves outside
	''' the range stored by the last legend calculation.
	''' </summary>
	Private Function LegendUpdateRequired() As Boolean
		Return (Me.ForceRedraw OrElse Me.LegendImage Is Nothing OrElse Me.LastSize <> Me.Size OrElse App.Data.Min < Me.MinToUse OrElse App.Data.Max > Me.MaxToUse OrElse App.Data.MaxNotInf > Me.MaxNumToUse)
	End Function

	''' <summary>
	''' Picks evenly spaced label values, one per 30 scaled pixels of height. For example, a height
	''' of 302 at scale 1 gives 10 labels; with Min 0 and Max 9 the step is 1, giving 0 to 9,
	''' returned as 9 down to 0. Values that become equal after rounding are kept once. It also
	''' stores the range that GetYPos uses.
	''' </summary>
	Private Function CalculateLegendValues() As Double()
		Dim iNumLegends As Integer = CInt((Me.Height - 2) / (30 * Helper.MulY))
		Dim Values As New List(Of Double)(iNumLegends - 1)
		Dim Min, Max, MaxNotInf As Double
		' Autoscale takes the range from the shown data; otherwise the limits come from the scale
		' dialog, and the manual maximum also serves as the finite maximum.
		If (Me.ContextAutoScale.Checked) Then
			Min = Me.ChartData.Min
			Max = Me.ChartData.Max
			MaxNotInf = Me.ChartData.MaxNotInf
		Else
			Min = Me.ScaleMin
			Max = Me.ScaleMax
			MaxNotInf = Me.ScaleMax
		End If
		If (App.IsNumeric(Min) AndAlso App.IsNumeric(Max)) Then
			Dim Diff As Double = (Max - Min) / CDbl(iNumLegends - 1)
			For i As Integer = 0 To iNumLegends - 1
				Dim newValue As Double = Min + (Diff * i)
				newValue = Core.DataStore.RoundUnitValue(newValue, -1)
				If (Not Values.Contains(newValue)) Then Values.Add(newValue)
			Next
		ElseIf (App.IsNumeric(Min) AndAlso Not App.IsNumeric(Max)) Then
			Dim Diff As Double = (MaxNotInf - Min) / CDbl(iNumLegends - 2)
			For i As Integer = 0 To iNumLegends - 2
				Dim newValue As Double = Min + Diff * i
				newValue = Core.DataStore.RoundUnitValue(newValue, -1)
				If (Not Values.Contains(newValue)) Then Values.Add(newValue)
			Next
			Values.Add(Double.PositiveInfinity)
		ElseIf (Not App.IsNumeric(Min) AndAlso Not App.IsNumeric(Max)) Then
			Values.Add(Double.PositiveInfinity)
		End If
		Me.MinToUse = Min
		Me.MaxToUse = Max
		' Taken from the data even under a manual scale, because GetYPos uses it when the maximum
		' is not a number.
		Me.MaxNumToUse = Me.ChartData.MaxNotInf
		Values.Sort()
		Values.Reverse()
		Return Values.ToArray()
	End Function

	''' <summary>
	''' The first label is pinned to the top edge and the last to the bottom edge, so neither is
	''' clipped. Middle labels are centred on their position. A lone label is centred in the legend.
	''' </summary>
	Private Function GetTextRect(ByVal Index As Integer) As Rectangle
		Dim NeededBounds As Rectangle
		If (Me.LegendPositions.Length <= 1) Then
			NeededBounds = New Rectangle(0, (Me.LegendBounds.Height - Me.LegendTextMaxDimension.Height) \ 2, If(Me.LegendValues(Index) = 0.0, Me.LegendBounds.Width - 4, Me.LegendBounds.Width - 3), Me.LegendTextMaxDimension.Height)
		Else
			If (Index = 0) Then
				NeededBounds = New Rectangle(0, Me.LegendBounds.Top, If(Me.LegendValues(Index) = 0.0, Me.LegendBounds.Width - 4, Me.LegendBounds.Width - 3), Me.LegendTextMaxDimension.Height)
			ElseIf (Index = Me.LegendTexts.Length - 1) Then
				NeededBounds = New Rectangle(0, Me.LegendBounds.Height - Me.LegendTextMaxDimension.Height, If(Me.LegendValues(Index) = 0.0, Me.LegendBounds.Width - 4, Me.LegendBounds.Width - 3), Me.LegendTextMaxDimension.Height)
			Else
				NeededBounds = New Rectangle(0, CInt(Me.LegendPositions(Index)) - (Me.LegendTextMaxDimension.Height \ 2), If(Me.LegendValues(Index) = 0.0, Me.LegendBounds.Width - 4, Me.LegendBounds.Width - 3), Me.LegendTextMaxDimension.Height)
			End If
		End If
		Return NeededBounds
	End Function
#End Region

#Region " Methods: Draw tooltip "
	Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles RefreshTimer.Tick
		' Repaints only when the cursor has moved since the last tick.
		If (Me.LastMousePosition <> Control.MousePosition) Then
			Me.Invalidate()
			Me.LastMousePosition = Control.MousePosition
		End If
	End Sub

	''' <summary>
	''' Polls the cursor every 50 ms (20 times a second) while it is over the chart. OnMouseLeave
	''' stops and disposes the timer; a disposed Forms timer starts again here.
	''' </summary>
	Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
		MyBase.OnMouseEnter(e)
		If (Me.ShowTooltips) Then Me.RefreshTimer.Start()
	End Sub

	Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
		MyBase.OnMouseLeave(e)
		If (Me.ShowTooltips) Then
			Me.RefreshTimer.Stop()
			Me.RefreshTimer.Dispose()
		End If
	End Sub

	''' <summary>
	''' Draws a dotted vertical marker and a value box for the sample under the cursor. It is
	''' skipped while CreateImage runs, so exported images carry no tooltip. For example, with
	''' ChartBounds.Left 50 and PtWidth 2.5, a cursor at x 105 selects sample 22.
	''' </summary>
	Private Sub DrawTooltip(ByVal g As Graphics)
		If (Not Me.ChartData Is Nothing AndAlso Me.ChartData.Count > 1 AndAlso Not Me.IsInCreateImage) Then
			Dim p As Point = PointToClient(Control.MousePosition)
			If (Me.ChartBounds.Contains(p.X, p.Y)) Then
				Dim Index As Integer = CInt(((p.X - Me.ChartBounds.Left) / Me.PtWidth))
				If (Index >= 0 AndAlso Index < Me.ChartData.Count) Then
					Dim CurData As Core.DataStore.DataEntry = Me.ChartData(Index)
					Dim PtWidth As Single = (Me.ChartBounds.Width / (Me.ChartData.Count - 1))
					Dim Pos As Single = Me.ChartBounds.Left + PtWidth * Index
					Dim YPos As Single = Me.GetYPos(CurData.UnitValue)
					g.DrawLine(Me.MouseLinePen, Pos, Me.ChartBounds.Top, Pos, Me.ChartBounds.Bottom)
					Dim TooltipText As String
					' Values that are not numbers are shown as the infinity sign plus the unit.
					' Times use a fixed invariant format with milliseconds when that setting is
					' on, and the app culture otherwise.
					If (Not App.IsNumeric(CurData.UnitValue)) Then
						TooltipText = (If(Core.Settings.ShowMilliseconds = TriState.True, CurData.DateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", App.ICul), CurData.DateTime.ToString(App.SCul))) & ControlChars.NewLine & "∞ " & CurData.Unit
					Else
						TooltipText = (If(Core.Settings.ShowMilliseconds = TriState.True, CurData.DateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", App.ICul), CurData.DateTime.ToString(App.SCul))) & ControlChars.NewLine & CurData.Value.ToString(App.SCul) & " " & CurData.Range & CurData.Unit
					End If
					Dim TextSize As SizeF = g.MeasureString(TooltipText, Me.InfoFont)
					Dim InfoBounds As Rectangle = Me.GetInfoRect(p, TextSize)
					g.CompositingMode = CompositingMode.SourceOver
					g.FillRectangle(Me.InfoBackBrush, InfoBounds)
					Me.SetupTextQuality(g)
					g.DrawString(TooltipText, Me.InfoFont, Me.InfoTextBrush, InfoBounds.X + 3, InfoBounds.Y + 3)
					g.CompositingMode = CompositingMode.SourceCopy
					g.DrawRectangle(ChartControl.BorderPen, InfoBounds)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Places the box 10 pixels below and to the right of the cursor, and flips it left or up when
	''' it would come within 16 pixels of the right or bottom edge. For example, in a 400-pixel-wide
	''' control with the cursor at x 350 and an 80-pixel text, 446 &gt;= 400, so the box starts at x
	''' 260.
	''' </summary>
	Private Function GetInfoRect(ByVal Pos As Point, ByVal TextSize As SizeF) As Rectangle
		If (Pos.X + TextSize.Width + 16 < Me.Width AndAlso Pos.Y + TextSize.Height + 16 < Me.Height) Then
			Return New Rectangle(Pos.X + ChartControl.TextContrast, Pos.Y + ChartControl.TextContrast, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
		ElseIf (Pos.X + TextSize.Width + 16 < Me.Width AndAlso Pos.Y + TextSize.Height + 16 >= Me.Height) Then
			Return New Rectangle(Pos.X + ChartControl.TextContrast, Pos.Y - CInt(TextSize.Height) - ChartControl.TextContrast, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
		ElseIf (Pos.X + TextSize.Width + 16 >= Me.Width AndAlso Pos.Y + TextSize.Height + 16 < Me.Height) Then
			Return New Rectangle(Pos.X - CInt(TextSize.Width) - ChartControl.TextContrast, Pos.Y + ChartControl.TextContrast, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
		ElseIf (Pos.X + TextSize.Width + 16 >= Me.Width AndAlso Pos.Y + TextSize.Height + 16 >= Me.Height) Then
			Return New Rectangle(Pos.X - CInt(TextSize.Width) - ChartControl.TextContrast, Pos.Y - CInt(TextSize.Height) - ChartControl.TextContrast, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
		Else
			Return New Rectangle(Me.Width - CInt(TextSize.Width) - 7, 0, CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
		End If
	End Function
#End Region

#Region " Methods: ContextMenu "


	''' <summary>
	''' Leaves the detail view: shows the full App.Data again with no time limit, and reports -1, -1
	''' to listeners.
	''' </summary>
	Private Sub ContextCloseDetail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextCloseDetail.Click
		Me.IsInDetail = False
		Me.ContextCloseDetail.Visible = False
		Me.ContextShow.Visible = True
		RaiseEvent DetailsViewChanged(Me, New DetailsViewChangedEventArgs(-1, -1))
		Me.ChartData = App.Data
		Me.DataRange = TimeSpan.Zero
		Me.Update()
	End Sub

	''' <summary>
	''' Clicking while autoscale is on opens the scale dialog, prefilled with the last manual
	''' limits; only OK switches to the manual scale, and cancel stays on autoscale. Clicking while
	''' it is off returns to autoscale. ForceRedraw is set only for this one Update, so the legend
	''' is recalculated.
	''' </summary>
	Private Sub ContextAutoScale_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextAutoScale.Click
		If (Me.ContextAutoScale.Checked) Then
			Using frm As New ScaleDialog()
				frm.MinValue = Me.ScaleMin
				frm.MaxValue = Me.ScaleMax
				If (frm.ShowDialog() = Windows.Forms.DialogResult.OK) Then
					Me.ScaleMin = frm.MinValue
					Me.ScaleMax = frm.MaxValue
					Me.ContextAutoScale.Checked = False
				End If
			End Using
		Else
			Me.ContextAutoScale.Checked = True
		End If
		Me.ForceRedraw = True
		Me.Update()
		Me.ForceRedraw = False
	End Sub

	Private Sub ContextShow_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShow.Popup
		' Check marks are derived from DataRange each time the submenu opens, so exactly one of
		' these four is ticked only when DataRange matches one of them.
		Me.ContextShowAll.Checked = (Me.DataRange = TimeSpan.Zero)
		Me.ContextShowLastMin.Checked = (Me.DataRange = TimeSpan.FromMinutes(1))
		Me.ContextShowLast10Min.Checked = (Me.DataRange = TimeSpan.FromMinutes(10))
		Me.ContextShowLast30Min.Checked = (Me.DataRange = TimeSpan.FromMinutes(30))
	End Sub

	Private Sub ContextShowAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShowAll.Click
		' Update selects the new tail of App.Data; these items are hidden while a detail view is
		' open.
		Me.DataRange = TimeSpan.Zero
		Me.Update()
	End Sub

	Private Sub ContextShowLastMin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShowLastMin.Click
		Me.DataRange = TimeSpan.FromMinutes(1)
		Me.Update()
	End Sub

	Private Sub ContextShowLast10Min_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShowLast10Min.Click
		Me.DataRange = TimeSpan.FromMinutes(10)
		Me.Update()
	End Sub

	Private Sub ContextShowLast30Min_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShowLast30Min.Click
		Me.DataRange = TimeSpan.FromMinutes(30)
		Me.Update()
	End Sub

	Private Sub ContextQuality_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles ContextQuality.Popup
		' Check marks are recomputed from the current mode each time the submenu opens.
		Me.ContextQualityHigh.Checked = (Me.Quality = QualityMode.HQ)
		Me.ContextQualityNormal.Checked = (Me.Quality = QualityMode.Normal)
		Me.ContextQualityLow.Checked = (Me.Quality = QualityMode.LQ)
	End Sub

	Private Sub ContextQualityHigh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextQualityHigh.Click
		' The forced redraw rebuilds background, legend and chart in the new quality.
		Me.Quality = QualityMode.HQ
		Me.ForceRedraw = True
		Me.Update()
	End Sub

	Private Sub ContextQualityNormal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextQualityNormal.Click
		Me.Quality = QualityMode.Normal
		Me.ForceRedraw = True
		Me.Update()
	End Sub

	Private Sub ContextQualityLow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextQualityLow.Click
		Me.Quality = QualityMode.LQ
		Me.ForceRedraw = True
		Me.Update()
	End Sub

	Private Sub ContextShowTooltips_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextShowTooltips.Click
		' The flag is also read by the mouse enter and leave handlers, so the polling timer starts
		' only while tooltips are on.
		Me.ContextShowTooltips.Checked = Not Me.ContextShowTooltips.Checked
		Me.ShowTooltips = Me.ContextShowTooltips.Checked
		Me.Invalidate(Me.ChartBounds)
	End Sub

	Private Sub ContextCopyImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextCopyImage.Click
		' The clipboard gets the control as painted, without the tooltip.
		Windows.Forms.Clipboard.SetImage(Me.CreateImage())
	End Sub

	Private Sub ContextSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextSaveImage.Click
		Using sfd As New SaveFileDialog
			sfd.Filter = App.L("ChartControl.Context.SaveImageFilter")
			If (sfd.ShowDialog() = Windows.Forms.DialogResult.OK) Then
				' FilterIndex is 1-based and must follow the order of the localised filter string:
				' PNG, BMP, then JPEG.
				Select Case (sfd.FilterIndex)
					Case 1
						Me.CreateImage().Save(sfd.FileName, System.Drawing.Imaging.ImageFormat.Png)
					Case 2
						Me.CreateImage().Save(sfd.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
					Case 3
						Me.CreateImage().Save(sfd.FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
					Case Else
						Throw New Exception("Whoops! Unsupported file type selected!")
				End Select
			End If
		End Using
	End Sub
#End Region

#Region " Methods: Update - Create Background/Immage "

	''' <summary>
	''' TimeSpan.Zero means all data; any other value shows only that last span of App.Data.
	''' </summary>
	Friend DataRange As New TimeSpan
	''' <summary>
	''' When true, Update rebuilds the background and the legend even if nothing else changed.
	''' </summary>
	Friend ForceRedraw As Boolean
	''' <summary>
	''' Limits used while autoscale is unchecked; they start at 0 until the scale dialog sets them.
	''' </summary>
	Private ScaleMax, ScaleMin As Double

#Region "fields"

	''' <summary>
	''' Set by the owner; the tooltip is drawn only while this form is the active window.
	''' </summary>
	Friend Form As Form

	''' <summary>
	''' LQ draws without antialiasing, fill or ClearType and thins the points. Normal adds
	''' antialiasing, fill and ClearType and still thins the points. HQ plots every sample.
	''' </summary>
	Private Enum QualityMode
		Normal
		LQ
		HQ
	End Enum
#End Region

	''' <summary>
	''' Rebuilds the cached bitmaps for the current size, data and settings, then schedules a
	''' repaint. It runs after resizes and menu changes, and can be called by the owner when data
	''' changes.
	''' </summary>
	Friend Sub Update()
		' Before layout the size is empty, and zero-sized bitmaps cannot be created.
		If (Me.Size = Size.Empty) Then Return
		If (Me.ForceRedraw OrElse Me.ControlBackground Is Nothing OrElse Me.LastSize <> Me.Size) Then Me.CreateBackground()
		' Fewer than two samples cannot be plotted, because PtWidth divides by Count - 1. The
		' chart and legend are cleared instead, also for a detail selection that narrow.
		If (App.Data Is Nothing OrElse App.Data.Count <= 1 OrElse (Me.IsInDetail AndAlso Me.ChartData.Count <= 1)) Then
			Me.DestroyContent()
			Me.Invalidate()
			Return
		End If
		' In a detail view ChartData stays the zoomed region; otherwise it follows App.Data or its
		' last DataRange.
		If (Not IsInDetail) Then _
			Me.ChartData = If(Me.DataRange <> TimeSpan.Zero, App.Data.GetLastData(Me.DataRange), App.Data)
		If (Me.LegendUpdateRequired()) Then
			Me.PrepareLegend()
			Me.CreateLegend()
		End If
		' The span between the first and last sample is Width - 1 pixels. For example, a width of
		' 401 and 201 samples give 400 / 200 = 2 pixels per sample.
		Me.PtWidth = (Me.ChartBounds.Width - 1) / CDbl(Me.ChartData.Count - 1)
		Me.CreateChart()
		Me.Invalidate()
		Return
	End Sub

	''' <summary>
	''' Paints the whole control white with a 1-pixel border. The rectangle uses Width - 1 and
	''' Height - 1 so the right and bottom edges land inside the bitmap.
	''' </summary>
	Friend Sub CreateBackground()
		SyncLock (Me.BackLock)
			If (Not Me.ControlBackground Is Nothing) Then Me.ControlBackground.Dispose()
			Me.ControlBackground = New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format24bppRgb)

			Using g As Graphics = Graphics.FromImage(Me.ControlBackground)
				g.SmoothingMode = SmoothingMode.None
				g.Clear(ChartControl.BackgroundColor)
				g.DrawRectangle(Me.BorderPen, 0, 0, Me.Width - 1, Me.Height - 1)
			End Using
		End SyncLock
	End Sub

	''' <summary>
	''' Without chart and legend images, OnPaint shows only the bordered background. The extreme Min
	''' and Max make LegendUpdateRequired true once data arrives.
	''' </summary>
	Private Sub DestroyContent()
		If (Not Me.LegendImage Is Nothing) Then
			Me.LegendImage.Dispose()
			Me.LegendImage = Nothing
		End If
		If (Not Me.ChartImage Is Nothing) Then
			Me.ChartImage.Dispose()
			Me.ChartImage = Nothing
		End If
		Me.MinToUse = Double.MaxValue
		Me.MaxToUse = Double.MinValue
	End Sub

	''' <summary>
	''' Sets the flag so the tooltip is left out, then paints synchronously and copies the control,
	''' including the selection and details header, into a new bitmap that the caller receives.
	''' </summary>
	Private Function CreateImage() As Bitmap
		Me.IsInCreateImage = True
		Dim bmp As New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format24bppRgb)
		Refresh()
		Me.DrawToBitmap(bmp, New Rectangle(0, 0, Me.Width, Me.Height))
		Me.IsInCreateImage = False
		Return bmp
	End Function
#End Region

#Region " Methods: SetupTextQuality "
	''' <summary>
	''' Low quality uses one-bit grid-fitted text; the other modes use ClearType with the
	''' TextContrast setting.
	''' </summary>
	Private Sub SetupTextQuality(ByVal g As Graphics)
		If (Me.Quality <> QualityMode.LQ) Then
			g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
			g.TextContrast = ChartControl.TextContrast
		Else
			g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
		End If
	End Sub
#End Region

#Region " Fields: selection "
	Private Shared ReadOnly DetailsFont As New Font(SystemFonts.DialogFont, FontStyle.Bold)
	Private Shared ReadOnly DetailsTextColor As Color = Color.Black
	''' <summary>
	''' Alpha 127 of 255, so the selection band lets the chart show through.
	''' </summary>
	Private Shared ReadOnly DetailsSelectionColor As Color = Color.FromArgb(&H7F, SystemColors.Highlight)
	Private Shared ReadOnly DetailsBackBrush As New SolidBrush(Color.FromArgb(-570425430))
	Private Shared ReadOnly DetailsFormat As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Near}
	Private Shared ReadOnly DetailsTextBrush As New SolidBrush(ChartControl.DetailsTextColor)
	Private Shared ReadOnly DetailsSelectionBrush As New SolidBrush(ChartControl.DetailsSelectionColor)
#End Region

#Region " private fields: legend "
	Private Shared ReadOnly LegendFont As Font = SystemFonts.DialogFont
	''' <summary>
	''' The bold form is used only for the zero label in the legend.
	''' </summary>
	Private Shared ReadOnly LegendFontBold As New Font(ChartControl.LegendFont, FontStyle.Bold)
	Private Shared ReadOnly LegendTextColor As Color = Color.Black
	Private Shared ReadOnly LegendTextBrush As New SolidBrush(ChartControl.LegendTextColor)
	Private Shared ReadOnly LegendAlign As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
#End Region

#Region " private fields: tooltip "
	Private Shared ReadOnly InfoFont As New Font(SystemFonts.DialogFont, FontStyle.Bold)
	Private Shared ReadOnly InfoTextColor As Color = Color.Black
	Private Shared ReadOnly InfoBackColor As Color = Color.FromArgb(-570425430)
	Private Shared ReadOnly InfoTextBrush As New SolidBrush(ChartControl.InfoTextColor)
	Private Shared ReadOnly InfoBackBrush As New SolidBrush(ChartControl.InfoBackColor)
#End Region

#Region " private fields: quality/layout "
	Private Shared ReadOnly BorderColor As Color = Color.FromArgb(-7829368)
	Private Shared ReadOnly BackgroundColor As Color = Color.White
	Private Shared ReadOnly BorderPen As Pen = New Pen(BorderColor, BorderWidth)
#End Region

	''' <summary>
	''' True only during CreateImage; DrawTooltip checks it.
	''' </summary>
	Private IsInCreateImage As Boolean

#Region " fields: needed as dummy values for some size calculations "
	''' <summary>
	''' A 1x1 bitmap and its Graphics, kept for the process lifetime so PrepareLegend can measure
	''' text at any time.
	''' </summary>
	Private Shared ReadOnly DummyB As New Bitmap(1, 1, Imaging.PixelFormat.Format24bppRgb)
	Private Shared ReadOnly DummyG As Graphics = Graphics.FromImage(DummyB)
#End Region

End Class
End Namespace
