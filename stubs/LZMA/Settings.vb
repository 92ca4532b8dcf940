' Stand-in for LzmaAlone.Properties.Settings of the LZMA SDK: App.PreLoadAssemblies creates it and
' calls Reload to load this assembly early. It holds no settings.
Namespace LzmaAlone.Properties
    Public NotInheritable Class Settings
        Inherits System.Configuration.ApplicationSettingsBase
    End Class
End Namespace
