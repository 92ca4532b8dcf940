' Paints a meter-style LCD face onto the control. OnPaint lets the base class paint first, then
' takes one of two paths. With Data Is Nothing it draws every label, symbol, the digits "888.8",
' the minus bar and a bargraph, then calls GrayOut. Otherwise it draws only the flags that are
' set, the prefix and unit matching Primary.Range and Primary.Unit, digits built from
' Primary.RawValue and DecimalPos, and the bargraph from Data.Bargraph. All positions are shared
' fields chained from a few base coordinates. The second class reuses its base display unchanged.
Imports System.Drawing.Text

Namespace UI.LCD
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class TelviZa_2025_A
    Inherits LcdBase

    ''' <summary>
    ''' The fonts are shared by every instance. BigFont is used only for the "!" mark, and SmallFont
    ''' for RS232 and hFE.
    ''' </summary>
    Private Shared ReadOnly BigFont As New Font("Arial", 15, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly TextFont As New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly SmallFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly VerySmallFont As New Font("Arial", 5.5F, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' Base coordinates: the line-1 items and the big digits' X hang off these two values, so
    ''' changing either shifts the whole top row together.
    ''' </summary>
    Private Shared ReadOnly PosYLine1 As Integer = 3
    Private Shared ReadOnly PosXLine1 As Integer = 5

    Private Shared ReadOnly PosRS232 As New Point(PosXLine1, PosYLine1 + 1)

    'modes
    Private Shared ReadOnly PosMax As Point = New Point(PosRS232.X + 30 - 4, PosYLine1)
    ''' <summary>
    ''' Each mode label is placed from the previous one's X, so the row chains: MAX at 5 + 30 - 4 =
    ''' 31, then MIN at 53, HOLD at 73, REL at 103, diode at 170, beep at 187 and battery at 210,
    ''' all at Y 3. Changing one offset moves every item to its right.
    ''' </summary>
    Private Shared ReadOnly PosMin As Point = New Point(PosMax.X + 22, PosYLine1)
    Private Shared ReadOnly PosHold As Point = New Point(PosMin.X + 20, PosYLine1)
    Private Shared ReadOnly PosRel As Point = New Point(PosHold.X + 30, PosYLine1)
    Private Shared ReadOnly PosDiode As Point = New Point(PosRel.X + 65 + 2, PosYLine1)
    Private Shared ReadOnly PosBeep As Point = New Point(PosDiode.X + 17, PosYLine1)
    Private Shared ReadOnly PosBat As Point = New Point(PosBeep.X + 23, PosYLine1)
    ''' <summary>
    ''' AUTO, DC and AC stack in a column 10 pixels apart at (1,18), (1,28) and (1,38). The "!" mark
    ''' sits 20 below AC, at (3,58).
    ''' </summary>
    Private Shared ReadOnly PosAuto As Point = New Point(PosXLine1 - 4, PosYLine1 + 15)
    Private Shared ReadOnly PosDC As Point = New Point(PosAuto.X, PosAuto.Y + 10)
    Private Shared ReadOnly PosAC As Point = New Point(PosAuto.X, PosDC.Y + 10)
    Private Shared ReadOnly PosOverVolt As Point = New Point(3, PosAC.Y + 20)

    'big lcd
    Private Shared ReadOnly PosLcd As Point = New Point(PosXLine1, 30)
    ''' <summary>
    ''' Not ReadOnly because OnPaint recomputes it on every paint from the font size. Being Shared,
    ''' the value is common to all instances.
    ''' </summary>
    Private Shared PosLcdMinus As New Point
    Private Shared ReadOnly SizeLcdMinus As Size = New Size(12, 6)

    ' 2nd line symbols
    Private Shared ReadOnly PosXLine2 As Integer = 155
    ''' <summary>
    ''' The right-hand column is anchored at X 155 and at AUTO's Y, so APO lines up with AUTO (Y 18)
    ''' and NCV with DC (Y 28).
    ''' </summary>
    Private Shared ReadOnly PosAPO As Point = New Point(PosXLine2, PosAuto.Y)
    Private Shared ReadOnly PosNCV As Point = New Point(PosXLine2, PosAPO.Y + 10)
    Private Shared ReadOnly PosPercent As Point = New Point(PosXLine2 - 4, PosNCV.Y + 10)
    Private Shared ReadOnly PosHFE As Point = New Point(PosXLine2 + 6, PosNCV.Y + 10 + 2)
    ''' <summary>
    ''' Prefix and unit letters share Y 48, packed by small X offsets: n at 150, m at 155, μ at 157,
    ''' V at 162, A at 166 and F at 170. In the preview they all draw and overlap. In live mode each
    ''' is keyed to one exact Range or Unit string, so at most one prefix and one unit light.
    ''' </summary>
    Private Shared ReadOnly PosNano As Point = New Point(PosXLine2 - 5, PosPercent.Y + 10)
    Private Shared ReadOnly PosMilli As Point = New Point(PosNano.X + 5, PosNano.Y)
    Private Shared ReadOnly PosMicro As Point = New Point(PosMilli.X + 2, PosMilli.Y)
    Private Shared ReadOnly PosVolt As Point = New Point(PosXLine2 + 7, PosNano.Y)
    Private Shared ReadOnly PosAmpere As Point = New Point(PosVolt.X + 4, PosVolt.Y)
    Private Shared ReadOnly PosFarad As Point = New Point(PosAmpere.X + 4, PosAmpere.Y)
    Private Shared ReadOnly PosRPM As Point = New Point(PosXLine2 - 8, PosFarad.Y + 12)
    Private Shared ReadOnly PosCelsius As Point = New Point(PosXLine2 - 2, PosFarad.Y + 10)
    Private Shared ReadOnly PosFahrenheit As Point = New Point(PosCelsius.X + 10, PosCelsius.Y)

    ''' <summary>
    ''' Bottom row at Y 68 (Celsius Y 58 + 10): M at 147, k at 152, Ω at 156 and Hz at 162.
    ''' </summary>
    Private Shared ReadOnly PosMega As Point = New Point(PosXLine2 - 8, PosCelsius.Y + 10)
    Private Shared ReadOnly PosKilo As Point = New Point(PosMega.X + 5, PosCelsius.Y + 10)
    Private Shared ReadOnly PosOmega As Point = New Point(PosKilo.X + 4, PosCelsius.Y + 10)
    Private Shared ReadOnly PosHertz As Point = New Point(PosOmega.X + 6, PosCelsius.Y + 10)

    'Bargraph
    Private Shared ReadOnly PosYLineBar As Integer = 90
    ''' <summary>
    ''' The bargraph origin is (10, 90), below every text row.
    ''' </summary>
    Private Shared ReadOnly PosBar As Point = New Point(10, PosYLineBar)


    Public Sub New()
    End Sub


    ''' <summary>
    ''' Everything is redrawn on each paint with no caching. MyBase.OnPaint runs first, so this
    ''' class draws after whatever the base paints.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g As Graphics = e.Graphics
        ' ClearType grid fitting with TextContrast 12, the top of the 0 to 12 range GDI+ accepts,
        ' gives the highest-contrast glyphs.
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        g.TextContrast = 12
        Dim RectLcdMinus As Rectangle

        Dim LcdSize As Integer
        ' No reading yet: every element is drawn so the full layout shows.
        If Data Is Nothing Then
            '   line 1
            g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)
            g.DrawString("MAX", TextFont, ForeBrush, PosMax)
            g.DrawString("MIN", TextFont, ForeBrush, PosMin)
            g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
            g.DrawString("REL", TextFont, ForeBrush, PosRel)
            LcdBase.DrawSymbol(LcdSymbol.Diode, PosDiode, g)
            LcdBase.DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
            LcdBase.DrawSymbol(LcdSymbol.Battery, PosBat, g)

            ' Digit height follows VeryBigLcdFont's point size, rounded to an Integer, so the
            ' digits and the minus bar scale together.
            LcdSize = CInt(VeryBigLcdFont.SizeInPoints)

            ' Uses the same minus-bar formula as the live path. Here the bar is filled
            ' unconditionally so the preview shows it beside "888.8".
            PosLcdMinus = New Point(PosLcd.X, CInt(PosLcd.Y + LcdSize / 2 - LcdSize / 8 - 2))
            LcdBase.DrawCustomSizeLCD("888.8", LcdSize, PosLcd, g)
            RectLcdMinus = New Rectangle(PosLcdMinus, SizeLcdMinus)
            g.FillRectangle(ForeBrush, RectLcdMinus)


            '   line 2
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
            '   Units
            g.DrawString("M", TextFont, ForeBrush, PosMega)
            g.DrawString("k", TextFont, ForeBrush, PosKilo)
            g.DrawString("Ω", TextFont, ForeBrush, PosOmega)
            g.DrawString("Hz", TextFont, ForeBrush, PosHertz)

            g.DrawString("!", BigFont, ForeBrush, PosOverVolt)

            ' The preview passes 60 for both of the first two arguments, where the live path
            ' passes Data.Bargraph as the first.
            LcdBase.DrawBargraph(60, 60, False, PosBar, g)

            ' Called only in this branch, and only after every element has been drawn.
            GrayOut(e.Graphics)
        Else

            '   line 1
            g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)
            If Data.Max Then g.DrawString("MAX", TextFont, ForeBrush, PosMax)
            If Data.Min Then g.DrawString("MIN", TextFont, ForeBrush, PosMin)
            If Data.Hold Then g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
            If Data.REL Then g.DrawString("REL", TextFont, ForeBrush, PosRel)
            If Data.Diode Then LcdBase.DrawSymbol(LcdSymbol.Diode, PosDiode, g)
            If Data.Beep Then LcdBase.DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
            If Data.Batt Then LcdBase.DrawSymbol(LcdSymbol.Battery, PosBat, g)

            '   line 2
            If Data.Auto Then g.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            If Data.DC Then g.DrawString("DC", TextFont, ForeBrush, PosDC)
            If Data.AC Then g.DrawString("AC", TextFont, ForeBrush, PosAC)

            If Data.APO Then g.DrawString("APO", TextFont, ForeBrush, PosAPO)

            ' Range and Unit are compared as exact strings, so a value not listed here lights no
            ' prefix or unit.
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

            ' The "!" mark depends on the AdditionalData entry "Hi" holding exactly
            ' Boolean.TrueString ("True"), not on a Boolean field.
            If Data.AdditionalData("Hi") = Boolean.TrueString Then g.DrawString("!", BigFont, ForeBrush, PosOverVolt)

            'big lcd
            LcdSize = CInt(VeryBigLcdFont.SizeInPoints)

            ' Sets the minus bar near mid-height of the digits. With LcdSize = 40 it gives Y = 30 +
            ' 20 - 5 - 2 = 43. The rectangle is built here but filled only after the digits, and
            ' only when the reading is negative.
            PosLcdMinus = New Point(PosLcd.X, CInt(PosLcd.Y + LcdSize / 2 - LcdSize / 8 - 2))
            RectLcdMinus = New Rectangle(PosLcdMinus, SizeLcdMinus)

            ' The unit only chooses the overload text passed to DrawBigLCD when Value is infinite.
            ' The finite branches are identical in all three cases.
            Select Case Data.Primary.Unit
                Case "Ω"
                    If Double.IsInfinity(Data.Primary.Value) Then
                        DrawBigLCD(" O.L ", PosLcd, e.Graphics)
                    Else
                        ' Abs drops the sign, which only the minus bar shows, and "0000" pads to
                        ' four digits, so RawValue -56 becomes "0056". With DecimalPos 2 the point
                        ' goes at index 4 - 2 = 2, giving "00.56". DecimalPos 0 appends it
                        ' ("0056."), a negative DecimalPos leaves no point, and a value above 4
                        ' makes Insert throw.
                        Dim Digits As String = Math.Abs(CType(Data.Primary.RawValue, Integer)).ToString("0000", App.ICul)
                        If Data.Primary.DecimalPos >= 0 Then
                            Digits = Digits.Insert(4 - Data.Primary.DecimalPos, ".")
                        End If
                        LcdBase.DrawCustomSizeLCD(Digits, LcdSize, PosLcd, e.Graphics)
                    End If
                Case "V"
                    If Double.IsInfinity(Data.Primary.Value) Then
                        DrawBigLCD(" .OL ", PosLcd, e.Graphics)
                    Else
                        Dim Digits As String = Math.Abs(CType(Data.Primary.RawValue, Integer)).ToString("0000", App.ICul)
                        If Data.Primary.DecimalPos >= 0 Then
                            Digits = Digits.Insert(4 - Data.Primary.DecimalPos, ".")
                        End If
                        LcdBase.DrawCustomSizeLCD(Digits, LcdSize, PosLcd, e.Graphics)
                    End If
                Case Else
                    If Double.IsInfinity(Data.Primary.Value) Then
                        DrawBigLCD(" OL ", PosLcd, e.Graphics)
                    Else
                        Dim Digits As String = Math.Abs(CType(Data.Primary.RawValue, Integer)).ToString("0000", App.ICul)
                        If Data.Primary.DecimalPos >= 0 Then
                            Digits = Digits.Insert(4 - Data.Primary.DecimalPos, ".")
                        End If
                        LcdBase.DrawCustomSizeLCD(Digits, LcdSize, PosLcd, e.Graphics)
                    End If
            End Select
            If Data.Negative Then g.FillRectangle(ForeBrush, RectLcdMinus)

            ' The bargraph is drawn last, from the live Data.Bargraph value, with the same second
            ' argument of 60 as the preview.
            LcdBase.DrawBargraph(Data.Bargraph, 60, False, PosBar, g)
        End If
    End Sub
End Class

''' <summary>
''' BT4 Bluetooth-interface
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class TelviZa_3440_BT4
    Inherits TelviZa_3440_BT3

    ''' <summary>
    ''' Adds nothing to TelviZa_3440_BT3. This model reuses that display exactly as it is.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
