' Paints a simulated meter display as a Windows Forms control derived from LcdBase. The fonts and
' the pixel positions of every label are fixed once, when the type is first used, and most
' positions are chained off the label to their left. OnPaint has two modes. When Data is Nothing
' it draws every label, the full digit pattern and a full bargraph, then applies GrayOut.
' Otherwise it draws only the labels that the current reading's flags select, plus the big digits
' built by FormatValue. Several flags are read as strings from Data.AdditionalData and must parse
' as Boolean.
Namespace UI.LCD
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class TelviZa_3442
    Inherits LcdBase
#Region "Font definitions"
    Private Shared ReadOnly TinyFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly SmallFont As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly TypeFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly SignFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)
#End Region

    Private Const XOffset As Integer = 6
    Private Const PosYLine1 As Integer = 2
    Private Const PosXLine1Pad As Integer = 13
    ''' <summary>
    ''' Row tops work out as 2, 16, 34, 80 and then 95 for the bargraph, because each row is offset
    ''' from the one above.
    ''' </summary>
    Private Const PosYLine2 As Integer = PosYLine1 + 14
    Private Const PosXLine2Pad As Integer = 7
    Private Const PosYLine3 As Integer = PosYLine2 + 18
    Private Const PosYLine3Pad As Integer = 10
    Private Const PosXLine3 As Integer = 4
    Private Const PosYLine4 As Integer = PosYLine3 + 46
    Private Const PosXLine4Pad As Integer = 23
    Private Const PosYLineBarGraph As Integer = PosYLine4 + 15
    Private Const Max_Bargraph_Value As Integer = 40
#Region "Positions on the LCD"
#Region "First line"
    Private Shared ReadOnly PosAuto As New Point(1, PosYLine1)
    ''' <summary>
    ''' The first row runs left to right: AUTO at 1, HiRes at 34, A at 67, HOLD at 73, Δ at 106, LP
    ''' at 119, the beep symbol at 187 and the battery at 213.
    ''' </summary>
    Private Shared ReadOnly PosHiRes As New Point(PosAuto.X + 13 + 20, PosYLine1)
    Private Shared ReadOnly PosA As New Point(PosHiRes.X + 13 + 20, PosYLine1)
    Private Shared ReadOnly PosHold As New Point(PosA.X + 13 - 7, PosYLine1)
    Private Shared ReadOnly PosDelta As New Point(PosHold.X + 13 + 20, PosYLine1)
    Private Shared ReadOnly PosLowPass As New Point(PosDelta.X + 13, PosYLine1)
    Private Shared ReadOnly PosBeep As New Point(PosLowPass.X + 13 + 55, PosYLine1)
    Private Shared ReadOnly PosBatt As New Point(PosBeep.X + 26, PosYLine1)
