Namespace UI.LCD
''' <summary>
''' Class for TelviZa 4960 LCDs
''' 3 Lines
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class TelviZa_4960 : Inherits LcdBase

    ''' <summary>
    ''' Y-Position of Line1
    ''' </summary>
    Private Const PosYLine1 As Integer = 11
    ''' <summary>
    ''' Y-Position of Line2
    ''' </summary>
    Private Const PosYLine2 As Integer = 37
    ''' <summary>
    ''' Y-Position of Line3
    ''' </summary>
    Private Const PosYLine3 As Integer = 84

    ''' <summary>
    ''' Font used for the degree symbol
    ''' </summary>
    Private Shared ReadOnly DegreeFont As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
    ''' <summary>
    ''' Font used for the IR/TK symbol
    ''' </summary>
    Private Shared ReadOnly TypeFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
    ''' <summary>
    ''' Font used for the ԑ= symbol
    ''' </summary>
    Private Shared ReadOnly SignFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' Position of the small LCD in Line1
    ''' </summary>
    Private Shared ReadOnly PosSmall1Lcd As New Point(45, PosYLine1)
    ''' <summary>
    ''' Position of the TK symbol
    ''' </summary>
    Private Shared ReadOnly PosTK As New Point(140, 13)
    ''' <summary>
    ''' Position of the °C symbol in Line1
    ''' </summary>
    Private Shared ReadOnly PosDegree2 As New Point(105, PosYLine1)
    ''' <summary>
    ''' Position of the big LCD in the second Line
    ''' </summary>
    Private Shared ReadOnly PosBigLcd As New Point(5, PosYLine2)
    ''' <summary>
    ''' Position of the IR symbol
    ''' </summary>
    Private Shared ReadOnly PosIR As New Point(143, PosYLine2 + 12)
    ''' <summary>
    ''' Position of the °C symbol in the second Line
    ''' </summary>
    Private Shared ReadOnly PosDegree1 As New Point(130, PosYLine2)
    ''' <summary>
    ''' Position of the small LCD in Line3
    ''' </summary>
    Private Shared ReadOnly PosSmall2Lcd As New Point(45, PosYLine3)
    ''' <summary>
    ''' Position of the ԑ= symbol
    ''' </summary>
    Private Shared ReadOnly PosE As New Point(30, PosYLine3 + 1)

    ''' <summary>
    ''' Paints the LCD
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        e.Graphics.TextContrast = 12


        'DesignTime Only
        If Me.Data Is Nothing Then
            ' This is a preview of every segment, and it is greyed out at the end.
            LcdBase.DrawSmallLCD("-88.8", PosSmall1Lcd, e.Graphics)
            e.Graphics.DrawString("°C", DegreeFont, ForeBrush, PosDegree2)
            e.Graphics.DrawString("TK", TypeFont, ForeBrush, PosTK)
            LcdBase.DrawBigLCD("-88.8", PosBigLcd, e.Graphics)
            e.Graphics.DrawString("°C", DegreeFont, ForeBrush, PosDegree1)
            e.Graphics.DrawString("IR", TypeFont, ForeBrush, PosIR)
            e.Graphics.DrawString("ԑ=", SignFont, ForeBrush, PosE)
            LcdBase.DrawSmallLCD(" 0.88", PosSmall2Lcd, e.Graphics)
            ' It must run after every draw so the greying covers all of them.
            GrayOut(e.Graphics)
            Return
        End If

        'line 1
        If Double.IsInfinity(Data.Secondary.Value) Then
            ' The overload text is four characters wide, the same width FormatValue returns for a
            ' value without a decimal point.
            LcdBase.DrawSmallLCD("  OL", PosSmall1Lcd, e.Graphics)
        Else
            LcdBase.DrawSmallLCD(FormatValue(Data.Secondary.Value, False), PosSmall1Lcd, e.Graphics)
        End If
        ' The unit text comes from the data, while the preview always shows °C.
        e.Graphics.DrawString(Data.Secondary.Unit, DegreeFont, ForeBrush, PosDegree2)
        e.Graphics.DrawString("TK", TypeFont, ForeBrush, PosTK)

        'line 2
        LcdBase.DrawBigLCD(FormatValue(Data.Primary.Value, False), PosBigLcd, e.Graphics)
        e.Graphics.DrawString(Data.Primary.Unit, DegreeFont, ForeBrush, PosDegree1)
        e.Graphics.DrawString("IR", TypeFont, ForeBrush, PosIR)
        e.Graphics.DrawString("ԑ=", SignFont, ForeBrush, PosE)

        'line 3
        LcdBase.DrawSmallLCD(FormatValue(Data.Tertiary.Value, True), PosSmall2Lcd, e.Graphics)
    End Sub

    ''' <summary>
    ''' Returns a reading as text for the big or a small LCD
    ''' </summary>
    Private Function FormatValue(Value As Double, TwoDecimal As Boolean) As String
        Dim t As String
        ' Five leading spaces make the string at least five characters long, so both Substring
        ' calls below stay in range.
        Dim ret As String = New String(" "c, 5)

        ' At a magnitude of 1000 or more, or at -100 and below, the decimals are dropped to fit
        ' four characters. For example, 1500.2 gives "1500" and -123.4 gives "-123".
        If Math.Abs(Value) >= 1000 OrElse Value <= -100 Then
            ret = ret & Value.ToString("###0", App.ICul)
        Else
            ' Below 1000 one decimal place is shown, or two when TwoDecimal is set. For example,
            ' 23.46 gives "23.5", and 0.95 with TwoDecimal gives "0.95".
            ret = ret & Value.ToString("##0.0" & If(TwoDecimal, "0", ""), App.ICul)
        End If

        ' The result is right-aligned: five characters when it holds a point and four otherwise.
        ' For example, "     23.5" becomes " 23.5" and "     1500" becomes "1500".
        If ret.Contains(".") Then
            t = ret.Substring(ret.Length - 5)
        Else
            t = ret.Substring(ret.Length - 4)
        End If
        Return t
    End Function

End Class
End Namespace
