Imports System.Net
Imports TelviZa
Imports TelviZa.Core

''' <summary>
''' Tests Online.SendForm and Online.UpdateCheck against the nested Server, a fresh one per test on
''' its own loopback port.
''' </summary>
Public Class OnlineTests
    ''' <summary>
    ''' A loopback HTTP server of the test's own: answers each post with Status and Answer (with a
    ''' Content-Length, or chunked without one) and keeps the User-Agent and body of each post.
    ''' </summary>
    Private NotInheritable Class Server
        Implements IDisposable
        Private ReadOnly Listener As New HttpListener
        Friend ReadOnly Url As String
        Friend ReadOnly Posts As New List(Of String)
        Friend Status As Integer = 200
        Friend Answer As String = String.Empty
        Friend Chunked As Boolean

        ''' <summary>
        ''' Binding port 0 lets the system pick a free port; the probe is stopped so the
        ''' HttpListener can take that port under its prefix.
        ''' </summary>
        Friend Sub New()
            Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Url = "http://127.0.0.1:" & DirectCast(Probe.LocalEndpoint, IPEndPoint).Port & "/"
            Probe.Stop()
            Listener.Prefixes.Add(Url)
            Listener.Start()
            ' Only one request is awaited at a time; Serve starts the wait for the next one.
            Listener.BeginGetContext(AddressOf Serve, Nothing)
        End Sub

        Private Sub Serve(ByVal Result As IAsyncResult)
            ' Once Dispose has closed the listener, the pending wait still calls back; returning
            ' here skips EndGetContext for it.
            If Not Listener.IsListening Then Return
            Dim Context As HttpListenerContext = Listener.EndGetContext(Result)
            ' The next wait starts before this post is answered, so a following post is accepted
            ' meanwhile.
            Listener.BeginGetContext(AddressOf Serve, Nothing)
            Using Reader As New IO.StreamReader(Context.Request.InputStream)
                ' Each post is kept as User-Agent, LF, body; the tests split it on that LF.
                Posts.Add(Context.Request.UserAgent & vbLf & Reader.ReadToEnd())
            End Using
            Dim Data As Byte() = Text.Encoding.ASCII.GetBytes(Answer)
            Context.Response.StatusCode = Status
            ' Chunked leaves the length unset, so the client reads until the last chunk; otherwise
            ' the length is the ASCII byte count, 9 for "kept 0001".
            If Chunked Then Context.Response.SendChunked = True Else Context.Response.ContentLength64 = Data.Length
            Context.Response.OutputStream.Write(Data, 0, Data.Length)
            Context.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class

    <Theory>
    <InlineData(200, "200 OK", False)>
    <InlineData(503, "503 Service Unavailable", False)>
    <InlineData(200, "200 OK", True)>
    <InlineData(503, "503 Service Unavailable", True)>
    Public Sub SendFormPostsTheFormAndReturnsStatusAndAnswer(ByVal Status As Integer, ByVal Head As String, ByVal Chunked As Boolean)
        Using S As New Server With {.Status = Status, .Answer = "kept 0001", .Chunked = Chunked}
            ' The keys are padded with spaces: "Name      " is 4 letters and 6 spaces, and it is
            ' posted as "Name++++++".
            Dim Form As New Dictionary(Of String, String) From {{"Name      ", "Ada Tester"}, {"Feedback  ", "fast & fine"}}
            ' SendForm returns the status line, CrLf, then the answer, for a 503 as well as a 200.
            Assert.Equal(Head & App.CrLf & "kept 0001", Online.SendForm(Form, New Uri(S.Url & "mailer/feedback.php")))
            ' In the expected body, spaces become +, the & in the value becomes %26, pairs are
            ' joined by &, and the body ends in CrLf.
            Assert.Equal("TelviZa DMM Tool " & App.Version.ToString() & vbLf & "Name++++++=Ada+Tester&Feedback++=fast+%26+fine" & vbCrLf, S.Posts.Single())
        End Using
    End Sub

    <Fact>
    Public Sub SendFormLetsAnUnreachableServerThrow()
        Dim Url As String
        ' The server is disposed before the post, so nothing listens on its port and SendForm
        ' throws a WebException instead of returning a status.
        Using S As New Server
            Url = S.Url
        End Using
        Dim Form As New Dictionary(Of String, String) From {{"Name      ", "Ada"}}
        Assert.Throws(Of WebException)(Function() Online.SendForm(Form, New Uri(Url & "test49576.php")))
    End Sub

    <Fact>
    Public Sub UpdateCheckAsksOnceADayUnlessForcedAndFindsANewerVersion()
        Dim Names As String() = {"LastUpdateCheck", "LatestVersion", "InstallGUID"}
        Dim Saved As Object()
        ' The three values are saved before the test and put back in Finally; a missing value is
        ' kept as Nothing.
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\DMM Tool")
            Saved = Names.Select(Function(n) Key.GetValue(n)).ToArray()
        End Using
        Try
            Using S As New Server With {.Answer = App.Version.ToString() & vbCrLf}
                ' A last check at Date 0 is more than a day old, so the first call posts.
                Settings.LastUpdateCheck = New Date(0)
                Assert.False(Online.UpdateCheck(S.Url & "DMMTool.php"))
                Assert.Equal(App.Version, Settings.LatestVersion)
                Assert.StartsWith("Product+++=TelviZa+DMM+Tool&Version+++=" & App.Version.ToString() & "&", S.Posts.Single().Split(CChar(vbLf))(1))

                Dim Newer As New Version(App.Version.Major + 1, 0)
                S.Answer = Newer.ToString()
                ' Unforced and within a day of the last check, this call sends no post and returns
                ' False, even though the answer is now newer.
                Assert.False(Online.UpdateCheck(S.Url & "DMMTool.php"))
                Assert.Single(S.Posts)
                ' Forcing posts again, and the newer version makes it return True.
                Assert.True(Online.UpdateCheck(S.Url & "DMMTool.php", True))
                Assert.Equal(Newer, Settings.LatestVersion)
                Assert.Equal(2, S.Posts.Count)
            End Using
        Finally
            ' A key of its own: the program's writes leave the one read above unusable under Mono.
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\DMM Tool")
                For i As Integer = 0 To Names.Length - 1
                    ' Values missing before the test are deleted, with False so that an absent
                    ' value raises no error; the others are written back.
                    If Saved(i) Is Nothing Then Key.DeleteValue(Names(i), False) Else Key.SetValue(Names(i), Saved(i))
                Next
            End Using
        End Try
    End Sub
End Class
