Imports System.IO

Namespace UI

    ''' <summary>
    ''' Screen metrics, fonts, icons and images shared by all forms. Shared initialisers of other
    ''' classes read it, so nothing here may throw while it is set up.
    ''' </summary>
    Friend Module Helper

        ''' <summary>
        ''' Screen resolution in dots per inch, 96 where it cannot be read.
        ''' </summary>
        Friend ReadOnly DpiX As Single = ScreenDpi(True)
        Friend ReadOnly DpiY As Single = ScreenDpi(False)

        ''' <summary>
        ''' Scale factors for sizes given at 96 DPI, e.g. 1.25 at 120 DPI.
        ''' </summary>
        Friend ReadOnly MulX As Single = DpiX / 96.0F
        Friend ReadOnly MulY As Single = DpiY / 96.0F

        ''' <summary>
        ''' Outer margin (10 at 96 DPI) and gap between controls (5 at 96 DPI).
        ''' </summary>
        Friend ReadOnly OPadX As Integer = CInt(10 * MulX)
        Friend ReadOnly OPadY As Integer = CInt(10 * MulY)
        Friend ReadOnly IPadX As Integer = CInt(5 * MulX)
        Friend ReadOnly IPadY As Integer = CInt(5 * MulY)

        ''' <summary>
        ''' The system's message box face at 8.5 pt: the dialog layouts are made for it (Mono
        ''' draws no text on a 21 pixel button at 8.25 or 9 pt).
        ''' </summary>
        Friend ReadOnly DefaultFont As New Font(If(SystemFonts.MessageBoxFont, SystemFonts.DefaultFont).FontFamily, 8.5F)
        Friend ReadOnly BoldFont As New Font(DefaultFont, FontStyle.Bold)
        Friend ReadOnly FixedFont As New Font(FontFamily.GenericMonospace, 9.0F)
        Friend ReadOnly SmallFixedFont As New Font(FontFamily.GenericMonospace, 8.0F)

        ''' <summary>
        ''' The LCD font. No 7-segment font is embedded, so this is FixedFont's family, and LcdBase
        ''' uses its fallback sizes.
        ''' </summary>
        Friend ReadOnly Segment7 As FontFamily = FixedFont.FontFamily

        ''' <summary>
        ''' Logo lettering; the generic sans serif face where Helvetica Black is not installed.
        ''' </summary>
        Friend ReadOnly HelveticaBlack As FontFamily = LoadFamily("Helvetica Black")

        Friend ReadOnly DefaultIcon As Icon = LoadIcon("DMMTool.ico")

        Private Function ScreenDpi(ByVal Horizontal As Boolean) As Single
            Try
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    Dim Dpi As Single = If(Horizontal, g.DpiX, g.DpiY)
                    If Dpi > 0 Then Return Dpi
                End Using
            Catch
            End Try
            Return 96.0F
        End Function

        Private Function LoadFamily(ByVal Name As String) As FontFamily
            Try
                Return New FontFamily(Name)
            Catch
                Return FontFamily.GenericSansSerif
            End Try
        End Function

        Private Function LoadIcon(ByVal Name As String) As Icon
            Try
                Using s As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace & "." & Name)
                    If s IsNot Nothing Then Return New Icon(s)
                End Using
            Catch
            End Try
            Return SystemIcons.Application
        End Function

        ''' <summary>
        ''' The embedded image TelviZa.&lt;Name&gt;, copied off its stream; Nothing when there is
        ''' no such resource.
        ''' </summary>
        Friend Function GetImage(ByVal Name As String) As Bitmap
            Using s As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace & "." & Name)
                If s Is Nothing Then Return Nothing
                ' GDI+ needs the source stream open for a Bitmap's lifetime, so the image is
                ' copied into a new Bitmap that no longer depends on the stream.
                Using bmp As New Bitmap(s)
                    Return New Bitmap(bmp)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' A modal message box with an OK button and the exclamation icon.
        ''' </summary>
        Friend Sub ShowExclamation(ByVal Message As String)
            MessageBox.Show(Message, App.Header, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Sub

        ''' <summary>
        ''' Sizes the client area to enclose every child control plus the outer margin.
        ''' </summary>
        Friend Sub SetFormSize(ByVal Form As Form)
            Dim iRight, iBottom As Integer
            For Each c As Control In Form.Controls
                If c.Right > iRight Then iRight = c.Right
                If c.Bottom > iBottom Then iBottom = c.Bottom
            Next
            Form.ClientSize = New Size(iRight + OPadX, iBottom + OPadY)
        End Sub

    End Module

End Namespace
