' Two LcdBase-derived controls that draw a simulated instrument display in OnPaint from the
' reading in Data. When Data is Nothing, each control draws all of its annunciators and sample
' digits, then calls GrayOut to give a preview. Otherwise it lights only the indicators that Data
' reports. TelviZa_8005 reads strings from AdditionalData (Range, Speed, MinMaxCancel, CancelRec)
' and keeps a Max/Min hold across paints in OldValue and OldMode. TelviZa_3315 reads flags and the
' Unit/Range strings of Data.Primary, builds its digit string from RawValue and DecimalPos, and
' draws a shadowed logo in both states.
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace UI.LCD

    ''' <summary>
    ''' The Max/Min hold is computed inside OnPaint, so a reading only reaches OldValue if a repaint
    ''' happens while it is current.
    ''' </summary>
    <ComVisible(False)>
    Friend Class TelviZa_8005
        Inherits LcdBase

#Region "   Constructor"
        Public Sub New()
        End Sub
#End Region

#Region "   Fonts / Brushes / Positions"
        Private Const PosYLine1 As Integer = 2
        Private Const PosYLine2 As Integer = 15
        Private Const XOffset As Integer = 15
        Private Const XDistance1 As Integer = 40

        ''' <summary>
        ''' This is the value shown while MinMaxCancel is "Max" or "Min". It is re-seeded from the
        ''' live reading whenever the mode string differs from OldMode.
        ''' </summary>
        Private OldValue As Double
        ''' <summary>
        ''' The MinMaxCancel mode OldValue was held in; a new Max or Min hold starts afresh.
        ''' </summary>
        Private OldMode As String

        ''' <summary>
        ''' These fonts are Shared ReadOnly, so all instances of this control use the same Font
        ''' objects.
        ''' </summary>
        Private Shared ReadOnly SmallFont As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly TypeFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly SignFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly PosUnder As New Point(2, PosYLine1)
        Private Shared ReadOnly PosOver As New Point(150, PosYLine1)
        Private Shared ReadOnly PosMax As New Point(XOffset, PosYLine2)
        Private Shared ReadOnly PosMin As New Point(XOffset + XDistance1, PosYLine2)
        Private Shared ReadOnly PosFast As New Point(XOffset + XDistance1 * 2, PosYLine2)
        Private Shared ReadOnly PosSlow As New Point(XOffset + XDistance1 * 3, PosYLine2)

        Private Const PosYLine3 As Integer = 30
        ''' <summary>
        ''' The limit labels sit at y = 47, below the bargraph at y = 30, at its left (x = 6) and
        ''' right (x = 153) ends.
        ''' </summary>
        Private Const PosYLine3Half As Integer = 47
        Private Shared ReadOnly PosBarGraph As New Point(5, PosYLine3)
        Private Shared ReadOnly PosLowerLimit As New Point(6, PosYLine3Half)
        Private Shared ReadOnly PosUpperLimit As New Point(153, PosYLine3Half)

        Private Const PosYLine4 As Integer = 50
        Private Shared ReadOnly PosValue As New Point(15, PosYLine4)

        Private Const PosYLine5 As Integer = 92
        Private Const PosYLine6 As Integer = 102
        Private Shared ReadOnly PosClock As New Point(XOffset, PosYLine5)
        Private Shared ReadOnly PosRec As New Point(XOffset + XDistance1, PosYLine5)
        Private Shared ReadOnly PosdBA As New Point(XOffset + XDistance1 * 2, PosYLine5)
        Private Shared ReadOnly PosAuto As New Point(XOffset + XDistance1 * 3, PosYLine5)

        ''' <summary>
        ''' The battery symbol uses a fixed position outside the row/column grid above.
        ''' </summary>
        Private Shared ReadOnly PosBatt As New Point(23, 137)

        Private Shared ReadOnly PosFull As New Point(XOffset + XDistance1, PosYLine6)
        Private Shared ReadOnly PosdBC As New Point(XOffset + XDistance1 * 2, PosYLine6)
        Private Shared ReadOnly PosHold As New Point(XOffset + XDistance1 * 3, PosYLine6)

