' Declares the shared enumerations and string constants used across the program: device
' categories, connection kinds, metric prefix symbols, unit symbols, LCD symbol identifiers and
' trigger conditions. The prefix and unit strings are Const members of modules, so code can refer
' to them without the module name wherever the namespace is imported.
#Region " Enums "

Namespace Devices

    Public Enum DeviceType

        Unknown = 0
        HandDMM = 1
        TableDMM = 2
        Clamp = 3
        Environment = 10
        ''' <summary>
        ''' Integer.MaxValue places the simulator after every real device type in numeric order.
        ''' </summary>
        Simulator = Integer.MaxValue

    End Enum
    ''' <summary>
    ''' With Flags, values combine bitwise: BLE = 768 is 256 + 512, so it also carries the Serial
    ''' bit, and a HasFlag(Serial) test is True for BLE.
    ''' </summary>
    <Flags>
    Public Enum ConnectionType

        Unknown = 0
        UsbHid = 1
        Serial = 256
        BLE = 768
        UdpNetwork = 65536
        TcpNetwork = 131072
        ''' <summary>
        ''' -2147483648 is Integer.MinValue, the value with only the sign bit set.
        ''' </summary>
        Simulator = -2147483648

    End Enum

    Public Module Range

        Public Const Yotta As String = "Y"
        Public Const Zetta As String = "Z"
        Public Const Exa As String = "E"
        Public Const Peta As String = "P"
        Public Const Tera As String = "T"
        Public Const Giga As String = "G"
        Public Const Mega As String = "M"
        Public Const Kilo As String = "k"
        Public Const Hecto As String = "h"
        Public Const Deka As String = "da"
        Public Const Deci As String = "d"
        Public Const Centi As String = "c"
        Public Const Milli As String = "m"
        Public Const Micro As String = "µ"
        ''' <summary>
        ''' Plain-ASCII alternatives to the µ symbol.
        ''' </summary>
        Public Const PseudoMicro As String = "u"
        Public Const PseudoMicroAlt As String = "mu"
        Public Const Nano As String = "n"
        Public Const Pico As String = "p"
        Public Const Femto As String = "f"
        Public Const Atto As String = "a"
        Public Const Zepto As String = "z"
        Public Const Yocto As String = "y"
        ''' <summary>
        ''' None is a single space rather than an empty string.
        ''' </summary>
        Public Const None As String = " "

    End Module

    Public Module Unit

        Public Const Degrees As String = "°"
        Public Const Fahrenheit As String = "°F"
        Public Const Celsius As String = "°C"
        Public Const Kelvin As String = "K"
        Public Const Percent As String = "%"
        Public Const Volt As String = "V"
        Public Const Ampere As String = "A"
        Public Const Ohm As String = "Ω"
        Public Const Hertz As String = "Hz"
        Public Const Farad As String = "F"
        Public Const Henry As String = "H"
        Public Const Seconds As String = "s"
        Public Const HybridParameterForwardCurrentGain_CommonEmitter As String = "hFE"
        ''' <summary>
        ''' As in Range, None is a single space rather than an empty string.
        ''' </summary>
        Public Const None As String = " "

    End Module

End Namespace


Namespace UI.LCD

    ''' <summary>
    ''' These members have no explicit values, so they are numbered 0 to 6 in declaration order, and
    ''' reordering them changes their numbers.
    ''' </summary>
    Friend Enum LcdSymbol
        Battery
        Continuity
        Diode
        BLE
        BLE_Alt
        Clock
        TinyClock
    End Enum

End Namespace

Namespace Core

    Friend Enum TriggerCondition

        ''' <summary>
        ''' Invalid is 0, which is the value an unset TriggerCondition holds.
        ''' </summary>
        Invalid = 0
        SameOrHigherAlways = 1
        SameOrHigherRising = 2
        LowerAlways = 3
        LowerFalling = 4

    End Enum

End Namespace

#End Region
