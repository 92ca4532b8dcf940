' Paints a simulated meter LCD on a control derived from LcdBase: mode annunciators, unit labels,
' a numeric readout and a bargraph, each at a fixed pixel position. OnPaint is the only method and
' takes one of two paths. With no Data it draws every label and symbol, the reading "-8888.8" and
' a bargraph, then passes the graphics to GrayOut. Otherwise it draws only the labels selected by
' Data's flags and by Primary's Unit and Range, then the formatted value. Every position is a
' shared Point taken from the row constants, so each layout change is made in the fields, not in
' OnPaint.
Imports System.Drawing.Text

Namespace UI.LCD

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class TelviZa_4090 : Inherits LcdBase

        ''' <summary>
        ''' Row baselines in pixels from the top; most position fields take their Y from one of
        ''' these, so changing a constant moves its whole row.
        ''' </summary>
        Private Const PosYLine1 As Int32 = 26
        Private Const PosYLine2 As Int32 = 35
        Private Const PosYLine3 As Int32 = 42
        Private Const PosYLine4 As Int32 = 49
        Private Const PosYLine5 As Int32 = 57
        Private Const PosYLine6 As Int32 = 65

        ''' <summary>
        ''' A single shared 6-point bold font is used for every text label, so changing it resizes
        ''' all labels at once.
        ''' </summary>
        Private Shared ReadOnly TextFont As New Font("Arial", 6, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly PosUSB As New Point(2, PosYLine1)
        Private Shared ReadOnly PosAuto As New Point(18, PosYLine1)
        Private Shared ReadOnly PosManu As New Point(40, PosYLine1)
        Private Shared ReadOnly PosHold As New Point(61, PosYLine1)
        Private Shared ReadOnly PosRel As New Point(67, PosYLine1)
        Private Shared ReadOnly PosMax As New Point(81, PosYLine1)
        Private Shared ReadOnly PosMin As New Point(98, PosYLine1)
        Private Shared ReadOnly PosPMax As New Point(111, PosYLine1)
        Private Shared ReadOnly PosPMin As New Point(129, PosYLine1)
        ''' <summary>
        ''' The diode and continuity symbols sit 4 pixels above row 2, at Y 31.
        ''' </summary>
        Private Shared ReadOnly PosDiode As New Point(195, PosYLine2 - 4)
        Private Shared ReadOnly PosCont As New Point(212, PosYLine2 - 4)
        Private Shared ReadOnly PosACpDC As New Point(2, PosYLine2)
        Private Shared ReadOnly PosTRMS As New Point(25, PosYLine2)
        Private Shared ReadOnly PosµH As New Point(149, PosYLine2)
        Private Shared ReadOnly PosmH As New Point(158, PosYLine2)
        Private Shared ReadOnly PosH As New Point(168, PosYLine2)
        Private Shared ReadOnly PosDC As New Point(2, PosYLine3)
        Private Shared ReadOnly PosPercent As New Point(150, PosYLine3)
        Private Shared ReadOnly PosDegreeC As New Point(157, PosYLine3)
        Private Shared ReadOnly PosDegreeF As New Point(165, PosYLine3)
        ''' <summary>
        ''' The farad prefixes on row 4 and the amp/volt prefixes on row 5 are separate fields, even
        ''' though both rows show the letters µ and m.
        ''' </summary>
        Private Shared ReadOnly PoshFE As New Point(2, PosYLine4)
        Private Shared ReadOnly PosnF As New Point(154, PosYLine4)
        Private Shared ReadOnly PosµF As New Point(158, PosYLine4)
        Private Shared ReadOnly PosmF As New Point(162, PosYLine4)
        Private Shared ReadOnly PosF As New Point(168, PosYLine4)
        Private Shared ReadOnly PosµAV As New Point(154, PosYLine5)
        Private Shared ReadOnly PosmAV As New Point(158, PosYLine5)
        Private Shared ReadOnly PosA As New Point(164, PosYLine5)
        Private Shared ReadOnly PosV As New Point(168, PosYLine5)
        ''' <summary>
        ''' The battery symbol uses an absolute Y of 81 rather than a row constant.
        ''' </summary>
        Private Shared ReadOnly PosBatt As New Point(4, 81)

        Private Shared ReadOnly PosMega As New Point(150, PosYLine6)
        Private Shared ReadOnly Posk As New Point(155, PosYLine6)
        Private Shared ReadOnly PosOhmega As New Point(159, PosYLine6)
        Private Shared ReadOnly PosHz As New Point(164, PosYLine6)

        ''' <summary>
        ''' Origin of the numeric readout, at Y 40.
        ''' </summary>
        Private Shared ReadOnly PosLcd As New Point(15, 2 * 20)
        Private Shared ReadOnly PosBar As New Point(30, 75)

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            ' The base class paints first, and everything below is drawn on top of it.
            MyBase.OnPaint(e)
            ' These settings come before any DrawString call, so every label is rendered with
            ' ClearType grid fitting and a contrast of 12.
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12
            ' With no data, every annunciator, a full-width reading and a bargraph are drawn, then
            ' GrayOut is called; Exit Sub keeps the data-driven path from running.
            If Data Is Nothing Then
                e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("MANU", TextFont, ForeBrush, PosManu)
                e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("Pmax", TextFont, ForeBrush, PosPMax)
                e.Graphics.DrawString("Pmin", TextFont, ForeBrush, PosPMin)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("AC+DC", TextFont, ForeBrush, PosACpDC)
                e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
                e.Graphics.DrawString("µH", TextFont, ForeBrush, PosµH)
                e.Graphics.DrawString("mH", TextFont, ForeBrush, PosmH)
                e.Graphics.DrawString("H", TextFont, ForeBrush, PosH)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
                e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                DrawLCD("-8888.8", PosLcd, e.Graphics)

                DrawBargraph(-24, 24, True, PosBar, e.Graphics)
                GrayOut(e.Graphics)
                Exit Sub
            End If

            ' USB is drawn in both paths, whatever the data says.
            e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)

            ' Exactly one of AUTO or MANU is shown, chosen by Data.Auto.
            If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto) Else e.Graphics.DrawString("MANU", TextFont, ForeBrush, PosManu)
            If Data.Hold Then e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
            If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
            If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)

            ' The AC and DC flags share the left column: both set gives "AC+DC" on row 2, AC alone
            ' gives "AC" in the same place, DC alone gives "DC" on row 3 (drawn further down), and
            ' neither set draws nothing.
            If Data.DC And Data.AC Then
                e.Graphics.DrawString("AC+DC", TextFont, ForeBrush, PosACpDC)
            ElseIf Data.AC Then
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosACpDC)
            End If

            If Data.TRMS Then e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)

            If Data.DC And Not Data.AC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)

            ' Each unit label appears only when Primary.Unit equals that exact string, so a unit
            ' not tested here gets no label.
            If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

            If Data.Primary.Unit = "hFE" Then e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)

            ' For farads the letter F is always drawn, but only the ranges n, µ and m light a
            ' prefix beside it.
            If Data.Primary.Unit = "F" Then
                If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

            End If

            ' Amps and volts share one µ/m prefix pair on row 5, and the unit decides whether A or
            ' V is drawn.
            If Data.Primary.Unit = "A" OrElse Data.Primary.Unit = "V" Then
                If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
            End If


            If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)

            ' M and k are tested for every unit, not only ohms, so a "k" range with unit Hz lights
            ' k beside Hz.
            If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)


            ' An infinite value replaces the digits with OL (positive) or UL (negative).
            If Double.IsPositiveInfinity(Data.Primary.Value) Then
                DrawLCD("  OL  ", PosLcd, e.Graphics)
            ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
                DrawLCD("  UL  ", PosLcd, e.Graphics)
            Else
                ' RawValue is padded to at least five digits with leading zeros; for example 1234
                ' becomes "01234".
                Dim Value As String = Data.Primary.RawValue.ToString("00000", App.ICul)
                ' DecimalPos is the number of digits before the point, so 2 turns "01234" into
                ' "01.234". With DecimalPos 0 no point is inserted and the leading zeros are not
                ' blanked.
                If Data.Primary.DecimalPos > 0 Then
                    Value = Value.Insert(Data.Primary.DecimalPos, ".")
                    ' Replaces leading zeros with spaces but stops at a zero that comes right
                    ' before the point. For "01.234", x=1 is the first stop, giving " 1.234"; for
                    ' "00.012", x=1 is a zero before the dot, giving " 0.012". The string length
                    ' stays the same, so the digits stay aligned on the display.
                    For x As Int32 = 0 To Value.Length - 2
                        If Not (Value(x) = "0" AndAlso Not Value(x + 1) = ".") Then
                            Value = New String(" "c, x) & Value.Substring(x)
                            Exit For
                        End If
                    Next
                End If
                ' A leading sign column is added: "-" for a negative value and a space otherwise,
                ' so the readout is always one character longer than Value.
                DrawLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Value, PosLcd, e.Graphics)
            End If

            ' The bargraph is drawn only when BargraphVisible is set. The second argument is 24,
            ' as in the no-data path, while the first comes from Data.Bargraph.
            If Data.BargraphVisible Then DrawBargraph(Data.Bargraph, 24, False, PosBar, e.Graphics)

        End Sub

    End Class

End Namespace
