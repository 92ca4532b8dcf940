' Two fixed-size controls that paint prepared bitmaps instead of drawing their content on every
' paint. Logo renders its text with a drop shadow once in the constructor and hands the bitmap to
' BackgroundImage. WaitAnimation keeps one shared cache of ten vertically stacked frames,
' flattened onto a background color. A 50 ms timer advances a frame index and invalidates, so that
' OnPaint copies the current frame's slice.
Imports System.Drawing.Drawing2D

Namespace UI

    Friend NotInheritable Class Logo
        Inherits Control

        Private Shared ReadOnly LogoFont As New Font(Helper.HelveticaBlack, 29, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline, GraphicsUnit.Point)
        Private Shared ReadOnly LogoRFont As New Font(Helper.HelveticaBlack, 10, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
        Private Shared ReadOnly SubFont As New Font(Helper.HelveticaBlack, 12, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
        Private Shared ReadOnly LogoBrush As New SolidBrush(Color.FromArgb(-15186025))
        Private Shared ReadOnly LogoShadow As New SolidBrush(Color.FromArgb(85, 0, 0, 0))

        Friend Sub New()
            BackColor = SystemColors.Control
            ' The base size of 236 by 59 is scaled by Helper.MulX and MulY, and setting
            ' MinimumSize and MaximumSize to the result stops layout from resizing the control.
            Size = New Size(CInt(236 * Helper.MulX), CInt(59 * Helper.MulY))
            MinimumSize = Size
            MaximumSize = Size

            ' A 24-bit bitmap has no alpha, so the Clear below bakes in BackColor, and a later
            ' BackColor change does not redraw it.
            Dim bmp As New Bitmap(Size.Width, Size.Height, Imaging.PixelFormat.Format24bppRgb)

            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(BackColor)

                ' Text coordinates below are in points, not pixels.
                g.PageUnit = GraphicsUnit.Point

                g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

                g.TextContrast = 12

                ' Each shadow string is drawn first, one point right and one point down from its
                ' colored copy, so the colored text covers it and the shadow shows only along the
                ' lower-right edges.
                g.DrawString("TelviZa", LogoFont, LogoShadow, 1, -4)
                g.DrawString("®", LogoRFont, LogoShadow, 163, -2)
                g.DrawString("DMM Tool".ToUpperInvariant, SubFont, LogoShadow, 90, 31)
                g.DrawString("TelviZa", LogoFont, LogoBrush, 0, -5)
                g.DrawString("®", LogoRFont, LogoBrush, 162, -3)
                g.DrawString("DMM Tool".ToUpperInvariant, SubFont, LogoBrush, 89, 30)
            End Using

            BackgroundImage = bmp
        End Sub

    End Class

    Friend NotInheritable Class WaitAnimation
        Inherits Control

        ''' <summary>
        ''' The source image is stretched over the whole cache, so its frames must be stacked
        ''' vertically, ten of equal height, to line up with the AniSize slices read in OnPaint.
        ''' </summary>
        Private Shared Animation As Bitmap = Helper.GetImage("wheelwork_ani_128.png")
        Private Shared ReadOnly AniSize As Integer = CInt(64 * Helper.MulX)
        ''' <summary>
        ''' Shared by every instance, so a BackColor change on one control replaces the frames that
        ''' all instances paint.
        ''' </summary>
        Private Shared AniCache As Bitmap

        Private WithEvents RefreshTimer As New Timer
        Private AniStep As Integer

        Friend Sub New()
            Size = New Size(AniSize, AniSize)
            ' Opaque plus the empty OnPaintBackground skips erasing, and OnPaint still covers the
            ' whole control because Size equals one frame.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or ControlStyles.UserPaint, True)
            RefreshTimer.Interval = 50
            RefreshTimer.Enabled = True
            ResetAnimation(SystemColors.Control)
        End Sub

        ''' <summary>
        ''' Base disposal runs first; the Nothing check lets a repeated call skip the timer cleanup.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            If RefreshTimer IsNot Nothing Then
                If RefreshTimer.Enabled = True Then RefreshTimer.Enabled = False
                RefreshTimer.Dispose()
                RefreshTimer = Nothing
            End If
        End Sub

        Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
            ' The frame index cycles from 0 to 9: after 9 it becomes 10 and is reset to 0, so one
            ' full loop is ten ticks, about 500 ms.
            AniStep += 1
            If AniStep > 9 Then AniStep = 0
            Invalidate()
        End Sub

        Protected Overrides Sub OnBackColorChanged(e As EventArgs)
            MyBase.OnBackColorChanged(e)
            ResetAnimation(BackColor)
        End Sub

        Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)

        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' SourceCopy writes the frame pixels unchanged, without blending over what is already
            ' there.
            e.Graphics.CompositingMode = CompositingMode.SourceCopy
            e.Graphics.DrawImage(AniCache, New Rectangle(0, 0, AniSize, AniSize), New Rectangle(0, AniSize * AniStep, AniSize, AniSize), GraphicsUnit.Pixel)
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' The timer runs only while the control is visible, so a hidden control does not keep
            ' invalidating.
            RefreshTimer.Enabled = Visible
        End Sub

        Private Shared Sub ResetAnimation(BackColor As Color)
            If AniCache IsNot Nothing Then AniCache.Dispose()
            ' Clear runs under SourceCopy to lay down a solid background, then SourceOver lets the
            ' animation's transparent pixels blend onto it before the 24-bit cache discards alpha.
            AniCache = New Bitmap(AniSize, AniSize * 10, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(AniCache)
                g.CompositingMode = CompositingMode.SourceCopy
                g.Clear(BackColor)
                g.CompositingMode = CompositingMode.SourceOver
                g.InterpolationMode = InterpolationMode.HighQualityBilinear
                g.DrawImage(Animation, New Rectangle(0, 0, AniCache.Width, AniCache.Height), New Rectangle(0, 0, Animation.Width, Animation.Height), GraphicsUnit.Pixel)
            End Using
        End Sub

    End Class

End Namespace
