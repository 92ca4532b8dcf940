' Renders a simulated multimeter LCD on top of LcdBase, drawing annunciators, unit labels, a
' primary reading and an optional secondary reading from the inherited Data. Every position is a
' shared point computed once from a few layout constants, and the constructor builds the two
' minus-sign bars from those points. When Data is missing, each paint draws every segment and
' greys the display out. Otherwise, flags, string entries in Data.AdditionalData, and the Primary
' and Secondary readings decide which segments appear. FormatValue turns a reading into a fixed
' six-character string for the digit drawing helpers.
Imports System.Drawing.Text

Namespace UI.LCD
''' <summary>
''' Custom-painted control whose whole output comes from OnPaint; the attribute hides the class from
''' COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Class TelviZa_1670
    Inherits LcdBase

#Region "Constants"

    ''' <summary>
    ''' Left margin shared by the first item of each row: AUTO, T1 and the AC/DC stack all start at
    ''' x = 6.
    ''' </summary>
    Private Const XOffset As Integer = 6
    Private Const PosYLine1 As Integer = 2
    Private Const XPadLine1 As Integer = 4
    Private Const PosYLine2 As Integer = 14
    Private Const XPadLine2 As Integer = 4
    ''' <summary>
    ''' Symbols and the primary °C/°F labels sit this far below the second row's text, so they land
    ''' at y = 14 + 4 = 18.
    ''' </summary>
    Private Const SymbolPosAdjust As Integer = 4
    ''' <summary>
    ''' Top of the AC/DC stack; the primary unit column also starts from here, at 26 + 4 = 30.
    ''' </summary>
    Private Const PosYBaseLine As Integer = 26

#End Region

