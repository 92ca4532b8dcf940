' Sends data to web servers by form POST and checks a server for a newer program version, with a
' console ping test alongside. GetSystemInfoCollection builds the name/value pairs that
' UpdateCheck posts. SendForm posts any such dictionary and folds success, HTTP errors and network
' failures into one string that starts with a status. UpdateCheck reads and writes
' Settings.LastUpdateCheck and Settings.LatestVersion. It contacts the server only when a day has
' passed or the caller forces it; otherwise it answers from the stored version.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Web
Imports System.Text


Namespace Core
  Friend NotInheritable Class Online
    ''' <summary>
    ''' The class has only shared members, and the private constructor keeps it from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Minimum whole days between unforced update checks. UpdateCheck adds it to the stored
    ''' last-check time.
    ''' </summary>
    Private Const UpdateCheckDays As Integer = 1

    Friend Shared Function GetSystemInfoCollection() As Dictionary(Of String, String)
      Dim d As New Dictionary(Of String, String)
      ' Keys are padded with spaces to ten characters so they line up when printed. The padding is
      ' sent as well, so UrlEncode turns "Product   " into "Product+++".
      d.Add("Product   ", "TelviZa DMM Tool")
      d.Add("Version   ", Version.ToString)
      If SelectedDevice Is Nothing Then
        d.Add("Device    ", "N/A")
      ElseIf App.Connection Is Nothing Then
        d.Add("Device    ", SelectedDevice.Model & " (Disconnected)")
      Else
        ' Takes the third dot-separated piece of the connection's ToString text; for example,
        ' "A.B.C.D" gives "C". Text with fewer than three pieces throws IndexOutOfRangeException.
        d.Add("Device    ", SelectedDevice.Model & " (" & App.Connection.ToString.Split("."c)(2) & ")")
      End If
      d.Add("Runtime   ", OS.RuntimeName)
      d.Add("System    ", OS.OperatingSystemName)
      d.Add("Language  ", OS.OperatingSystemLanguage)
      d.Add("Bitness   ", OS.BitWidth.ToString)
      d.Add("Cores     ", OS.CoreCount.ToString(ICul))
      d.Add("IsInWine  ", OS.IsInWine.ToString)
      d.Add("IsInVM    ", OS.IsInVM.ToString)
      ' Reading InstallGUID creates and stores a GUID on first use, so this call can write to the
      ' registry.
      d.Add("InstGUID  ", Global.TelviZa.Core.Settings.InstallGUID.ToString)
      Return d
    End Function


    ''' <summary>
    ''' On success it returns "200 OK", a line break and the body. On an HTTP error it returns
    ''' "&lt;code&gt; &lt;description&gt;", a line break and the body. When no response came back it
    ''' returns "500 " plus the exception message, and in any other case "500 Unknown Error". Errors
    ''' while creating or writing the request are outside the Try and reach the caller.
    ''' </summary>
    Friend Shared Function SendForm(ByVal FormData As Dictionary(Of String, String), ByVal Url As Uri) As String
      Dim Latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
      Dim UA As String = "TelviZa DMM Tool " & Version.ToString
      Dim req As HttpWebRequest
      Dim sb As New StringBuilder
      For Each Key As String In FormData.Keys
        ' UrlEncode emits only ASCII (spaces as "+", other bytes as %xx), so the Latin-1 bytes
        ' below match the characters one for one. For example, {"a b":"x"} yields "a+b=x&".
        sb.Append(HttpUtility.UrlEncode(Key) & "=" & HttpUtility.UrlEncode(FormData(Key)) & "&")
      Next
      ' Drops the trailing "&". An empty FormData leaves a length of 0, and Remove(-1, 1) then
      ' throws ArgumentOutOfRangeException.
      sb.Remove(sb.Length - 1, 1)
      ' The body ends with a line break, which is counted in ContentLength: "a+b=x" plus CrLf is 7
      ' bytes.
      sb.Append(CrLf)
      Dim data As Byte() = Latin1.GetBytes(sb.ToString())
      req = DirectCast(WebRequest.Create(Url), HttpWebRequest)
      req.UserAgent = UA
      req.Method = "POST"
      req.ContentLength = data.Length
      req.ContentType = "application/x-www-form-urlencoded"
      ' Uses one request per connection; the connection is not kept for reuse.
      req.KeepAlive = False
      Using stream As Stream = req.GetRequestStream()
        stream.Write(data, 0, data.Length)
      End Using
      Try
        Dim resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
        If resp.StatusCode = HttpStatusCode.OK Then
          ' Read to its end: a reply may come in parts, or chunked with no content length.
          Using reader As New StreamReader(resp.GetResponseStream, Latin1)
            Return "200 OK" & CrLf & reader.ReadToEnd()
          End Using
        End If
      Catch ex As System.Net.WebException
        ' Protocol errors such as 404 or 500 carry the server's response; timeouts and
        ' name-resolution failures leave it Nothing.
        Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
        If resp Is Nothing Then Return "500 " & ex.Message
        Using reader As New StreamReader(resp.GetResponseStream, Latin1)
          ' For example, a 404 gives "404 Not Found", a line break, then the error page body.
          Return CInt(resp.StatusCode) & " " & resp.StatusDescription & CrLf & reader.ReadToEnd()
        End Using
      Catch ex As Exception
        ' Any other failure is reported to the user and then falls through to the generic result
        ' below.
        MessageBox.Show(L("Online.ServerConnectionError.Message"), L("Online.ServerConnectionError.Head"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      End Try
      ' Also reached on a non-200 status that raised no exception.
      Return "500 Unknown Error"
    End Function

    Friend Shared Sub PingTestURI(ByVal uri As String)
      Dim pingSender As Ping = New Ping()
      Dim options As PingOptions = New PingOptions()

      ' The 14-byte ASCII payload built below is sent without fragmentation.
      options.DontFragment = True
      Dim data As String = "testdatastring"
      Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(data)
      ' Timeout in milliseconds; the Short widens to the Integer parameter of Ping.Send.
      Dim timeout As Short = 120
      Try
        Console.WriteLine("Pinging " & uri & " ...")
        Dim reply As PingReply = pingSender.Send(uri, timeout, buffer, options)
        If reply.Status = IPStatus.Success Then
          Console.WriteLine("Success:")
          Console.WriteLine("Address:" & vbTab & vbTab & reply.Address.ToString())
          Console.WriteLine("RoundTrip time:" & vbTab & reply.RoundtripTime & " ms")
          Console.WriteLine("Time to live:" & vbTab & reply.Options.Ttl)
          Console.WriteLine("Dont fragment:" & vbTab & reply.Options.DontFragment)
          Console.WriteLine("Buffer size:" & vbTab & reply.Buffer.Length)
        Else
          Console.WriteLine("Failure:")
          Console.WriteLine("Couldnt ping " & uri & " ...")
        End If
      Catch ex As Exception
        Console.WriteLine("Failure:")
        Console.WriteLine("Couldnt ping " & uri & " ...")
        Console.WriteLine(ex.ToString())
        ' Rethrows after logging, so callers still see the failure.
        Throw ex
      End Try
    End Sub

    ''' <summary>
    ''' Returns True when the running Version is lower than the latest known version. Any exception,
    ''' whether from the network or from parsing, shows a message and returns False.
    ''' </summary>
    Friend Shared Function UpdateCheck(ByVal Url As String, Optional ByVal ForcedUpdateCheck As Boolean = False) As Boolean
      Try
        Dim Latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
        Dim SystemInfo As Dictionary(Of String, String) = GetSystemInfoCollection()
        Dim Now As DateTime = DateTime.UtcNow
        ' Rate limit example: if the last check was at 10:00 UTC yesterday and it is now 09:00
        ' UTC, 23 hours is under the one-day span. The stored version is then compared without
        ' contacting the server.
        If Now < Settings.LastUpdateCheck.AddDays(UpdateCheckDays) And Not ForcedUpdateCheck Then Return Version < Settings.LatestVersion
        Dim sb As New System.Text.StringBuilder
        ' Same encoding as SendForm: padded keys, trailing "&" removed, CrLf appended.
        For Each Key As String In SystemInfo.Keys
          sb.Append(HttpUtility.UrlEncode(Key) & "=" & HttpUtility.UrlEncode(SystemInfo(Key)) & "&")
        Next
        sb.Remove(sb.Length - 1, 1)
        sb.Append(CrLf)
        Dim data As Byte() = Latin1.GetBytes(sb.ToString())
        Dim UA As String = "TelviZa DMM Tool " & Version.ToString

        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(Url), HttpWebRequest)
        req.UserAgent = UA
        req.Method = "POST"
        req.ContentLength = data.Length
        req.ContentType = "application/x-www-form-urlencoded"
        req.KeepAlive = False

        Using stream As Stream = req.GetRequestStream()
          stream.Write(data, 0, data.Length)
        End Using

        Dim resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
        If resp.StatusCode = HttpStatusCode.OK Then
          Dim result As String
          ' Reads with StreamReader's default encoding, unlike SendForm's Latin-1.
          Using reader As New StreamReader(resp.GetResponseStream())
            result = reader.ReadToEnd
          End Using
          ' For example, "1.2.3\r\n" becomes "1.2.3". The Version constructor throws on text not
          ' shaped like a version, which lands in the Catch.
          result = result.Trim(New Char() {" "c, Convert.ToChar(vbCr), Convert.ToChar(vbLf), Convert.ToChar(vbTab)})
          ' The time is stored only after a 200 reply, so any other status leaves the next call
          ' free to check again.
          Settings.LastUpdateCheck = DateTime.UtcNow
          Settings.LatestVersion = New Version(result)
        End If
        ' Only a forced check reports that nothing newer exists; automatic checks stay silent.
        If ForcedUpdateCheck And Version >= Settings.LatestVersion Then
          MessageBox.Show(L("Online.NoNewerVersionFound"), L("Online.UpdateSearchCompleted"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return Version < Settings.LatestVersion
      Catch ex As Exception
        MessageBox.Show(L("Online.SearchForNewerVersionFailed.Message"), L("Online.SearchForNewerVersionFailed.Head"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
      End Try
    End Function

  End Class
End Namespace
