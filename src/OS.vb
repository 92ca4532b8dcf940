' Collects runtime, operating-system, bitness and hardware facts once, in the module's shared
' constructor, and exposes them as read-only fields plus a two-line summary from ToString. The
' constructor first picks the runtime, and that choice decides which OS probes run. On .NET
' Framework it runs a ReactOS check through cmd, then maps Environment.OSVersion and GetVersionEx
' data to a Windows name. On Mono it runs the Android, Linux and macOS probes in turn. The
' resulting name is matched by substring to set the OperatingSystem enum, and on Windows only, WMI
' queries fill the CPU, BIOS and board fields and a VM flag. Probes return Nothing instead of
' throwing, so an empty name means the next probe is tried.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Runtime.InteropServices
Imports TelviZa.Core.NativeTypes
Imports TelviZa.Core.NativeMethods
Imports System.Management

''' <summary>
''' Module members are shared, and the Sub New below runs once, before any field of the module is
''' first read. It is the only place the ReadOnly fields at the end are assigned.
''' </summary>
Public Module OS
    ''' <summary>
    ''' Initialize OS Information
    ''' </summary>
    Sub New()

        ' Any exception escaping the steps below ends initialization silently, so fields after the
        ' failing step keep their default values.
        Try

            '*****************************************************
            ' identify current runtime
            '*****************************************************

            Dim ty As Type = Type.GetType("Mono.Runtime")
            ' Mono is recognised only by the presence of the Mono.Runtime type; anything else is
            ' .NET Framework or .NET Core.
            If ty IsNot Nothing Then
                Runtime = Runtimes.Mono
                RuntimeName = "Mono Framework " & Environment.Version.ToString()
            Else
                Dim TargetFramework As String = Nothing

                ' The attribute type is resolved by name and FrameworkName is read by reflection.
                ' If the type, the attribute or the property is absent, TargetFramework stays
                ' Nothing and the runtime falls back to DotNet.
                ty = Type.GetType("System.Runtime.Versioning.TargetFrameworkAttribute")
                If ty IsNot Nothing Then
                    Dim attribs() = Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(ty, True)
                    If attribs.Length > 0 Then
                        Dim attr = DirectCast(attribs(0), Attribute)
                        Dim prop = ty.GetProperty("FrameworkName")
                        If prop IsNot Nothing Then
                            TargetFramework = prop.GetValue(attr, Nothing).ToString()
                        End If
                    End If
                End If

                ' For example, a FrameworkName of ".NETCoreApp,Version=v3.1" selects NetCore and
                ' is kept verbatim as RuntimeName; any other value, or none, selects DotNet.
                If Not String.IsNullOrEmpty(TargetFramework) AndAlso TargetFramework.StartsWith(".NETCoreApp") Then
                    Runtime = Runtimes.NetCore
                    RuntimeName = TargetFramework
                Else
                    Runtime = Runtimes.DotNet
                    RuntimeName = "Microsoft .Net Framework " & Environment.Version.ToString()
                End If

            End If

            '*****************************************************
            ' identify operating system
            '*****************************************************

            Select Case Runtime

                Case Runtimes.DotNet
                    ' OperatingSystemName is still Nothing here, so the ReactOS probe always runs
                    ' first. Only when it returns nothing is the Windows version mapping used,
                    ' which also fills OperatingSystemVersion.
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_ReactOS()
                    If String.IsNullOrEmpty(OperatingSystemName) Then
                        OperatingSystemVersion = GetOS_Windows()
                        OperatingSystemName = GetOSName_Windows(OperatingSystemVersion)
                    End If

                Case Runtimes.Mono
                    ' Probes run in the order Android, Linux, macOS, and the first non-empty
                    ' result wins. NetCore matches neither case, so no probe runs for it and the
                    ' name becomes "(unknown)" below.
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_Android()
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_Linux()
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_MacOS()

            End Select

            ' Guarantees a non-null name, so the ToLowerInvariant call below does not fail after
            ' every probe came back empty.
            If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = "(unknown)"

            OperatingSystemLanguage = Thread.CurrentThread.CurrentUICulture.Name



            '*****************************************************
            ' further identify OS
            '*****************************************************

            OperatingSystem = OperatingSystems.Unknown

            Dim Check = OperatingSystemName.ToLowerInvariant

            Select Case Runtime

                Case Runtimes.DotNet
                    ' Under DotNet the enum is Windows unless the name mentions ReactOS, even when
                    ' the name fell back to "(unknown)".
                    If Check.Contains("reactos") Then
                        OperatingSystem = OperatingSystems.ReactOS
                    Else
                        OperatingSystem = OperatingSystems.Windows
                    End If

                ' Covers Mono and NetCore. The checks are independent, so a later match overrides
                ' an earlier one: a name containing both "android" and "linux" ends as Linux.
                Case Else
                    If Check.Contains("mac os") Then OperatingSystem = OperatingSystems.MacOS
                    If Check.Contains("android") Then OperatingSystem = OperatingSystems.Android
                    If Check.Contains("linux") OrElse Check.Contains("suse") Then OperatingSystem = OperatingSystems.Linux
            End Select


            '*****************************************************
            ' identify bitness
            '*****************************************************

            Select Case IntPtr.Size
                ' IntPtr.Size is the pointer size of the current process, so a 32-bit process on a
                ' 64-bit system reports 4 and Bit32.
                Case 2 : BitWidth = Bitness.Bit16
                Case 4 : BitWidth = Bitness.Bit32
                Case 8 : BitWidth = Bitness.Bit64
                Case Else : BitWidth = Bitness.Unknown
            End Select

            ' Check is reused here; a non-empty WINESERVER variable in the process environment is
            ' taken as running under Wine.
            Check = Environment.GetEnvironmentVariable("WINESERVER", EnvironmentVariableTarget.Process)
            If Not String.IsNullOrEmpty(Check) Then IsInWine = True


            '*****************************************************
            ' hardware information
            '*****************************************************

            CoreCount = Environment.ProcessorCount

            ' Hardware fields are queried only when the enum is Windows, so ReactOS and the other
            ' systems leave CpuInfo, BiosInfo and Mainboard as Nothing.
            If OperatingSystem = OperatingSystems.Windows Then

                ' Each query sits in its own Try, so a failure in one leaves that field Nothing
                ' without skipping the others.
                Try : CpuInfo = GetFromWmi("Win32_Processor", "Name") : Catch : End Try
                ' Three string arguments bind to the ParamArray overload, which returns
                ' Manufacturer and Name in that order. A Nothing result makes the indexing throw,
                ' and BiosInfo stays unset.
                Try : Dim BiosInfoParts = GetFromWmi("Win32_BIOS", "Manufacturer", "Name") : BiosInfo = BiosInfoParts(0) & " " & BiosInfoParts(1) : Catch : End Try
                Try : Mainboard = GetFromWmi("Win32_ComputerSystemProduct", "Name") : Catch : End Try
                ' The board name is uppercased once and matched against several vendor strings;
                ' any single match sets IsInVM.
                Check = Mainboard.ToUpperInvariant
                If Check.Contains("PARALLELS") Then IsInVM = True
                If Check.Contains("VMWARE") Then IsInVM = True
                If Check.Contains("VIRTUALBOX") Then IsInVM = True
                If Check.Contains("VIRTUAL MACHINE") Then IsInVM = True

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Get a string of textual Version Information
    ''' </summary>
    Public Function ToString() As String

        ' Output has two lines, "System: <name> [(Wine) ]<bitness>" and "Framework: <runtime
        ' name>". With unknown bitness the first line ends in a space.
        If IsInWine Then
            Return "System: " & OperatingSystemName & " (Wine) " & GetBitnessName() & Environment.NewLine & "Framework: " & RuntimeName
        Else
            Return "System: " & OperatingSystemName & " " & GetBitnessName() & Environment.NewLine & "Framework: " & RuntimeName
        End If

    End Function

