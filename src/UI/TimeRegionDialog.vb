' Asks for a start and end time of day, each in a seconds-resolution up-down picker. The setters
' put the given time on a fixed date, and the getters return only the time of day on 1/1/0001.
' When both pickers hold the same value, both getters return Nothing.
Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class TimeRegionDialog : Inherits DialogBase

    Private lblStartTime As Label
    Private WithEvents dtpStartTime As DateTimePicker

    Private lblEndTime As Label
    Private WithEvents dtpEndTime As DateTimePicker

    Friend Sub New()
        MyBase.New()

        Image = Helper.GetImage("Time_128.png")
        Text = App.L("TriggerDialogs.RegionTitle")
        Help = App.L("TriggerDialogs.RegionMessage")

        lblStartTime = New Label
        dtpStartTime = New DateTimePicker

        lblEndTime = New Label
        dtpEndTime = New DateTimePicker

        Controls.AddRange(New Control() {lblStartTime, dtpStartTime, lblEndTime, dtpEndTime})

        lblStartTime.AutoSize = True
        lblStartTime.Text = App.L("TriggerDialogs.RegionStart")
        lblStartTime.Location = New Point(Helper.OPadX, Helper.OPadY + 2)

        dtpStartTime.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        dtpStartTime.Format = DateTimePickerFormat.Time
        dtpStartTime.ShowUpDown = True

        lblEndTime.AutoSize = True
        lblEndTime.Text = App.L("TriggerDialogs.RegionEnd")
        lblEndTime.Location = New Point(Helper.OPadX, dtpStartTime.Bottom + Helper.IPadY + 2)

        ' Copies the start picker's left edge, width and height, so the end picker lines up
        ' directly below it.
        dtpEndTime.Bounds = New Rectangle(dtpStartTime.Left, dtpStartTime.Bottom + Helper.IPadY, dtpStartTime.Width, dtpStartTime.Height)
        dtpEndTime.Format = DateTimePickerFormat.Time
        dtpEndTime.ShowUpDown = True

        ApplyLayout()
    End Sub

    Friend Property StartTime() As DateTime
        Get
            ' Both pickers carry the same fixed date from the setters, so this compares times;
            ' with both at 08:00 the result is Nothing, which for a DateTime is 00:00:00 on
            ' 1/1/0001.
            If dtpStartTime.Value = dtpEndTime.Value Then
                Return Nothing
            Else
                Return New DateTime(1, 1, 1, dtpStartTime.Value.Hour, dtpStartTime.Value.Minute, dtpStartTime.Value.Second)
            End If
        End Get
        Set(ByVal value As DateTime)
            ' Keeps hour, minute and second only; 13:45:10.5 on any date becomes 13:45:10 on
            ' 1/1/2000, which matches the date EndTime's setter uses.
            dtpStartTime.Value = New DateTime(2000, 1, 1, value.Hour, value.Minute, value.Second)
        End Set
    End Property

    Friend Property EndTime() As DateTime
        Get
            If dtpStartTime.Value = dtpEndTime.Value Then
                Return Nothing
            Else
                Return New DateTime(1, 1, 1, dtpEndTime.Value.Hour, dtpEndTime.Value.Minute, dtpEndTime.Value.Second)
            End If
        End Get
        Set(ByVal value As DateTime)
            dtpEndTime.Value = New DateTime(2000, 1, 1, value.Hour, value.Minute, value.Second)
        End Set
    End Property
End Class
End Namespace
