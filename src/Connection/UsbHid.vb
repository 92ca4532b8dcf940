' Connects to the selected device through a USB HID manager and turns each incoming report into a
' frame object of that device's own type, then passes it on to the base connection. DoConnect
' resets the error tracking, finds the device type's public constructor that takes a Byte array,
' opens the port and sends any init data. The DataReceived handler then calls that constructor for
' every report. Reports that arrive during a download skip all of this, and repeated unknown-data
' failures are counted until one dialog is shown.
Imports TelviZa.Core.USBHID

Namespace Connection
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class UsbHid
        Inherits Connection

        ''' <summary>
        ''' Declared WithEvents so the DataReceived and Disconnected handlers below are wired to
        ''' whichever manager is assigned.
        ''' </summary>
        Private WithEvents UsbPort As HidManager
        Private FrameType As Type
        ''' <summary>
        ''' Set in DoConnect and invoked for every received report, so DoConnect must run before
        ''' data arrives.
        ''' </summary>
        Private FrameConstructor As System.Reflection.ConstructorInfo
        ''' <summary>
        ''' These four fields track bursts of unknown data: the time of the last failure, how many
        ''' failures there have been, whether the dialog was shown, and the hex of the failing
        ''' frames. Each connect resets them.
        ''' </summary>
        Private LastErr As DateTime
        Private ErrCount As Integer
        Private ErrShown As Boolean
        Private ErrData As String

        Friend Sub New(ByVal Form As System.Windows.Forms.Form)
            MyBase.New(Form)

        End Sub

        Friend Overrides Sub Dispose()
            If UsbPort IsNot Nothing Then
                If UsbPort.IsConnected Then
                    UsbPort.Disconnect()
                End If

                UsbPort = Nothing
            End If

            MyBase.Dispose()
        End Sub

        Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
            ErrCount = 0
            ' Nothing for a DateTime is DateTime.MinValue, so the five-second window test fails
            ' until a first error is recorded.
            LastErr = Nothing
            ErrShown = False
            ErrData = String.Empty

            ' Asks for a public instance constructor with exactly one Byte() parameter;
            ' GetConstructor returns Nothing when there is none.
            FrameConstructor = App.SelectedDevice.GetType.GetConstructor( _
                System.Reflection.BindingFlags.CreateInstance Or _
                System.Reflection.BindingFlags.Public Or _
                System.Reflection.BindingFlags.Instance, _
                Nothing, Reflection.CallingConventions.Any, _
                New Type() {GetType(Byte())}, Nothing)

            _DeviceName = App.SelectedDevice.Model

            UsbPort = New HidManager(App.SelectedDevice.VendorID, App.SelectedDevice.ProductID)
            UsbPort.AutoConnect = False

            ' False and UseDefault both throw, differing only in the flag passed to the exception.
            Select Case UsbPort.CheckForDevice
                Case TriState.True

                Case TriState.False
                    Throw New DeviceNotFoundException(False)
                Case TriState.UseDefault
                    Throw New DeviceNotFoundException(True)
            End Select

            UsbPort.Connect()

            Dim Init() As Byte = App.SelectedDevice.CreateInitData
            If Init IsNot Nothing Then
                UsbPort.Write(Init)
            End If

        End Sub

        Protected Overrides Sub DoDisconnect()
            If UsbPort IsNot Nothing AndAlso UsbPort.IsConnected Then
                UsbPort.Disconnect()
            End If
        End Sub

        Friend Overrides Sub Write(ByVal Data() As Byte)

        End Sub

        Private Sub UsbPort_DataReceived(ByVal sender As Object, ByVal e As DataEventArgs) Handles UsbPort.DataReceived
            Dim Data() As Byte = Nothing
            Try
                ' While downloading, the raw report bypasses preprocessing, troubleshoot logging
                ' and frame creation.
                If App.SelectedDevice.IsDownloading Then
                    OnDownloadDataReceived(e.Data)
                    Exit Sub
                End If

                Data = App.SelectedDevice.PreProcessData(e.Data)

                ' Logging happens before the Nothing check, so reports dropped by preprocessing
                ' are still recorded.
                If Core.TroubleshootReportModule.IsRunning Then
                    Core.TroubleshootReportModule.AddRawData(e.Data)
                    Core.TroubleshootReportModule.AddPreProcessedData(Data)
                End If

                If Data Is Nothing Then Exit Sub

                ' Exceptions thrown inside the constructor arrive wrapped in
                ' TargetInvocationException, which is handled below.
                Dim NewFrame As TelviZa.Devices.Device = DirectCast( _
                    FrameConstructor.Invoke(New Object() {Data}), _
                    TelviZa.Devices.Device)

                OnDataReceived(NewFrame)
            Catch Ex As Reflection.TargetInvocationException
                If Ex.InnerException IsNot Nothing AndAlso _
                    TypeOf Ex.InnerException Is TelviZa.Devices.UnknownDataException Then
                    ' For example, after six recorded errors, a seventh within five seconds of the
                    ' sixth shows the dialog once. A longer gap only records the error, and
                    ' because the count is never reset, the next quick error shows it.
                    If LastErr > DateTime.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
                        TelviZa.UI.UnknownDataDialog.ShowAsync(Ex, App.SelectedDevice.GetType.Name, ErrData)
                        ErrShown = True
                    Else
                        If Data IsNot Nothing Then
                            ErrData &= App.HexView(Data)
                            ErrData = ErrData.Substring(0, ErrData.Length - 4)
                        End If
                        LastErr = DateTime.UtcNow
                        ErrCount += 1
                    End If
                Else
                    ' Inner exceptions other than UnknownDataException are rethrown.
                    Throw
                End If
            Catch Ex As NullReferenceException
            Catch
                Throw
            End Try
        End Sub

        Private Sub UsbPort_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles UsbPort.Disconnected
            ' The base flag is cleared before listeners are notified, so handlers already see the
            ' connection as closed.
            _Connected = False

            RaiseDisconnected()
        End Sub
    End Class
End Namespace
