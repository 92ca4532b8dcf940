Namespace Core.CC2540
    ''' <summary>
    ''' Parameter holders for the vendor-specific HCI commands of the CC2540 radio adapter.
    ''' halCC2540 turns them into bytes.
    ''' </summary>
    Friend NotInheritable Class HCICmds

        Friend NotInheritable Class GAPCmds
            ''' <summary>
            ''' GAP_DeviceInit (0xFE00). The defaults make the adapter a central (role 0x08) without
            ''' keys that reports up to 10 devices per discovery.
            ''' </summary>
            Friend NotInheritable Class GAP_DeviceInit
                Friend profileRole As Byte = &H8
                Friend maxScanRsps As Byte = 10
                Friend irk(15) As Byte
                Friend csrk(15) As Byte
                Friend signCounter As UInteger = 1
            End Class
        End Class

        Friend NotInheritable Class UTILCmds
            ''' <summary>
            ''' UTIL_Reset. BLE holds one but never sends it, so it carries no parameters.
            ''' </summary>
            Friend NotInheritable Class UTIL_Reset
            End Class
        End Class

    End Class
End Namespace
