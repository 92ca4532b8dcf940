' Starts the desktop meter tool and holds its shared module state: constants, the localization
' table, the connection, server and selected device, plus shared formatting helpers. Main checks
' three MD5 digests and only then calls MainInternal. MainInternal registers an assembly resolver,
' preloads a compressed library on a pool thread and installs crash handlers. It then loads the
' localization text, asks the update-check question once, warns about the OS, handles help
' switches and runs the main form until it closes. HexView, BinView and GetCleanSelectedModelName
' turn raw bytes and device names into display text.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports TelviZa.Core
Imports System.Drawing
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.IO.Compression
Imports System.Globalization

Module App
    Friend Const Company As String = "TelviZa"
    ''' <summary>
    ''' The hash constants are Base64 MD5 digests stored without their trailing "==" padding; Main
    ''' appends "==" before each comparison.
    ''' </summary>
    Friend Const CompanyHash As String = "iefIggbDwPTdhcxX/nIlrw"
    Friend Const CompanyNameFull As String = "TelviZa Prüf- und Messtechnik GmbH"
    Friend Const ApplicationGUID As String = "{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}"
    Friend Const Header As String = "TelviZa DMM Tool"
    Private Const HeaderHash As String = "53Hge36g/piFyiraHCEa6g"
    Friend Const ExeName As String = "DMM Tool"
    Private Const ExeNameHash As String = "Zxw2LZVv/aEE+kfZSh0GoQ"
    Friend Const LocFile As String = "Application.loc"
    Private Const InitialDeveloper As String = "Initial Developer: Alex Muster - alexdev.example"
    Private Const SecondDeveloper As String = "Second Developer: Sam Beispiel - sambeispiel.example"
    Friend Const FeedbackUrl As String = "https://service.meterhub.example/mailer/feedback.php"
    Friend Const BugReportUrl As String = "https://service.meterhub.example/mailer/bug.php"
    Friend Const TroubleshootReportUrl As String = "https://service.meterhub.example/mailer/troubleshoot.php"
    Friend Const DebugUrl As String = "https://service.meterhub.example/test49576.php"
    Friend Const UpdateUrl As String = "https://service.meterhub.example/DMMTool.php"
    Private Const MSG_CopyrightFailed As String = ""
    Private Const CopyrightHash As String = "laoJlhuLW0fIR6nY51rdNQ"
    Private Const MSG_HeaderHash As String = ""
    Private Const MSG_CompanyFailed As String = ""

    ''' <summary>
    ''' Taken from the executing file's FileVersion string, which must parse as a Version, or
    ''' initialising the module fails.
    ''' </summary>
    Friend ReadOnly Version As New Version(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion)
    Friend ReadOnly ICul As CultureInfo = CultureInfo.InvariantCulture
    Friend ReadOnly SCul As CultureInfo = CultureInfo.CurrentCulture
    Friend ReadOnly L As New LocalizationFile
    Friend ReadOnly RootNameSpace As String = GetType(App).Namespace
    Friend ReadOnly CpuCount As Integer = Environment.ProcessorCount
    Friend ReadOnly IpTest As New Regex("\b(?:\d{1,3}\.){3}\d{1,3}\b", RegexOptions.Compiled)
    ''' <summary>
    ''' Needs uppercase hex pairs joined by colons, while IsValidBleAddress lowercases its input
    ''' first and so accepts either case.
    ''' </summary>
    Friend ReadOnly MacTest As New Regex(pattern:="^([0-9A-F]{2}[:]){5}([0-9A-F]{2})$", options:=RegexOptions.Compiled)
    Friend ReadOnly CrLf As String = CStr(Convert.ToChar(13)) + CStr(Convert.ToChar(10))
    Friend Connection As TelviZa.Connection.Connection
    Friend Server As TelviZa.Network.Server
    ''' <summary>
    ''' Starts as a device built from an empty byte array, so code that reads SelectedDevice.Model
    ''' has an object to read before a real device is chosen.
    ''' </summary>
    Friend SelectedDevice As Devices.Device = New Devices.TelviZa_2025(New Byte() {})
    Friend Data As New Core.DataStore
    Friend LastUnit As String
    Friend LastFrame As Devices.Device
    Private Dummy01 As String = "Initial Developer: Alex Muster - alexdev.example!"
    Private Dummy02 As String = "Second Developer: Sam Beispiel - sambeispiel.example!"
    Private FrameworkVersionNumber As String = "4.7.2"

    ''' <summary>
    ''' The principal entry point for the application.
    ''' </summary>
    <STAThread> Friend Sub Main()
        ' Runs before any window is created, because WinForms rejects this mode change once
        ' controls exist.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        ' Vendor check

        Dim md5 As New MD5CryptoServiceProvider
        Dim v As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim copy As String = Convert.ToBase64String(inArray:=md5.ComputeHash(buffer:=Encoding.UTF8.GetBytes(v.LegalCopyright)))
        Dim r As New Random(Environment.TickCount)
        If copy <> CopyrightHash & "==" Then
            ' Each failed check waits a random 1000 to 2999 ms, then shows a message box and
            ' throws, so MainInternal is never reached.
            Thread.Sleep(r.Next(1000, 3000))
            MsgBox(Encoding.UTF8.GetString(Convert.FromBase64String(MSG_CopyrightFailed)), MsgBoxStyle.Critical, Header)
            Throw New InvalidProgramException
        End If
        If Convert.ToBase64String(inArray:=md5.ComputeHash(buffer:=Encoding.UTF8.GetBytes(Header))) <> HeaderHash & "==" Then
            Thread.Sleep(r.Next(1000, 3000))
            MsgBox(Encoding.UTF8.GetString(Convert.FromBase64String(MSG_HeaderHash)), MsgBoxStyle.Critical, Header)
            Throw New InvalidProgramException
        End If
        If Convert.ToBase64String(inArray:=md5.ComputeHash(buffer:=Encoding.UTF8.GetBytes(Company))) <> CompanyHash & "==" Then
            Thread.Sleep(r.Next(1000, 3000))
            MsgBox(Encoding.UTF8.GetString(Convert.FromBase64String(MSG_CompanyFailed)), MsgBoxStyle.Critical, Header)
            Throw New InvalidProgramException
        End If
        ' Reached only when all three digests match.
        MainInternal()
    End Sub

    Private Sub MainInternal()
        ' Throws when the calling assembly is not this executable, so MainInternal runs only when
        ' called from inside it.
        If Not Reflection.Assembly.GetCallingAssembly Is Reflection.Assembly.GetExecutingAssembly Then
            Throw New InvalidProgramException
        End If

        ' Registered before PreLoadAssemblies is queued, so that a failed load triggered on the
        ' pool thread can already be answered by AssemblyMissing.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyMissing

        ThreadPool.QueueUserWorkItem(AddressOf PreLoadAssemblies, Nothing)

        ' Attached before localization and UI work, so failures from here on reach
        ' App_UnhandledException.
        AttachErrHandler()

        ' A localization file in the current working directory takes precedence over the copy
        ' embedded in the executable.
        If File.Exists(Environment.CurrentDirectory + "\" + LocFile) Then
            Using inst As Stream = File.OpenRead(Environment.CurrentDirectory + "\" + LocFile)
                L.Load(inst)
            End Using
        Else
            Using inst As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(String.Concat(RootNameSpace, ".", LocFile))
                If inst Is Nothing Then Throw New DeveloperOutOfCoffeeException("Can't find my own content! Check file properties if it's embedded as resource.")
                L.Load(inst)
            End Using
        End If
        ' Set after loading, from the two-letter code of the current culture, for example "de" or
        ' "en".
        L.Language = CultureInfo.CurrentCulture.TwoLetterISOLanguageName

        ' Failures in these two visual setup calls are swallowed, so startup continues without
        ' them.
        Try
            Application.EnableVisualStyles()
        Catch
        End Try
        Try
            Application.SetCompatibleTextRenderingDefault(False)
        Catch
        End Try

        Thread.CurrentThread.Priority = ThreadPriority.Highest

        ' UseDefault means the user has not answered yet: OK stores True, Cancel stores False, and
        ' any other dialog result throws.
        If Settings.UpdateCheck = TriState.UseDefault Then
            Using d As New UI.UpdateSearchDialog
                Select Case d.ShowDialog
                    Case DialogResult.OK
                        Settings.UpdateCheck = TriState.True
                    Case DialogResult.Cancel
                        Settings.UpdateCheck = TriState.False
                    Case Else
                        Throw New DeveloperOutOfCoffeeException("Update check question: Invalid result.")
                End Select
            End Using
        End If

        ' A GUID is generated only while the stored value is still empty.
        If Settings.InstallGUID = Guid.Empty Then Settings.InstallGUID = Guid.NewGuid
        Select Case OS.OperatingSystem
            Case OS.OperatingSystems.Windows
                ' Windows versions below 5.0 get an outdated-OS warning, and each other listed
                ' system gets an unsupported warning; in both cases startup continues.
                If OS.OperatingSystemVersion.Version < New Version(5, 0, 0, 0) Then
                    UI.Helper.ShowExclamation(L.Item("Warning.OutdatedOS"))
                End If
            Case OS.OperatingSystems.Unknown, OS.OperatingSystems.ReactOS, OS.OperatingSystems.Linux, OS.OperatingSystems.MacOS, OS.OperatingSystems.Android
                UI.Helper.ShowExclamation(L.Item("Warning.UnsupportedOS"))
        End Select

        Dim args As String() = Environment.GetCommandLineArgs
        ' Element 0 is the program path, so only the first real argument is tested; "/?" and "-?"
        ' must match exactly, while "/H" and "-H" ignore case.
        If args.Length > 1 Then
            If args(1) = "/?" OrElse args(1) = "-?" OrElse args(1).ToUpperInvariant() = "/H" OrElse args(1).ToUpperInvariant() = "-H" Then
                MsgBox(String.Format(L.Item("CommandlineHelp"), ExeName), MsgBoxStyle.Information)
                Return
            End If
        End If

        ' Application.Run blocks until the form closes, and the form is disposed afterwards.
        Using c As New TelviZa.UI.MainForm
            Application.Run(c)
        End Using
    End Sub

    Friend Sub AttachErrHandler()
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
    End Sub

    ''' <summary>
    ''' Mirrors AttachErrHandler, so a later Attach does not add handlers twice, and it resets the
    ''' mode to CatchException.
    ''' </summary>
    Friend Sub DetachErrHandler()
        RemoveHandler Application.ThreadException, AddressOf Application_ThreadException
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        App_UnhandledException(e.Exception)
    End Sub

    Private Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        App_UnhandledException(CType(e.ExceptionObject, Exception))
    End Sub

    ''' <summary>
    ''' NotImplementedException shows a notice and the program keeps running. MissingMethodException
    ''' derives from MissingMemberException, so both show the framework message. Either that case or
    ''' any other exception ends the process, using the exception's HRESULT as the exit code; other
    ''' exceptions first show ErrorDialog.
    ''' </summary>
    Private Sub App_UnhandledException(ByVal ex As Exception)
        If TypeOf ex Is NotImplementedException Then
            MessageBox.Show("This feature is not implemented, yet. We're working on it!", "This feature is not implemented yet", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf TypeOf ex Is MissingMethodException Or TypeOf ex Is MissingMemberException Then
            MessageBox.Show("You seem to have installed the wrong version of Microsoft .Net Framework. Please install at least Version " + FrameworkVersionNumber + " or higher on your device.", "Microsoft .NET Framework incompatible", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Environment.Exit(Marshal.GetHRForException(ex))
        Else
            Using fehler As New UI.ErrorDialog(ex)
                fehler.ShowDialog()
            End Using
            Environment.Exit(Marshal.GetHRForException(ex))
        End If
    End Sub

    ''' <summary>
    ''' Handles only assembly names that start with "LZMA" in any case. It inflates the
    ''' deflate-compressed resource in 32 KB chunks and loads the assembly from memory. It returns
    ''' Nothing for all other names, so the runtime reports its normal load failure.
    ''' </summary>
    Private Function AssemblyMissing(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
        If args.Name.ToUpper().StartsWith("LZMA") Then
            Dim decomp As New MemoryStream(32768)

            Using Resource As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(String.Concat(RootNameSpace, ".LZMAdec.dll.df"))
                If Resource Is Nothing Then Throw New DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
                Using DeCompressR As New Compression.DeflateStream(Resource, CompressionMode.Decompress)
                    Dim DecompBuffer(32767) As Byte
                    Dim DecompBytes As Integer
                    Do
                        DecompBytes = DeCompressR.Read(DecompBuffer, 0, DecompBuffer.Length)
                        ' Read returns 0 at the end of the compressed stream, which ends the loop.
                        If DecompBytes <= 0 Then Exit Do
                        decomp.Write(DecompBuffer, 0, DecompBytes)
                    Loop
                End Using
            End Using

            Return Reflection.Assembly.Load(decomp.ToArray)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Creating and reloading a settings object from the LzmaAlone namespace makes the runtime load
    ''' that assembly on a pool thread, through AssemblyMissing if needed, before the UI first uses
    ''' it.
    ''' </summary>
    Private Sub PreLoadAssemblies(ByVal state As Object)
        Dim s As New LzmaAlone.Properties.Settings
        s.Reload()
    End Sub

    ''' <summary>
    ''' Builds a hex dump in 16-byte rows. Each row has an 8-digit hex offset, the hex bytes with an
    ''' extra gap after the eighth, then a text column. For 20 bytes this gives rows at offsets
    ''' 00000000 and 00000010. The second row holds 4 bytes followed by (16 - 4) * 3 = 36 pad
    ''' spaces. An empty array produces only the leading newline.
    ''' </summary>
    Friend Function HexView(ByVal Data As Byte()) As String
        If Data Is Nothing Then Return "--- no data ---"
        Dim enc As Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
        Dim c As CultureInfo = CultureInfo.InvariantCulture
        Dim sb As New StringBuilder(82 * (Data.Length \ 16 + 1))
        sb.AppendLine()
        For i As Integer = 0 To Data.Length - 1 Step 16
            sb.Append(i.ToString("X8", c) & "   ")
            For j As Integer = 0 To 15
                If (i + j) >= Data.Length Then
                    ' Pads the missing byte columns in the last row so that its text column lines
                    ' up with the full rows above.
                    sb.Append(New String(" "c, ((16 - (Data.Length - i)) * 3)))
                    If j > 7 Then Exit For Else sb.Append(" "c)
                    Exit For
                End If
                sb.Append(Data(i + j).ToString("X2", c) & " ")
                If j = 7 Then sb.Append(" ")
            Next
            sb.Append("  ")
            For j As Integer = 0 To 15
                If (i + j) >= Data.Length Then
                    sb.Append(New String(" "c, 16 - (Data.Length - i)))
                    If j < 7 Then sb.Append(" "c)
                    Exit For
                Else
                    Dim char_val As Byte = Data(i + j)
                    ' Control bytes below 32 are shown as dots; every other byte is decoded as
                    ' ISO-8859-1, which maps one byte to one character, so 0x41 becomes "A".
                    If char_val < 32 Then
                        sb.Append(".")
                    Else
                        sb.Append(enc.GetString(New Byte() {char_val}))
                    End If
                End If
                If j = 7 Then sb.Append(" ")
            Next
            sb.AppendLine()
        Next
        ' Collapses the doubled newlines produced by the leading AppendLine plus each row's line
        ' end.
        Return sb.ToString.Replace(Environment.NewLine & Environment.NewLine, Environment.NewLine)
    End Function

    ''' <summary>
    ''' Joins the 8-bit forms of each byte with spaces and trims the end, so {5, 255} gives
    ''' "00000101" and "11111111" separated by spaces.
    ''' </summary>
    Friend Function BinView(ByVal Data As Byte()) As String
        Dim sb As New StringBuilder(Data.Length * 9)
        For i As Integer = 0 To Data.Length - 1
            sb.Append(BinView(Data(i)))
            sb.Append(" "c)
        Next
        Return sb.ToString.Trim
    End Function

    ''' <summary>
    ''' Writes the most significant bit first, followed by a trailing space, so &amp;HA5 becomes
    ''' "10100101 ".
    ''' </summary>
    Friend Function BinView(ByVal Data As Byte) As String
        Dim sb As New StringBuilder(8)
        sb.Append(If((Data And &H80) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H40) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H20) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H10) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H8) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H4) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H2) = 0, "0"c, "1"c))
        sb.Append(If((Data And &H1) = 0, "0"c, "1"c))
        sb.Append(" "c)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' True only for finite values; NaN and both infinities return False.
    ''' </summary>
    Friend Function IsNumeric(ByVal Value As Double) As Boolean
        Return Not (Double.IsNaN(Value) OrElse Double.IsInfinity(Value))
    End Function

    Friend Function IsNumeric(ByVal Value As Single) As Boolean
        Return Not (Single.IsNaN(Value) OrElse Single.IsInfinity(Value))
    End Function

    ''' <summary>
    ''' Splits Model on spaces. A word exactly "Simulator" returns "Simulator" at once. Otherwise
    ''' some word must contain Company, or the method throws. The result is Company, a space, and
    ''' the first four-digit word. For a model of Company followed by "2025 BT", the result is
    ''' Company plus " 2025". Without a four-digit word, only Company and a trailing space remain.
    ''' </summary>
    Friend Function GetCleanSelectedModelName() As String
        Dim isCompanyDevice As Boolean
        Dim words As String() = SelectedDevice.Model.Split(" "c)
        Dim cleanName As String = Company
        Dim rx As New Regex("^[0-9][0-9][0-9][0-9]$")
        For Each word As String In words
            If word Like "Simulator" Then
                Return "Simulator"
            End If
            If word.Contains(Company) Then isCompanyDevice = True
        Next
        If Not isCompanyDevice Then Throw New DeveloperOutOfCoffeeException("Unknown selected device!")
        cleanName += " "
        For Each word As String In words
            If rx.IsMatch(word) Then
                cleanName += word
                Exit For
            End If
        Next
        Return cleanName
    End Function

    ''' <summary>
    ''' Signals internal states that should not occur, such as a missing embedded resource; the
    ''' private constructor is the deserialization constructor that Serializable exceptions need.
    ''' </summary>
    <Serializable()> Friend Class DeveloperOutOfCoffeeException
        Inherits Exception
        Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        Friend Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Friend Sub New(ByVal Message As String, ByVal innerException As Exception)
            MyBase.New(Message, innerException)
        End Sub
    End Class

    Public Structure DiscoveredDeviceDescription
        Public Number As Integer
        Public Name As String
        Public Address As String
        Public Overrides Function ToString() As String
            Return "[ " & CStr(Number) & ", " & Name & ", " & Address & " ]"
        End Function
        Public Function IsValid() As Boolean
            ' Valid only with a non-empty name and address, a non-negative Number, and an address
            ' that passes IsValidBleAddress.
            Return Not String.IsNullOrEmpty(Name) AndAlso Not String.IsNullOrEmpty(Address) AndAlso Number >= 0 AndAlso IsValidBleAddress(Address)
        End Function
        ''' <summary>
        ''' Lowercases the address, then requires six colon-separated hex pairs and rejects
        ''' "00:00:00:00:00:00"; "AA:BB:CC:DD:EE:FF" passes.
        ''' </summary>
        Public Shared Function IsValidBleAddress(ByVal address As String) As Boolean
            address = address.ToLower
            Return Regex.IsMatch(address, "^[a-f0-9][a-f0-9]:[a-f0-9][a-f0-9]:[a-f0-9][a-f0-9]:[a-f0-9][a-f0-9]:[a-f0-9][a-f0-9]:[a-f0-9][a-f0-9]$", RegexOptions.Compiled) And Not address.Equals("00:00:00:00:00:00")
        End Function
    End Structure

End Module
