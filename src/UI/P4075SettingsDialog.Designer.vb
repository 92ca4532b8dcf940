Namespace UI

    Partial Friend NotInheritable Class P4075SettingsDialog

#Region " Dialog   -   Designer "

        Private lblManufacturer As Label = New Label
        Private txtManufacturer As TextBox = New TextBox

        Private lblModel As Label = New Label
        Private txtModel As TextBox = New TextBox

        Private lblSerial As Label = New Label
        Private txtSerial As TextBox = New TextBox

        Private lblVersion As Label = New Label
        Private txtVersion As TextBox = New TextBox

        Private lblClock As Label = New Label
        Private txtClock As TextBox = New TextBox
        Private WithEvents btnClock As Button = New Button

        Private lblIP As Label = New Label
        Private WithEvents txtIP As TextBox = New TextBox

        Private lblMAC As Label = New Label
        Private WithEvents txtMAC As TextBox = New TextBox

        Private lblDegree As Label = New Label
        Private WithEvents cboDegree As ComboBox = New ComboBox

#End Region

    End Class

End Namespace