#Region "Variables"

    ''' <summary>
    ''' Minus-sign bar of the primary reading, 10 x 5 pixels at PosRect; filled for negative values
    ''' and in the blank layout.
    ''' </summary>
    Private rect As Rectangle
    ''' <summary>
    ''' Smaller 6 x 3 minus-sign bar of the secondary reading, placed at PosRectSec.
    ''' </summary>
    Private rectSec As Rectangle

#End Region

#Region "Fonts"

    ''' <summary>
    ''' Shared fonts are created once per type; every label drawn with DrawString in this class uses
    ''' TinyFont.
    ''' </summary>
    Private Shared ReadOnly TinyFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly SmallFont As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly TypeFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly SignFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

#End Region

#Region "Text Points"

    ''' <summary>
    ''' Points are chained from earlier ones, so they rely on shared initializers running in
    ''' declaration order; moving one above a point it reads would pick up the default (0, 0). Row
    ''' one works out to x = 6, 40, 74 and 108, then BLE at 185 and the battery at 108 + 4 + 96 =
    ''' 208.
    ''' </summary>
    Private Shared ReadOnly PosAuto As New Point(XOffset, PosYLine1)
    Private Shared ReadOnly PosZero As New Point(PosAuto.X + XPadLine1 + 30, PosYLine1)
    Private Shared ReadOnly PosHold As New Point(PosZero.X + XPadLine1 + 30, PosYLine1)
    Private Shared ReadOnly PosTRMS As New Point(PosHold.X + XPadLine1 + 30, PosYLine1)
    Private Shared ReadOnly PosBLE As New Point(PosTRMS.X + XPadLine1 + 73, PosYLine1)
    Private Shared ReadOnly PosBatt As New Point(PosTRMS.X + XPadLine1 + 96, PosYLine1)

    ''' <summary>
    ''' Row two: T1 at 6, the dash at 20, T2 at 26, P at 42, MAX at 54 and MIN at 80.
    ''' </summary>
    Private Shared ReadOnly PosT1 As New Point(XOffset, PosYLine2)
    Private Shared ReadOnly PosTDash As New Point(PosT1.X + XPadLine2 + 10, PosYLine2)
    Private Shared ReadOnly PosT2 As New Point(PosTDash.X + XPadLine2 + 2, PosYLine2)

    Private Shared ReadOnly PosPeakHold As New Point(PosT2.X + XPadLine2 + 12, PosYLine2)
    Private Shared ReadOnly PosMax As New Point(PosPeakHold.X + XPadLine2 + 8, PosYLine2)
    Private Shared ReadOnly PosMin As New Point(PosMax.X + XPadLine2 + 22, PosYLine2)

    ''' <summary>
    ''' Diode and continuity symbols sit at x = 144 and 170, shifted down to y = 18.
    ''' </summary>
    Private Shared ReadOnly PosDiode As New Point(PosMin.X + XPadLine2 + 60, PosYLine2 + SymbolPosAdjust)
    Private Shared ReadOnly PosBeep As New Point(PosDiode.X + XPadLine2 + 22, PosYLine2 + SymbolPosAdjust)

    ''' <summary>
    ''' Left stack: AC at y = 26, DC at 36, and the minus bar at (8, 49) just below them.
    ''' </summary>
    Private Shared ReadOnly PosAC As New Point(XOffset, PosYBaseLine)
    Private Shared ReadOnly PosDC As New Point(XOffset, PosAC.Y + 10)
    Private Shared ReadOnly PosRect As New Point(PosAC.X + 2, PosDC.Y + 13)

    ''' <summary>
    ''' Main digits start at (14, 36), to the right of the minus bar.
    ''' </summary>
    Private Shared PosMainValue As New Point(PosRect.X + 6, 36)
    ''' <summary>
    ''' °C and °F sit under BLE on the second row, at x = 189 and 199.
    ''' </summary>
    Private Shared ReadOnly PosCelsius As New Point(PosBLE.X + XPadLine1, PosYLine2 + SymbolPosAdjust)
    Private Shared ReadOnly PosFahrenheit As New Point(PosCelsius.X + 10, PosYLine2 + SymbolPosAdjust)

    ''' <summary>
    ''' Unit column at x = 208 - 63 = 145, starting at y = 30 and stepping 10 pixels per line: A,
    ''' V/%, Ω, Hz, F.
    ''' </summary>
    Private Shared ReadOnly PosAmpere As New Point(PosBatt.X - 63, PosYBaseLine + XPadLine1)
    Private Shared ReadOnly PosVoltPercent As New Point(PosAmpere.X, PosAmpere.Y + 10)
    Private Shared ReadOnly PosOhm As New Point(PosVoltPercent.X, PosVoltPercent.Y + 10)
    Private Shared ReadOnly PosHz As New Point(PosOhm.X, PosOhm.Y + 10)
    Private Shared ReadOnly PosFarad As New Point(PosHz.X, PosHz.Y + 10)

    Private Shared PosSecValue As New Point(64, 86)
    ''' <summary>
    ''' Gives T1 at (36, 81), T2 at (48, 81), MIN at (36, 89) and MAX at (36, 97), to the left of
    ''' the secondary digits at (64, 86).
    ''' </summary>
    Private Shared ReadOnly PosT1Sec As New Point(PosMainValue.X + 22, PosSecValue.Y - 5)
    Private Shared ReadOnly PosT2Sec As New Point(PosT1Sec.X + 12, PosT1Sec.Y)
    Private Shared ReadOnly PosMinSec As New Point(PosT1Sec.X, PosT2Sec.Y + 8)
    Private Shared ReadOnly PosMaxSec As New Point(PosMinSec.X, PosMinSec.Y + 8)

    ''' <summary>
    ''' Secondary minus bar at (60, 94); secondary units start at (140, 88), with °F and % to its
    ''' right and Hz one line below at (140, 96).
    ''' </summary>
    Private Shared ReadOnly PosRectSec As New Point(PosMinSec.X + 24, PosMinSec.Y + 5)
    Private Shared ReadOnly PosCelsiusSec As New Point(PosAmpere.X - 5, PosSecValue.Y + 2)
    Private Shared ReadOnly PosFahrenheitSec As New Point(PosCelsiusSec.X + 10, PosCelsiusSec.Y)
    Private Shared ReadOnly PosPercentSec As New Point(PosCelsiusSec.X + 20, PosCelsiusSec.Y)
    Private Shared ReadOnly PosHzSec As New Point(PosCelsiusSec.X, PosCelsiusSec.Y + 8)

