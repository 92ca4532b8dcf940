' Two owner-drawn multimeter displays that render the current Data reading onto the control on
' each paint. The 4000 class mimics a segment LCD: fixed labels at fixed points are drawn only
' when the matching flag, range or unit in Data is present. Its primary value goes through DrawLCD
' and its secondary through DrawSmallLCD, and with no Data every label and an all-eights reading
' are drawn, followed by GrayOut. The 3440 BT3 class fills a colored screen and picks a one- to
' four-line layout from the highest channel that IsSet. It then draws a header with time, mode,
' range and hold flags over it. Both classes format numbers with App.ICul and share their fonts
' and brushes across all instances through Shared fields.
Imports System.Runtime.InteropServices

Namespace UI.LCD

#Region "TelviZa 4000 LCD"
  <ComVisible(False)>
  Friend NotInheritable Class TelviZa_4000
    Inherits LcdBase

    'static objects
    Private Const PosYLine1 As Int32 = 30
    Private Const PosYLine2 As Int32 = 41
    Private Const PosYLine3 As Int32 = 52
    Private Const PosYLine4 As Int32 = 65
    Private Const PosYLine5 As Int32 = 77
    ''' <summary>
    ''' One shared font for every text label on this display, so all labels keep the same size
    ''' regardless of which segment they stand for.
    ''' </summary>
    Private Shared ReadOnly TextFont As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly PosAuto As New Point(9, PosYLine1)
    Private Shared ReadOnly PosAC As New Point(25, 49)
    Private Shared ReadOnly PosCont As New Point(10, 51)
    ''' <summary>
    ''' The range prefixes µ, n and m sit 4 units apart on row 2, and the units V, A and F follow
    ''' them from X 160.
    ''' </summary>
    Private Shared ReadOnly Posµ As New Point(146, PosYLine2)
    Private Shared ReadOnly Posn As New Point(150, PosYLine2)
    Private Shared ReadOnly Posm As New Point(154, PosYLine2)
    Private Shared ReadOnly PosV As New Point(160, PosYLine2)
    Private Shared ReadOnly PosA As New Point(164, PosYLine2)
    Private Shared ReadOnly PosF As New Point(168, PosYLine2)
    Private Shared ReadOnly PosDiode As New Point(10, PosYLine4 + 2)
    Private Shared ReadOnly PosDC As New Point(25, 56)
    Private Shared ReadOnly PosMega As New Point(146, PosYLine3)
    Private Shared ReadOnly Posk As New Point(152, PosYLine3)
    Private Shared ReadOnly PosOhmega As New Point(157, PosYLine3)
    Private Shared ReadOnly PosHz As New Point(163, PosYLine3)
    ''' <summary>
    ''' Holds the min/max label, 12 units above row 5. Only one of "Max-Min", "Min", "Max" or "Avg"
    ''' is drawn here per paint.
    ''' </summary>
    Private Shared ReadOnly PosMinMax As New Point(9, PosYLine5 - 12)
    Private Shared ReadOnly PosPercent As New Point(160, PosYLine4)
    Private Shared ReadOnly PosRel As New Point(10, PosYLine5)
    ''' <summary>
    ''' Shared by the secondary "k", "dBm" and "M" labels, which are all drawn at this same point.
    ''' </summary>
    Private Shared ReadOnly PosK2 As New Point(158, PosYLine5)
    Private Shared ReadOnly PosHz2 As New Point(162, PosYLine5)
    ''' <summary>
    ''' Top-left corners of the large primary readout and of the small secondary readout on row 4.
    ''' </summary>
    Private Shared ReadOnly PosLcd As New Point(13, 31)
    Private Shared ReadOnly PosLcd2 As New Point(70, PosYLine4)

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Try
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        e.Graphics.TextContrast = 12
        ' With no reading, every label and the widest pattern "-8888.8" are drawn as a full
        ' segment test, then GrayOut is applied over the result.
        If Data Is Nothing Then
          'values and symbols
          e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
          e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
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
          e.Graphics.DrawString("Max-Min", TextFont, ForeBrush, PosMinMax)
          e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
          e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
          e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
          e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)

          ' Draw the main LCD values
          DrawLCD("-8888.8", PosLcd, e.Graphics)
          DrawSmallLCD("-8888.8", PosLcd2, e.Graphics)
          GrayOut(e.Graphics)
        Else
          'values and symbols
          If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
          If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
          If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
          If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
          If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
          If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
          If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
          If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
          If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
          If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
          If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
          If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
          If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
          If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
          If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
          ' Checked in priority order: both Max and Min give "Max-Min", else Min, else Max, else
          ' Avg. And here evaluates both Booleans.
          If Data.Max And Data.Min Then
            e.Graphics.DrawString("Max-Min", TextFont, ForeBrush, PosMinMax)
          ElseIf Data.Min Then
            e.Graphics.DrawString("Min", TextFont, ForeBrush, PosMinMax)
          ElseIf Data.Max Then
            e.Graphics.DrawString("Max", TextFont, ForeBrush, PosMinMax)
          ElseIf Data.Avg Then
            e.Graphics.DrawString("Avg", TextFont, ForeBrush, PosMinMax)
          End If
          ' The secondary percent unit is shown with the label "П%" rather than "%".
          If Data.Secondary.Unit = "%" Then e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
          If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
          If Data.Secondary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
          If Data.Secondary.Unit = "dBm" Then e.Graphics.DrawString("dBm", TextFont, ForeBrush, PosK2)
          If Data.Secondary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosK2)
          If Data.Secondary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)

          ' Draw the main LCD values
          If Double.IsPositiveInfinity(Data.Primary.Value) Then
            DrawLCD("  OL  ", PosLcd, e.Graphics)
          ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
            DrawLCD("  UL  ", PosLcd, e.Graphics)
          Else
            ' RawValue is zero-padded to five digits, and DecimalPos inserts the point by
            ' character index. For example, RawValue 1234 with DecimalPos 2 gives "01234", then
            ' "01.234". A DecimalPos of 0 leaves no point.
            Dim Digits As String = Data.Primary.RawValue.ToString("00000", App.ICul)
            If Data.Primary.DecimalPos > 0 Then Digits = Digits.Insert(Data.Primary.DecimalPos, ".")
            ' A leading "-" or a space keeps the string width constant, so the digits never shift
            ' between negative and positive readings.
            DrawLCD(If(Data.Primary.Value = [Double].NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Digits, PosLcd,
                    e.Graphics)
          End If
          ' The secondary readout is only drawn when the device reports a secondary channel;
          ' otherwise the small LCD area stays empty.
          If Data.Secondary.IsSet Then
            If Double.IsPositiveInfinity(Data.Secondary.Value) Then
              DrawSmallLCD("  OL  ", PosLcd2, e.Graphics)
            ElseIf Double.IsNegativeInfinity(Data.Secondary.Value) Then
              DrawSmallLCD("  UL  ", PosLcd2, e.Graphics)
            Else
              ' The magnitude (see FiveDigitMagnitude) is left-padded with zeros and cut to five
              ' digits, or six characters when there is a decimal point, so the cut drops only
              ' padding. For example, -3.5 becomes "000003.5", then "0003.5", then "-0003.5". 42
              ' becomes "0000042", then "00042", then " 00042". 1234.567 becomes "1234.6".
              Dim Digits As String = "00000" & FiveDigitMagnitude(Data.Secondary.Value)
              Digits = Digits.Substring(Digits.Length - If(Digits.Contains("."), 6, 5))
              If Data.Secondary.Value < 0 Then
                Digits = "-" & Digits
              Else
                Digits = " " & Digits
              End If
              DrawSmallLCD(Digits, PosLcd2, e.Graphics)
            End If
          End If
        End If
      Catch ex As Exception
        ' Any exception while drawing stops the rest of this paint and breaks into the debugger
        ' instead of propagating out of OnPaint.
        Debugger.Break()
      End Try
    End Sub

  End Class
#End Region

#Region "TelviZa 3440 BT3 LCD"
  <ComVisible(False)>
  Friend Class TelviZa_3440_BT3
    Inherits LcdBase

    'static objects
    Private Const posYInfo As Single = 4.0F
    Private Const posXInfoTimeO As Single = -45.0F
    Private Const sizHInfo As Single = 16.0F

    Private Const posYHead As Single = 20.0F
    Private Const posYAcDc As Single = 28.0F
    Private Const posYLpf As Single = 28.0F
    Private Const posYHold As Single = 18.0F
    Private Const posYRel As Single = 18.0F
    Private Const posYRange As Single = 4.0F
    Private Const posXHeadRangeUnitO As Single = 110.0F
    Private Const posXHeadAcDcO As Single = 145.0F
    Private Const posXHeadLpfO As Single = 155.0F
    Private Const posXHold As Single = 75.0F
    Private Const posXRel As Single = 56.0F
    Private Const posXHeadRangeO As Single = 1.0F
    ''' <summary>
    ''' The one-, two- and three-line layouts multiply fixed factors by Helper.DpiX and Helper.DpiY.
    ''' At a value of 96 these give the numbers listed here: 0.46875 × 96 = 45 and 0.7291667 × 96 =
    ''' 70. The four-line layout scales these constants by Helper.MulX and Helper.MulY.
    ''' </summary>
    Private Const posX1Line1st As Single = -5.0F
    Private Const posY1Line1st As Single = 45.0F
    Private Const posX2Line1st As Single = -5.0F
    Private Const posY2Line1st As Single = 35.0F
    Private Const posX2Line2nd As Single = 37.0F
    Private Const posY2Line2nd As Single = 70.0F
    Private Const posX3Line1st As Single = -5.0F
    Private Const posY3Line1st As Single = 35.0F
    Private Const posX3Line2nd As Single = 37.0F
    Private Const posY3Line2nd As Single = 65.0F
    Private Const posX3Line3rd As Single = 37.0F
    Private Const posY3Line3rd As Single = 80.0F
    Private Const posX4Line1st As Single = -5.0F
    Private Const posY4Line1st As Single = 35.0F
    ''' <summary>
    ''' In the four-line layout, labels sit at X 7 and values at X 45 on rows 63, 76 and 89, 13
    ''' units apart.
    ''' </summary>
    Private Const posX4Line2ndLbl As Single = 7.0F
    Private Const posY4Line2ndLbl As Single = 63.0F
    Private Const posX4Line2nd As Single = 45.0F
    Private Const posY4Line2nd As Single = 63.0F
    Private Const posX4Line3rdLbl As Single = 7.0F
    Private Const posY4Line3rdLbl As Single = 76.0F
    Private Const posX4Line3rd As Single = 45.0F
    Private Const posY4Line3rd As Single = 76.0F
    Private Const posX4Line4thLbl As Single = 7.0F
    Private Const posY4Line4thLbl As Single = 89.0F
    Private Const posX4Line4th As Single = 45.0F
    Private Const posY4Line4th As Single = 89.0F

#Region "most used pens, brushes and font"
    ''' <summary>
    ''' White text on dark blue while a reading is present; the whole surface turns black when there
    ''' is none.
    ''' </summary>
    Private Shared ReadOnly ForeColor As Color = Color.White
    Private Shared ReadOnly BackColor As Color = Color.DarkBlue
    Private Shared ReadOnly OffColor As Color = Color.Black

    Private Shared ReadOnly TopFont As New Font(SystemFonts.DefaultFont.Name, 8.2F, FontStyle.Regular,
                                                 GraphicsUnit.Point)

    ''' <summary>
    ''' These four fonts are the same Font object as TopFont, so any change to TopFont applies to
    ''' range, hold, REL and LPF text alike.
    ''' </summary>
    Private Shared ReadOnly RangeFont As Font = TopFont
    Private Shared ReadOnly HoldFont As Font = TopFont
    Private Shared ReadOnly RelFont As Font = TopFont
    Private Shared ReadOnly RangeUnitFont As New Font(Helper.FixedFont.Name, 18.0F, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly OneLineFont As New Font(Helper.FixedFont.Name, 40.0F, FontStyle.Bold, GraphicsUnit.Point)
    ''' <summary>
    ''' The primary value shrinks from 40 pt in the one-line layout to 30 pt in the multi-line
    ''' layouts. The secondary lines use 20, 15 and 13 pt as the line count grows.
    ''' </summary>
    Private Shared ReadOnly MultiLineFontPri As New Font(Helper.FixedFont.Name, 30.0F, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly MultiLineAcDcFont As New Font(SystemFonts.DefaultFont.Name, 7.0F, FontStyle.Regular,
                                                           GraphicsUnit.Point)

    Private Shared ReadOnly MultiLineLpfFont As Font = TopFont
    Private Shared ReadOnly MultiLineFontSec2 As New Font(Helper.FixedFont.Name, 20.0F, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly MultiLineFontSec3 As New Font(Helper.FixedFont.Name, 15.0F, FontStyle.Bold, GraphicsUnit.Point)
    Private Shared ReadOnly MultiLineFontSec4 As New Font(Helper.FixedFont.Name, 13.0F, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' Shared drawing objects live for the whole program and are never disposed by this class.
    ''' </summary>
    Private Shared ReadOnly ForePen As New Pen(ForeColor)
    Private Shared ReadOnly ForeBrush As New SolidBrush(ForeColor)

    Private Shared ReadOnly BackBrush As New SolidBrush(BackColor)
    Private Shared ReadOnly OffBrush As New SolidBrush(OffColor)

#End Region

    'Executed when the LCD should be painted
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)

      e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
      e.Graphics.TextContrast = 12

      ' The cast is checked at run time. Anything other than a
      ' TelviZa_3440_BT3 or Nothing throws here, and this paint path has no Try. When Data is
      ' Nothing, DeviceData is Nothing too, which is why the header block below only runs when
      ' Data is set.
      Dim DeviceData As Global.TelviZa.Devices.TelviZa_3440_BT3 = CType(Data, Global.TelviZa.Devices.TelviZa_3440_BT3)
      ' The background is filled first, so the layout text and the header drawn afterwards appear
      ' on top of it.
      If Data Is Nothing Then
        e.Graphics.FillRectangle(OffBrush, 0, 0, Width, Height)
      Else
        e.Graphics.FillRectangle(BackBrush, 0, 0, Width, Height)
        'decide which type of multi-line to use
        If Data.Quaternary.IsSet Then
          OnPaint4Line(e, DeviceData)
        ElseIf Data.Tertiary.IsSet Then
          OnPaint3Line(e, DeviceData)
        ElseIf Data.Secondary.IsSet Then
          OnPaint2Line(e, DeviceData)
        Else
          OnPaint1Line(e, DeviceData)
        End If
      End If

      If Not Data Is Nothing Then

        'draw header of LCD
        e.Graphics.DrawRectangle(ForePen, 0, 0, Width - 1, CInt(sizHInfo * Helper.MulX))
        ' A Date compared with Nothing tests against the default value, so the 24-hour "HH:mm"
        ' time only appears once the device has reported a time.
        If DeviceData.DeviceDateTime <> Nothing Then _
          e.Graphics.DrawString(String.Format("{0:HH:mm}", DeviceData.DeviceDateTime),
                                TopFont, ForeBrush, (Width \ 2) + posXInfoTimeO * Helper.MulX, posYInfo * Helper.MulY)

        ' Range and unit joined, e.g. "m" and "V" give "mV". At most one suffix is added, checked
        ' in the order Beep, Diode, AC, DC. So with both AC and DC only "~" is appended, and the
        ' combined case is shown by the separate "AC+DC" text.
        Dim ModeStr As String = Data.Primary.Range & Data.Primary.Unit
        If Data.Beep Then
          ModeStr += "»"
        ElseIf Data.Diode Then
          ModeStr += "►"
        ElseIf Data.AC Then
          ModeStr += "~"
        ElseIf Data.DC Then
          ModeStr += "="
        End If
        e.Graphics.DrawString(ModeStr, RangeUnitFont, ForeBrush, posXHeadRangeUnitO * Helper.MulX, posYHead * Helper.MulY)
        If Data.AC _
          And Data.DC Then _
          e.Graphics.DrawString("AC+DC", MultiLineAcDcFont, ForeBrush, posXHeadAcDcO * Helper.MulX, posYAcDc * Helper.MulY)
        If Data.LPF _
          Then _
          e.Graphics.DrawString("LPF", MultiLineLpfFont, ForeBrush, posXHeadLpfO * Helper.MulX, posYLpf * Helper.MulY)
        Dim RangeStr As String = Nothing
        ' The range text is either "Auto range" or "Manual Range", both drawn at the left of the
        ' header row.
        If Data.Auto Then
          RangeStr = "Auto range"
        Else
          RangeStr = "Manual Range"
        End If
        If Not String.IsNullOrEmpty(RangeStr) Then _
          e.Graphics.DrawString(RangeStr, RangeFont, ForeBrush, posXHeadRangeO * Helper.MulX, posYInfo * Helper.MulY)
        If Data.Hold Then _
          e.Graphics.DrawString("Hold", HoldFont, ForeBrush, posXHold * Helper.MulX, posYHold * Helper.MulY)
        If Data.REL Then _
          e.Graphics.DrawString("REL", RelFont, ForeBrush, posXRel * Helper.MulX, posYRel * Helper.MulY)

      End If
    End Sub

    Private Sub OnPaint1Line(e As PaintEventArgs, DeviceData As Global.TelviZa.Devices.TelviZa_3440_BT3)
      'format data and check for DMM values
      Dim Result As String = FormatValue(Data.Primary.Value)
      ' At a Helper.DpiX and Helper.DpiY of 96 this point is (-5, 45), matching posX1Line1st and
      ' posY1Line1st.
      e.Graphics.DrawString(Result, OneLineFont, ForeBrush, -0.052083332F * Helper.DpiX, 0.46875F * Helper.DpiY)
    End Sub

    Private Sub OnPaint2Line(e As PaintEventArgs, DeviceData As Global.TelviZa.Devices.TelviZa_3440_BT3)
      'format data and check for DMM values
      Dim Result As String = FormatValue(Data.Primary.Value)
      e.Graphics.DrawString(Result, MultiLineFontPri, ForeBrush, -0.052083332F * Helper.DpiX, 0.36458334F * Helper.DpiY)

      ' Secondary lines add a space, then range and unit after the formatted value, e.g. " 12.500
      ' kHz".
      Result = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
      e.Graphics.DrawString(Result, MultiLineFontSec2, ForeBrush, 0.38541666F * Helper.DpiX, 0.7291667F * Helper.DpiY)
    End Sub

    Private Sub OnPaint3Line(e As PaintEventArgs, DeviceData As Global.TelviZa.Devices.TelviZa_3440_BT3)
      'format data and check for DMM values
      Dim Result As String = FormatValue(Data.Primary.Value)
      e.Graphics.DrawString(Result, MultiLineFontPri, ForeBrush, -0.052083332F * Helper.DpiX, 0.36458334F * Helper.DpiY)

      Dim Result1 As String = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
      Dim Result2 As String = FormatValue(Data.Tertiary.Value) & " " & Data.Tertiary.Range & Data.Tertiary.Unit
      ' When both AC and DC are set, the secondary line is tagged "~" and the tertiary line "=",
      ' marking which line is the AC part and which the DC part.
      If Data.AC AndAlso Data.DC Then
        Result1 += "~"
        Result2 += "="
      End If
      e.Graphics.DrawString(Result1, MultiLineFontSec3, ForeBrush, 0.38541666F * Helper.DpiX, 0.6770833F * Helper.DpiY)
      e.Graphics.DrawString(Result2, MultiLineFontSec3, ForeBrush, 0.38541666F * Helper.DpiX, 0.8333333F * Helper.DpiY)
    End Sub

    Private Sub OnPaint4Line(e As PaintEventArgs, DeviceData As Global.TelviZa.Devices.TelviZa_3440_BT3)
      Dim Lbl1 As String = String.Empty
      Dim Lbl2 As String = String.Empty
      Dim Lbl3 As String = String.Empty
      ' Peak mode takes precedence and labels the three lower lines PMAX, AVG and PMIN. Min and
      ' Max together give MAX, AVG and MIN, and any other state leaves the lines unlabeled.
      If DeviceData.Peak Then
        Lbl1 = "PMAX"
        Lbl2 = "AVG"
        Lbl3 = "PMIN"
      ElseIf Data.Min AndAlso Data.Max Then
        Lbl1 = "MAX"
        Lbl2 = "AVG"
        Lbl3 = "MIN"
      End If
      If Not String.IsNullOrEmpty(Lbl1) _
        Then _
        e.Graphics.DrawString(Lbl1, MultiLineFontSec4, ForeBrush, posX4Line2ndLbl * Helper.MulX, posY4Line2ndLbl * Helper.MulY)
      If Not String.IsNullOrEmpty(Lbl2) _
        Then _
        e.Graphics.DrawString(Lbl2, MultiLineFontSec4, ForeBrush, posX4Line3rdLbl * Helper.MulX, posY4Line3rdLbl * Helper.MulY)
      If Not String.IsNullOrEmpty(Lbl3) _
        Then _
        e.Graphics.DrawString(Lbl3, MultiLineFontSec4, ForeBrush, posX4Line4thLbl * Helper.MulX, posY4Line4thLbl * Helper.MulY)

      'format data and check for DMM values
      Dim Result0 As String = FormatValue(Data.Primary.Value)
      e.Graphics.DrawString(Result0, MultiLineFontPri, ForeBrush, posX4Line1st * Helper.MulX, posY4Line1st * Helper.MulY)
      Dim Result1 As String = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
      e.Graphics.DrawString(Result1, MultiLineFontSec4, ForeBrush, posX4Line2nd * Helper.MulX, posY4Line2nd * Helper.MulY)
      Dim Result2 As String = FormatValue(Data.Tertiary.Value) & " " & Data.Tertiary.Range & Data.Tertiary.Unit
      e.Graphics.DrawString(Result2, MultiLineFontSec4, ForeBrush, posX4Line3rd * Helper.MulX, posY4Line3rd * Helper.MulY)
      Dim Result3 As String = FormatValue(Data.Quaternary.Value) & " " & Data.Quaternary.Range & Data.Quaternary.Unit
      e.Graphics.DrawString(Result3, MultiLineFontSec4, ForeBrush, posX4Line4th * Helper.MulX, posY4Line4th * Helper.MulY)
    End Sub

    'Helper function, used to format numeric data
    Private Function FormatValue(Value As Double) As String
      Dim Result As String
      If [Double].IsInfinity(Value) Then
        Result = "   OL "
      Else
        ' The format always yields at least "0.0000", six characters, so the six-character cut
        ' below always has enough text. Stripping the sign first keeps the cut from counting it.
        Result = Value.ToString("####0.0000", App.ICul).TrimStart("-"c)
        If Value < 0 Then
          Result = "-" & Result.Substring(0, 6)
        Else
          Result = " " & Result.Substring(0, 6)
        End If
      End If
      Return Result
    End Function

  End Class
#End Region

End Namespace
