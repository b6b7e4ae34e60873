' Stand-in for the two web services that Dorbevio calls and that can't be had here: the
' Dorbevio.Net session relay (ChatPost/ChatGet, MainWindow.ChatTransport.vb) and the update page
' date.htm (GetUpdate, MainModule.DatabaseStartup.vb). Each relay path keeps the last command posted to it
' ("command=<text>", as ChatPost sends it) and answers it on GET; GET /date.htm answers with the
' file date.htm beside this program, whose "***MM/dd/yyyy" is the date of the latest version.
' Start: WebServices.exe [prefix], default http://localhost:8080/. Point Dorbevio at it in
' Dorbevio2.exe.config: RelayAddress = <prefix>prod/dancefloors/, UpdatePage = <prefix>date.htm.
Imports System.IO
Imports System.Net
Imports System.Text

Module WebServices

    Sub Main(args As String())
        Dim Prefix As String = If(args.Length > 0, args(0), "http://localhost:8080/")
        Dim DatePage As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "date.htm")
        Dim Commands As New Dictionary(Of String, String)
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Console.WriteLine("Dorbevio web services at " & Prefix & " (date page: " & DatePage & ")")
        Do
            Dim Ctx As HttpListenerContext = Listener.GetContext()
            Dim Req As HttpListenerRequest = Ctx.Request
            Dim Key As String = Req.Url.AbsolutePath
            Dim Answer As String = ""
            Ctx.Response.StatusCode = 200
            If Req.HttpMethod = "POST" Then
                Using Reader As New StreamReader(Req.InputStream, Req.ContentEncoding)
                    Answer = Reader.ReadToEnd()
                End Using
                If Answer.StartsWith("command=") Then Answer = Answer.Substring(8)
                Commands(Key) = Answer
                Console.WriteLine("POST " & Key & " " & Answer)
            ElseIf Key.EndsWith("/date.htm") Then
                If File.Exists(DatePage) Then Answer = File.ReadAllText(DatePage) Else Ctx.Response.StatusCode = 404
            ElseIf Not Commands.TryGetValue(Key, Answer) Then
                Answer = ""
            End If
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Answer)
            Ctx.Response.ContentType = If(Key.EndsWith(".htm"), "text/html", "text/plain") & "; charset=utf-8"
            Ctx.Response.ContentLength64 = Bytes.Length
            Ctx.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Ctx.Response.Close()
        Loop
    End Sub

End Module