#End Region

    ''' <summary>
    ''' Both bars are built per instance from the shared points; OnPaint fills them but never moves
    ''' or resizes them.
    ''' </summary>
    Public Sub New()
        rect = New Rectangle(PosRect, New Size(10, 5))
        rectSec = New Rectangle(PosRectSec, New Size(6, 3))
    End Sub

    ''' <summary>
    ''' Draws the base control first, then overlays the display; the text settings are applied
    ''' before any drawing, so every label uses them.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        e.Graphics.TextContrast = 12

        Dim SecMinMax As String
        Dim PriMinMax As String
        Dim SecTemp As String
        Dim PriTemp As String
        '--------------------------------
        If Data Is Nothing Then
            'Zeichnen einer leeren Anzeige, wenn keine Daten vorhanden sind!!
            e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)
            ' With no Data, every segment is drawn, including 8888.8 in both digit fields and both
            ' minus bars. GrayOut then receives the graphics and the sub returns, so nothing below
            ' runs with a null Data.
            e.Graphics.DrawString("ZERO", TinyFont, ForeBrush, PosZero)
            e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)
            e.Graphics.DrawString("TRMS", TinyFont, ForeBrush, PosTRMS)
            DrawSymbol(LcdSymbol.BLE, PosBLE, e.Graphics)
            DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1)
            e.Graphics.DrawString("-", TinyFont, ForeBrush, PosTDash)
            e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2)
            e.Graphics.DrawString("P", TinyFont, ForeBrush, PosPeakHold)
            e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)
            e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)
            DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)
            e.Graphics.DrawString("AC", TinyFont, ForeBrush, PosAC)
            e.Graphics.DrawString("DC", TinyFont, ForeBrush, PosDC)
            e.Graphics.FillRectangle(ForeBrush, rect)
            DrawMediumLCD(FormatValue(8888.8, 4), PosMainValue, e.Graphics)
            e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)
            e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
            e.Graphics.DrawString("mμA", TinyFont, ForeBrush, PosAmpere)
            e.Graphics.DrawString("mV%", TinyFont, ForeBrush, PosVoltPercent)
            e.Graphics.DrawString("MkΩ", TinyFont, ForeBrush, PosOhm)
            e.Graphics.DrawString("MkHz", TinyFont, ForeBrush, PosHz)
            e.Graphics.DrawString("mμnF", TinyFont, ForeBrush, PosFarad)
            DrawSmallLCD(FormatValue(8888.8, 4), PosSecValue, e.Graphics)
            e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1Sec)
            e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2Sec)
            e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMinSec)
            e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMaxSec)
            e.Graphics.FillRectangle(ForeBrush, rectSec)
            e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsiusSec)
            e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheitSec)
            e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercentSec)
            e.Graphics.DrawString("MkHz", TinyFont, ForeBrush, PosHzSec)
            GrayOut(e.Graphics)
            Exit Sub
        Else
            ' BLE is drawn whenever Data exists; no flag controls it.
            DrawSymbol(LcdSymbol.BLE, PosBLE, e.Graphics)
        End If

        ' Each flag shows its annunciator independently; a False flag simply leaves that spot
        ' empty.
        If Data.Auto Then e.Graphics.DrawString("AUTO", TinyFont, ForeBrush, PosAuto)
        If Data.AC Then e.Graphics.DrawString("AC", TinyFont, ForeBrush, PosAC)
        If Data.DC Then e.Graphics.DrawString("DC", TinyFont, ForeBrush, PosDC)
        If Data.TRMS Then e.Graphics.DrawString("TRMS", TinyFont, ForeBrush, PosTRMS)
        If Data.Zero Then e.Graphics.DrawString("ZERO", TinyFont, ForeBrush, PosZero)
        If Data.Hold Then e.Graphics.DrawString("HOLD", TinyFont, ForeBrush, PosHold)
        If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
        If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
        If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosBeep, e.Graphics)

        ' These four entries drive the MIN/MAX and T1/T2 labels. A null or empty entry draws
        ' nothing, and so does any value the Select Case blocks below don't list.
        SecMinMax = Data.AdditionalData.Item("SecondaryMinMax")
        PriMinMax = Data.AdditionalData.Item("PrimaryMinMax")
        SecTemp = Data.AdditionalData.Item("SecondaryTemp")
        PriTemp = Data.AdditionalData.Item("PrimaryTemp")

        '-------------Linie_1-----------------
        '--Primary--
        If Data.PMax Then e.Graphics.DrawString("P", TinyFont, ForeBrush, PosPeakHold)
        '--Secondary--
        If Not String.IsNullOrEmpty(Data.AdditionalData.Item("SecondaryMinMax")) AndAlso Not String.IsNullOrEmpty(SecMinMax) Then
            ' Secondary MIN/MAX accepts MIN, MAX or MINMAX and draws into the small stack left of
            ' the secondary digits.
            Select Case SecMinMax

                Case "MIN"
                    e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMinSec)

                Case "MAX"
                    e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMaxSec)

                Case "MINMAX"
                    e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMaxSec)
                    e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMinSec)

            End Select
        End If
        '------------Linie_1-ENDE----------------- 
        '------------Linie_2-----------------
        '--Primary--
        If Not String.IsNullOrEmpty(Data.AdditionalData.Item("PrimaryMinMax")) AndAlso Not String.IsNullOrEmpty(PriMinMax) Then
            ' Primary MIN/MAX uses the same three values but draws on row two, at x = 54 and 80.
            Select Case PriMinMax

                Case "MAX"
                    e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)

                Case "MIN"
                    e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)

                Case "MINMAX"
                    e.Graphics.DrawString("MAX", TinyFont, ForeBrush, PosMax)
                    e.Graphics.DrawString("MIN", TinyFont, ForeBrush, PosMin)

            End Select
        End If
        '------------Linie_2-ENDE-----------------
        '------------Linie_1-----------------
        '--Secondary--
        If Not String.IsNullOrEmpty(Data.AdditionalData.Item("SecondaryTemp")) AndAlso Not String.IsNullOrEmpty(SecTemp) Then
            ' The secondary combined value is spelled T1T2, without a dash, and no dash is drawn.
            Select Case SecTemp
                Case "T1"
                    e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1Sec)

                Case "T2"
                    e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2Sec)

                Case "T1T2"
                    e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1Sec)
                    e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2Sec)


            End Select
        End If
        '------------Linie_1-ENDE-----------------     
        '------------Linie_2-----------------     
        '--Primary--
        If Not String.IsNullOrEmpty(Data.AdditionalData.Item("PrimaryTemp")) AndAlso Not String.IsNullOrEmpty(PriTemp) Then
            ' The primary combined value is T1-T2, which also draws the dash between the two
            ' labels.
            Select Case PriTemp
                Case "T1"
                    e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1)

                Case "T2"
                    e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2)

                Case "T1-T2"
                    e.Graphics.DrawString("T1", TinyFont, ForeBrush, PosT1)
                    e.Graphics.DrawString("-", TinyFont, ForeBrush, PosTDash)
                    e.Graphics.DrawString("T2", TinyFont, ForeBrush, PosT2)
            End Select
        End If
        '------------Linie_2-ENDE-----------------  
        '------------Primary Funktionen-----------------
        Dim PriFunc As String = Data.AdditionalData.Item("mMode")
        ' mMode picks the primary unit label, and sMode refines it for Multi_RCD.
        Dim SecFunc As String = Data.AdditionalData.Item("sMode")
        ' Ausgabe starts empty, so a Range an inner Select doesn't list draws an empty string and
        ' that unit spot stays blank.
        Dim Ausgabe As String = ""
        ' Not binds looser than =, so this branch runs when the unit is neither °F nor °C.
        ' Temperatures skip the mode lookup and use the °C/°F spots instead.
        If Not Data.Primary.Unit = "°F" And Not Data.Primary.Unit = "°C" Then
            'PrimaryFunktionen
            Select Case PriFunc

                ' Labels are padded with spaces to mirror where each prefix sits in the full mμA
                ' label drawn without data. Range " " means no prefix, giving two spaces and A.
                Case "Curent_A_1000", "Current_A_50", "Current_uA"
                    Select Case Data.Primary.Range
                        Case "m"
                            Ausgabe = "m A"
                        Case "μ"
                            Ausgabe = " μA"
                        Case " "
                            Ausgabe = "  A"
                    End Select
                    e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosAmpere)

                Case "Voltage_V", "Voltage_mV"
                    Select Case Data.Primary.Range
                        Case "m"
                            Ausgabe = "mV "
                        Case " "
                            Ausgabe = " V "
                    End Select
                    e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosVoltPercent)

                ' Duty cycle shares the V/% line with voltage and ignores Range.
                Case "DutyCycle_%"
                    Ausgabe = "  %"
                    e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosVoltPercent)

                Case "Frequency_Hz"
                    Select Case Data.Primary.Range
                        Case "k"
                            Ausgabe = " kHz"
                        Case "M"
                            Ausgabe = "M Hz"
                        Case " "
                            Ausgabe = "  Hz"
                    End Select
                    e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosHz)

                ' Multi_RCD has no label of its own; sMode chooses between the resistance,
                ' continuity, diode and capacitance labels.
                Case "Multi_RCD"
                    Select Case SecFunc
                        Case "Resistance"
                            Select Case Data.Primary.Range
                                Case "k"
                                    Ausgabe = " kΩ"
                                Case "M"
                                    Ausgabe = "M Ω"
                                Case " "
                                    Ausgabe = "  Ω"
                            End Select
                            e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosOhm)

                        Case "Beep"
                            Ausgabe = "  Ω"
                            e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosOhm)

                        ' The diode test shows a voltage label on the V/% line rather than the Ω
                        ' line.
                        Case "Diodetest"
                            Select Case Data.Primary.Range
                                Case "m"
                                    Ausgabe = "mV "
                                Case " "
                                    Ausgabe = " V "
                            End Select
                            e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosVoltPercent)

                        ' The four prefixes map onto the positions in mμnF; for example, Range n
                        ' gives two spaces followed by nF.
                        Case "Capacity"
                            Select Case Data.Primary.Range
                                Case "m"
                                    Ausgabe = "m  F"
                                Case "μ"
                                    Ausgabe = " μ F"
                                Case "n"
                                    Ausgabe = "  nF"
                                Case " "
                                    Ausgabe = "   F"
                            End Select
                            e.Graphics.DrawString(Ausgabe, TinyFont, ForeBrush, PosFarad)

                    End Select

            End Select

        ElseIf Data.Primary.Unit = "°C" Then
            e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsius)
        ElseIf Data.Primary.Unit = "°F" Then
            e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheit)
        End If
        '------------ && Haupt Anzeige teil-----------------
        If Data.Primary.Value < 0 Then
            ' The sign appears only through this bar, because FormatValue drops it.
            ' NegativeInfinity is below zero too, so it gets both the bar and the dashes.
            e.Graphics.FillRectangle(ForeBrush, rect)
        End If
        ' PositiveInfinity marks overload. Without a secondary reading, the text is " .OL"; with
        ' one it is " OL.", and an overloaded secondary shows " OL." too.
        If Data.Primary.Value = Double.PositiveInfinity Then
            If Data.Secondary.IsSet Then
                If Data.Secondary.Value = Double.PositiveInfinity Then
                    DrawSmallLCD(" OL.", PosSecValue, e.Graphics)
                End If
                DrawMediumLCD(" OL.", PosMainValue, e.Graphics)
            Else
                DrawMediumLCD(" .OL", PosMainValue, e.Graphics)
            End If
        Else
            If Data.Primary.Value = Double.NegativeInfinity Then
                DrawMediumLCD("-----", PosMainValue, e.Graphics)
            Else
                ' Finite readings pass their own decimal position; for example, -3.5 with
                ' DecimalPos 3 fills the bar and draws 003.50.
                DrawMediumLCD(FormatValue(Data.Primary.Value, Data.Primary.DecimalPos), PosMainValue, e.Graphics)
            End If
        End If

        '------------SEC--------------
        If Data.Secondary.IsSet Then

            'SEC_Rechteck
            If Data.Secondary.Value < 0 Then
                e.Graphics.FillRectangle(ForeBrush, rectSec)
            End If
            'SEC_Number
            If Data.Secondary.Value = Double.PositiveInfinity Then
                ' The secondary reading uses the same PositiveInfinity and NegativeInfinity texts
                ' as the primary, at the smaller digit size.
                DrawSmallLCD(" OL.", PosSecValue, e.Graphics)
            Else
                If Data.Secondary.Value = Double.NegativeInfinity Then
                    DrawSmallLCD("-----", PosSecValue, e.Graphics)
                Else
                    DrawSmallLCD(FormatValue(Data.Secondary.Value, Data.Secondary.DecimalPos), PosSecValue, e.Graphics)
                End If
            End If
            'SEC_FUNKTION
            Select Case Data.Secondary.Unit
                ' The secondary unit label depends only on Secondary.Unit; any other unit draws no
                ' label.
                Case "Hz"
                    ' Unlike the primary, any range other than k or M falls through to the plain
                    ' Hz label. Exit Select only leaves this Select, and VB cases never fall
                    ' through, so it doesn't change the result.
                    Select Case Data.Secondary.Range
                        Case "k"
                            e.Graphics.DrawString(" kHz", TinyFont, ForeBrush, PosHzSec)
                        Case "M"
                            e.Graphics.DrawString("M Hz", TinyFont, ForeBrush, PosHzSec)
                            Exit Select
                        Case Else
                            e.Graphics.DrawString("  Hz", TinyFont, ForeBrush, PosHzSec)
                            Exit Select
                    End Select

                Case "°F"
                    e.Graphics.DrawString("°F", TinyFont, ForeBrush, PosFahrenheitSec)
                    Exit Select
                Case "°C"
                    e.Graphics.DrawString("°C", TinyFont, ForeBrush, PosCelsiusSec)

                Case "%"
                    e.Graphics.DrawString("%", TinyFont, ForeBrush, PosPercentSec)

            End Select
        End If

    End Sub

#Region "Formatting"

    ''' <summary>
    ''' Returns exactly six characters: six spaces are prefixed and the last six kept, so short
    ''' results are right-aligned and longer ones lose their leading characters. The sign is
    ''' dropped, and OnPaint shows it through the minus bars.
    ''' </summary>
    Private Function FormatValue(ByVal Value As Double, ByVal DecimalPosition As Integer) As String
        Value = Math.Abs(Value)

        ' A DecimalPosition outside 0 to 4 leaves only these spaces, so the field shows six
        ' blanks.
        Dim r As String = New String(" "c, 6)
        Select Case DecimalPosition
            Case 4
                ' For example, 12.3 gives 0012.3, while 12345.6 gives 12345.6, of which 2345.6 is
                ' kept.
                r &= Value.ToString("0000.0", App.ICul)
            Case 3
                r &= Value.ToString("000.00", App.ICul)
            Case 2
                r &= Value.ToString("00.000", App.ICul)
            Case 1
                r &= Value.ToString("0.0000", App.ICul)
            Case 0
                ' Five digits plus a trailing space keep the width at six; for example, 42 gives
                ' 00042 followed by a space.
                r &= Value.ToString("00000 ", App.ICul)
        End Select
        Return r.Substring(r.Length - 6)
    End Function

#End Region

End Class
End Namespace
