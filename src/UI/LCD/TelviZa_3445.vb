' Paints an instrument-style LCD face by overriding OnPaint from LcdBase, with every element
' placed at a fixed shared point. Most X positions are built from the one before, so moving one
' symbol shifts the ones after it in the same chain. With no Data it lights every segment and then
' grays the whole face out. With Data it reads the LOZ flag, draws the value or an overload text,
' the bargraph, and each indicator its flag selects. FormatValue and AdjustForBargraphValue turn
' the primary value into a five-character digit string and a bargraph count.
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Namespace UI.LCD
	<ComVisible(False)>
	Class TelviZa_3445
		Inherits LcdBase

		'Font Declarations
		Private Shared ReadOnly TinyFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
		''' <summary>
		''' Only the DC and AC labels use SmallFont; every other label uses TinyFont.
		''' </summary>
		Private Shared ReadOnly SmallFont As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
		Private Shared ReadOnly TypeFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
		Private Shared ReadOnly SignFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

		''' <summary>
		''' Row tops: 2 is the status row, 12 is the start of the digit area, 82 is the battery and
		''' bargraph row, and 102 is the mode-label row.
		''' </summary>
		Const PosYLine1 As Integer = 2
		Const PosYLine2 As Integer = 12
		Const PosYLine3 As Integer = 82
		Const PosYLine4 As Integer = 102

		Const XOffset As Integer = 6
		Const PosXLine1Pad As Integer = 8
		Const PosXLine2Pad As Integer = 20

		Shared ReadOnly PosClk As New Point(1, PosYLine1)
		''' <summary>
		''' The top row chains from left to right: LOZ at X 12, m at 31, then a step of 8 per label
		''' up to Hz at 103.
		''' </summary>
		Shared ReadOnly PosLOZ As New Point(PosClk.X + 11, PosYLine1)

		Shared ReadOnly PosMilli As New Point(PosLOZ.X + PosXLine1Pad + 11, PosYLine1)
		Shared ReadOnly PosVolt As New Point(PosMilli.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosMicro As New Point(PosVolt.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosAmpere As New Point(PosMicro.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosNano As New Point(PosAmpere.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosFarad As New Point(PosNano.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosMega As New Point(PosFarad.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosKilo As New Point(PosMega.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosOhm As New Point(PosKilo.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosHertz As New Point(PosOhm.X + PosXLine1Pad, PosYLine1)
		''' <summary>
		''' The extra 43 leaves room for a gap after Hz, putting the diode at X 154 and continuity
		''' at 172.
		''' </summary>
		Shared ReadOnly PosDiode As New Point(PosHertz.X + PosXLine1Pad + 43, PosYLine1)
		Shared ReadOnly PosBeep As New Point(PosDiode.X + PosXLine1Pad + 10, PosYLine1)
		''' <summary>
		''' The 40 is subtracted so that %, °F and °C land at X 140, 148 and 157, back between Hz
		''' and the diode; BLE then sits far right at X 220.
		''' </summary>
		Shared ReadOnly PosPercent As New Point(PosBeep.X + PosXLine1Pad - 40, PosYLine1)
		Shared ReadOnly PosFahrenheit As New Point(PosPercent.X + PosXLine1Pad, PosYLine1)
		Shared ReadOnly PosCelsius As New Point(PosFahrenheit.X + PosXLine1Pad + 1, PosYLine1)

		Shared ReadOnly PosBle As New Point(PosCelsius.X + PosXLine1Pad + 55, PosYLine1)

		Shared ReadOnly PosACnDC As New Point(PosClk.X, PosYLine2)
		''' <summary>
		''' The digits start at (16, 27); DC is at (6, 32), the minus bar at (8, 46) and AC at (6,
		''' 55), stacked down the left edge.
		''' </summary>
		Shared ReadOnly PosVal As New Point(PosACnDC.X + 15, PosYLine2 + 15)
		Shared ReadOnly PosDC As New Point(XOffset, PosYLine2 + 20)
		Shared ReadOnly PosNeg As New Point(PosDC.X + 2, PosDC.Y + 14)
		Shared ReadOnly PosAC As New Point(PosDC.X, PosNeg.Y + 9)
		Shared ReadOnly PosBatt As New Point(10, PosYLine3 + 5)
		Shared ReadOnly PosBar As New Point(12, PosYLine3)
		''' <summary>
		''' The second minus bar is based on the battery position, at (8, 88), not on the first bar.
		''' </summary>
		Shared ReadOnly PosNegSec As New Point(PosBatt.X - 2, PosBatt.Y + 1)

		Shared ReadOnly PosAuto As New Point(PosBatt.X - 6, PosYLine4)
		''' <summary>
		''' The mode labels run AUTO 4, HOLD 31, REL 58, Peak 78, MAX 103, MIN 128 and AVG 148.
		''' </summary>
		Shared ReadOnly PosHold As New Point(PosAuto.X + PosXLine2Pad + 7, PosYLine4)
		Shared ReadOnly PosRel As New Point(PosHold.X + PosXLine2Pad + 7, PosYLine4)
		Shared ReadOnly PosPeak As New Point(PosRel.X + PosXLine2Pad, PosYLine4)
		Shared ReadOnly PosMax As New Point(PosPeak.X + PosXLine2Pad + 5, PosYLine4)
		Shared ReadOnly PosMin As New Point(PosMax.X + PosXLine2Pad + 5, PosYLine4)
		Shared ReadOnly PosAvg As New Point(PosMin.X + PosXLine2Pad, PosYLine4)

		''' <summary>
		''' A 12 by 7 minus bar.
		''' </summary>
		Private rect As New Rectangle(PosNeg, New Size(12, 7))
		''' <summary>
		''' An 8 by 1 bar drawn near the battery, always filled together with rect when the reading
		''' is negative.
		''' </summary>
		Private rectSec As New Rectangle(PosNegSec, New Size(8, 1))

		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
			MyBase.OnPaint(e)
			' 12 is the top of the TextContrast range that GDI+ accepts.
			e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
			e.Graphics.TextContrast = 12

			If Data Is Nothing Then
				'Design Time Data, mainly to show it draws sth. in the designer
				DrawSymbol(LcdSymbol.TinyClock, PosClk, e.Graphics)
				e.Graphics.DrawString("LOZ", TinyFont, ForeBrush, PosLOZ)

				e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli)
				e.Graphics.DrawString("V", TinyFont, ForeBrush, PosVolt)
				e.Graphics.DrawString("μ", TinyFont, ForeBrush, PosMicro)
				e.Graphics.DrawString("A", TinyFont, ForeBrush, PosAmpere)
				e.Graphics.DrawString("n", TinyFont, ForeBrush, PosNano)
				e.Graphics.DrawString("F", TinyFont, ForeBrush, PosFarad)
				e.Graphics.DrawString("M", TinyFont, ForeBrush, PosMega)
				e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo)
				e.Graphics.DrawString("Ω", TinyFont, ForeBrush, PosOhm)
				e.Graphics.DrawString("Hz", TinyFont, ForeBrush, PosHertz)

				DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
				DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)

				e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercent)
				e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
				e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)

				DrawSymbol(LcdSymbol.BLE, PosBle, e.Graphics)

				e.Graphics.DrawString("AC+DC", TinyFont, ForeBrush, PosACnDC)

				DrawVeryBigLCD("888.8", PosVal, e.Graphics)

				e.Graphics.DrawString("DC", SmallFont, ForeBrush, PosDC)
				e.Graphics.FillRectangle(ForeBrush, rect)
				e.Graphics.DrawString("AC", SmallFont, ForeBrush, PosAC)
				DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
				DrawBargraph(8888, 60, False, PosBar, e.Graphics)
				e.Graphics.FillRectangle(ForeBrush, rectSec)

				e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)
				e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)
				e.Graphics.DrawString("REL", TinyFont, ForeBrush, PosRel)
				e.Graphics.DrawString("Peak", TinyFont, ForeBrush, PosPeak)
				e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)
				e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)
				e.Graphics.DrawString("AVG", TinyFont, ForeBrush, PosAvg)

				' GrayOut runs after every segment is drawn. Exit Sub keeps the live-data path,
				' which dereferences Data, from running.
				GrayOut(e.Graphics)
				Exit Sub

			End If

			'Actual Instrument Data
			Dim LOZ As Boolean
			Try
				' Any failure in the lookup or the parse becomes a plain Exception with this
				' message, and painting stops before anything of this face is drawn.
				LOZ = Boolean.Parse(Data.AdditionalData("LOZ"))
			Catch ex As Exception
				Throw New Exception("LOZ couldnt be parsed!")
			End Try

			' With live data, BLE is drawn unconditionally.
			DrawSymbol(LcdSymbol.BLE, PosBle, e.Graphics)

			' Both infinities count as overload; a negative one keeps its minus bars from
			' Data.Negative below. The dot position in the overload text depends on unit and range.
			If Double.IsInfinity(Data.Primary.Value) Then
				Select Case Data.Primary.Unit
					Case "Ω"
						If Data.Primary.Range = "M" Then
							DrawBigLCD("  O.L ", PosVal, e.Graphics)
						Else
							DrawBigLCD("  OL. ", PosVal, e.Graphics)
						End If
					Case "V"
						DrawBigLCD("  .OL ", PosVal, e.Graphics)
					Case Else
						DrawBigLCD(" OL ", PosVal, e.Graphics)
				End Select
			Else
				' FormatValue drops the sign, so the minus shows only through the Data.Negative
				' bars below.
				DrawVeryBigLCD(FormatValue(Data.Primary.Value, Data.Primary.DecimalPos), PosVal, e.Graphics)
			End If

			' And binds tighter than Or in VB, so AC+DC is tested as one pair. The bargraph is
			' left off for capacitance, temperature, frequency, percent, AC+DC and diode readings.
			If Not (Data.Primary.Unit = "F" Or Data.Primary.Unit = "°C" Or Data.Primary.Unit = "°F" Or Data.Primary.Unit = "Hz" Or Data.Primary.Unit = "%" Or
				Data.AC And Data.DC Or
				Data.Diode) Then
				' This tests UnitValue, while the digit area tests Value. An infinite UnitValue
				' fills the bar at 60 of 60.
				If Data.Primary.UnitValue = Double.PositiveInfinity Or Data.Primary.UnitValue = Double.NegativeInfinity Then
					DrawBargraph(60, 60, False, PosBar, e.Graphics)
				Else
					DrawBargraph(AdjustForBargraphValue(Data.Primary.Value, Data.Primary.DecimalPos), 60, True, PosBar, e.Graphics)
				End If
			End If

			If Data.Negative Then
				e.Graphics.FillRectangle(ForeBrush, rect)
				e.Graphics.FillRectangle(ForeBrush, rectSec)
			End If

			If Data.Batt Then
				DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
			End If

			If LOZ Then
				e.Graphics.DrawString("LOZ", TinyFont, ForeBrush, PosLOZ)
			End If

			If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)

			If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

			' AC+DC wins over either flag alone, and only one of the three labels is drawn.
			If Data.AC And Data.DC Then
				e.Graphics.DrawString("AC+DC", TinyFont, ForeBrush, PosACnDC)
			ElseIf Data.DC Then
				e.Graphics.DrawString("DC", SmallFont, ForeBrush, PosDC)
			ElseIf Data.AC Then
				e.Graphics.DrawString("AC", SmallFont, ForeBrush, PosAC)
			End If

			If Data.Auto Then e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)

			If Data.Hold Then e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)

			If Data.REL Then e.Graphics.DrawString("REL", TinyFont, ForeBrush, PosRel)

			' Only one statistic group is shown, checked in the order PMax, PMin, Avg, Max, Min.
			' Peak appears only with the PMax and PMin cases.
			If Data.PMax Then
				e.Graphics.DrawString("Peak", TinyFont, ForeBrush, PosPeak)
				e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)
			ElseIf Data.PMin Then
				e.Graphics.DrawString("Peak", TinyFont, ForeBrush, PosPeak)
				e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)
			ElseIf Data.Avg Then
				e.Graphics.DrawString("AVG", TinyFont, ForeBrush, PosAvg)
			ElseIf Data.Max Then
				e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)
			ElseIf Data.Min Then
				e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)
			End If

			' The two mu cases are different characters that look alike, the Greek letter and the
			' micro sign. Each is drawn as received at the same spot, and any other range draws no
			' prefix.
			Select Case Data.Primary.Range
				Case "μ"
					e.Graphics.DrawString("μ", TinyFont, ForeBrush, PosMicro)
				Case "µ"
					e.Graphics.DrawString("µ", TinyFont, ForeBrush, PosMicro)
				Case "m"
					e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli)
				Case "n"
					e.Graphics.DrawString("n", TinyFont, ForeBrush, PosNano)
				Case "k"
					e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo)
				Case "M"
					e.Graphics.DrawString("M", TinyFont, ForeBrush, PosMega)
			End Select


			' Units not listed here draw no unit label.
			Select Case Data.Primary.Unit
				Case "V"
					e.Graphics.DrawString("V", TinyFont, ForeBrush, PosVolt)
				Case "A"
					e.Graphics.DrawString("A", TinyFont, ForeBrush, PosAmpere)
				Case "F"
					e.Graphics.DrawString("F", TinyFont, ForeBrush, PosFarad)
				Case "Ω"
					e.Graphics.DrawString("Ω", TinyFont, ForeBrush, PosOhm)
				Case "°F"
					e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
				Case "°C"
					e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)
				Case "Hz"
					e.Graphics.DrawString("Hz", TinyFont, ForeBrush, PosHertz)
				Case "%"
					e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercent)
			End Select
		End Sub

		Private Function FormatValue(ByVal Value As Double, ByVal DecimalPosition As Integer) As String
			Value = Math.Abs(Value)
			' Five leading spaces plus the formatted digits, cut to the last five characters,
			' right-align the reading. For example, -3.14159 at position 2 becomes "3.14", then "
			' 3.14", then " 3.14". Any longer string loses characters on the left, and a position
			' outside 0 to 3 yields five spaces.
			Dim result As String = New String(" "c, 5)
			Select Case DecimalPosition
				Case 3
					result += Value.ToString("0.000", App.ICul)
				Case 2
					result += Value.ToString("#0.00", App.ICul)
				Case 1
					result += Value.ToString("##0.0", App.ICul)
				Case 0
					' The trailing space in "##0 " keeps the rightmost column blank, so 42 becomes
					' "  42 ".
					result += Value.ToString("##0 ", App.ICul)
			End Select

			Return result.Substring(result.Length - 5)
		End Function

		''' <summary>
		''' Scales the value to a bargraph count by decimal position: divide by 100 at 0, by 10 at
		''' 1, unchanged at 2, and multiply by 10 at 3. For example, 123.4 at position 1 gives 12,
		''' and 0.456 at position 3 gives 5. Unlike FormatValue, the sign is kept.
		''' </summary>
		Private Function AdjustForBargraphValue(Value As Double, DecimalPos As Integer) As Integer
			Dim res As Double = Value
			Select Case DecimalPos
				Case 0
					res = res / 100
				Case 1
					res = res / 10
				Case 3
					res = res * 10
			End Select
			' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
			Return CInt(res)
		End Function
	End Class
End Namespace
