#Region "Using directives"
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.IO
Imports TelviZa.Devices
#End Region

Namespace UI.LCD
    ''' <summary>
    ''' The base for all LCD like controls.
    ''' </summary>
    <ComVisible(False)> _
    Friend MustInherit Class LcdBase : Inherits Control

#Region "Constant values"
        Friend Shared ReadOnly BackBrush As New SolidBrush(Color.FromArgb(CInt(&HFFCCCCCC)))
        Friend Shared ReadOnly BorderPen As New Pen(Color.FromArgb(CInt(&HFF888888)), 1)
        Friend Shared ReadOnly ForePen As New Pen(Color.Black, 1)
        Friend Shared ReadOnly ForeBrush As New SolidBrush(Color.Black)
        ''' <summary>
        ''' Alpha &amp;HDD is partly translucent, so GrayOut dims the drawn content while it still
        ''' shows through.
        ''' </summary>
        Friend Shared ReadOnly GrayBrush As New SolidBrush(Color.FromArgb(CInt(&HDDCCCCCC)))
        ''' <summary>
        ''' One sixth of an inch per axis. At 96 DPI this is 16 x 16 pixels, and at 120 DPI it is 20
        ''' x 20.
        ''' </summary>
        Private Shared ReadOnly SymbolSize As New Size((0.16666666666666666# * Helper.DpiX), (0.16666666666666666# * Helper.DpiY))
#End Region

#Region "Symbols"
        Private Shared ReadOnly symBatt As Icon
        Private Shared ReadOnly symCont As Icon
        Private Shared ReadOnly symDiode As Icon
        Private Shared ReadOnly symBLE As Icon
        Private Shared ReadOnly symBLE_Alt As Icon
        Private Shared ReadOnly symTinyClock As Icon
#End Region

#Region "Fonts"
        Friend Shared ReadOnly SmallLcdFont As Font
        Friend Shared ReadOnly LcdFont As Font
        Friend Shared ReadOnly MediumLcdFont As Font
        Friend Shared ReadOnly BigLcdFont As Font
        Friend Shared ReadOnly VeryBigLcdFont As Font

        'Use workaround if using the default fixed font?
        Private Shared ReadOnly Fallback As Boolean
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Any exception thrown here makes the type fail to initialize, and every later use of
        ''' LcdBase or a subclass fails too. Each icon comes from the manifest resource
        ''' RootNameSpace + ".&lt;name&gt;.ico".
        ''' </summary>
        Shared Sub New()
            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symBatt.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symBatt = New Icon(s, SymbolSize)
            End Using
            If symBatt Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symCont.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symCont = New Icon(s, SymbolSize)
            End Using
            If symCont Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symDiode.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symDiode = New Icon(s, SymbolSize)
            End Using
            If symDiode Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symBLE.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symBLE = New Icon(s, SymbolSize)
            End Using
            If symBLE Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symBLE_Alt.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symBLE_Alt = New Icon(s, SymbolSize)
            End Using
            If symBLE_Alt Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace + ".symTinyClock.ico")
                If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                symTinyClock = New Icon(s, SymbolSize)
            End Using
            If symTinyClock Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")

            ' Every shared font is ReadOnly and set only here, so both branches must assign all
            ' five. With the fixed font, the sizes are 20/30/35/40/45 pt instead of 23/35/40/49/58
            ' pt.
            If Helper.Segment7.Name = Helper.FixedFont.Name Then
                Fallback = True
                SmallLcdFont = New Font(Helper.Segment7, 20, FontStyle.Italic, GraphicsUnit.Point)
                LcdFont = New Font(Helper.Segment7, 30, FontStyle.Italic, GraphicsUnit.Point)
                MediumLcdFont = New Font(Helper.Segment7, 35, FontStyle.Italic, GraphicsUnit.Point)
                BigLcdFont = New Font(Helper.Segment7, 40, FontStyle.Italic, GraphicsUnit.Point)
                VeryBigLcdFont = New Font(Helper.Segment7, 45, FontStyle.Italic, GraphicsUnit.Point)
            Else
                Fallback = False
                SmallLcdFont = New Font(Helper.Segment7, 23, FontStyle.Italic, GraphicsUnit.Point)
                LcdFont = New Font(Helper.Segment7, 35, FontStyle.Italic, GraphicsUnit.Point)
                MediumLcdFont = New Font(Helper.Segment7, 40, FontStyle.Italic, GraphicsUnit.Point)
                BigLcdFont = New Font(Helper.Segment7, 49, FontStyle.Italic, GraphicsUnit.Point)
                VeryBigLcdFont = New Font(Helper.Segment7, 58, FontStyle.Italic, GraphicsUnit.Point)
            End If
        End Sub

        Friend Sub New()
            ' FixedWidth, FixedHeight and equal Minimum/MaximumSize keep the control at its
            ' DPI-scaled size so the absolute drawing positions stay valid.
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.FixedHeight, True)
            SetStyle(ControlStyles.FixedWidth, True)
            SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            SetStyle(ControlStyles.UserPaint, True)
            ' Base size is 236 x 153 at 96 DPI and is scaled by DpiX on both axes. At 120 DPI this
            ' gives 295 x 191.
            Size = New Size(236 * Helper.DpiX / 96, 153 * Helper.DpiX / 96)
            MyBase.MinimumSize = Size
            MyBase.MaximumSize = Size

            ContextMenu = Context
            Context.MenuItems.AddRange(New MenuItem() {ContextCopyImage, ContextSaveImage})

            ' Captions are set after the items are added. SetText can be called again to refresh
            ' them.
            SetText()
        End Sub

        Friend Sub SetText()
            ContextCopyImage.Text = App.L("LCD.Context.CopyImage")
            ContextSaveImage.Text = App.L("LCD.Context.SaveImage")
        End Sub
