' Paints a simulated multimeter LCD for one meter model on top of LcdBase, using fonts and layout
' positions shared by every instance. When Data is Nothing it draws every label, symbol, the
' digits "888.8", the minus bar and the bargraph, then calls GrayOut over the result as a preview
' of the full display. With a reading it draws only the indicators whose flags or exact range and
' unit strings match, plus the digits or "O.L", the minus bar when the reading is negative, and
' the bargraph. PosLcdMinus is recomputed on every paint, before it is used.
Imports System.Runtime.InteropServices

Namespace UI.LCD
<ComVisible(False)> _
Friend Class TelviZa_2035
	Inherits LcdBase

	''' <summary>
	''' Sizes are in points (GraphicsUnit.Point), so pixel sizes follow the display's DPI while the
	''' pixel positions below do not.
	''' </summary>
	Private Shared ReadOnly BigFont As New Font("Arial", 15.0F, FontStyle.Bold, GraphicsUnit.Point)
	Private Shared ReadOnly TextFont As New Font("Arial", 9.0F, FontStyle.Bold, GraphicsUnit.Point)
	Private Shared ReadOnly SmallFont As New Font("Arial", 7.0F, FontStyle.Bold, GraphicsUnit.Point)
	Private Shared ReadOnly VerySmallFont As New Font("Arial", 5.5F, FontStyle.Bold, GraphicsUnit.Point)

	''' <summary>
	''' Most positions are chained from these base coordinates. For example, PosMax.X = 5+30-4 = 31,
	''' PosMin.X = 53, PosHold.X = 73, PosRel.X = 103, PosDiode.X = 170, PosBeep.X = 187 and
	''' PosBat.X = 210. Moving a base point therefore shifts everything derived from it.
	''' </summary>
	Private Shared ReadOnly PosYLine1 As Integer = 3
	Private Shared ReadOnly PosXLine1 As Integer = 5

	Private Shared ReadOnly PosRS232 As New Point(PosXLine1, PosYLine1 + 1)
	Private Shared ReadOnly PosMax As New Point(PosRS232.X + 30 - 4, PosYLine1)
	Private Shared ReadOnly PosMin As New Point(PosMax.X + 22, PosYLine1)
	Private Shared ReadOnly PosHold As New Point(PosMin.X + 20, PosYLine1)
	Private Shared ReadOnly PosRel As New Point(PosHold.X + 30, PosYLine1)

	Private Shared ReadOnly PosDiode As New Point(PosRel.X + 65 + 2, PosYLine1)
	Private Shared ReadOnly PosBeep As New Point(PosDiode.X + 17, PosYLine1)
	Private Shared ReadOnly PosBat As New Point(PosBeep.X + 23, PosYLine1)

	Private Shared ReadOnly PosAuto As New Point(PosXLine1 - 4, PosYLine1 + 15)
	Private Shared ReadOnly PosDC As New Point(PosAuto.X, PosAuto.Y + 10)
	Private Shared ReadOnly PosAC As New Point(PosAuto.X, PosDC.Y + 10)

	Private Shared ReadOnly PosOverVolt As New Point(3, PosAC.Y + 20)
	Private Shared ReadOnly PosLcd As New Point(PosXLine1, 30)
	''' <summary>
	''' Not ReadOnly because OnPaint derives it from VeryBigLcdFont's size on each paint.
	''' </summary>
	Private Shared PosLcdMinus As Point
	Private Shared ReadOnly SizeLcdMinus As New Size(12, 6)

	''' <summary>
	''' Second column for mode and unit labels. Rows step down from PosAuto.Y = 18: APO at 18, NCV
	''' at 28, % at 38, prefixes and V/A/F at 48, °C/°F at 58, and M/k/Ω/Hz at 68.
	''' </summary>
	Private Shared ReadOnly PosXLine2 As Integer = 155
	Private Shared ReadOnly PosAPO As New Point(PosXLine2, PosAuto.Y)
	Private Shared ReadOnly PosNCV As New Point(PosXLine2, PosAPO.Y + 10)
	Private Shared ReadOnly PosPercent As New Point(PosXLine2 - 4, PosNCV.Y + 10)
	Private Shared ReadOnly PosHFE As New Point(PosXLine2 + 6, PosNCV.Y + 10 + 2)

	Private Shared ReadOnly PosNano As New Point(PosXLine2 - 5, PosPercent.Y + 10)
	Private Shared ReadOnly PosMilli As New Point(PosNano.X + 5, PosNano.Y)
	Private Shared ReadOnly PosMicro As New Point(PosMilli.X + 2, PosMilli.Y)

	Private Shared ReadOnly PosVolt As New Point(PosXLine2 + 7, PosNano.Y)
	Private Shared ReadOnly PosAmpere As New Point(PosVolt.X + 4, PosVolt.Y)
	Private Shared ReadOnly PosFarad As New Point(PosAmpere.X + 4, PosAmpere.Y)
	Private Shared ReadOnly PosRPM As New Point(PosXLine2 - 8, PosFarad.Y + 12)
	Private Shared ReadOnly PosCelsius As New Point(PosXLine2 - 2, PosFarad.Y + 10)
	Private Shared ReadOnly PosFahrenheit As New Point(PosCelsius.X + 10, PosCelsius.Y)

	Private Shared ReadOnly PosMega As New Point(PosXLine2 - 8, PosCelsius.Y + 10)
	Private Shared ReadOnly PosKilo As New Point(PosMega.X + 5, PosCelsius.Y + 10)
	Private Shared ReadOnly PosOmega As New Point(PosKilo.X + 4, PosCelsius.Y + 10)
	Private Shared ReadOnly PosHertz As New Point(PosOmega.X + 6, PosCelsius.Y + 10)

	Private Shared ReadOnly PosYLineBar As Integer = 90
	Private Shared ReadOnly PosBar As New Point(10, PosYLineBar)

	Public Sub New()

	End Sub

	''' <summary>
	''' Base painting runs first, so everything drawn here lies on top of it.
	''' </summary>
	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		MyBase.OnPaint(e)

		Dim g As Graphics = e.Graphics
		g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
		g.TextContrast = 12

		' With no reading, everything is drawn lit so the layout can be seen, and then dimmed.
		If (Data Is Nothing) Then

			g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)
			g.DrawString("MAX", TextFont, ForeBrush, PosMax)
			g.DrawString("MIN", TextFont, ForeBrush, PosMin)
			g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
			g.DrawString("REL", TextFont, ForeBrush, PosRel)

			DrawSymbol(LcdSymbol.Diode, PosDiode, g)
			DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
			DrawSymbol(LcdSymbol.Battery, PosBat, g)

			Dim maxSize As Integer = CInt(VeryBigLcdFont.SizeInPoints)
			' "/" yields a Double here, so the sum is rounded when it becomes the Integer Y. With
			' a 30 pt font, Y = 30 + 15 - 3.75 - 2 = 39.25, which becomes 39. The bar sits a
			' little above the middle of the digit height.
			PosLcdMinus = New Point(PosLcd.X, PosLcd.Y + (maxSize / 2) - (maxSize / 8) - 2)
			DrawCustomSizeLCD("888.8", maxSize, PosLcd, g)
			Dim minusSignRect2 As New Rectangle(PosLcdMinus, SizeLcdMinus)

			g.FillRectangle(ForeBrush, minusSignRect2)

			g.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
			g.DrawString("DC", TextFont, ForeBrush, PosDC)
			g.DrawString("AC", TextFont, ForeBrush, PosAC)

			g.DrawString("APO", TextFont, ForeBrush, PosAPO)

			g.DrawString("NCV", TextFont, ForeBrush, PosNCV)
			g.DrawString("%", TextFont, ForeBrush, PosPercent)
			g.DrawString("hFE", SmallFont, ForeBrush, PosHFE)

			g.DrawString("n", TextFont, ForeBrush, PosNano)
			g.DrawString("μ", TextFont, ForeBrush, PosMicro)
			g.DrawString("m", TextFont, ForeBrush, PosMilli)
			g.DrawString("V", TextFont, ForeBrush, PosVolt)
			g.DrawString("A", TextFont, ForeBrush, PosAmpere)
			g.DrawString("F", TextFont, ForeBrush, PosFarad)
			g.DrawString("°C", TextFont, ForeBrush, PosCelsius)
			g.DrawString("°F", TextFont, ForeBrush, PosFahrenheit)
			g.DrawString("M", TextFont, ForeBrush, PosMega)
			g.DrawString("k", TextFont, ForeBrush, PosKilo)
			g.DrawString("Ω", TextFont, ForeBrush, PosOmega)
			g.DrawString("Hz", TextFont, ForeBrush, PosHertz)

			g.DrawString("!", BigFont, ForeBrush, PosOverVolt)
			DrawBargraph(60, 60, False, PosBar, g)
			' Called after all drawing so that it covers the complete preview. The Return keeps
			' the live-reading code from running.
			GrayOut(e.Graphics)
			Return
		End If

		' Unlike the other annunciators, this label is drawn for every reading, whatever the flags
		' say.
		g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)

		If Data.Max Then g.DrawString("MAX", TextFont, ForeBrush, PosMax)
		If Data.Min Then g.DrawString("MIN", TextFont, ForeBrush, PosMin)
		If Data.Hold Then g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
		If Data.REL Then g.DrawString("REL", TextFont, ForeBrush, PosRel)

		If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, g)
		If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
		If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBat, g)

		If Data.Auto Then g.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
		If Data.DC Then g.DrawString("DC", TextFont, ForeBrush, PosDC)
		If Data.AC Then g.DrawString("AC", TextFont, ForeBrush, PosAC)

		If Data.APO Then g.DrawString("APO", TextFont, ForeBrush, PosAPO)

		' Range and unit are compared as exact strings. A value that matches none of these cases
		' draws no prefix or no unit.
		If Data.Primary.Range = "n" Then g.DrawString("n", TextFont, ForeBrush, PosNano)
		If Data.Primary.Range = "µ" Then g.DrawString("µ", TextFont, ForeBrush, PosMicro)
		If Data.Primary.Range = "m" Then g.DrawString("m", TextFont, ForeBrush, PosMilli)
		If Data.Primary.Range = "M" Then g.DrawString("M", TextFont, ForeBrush, PosMega)
		If Data.Primary.Range = "k" Then g.DrawString("k", TextFont, ForeBrush, PosKilo)

		If Data.Primary.Unit = "V" Then g.DrawString("V", TextFont, ForeBrush, PosVolt)
		If Data.Primary.Unit = "A" Then g.DrawString("A", TextFont, ForeBrush, PosAmpere)
		If Data.Primary.Unit = "F" Then g.DrawString("F", TextFont, ForeBrush, PosFarad)
		If Data.Primary.Unit = "°C" Then g.DrawString("°C", TextFont, ForeBrush, PosCelsius)
		If Data.Primary.Unit = "°F" Then g.DrawString("°F", TextFont, ForeBrush, PosFahrenheit)
		If Data.Primary.Unit = "Ω" Then g.DrawString("Ω", TextFont, ForeBrush, PosOmega)
		If Data.Primary.Unit = "Hz" Then g.DrawString("Hz", TextFont, ForeBrush, PosHertz)
		If Data.Primary.Unit = "%" Then g.DrawString("%", TextFont, ForeBrush, PosPercent)


		If Data.Primary.Unit = "hFE" Then g.DrawString("hFE", SmallFont, ForeBrush, PosHFE)


		' The overload flag arrives as text, so it lights only when the stored string equals
		' Boolean True's ToString, "True".
		If Data.AdditionalData("Hi") = True.ToString Then g.DrawString("!", BigFont, ForeBrush, PosOverVolt)
		' Same minus-bar offset as in the preview branch, recomputed from the current font size.
		Dim maxSize2 As Integer = CInt(VeryBigLcdFont.SizeInPoints)
		PosLcdMinus = New Point(PosLcd.X, PosLcd.Y + (maxSize2 / 2) - (maxSize2 / 8) - 2)

		Dim minusSignRect As New Rectangle(PosLcdMinus, SizeLcdMinus)

		' An infinite value is shown as an overload text in place of digits. Negative infinity
		' also lands here and may get the minus bar as well.
		If Double.IsInfinity(Data.Primary.Value) Then
			DrawBigLCD(" O.L ", PosLcd, e.Graphics)
		Else
			' Only the magnitude is shown as digits, zero-padded to four; the sign is drawn
			' separately as the bar. For example, RawValue -1234 with DecimalPos 1 gives "1234",
			' then Insert(3, ".") gives "123.4". DecimalPos 0 gives "1234.", and 4 gives ".1234".
			Dim intVal As Integer = Math.Abs(CInt(Data.Primary.RawValue))
			Dim Digits As String = intVal.ToString("0000", App.ICul)
			' A DecimalPos outside 0 to 4 leaves the digits with no decimal point at all.
			If Data.Primary.DecimalPos >= 0 AndAlso Data.Primary.DecimalPos <= 4 Then
				Digits = Digits.Insert(4 - Data.Primary.DecimalPos, ".")
			End If
			DrawCustomSizeLCD(Digits, maxSize2, PosLcd, e.Graphics)

		End If

		' Drawn after the digits, at the rectangle built above from the fresh PosLcdMinus.
		If Data.Negative Then
			g.FillRectangle(ForeBrush, minusSignRect)
		End If
		' Draws the bargraph from the reading's Bargraph value, with the same constant arguments
		' the preview passes except the first.
		DrawBargraph(Data.Bargraph, 60, False, PosBar, g)
	End Sub
End Class
End Namespace
