Imports TelviZa.Connection

Namespace UI
''' <summary>
''' A dialog with a custom header, help text, custom content and two buttons (OK, Cancel).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend MustInherit Class DialogBase
    Inherits Form

    Protected Const DefaultLabelWidth As Integer = 140
    Protected Const DefaultControlWidth As Integer = 210

    Private LastValue As Double

    ''' <summary>
    ''' Standard dialog constructor.
    ''' </summary>
    Friend Sub New()
        Font = Helper.DefaultFont
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' MyBase.Text sets the window caption, because the overridden Text property below reads
        ' and writes the header label instead.
        MyBase.Text = "TelviZa DMM Tool"
        AcceptButton = btnOk
        CancelButton = btnCancel

        ' MyBase.Controls puts these on the form itself, since the shadowed Controls property
        ' returns the content panel's collection.
        MyBase.Controls.AddRange({
            pbImage, lblHeader, lblHelp, pnlContent, lblCustom, btnOk, btnCancel
        })

        pbImage.Size = New Size(CInt(64 * Helper.MulX), CInt(64 * Helper.MulY))
        pbImage.SizeMode = PictureBoxSizeMode.Zoom

        lblHeader.Font = Helper.BoldFont
        lblHeader.AutoSize = True
        lblHeader.Text = "No text set :("
        lblHeader.Location = New Point(Helper.OPadX, Helper.OPadY)

        lblHelp.Font = Helper.DefaultFont
        lblHelp.AutoSize = True
        lblHelp.Text = "No help set :("
        lblHelp.Location = New Point(Helper.OPadX, lblHeader.Bottom + Helper.IPadY)

        pnlContent.BackColor = Color.White

        btnOk.Text = App.L("TriggerDialogs.Ok")
        btnOk.UseVisualStyleBackColor = True

        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Text = App.L("TriggerDialogs.Cancel")
        btnCancel.UseVisualStyleBackColor = True

        ' The handler is only attached if a connection exists at this point, and FormClosed
        ' detaches it. Without that, the connection would keep calling into closed dialogs.
        If Not App.Connection Is Nothing Then
            AddHandler App.Connection.DataReceived, AddressOf Connection_DataReceived
        End If
    End Sub

    'Primary OK button was clicked.
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' OnOk runs only when OnValidate returns True, so derived classes can keep the dialog open
        ' on bad input.
        If OnValidate() Then
            OnOk()

            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    'Custom link in the bottom left corner was clicked.
    Private Sub lblCustom_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblCustom.LinkClicked
        LinkClicked(e)
    End Sub

    'Arranges the controls.
    Protected Sub ApplyLayout()
        'Set the size and position of any controls
        pbImage.Visible = (Not pbImage.Image Is Nothing)

        ' With an image, the header and help labels move right of it. Without one, they stay at
        ' the padding positions set in the constructor.
        If Not pbImage.Image Is Nothing Then
            pbImage.Location = New Point(Helper.OPadX, Helper.OPadY)
            lblHeader.Location = New Point(pbImage.Right + Helper.IPadX, Helper.OPadY)
            lblHelp.Location = New Point(pbImage.Right + Helper.IPadX, lblHeader.Bottom + Helper.IPadY)
        End If

        'Determine the location of the deepest/rightest most control
        Dim iRight, iBottom As Integer

        ' The panel is sized from its furthest right and bottom children. An empty panel gives 0
        ' and 0, so it is only padding.
        For Each c As Control In pnlContent.Controls
            If c.Right > iRight Then iRight = c.Right
            If c.Bottom > iBottom Then iBottom = c.Bottom
        Next

        'Set pnlContent to the correct bounds.
        pnlContent.Bounds = New Rectangle(0, Math.Max(lblHelp.Bottom, If(pbImage.Image Is Nothing, 0, pbImage.Bottom)) + Helper.OPadY, iRight + Helper.OPadX, iBottom + Helper.OPadY)

        'Adjust the dialog's width to be no less than the width of the header and
        '	content panel
        ClientSize = New Size(Math.Max(lblHeader.Right + Helper.OPadX, Math.Max(lblHelp.Right + Helper.OPadX, pnlContent.Width)), ClientSize.Height)
        ' The panel is widened after the form width is settled, so it always spans the whole
        ' client area.
        pnlContent.Width = ClientSize.Width

        '	layout the buttons.
        btnCancel.Visible = (Not OkOnly)

        If OkOnly Then
            ' In OkOnly mode the OK button spans the full width and the custom link is not
            ' positioned.
            btnOk.Bounds = New Rectangle(Helper.OPadX, pnlContent.Bottom + Helper.OPadY, ClientSize.Width - (Helper.OPadX * 2), Helper.OPadY * 2)
        Else
            lblCustom.Location = New Point(Helper.OPadX, pnlContent.Bottom + Helper.OPadY + CInt(5 * Helper.MulY))
            lblCustom.AutoSize = True
            ' Cancel sits at the right edge with OK to its left, both 100 scaled units wide. For
            ' example, MulX 1.25 gives 125 pixels each.
            btnCancel.Bounds = New Rectangle(ClientSize.Width - Helper.OPadX - CInt(100 * Helper.MulX), pnlContent.Bottom + Helper.OPadY, CInt(100 * Helper.MulX), CInt(24 * Helper.MulY))
            btnOk.Bounds = New Rectangle(btnCancel.Left - Helper.OPadX - CInt(100 * Helper.MulX), btnCancel.Top, btnCancel.Width, btnCancel.Height)
        End If

        'Adjust the dialog's height to accommodate the buttons.
        If OkOnly Then
            ClientSize = New Size(ClientSize.Width, btnOk.Bottom + Helper.OPadY)
        Else
            ClientSize = New Size(ClientSize.Width, btnCancel.Bottom + Helper.OPadY)
        End If

        'Create a background image for the content panel (a simple border at the
        '	top and bottom will do).
        Dim bi As New Bitmap(pnlContent.Width, pnlContent.Height, Imaging.PixelFormat.Format24bppRgb)

        ' The border bitmap is rebuilt on every layout because it depends on the panel's final
        ' size. The lines run at y=0 and y=Height-1.
        Using g As Graphics = Graphics.FromImage(bi)
            g.Clear(pnlContent.BackColor)

            g.DrawLine(Pens.Gray, 0, 0, pnlContent.Width, 0)
            g.DrawLine(Pens.Gray, 0, pnlContent.Height - 1, pnlContent.Width, pnlContent.Height - 1)
        End Using

        ' The previous background bitmap is disposed so repeated ApplyLayout calls do not pile up
        ' GDI bitmaps.
        If Not pnlContent.BackgroundImage Is Nothing Then pnlContent.BackgroundImage.Dispose()
        pnlContent.BackgroundImage = bi
    End Sub

    'Dialog has closed, unsubscribe from events.
    Private Sub DialogBase_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not App.Connection Is Nothing Then
            RemoveHandler App.Connection.DataReceived, AddressOf Connection_DataReceived
        End If
    End Sub

    'Handle incoming data events.
    Private Sub Connection_DataReceived(sender As Object, e As DataReceivedEventArgs)
        'Forward new values to the derived class
        Dim t As String = e.Data.Primary.UnitValue & " " & e.Data.Primary.Unit

        ' LastValue starts at 0, so the first reading is compared with zero. For example, -1.5
        ' gives "(v)" and 2 gives "(^)".
        If e.Data.Primary.UnitValue < LastValue Then
            t += " (v)"
        ElseIf e.Data.Primary.UnitValue > LastValue Then
            t += " (^)"
        Else 'Equal to
            t += " (=)"
        End If

        OnNewValue(t)

        ' This is updated only after OnNewValue, so the arrow always reflects the change from the
        ' previous reading.
        LastValue = e.Data.Primary.UnitValue
    End Sub

    'New values has arrived from the meter, optionally display them differently.
    Protected Overridable Sub OnNewValue(ValueText As String)

    End Sub

    'Sets whether the dialog will allow OK, and if the OK button will ONLY close the dialog.
    Protected OkOnly As Boolean

    'Optionally validate user input, or measurements here.
    Protected Overridable Function OnValidate() As Boolean
        Return True
    End Function

    'OK button clicked, apply if measurements were ok.
    Protected Overridable Sub OnOk()

    End Sub

    'Custom link in the bottom left corner was clicked
    Protected Overridable Sub LinkClicked(e As LinkLabelLinkClickedEventArgs)
        ' Links must carry LinkData; a link without it fails on ToString. Derived classes that
        ' handle links differently override this method.
        Diagnostics.Process.Start(e.Link.LinkData.ToString())
    End Sub

    Protected Property Help As String
        Get
            Return lblHelp.Text
        End Get
        Set(ByVal value As String)
            lblHelp.Text = value
        End Set
    End Property

    Protected Property Image As Image
        Get
            Return pbImage.Image
        End Get
        Set(ByVal value As Image)
            pbImage.Image = value
        End Set
    End Property

    Protected ReadOnly Property CustomLabel As LinkLabel
        Get
            Return lblCustom
        End Get
    End Property

    Protected Property OkText As String
        Get
            Return btnOk.Text
        End Get
        Set(ByVal value As String)
            btnOk.Text = value
        End Set
    End Property

    Protected Property OkEnabled As Boolean
        Get
            Return btnOk.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnOk.Enabled = value
        End Set
    End Property

    Protected Property CancelText As String
        Get
            Return btnCancel.Text
        End Get
        Set(ByVal value As String)
            btnCancel.Text = value
        End Set
    End Property

    Protected Property CancelEnabled As Boolean
        Get
            Return btnCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnCancel.Enabled = value
        End Set
    End Property

    'Called to initialize the dialog with content
    Protected Shadows ReadOnly Property Controls As Control.ControlCollection
        Get
            ' Shadowing means derived constructors calling Controls.Add place content in the
            ' panel, which ApplyLayout then measures.
            Return pnlContent.Controls
        End Get
    End Property

    Public Overrides Property Text As String
        Get
            ' The base Form constructor can read Text before field initializers have created
            ' lblHeader, hence the Nothing check.
            Return If(lblHeader Is Nothing, "", lblHeader.Text)
        End Get
        Set(value As String)
            lblHeader.Text = value
        End Set
    End Property

    Protected Overridable Sub DialogBase_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' OK gets focus on show, matching its role as the AcceptButton.
        btnOk.Select()
    End Sub
End Class
End Namespace
