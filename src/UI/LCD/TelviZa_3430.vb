' Paints the face of a multimeter-style LCD on an LcdBase control. Each annunciator, unit and
' prefix sits at a fixed shared point, and the symbols, main reading and bargraph are drawn
' through the DrawSymbol, DrawLCD and DrawBargraph helpers. OnPaint has two paths. With no Data it
' draws every element plus a placeholder reading and bargraph, then calls GrayOut. With Data it
' draws only what the flags and the primary unit and range select, then the primary reading, then
' the bargraph when it is visible.
Imports System.Drawing.Drawing2D

Namespace UI.LCD
    <Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class TelviZa_3430
        Inherits LcdBase

#Region "Constants"
        ''' <summary>
        ''' Y coordinates of the annunciator rows. Some positions below use literal Y values that
        ''' match these rows or sit between them.
        ''' </summary>
        Private Const PosYLine1 = 26
        Private Const PosYLine2 = 35
        Private Const PosYLine3 = 43
        Private Const PosYLine4 = 50
        Private Const PosYLine5 = 57
        Private Const PosYLine6 = 65
        ''' <summary>
        ''' Both fonts are shared by every instance and created once per type. Positions are fixed
        ''' points, so changing a font size moves nothing.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font = New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly SmallFont As Font = New Font("Arial", 6, FontStyle.Bold, GraphicsUnit.Point)

#End Region
#Region "Positions"

        ''' <summary>
        ''' Top-left corners for DrawString and the symbol helpers. Each element has one fixed
        ''' point, so its lit and unlit states differ only in whether it is drawn at all.
        ''' </summary>
        Private Shared ReadOnly PosAuto As Point = New Point(10, PosYLine1)
        Private Shared ReadOnly PosDiode As Point = New Point(44, 33)
        Private Shared ReadOnly PosCont As Point = New Point(61, 32)
        Private Shared ReadOnly PosHold As Point = New Point(57, PosYLine1)
        Private Shared ReadOnly PosMax As Point = New Point(79, PosYLine1)
        Private Shared ReadOnly PosMin As Point = New Point(97, PosYLine1)
        Private Shared ReadOnly PosRel As Point = New Point(112, PosYLine1)
        Private Shared ReadOnly PosPMax As Point = New Point(127, PosYLine1)
        Private Shared ReadOnly PosPMin As Point = New Point(147, PosYLine1)
        Private Shared ReadOnly PosBatt As Point = New Point(14, 45)
        Private Shared ReadOnly PosUSB As Point = New Point(140, 35)
        Private Shared ReadOnly PosDC As Point = New Point(10, 43)
        ''' <summary>
        ''' The capacitance prefixes n, µ and m share the row of F and sit just left of it. µ and m
        ''' have a second pair of points on the volts and amps row, and the unit decides which pair
        ''' is used.
        ''' </summary>
        Private Shared ReadOnly PosnF As Point = New Point(146, 43)
        Private Shared ReadOnly PosµF As Point = New Point(150, 43)
        Private Shared ReadOnly PosmF As Point = New Point(154, 43)
        Private Shared ReadOnly PosF As Point = New Point(160, 43)
        Private Shared ReadOnly PosDegreeC As Point = New Point(140, PosYLine4)
        Private Shared ReadOnly PosDegreeF As Point = New Point(149, PosYLine4)
        Private Shared ReadOnly PosPercent As Point = New Point(158, PosYLine4)
        Private Shared ReadOnly PosAC As Point = New Point(10, PosYLine5)
        Private Shared ReadOnly PosµAV As Point = New Point(146, PosYLine5)
        Private Shared ReadOnly PosmAV As Point = New Point(150, PosYLine5)
        Private Shared ReadOnly PosV As Point = New Point(156, PosYLine5)
        Private Shared ReadOnly PosA As Point = New Point(160, PosYLine5)
        Private Shared ReadOnly PosAPO As Point = New Point(10, PosYLine6)
        ''' <summary>
        ''' k and M share the Ω and Hz row but are drawn for any unit whose range matches, not only
        ''' for resistance or frequency.
        ''' </summary>
        Private Shared ReadOnly Posk As Point = New Point(142, PosYLine6)
        Private Shared ReadOnly PosMega As Point = New Point(145, PosYLine6)
        Private Shared ReadOnly PosOhmega As Point = New Point(150, PosYLine6)
        Private Shared ReadOnly PosHz As Point = New Point(155, PosYLine6)
        Private Shared ReadOnly PosLcd As Point = New Point(5, 40)
        Private Shared ReadOnly PosBar As Point = New Point(15, 75)

