Namespace UI.LCD
''' <summary>
''' Class for TelviZa 4390 LCDs
''' 2 Lines
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class TelviZa_4390 : Inherits LcdBase

    ''' <summary>
    ''' Y-Position of Line1
    ''' </summary>
    Private Const PosYLine1 As Integer = 6
    ''' <summary>
    ''' Y-Position of Line2
    ''' </summary>
    Private Const PosYLine2 As Integer = 18

    ''' <summary>
    ''' Font for all symbols
    ''' </summary>
    Private Shared ReadOnly TextFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' Position of the AutoRange symbol
    ''' </summary>
    Private Shared ReadOnly PosAuto As New Point(2, PosYLine1)
    ''' <summary>
    ''' Position of the Relative Symbol
    ''' </summary>
    Private Shared ReadOnly PosRel As New Point(26, PosYLine1)
    ''' <summary>
    ''' Position of the °C symbol
    ''' </summary>
    Private Shared ReadOnly PosDegreeC As New Point(35, PosYLine1)
    ''' <summary>
    ''' Position of the °F symbol
    ''' </summary>
    Private Shared ReadOnly PosDegreeF As New Point(45, PosYLine1)
    ''' <summary>
    ''' Position of the Percent symbol
    ''' </summary>
    Private Shared ReadOnly PosPercent As New Point(55, PosYLine1)
    ''' <summary>
    ''' Position of the Mega symbol
    ''' </summary>
    Private Shared ReadOnly PosMega As New Point(67, PosYLine1)
    ''' <summary>
    ''' Position of the kilo symbol
    ''' </summary>
    Private Shared ReadOnly Posk As New Point(74, PosYLine1)
    ''' <summary>
    ''' Position of the Ohm symbol
    ''' </summary>
    Private Shared ReadOnly PosOhmega As New Point(79, PosYLine1)
    ''' <summary>
    ''' Position of the Hertz symbol
    ''' </summary>
    Private Shared ReadOnly PosHz As New Point(86, PosYLine1)
    ''' <summary>
    ''' Position of the milli symbol
    ''' </summary>
    Private Shared ReadOnly Posm As New Point(100, PosYLine1)
    ''' <summary>
    ''' Position of the micro symbol
    ''' </summary>
    Private Shared ReadOnly Posµ As New Point(101, PosYLine1 + 1)
    ''' <summary>
    ''' Position of the Ampere symbol
    ''' </summary>
    Private Shared ReadOnly PosA As New Point(106, PosYLine1)
    ''' <summary>
    ''' Position of the Volt symbol
    ''' </summary>
    Private Shared ReadOnly PosV As New Point(111, PosYLine1)
    ''' <summary>
    ''' Position of the n symbol
    ''' </summary>
    Private Shared ReadOnly Posn As New Point(116, PosYLine1)
    ''' <summary>
    ''' Position of the farad symbol
    ''' </summary>
    Private Shared ReadOnly PosF As New Point(120, PosYLine1)
    ''' <summary>
    ''' Position of the hFE symbol
    ''' </summary>
    Private Shared ReadOnly PoshFE As New Point(128, PosYLine1)
    ''' <summary>
    ''' Position of the Min symbol
    ''' </summary>
    Private Shared ReadOnly PosMin As New Point(143, PosYLine1)
    ''' <summary>
    ''' Position of the Max symbol
    ''' </summary>
    Private Shared ReadOnly PosMax As New Point(158, PosYLine1)
    ''' <summary>
    ''' Position of the TRMS symbol
    ''' </summary>
    Private Shared ReadOnly PosTRMS As New Point(2, PosYLine2)
    ''' <summary>
    ''' Position of the Diode symbol
    ''' </summary>
    Private Shared ReadOnly PosDiode As New Point(63, PosYLine2 + 5)
    ''' <summary>
    ''' Position of the Continuity symbol
    ''' </summary>
    Private Shared ReadOnly PosCont As New Point(129, PosYLine2 + 4)
    ''' <summary>
    ''' Position of the Hold symbol
    ''' </summary>
    Private Shared ReadOnly PosHold As New Point(135, PosYLine2)
    ''' <summary>
    ''' Position of the Battery symbol
    ''' </summary>
    Private Shared ReadOnly PosBatt As New Point(213, PosYLine2 + 4)

    ''' <summary>
    ''' Position of the Big LCD
    ''' </summary>
    Private Shared ReadOnly PosBigLcd As New Point(-10, 32)

    ''' <summary>
    ''' Position of the USB Symbol
    ''' </summary>
    Private Shared ReadOnly PosUSB As New Point(2, 30)
    ''' <summary>
    ''' Position of the DC Symbol
    ''' </summary>
    Private Shared ReadOnly PosDC As New Point(2, 40)
    ''' <summary>
    ''' Position of the AC Symbol
    ''' </summary>
    Private Shared ReadOnly PosAC As New Point(2, 62)

    ''' <summary>
    ''' Bargraph position
    ''' </summary>
    Private Shared ReadOnly PosBar As New Point(13, 89)

    ''' <summary>
    ''' Only the LCD is painted
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The base painting runs first so every symbol below is drawn on top of it.
        MyBase.OnPaint(e)
        ' Grid-fitted ClearType with contrast 12 applies to all text drawn after this point in
        ' this paint pass.
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        e.Graphics.TextContrast = 12

        ' Without data every segment is drawn at once and then greyed out, which gives a preview
        ' of the whole screen.
        If Me.Data Is Nothing Then
            'Draw Fullscreen symbols
            e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
            e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
            e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
            e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
            e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
            e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
            e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
            e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
            e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
            e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
            e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
            e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
            e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
            e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
            e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
            e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
            e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
            e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
            LcdBase.DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
            LcdBase.DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
            e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
            LcdBase.DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
            e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
            e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
            e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
            'Draw fullscreen LCD
            DrawVeryBigLCD("-888.8", PosBigLcd, e.Graphics)
            'Draw fullscreen Bargraph
            DrawBargraph(-61, 60, False, PosBar, e.Graphics)
            ' This must stay after the last segment so the greying covers all of them. The return
            ' keeps the data-driven part from running while Data is Nothing.
            GrayOut(e.Graphics)
            Return
        End If

        'Auto
        If Data.Auto Then
            ' From here on, each symbol is drawn only when its flag is set or its unit or range
            ' string matches exactly. An unknown unit or range lights none of these symbols.
            e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
        End If
        'Relative
        If Data.REL Then
            e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
        End If
        'degree Celsius
        If Data.Primary.Unit = "°C" Then
            e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
        End If
        'degree Fahrenheit
        If Data.Primary.Unit = "°F" Then
            e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
        End If
        'percent
        If Data.Primary.Unit = "%" Then
            e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
        End If
        'mega
        If Data.Primary.Range = "M" Then
            e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
        End If
        'kilo
        If Data.Primary.Range = "k" Then
            e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
        End If
        'ohm
        If Data.Primary.Unit = "Ω" Then
            e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
        End If
        'hz
        If Data.Primary.Unit = "Hz" Then
            e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
        End If
        'milli
        If Data.Primary.Range = "m" Then
            e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
        End If
        'micro
        If Data.Primary.Range = "µ" Then
            e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
        End If
        'ampere
        If Data.Primary.Unit = "A" Then
            e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
        End If
        'voltage
        If Data.Primary.Unit = "V" Then
            e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
        End If
        'nano
        If Data.Primary.Range = "n" Then
            e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
        End If
        'farad
        If Data.Primary.Unit = "F" Then
            e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
        End If
        'hFe
        If Data.Primary.Unit = "hFE" Then
            e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
        End If
        'Min
        If Data.Min Then
            e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
        End If
        'Max
        If Data.Max Then
            e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
        End If
        'Trms
        If Data.TRMS Then
            e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
        End If
        'Diode
        If Data.Diode Then
            LcdBase.DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
        End If
        'Continuity
        If Data.Beep Then
            LcdBase.DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
        End If
        'Hold
        If Data.Hold Then
            e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
        End If
        'Batt
        If Data.Batt Then
            LcdBase.DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
        End If
        'USB
        e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
        'DC
        If Data.DC Then
            e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
        End If
        'AC
        If Data.AC Then
            e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
        End If

        'OL
        If Double.IsInfinity(Data.Primary.Value) Then
            ' The overload text depends on the unit. Ohms in the M range give "  O.L ", other ohm
            ' ranges give "  OL. ", volts give "  .OL ", and every other unit gives " OL ". This
            ' text goes through DrawBigLCD, while a normal reading uses DrawVeryBigLCD.
            Select Case Data.Primary.Unit
                Case "Ω"
                    If Data.Primary.Range = "M" Then
                        DrawBigLCD("  O.L ", PosBigLcd, e.Graphics)
                    Else
                        DrawBigLCD("  OL. ", PosBigLcd, e.Graphics)
                    End If
                Case "V"
                    DrawBigLCD("  .OL ", PosBigLcd, e.Graphics)
                Case Else
                    DrawBigLCD(" OL ", PosBigLcd, e.Graphics)
            End Select
            ' Skipping the digit formatting leaves only the overload text on screen, but the
            ' bargraph below is still reached.
            GoTo drawbar
        End If

        ' The raw value is padded to four digits with leading zeros and formatted with App.ICul.
        ' For example, RawValue 123 gives "0123".
        Dim Digits As String = Data.Primary.RawValue.ToString("0000", App.ICul)
        ' DecimalPos counts the digits before the point. A value of 2 turns "0123" into "01.23",
        ' and zero or less adds no point.
        If Data.Primary.DecimalPos > 0 Then
            Digits = Digits.Insert(Data.Primary.DecimalPos, ".")
        End If
        ' The first character is always a sign column, "-" for a negative value and a space
        ' otherwise, so the digits keep the same positions either way.
        DrawVeryBigLCD(
            If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Digits,
            PosBigLcd,
            e.Graphics)
' This label is reached both after a normal reading and by the jump from the overload branch.
drawbar:
        'Bargraph
        If Data.BargraphVisible Then
            ' The bargraph is drawn only when the data marks it visible. It uses the same full
            ' scale of 60 as the preview.
            DrawBargraph(Data.Bargraph, 60, False, PosBar, e.Graphics)
        End If
    End Sub

End Class
End Namespace