#Region "Subroutines to detect things"

    ''' <summary>
    ''' Runs getprop ro.build.version.release and wraps its trimmed output as "Android
    ''' &lt;release&gt; (&lt;Environment.OSVersion&gt;)". If getprop cannot be started, the
    ''' exception is caught and Nothing lets the caller try the next probe.
    ''' </summary>
    Private Function GetOS_Android() As String

        Try
            Dim Result As String

            Using ps As New Process

                ps.StartInfo.CreateNoWindow = True
                ps.StartInfo.FileName = "getprop"
                ps.StartInfo.Arguments = "ro.build.version.release"
                ps.StartInfo.RedirectStandardOutput = True
                ps.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                ' UseShellExecute must be False for standard output redirection to work.
                ps.StartInfo.UseShellExecute = False
                ps.Start()
                ' ReadToEnd blocks until the child closes its output, so the whole answer is read
                ' before the process is disposed.
                Result = ps.StandardOutput.ReadToEnd

            End Using

            Return "Android " & Result.Trim & " (" & Environment.OSVersion.ToString & ")"

        Catch
            Return Nothing
        End Try

    End Function

    Private Function GetOS_Linux() As String

        Try
            Dim BuildDescription As New List(Of String)

            For Each File In Directory.GetFiles("/etc/", "*release")
                Using FIN As New FileStream(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using STR As New StreamReader(FIN)
                        Do Until STR.EndOfStream
                            Dim ln = STR.ReadLine
                            BuildDescription.Add(ln)
                        Loop
                    End Using
                End Using
            Next

            For Each ln In BuildDescription
                ' Substring skips the key and Trim strips separators and quotes, so
                ' PRETTY_NAME="Ubuntu 20.04 LTS" gives Ubuntu 20.04 LTS. The test runs line by
                ' line, so a NAME line that comes before any PRETTY_NAME line is returned first.
                If ln.ToUpperInvariant.StartsWith("PRETTY_NAME") Then : Return ln.Substring(11).Trim("="c, ":"c, """"c, " "c) : End If
                If ln.ToUpperInvariant.StartsWith("NAME") Then : Return ln.Substring(4).Trim("="c, ":"c, """"c, " "c) : End If
            Next
            ' No matching line, or no release files at all, returns Nothing so the macOS probe is
            ' tried next.
            Return Nothing

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the ProductName and ProductVersion lines printed by sw_vers and inserts the name from
    ''' GetOSName_MacOS when the version maps to one.
    ''' </summary>
    Private Function GetOS_MacOS() As String

        Try

            Dim Result As New List(Of String)
            Using ps As New Process
                ps.StartInfo.CreateNoWindow = True
                ps.StartInfo.FileName = "sw_vers"
                ps.StartInfo.RedirectStandardOutput = True
                ps.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                ps.StartInfo.UseShellExecute = False
                ps.Start()
                Do Until ps.StandardOutput.EndOfStream
                    Result.Add(ps.StandardOutput.ReadLine)
                Loop
            End Using

            Dim Name = String.Empty
            Dim Version = String.Empty

            For Each ln In Result
                ' Text after the first colon is trimmed, so "ProductVersion: 10.14.6" gives
                ' 10.14.6.
                If ln.StartsWith("ProductName:") Then : Name = ln.Substring(ln.IndexOf(":") + 1).Trim : End If
                If ln.StartsWith("ProductVersion:") Then : Version = ln.Substring(ln.IndexOf(":") + 1).Trim : End If
            Next

            Dim CodeName = GetOSName_MacOS(Version)

            ' An unmapped version omits the code name; for example, name macOS and version 11.0
            ' give "macOS 11.0 (...)".
            If String.IsNullOrEmpty(CodeName) Then Return Name & " " & Version & " (" & Environment.OSVersion.ToString & ")"
            Return Name & " " & CodeName & " " & Version & " (" & Environment.OSVersion.ToString & ")"

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Patterns are tested top-down and the first match wins. The two-digit minors 10.10 to 10.15
    ''' must come before "10.1*", which would otherwise match them; for example, "10.12.6" would map
    ''' to Puma.
    ''' </summary>
    Private Function GetOSName_MacOS(ByVal Version As String) As String

        If Version Like "10.15*" Then Return "Catalina"
        If Version Like "10.14*" Then Return "Mojave"
        If Version Like "10.13*" Then Return "High Sierra"
        If Version Like "10.12*" Then Return "Sierra"
        If Version Like "10.11*" Then Return "El Capitan"
        If Version Like "10.10*" Then Return "Yosemite"
        If Version Like "10.9*" Then Return "Mavericks"
        If Version Like "10.8*" Then Return "Mountain Leopard"
        If Version Like "10.7*" Then Return "Lion"
        If Version Like "10.6*" Then Return "Snow Leopard"
        If Version Like "10.5*" Then Return "Leopard"
        If Version Like "10.4*" Then Return "Tiger"
        If Version Like "10.3*" Then Return "Panther"
        If Version Like "10.2*" Then Return "Jaguar"
        If Version Like "10.1*" Then Return "Puma"
        If Version Like "10.0*" Then Return "Cheetah"
        Return Nothing

    End Function

    ''' <summary>
    ''' Runs cmd /C ver and returns "ReactOS" plus the text of any line starting with VERSION.
    ''' Output without ReactOS, or any failure, gives Nothing so the Windows mapping runs instead.
    ''' </summary>
    Private Function GetOS_ReactOS() As String

        Try

            Dim Result As String = Nothing
            Using ps As New Process
                ps.StartInfo.CreateNoWindow = True
                ps.StartInfo.FileName = "cmd.exe"
                ps.StartInfo.Arguments = "/C ver"
                ps.StartInfo.RedirectStandardOutput = True
                ps.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                ps.StartInfo.UseShellExecute = False
                ps.Start()
                Dim tr = ps.StandardOutput.ReadToEnd
                If tr.Contains("ReactOS") Then

                    ' Result starts as Nothing, which VB string concatenation treats as empty, so
                    ' it becomes "ReactOS ".
                    Result &= "ReactOS "
                    Try
                        ' Splitting on the separate CR and LF characters with RemoveEmptyEntries
                        ' yields each non-blank line once.
                        For Each ln In tr.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                            ' Substring(8) drops the first eight characters of the line. A VERSION
                            ' line shorter than that throws, and the inner Catch returns Nothing.
                            If ln.ToUpperInvariant.StartsWith("VERSION") Then Result &= ln.Substring(8).Trim
                        Next
                    Catch
                        Return Nothing
                    End Try
                End If
            End Using
            ' Trim removes the trailing space when no version line was found.
            If Result IsNot Nothing Then : Return Result.Trim : End If
            Return Nothing

        Catch
            Return Nothing
        End Try

    End Function

    Private Function GetOS_Windows() As OperatingSystem

        Return Environment.OSVersion

    End Function

    ''' <summary>
    ''' Maps the major, minor, build and revision numbers of Version to a product name. It adds an
    ''' edition from GetVersionEx data and, on major versions 6 and 10, from GetProductInfo.
    ''' Combinations not listed fall through to Nothing at the end.
    ''' </summary>
    Private Function GetOSName_Windows(ByVal Version As OperatingSystem) As String

        '    currently supported (as of 08/03/2014)
        '    Windows 2000 (not confirmed)
        '    Windows XP (Home, Professional, Server 2003, Server 2003 R2)
        '    Windows Vista (Business, Home Basic, Home Premium, Enterprise, Ultimate)
        '    Windows 7 (Business, Home Basic, Home Premium, Professional, Werehouse, Starter, Ultimate)
        '    Windows 8.1 Preview

        Dim OSVI As New OSVERSIONINFOEX
        Try
            OSVI = New OSVERSIONINFOEX
            ' GetVersionEx is given the structure's size in its size field. After a failure that
            ' field is reset to 0, and OSVIEX > 0 is used below as the sign that the extended
            ' fields are valid.
            OSVI.OSVersionInfoSize = Marshal.SizeOf(OSVI.GetType)
            If Not GetVersionEx(OSVI) Then
                OSVI.OSVersionInfoSize = 0
            End If
        Catch
            OSVI.OSVersionInfoSize = 0
        End Try

        Dim OSVIEX = OSVI.OSVersionInfoSize

        Select Case Version.Version.Major
            Case 1 : Return "Windows 1 (" & Version.ToString & ")"
            Case 2 : Return "Windows 2 (" & Version.ToString & ")"
            Case 3
                Select Case Version.Version.Minor
                    Case 0 : Return "Windows 3 (" & Version.ToString & ")"
                    Case 10 : Return "Windows NT 3.1 (" & Version.ToString & ")"
                    Case 11 : Return "Windows for Workgroups 3.11 (" & Version.ToString & ")"
                    Case 50 : Return "Windows NT 3.5 (" & Version.ToString & ")"
                    Case 51 : Return "Windows NT 3.51 (" & Version.ToString & ")"
                End Select
            Case 4
                Select Case Version.Version.Minor
                    Case 0
                        ' Within 4.0 the Revision, not the Build, separates the releases; a
                        ' revision not listed returns Nothing.
                        Select Case Version.Version.Revision
                            Case 950 : Return "Windows 95 a (" & Version.ToString & ")"
                            Case 1111 : Return "Windows 95 b (" & Version.ToString & ")"
                            Case 1381
                                Dim Edition As String = String.Empty
                                If OSVIEX > 0 Then
                                    Select Case OSVI.ProductType
                                        Case ProductType.Workstation : Edition = " Workstation"
                                        Case ProductType.Server
                                            If (OSVI.SuiteMask And SuiteMask.Enterprise) <> 0 Then
                                                Edition = " Enterprise Server"
                                            Else
                                                Edition = " Standard Server"
                                            End If
                                    End Select
                                End If
                                Return "Windows NT 4.0" & Edition & " (" & Version.ToString & ")"
                        End Select
                    Case 3
                        Select Case Version.Version.Build
                            Case 1212, 1214 : Return "Windows 95 b (" & Version.ToString & ")"
                            Case 1216 : Return "Windows 95 c (" & Version.ToString & ")"
                        End Select
                    Case 10
                        Select Case Version.Version.Build
                            Case 1998 : Return "Windows 98 (" & Version.ToString & ")"
                            Case Else : Return "Windows 98 Second Edition (" & Version.ToString & ")"
                        End Select
                    ' The Environment.OSVersion text for this version is rewritten so the part in
                    ' parentheses also reads Windows ME.
                    Case 90 : Return "Windows ME (" & Version.ToString.Replace("Windows 98", "Windows ME") & ")"
                End Select
            Case 5
                Dim Edition As String = String.Empty
                ' Edition comes from the product type and suite bits, checked most-specific first.
                ' For example, a Workstation without the Personal bit on 5.1 gives "Windows XP
                ' Professional (...)".
                If OSVIEX > 0 Then
                    Select Case OSVI.ProductType
                        Case ProductType.Workstation
                            If (OSVI.SuiteMask And SuiteMask.Personal) <> 0 Then
                                Edition = " Home"
                            Else
                                Edition = " Professional"
                            End If
                        Case ProductType.Server
                            If (OSVI.SuiteMask And SuiteMask.DataCenter) <> 0 Then
                                Edition = " Datacenter Server"
                            ElseIf (OSVI.SuiteMask And SuiteMask.Enterprise) <> 0 Then
                                Edition = " Advanced Server"
                            Else
                                Edition = " Server"
                            End If
                        Case ProductType.Domain_Controller
                            If (OSVI.SuiteMask And SuiteMask.DataCenter) <> 0 Then
                                Edition = " Datacenter"
                            ElseIf (OSVI.SuiteMask And SuiteMask.Enterprise) <> 0 Then
                                Edition = " Enterprise"
                            ElseIf (OSVI.SuiteMask And SuiteMask.Blade) <> 0 Then
                                Edition = " Web Edition"
                            Else
                                Edition = " Standard"
                            End If
                    End Select
                End If
                Select Case Version.Version.Minor
                    Case 0 : Return "Windows 2000" & Edition & " (" & Version.ToString & ")"
                    Case 1 : Return "Windows XP" & Edition & " (" & Version.ToString & ")"
                    Case 2 : Return "Windows XP x64 / Server 2003 / Server 2003 R2" & Edition & " (" & Version.ToString & ")"
                End Select
            Case 6
                Dim Edition As String = String.Empty
                Dim pt As Product
                ' When GetProductInfo succeeds, the Product value in pt becomes text with
                ' underscores turned into spaces, so Home_Premium gives " Home Premium". A code
                ' missing from the enum prints as its number.
                If OSVIEX > 0 AndAlso GetProductInfo(OSVI.MajorVersion, OSVI.MinorVersion, OSVI.ServicePackMajor, OSVI.ServicePackMinor, pt) Then
                    Edition = " " & pt.ToString().Replace("_"c, " "c)
                End If
                Select Case Version.Version.Minor
                    Case 0
                        ' Only builds 6000 and 6001 are named; other 6.0 builds return Nothing,
                        ' which the constructor turns into "(unknown)".
                        Select Case Version.Version.Build
                            Case 6000 : Return "Windows Vista" & Edition & " (" & Version.ToString & ")"
                            Case 6001 : Return "Windows Server 2008" & Edition & " (" & Version.ToString & ")"
                        End Select
                    Case 1 : Return "Windows 7 / Server 2008 R2" & Edition & " (" & Version.ToString & ")"
                    Case 2 : Return "Windows 8 / Server 2012" & Edition & " (" & Version.ToString & ")"
                    Case 3 : Return "Windows 8.1 / Server 2012 R2" & Edition & " (" & Version.ToString & ")"
                    Case 4 : Return "Windows 10" & Edition & " (" & Version.ToString & ")"
                End Select
            Case 10
                Dim Edition As String = String.Empty
                Dim pt As Product
                If OSVIEX > 0 AndAlso GetProductInfo(OSVI.MajorVersion, OSVI.MinorVersion, OSVI.ServicePackMajor, OSVI.ServicePackMinor, pt) Then
                    Edition = " " & pt.ToString().Replace("_"c, " "c)
                End If
                Return "Windows 10" & Edition & " (" & Version.ToString & ")"
        End Select
        Return Nothing

    End Function

    ''' <summary>
    ''' Unknown bitness yields an empty string rather than Nothing, which ToString appends after a
    ''' space.
    ''' </summary>
    Private Function GetBitnessName() As String

        Select Case BitWidth
            Case Bitness.Bit16 : Return "16 Bit"
            Case Bitness.Bit32 : Return "32 Bit"
            Case Bitness.Bit64 : Return "64 Bit"
            Case Else : Return String.Empty
        End Select

    End Function

#End Region

    ''' <summary>
    ''' Builds a WQL query such as "select Name from Win32_Processor" and returns the property of
    ''' the first object found. No objects, a null property value or any failure give Nothing.
    ''' </summary>
    Private Function GetFromWmi(ByVal Path As String, ByVal Prop As String) As String

        Try

            Using s As New ManagementObjectSearcher("select " & Prop & " from " & Path)
                For Each q As ManagementObject In s.Get()
                    Return q.GetPropertyValue(Prop).ToString()
                Next
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each returned object overwrites the array, so the last object's values remain. With no
    ''' objects every slot stays Nothing, while a failure returns Nothing instead of the array.
    ''' </summary>
    Private Function GetFromWmi(ByVal Path As String, ByVal ParamArray Props As String()) As String()

        Dim Result(Props.Length - 1) As String

        Try
            Using s As New ManagementObjectSearcher("select " & String.Join(", ", Props) & " from " & Path)
                For Each q As ManagementObject In s.Get()
                    For i = 0 To Props.Length - 1
                        Result(i) = q.GetPropertyValue(Props(i)).ToString()
                    Next
                Next
            End Using
        Catch
            Return Nothing
        End Try
        Return Result
    End Function

#Region "Enumerations"

    Public Enum OperatingSystems
        Unknown = 0
        Windows = 1
        ReactOS = 2
        Linux = 3
        MacOS = 4
        Android = 5
    End Enum

    ''' <summary>
    ''' Values are read as the pt result of GetProductInfo. Member names become user-visible edition
    ''' text through ToString, so renaming a member changes that text.
    ''' </summary>
    Public Enum Product
        Product_Undefined = &H0
        Product_Ultimate = &H1
        Home_Basic = &H2
        Home_Premium = &H3
        Enterprise = &H4
        Home_Basic_N = &H5
        Business = &H6
        Standard_Server = &H7
        DataCenter_Server = &H8
        SmallBusiness_Server = &H9
        Enterprise_Server = &HA
        Starter = &HB
        Datacenter_Server_Core = &HC
        Standard_Server_Core = &HD
        Enterprise_Server_Core = &HE
        Enterprise_Server_IA64 = &HF
        Business_N = &H10
        Web_Server = &H11
        Cluster_Server = &H12
        Home_Server = &H13
        Storage_Express_Server = &H14
        Storage_Standard_Server = &H15
        Storage_Workgroup_Server = &H16
        Storage_Enterprise_Server = &H17
        Server_for_SmallBusiness = &H18
        SmallBusiness_Server_Premium = &H19
        Home_Premium_N = &H1A
        Enterprise_N = &H1B
        Ultimate_N = &H1C
        Web_Server_Core = &H1D
        MediumBisiness_Server_Management = &H1E
        MediumBisiness_Server_Secutity = &H1F
        MediumBisiness_Server_Messaging = &H20
        Server_for_SmallBusiness_V = &H23
        Standard_Server_V = &H24
        Enterprise_Server_V = &H26
        Standard_Server_Core_V = &H28
        Enterprise_Server_Core_V = &H29
        HyperV = &H2A
    End Enum

    Public Enum Runtimes
        DotNet = 0
        NetCore = 1
        Mono = 2
    End Enum

    ''' <summary>
    ''' Values equal the bit count, so converting BitWidth to Integer gives 16, 32 or 64, and 0 for
    ''' Unknown.
    ''' </summary>
    Public Enum Bitness
        Unknown = 0
        Bit16 = 16
        Bit32 = 32
        Bit64 = 64
    End Enum

#End Region

    ''' <summary>
    ''' Every field below is assigned only by the module constructor and keeps its default for any
    ''' step that was not reached.
    ''' </summary>
    Public ReadOnly Runtime As Runtimes
    Public ReadOnly RuntimeName As String

    Public ReadOnly OperatingSystem As OperatingSystems
    ''' <summary>
    ''' Set only on the DotNet path; on every other path it stays Nothing.
    ''' </summary>
    Friend ReadOnly OperatingSystemVersion As System.OperatingSystem
    Friend ReadOnly OperatingSystemName As String
    ''' <summary>
    ''' UI culture name of the thread that first touched the module, for example en-US.
    ''' </summary>
    Friend ReadOnly OperatingSystemLanguage As String

    Public ReadOnly BitWidth As Bitness
    Public ReadOnly IsInWine As Boolean
    ''' <summary>
    ''' True only when the Windows board name contains one of the vendor strings checked in the
    ''' constructor.
    ''' </summary>
    Public ReadOnly IsInVM As Boolean

    Public ReadOnly CoreCount As Integer
    Public ReadOnly CpuInfo As String
    Public ReadOnly BiosInfo As String
    Public ReadOnly Mainboard As String

End Module