#End Region
#Region "Methods"

        ''' <summary>
        ''' Base painting runs first so everything here is drawn on top of it. The text hint and
        ''' contrast are set before either path draws any label; 12 is the highest value
        ''' TextContrast accepts.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12
            ' Without data every element is drawn at once and GrayOut is applied after them. The
            ' Return keeps the data path below from reading the null Data.
            If Data Is Nothing Then
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("Pmax", TextFont, ForeBrush, PosPMax)
                e.Graphics.DrawString("Pmin", TextFont, ForeBrush, PosPMin)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("PC-LINK", SmallFont, ForeBrush, PosUSB)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                ' Placeholder reading and bargraph; the bargraph call passes the same 44 and False
                ' as the live call at the end.
                DrawLCD("-8888.8", PosLcd, e.Graphics)
                DrawBargraph(-45, 44, False, PosBar, e.Graphics)
                GrayOut(e.Graphics)
                Return
            End If
            If (Data.Auto) Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            If (Data.Diode) Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            If (Data.Beep) Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
            If (Data.Hold) Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
            If (Data.Max) Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            If (Data.Min) Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            If (Data.REL) Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
            If (Data.PMax) Then e.Graphics.DrawString("Pmax", TextFont, ForeBrush, PosPMax)
            If (Data.PMin) Then e.Graphics.DrawString("Pmin", TextFont, ForeBrush, PosPMin)
            If (Data.Batt) Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            ' PC-LINK has no flag in Data and is drawn on every live frame.
            e.Graphics.DrawString("PC-LINK", SmallFont, ForeBrush, PosUSB)
            If (Data.DC) Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
            ' With unit F the prefix goes on the capacitance row and F is always drawn, so a range
            ' other than n, µ or m shows F with no prefix.
            If (Data.Primary.Unit = "F") Then
                If (Data.Primary.Range = "n") Then e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
            End If
            If (Data.Primary.Unit = "°C") Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            If (Data.Primary.Unit = "°F") Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
            If (Data.Primary.Unit = "%") Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            If (Data.AC) Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
            ' Volts and amps share one prefix pair. Only µ and m are handled here; a k or M range
            ' with these units is drawn by the range checks after this block.
            If (Data.Primary.Unit = "A") OrElse (Data.Primary.Unit = "V") Then

                If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                If (Data.Primary.Unit = "V") Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                If (Data.Primary.Unit = "A") Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
            End If
            If (Data.APO) Then e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
            If (Data.Primary.Range = "k") Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            If (Data.Primary.Range = "M") Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            If (Data.Primary.Unit = "Ω") Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            If (Data.Primary.Unit = "Hz") Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
            ' Positive infinity shows the overload text and negative infinity the underload text.
            ' Each replaces the digits entirely and has no sign cell.
            If (Double.IsPositiveInfinity(Data.Primary.Value)) Then
                DrawLCD("  .OL  ", PosLcd, e.Graphics)
            ElseIf (Double.IsNegativeInfinity(Data.Primary.Value)) Then
                DrawLCD("  UL  ", PosLcd, e.Graphics)
            Else
                ' Digits come from the integer RawValue padded to five places, not from Value, and
                ' DecimalPos counts digits from the left. For example RawValue 5 with DecimalPos 3
                ' gives 00005, then 000.05, and the loop blanks two leading zeros to give "
                ' 0.05", keeping the zero before the point.
                Dim Digits = Data.Primary.RawValue.ToString("00000", App.ICul)
                ' With DecimalPos 0 no point is inserted and no zeros are blanked, so 42 shows as
                ' 00042. DecimalPos must not exceed 5, since String.Insert throws for an index
                ' past the end of the string.
                If (Data.Primary.DecimalPos > 0) Then
                    Digits = Digits.Insert(Data.Primary.DecimalPos, ".")
                    ' The loop stops at Length - 2 so that Digits(i + 1) always lies in the string.
                    For i = 0 To Digits.Length - 2
                        ' Blanking stops at the first nonzero digit or at the zero just before the
                        ' point. Exactly i characters become spaces, so the string keeps its
                        ' length and each digit stays in the same LCD cell.
                        If (Digits(i) <> "0" OrElse Digits(i + 1) = ".") Then
                            Digits = New String(" "c, i) + Digits.Substring(i)
                            Exit For
                        End If
                    Next
                End If
                ' A sign cell is always present, a minus for a negative Value and a space
                ' otherwise, so the digits do not shift between positive and negative readings.
                ' The sign is taken from Value, not from RawValue.
                DrawLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") + Digits, PosLcd, e.Graphics)
            End If
            ' Data.Bargraph is passed as it is, with no clamping here, and only when the bargraph
            ' is flagged visible.
            If (Data.BargraphVisible) Then
                DrawBargraph(Data.Bargraph, 44, False, PosBar, e.Graphics)
            End If
        End Sub

#End Region
    End Class
End Namespace
