' Paints a fixed-layout LCD face by drawing text annunciators, symbols and a large digit field at
' hard-coded points on top of the base control's own painting. OnPaint lets the base class paint
' first, then picks one of two layouts. With no Data, it draws every annunciator plus -888.8 and
' grays the whole face. With Data, it draws only the annunciators whose flag or unit/range string
' matches, then formats the primary reading into the digit field. Positions and font are shared
' read-only fields, so every instance draws the same layout.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Namespace UI.LCD
<ComVisible(False)>
Friend Class TelviZa_3415 : Inherits LcdBase


    ''' <summary>
    ''' Y coordinates of the six annunciator rows. The Point fields below are built from them, so
    ''' moving a row shifts every item on it, including those placed with offsets such as PosYLine3
    ''' - 8.
    ''' </summary>
    Private Const PosYLine1 As Integer = 27
    Private Const PosYLine2 As Integer = 37
    Private Const PosYLine3 As Integer = 52
    Private Const PosYLine4 As Integer = 58
    Private Const PosYLine5 As Integer = 67
    Private Const PosYLine6 As Integer = 75

    ''' <summary>
    ''' A single bold font is shared by all text annunciators. It is Shared, so it is created once
    ''' per type rather than on each paint.
    ''' </summary>
    Private Shared ReadOnly TextFont As Font = New Font("Arial", 7.5F, FontStyle.Bold, GraphicsUnit.Point)

    Private Shared ReadOnly PosAPO As Point = New Point(2, PosYLine1)
    Private Shared ReadOnly PosRS232 As Point = New Point(20, PosYLine1)
    Private Shared ReadOnly PoshFE As Point = New Point(57, PosYLine1)
    Private Shared ReadOnly PosHold As Point = New Point(94, PosYLine1)
    Private Shared ReadOnly PosRel As Point = New Point(103, PosYLine1)
    Private Shared ReadOnly PosMax As Point = New Point(124, PosYLine1)
    Private Shared ReadOnly PosMin As Point = New Point(148, PosYLine1)
    Private Shared ReadOnly PosAuto As Point = New Point(2, PosYLine2)
    Private Shared ReadOnly PosBatt As Point = New Point(200, PosYLine3 - 8)
    Private Shared ReadOnly PosDC As Point = New Point(6, PosYLine3 - 5)
    Private Shared ReadOnly PosDiode As Point = New Point(200, PosYLine4 + 1)
    Private Shared ReadOnly PosCont As Point = New Point(215, PosYLine4 - 3)
    Private Shared ReadOnly PosPercent As Point = New Point(147, PosYLine4)
    Private Shared ReadOnly PosDegreeC As Point = New Point(155, PosYLine4)
    Private Shared ReadOnly PosDegreeF As Point = New Point(163, PosYLine4)
    Private Shared ReadOnly Posk As Point = New Point(147, PosYLine5)
    Private Shared ReadOnly PosMega As Point = New Point(151, PosYLine5)
    Private Shared ReadOnly PosOhmega As Point = New Point(157, PosYLine5)
    Private Shared ReadOnly PosHz As Point = New Point(163, PosYLine5)
    Private Shared ReadOnly PosAC As Point = New Point(6, PosYLine5 + 3)
    Private Shared ReadOnly Posn As Point = New Point(142, PosYLine6)
    Private Shared ReadOnly Posµ As Point = New Point(147, PosYLine6)
    Private Shared ReadOnly Posm As Point = New Point(152, PosYLine6)
    Private Shared ReadOnly PosF As Point = New Point(160, PosYLine6)
    Private Shared ReadOnly PosA As Point = New Point(164, PosYLine6)
    Private Shared ReadOnly PosV As Point = New Point(169, PosYLine6)
    ''' <summary>
    ''' Origin of the big digit field. Its X of -10 lies left of the control's origin, and it sits
    ''' on the same PosYLine3 - 8 row as the battery symbol.
    ''' </summary>
    Private Shared ReadOnly PosBigLcd As Point = New Point(-10, PosYLine3 - 8)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The base paint runs first so everything drawn here lands on top of it. The text hints are
    ''' set before any DrawString so all annunciators use the same grid-fitted ClearType rendering.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        e.Graphics.TextContrast = 12

        ' With no data, every item is drawn so the full layout is visible. GrayOut comes last so
        ' it covers everything drawn before it.
        If Data Is Nothing Then
            e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
            e.Graphics.DrawString("PC-LINK", TextFont, ForeBrush, PosRS232)
            e.Graphics.DrawString("NCVhFE", TextFont, ForeBrush, PoshFE)
            e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
            e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
            e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
            DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
            e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
            e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
            e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
            e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
            e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
            e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
            e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
            e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
            e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
            DrawBigLCD("-888.8", PosBigLcd, e.Graphics)
            GrayOut(e.Graphics)
        Else
            ' Each annunciator appears only when its flag is set or when the primary unit or range
            ' exactly equals the text it shows, so a unit of "v" or "Ohm" lights nothing. PC-LINK
            ' is drawn regardless of the data, and NCVhFE appears only in the no-data layout.
            If Data.APO Then e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
            e.Graphics.DrawString("PC-LINK", TextFont, ForeBrush, PosRS232)
            If Data.Hold Then e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
            If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
            If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
            If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
            If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
            If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
            If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
            If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
            If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
            If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
            If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
            If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
            If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)


            ' Either sign of infinity takes this path. The overload text depends on the unit, and
            ' the early return keeps any digits from being drawn.
            If Double.IsInfinity(Data.Primary.Value) Then
                Select Case Data.Primary.Unit
                    Case "Ω" : DrawBigLCD(" O.L ", PosBigLcd, e.Graphics)
                    Case "V" : DrawBigLCD(" .OL ", PosBigLcd, e.Graphics)
                    Case Else : DrawBigLCD(" OL ", PosBigLcd, e.Graphics)
                End Select
                Return
            End If

            ' RawValue is padded to at least four digits, then a point is inserted DecimalPos
            ' characters from the left. For example, 1234 with DecimalPos 2 gives "12.34", and 5
            ' with DecimalPos 1 gives "0.005". A DecimalPos of zero leaves no point.
            Dim value = Data.Primary.RawValue.ToString("0000", App.ICul)
            If Data.Primary.DecimalPos > 0 Then value = value.Insert(Data.Primary.DecimalPos, ".")
            ' The sign comes from Value, not RawValue. A negative Value prefixes "-", and
            ' otherwise a space keeps the digits in the same columns, so the display shows
            ' "-12.34" or " 12.34".
            DrawBigLCD((If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") + value), PosBigLcd, e.Graphics)
        End If
    End Sub
End Class
End Namespace
