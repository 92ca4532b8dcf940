' Renders a multimeter-style LCD readout onto the control by drawing text labels, symbols, a
' segmented reading, a minus bar and a bargraph at fixed pixel positions. All positions are shared
' fields chained from a few anchors, so moving an anchor shifts every element that is computed
' from it. OnPaint has two modes. With no Data it draws every segment and then calls GrayOut. With
' Data it draws only the indicators whose flag is set or whose Primary Range or Unit string
' matches exactly.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms


Namespace UI.LCD
    ''' <summary>
    ''' The attribute hides this class from COM interop; it overrides only OnPaint and takes the
    ''' drawing helpers and Data from the members it uses unqualified.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Class TelviZa_2040
        Inherits LcdBase

        ''' <summary>
        ''' Shared fonts are created once and reused by every paint of every instance: BigFont for
        ''' the overload "!", TextFont for most labels, SmallFont for RS232 and hFE.
        ''' </summary>
        Private Shared ReadOnly BigFont As New Font("Arial", 15, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly TextFont As New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly SmallFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly VerySmallFont As New Font("Arial", 5.5F, FontStyle.Bold, GraphicsUnit.Point)

        ''' <summary>
        ''' Top row anchor. Traced through the chain: RS232 (5,4), MAX X=31, MIN X=53, HOLD X=73,
        ''' REL X=103, diode X=170, beep X=187, battery X=210, all at Y=3.
        ''' </summary>
        Private Shared ReadOnly PosYLine1 As Integer = 3
        Private Shared ReadOnly PosXLine1 As Integer = 5
        Private Shared ReadOnly PosRS232 As New Point(PosXLine1, PosYLine1 + 1)
        Private Shared ReadOnly PosMax As Point = New Point(PosRS232.X + 30 - 4, PosYLine1)
        Private Shared ReadOnly PosMin As Point = New Point(PosMax.X + 22, PosYLine1)
        Private Shared ReadOnly PosHold As Point = New Point(PosMin.X + 20, PosYLine1)
        Private Shared ReadOnly PosRel As Point = New Point(PosHold.X + 30, PosYLine1)
        Private Shared ReadOnly PosDiode As New Point(PosRel.X + 65 + 2, PosYLine1)
        Private Shared ReadOnly PosBeep As New Point(PosDiode.X + 17, PosYLine1)
        Private Shared ReadOnly PosBat As New Point(PosBeep.X + 23, PosYLine1)

        ''' <summary>
        ''' Left column steps down 10 px per label: AUTO (1,18), DC (1,28), AC (1,38), and the "!"
        ''' marker at (3,58).
        ''' </summary>
        Private Shared ReadOnly PosAuto As Point = New Point(PosXLine1 - 4, PosYLine1 + 15)
        Private Shared ReadOnly PosDC As Point = New Point(PosAuto.X, PosAuto.Y + 10)
        Private Shared ReadOnly PosAC As Point = New Point(PosAuto.X, PosDC.Y + 10)
        Private Shared ReadOnly PosOverVolt As Point = New Point(3, PosAC.Y + 20)

        ''' <summary>
        ''' Digits start at (20,37). PosLcdMinus is shared and mutable and is overwritten on every
        ''' paint. With the -12 offset and 12 px width, the minus bar ends exactly where the digits
        ''' begin.
        ''' </summary>
        Private Shared ReadOnly PosLcd As Point = New Point(PosXLine1 + 15, 37)
        Private Shared PosLcdMinus As Point = New Point()
        Private Shared PosLcdMinusOffset As Integer = -12
        Private Shared ReadOnly SizeLcdMinus As Size = New Size(12, 6)

        ''' <summary>
        ''' Right column anchor X=155: APO (155,18), NCV (155,28), % (151,38), hFE (161,40). The
        ''' prefix row n/m/μ and the V/A/F units all sit on Y=48, a few pixels apart.
        ''' </summary>
        Private Shared ReadOnly PosXLine2 As Integer = 155
        Private Shared ReadOnly PosAPO As Point = New Point(PosXLine2, PosAuto.Y)
        Private Shared ReadOnly PosNCV As Point = New Point(PosXLine2, PosAPO.Y + 10)
        Private Shared ReadOnly PosPercent As Point = New Point(PosXLine2 - 4, PosNCV.Y + 10)
        Private Shared ReadOnly PosHFE As Point = New Point(PosXLine2 + 6, PosNCV.Y + 10 + 2)

        Private Shared ReadOnly PosNano As Point = New Point(PosXLine2 - 5, PosPercent.Y + 10)
        Private Shared ReadOnly PosMilli As Point = New Point(PosNano.X + 5, PosNano.Y)
        Private Shared ReadOnly PosMicro As Point = New Point(PosMilli.X + 2, PosMilli.Y)
        Private Shared ReadOnly PosVolt As Point = New Point(PosXLine2 + 7, PosNano.Y)
        Private Shared ReadOnly PosAmpere As Point = New Point(PosVolt.X + 4, PosVolt.Y)
        Private Shared ReadOnly PosFarad As Point = New Point(PosAmpere.X + 4, PosAmpere.Y)

        ''' <summary>
        ''' Second unit block: °C (153,58), °F (163,58), then M/k/Ω/Hz on Y=68 starting at X=147.
        ''' </summary>
        Private Shared ReadOnly PosRPM As Point = New Point(PosXLine2 - 8, PosFarad.Y + 12)
        Private Shared ReadOnly PosCelsius As Point = New Point(PosXLine2 - 2, PosFarad.Y + 10)
        Private Shared ReadOnly PosFahrenheit As Point = New Point(PosCelsius.X + 10, PosCelsius.Y)
        Private Shared ReadOnly PosMega As Point = New Point(PosXLine2 - 8, PosCelsius.Y + 10)
        Private Shared ReadOnly PosKilo As Point = New Point(PosMega.X + 5, PosCelsius.Y + 10)
        Private Shared ReadOnly PosOmega As Point = New Point(PosKilo.X + 4, PosCelsius.Y + 10)
        Private Shared ReadOnly PosHertz As Point = New Point(PosOmega.X + 6, PosCelsius.Y + 10)

        Private Shared ReadOnly PosYLineBar As Integer = 90
        Private Shared ReadOnly PosBar As New Point(10, PosYLineBar)

        ''' <summary>
        ''' Base painting runs first so the segments drawn below land on top of it.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics

            ' TextContrast accepts 0 to 12, so 12 is the highest contrast setting.
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            g.TextContrast = 12

            ' Without data, every segment is drawn as a full test pattern before GrayOut is
            ' applied to the whole surface.
            If Data Is Nothing Then

                g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)
                g.DrawString("MAX", TextFont, ForeBrush, PosMax)
                g.DrawString("MIN", TextFont, ForeBrush, PosMin)
                g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                g.DrawString("REL", TextFont, ForeBrush, PosRel)



                DrawSymbol(LcdSymbol.Diode, PosDiode, g)
                DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
                DrawSymbol(LcdSymbol.Battery, PosBat, g)

                ' CInt rounds the point size to a whole number before halving. For a 24 pt font,
                ' the bar Y is 37 + 12 - 3 - 2 = 44, near the vertical middle of the digits.
                Dim cFontheight As Integer = CInt(MediumLcdFont.SizeInPoints)
                PosLcdMinus = New Point(PosLcd.X + PosLcdMinusOffset, CInt(PosLcd.Y + (cFontheight / 2) - (cFontheight / 8) - 2))
                ' "8888.8" lights every digit segment and the decimal point.
                DrawCustomSizeLCD("8888.8", cFontheight, PosLcd, g)
                Dim rectLcdMinus As Rectangle = New Rectangle(PosLcdMinus, SizeLcdMinus)
                g.FillRectangle(ForeBrush, rectLcdMinus)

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

                ' A value of 60 against a maximum of 60 fills the whole bargraph.
                DrawBargraph(60, 60, False, PosBar, g)

                GrayOut(e.Graphics)

            Else
                'RS232
                g.DrawString("RS232", SmallFont, ForeBrush, PosRS232)


                ' Each annunciator is independent; any combination of flags can be lit at once.
                If Data.Max Then
                    g.DrawString("MAX", TextFont, ForeBrush, PosMax)
                End If

                If Data.Min Then
                    g.DrawString("MIN", TextFont, ForeBrush, PosMin)
                End If

                If Data.Hold Then
                    g.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                End If

                If Data.REL Then
                    g.DrawString("REL", TextFont, ForeBrush, PosRel)
                End If

                If Data.Diode Then
                    DrawSymbol(LcdSymbol.Diode, PosDiode, g)
                End If

                If Data.Beep Then
                    DrawSymbol(LcdSymbol.Continuity, PosBeep, g)
                End If

                If Data.Batt Then
                    DrawSymbol(LcdSymbol.Battery, PosBat, g)
                End If

                If Data.Auto Then
                    g.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                End If

                If Data.DC Then
                    g.DrawString("DC", TextFont, ForeBrush, PosDC)
                End If

                If Data.AC Then
                    g.DrawString("AC", TextFont, ForeBrush, PosAC)
                End If

                If Data.APO Then
                    g.DrawString("APO", TextFont, ForeBrush, PosAPO)
                End If

                ' Prefixes are matched by exact string. A Range value outside these five strings
                ' draws no prefix.
                If Data.Primary.Range = "n" Then
                    g.DrawString("n", TextFont, ForeBrush, PosNano)
                End If

                If Data.Primary.Range = "µ" Then
                    g.DrawString("µ", TextFont, ForeBrush, PosMicro)
                End If

                If Data.Primary.Range = "m" Then
                    g.DrawString("m", TextFont, ForeBrush, PosMilli)
                End If

                If Data.Primary.Range = "M" Then
                    g.DrawString("M", TextFont, ForeBrush, PosMega)
                End If

                If Data.Primary.Range = "k" Then
                    g.DrawString("k", TextFont, ForeBrush, PosKilo)
                End If

                ' "%" and "hFE" arrive as Unit values, not as flags, and share the same
                ' exact-match rule.
                If Data.Primary.Unit = "V" Then
                    g.DrawString("V", TextFont, ForeBrush, PosVolt)
                End If

                If Data.Primary.Unit = "A" Then
                    g.DrawString("A", TextFont, ForeBrush, PosAmpere)
                End If

                If Data.Primary.Unit = "F" Then
                    g.DrawString("F", TextFont, ForeBrush, PosFarad)
                End If

                If Data.Primary.Unit = "°C" Then
                    g.DrawString("°C", TextFont, ForeBrush, PosCelsius)
                End If

                If Data.Primary.Unit = "°F" Then
                    g.DrawString("°F", TextFont, ForeBrush, PosFahrenheit)
                End If

                If Data.Primary.Unit = "Ω" Then
                    g.DrawString("Ω", TextFont, ForeBrush, PosOmega)
                End If

                If Data.Primary.Unit = "Hz" Then
                    g.DrawString("Hz", TextFont, ForeBrush, PosHertz)
                End If

                If Data.Primary.Unit = "%" Then
                    g.DrawString("%", TextFont, ForeBrush, PosPercent)
                End If

                If Data.Primary.Unit = "hFE" Then
                    g.DrawString("hFE", SmallFont, ForeBrush, PosHFE)
                End If

                ' The overload "!" appears only when the "Hi" entry holds the text of
                ' True.ToString, that is "True".
                If Data.AdditionalData("Hi") = True.ToString Then
                    g.DrawString("!", BigFont, ForeBrush, PosOverVolt)
                End If

                ' The minus bar rectangle is built here but filled only after the digits, so it is
                ' drawn over them.
                Dim cFontheight As Integer = CInt(MediumLcdFont.SizeInPoints)
                PosLcdMinus = New Point(PosLcd.X + PosLcdMinusOffset, CInt(PosLcd.Y + (cFontheight / 2) - (cFontheight / 8) - 2))
                Dim rectLcdMinus As Rectangle = New Rectangle(PosLcdMinus, SizeLcdMinus)
                'Main
                If Double.IsInfinity(Data.Primary.Value) = True Then
                    ' An infinite value is shown as the overload text through DrawBigLCD instead
                    ' of as digits.
                    DrawBigLCD(" O.L ", PosLcd, e.Graphics)
                Else

                    ' The sign is dropped with Math.Abs because negativity is shown separately by
                    ' the minus bar.
                    Dim value As Integer = Math.Abs(CInt(Data.Primary.RawValue))

                    ' Zero-padding to five digits keeps decimal insertion counted from a fixed
                    ' width. Example: 1234 becomes "01234".
                    Dim valueString = value.ToString("00000", App.ICul)

                    ' The point is inserted 5 - DecimalPos characters from the left. With
                    ' DecimalPos 1, "01234" becomes "0123.4"; with 0 it becomes "01234."; outside
                    ' 0 to 5 no point is added.
                    If Data.Primary.DecimalPos >= 0 AndAlso Data.Primary.DecimalPos <= 5 Then
                        valueString = valueString.Insert(5 - Data.Primary.DecimalPos, ".")
                    End If

                    DrawCustomSizeLCD(valueString, cFontheight, PosLcd, e.Graphics)
                End If

                If Data.Negative Then
                    g.FillRectangle(ForeBrush, rectLcdMinus)
                End If

                ' The live bargraph uses the same maximum of 60 as the test pattern.
                DrawBargraph(Data.Bargraph, 60, False, PosBar, g)
            End If
        End Sub
    End Class
End Namespace
