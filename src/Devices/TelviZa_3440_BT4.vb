Namespace Devices
''' <summary>
''' Only the device information differs; framing and decoding are inherited unchanged from
''' TelviZa_3440_BT3.
''' </summary>
Public NotInheritable Class TelviZa_3440_BT4
	Inherits TelviZa_3440_BT3

	Public Sub New(Data As Byte())
		MyBase.New(Data)
	End Sub

	Public Overrides Sub ApplyInfo()
		MyBase.Model = "TelviZa 3440 BT4"
		MyBase.Chipset = "DT9989, TI CC2540"
		MyBase.Type = DeviceType.HandDMM
		MyBase.Connection = ConnectionType.BLE
		MyBase.PacketSize = 0
		MyBase.ComSettings = "19230,8,N,1"
	End Sub
End Class
End Namespace
