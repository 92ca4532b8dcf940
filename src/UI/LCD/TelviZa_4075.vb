' Paints a dual-readout multimeter-style LCD on an LcdBase control: a large primary reading with
' its annunciators, and a small secondary reading with its own percent, k and Hz marks. OnPaint
' runs the base painting and then, inside one Try, takes one of two paths. With no Data it draws
' every element with placeholder readings and calls GrayOut. Otherwise it draws what the flags and
' the primary and secondary units and ranges select. The primary digits are formatted here from
' Value with decimals chosen by magnitude, the secondary digits come from FiveDigitMagnitude, and
' both readings carry a leading sign cell.
Namespace UI.LCD
    <Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class TelviZa_4075
        Inherits LcdBase

#Region "Constants"
        ''' <summary>
        ''' Y coordinates of the annunciator rows. The fifth row holds RTD, 385 and the secondary k
        ''' and Hz marks, some of them placed with the literal 77.
        ''' </summary>
        Private Const PosYLine1 = 30
        Private Const PosYLine2 = 41
        Private Const PosYLine3 = 52
        Private Const PosYLine4 = 65
        Private Const PosYLine5 = 77
        ''' <summary>
        ''' Shared by all instances and created once; positions are fixed points and do not follow
        ''' the font size.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font = New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)


#End Region
#Region "Positions"

        ''' <summary>
        ''' Each mark has one fixed top-left point. A lit mark is drawn there and an unlit one is
        ''' simply not drawn.
        ''' </summary>
        Private Shared ReadOnly PosAC As Point = New Point(25, PosYLine1)
        Private Shared ReadOnly PosDegreeC As Point = New Point(147, PosYLine1)
        Private Shared ReadOnly PosDegreeF As Point = New Point(158, PosYLine1)
        Private Shared ReadOnly PosCont As Point = New Point(10, 51)
        ''' <summary>
        ''' The µ, n and m prefixes on the second row are drawn whenever Data.Primary.Range matches,
        ''' whatever the primary unit is. The same holds for M and k on the third row.
        ''' </summary>
        Private Shared ReadOnly Posµ As Point = New Point(146, PosYLine2)
        Private Shared ReadOnly Posn As Point = New Point(150, PosYLine2)
        Private Shared ReadOnly Posm As Point = New Point(154, PosYLine2)
        Private Shared ReadOnly PosV As Point = New Point(160, PosYLine2)
        Private Shared ReadOnly PosA As Point = New Point(164, PosYLine2)
        Private Shared ReadOnly PosF As Point = New Point(168, PosYLine2)
        Private Shared ReadOnly PosDiode As Point = New Point(10, 67)
        Private Shared ReadOnly PosDC As Point = New Point(25, PosYLine3)
        Private Shared ReadOnly PosMega As Point = New Point(146, PosYLine3)
        Private Shared ReadOnly Posk As Point = New Point(152, PosYLine3)
        Private Shared ReadOnly PosOhmega As Point = New Point(157, PosYLine3)
        Private Shared ReadOnly PosHz As Point = New Point(163, PosYLine3)
        Private Shared ReadOnly PosTC As Point = New Point(9, PosYLine4)
        Private Shared ReadOnly PosPercent As Point = New Point(160, PosYLine4)
        Private Shared ReadOnly PosRtd As Point = New Point(10, PosYLine5)
        Private Shared ReadOnly Pos385 As Point = New Point(25, 77)
        ''' <summary>
        ''' PosK2 and PosHz2 belong to the secondary reading and are driven by Data.Secondary, not
        ''' Data.Primary.
        ''' </summary>
        Private Shared ReadOnly PosK2 As Point = New Point(158, PosYLine5)
        Private Shared ReadOnly PosHz2 As Point = New Point(162, 77)
        ''' <summary>
        ''' PosLcd takes the large primary digits through DrawLCD, and PosLcd2 takes the small
        ''' secondary digits.
        ''' </summary>
        Private Shared ReadOnly PosLcd As Point = New Point(13, 31)
        Private Shared ReadOnly PosLcd2 As Point = New Point(70, 65)

#End Region
#Region "Methods"

        ''' <summary>
        ''' Base painting runs first so everything here lands on top of it; 12 is the highest value
        ''' TextContrast accepts.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Any exception while painting is caught here, and breaks only into an attached
            ' debugger. Whatever was drawn before it stays, and the rest of the frame is skipped.
            Try
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                e.Graphics.TextContrast = 12
                ' With no data every element and both placeholder readouts are drawn, and GrayOut
                ' is applied after all of them.
                If Data Is Nothing Then
                    e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                    e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                    e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                    DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                    e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                    e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                    e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                    DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                    e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                    e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                    e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                    e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                    e.Graphics.DrawString("TC", TextFont, ForeBrush, PosTC)
                    e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
                    e.Graphics.DrawString("RTD", TextFont, ForeBrush, PosRtd)
                    e.Graphics.DrawString("385", TextFont, ForeBrush, Pos385)
                    e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)
                    DrawLCD("-8888.8", PosLcd, e.Graphics)
                    DrawSmallLCD("-8888.8", PosLcd2, e.Graphics)
                    GrayOut(e.Graphics)
                Else
                    If (Data.AC) Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                    If (Data.Primary.Unit = "°C") Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                    If (Data.Primary.Unit = "°F") Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                    If (Data.Beep) Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                    If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    If (Data.Primary.Range = "n") Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                    If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                    If (Data.Primary.Unit = "V") Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    If (Data.Primary.Unit = "A") Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    If (Data.Primary.Unit = "F") Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                    If (Data.Diode) Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                    If (Data.DC) Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                    If (Data.Primary.Range = "M") Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                    If (Data.Primary.Range = "k") Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                    If (Data.Primary.Unit = "Ω") Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                    If (Data.Primary.Unit = "Hz") Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                    ' TC is lit for any primary unit starting with the degree sign, so it appears
                    ' with both °C and °F.
                    If (Data.Primary.Unit.StartsWith("°")) Then e.Graphics.DrawString("TC", TextFont, ForeBrush, PosTC)
                    ' The percent, k and Hz marks on the lower rows follow the secondary reading,
                    ' so they can appear beside a primary reading in a different unit.
                    If (Data.Secondary.Unit = "%") Then e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
                    If (Data.Secondary.Range = "k") Then e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
                    If (Data.Secondary.Unit = "Hz") Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)
                    ' Infinite values replace the digits with the overload or underload text.
                    ' Finite values go on to the five-digit limit check below.
                    If (Double.IsPositiveInfinity(Data.Primary.Value)) Then
                        DrawLCD("  .  OL  ", PosLcd, e.Graphics)
                    ElseIf (Double.IsNegativeInfinity(Data.Primary.Value)) Then
                        DrawLCD("  UL  ", PosLcd, e.Graphics)
                    ElseIf (Not Math.Abs(Data.Primary.Value) < 100000) Then
                        ' A reading past the five digits, or NaN, shows as overload too.
                        DrawLCD("  .  OL  ", PosLcd, e.Graphics)
                    Else
                        ' The readout holds five digits, so the number of decimals shrinks as the
                        ' magnitude grows. Select Case takes the first matching range, so boundary
                        ' values fall into the lower range: 10 gets 4 decimals and 100 gets 3.
                        ' Values from 100000 up and NaN took the overload branch above.
                        Dim Value = Math.Abs(Data.Primary.Value), Decimals As Integer, Text As String
                        Select Case (Value)
                            Case 0 To 10
                                Decimals = 4
                            Case 10 To 100
                                Decimals = 3
                            Case 100 To 1000
                                Decimals = 2
                            Case 1000 To 10000
                                Decimals = 1
                            Case 10000 To 100000
                                Decimals = 0
                            Case Else
                                Throw New App.DeveloperOutOfCoffeeException("P4075 LCD: Unknown data to display!")
                        End Select
                        ' The format pads the integer part to five digits and keeps up to four
                        ' decimals, dropping trailing zeros; Math.Round rounds midpoints to the
                        ' even digit by default. For example 12.3456 takes 3 decimals, rounds to
                        ' 12.346, formats as 00012.346 and is cut to 12.346. Likewise 0.5 formats
                        ' as 00000.5 and is cut to 0000.5, and a whole value such as 5 has no
                        ' point and shows as 00005.
                        Text = String.Format(App.ICul, "{0:00000.####}", Math.Round(Value, Decimals))
                        ' Six characters are kept when a point is present and five otherwise, so
                        ' exactly five digits remain either way.
                        Text = Text.Substring(Text.Length - If(Text.Contains("."), 6, 5))
                        ' The sign comes from the signed Value while the digits came from its
                        ' magnitude. A negative zero compares equal to zero and gets a space.
                        If (Data.Primary.Value < 0) Then
                            Text = "-" & Text
                        Else
                            Text = " " & Text
                        End If
                        DrawLCD(Text, PosLcd, e.Graphics)
                    End If
                    ' The secondary readout and its sign are drawn only when Data.Secondary.IsSet;
                    ' otherwise nothing is drawn at PosLcd2.
                    If (Data.Secondary.IsSet) Then
                        If (Double.IsPositiveInfinity(Data.Secondary.Value)) Then
                            ' Infinite secondary values replace the digits with the overload or
                            ' underload text and carry no sign cell.
                            DrawLCD("  OL  ", PosLcd2, e.Graphics)
                        ElseIf (Double.IsNegativeInfinity(Data.Secondary.Value)) Then
                            DrawLCD("  UL  ", PosLcd2, e.Graphics)
                        Else
                            ' The magnitude is padded so the minus sign cannot end up between
                            ' digits; it is put back in front below. It is rounded as
                            ' FiveDigitMagnitude says, so the cut drops only padding. For example,
                            ' 50.25 becomes "0000050.25" and is cut to "050.25", and 1234.567
                            ' becomes "1234.6".
                            Dim Digits = "00000" & FiveDigitMagnitude(Data.Secondary.Value)
                            Digits = Digits.Substring(Digits.Length - If(Digits.Contains("."), 6, 5))
                            ' As with the primary reading, the sign cell keeps the digits in
                            ' place: a minus for negative values and a space otherwise.
                            If (Data.Secondary.Value < 0) Then
                                Digits = "-" & Digits
                            Else
                                Digits = " " & Digits
                            End If
                            DrawSmallLCD(Digits, PosLcd2, e.Graphics)
                        End If
                    End If
                End If
            Catch ex As Exception
                If Debugger.IsAttached Then Debugger.Break()
            End Try
        End Sub

#End Region
    End Class
End Namespace
