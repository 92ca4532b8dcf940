' Persists user settings as string values in the current user's registry under Software\DMM Tool.
' Every typed property goes through the private Value property, which opens the keys on each
' access and closes them again. Nothing is cached, so writes take effect at once. Getters turn a
' missing or empty value into a default and parse the stored text back into integers, Keys codes,
' ticks, GUIDs or TriState; setters write the matching text form. Reads never create keys; the
' first write does.
Imports TelviZa.Core

Namespace Core
  Friend Module Settings

    ''' <summary>
    ''' Root for both the settings keys and the system sound lookup.
    ''' </summary>
    Private ReadOnly HKCU As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

    Friend Property DefaultDevice() As String
      Get
        Return Value("DefaultDevice")
      End Get
      Set(ByVal value As String)
        Settings.Value("DefaultDevice") = value
      End Set
    End Property

    Friend Property LastUpdateCheck() As DateTime
      Get
        ' The value is stored as ticks, so the round trip is exact. Because it is compared with
        ' DateTime.UtcNow, it must be written as UTC. Unset, it is the earliest date.
        If String.IsNullOrEmpty(Value("LastUpdateCheck")) Then Return New DateTime(0)
        ' CLng parses the tick count written by the setter; unparsable text throws
        ' InvalidCastException.
        Return New DateTime(CLng(Value("LastUpdateCheck")))
      End Get
      Set(ByVal value As DateTime)
        Settings.Value("LastUpdateCheck") = value.Ticks.ToString(ICul)
      End Set
    End Property

    Friend Property LatestVersion() As Version
      Get
        ' Expects the text written by the setter, such as "1.2.3". The Version constructor throws
        ' on an empty or malformed string.
        Return New Version(Value("LatestVersion"))
      End Get
      Set(ByVal value As Version)
        Settings.Value("LatestVersion") = value.ToString()
      End Set
    End Property

    Friend Property InstallGUID() As Guid
      Get
        If String.IsNullOrEmpty(Value("InstallGUID")) Then
          ' The first read generates a GUID and stores it, so every later read returns the same
          ' value.
          Dim g As Guid = Guid.NewGuid()
          Value("InstallGUID") = g.ToString
          Return g
        Else
          ' The Guid constructor accepts the hyphenated form that ToString writes.
          Return New Guid(Value("InstallGUID"))
        End If
      End Get
      Set(ByVal value As Guid)
        Settings.Value("InstallGUID") = value.ToString
      End Set
    End Property

    Friend Property LastUser() As String
      Get
        Return Value("LastUser")
      End Get
      Set(ByVal value As String)
        Settings.Value("LastUser") = value
      End Set
    End Property

    Friend Property LastMail() As String
      Get
        Return Value("LastMail")
      End Get
      Set(ByVal value As String)
        Settings.Value("LastMail") = value
      End Set
    End Property

    Friend Property AutoSaveInterval() As Integer
      Get
        ' Returns 10000 when nothing is stored; any stored text must be numeric for CInt.
        If String.IsNullOrEmpty(Value("AutoSaveInterval")) Then Return 10000
        Return CInt(Value("AutoSaveInterval"))
      End Get
      Set(ByVal value As Integer)
        Settings.Value("AutoSaveInterval") = value.ToString(ICul)
      End Set
    End Property

    Friend Property AutoSavePath() As String
      Get
        ' Falls back to the current user's desktop folder.
        If String.IsNullOrEmpty(Value("AutoSavePath")) Then Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Return Value("AutoSavePath")
      End Get
      Set(ByVal value As String)
        Settings.Value("AutoSavePath") = value
      End Set
    End Property

    ''' <summary>
    ''' The key getters below return these defaults when nothing is stored. A modifier of Keys.None
    ''' means the key is pressed alone.
    ''' </summary>
    Friend Const DefaultPauseKey As Keys = Keys.P
    Friend Const DefaultPauseModifier As Keys = Keys.None
    Friend Const DefaultTriggerKey As Keys = Keys.Space
    Friend Const DefaultTriggerModifier As Keys = Keys.None
    Friend Const DefaultRefreshKey As Keys = Keys.R
    Friend Const DefaultRefreshModifier As Keys = Keys.None

    Friend Property PauseKey() As Keys
      Get
        If String.IsNullOrEmpty(Value("PauseKey")) Then Return DefaultPauseKey
        ' Stored as the integer code of the Keys value; for example, Keys.P is saved as "80" and
        ' cast back here.
        Return CType(CInt(Value("PauseKey")), Keys)
      End Get
      Set(ByVal value As Keys)
        ' Written through ToString(ICul), the same digit form the getter parses.
        Settings.Value("PauseKey") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property PauseModifier() As Keys
      Get
        If String.IsNullOrEmpty(Value("PauseModifier")) Then Return DefaultPauseModifier
        Return CType(CInt(Value("PauseModifier")), Keys)
      End Get
      Set(ByVal value As Keys)
        Settings.Value("PauseModifier") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property TriggerKey() As Keys
      Get
        If String.IsNullOrEmpty(Value("TriggerKey")) Then Return DefaultTriggerKey
        Return CType(CInt(Value("TriggerKey")), Keys)
      End Get
      Set(ByVal value As Keys)
        Settings.Value("TriggerKey") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property TriggerModifier() As Keys
      Get
        If String.IsNullOrEmpty(Value("TriggerModifier")) Then Return DefaultTriggerModifier
        Return CType(CInt(Value("TriggerModifier")), Keys)
      End Get
      Set(ByVal value As Keys)
        Settings.Value("TriggerModifier") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property RefreshKey() As Keys
      Get
        If String.IsNullOrEmpty(Value("RefreshKey")) Then Return DefaultRefreshKey
        Return CType(CInt(Value("RefreshKey")), Keys)
      End Get
      Set(ByVal value As Keys)
        Settings.Value("RefreshKey") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property RefreshModifier() As Keys
      Get
        If String.IsNullOrEmpty(Value("RefreshModifier")) Then Return DefaultRefreshModifier
        Return CType(CInt(Value("RefreshModifier")), Keys)
      End Get
      Set(ByVal value As Keys)
        Settings.Value("RefreshModifier") = CInt(value).ToString(ICul)
      End Set
    End Property

    Friend Property UpdateCheck() As TriState
      Get
        ' Matching is exact and case-sensitive. Only "True" and "False" are recognised; empty,
        ' missing or any other text gives UseDefault.
        Select Case Value("UpdateCheck")
          Case "True" : Return TriState.True
          Case "False" : Return TriState.False
        End Select
        Return TriState.UseDefault
      End Get
      Set(ByVal value As TriState)
        Select Case value
          Case TriState.True : Settings.Value("UpdateCheck") = "True"
          Case TriState.False : Settings.Value("UpdateCheck") = "False"
          ' Writes an empty string rather than removing the value, and the getter reads that back
          ' as UseDefault.
          Case TriState.UseDefault : Settings.Value("UpdateCheck") = ""
        End Select
      End Set
    End Property

    Friend Property ShowMilliseconds() As TriState
      Get
        Select Case Value("ShowMilliseconds")
          Case "True" : Return TriState.True
          Case "False" : Return TriState.False
        End Select
        Return TriState.UseDefault
      End Get
      Set(ByVal value As TriState)
        Select Case value
          Case TriState.True : Settings.Value("ShowMilliseconds") = "True"
          Case TriState.False : Settings.Value("ShowMilliseconds") = "False"
          Case TriState.UseDefault : Settings.Value("ShowMilliseconds") = ""
        End Select
      End Set
    End Property

    '=== Debug Page ===
    Friend Property UseDefaultBleAddress() As TriState
      Get
        Select Case Value("UseDefaultBleAddress")
          Case "True" : Return TriState.True
          Case "False" : Return TriState.False
        End Select
        Return TriState.UseDefault
      End Get
      Set(ByVal value As TriState)
        Select Case value
          Case TriState.True : Settings.Value("UseDefaultBleAddress") = "True"
          Case TriState.False : Settings.Value("UseDefaultBleAddress") = "False"
          Case TriState.UseDefault : Settings.Value("UseDefaultBleAddress") = ""
        End Select
      End Set
    End Property
    Friend Property DefaultBleAddress() As String
      Get
        ' Placeholder returned while no address is stored.
        If String.IsNullOrEmpty(Value("DefaultBleAddress")) Then Return ("XX:XX:XX:XX:XX:XX")
        Return Value("DefaultBleAddress")
      End Get
      Set(ByVal value As String)
        Settings.Value("DefaultBleAddress") = value
      End Set
    End Property

    Friend Property UseCustomAlertSound() As TriState
      Get
        Select Case Value("UseCustomAlertSound")
          Case "True" : Return TriState.True
          Case "False" : Return TriState.False
        End Select
        Return TriState.UseDefault
      End Get
      Set(ByVal value As TriState)
        Select Case value
          Case TriState.True : Settings.Value("UseCustomAlertSound") = "True"
          Case TriState.False : Settings.Value("UseCustomAlertSound") = "False"
          Case TriState.UseDefault : Settings.Value("UseCustomAlertSound") = ""
        End Select
      End Set
    End Property

    Friend Property CustomAlertSound() As String
      Get
        ' File.Exists is False for an empty or missing path as well as for a deleted file. All
        ' three fall back to the current system exclamation sound, which may itself be
        ' String.Empty.
        If Not IO.File.Exists(Value("CustomAlertSound")) Then Return GetSystemExclamationSoundPath()
        Return Value("CustomAlertSound")
      End Get
      Set(ByVal value As String)
        Settings.Value("CustomAlertSound") = value
      End Set
    End Property


    'This Function gets the path of the Current SystemExclamation sound
    Private Function GetSystemExclamationSoundPath() As String
      Try
        ' Reads the default (unnamed) value of the current exclamation sound entry in the user's
        ' sound scheme.
        Using key As Microsoft.Win32.RegistryKey = HKCU.OpenSubKey("AppEvents\Schemes\Apps\.Default\SystemExclamation\.Current")
          If key IsNot Nothing Then
            Dim val As Object = key.GetValue(Nothing)
            ' A non-string value makes DirectCast throw; the Catch below turns that, and any
            ' registry error, into String.Empty.
            If val IsNot Nothing Then Return DirectCast(val, String)
          End If
        End Using
      Catch ex As Exception
        'Sometimes the Registry might contain invalid values, don't risk a crash
      End Try
      Return String.Empty
    End Function

    ''' <summary>
    ''' Reads never create anything. A missing Software or DMM Tool key gives String.Empty, while a
    ''' missing value name under an existing key gives Nothing.
    ''' </summary>
    Private Property Value(ByVal Name As String) As String
      Get
        Dim regSoftware As Microsoft.Win32.RegistryKey = HKCU.OpenSubKey("Software", False)
        If regSoftware Is Nothing Then Return String.Empty
        Dim regDMMTool As Microsoft.Win32.RegistryKey = regSoftware.OpenSubKey("DMM Tool", False)
        ' Closing the parent does not affect the child handle already opened from it.
        regSoftware.Close()
        If regDMMTool Is Nothing Then Return String.Empty
        ' Assigning to the property name sets the getter's return value. A non-string registry
        ' value makes DirectCast throw InvalidCastException.
        Value = DirectCast(regDMMTool.GetValue(Name), String)
        regDMMTool.Close()
      End Get
      Set(ByVal value As String)
        ' RegistryKey.SetValue rejects Nothing, so Nothing is stored as an empty string, which the
        ' getters treat as unset.
        If value Is Nothing Then value = String.Empty
        Dim regSoftware As Microsoft.Win32.RegistryKey = HKCU.OpenSubKey("Software", True)
        ' Missing keys are created on the first write and opened for read and write.
        If regSoftware Is Nothing Then regSoftware = HKCU.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim regDMMTool As Microsoft.Win32.RegistryKey = regSoftware.OpenSubKey("DMM Tool", True)
        If regDMMTool Is Nothing Then regDMMTool = regSoftware.CreateSubKey("DMM Tool", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' A String argument is stored as a registry string value, the type the getter's DirectCast
        ' expects.
        regDMMTool.SetValue(Name, value)
        regDMMTool.Close()
        regSoftware.Close()
      End Set
    End Property

  End Module
End Namespace
