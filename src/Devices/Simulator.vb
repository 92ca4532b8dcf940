' Produces a synthetic voltage reading on each construction by stepping along a sine wave with no
' hardware involved.
Imports TelviZa.Connection
Imports TelviZa.Core

Namespace Devices
    Public NotInheritable Class Simulator
        Inherits Device

        Private Const MaxValue As Single = 1.224
        ''' <summary>
        ''' Counter is Shared, so the wave advances across instances through 61 steps (0 to 60) and
        ''' then wraps.
        ''' </summary>
        Private Shared Counter As Integer
        Public Sub New(Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Overrides Sub ApplyInfo()
            Model = "Simulator"
            Chipset = "SINE_SIMULATOR"
            Connection = ConnectionType.Simulator
            Type = DeviceType.Simulator
            PacketSize = 0
        End Sub

        Public Overrides Sub ApplyData()
            ' The phase is (Counter - 1) / 61 of a full turn, scaled to 1.224 V and rounded to
            ' millivolts; Counter 16 gives about 1.545 rad and a reading of 1.224.
            Dim sval As Double = Math.Round(Math.Sin(((Counter - 1) / 61 * Math.PI * 2)) * MaxValue, 3)

            If Math.Abs(sval) < 1.0 Then
                Primary.DecimalPos = 3
                Primary.RawValue = CUShort(Math.Abs(sval) * 10000)
            Else
                Primary.DecimalPos = 1
                Primary.RawValue = CUShort(Math.Abs(sval) * 1000)
            End If

            Dim Str As String = Core.DataStore.UnitValueToString(sval, "V", -3)
            Primary.Value = CDbl(Str.Split(" "c)(0).Trim)
            ' The first space-separated token of Str becomes Value, and the second, minus its last
            ' character, becomes Range.
            Primary.Range = Str.Split(" "c)(1).Trim : Primary.Range = Primary.Range.Substring(0, Primary.Range.Length - 1)
            Primary.UnitValue = sval
            Primary.Unit = "V"

            Auto = True
            DC = True
            AC = False
            REL = False
            Hold = False
            BPN = False
            Max = False
            Min = False
            Batt = False
            Beep = False
            Diode = False

            ' The scale is 60 units per volt, clamped to ±61, so 1.224 V (73.44) shows 61.
            Bargraph = CInt(sval * 60)
            If Bargraph < -61 Then Bargraph = -61
            If Bargraph > 61 Then Bargraph = 61
            BargraphVisible = True

            Counter += 1
            If Counter > 60 Then Counter = 0
        End Sub
    End Class
End Namespace
