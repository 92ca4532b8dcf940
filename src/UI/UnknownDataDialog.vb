' Warns the user that data from a device could not be recognized and shows the error message,
' device name and received data in a read-only box. ShowAsync queues the work so the caller
' returns at once; the worker builds the dialog and shows it modally on a thread-pool thread.
' OkOnly is set before ApplyLayout so that the layout hides Cancel and widens OK.
Imports TelviZa.Connection

Namespace UI
''' <summary>
''' The UnknownDataDialog class opens a DialogBase-based dialog that simply
''' displays a message and closes.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class UnknownDataDialog
    Inherits DialogBase

    'Shows an unknown data dialog asynchronously from the UI thread.
    Friend Shared Sub ShowAsync(ex As Exception, DeviceName As String, Data As String)
        ' QueueUserWorkItem passes one state object, so the three arguments travel in an array
        ' whose order must match the indices read in the worker.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf ShowAsyncWorker, New Object() {ex, DeviceName, Data})
    End Sub

    'Shows an unknown data dialog synchronously on a worker thread.
    Private Shared Sub ShowAsyncWorker(ByVal State As Object)
        Dim s As Object() = State
        Dim ex As Exception = s(0)
        Dim DeviceName As String = s(1)
        Dim Data As String = s(2)

        Using u As New UnknownDataDialog
            ' Reads ex.InnerException, so the exception passed in must carry an inner exception.
            ' Underscores in the device name are shown as spaces.
            u.Data = ex.InnerException.Message & vbCrLf & "Device: " & DeviceName.Replace("_"c, " "c) & vbCrLf & vbCrLf & Data
            u.ShowDialog()
        End Using
    End Sub

    Friend Sub New()
        Image = Helper.GetImage("Warning_128.png")
        Text = App.L("MainForm.Warning.UnknownDataTitle")
        Help = App.L("MainForm.Warning.UnknownDataMessage")
        OkOnly = True

        Controls.AddRange({lblDetails, txtDetails})

        lblDetails.AutoSize = True
        lblDetails.Text = App.L("MainForm.Warning.UnknownDataDetails")
        lblDetails.Location = New Point(Helper.OPadX, Helper.OPadX + 2)

        txtDetails.ReadOnly = True
        txtDetails.Multiline = True
        ' The scaled width sizes the content so that ApplyLayout computes the dialog width from
        ' it.
        txtDetails.Bounds = New Rectangle(Helper.OPadX, lblDetails.Bottom + Helper.IPadY, CInt(210 * Helper.MulX), CInt(200 * Helper.MulY))
        txtDetails.Font = Helper.SmallFixedFont

        ApplyLayout()

        ' After layout the box is stretched to the final client width minus padding on both sides.
        txtDetails.Bounds = New Rectangle(Helper.OPadX, lblDetails.Bottom + Helper.IPadY, ClientSize.Width - (2 * Helper.OPadX), CInt(200 * Helper.MulY))
    End Sub

    Friend WriteOnly Property Data As String
        Set(value As String)
            txtDetails.Text = value
        End Set
    End Property

    Private lblDetails As New Label
    Private txtDetails As New TextBox
End Class
End Namespace