#End Region
#Region "Second line"
    Private Shared ReadOnly PosManual As New Point(1, PosYLine2)
    ''' <summary>
    ''' The Y value is fixed at 21 rather than PosYLine2 (16), so the diode symbol sits 5 pixels
    ''' lower than the text labels on this row.
    ''' </summary>
    Private Shared ReadOnly PosDiode As New Point(PosManual.X + PosXLine2Pad + 38, 21)
    ''' <summary>
    ''' The chained X values come out as °C 48, °F 57, m 67, s 75, µ 81, n 88, F 95, M 102, k 109, Ω
    ''' 116, k 123, Hz 130 and % 144. Moving one label shifts every label after it.
    ''' </summary>
    Private Shared ReadOnly PosCelsius As New Point(PosDiode.X + PosXLine2Pad - 5, PosYLine2)
    Private Shared ReadOnly PosFahrenheit As New Point(PosCelsius.X + PosXLine2Pad + 2, PosYLine2)
    Private Shared ReadOnly PosMilli1 As New Point(PosFahrenheit.X + PosXLine2Pad + 3, PosYLine2)
    Private Shared ReadOnly PosSeconds As New Point(PosMilli1.X + PosXLine2Pad + 1, PosYLine2)
    Private Shared ReadOnly PosMicro1 As New Point(PosSeconds.X + PosXLine2Pad - 1, PosYLine2)
    Private Shared ReadOnly PosNano As New Point(PosMicro1.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosFarad As New Point(PosNano.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosMega As New Point(PosFarad.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosKilo1 As New Point(PosMega.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosOhm As New Point(PosKilo1.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosKilo2 As New Point(PosOhm.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosHertz As New Point(PosKilo2.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosPercent As New Point(PosHertz.X + PosXLine2Pad + 7, PosYLine2)
    Private Shared ReadOnly PosMilli2 As New Point(PosPercent.X + PosXLine2Pad + 4, PosYLine2)
    ''' <summary>
    ''' This is chained from PosPercent rather than PosMilli2, so it gives 156 against PosMilli2's
    ''' 155. The second µ and the second m share almost the same slot ahead of V at 162 and A at
    ''' 166.
    ''' </summary>
    Private Shared ReadOnly PosMicro2 As New Point(PosPercent.X + PosXLine2Pad + 5, PosYLine2)
    Private Shared ReadOnly PosVolt As New Point(PosMilli2.X + PosXLine2Pad, PosYLine2)
    Private Shared ReadOnly PosAmpere As New Point(PosVolt.X + PosXLine2Pad - 3, PosYLine2)
#End Region
#Region "Third line"
    Private Shared ReadOnly PosLoZ As New Point(PosManual.X, PosYLine2 + 10)
    ''' <summary>
    ''' This works out to X = 1 - 7 - 4 = -10, so the big digits start ten pixels left of the
    ''' control's edge, at Y 34.
    ''' </summary>
    Private Shared ReadOnly PosDigits As New Point(PosLoZ.X - PosXLine2Pad - 4, PosYLine3)
    ''' <summary>
    ''' AC lands at (4, 56), DC at (4, 66), BLE at (8, 111) and the lightning glyph at (6, 37).
    ''' </summary>
    Private Shared ReadOnly PosAC As New Point(PosXLine3, PosYLine3 + PosYLine3Pad + 12)
    Private Shared ReadOnly PosDC As New Point(PosXLine3, PosAC.Y + 10)
    Private Shared ReadOnly PosBLE As New Point(PosDC.X + 4, PosDC.Y + 17 + 28)
    Private Shared ReadOnly PosLightning As New Point(PosLoZ.X + 5, PosLoZ.Y + 10 + 1)
#End Region
#Region "4th line"
    Private Shared ReadOnly PosPMax As New Point(PosXLine4Pad + 7, PosYLine4)
    Private Shared ReadOnly PosPMin As New Point(PosPMax.X + PosXLine4Pad, PosYLine4)
    Private Shared ReadOnly PosAvg As New Point(PosPMin.X + PosXLine4Pad, PosYLine4)
    Private Shared ReadOnly PosACDC As New Point(PosAvg.X + PosXLine4Pad, PosYLine4)
    ''' <summary>
    ''' PosACDC.X is 99, so the sum is 133.5. VB's CInt rounds halves to even, which gives 134.
    ''' </summary>
    Private Shared ReadOnly PosSmallDigits As New Point(CInt(PosACDC.X + 34.5), PosYLine4)
#End Region
#Region "BarGraph Points"
    Private Shared ReadOnly PosBargraph As New Point(PosXLine4Pad + 2, PosYLineBarGraph)
#End Region
#End Region

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Base painting runs first, so everything below is drawn on top of what LcdBase paints.
        MyBase.OnPaint(e)
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' GDI+ accepts TextContrast from 0 to 12, so 12 is the top of the range.
        e.Graphics.TextContrast = 12
        ' With no reading, every label is drawn in one pass and then grayed out. Some labels
        ' appear only in this branch: the battery, "s", Lo Z, the lightning glyph, the small
        ' digits and the bargraph.
        If Data Is Nothing Then
            e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)
            e.Graphics.DrawString("HiRes", TinyFont, ForeBrush, PosHiRes)
            e.Graphics.DrawString("A", TinyFont, ForeBrush, PosA)
            e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)
            e.Graphics.DrawString("Δ", TinyFont, ForeBrush, PosDelta)
            e.Graphics.DrawString("LP", TinyFont, ForeBrush, PosLowPass)
            DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)
            DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            e.Graphics.DrawString("Manual", TinyFont, ForeBrush, PosManual)
            DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)
            e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
            e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli1)
            e.Graphics.DrawString("s", TinyFont, ForeBrush, PosSeconds)
            e.Graphics.DrawString("µ", TinyFont, ForeBrush, PosMicro1)
            e.Graphics.DrawString("n", TinyFont, ForeBrush, PosNano)
            e.Graphics.DrawString("F", TinyFont, ForeBrush, PosFarad)
            e.Graphics.DrawString("M", TinyFont, ForeBrush, PosMega)
            e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo1)
            e.Graphics.DrawString("Ω", TinyFont, ForeBrush, PosOhm)
            e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo2)
            e.Graphics.DrawString("Hz", TinyFont, ForeBrush, PosHertz)
            e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercent)
            e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli2)
            e.Graphics.DrawString("µ", TinyFont, ForeBrush, PosMicro2)
            e.Graphics.DrawString("V", TinyFont, ForeBrush, PosVolt)
            e.Graphics.DrawString("A", TinyFont, ForeBrush, PosAmpere)
            e.Graphics.DrawString("AC", SmallFont, ForeBrush, PosAC)
            e.Graphics.DrawString("DC", SmallFont, ForeBrush, PosDC)
            e.Graphics.DrawString("Lo Z", TinyFont, ForeBrush, PosLoZ)
            DrawSymbol(LcdSymbol.BLE, PosBLE, e.Graphics)
            e.Graphics.DrawString(ChrW(9889), SmallFont, ForeBrush, PosLightning)
            e.Graphics.DrawString("PMAX", TinyFont, ForeBrush, PosPMax)
            e.Graphics.DrawString("PMIN", TinyFont, ForeBrush, PosPMin)
            e.Graphics.DrawString("AVG", TinyFont, ForeBrush, PosAvg)
            e.Graphics.DrawString("AC+DC", TinyFont, ForeBrush, PosACDC)
            e.Graphics.DrawString("1360000", TinyFont, ForeBrush, PosSmallDigits)
            ' A fixed pattern fills the big digit area, and the bargraph is drawn at its maximum
            ' of 40 for both values.
            DrawBigLCD("-88888", PosDigits, e.Graphics)
            DrawBargraph(Max_Bargraph_Value, Max_Bargraph_Value, True, PosBargraph, e.Graphics)
            GrayOut(e.Graphics)
            ' Returning here keeps the live-data drawing below from running on a null Data.
            Return
        Else
            ' With a reading present the BLE symbol is always drawn, and only the labels selected
            ' below are added to it.
            DrawSymbol(LcdSymbol.BLE, PosBLE, e.Graphics)
            Dim PrimaryUnitIsSecondary As Boolean
            ' Units not listed here draw no unit label. Seconds is one example, because PosSeconds
            ' is never used in this branch.
            Select Case Data.Primary.Unit
                Case "°C"
                    e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)
                Case "°F"
                    e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
                Case "F"
                    e.Graphics.DrawString("F", TinyFont, ForeBrush, PosFarad)
                Case "Ω"
                    e.Graphics.DrawString("Ω", TinyFont, ForeBrush, PosOhm)
                Case "Hz"
                    e.Graphics.DrawString("Hz", TinyFont, ForeBrush, PosHertz)
                Case "%"
                    e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercent)
                Case "V"
                    e.Graphics.DrawString("V", TinyFont, ForeBrush, PosVolt)
                Case "A"
                    e.Graphics.DrawString("A", TinyFont, ForeBrush, PosAmpere)
            End Select
            ' Boolean.Parse accepts only "True" or "False", ignoring case and surrounding
            ' whitespace. Any other text throws a FormatException and Nothing throws an
            ' ArgumentNullException, and either one aborts the paint.
            PrimaryUnitIsSecondary = Boolean.Parse(Data.AdditionalData("UnitPrefixIsSecondary"))
            ' The flag, not the unit, decides which prefix slot is used for µ, m and k. For
            ' example, k with the flag True goes to PosKilo2 (123), just left of Hz. With the flag
            ' False it goes to PosKilo1 (109), just left of Ω.
            Select Case Data.Primary.Range
                Case "M"
                    e.Graphics.DrawString("M", TinyFont, ForeBrush, PosMega)
                Case "n"
                    e.Graphics.DrawString("n", TinyFont, ForeBrush, PosNano)
                Case "µ"
                    If PrimaryUnitIsSecondary Then
                        e.Graphics.DrawString("µ", TinyFont, ForeBrush, PosMicro2)
                    Else
                        e.Graphics.DrawString("µ", TinyFont, ForeBrush, PosMicro1)
                    End If
                Case "m"
                    If PrimaryUnitIsSecondary Then
                        e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli2)
                    Else
                        e.Graphics.DrawString("m", TinyFont, ForeBrush, PosMilli1)
                    End If
                Case "k"
                    If PrimaryUnitIsSecondary Then
                        e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo2)
                    Else
                        e.Graphics.DrawString("k", TinyFont, ForeBrush, PosKilo1)
                    End If
            End Select
            If Data.Hold Then e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)
            ' Like the prefix flag, each of these AdditionalData entries must parse as a Boolean
            ' or the paint throws.
            If Boolean.Parse(Data.AdditionalData("Flags1:HiRes")) Then e.Graphics.DrawString("HiRes", TinyFont, ForeBrush, PosHiRes)
            If Boolean.Parse(Data.AdditionalData("Flags1:A")) Then e.Graphics.DrawString("A", TinyFont, ForeBrush, PosA)
            If Boolean.Parse(Data.AdditionalData("Flags1:LoPass")) Then e.Graphics.DrawString("LP", TinyFont, ForeBrush, PosLowPass)
            If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)
            If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

            ' REL takes priority over the range mode: it shows Δ and also Manual, and the Auto and
            ' Manual flags are ignored while it is set.
            If Data.REL Then
                e.Graphics.DrawString("Δ", TinyFont, ForeBrush, PosDelta)
                e.Graphics.DrawString("Manual", TinyFont, ForeBrush, PosManual)
            ElseIf Data.Auto Then
                e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)
            ElseIf Data.Manual Then
                e.Graphics.DrawString("Manual", TinyFont, ForeBrush, PosManual)
            End If

            ' When AC and DC are both set, only the small AC+DC label on the fourth row is shown.
            ' The large AC and DC labels on the left stay blank.
            If Data.AC And Data.DC Then
                e.Graphics.DrawString("AC+DC", TinyFont, ForeBrush, PosACDC)
            Else
                If Data.AC Then e.Graphics.DrawString("AC", SmallFont, ForeBrush, PosAC)
                If Data.DC Then e.Graphics.DrawString("DC", SmallFont, ForeBrush, PosDC)
            End If

            ' Peak modes win over min/max. Max and Min together show AVG. Otherwise MAX and MIN
            ' reuse the PMAX and PMIN positions, and the leading space aligns them under those
            ' wider labels.
            If Data.PMax Then
                e.Graphics.DrawString("PMAX", TinyFont, ForeBrush, PosPMax)
            ElseIf Data.PMin Then
                e.Graphics.DrawString("PMIN", TinyFont, ForeBrush, PosPMin)
            ElseIf Data.Max And Data.Min Then
                e.Graphics.DrawString("AVG", TinyFont, ForeBrush, PosAvg)
            Else
                If Data.Max Then e.Graphics.DrawString(" MAX", TinyFont, ForeBrush, PosPMax)
                If Data.Min Then e.Graphics.DrawString(" MIN", TinyFont, ForeBrush, PosPMin)
            End If

            ' Positive infinity is drawn as an overload text instead of a number. The spacing and
            ' the dot position vary with the unit, and for ohms also with whether the range is M.
            If Data.Primary.Value = Double.PositiveInfinity Then
                Select Case Data.Primary.Unit
                    Case "Ω"
                        If Data.Primary.Range = "M" Then
                            DrawBigLCD("  O.L ", PosDigits, e.Graphics)
                        Else
                            DrawBigLCD("  OL. ", PosDigits, e.Graphics)
                        End If
                    Case "V"
                        DrawBigLCD("  .OL ", PosDigits, e.Graphics)
                    Case Else
                        DrawBigLCD(" OL ", PosDigits, e.Graphics)
                End Select
            Else
                ' HiRes is parsed again here because FormatValue uses it to shift the decimal
                ' position.
                Dim HiRes As Boolean = Boolean.Parse(Data.AdditionalData("Flags1:HiRes"))
                DrawBigLCD(FormatValue(Data.Primary.Value, Data.Primary.DecimalPos, HiRes), PosDigits, e.Graphics)
            End If
        End If
    End Sub

#Region "Helper Functions"
    ''' <summary>
    ''' Builds the 7-character string for the big digits. The sign comes from Data.Negative, not
    ''' from Value, because the absolute value is taken first. Each format starts with a literal
    ''' space, which reserves a place where the minus sign can go. For example, Value 12.3 with
    ''' DecimalPosition 2, HiRes True and Negative gives " ##0.00" → " 12.30", and the result is "
    ''' -12.30".
    ''' </summary>
    Private Function FormatValue(Value As Double, DecimalPosition As Integer, HiRes As Boolean) As String
        Const DigitCount As Integer = 7
        ' Seven leading spaces pad the number so that the final Substring always has 7 characters
        ' to take, even for short numbers.
        Dim TempValue As String = New String(" "c, DigitCount)
        Value = Math.Abs(Value)
        ' Without HiRes, one decimal place fewer is shown. A DecimalPosition of 3 therefore uses
        ' the two-decimal format.
        If Not HiRes Then DecimalPosition -= 1
        ' A position outside 0 to 4, such as 0 without HiRes, which becomes -1, appends nothing.
        ' The result is then all spaces, or "     - " when the reading is negative.
        Select Case DecimalPosition
            Case 4
                TempValue &= Value.ToString(" 0.0000", App.ICul)
            Case 3
                TempValue &= Value.ToString(" #0.000", App.ICul)
            Case 2
                TempValue &= Value.ToString(" ##0.00", App.ICul)
            Case 1
                TempValue &= Value.ToString(" ###0.0", App.ICul)
            Case 0
                ' The trailing space keeps whole numbers aligned with the decimal formats. It is
                ' also why the sign scan below starts one character before the end.
                TempValue &= Value.ToString(" ####0 ", App.ICul)
        End Select

        If Data.Negative Then
            Dim valueChars As Char() = TempValue.ToCharArray()
            ' Scans leftward from the second-to-last character and turns the first space into "-",
            ' which places the sign directly before the leftmost digit. For " 5 " padded to "
            ' 5 ", index 8 is "5", so index 7 becomes "-" and the result is "    -5 ".
            For i As Integer = valueChars.Length - 2 To 0 Step -1
                If valueChars(i) = " "c Then
                    valueChars(i) = "-"c
                    Exit For
                End If
            Next
            TempValue = New String(valueChars)
        End If
        ' The last 7 characters are kept. A number longer than the field loses its leftmost
        ' characters: 123.4567 in the 4-decimal format gives "23.4567".
        Return TempValue.Substring(TempValue.Length - DigitCount)
    End Function

    ''' <summary>
    ''' Rescales a reading so that values with different decimal positions share one integer scale,
    ''' with two decimals as the reference. For example, 1234 with DecimalPos 0 gives 12.34, which
    ''' becomes 12. Decimal positions not listed, including 2 and 4, pass through unscaled. CInt
    ''' rounds halves to even and throws OverflowException outside the Integer range.
    ''' </summary>
    Private Function AdjustForBargraphValue(Value As Double, DecimalPos As Integer) As Integer
        Dim newValue As Double = Value
        Select Case DecimalPos
            Case 0
                newValue /= 100
            Case 1
                newValue /= 10
            Case 3
                newValue *= 10
        End Select

        Return CInt(newValue)
    End Function
#End Region
End Class
End Namespace