#End Region

#Region "Public API"
        Private _Data As Device
        Friend Property Data() As Device
            Get
                Return _Data
            End Get
            Set(ByVal Value As Device)
                ' Nothing is accepted. Every assignment schedules a repaint.
                _Data = Value
                Invalidate()
            End Set
        End Property
#End Region

#Region "Behind the scenes/Helpers"

#Region "OnPaint"
        ''' <summary>
        ''' Renders the control.
        ''' </summary>
        ''' <param name="e">Information about the paint event.</param>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' Only the clip area is refilled, but the one-pixel border is redrawn on every paint.
            With e.Graphics
                .PageUnit = GraphicsUnit.Pixel
                .FillRectangle(BackBrush, e.ClipRectangle)
                .DrawRectangle(BorderPen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
                ' PageUnit is left as Point, so subclasses drawing after MyBase.OnPaint work in
                ' points, which match the LCD font sizes.
                .PageUnit = GraphicsUnit.Point
            End With
        End Sub
#End Region

#Region "DrawLCD"
        ''' <summary>
        ''' The value's magnitude as text, rounded to the decimals that fit five digits beside its
        ''' integer part: 1234.567 gives "1234.6", 3.5 gives "3.5".
        ''' </summary>
        Friend Shared Function FiveDigitMagnitude(ByVal Value As Double) As String
            Return Math.Round(Math.Abs(Value), Math.Max(0, 5 - Math.Truncate(Math.Abs(Value)).ToString(App.ICul).Length)).ToString(App.ICul)
        End Function

        ''' <summary>
        ''' Draws a LCD font text at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Text">The text to draw to the LCD.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the LCD content.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        ''' <remarks>Workaround</remarks>
        Friend Shared Sub DrawSmallLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            DrawLCD(SmallLcdFont, Text, Position, g)
        End Sub

        ''' <summary>
        ''' Draws a LCD font text at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Text">The text to draw to the LCD.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the LCD content.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        ''' <remarks>Workaround</remarks>
        Friend Shared Sub DrawLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            DrawLCD(LcdFont, Text, Position, g)
        End Sub

        ''' <summary>
        ''' Draws a LCD font text at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Text">The text to draw to the LCD.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the LCD content.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        ''' <remarks>Workaround</remarks>
        Friend Shared Sub DrawMediumLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            DrawLCD(MediumLcdFont, Text, Position, g)
        End Sub

        ''' <summary>
        ''' Draws a LCD font text at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Text">The text to draw to the LCD.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the LCD content.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        ''' <remarks>Workaround</remarks>
        Friend Shared Sub DrawBigLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            DrawLCD(BigLcdFont, Text, Position, g)
        End Sub

        ''' <summary>
        ''' Draws a LCD font text at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Text">The text to draw to the LCD.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the LCD content.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        ''' <remarks>Workaround</remarks>
        Friend Shared Sub DrawVeryBigLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            DrawLCD(VeryBigLcdFont, Text, Position, g)
        End Sub


        Friend Shared Sub DrawCustomSizeLCD(ByVal Text As String, ByVal LcdSize As Integer, ByVal Position As Point, ByVal g As Graphics)
            ' LcdSize is in points.
            DrawLCD(New Font(Helper.Segment7, LcdSize, FontStyle.Italic, GraphicsUnit.Point), Text, Position, g)
        End Sub

        Private Shared Sub DrawLCD(ByVal Font As Font, ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
            ' With the fallback font the text, dots included, is drawn as one string.
            If Fallback Then
                g.DrawString(Text, Font, ForeBrush, Position.X, Position.Y)
                Exit Sub
            End If

            Dim i As Integer
            'Replace different dots by a space char and draw the so created text.
            i = Text.IndexOf("."c)
            ' A dot at index 0 is dropped without being drawn. With no dot, i is -1 and the text
            ' is drawn unchanged.
            If i > 0 Then g.DrawString(New String(" "c, i - 1) + ".", Font, ForeBrush, Position.X, Position.Y)
            g.DrawString(Text.Replace(".", ""), Font, ForeBrush, Position.X, Position.Y)
        End Sub
#End Region

#Region "Draw Symbol"
        ''' <summary>
        ''' Draws a LCD symbol at the specified position on the specified graphic object.
        ''' </summary>
        ''' <param name="Symbol">The symbol to draw.</param>
        ''' <param name="Position">The position on the given graphic object where to draw the symbol.</param>
        ''' <param name="g">The <see cref="Graphics"></see>instance to draw on.</param>
        Friend Shared Sub DrawSymbol(ByVal Symbol As LcdSymbol, ByVal Position As Point, ByVal g As Graphics)
            ' Position is given in 96-DPI units and scaled per axis. At 144 DPI, (48, 24) becomes
            ' (72, 36).
            Dim Pos As New Point(Position.X / 96 * Helper.DpiX, Position.Y / 96 * Helper.DpiY)
            Select Case Symbol
                Case LcdSymbol.Battery : g.DrawIcon(symBatt, New Rectangle(Pos, SymbolSize))
                Case LcdSymbol.Continuity : g.DrawIcon(symCont, New Rectangle(Pos, SymbolSize))
                Case LcdSymbol.Diode : g.DrawIcon(symDiode, New Rectangle(Pos, SymbolSize))
                Case LcdSymbol.BLE : g.DrawIcon(symBLE, New Rectangle(Pos, SymbolSize))
                Case LcdSymbol.BLE_Alt : g.DrawIcon(symBLE_Alt, New Rectangle(Pos, SymbolSize))
                Case LcdSymbol.TinyClock : g.DrawIcon(symTinyClock, New Rectangle(Pos, SymbolSize))
                Case Else
                    ' Every LcdSymbol value without an icon here ends up in this branch.
                    Throw New InvalidOperationException("Unknown LCD symbol!")
            End Select
        End Sub
#End Region

#Region "Draw Bargraph"
        ''' <summary>
        ''' Draws a bargraph with the given value, maximum and position
        ''' </summary>
        ''' <param name="Value"></param>
        ''' <param name="Maximum"></param>
        ''' <param name="MaxIsOL"></param>
        ''' <param name="Position"></param>
        ''' <param name="g">The Graphics on which to draw the bargraph</param>
        Friend Shared Sub DrawBargraph(ByVal Value As Integer, ByVal Maximum As Integer, ByVal MaxIsOL As Boolean, ByVal Position As Point, ByVal g As Graphics)
            ' Math.Abs throws OverflowException for Integer.MinValue. The sign is shown only by
            ' the minus bar.
            Dim Cur As Integer = Math.Abs(Value)
            Dim Start, DotDist As Single
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If Value < 0 Then g.FillRectangle(ForeBrush, Position.X, Position.Y + 6, 5, 2)
            ' Case ranges overlap and the first match wins: 25 gives 4, 50 gives 3, 70 gives 2.25.
            ' Above 70 or below 0 gives 1.5.
            Select Case Maximum
                Case 0 To 25 : DotDist = 4
                Case 25 To 50 : DotDist = 3
                Case 50 To 70 : DotDist = 2.25
                Case Else : DotDist = 1.5
            End Select
            ' Draws Maximum + 1 ticks, from 0 to Maximum inclusive. A negative Maximum draws no
            ' ticks. With Maximum 40 the spacing is 3, so the last tick is at X + 128.
            For n = 0 To Maximum
                Start = (Position.X + 8) + (n * DotDist)
                ' Every tenth tick is long and has a dot below it. The others are short and have a
                ' small square. A tick is inked only while Cur reaches it.
                If n Mod 10 = 0 Then
                    If Cur >= n Then _
                        g.DrawLine(ForePen, Start, Position.Y, Start, Position.Y + 10)
                    g.FillEllipse(ForeBrush, Start - 1.125F, Position.Y + 13.5F, 2.25F, 2.25F)
                Else
                    If Cur >= n Then _
                        g.DrawLine(ForePen, Start, Position.Y + 3, Start, Position.Y + 10)
                    g.FillRectangle(ForeBrush, Start, Position.Y + 14.2F, 0.5F, 0.5F)
                End If
            Next
            ' The overload block sits 2 units past the last tick. It shows when Cur exceeds
            ' Maximum, or equals it with MaxIsOL set.
            If Cur > Maximum OrElse (Cur = Maximum AndAlso MaxIsOL) Then
                Dim olStart As Single = (Position.X + 10) + (Maximum * DotDist)
                g.FillRectangle(ForeBrush, olStart, Position.Y + 3, 3, 7.4F)
            End If
            ' Smoothing is reset to None, not to its earlier value.
            g.SmoothingMode = Drawing2D.SmoothingMode.None
        End Sub
#End Region

#Region "GrayOut"
        ''' <summary>
        ''' Gray out the LCD
        ''' </summary>
        Protected Sub GrayOut(ByVal g As Graphics)
            With g
                ' Pixel units let the overlay cover exactly the inside of the one-pixel border.
                ' PageUnit returns to Point, as in OnPaint.
                .PageUnit = GraphicsUnit.Pixel
                .FillRectangle(GrayBrush, 1, 1, Width - 2, Height - 2)
                .PageUnit = GraphicsUnit.Point
            End With
        End Sub
#End Region

#Region "Context Menu Implementation"
        Private Function CreateImage() As Bitmap
            ' 24 bpp has no alpha channel, which lets the same bitmap be saved as JPEG.
            Dim Bmp As New Bitmap(Width, Height, PixelFormat.Format24bppRgb)
            ' Refresh paints synchronously, so the snapshot shows the current Data rather than a
            ' stale frame.
            Refresh()
            DrawToBitmap(Bmp, New Rectangle(0, 0, Width, Height))
            Return Bmp
        End Function

        Private WithEvents Context As New ContextMenu
        Private WithEvents ContextCopyImage As New MenuItem
        Private WithEvents ContextSaveImage As New MenuItem

        Private Sub ContextCopyImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextCopyImage.Click
            Clipboard.SetImage(CreateImage())
        End Sub

        Private Sub ContextSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextSaveImage.Click
            Using s As New SaveFileDialog
                s.Filter = App.L("LCD.Context.SaveImageFilter")
                If s.ShowDialog <> DialogResult.OK Then Exit Sub
                ' FilterIndex is 1-based. The localized filter string must list PNG, BMP and JPEG
                ' in that order, or the wrong format is written.
                Select Case s.FilterIndex
                    Case 1 : CreateImage.Save(s.FileName, ImageFormat.Png)
                    Case 2 : CreateImage.Save(s.FileName, ImageFormat.Bmp)
                    Case 3 : CreateImage.Save(s.FileName, ImageFormat.Jpeg)
                    Case Else : Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
                End Select
            End Using
        End Sub
#End Region

#End Region
    End Class
End Namespace