#End Region


        ''' <summary>
        ''' OnPaint runs the base painting first, then draws every indicator on top of it using the
        ''' current Data.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)

            MyBase.OnPaint(e)

            ' The ClearTypeGridFit hint and TextContrast 12 apply to every DrawString call that
            ' follows in this paint.
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12

            ' With no reading, every segment is drawn, including the digits from
            ' FormatValue(188.8), which returns "188.8". GrayOut is then applied, and the early
            ' Return keeps the data-dependent code below from running.
            If Data Is Nothing Then
                e.Graphics.DrawString("Under", SmallFont, ForeBrush, PosUnder)
                e.Graphics.DrawString("Over", SmallFont, ForeBrush, PosOver)
                e.Graphics.DrawString("Max", SmallFont, ForeBrush, PosMax)
                e.Graphics.DrawString("Min", SmallFont, ForeBrush, PosMin)
                e.Graphics.DrawString("Fast", SmallFont, ForeBrush, PosFast)
                e.Graphics.DrawString("Slow", SmallFont, ForeBrush, PosSlow)
                DrawBargraph(0, 100, False, PosBarGraph, e.Graphics)
                e.Graphics.DrawString("88", SmallFont, ForeBrush, PosLowerLimit)
                e.Graphics.DrawString("188", SmallFont, ForeBrush, PosUpperLimit)
                DrawBigLCD(FormatValue(188.8), PosValue, e.Graphics)
                e.Graphics.DrawString("CLK", SmallFont, ForeBrush, PosClock)
                e.Graphics.DrawString("REC", SmallFont, ForeBrush, PosRec)
                e.Graphics.DrawString("dBA", SmallFont, ForeBrush, PosdBA)
                e.Graphics.DrawString("Auto", SmallFont, ForeBrush, PosAuto)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("FULL", SmallFont, ForeBrush, PosFull)
                e.Graphics.DrawString("dBC", SmallFont, ForeBrush, PosdBC)
                e.Graphics.DrawString("HOLD", SmallFont, ForeBrush, PosHold)

                GrayOut(e.Graphics)
                Return
            End If

            ' Each range works the same way. Above the range top, Over is drawn and the bargraph
            ' gets top + 1. Below the bottom, Under is drawn and it gets -1. Otherwise
            ' Data.Bargraph is used unchanged. For example, in 30to80 a reading of 85 draws Over
            ' with bargraph 81. A Range value not listed here draws no bargraph and no limit
            ' labels.
            If Data.AdditionalData("Range") = "30to130_DisplayAuto" Then
                If Data.Primary.Value > 130 Then
                    e.Graphics.DrawString("Over", SmallFont, ForeBrush, PosOver)
                    DrawBargraph(131, 100, False, PosBarGraph, e.Graphics)
                ElseIf Data.Primary.Value < 30 Then
                    e.Graphics.DrawString("Under", SmallFont, ForeBrush, PosUnder)
                    DrawBargraph(-1, 100, False, PosBarGraph, e.Graphics)
                Else
                    DrawBargraph(Data.Bargraph, 100, False, PosBarGraph, e.Graphics)
                End If

                e.Graphics.DrawString("30", SmallFont, ForeBrush, PosLowerLimit)
                e.Graphics.DrawString("130", SmallFont, ForeBrush, PosUpperLimit)
                ' Auto is lit only in this range; the other three ranges never draw it.
                e.Graphics.DrawString("Auto", SmallFont, ForeBrush, PosAuto)

            ElseIf Data.AdditionalData("Range") = "30to80" Then
                If Data.Primary.Value > 80 Then
                    e.Graphics.DrawString("Over", SmallFont, ForeBrush, PosOver)
                    DrawBargraph(81, 100, False, PosBarGraph, e.Graphics)
                ElseIf Data.Primary.Value < 30 Then
                    e.Graphics.DrawString("Under", SmallFont, ForeBrush, PosUnder)
                    DrawBargraph(-1, 100, False, PosBarGraph, e.Graphics)
                Else
                    DrawBargraph(Data.Bargraph, 100, False, PosBarGraph, e.Graphics)
                End If

                e.Graphics.DrawString("30", SmallFont, ForeBrush, PosLowerLimit)
                e.Graphics.DrawString("80", SmallFont, ForeBrush, PosUpperLimit)

            ElseIf Data.AdditionalData("Range") = "80to130" Then
                If Data.Primary.Value > 130 Then
                    e.Graphics.DrawString("Over", SmallFont, ForeBrush, PosOver)
                    DrawBargraph(131, 100, False, PosBarGraph, e.Graphics)
                ElseIf Data.Primary.Value < 80 Then
                    e.Graphics.DrawString("Under", SmallFont, ForeBrush, PosUnder)
                    DrawBargraph(-1, 100, False, PosBarGraph, e.Graphics)
                Else
                    DrawBargraph(Data.Bargraph, 100, False, PosBarGraph, e.Graphics)
                End If

                e.Graphics.DrawString("80", SmallFont, ForeBrush, PosLowerLimit)
                e.Graphics.DrawString("130", SmallFont, ForeBrush, PosUpperLimit)

            ElseIf Data.AdditionalData("Range") = "50to100" Then
                ' The 50to100 range follows the same rule: 101 above the top, -1 below 50.
                If Data.Primary.Value > 100 Then
                    e.Graphics.DrawString("Over", SmallFont, ForeBrush, PosOver)
                    DrawBargraph(101, 100, False, PosBarGraph, e.Graphics)
                ElseIf Data.Primary.Value < 50 Then
                    e.Graphics.DrawString("Under", SmallFont, ForeBrush, PosUnder)
                    DrawBargraph(-1, 100, False, PosBarGraph, e.Graphics)
                Else
                    DrawBargraph(Data.Bargraph, 100, False, PosBarGraph, e.Graphics)
                End If

                e.Graphics.DrawString("50", SmallFont, ForeBrush, PosLowerLimit)
                e.Graphics.DrawString("100", SmallFont, ForeBrush, PosUpperLimit)

            End If

            ' Only the exact strings "Fast" and "Slow" light an indicator; any other Speed value
            ' leaves both off.
            If Data.AdditionalData("Speed") = "Fast" Then
                e.Graphics.DrawString("Fast", SmallFont, ForeBrush, PosFast)
            ElseIf Data.AdditionalData("Speed") = "Slow" Then
                e.Graphics.DrawString("Slow", SmallFont, ForeBrush, PosSlow)
            End If

            ' Entering Max or Min, or switching between them, starts the hold at the live reading.
            If Data.AdditionalData("MinMaxCancel") <> OldMode Then OldValue = Data.Primary.Value
            ' OldMode is stored before the branch, so the next paint compares against this mode.
            ' Leaving Max for another mode and coming back re-seeds the hold. Example in Max mode:
            ' readings 60, 72, 65 display 60, 72, 72.
            OldMode = Data.AdditionalData("MinMaxCancel")
            If Data.AdditionalData("MinMaxCancel") = "Max" Then
                e.Graphics.DrawString("Max", SmallFont, ForeBrush, PosMax)

                ' The test is strictly greater-than, so an equal reading keeps the held value; it
                ' displays the same either way.
                If Data.Primary.Value > OldValue Then
                    DrawBigLCD(FormatValue(Data.Primary.Value), PosValue, e.Graphics)
                    OldValue = Data.Primary.Value
                Else
                    DrawBigLCD(FormatValue(OldValue), PosValue, e.Graphics)
                End If
            ElseIf Data.AdditionalData("MinMaxCancel") = "Min" Then
                e.Graphics.DrawString("Min", SmallFont, ForeBrush, PosMin)
                ' Same hold rule as Max, in the other direction.
                If Data.Primary.Value < OldValue Then
                    DrawBigLCD(FormatValue(Data.Primary.Value), PosValue, e.Graphics)
                    OldValue = Data.Primary.Value
                Else
                    DrawBigLCD(FormatValue(OldValue), PosValue, e.Graphics)
                End If
            Else
                ' Outside Max/Min the live value is shown and OldValue is left untouched until the
                ' next mode change re-seeds it.
                DrawBigLCD(FormatValue(Data.Primary.Value), PosValue, e.Graphics)
            End If
            ' The unit label appears only for exactly "dBA" or "dBC"; any other unit string draws
            ' neither.
            If Data.Primary.Unit = "dBA" Then
                e.Graphics.DrawString("dBA", SmallFont, ForeBrush, PosdBA)
            ElseIf Data.Primary.Unit = "dBC" Then
                e.Graphics.DrawString("dBC", SmallFont, ForeBrush, PosdBC)
            End If

            ' REC is drawn only when CancelRec is exactly "Rec".
            If Data.AdditionalData("CancelRec") = "Rec" Then
                e.Graphics.DrawString("REC", SmallFont, ForeBrush, PosRec)
            End If

        End Sub

        ''' <summary>
        ''' FormatValue right-aligns the value in five characters: it pads with five spaces and
        ''' keeps the last five. For example, 72.4 becomes "72.4", then " 72.4", and -5.2 becomes "
        ''' -5.2". Longer text loses its leading characters: 1234.5 ("1234.5") becomes "234.5".
        ''' </summary>
        Private Function FormatValue(Value As Double) As String
            Dim Result As New String(" "c, 5)
            Result &= Value.ToString("###0.0", App.ICul)
            Return Result.Substring(Result.Length - 5)
        End Function

    End Class

    ''' <summary>
    ''' This display is driven by Boolean flags on Data and by the Unit and Range strings of
    ''' Data.Primary. It keeps no state between paints.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class TelviZa_3315
        Inherits LcdBase

#Region "   Fonts / Brushes / Positions"
        Private Const PosYLine1 As Integer = 7
        Private Const PosYLine2 As Integer = 15
        Private Const PosYLine3 As Integer = 103

        ''' <summary>
        ''' The logo is drawn twice: first in LogoShadow (black at alpha 85) offset by one pixel,
        ''' then in white at the exact position, which produces a drop shadow.
        ''' </summary>
        Private Shared ReadOnly LogoFont As New Font(Helper.HelveticaBlack, 13, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
        Private Shared ReadOnly LogoRFont As New Font(Helper.HelveticaBlack, 6, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
        Private Shared ReadOnly LogoBrush As New SolidBrush(Color.White)
        Private Shared ReadOnly LogoShadow As New SolidBrush(Color.FromArgb(85, 0, 0, 0))
        Private Shared ReadOnly LogoPos1 As New PointF(3, 6)
        Private Shared ReadOnly LogoPos2 As New PointF(45, 6)
        Private Shared ReadOnly LogoPos3 As New PointF(72, 5.5F)

        Private Shared ReadOnly TextFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly PosMega As New Point(93, PosYLine1)
        Private Shared ReadOnly Posk As New Point(101, PosYLine1)
        Private Shared ReadOnly PosOhmega As New Point(107, PosYLine1)
        Private Shared ReadOnly PosHz As New Point(115, PosYLine1)

        Private Shared ReadOnly PosCont As New Point(172, PosYLine1 - 1)
        Private Shared ReadOnly PosDegreeC As New Point(141, PosYLine1)
        Private Shared ReadOnly PosDegreeF As New Point(151, PosYLine1)
        Private Shared ReadOnly PosDiode As New Point(124, PosYLine1 + 12)

        ''' <summary>
        ''' There are two prefix slots for µ and m. Posµ/Posm precede V and A, while Posµ2/Posm2
        ''' precede F, so a capacitance prefix lands next to the F annunciator.
        ''' </summary>
        Private Shared ReadOnly Posµ As New Point(106, PosYLine2 + 1)
        Private Shared ReadOnly Posm As New Point(114, PosYLine2)
        Private Shared ReadOnly PosV As New Point(121, PosYLine2)
        Private Shared ReadOnly PosA As New Point(128, PosYLine2)
        Private Shared ReadOnly Posn As New Point(135, PosYLine2)
        Private Shared ReadOnly Posµ2 As New Point(141, PosYLine2 + 1)
        Private Shared ReadOnly Posm2 As New Point(147, PosYLine2)
        Private Shared ReadOnly PosF As New Point(156, PosYLine2)

        Private Shared ReadOnly PosBar As New Point(20, 34)
        Private Shared ReadOnly PosAC As New Point(13, 63)
        Private Shared ReadOnly PosNegative As New Point(14, 71)
        Private Shared ReadOnly PosDC As New Point(13, 80)
        Private Shared ReadOnly PosBatt As New Point(19, 116)

        ''' <summary>
        ''' The digit string passed to DrawBigLCD is anchored here in both the preview and live
        ''' branches.
        ''' </summary>
        Private Shared ReadOnly PosBigLcd As New Point(2, 56)

        Private Shared ReadOnly PosRS232 As New Point(13, PosYLine3)
        Private Shared ReadOnly PosHold As New Point(41, PosYLine3)
        Private Shared ReadOnly PosRel As New Point(65, PosYLine3)
        Private Shared ReadOnly PosAuto As New Point(73, PosYLine3)
        Private Shared ReadOnly PosMax As New Point(97, PosYLine3)
        Private Shared ReadOnly PosMin As New Point(116, PosYLine3)
#End Region


#Region "   Constructor"
        Public Sub New()
        End Sub
#End Region

#Region "   Public Methods"
        ''' <summary>
        ''' OnPaint draws either the full preview or the live annunciators, then the logo. The logo
        ''' is drawn after both branches, so it appears in either case.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)

            MyBase.OnPaint(e)

            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12

            'Used in Designer
            If Data Is Nothing Then

                ' The preview shows every annunciator, a bargraph at -40 and the digits "-888.8".
                ' GrayOut is called only after all of them are drawn.
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ2)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm2)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

                DrawBargraph(-40, 40, True, PosBar, e.Graphics)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)

                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)

                DrawBigLCD("-888.8", PosBigLcd, e.Graphics)

                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)
                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)

                GrayOut(e.Graphics)
            Else
                ' Range holds the prefix letter and Unit the base unit, and each annunciator is
                ' tested separately. For example, Range "k" with Unit "Ω" lights both k and Ω.
                If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)

                If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)

                If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

                If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

                ' For farads, µ and m are skipped here and drawn in the second slots beside F
                ' below. "n" has only one slot and is drawn for any unit.
                If Data.Primary.Unit <> "F" Then
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                End If
                If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                If Data.Primary.Unit = "F" AndAlso Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ2)
                If Data.Primary.Unit = "F" AndAlso Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm2)
                If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

                ' Values at or beyond ±40 are pushed to ±41, one past the span of 40 given to
                ' DrawBargraph. For example, 40 becomes 41, -55 becomes -41, and 12 is left
                ' unchanged.
                If Data.BargraphVisible Then
                    Dim BarValue As Int32 = Data.Bargraph
                    If BarValue <= -40 Then BarValue = -41
                    If BarValue >= 40 Then BarValue = 41
                    DrawBargraph(BarValue, 40, True, PosBar, e.Graphics)
                End If

                If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)

                If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)

                ' An infinite value of either sign replaces the digits with the overload text "
                ' OL ".
                If Double.IsInfinity(Data.Primary.Value) Then
                    DrawBigLCD("  OL ", PosBigLcd, e.Graphics)
                Else
                    ' The "0000" format gives at least four digits, and DecimalPos inserts the
                    ' point at that index from the left. Leading zeros are then blanked up to the
                    ' first non-zero digit or the digit just before the point. For example,
                    ' RawValue 42 with DecimalPos 2 gives "0042", then "00.42", then " 0.42". With
                    ' DecimalPos 0, no point is inserted and no zeros are blanked.
                    Dim Value As String = Data.Primary.RawValue.ToString("0000", App.ICul)

                    If Data.Primary.DecimalPos > 0 Then
                        Value = Value.Insert(Data.Primary.DecimalPos, ".")
                        ' The loop stops at Length - 2 so that Value(i + 1) stays in range.
                        ' Replacing the first i characters with spaces keeps the string length,
                        ' and with it the digit alignment, unchanged.
                        For i = 0 To Value.Length - 2
                            If Value(i).ToString <> "0" OrElse Value(i + 1).ToString = "." Then
                                Value = New String(" "c, i) & Value.Substring(i)
                                Exit For
                            End If
                        Next
                    End If

                    ' A leading "-" or a space always fills the sign column, so the digits keep
                    ' their positions. For example, -0.42 is drawn as "- 0.42".
                    DrawBigLCD((If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Value), PosBigLcd, e.Graphics)
                End If

                ' RS232 is drawn whenever Data is set, regardless of any flag.
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)

                If Data.Hold Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                If Data.REL Then e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
                If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)

            End If

            ' The shadow pass draws each logo piece one pixel right and down before the white pass
            ' covers it. Because this runs after GrayOut, the logo is drawn over the dimmed
            ' preview.
            e.Graphics.DrawString("PeakT", LogoFont, LogoShadow, LogoPos1.X + 1, LogoPos1.Y + 1)
            e.Graphics.DrawString("ech", LogoFont, LogoShadow, LogoPos2.X + 1, LogoPos2.Y + 1)
            e.Graphics.DrawString("®", LogoRFont, LogoShadow, LogoPos3.X + 1, LogoPos3.Y + 1)

            e.Graphics.DrawString("PeakT", LogoFont, LogoBrush, LogoPos1)
            e.Graphics.DrawString("ech", LogoFont, LogoBrush, LogoPos2)
            e.Graphics.DrawString("®", LogoRFont, LogoBrush, LogoPos3)
        End Sub
#End Region
    End Class
End Namespace
