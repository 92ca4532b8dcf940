' Shows the program help in a browser control by unpacking an LZMA-compressed embedded .mht,
' chosen by UI language, to a temporary file and navigating to it. The file is fully written and
' closed before navigation, and both temporary files are deleted when the form closes.
Option Strict On

Imports System.IO

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)>
Partial Friend NotInheritable Class HelpForm : Inherits Form
    ''' <summary>
    ''' GetTempFileName creates an empty file at its returned path. The help goes to that path plus
    ''' ".mht", which is a separate file. Closing deletes both.
    ''' </summary>
    Private TempFile As String = Path.GetTempFileName & ".mht"

    Friend Sub New()
        MyBase.Font = Helper.DefaultFont
        Icon = Helper.DefaultIcon
        Size = New Size(CInt(700 * Helper.MulX), CInt(500 * Helper.MulY))
        Me.Text = String.Format(App.L("HelpForm.Title"), "DMM Tool")
        Me.BackColor = Color.White
        wbHelp.BackColor = Color.White
        wbHelp.Dock = DockStyle.Fill
        Controls.Add(wbHelp)

        Dim resource As String
        ' Only German has its own help; every other language falls back to English.
        Select Case App.L.Language
            Case "de"
                resource = App.RootNameSpace & ".Help_DE.mht"
            Case Else
                resource = App.RootNameSpace & ".Help_EN.mht"
        End Select

        Using lzmaStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resource & ".lzma")
            If lzmaStream Is Nothing Then
                Throw New App.DeveloperOutOfCoffeeException("?! Can't locate my own contents 0.o")
            Else
                Using fileStream As New FileStream(TempFile, FileMode.Create, FileAccess.Write, FileShare.None, 32768)
                    ' A .lzma stream starts with 5 property bytes, then an 8-byte uncompressed
                    ' size, then the compressed data.
                    Dim properties(4) As Byte
                    If lzmaStream.Read(properties, 0, 5) <> 5 Then
                        Throw New App.DeveloperOutOfCoffeeException("input .lzma is too short")
                    End If

                    Dim decoder As SevenZip.Compression.LZMA.Decoder = New SevenZip.Compression.LZMA.Decoder()
                    decoder.SetDecoderProperties(properties)
                    Dim outSize As Long = 0
                    For i = 0 To 7
                        Dim v As Integer = lzmaStream.ReadByte()
                        If (v < 0) Then
                            Throw New Exception("Can't Read 1")
                        End If

                        ' The size is little-endian: byte i is shifted left by 8*i, so bytes 00 10
                        ' followed by six zero bytes give 4096.
                        outSize = outSize Or (CLng(v) << (8 * i))
                    Next

                    ' Everything left in the resource stream after the header is the compressed
                    ' data.
                    Dim compressedSize As Long = lzmaStream.Length - lzmaStream.Position
                    decoder.Code(lzmaStream, fileStream, compressedSize, outSize, Nothing)
                End Using
            End If
        End Using

        wbHelp.Navigate("file://" & TempFile.Replace("\"c, "/"c))
    End Sub

    Private Sub HelpForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            File.Delete(TempFile)
            ' Dropping the extension gives back the empty file that GetTempFileName created;
            ' errors from either delete are ignored, so closing cannot fail.
            File.Delete(Path.ChangeExtension(TempFile, Nothing))
        Catch
        End Try
    End Sub
End Class
End Namespace
