' Stand-in for the servers behind Core/Online.vb (feedback, bug report, troubleshoot report and update
' check), which can't be had here. It listens on http://127.0.0.1:<port>/, keeps each posted form as a
' file in <folder>, answers a post to a path ending in DMMTool.php with <version> and any other post
' with the name of the file it kept. With a fourth argument, e.g. "503 Service Unavailable", it answers
' every post with that status.
' Usage: mono OnlineServer.exe <port> <folder> <version> [status]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module OnlineServer
    Sub Main(ByVal args As String())
        Dim Folder As String = args(1)
        Dim Status As String = If(args.Length > 3, args(3), "200 OK")
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Directory.CreateDirectory(Folder)
        Listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Dim Count As Integer = Directory.GetFiles(Folder).Length
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                ' The head ends at the first empty line; the body is Content-Length bytes.
                Dim Head As New StringBuilder
                Do Until Head.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim b As Integer = Stream.ReadByte()
                    If b < 0 Then Exit Do
                    Head.Append(ChrW(b))
                Loop
                Dim Lines As String() = Head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If Lines.Length = 0 Then Continue Do
                Dim Length As Integer = 0
                For Each Line As String In Lines
                    If Line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then Length = CInt(Line.Substring(15).Trim())
                    If Line.Equals("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) Then Send(Stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Next
                Dim Body(Length - 1) As Byte
                Dim Got As Integer = 0
                While Got < Length
                    Dim n As Integer = Stream.Read(Body, Got, Length - Got)
                    If n = 0 Then Exit While
                    Got += n
                End While

                ' The kept file: the request head, then each form field decoded on its own line.
                Dim Path As String = Lines(0).Split(" "c)(1)
                Count += 1
                Dim Name As String = Count.ToString("0000") & "-" & Path.Substring(Path.LastIndexOf("/"c) + 1) & ".txt"
                Dim Text As New StringBuilder(Head.ToString())
                For Each Field As String In Encoding.ASCII.GetString(Body, 0, Got).TrimEnd().Split("&"c)
                    Dim Pair As String() = Field.Split("="c)
                    Text.AppendLine(WebUtility.UrlDecode(Pair(0)) & " = " & WebUtility.UrlDecode(If(Pair.Length > 1, Pair(1), "")))
                Next
                File.WriteAllText(IO.Path.Combine(Folder, Name), Text.ToString())

                Dim Answer As String = If(Path.EndsWith("DMMTool.php"), args(2), Name)
                Send(Stream, "HTTP/1.1 " & Status & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & Encoding.UTF8.GetByteCount(Answer) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & Answer)
                Console.WriteLine(Lines(0) & " -> " & Status & ", kept " & Name)
            End Using
        Loop
    End Sub

    Private Sub Send(ByVal Stream As Stream, ByVal Text As String)
        Dim Data As Byte() = Encoding.UTF8.GetBytes(Text)
        Stream.Write(Data, 0, Data.Length)
    End Sub
End Module
