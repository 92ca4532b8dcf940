' Paints a meter-style display over the base LcdBase drawing: text labels, symbols, a large
' numeric readout and a bargraph, each at a fixed pixel position. Positions are shared read-only
' points, most built from five row constants, so changing a row constant moves every label on that
' row. When Data is Nothing, the paint path draws every element with a placeholder reading and
' then calls GrayOut. Otherwise each element is drawn only when the matching flag, unit or range
' on Data calls for it.
Namespace UI.LCD

    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Class TelviZa_2025
        Inherits LcdBase

        ''' <summary>
        ''' Vertical pixel rows for the label lines, top to bottom. A few points below use literal Y
        ''' values instead, such as 41 (one below row 3) and 56 (equal to row 4).
        ''' </summary>
        Private Const PosYLine1 As Integer = 15
        Private Const PosYLine2 As Integer = 31
        Private Const PosYLine3 As Integer = 40
        Private Const PosYLine4 As Integer = 56
        Private Const PosYLine5 As Integer = 65

        ''' <summary>
        ''' One font for every text label; being Shared, it is created once for all instances and is
        ''' not disposed here.
        ''' </summary>
        Private Shared ReadOnly TextFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)

        ''' <summary>
        ''' The battery symbol sits one pixel lower than the other row-1 labels.
        ''' </summary>
        Private Shared ReadOnly PosBatt As New Point(6, PosYLine1 + 1)

        Private Shared ReadOnly PosMax As New Point(22, PosYLine1)
        Private Shared ReadOnly PosMin As New Point(44, PosYLine1)
        Private Shared ReadOnly PosHold As New Point(65, PosYLine1)
        Private Shared ReadOnly PosRel As New Point(92, PosYLine1)
        Private Shared ReadOnly PosRS232 As New Point(112, PosYLine1)
        Private Shared ReadOnly PosCont As New Point(190, 17)
        Private Shared ReadOnly PosDiode As New Point(212, 18)

        Private Shared ReadOnly PosDC As New Point(2, PosYLine2)
        Private Shared ReadOnly PosPercent As New Point(149, PosYLine2)
        Private Shared ReadOnly PoshFE As New Point(157, PosYLine2)

        Private Shared ReadOnly PosAC As New Point(2, PosYLine3)
        Private Shared ReadOnly Posn As New Point(148, PosYLine3)
        Private Shared ReadOnly Posm As New Point(152, PosYLine3)
        Private Shared ReadOnly Posµ As New Point(154, 41)
        Private Shared ReadOnly PosV As New Point(159, PosYLine3)
        Private Shared ReadOnly PosA As New Point(163, PosYLine3)
        Private Shared ReadOnly PosF As New Point(168, PosYLine3)

        ''' <summary>
        ''' A negative X puts the big readout's origin left of the control's edge; Y is one pixel
        ''' below row 2.
        ''' </summary>
        Private Shared ReadOnly PosBigLcd As New Point(-10, PosYLine2 + 1)

        Private Shared ReadOnly PosAuto As New Point(2, PosYLine4)
        Private Shared ReadOnly PosRpm As New Point(141, 56)
        Private Shared ReadOnly PosDegreeC As New Point(157, PosYLine4)
        Private Shared ReadOnly PosDegreeF As New Point(165, PosYLine4)

        Private Shared ReadOnly PosApo As New Point(2, PosYLine5)
        Private Shared ReadOnly PosMega As New Point(148, PosYLine5)
        Private Shared ReadOnly Posk As New Point(153, PosYLine5)
        Private Shared ReadOnly PosOhmega As New Point(157, PosYLine5)
        Private Shared ReadOnly PosHz As New Point(163, PosYLine5)

        Private Shared ReadOnly PosBar As New Point(13, 83)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Base painting runs first, so everything below is drawn over it.
            MyBase.OnPaint(e)

            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' 12 is the highest TextContrast GDI+ accepts; it is set before any DrawString call so
            ' that all of them use it.
            e.Graphics.TextContrast = 12

            ' No reading yet: draw every label, symbol and segment so the whole layout is visible,
            ' with -888.8 on the readout and -61 as the bargraph value, then call GrayOut and
            ' return before any member of Data is read.
            If Data Is Nothing Then
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                DrawBigLCD("-888.8", PosBigLcd, e.Graphics)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("RPM", TextFont, ForeBrush, PosRpm)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                e.Graphics.DrawString("APO", TextFont, ForeBrush, PosApo)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                DrawBargraph(-61, 60, False, PosBar, e.Graphics)
                GrayOut(e.Graphics)
                Return
            End If

            ' From here Data is not Nothing. Each indicator is drawn only when its flag is True or
            ' when its unit or range string equals the label text, so a unit outside V, A, F, %,
            ' hFE, RPM, °C, °F, Ω and Hz shows no unit label.
            If Data.Batt = True Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)

            If Data.Max = True Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            If Data.Min = True Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            If Data.Hold = True Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
            If Data.REL = True Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
            ' RS232 is drawn unconditionally whenever data exists.
            e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)
            If Data.Beep = True Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
            If Data.Diode = True Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

            If Data.DC = True Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
            If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            If Data.Primary.Unit = "hFE" Then e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
            If Data.AC = True Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
            ' Prefix labels (n, m, µ, k, M) come from Primary.Range and unit labels from
            ' Primary.Unit, so a 2.5 mV reading needs Range "m" and Unit "V" to light both.
            If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
            If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
            If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
            If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
            If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
            If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
            ' Positive and negative infinity both show the overload text instead of digits.
            If Double.IsInfinity(Data.Primary.Value) = True Then
                DrawBigLCD("  OL ", PosBigLcd, e.Graphics)
            Else
                ' The raw integer is zero-padded to at least four digits using App.ICul, and
                ' DecimalPos counts digits from the left: RawValue 123 with DecimalPos 2 gives
                ' 0123 and then 01.23, while DecimalPos 0 leaves 0123 with no point.
                Dim Value As String = Data.Primary.RawValue.ToString("0000", App.ICul)
                ' String.Insert throws ArgumentOutOfRangeException when DecimalPos exceeds the
                ' padded length, for example 5 against 0123.
                If Data.Primary.DecimalPos > 0 Then Value = Value.Insert(Data.Primary.DecimalPos, ".")
                ' The sign comes from Value, not RawValue: a negative reading gets a leading minus
                ' and anything else a space, so the digits always follow exactly one character.
                DrawBigLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Value, PosBigLcd, e.Graphics)
            End If
            ' Rows 4 and 5 use the same flag and string tests as the rows above.
            If Data.Auto = True Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            If Data.Primary.Unit = "RPM" Then e.Graphics.DrawString("RPM", TextFont, ForeBrush, PosRpm)
            If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
            If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
            ' The bargraph is drawn only when BargraphVisible is True, with Data.Bargraph and the
            ' same other arguments as the placeholder call.
            If Data.BargraphVisible = True Then DrawBargraph(Data.Bargraph, 60, False, PosBar, e.Graphics)
        End Sub
    End Class

End Namespace
