' Draws a busy overlay over its container: a dimmed snapshot of the container's client area, with
' a rounded box in the middle holding a WaitAnimation and the current connection-stage text. Two
' cached bitmaps do the drawing: BackImage, built by RecreateBackground from Parent.DrawToBitmap
' through a color matrix, and ForeImage, the rounded box built by RecreateForeground. Show
' rebuilds both when its device check passes, and Redraw paints them on each Paint and rebuilds
' any that is missing. Hide and Dispose release them. Stage changes arrive through MainForm's
' BleDeviceConnectingStageChanged event, are moved to the UI thread, replace Text and force a
' repaint.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.AnchorStyles
Imports System.Windows.Forms.DockStyle
Imports System.Drawing
Imports System.Windows.Forms
Imports TelviZa.Devices

Namespace UI

    Friend NotInheritable Class WaitControl
        Inherits Control

        ''' <summary>
        ''' The box size is given in unscaled units, and every use multiplies it by Helper.MulX or
        ''' Helper.MulY; Radius is used unscaled.
        ''' </summary>
        Private Const InnerWidth = 350
        Private Const InnerHeight = 70
        Private Const Radius = 20

        Private BackImage As Bitmap
        Private ForeImage As Bitmap
        ''' <summary>
        ''' These are shared by all instances and are not disposed here; their colors are taken from
        ''' SystemColors once, when the class is first used.
        ''' </summary>
        Private Shared ReadOnly InnerBrush As New SolidBrush(SystemColors.Window)
        Private Shared ReadOnly InnerPen As New Pen(SystemColors.ControlDarkDark, 3.0F)
        Private Shared ReadOnly TextBrush As New SolidBrush(SystemColors.WindowText)

        ''' <summary>
        ''' The stage texts are read once, when the control is created, and are picked by
        ''' HandleBleDeviceConnectionStageChanged.
        ''' </summary>
        Private StageInitializingString As String = App.L("Devices.BleWaitControl.Initializing")
        Private StageSearchingForDevicesString As String = App.L("Devices.BleWaitControl.SearchingForDevices")
        Private StageSearchingForMoreDevicesString As String = App.L("Devices.BleWaitControl.SearchingForMoreDevices")
        Private StageFoundDeviceString As String = App.L("Devices.BleWaitControl.FoundDevice")
        Private StageConnectingToDeviceString As String = App.L("Devices.BleWaitControl.ConnectingToDevice")
        Private StageBleChooserDialogOpenString As String = App.L("Devices.BleWaitControl.BleChooserDialogOpen")

        ''' <summary>
        ''' Values run from 0 in declaration order. Each value has a text field and a case in the
        ''' stage handler, so a new stage needs both or the handler throws.
        ''' </summary>
        Public Enum Stage As Integer
            Initializing = 0
            SearchingForDevices
            SearchingForMoreDevices
            FoundDevice
            ConnectingToDevice
            BleChooserDialogOpen
        End Enum

        Private Ani As New WaitAnimation

        ''' <summary>
        ''' This is used only to subscribe to the stage event; layout and drawing use the inherited
        ''' Parent property, the control's container, instead.
        ''' </summary>
        Private _Parent As MainForm

        Friend Sub New(ByVal Parent As MainForm)
            MyBase.New()

            _Parent = Parent
            AddHandler _Parent.BleDeviceConnectingStageChanged, AddressOf HandleBleDeviceConnectionStageChanged
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)

            ' The control starts hidden and filling its container, with the animation hidden until
            ' RecreateBackground has placed it.
            Visible = False
            Text = StageInitializingString
            Me.Dock = Fill
            Ani.Visible = False
            Ani.BackColor = Color.White
            Me.Controls.Add(Ani)
        End Sub

        Friend Shadows Sub Show()
            Dim t = App.SelectedDevice.GetType()
            ' The overlay is shown for these four device types, or for any device once the control
            ' has a container; otherwise the call does nothing.
            If t = GetType(TelviZa_3440_BT4) OrElse t = GetType(TelviZa_1670) OrElse t = GetType(TelviZa_3442) OrElse t = GetType(TelviZa_3445) OrElse Me.Parent IsNot Nothing Then
                RecreateBackground()
                RecreateForeground()

                Visible = True
                BringToFront()
                ' Pending window messages are processed so the overlay appears at once, before the
                ' caller continues.
                Application.DoEvents()

                Invalidate()
            End If
        End Sub

        Friend Shadows Sub Hide()
            ' The bitmaps are freed on hide, so the next Show captures a fresh snapshot of the
            ' container.
            If (Parent Is Nothing) OrElse (Not Visible) Then Return
            Visible = False
            If BackImage IsNot Nothing Then
                BackImage.Dispose()
                BackImage = Nothing
            End If
            If ForeImage IsNot Nothing Then
                ForeImage.Dispose()
                ForeImage = Nothing
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)

            If BackImage IsNot Nothing Then
                BackImage.Dispose()
                BackImage = Nothing
            End If
            If ForeImage IsNot Nothing Then
                ForeImage.Dispose()
                ForeImage = Nothing
            End If
        End Sub

        Private Sub Me_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
            Redraw(e.Graphics)
        End Sub

        ''' <summary>
        ''' A new container means the old snapshot no longer matches.
        ''' </summary>
        Private Sub Me_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ParentChanged
            RecreateBackground()
            Invalidate()
        End Sub

        Private Sub Me_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
            If Visible AndAlso (Parent IsNot Nothing) Then
                ' The overlay is hidden while recapturing, because Parent.DrawToBitmap would
                ' otherwise draw this visible child into its own background.
                Visible = False
                NativeMethods.BeginUpdate(Parent)
                RecreateBackground()
                Invalidate()
                NativeMethods.EndUpdate(Parent)
                Visible = True
            End If
        End Sub

        Private Delegate Sub HandleBleDeviceConnectionStageChangedDelegate(sender As Object, args As WaitControlEventArgs)

        ''' <summary>
        ''' The event may be raised off the UI thread; Invoke re-runs this method synchronously on
        ''' the control's thread before any control property is touched.
        ''' </summary>
        Private Sub HandleBleDeviceConnectionStageChanged(sender As Object, args As WaitControlEventArgs)
            If InvokeRequired Then
                Invoke(New HandleBleDeviceConnectionStageChangedDelegate(AddressOf HandleBleDeviceConnectionStageChanged), sender, args)
            Else
                Select Case args.Stage
                    Case Stage.Initializing
                        Text = StageInitializingString
                    Case Stage.SearchingForDevices
                        Text = StageSearchingForDevicesString
                    Case Stage.SearchingForMoreDevices
                        Text = StageSearchingForMoreDevicesString
                    Case Stage.FoundDevice
                        Text = StageFoundDeviceString
                    Case Stage.ConnectingToDevice
                        Text = StageConnectingToDeviceString
                    Case Stage.BleChooserDialogOpen
                        Text = StageBleChooserDialogOpenString
                    Case Else
                        Throw New Exception("This stage of connecting to a BLE device is not existent.")
                End Select

                ' Refresh paints immediately rather than waiting for the message queue.
                Refresh()
            End If
        End Sub

        Private Sub Redraw(ByVal g As Graphics)
            ' With no container or an empty size nothing can be captured, so painting is skipped
            ' and the bitmaps are built on a later paint.
            If (Parent Is Nothing) OrElse (Width <= 0) OrElse (Height <= 0) Then Return
            If BackImage Is Nothing Then RecreateBackground()
            If ForeImage Is Nothing Then RecreateForeground()

            ' The background is opaque and covers the whole client area, so it is copied straight
            ' onto the surface without blending.
            g.CompositingMode = CompositingMode.SourceCopy
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.SmoothingMode = SmoothingMode.None

            If BackImage IsNot Nothing Then g.DrawImageUnscaled(BackImage, New Point(0, 0))

            ' Blending is switched on so the transparent corners of ForeImage let the dimmed
            ' background show through.
            g.CompositingMode = CompositingMode.SourceOver
            g.CompositingQuality = CompositingQuality.HighQuality

            ' This centres the box: with an 800x600 control and both factors at 1, the box is
            ' 350x70 at (225, 265).
            Dim ForeImageBounds = New Rectangle(Width \ 2 - CInt(InnerWidth * Helper.MulX) \ 2,
                                                              Height \ 2 - CInt(InnerHeight * Helper.MulY) \ 2,
                                                              CInt(InnerWidth * Helper.MulX),
                                                              CInt(InnerHeight * Helper.MulY))

            If ForeImage IsNot Nothing Then g.DrawImageUnscaled(ForeImage, ForeImageBounds.Location)

            ' The text fills the part of the box to the right of the animation and is centred both
            ' ways within it.
            Dim TextBounds As New Rectangle(Ani.Right, Height \ 2 - CInt(InnerHeight * Helper.MulY) \ 2, CInt(InnerWidth * Helper.MulX) - Ani.Width, CInt(InnerHeight * Helper.MulY))

            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            Dim sf As New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            g.DrawString(Text, DefaultFont, TextBrush, TextBounds, sf)
        End Sub

        Private Sub RecreateBackground()
            If BackImage IsNot Nothing Then
                BackImage.Dispose()
                BackImage = Nothing
            End If
            ' This returns with BackImage left as Nothing, so Redraw tries again later.
            If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return
            BackImage = New Bitmap(ClientSize.Width, ClientSize.Height, Imaging.PixelFormat.Format24bppRgb)

            Using g = Graphics.FromImage(BackImage)
                g.Clear(BackColor)

                ' DX is the border width on each side, and DY is the non-client height above the
                ' client area, taking the side and bottom borders as equal. A 816x639 container
                ' with an 800x600 client gives DX 8 and DY 31, so the copied region starts at the
                ' client area's top-left corner.
                Dim DX = (Parent.Width - Parent.ClientSize.Width) \ 2
                Dim DY = Parent.Height - Parent.ClientRectangle.Height - DX

                Dim ia As New Imaging.ImageAttributes
                ' Each output channel is a quarter of its own input plus an eighth of each other
                ' channel, which darkens and greys the snapshot. White becomes 0.5 in each
                ' channel, pure red becomes (0.25, 0.125, 0.125), and alpha is unchanged.
                Dim cm As New Imaging.ColorMatrix(New Single()() { _
                  New Single() {0.25F, 0.125F, 0.125F, 0, 0}, _
                  New Single() {0.125F, 0.25F, 0.125F, 0, 0}, _
                  New Single() {0.125F, 0.125F, 0.25F, 0, 0}, _
                  New Single() {0, 0, 0, 1, 0}, _
                  New Single() {0, 0, 0, 0, 1}})
                ia.SetColorMatrix(cm)

                Using bmp As New Bitmap(Parent.Width, Parent.Height, Imaging.PixelFormat.Format24bppRgb)
                    Parent.DrawToBitmap(bmp, New Rectangle(0, 0, Parent.Width, Parent.Height))

                    g.DrawImage(bmp,
                        New Rectangle(0, 0, BackImage.Width, BackImage.Height),
                        DX,
                        DY,
                        BackImage.Width,
                        BackImage.Height,
                        GraphicsUnit.Pixel,
                        ia)
                End Using
            End Using
            ' This places the animation 6 scaled units right of the box's left edge and slightly
            ' below its top, using the same box origin as Redraw.
            Dim PX As Integer = Width \ 2 - CInt(InnerWidth * Helper.MulX) \ 2 + CInt(6 * Helper.MulX)
            Dim PY As Integer = Height \ 2 - CInt(InnerHeight * Helper.MulY) \ 2 + CInt(3 * Helper.MulX)
            Ani.Location = New Point(PX, PY)
            Ani.Visible = True
        End Sub

        Private Sub RecreateForeground()
            If ForeImage IsNot Nothing Then
                ForeImage.Dispose()
                ForeImage = Nothing
            End If
            If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return

            Dim ForeImageBounds = New Rectangle( _
                Width \ 2 - CInt(InnerWidth * Helper.MulX) \ 2, _
                Height \ 2 - CInt(InnerHeight * Helper.MulY) \ 2, _
                CInt(InnerWidth * Helper.MulX), _
                CInt(InnerHeight * Helper.MulY))

            Using path = New GraphicsPath
                ' The arc bounds are Radius wide, so each corner is a quarter circle of diameter
                ' 20; the -1 keeps the right and bottom arcs inside the bitmap.
                path.AddArc(0, 0, Radius, Radius, 180, 90)
                path.AddArc(ForeImageBounds.Width - Radius - 1, 0, Radius, Radius, 270, 90)
                path.AddArc(ForeImageBounds.Width - Radius - 1, ForeImageBounds.Height - Radius - 1, Radius, Radius, 0, 90)
                path.AddArc(0, ForeImageBounds.Height - Radius - 1, Radius, Radius, 90, 90)
                path.CloseFigure()

                ' A premultiplied ARGB bitmap starts fully transparent, so pixels outside the path
                ' stay clear when it is drawn over the background.
                ForeImage = New Bitmap(ForeImageBounds.Width, ForeImageBounds.Height, Imaging.PixelFormat.Format32bppPArgb)
                Using g = Graphics.FromImage(ForeImage)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.SmoothingMode = SmoothingMode.HighQuality

                    ' The box is filled first, and then the 3-pixel outline is drawn on top.
                    g.FillPath(InnerBrush, path)
                    g.DrawPath(InnerPen, path)
                End Using
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Carries the stage from the event raiser to HandleBleDeviceConnectionStageChanged.
    ''' </summary>
    Friend Class WaitControlEventArgs
        Inherits EventArgs

        Public Stage As WaitControl.Stage

        Public Sub New(ByVal Stage As WaitControl.Stage)
            MyBase.New()
            Me.Stage = Stage
        End Sub
    End Class

End Namespace
