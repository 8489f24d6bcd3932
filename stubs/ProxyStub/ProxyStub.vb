''' <summary>
''' Stand-in for an HTTP proxy and the internet behind it, for the tests and the example: it forwards
''' nothing. On 127.0.0.1 it answers each request itself and closes the connection. Started with a
''' login and a password, it answers 407 to a request without their Proxy-Authorization Basic header;
''' otherwise 200 OK with a short body naming the URL that was asked for.
''' </summary>
Public Class ProxyStub

    Private ReadOnly _Listener As TcpListener
    Private ReadOnly _Auth As String

    Public Sub New(ByVal vintPort As Integer, Optional ByVal vstrLogin As String = Nothing, Optional ByVal vstrPassword As String = Nothing)
        If vstrLogin IsNot Nothing Then _Auth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(vstrLogin & ":" & vstrPassword))
        _Listener = New TcpListener(IPAddress.Loopback, vintPort)
        _Listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ReadOnly Property Port() As Integer
        Get
            Return CType(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Sub [Stop]()
        _Listener.Stop()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using client As TcpClient = _Listener.AcceptTcpClient()
                    Answer(client.GetStream())
                End Using
            Loop
        Catch ex As Exception
            ' Stop closes the listener, which ends the loop.
        End Try
    End Sub

    Private Sub Answer(ByVal stream As NetworkStream)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim strUrl As String = reader.ReadLine().Split(" "c)(1)
        Dim bAuthorized As Boolean = (_Auth Is Nothing)
        Dim strLine As String = reader.ReadLine()
        Do While Not String.IsNullOrEmpty(strLine)
            Dim i As Integer = strLine.IndexOf(":"c)
            If i > 0 AndAlso strLine.Substring(0, i).Trim.Equals("Proxy-Authorization", StringComparison.OrdinalIgnoreCase) _
               AndAlso strLine.Substring(i + 1).Trim = _Auth Then bAuthorized = True
            strLine = reader.ReadLine()
        Loop
        Dim strHead As String = "HTTP/1.1 200 OK"
        Dim strBody As String = "Stand-in proxy: " & strUrl
        If Not bAuthorized Then
            strHead = "HTTP/1.1 407 Proxy Authentication Required" & vbCrLf & "Proxy-Authenticate: Basic realm=""ProxyStub"""
            strBody = "Proxy authentication required"
        End If
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(strHead & vbCrLf & "Content-Type: text/plain" & vbCrLf &
            "Content-Length: " & strBody.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf & strBody)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary> ProxyStub PORT [LOGIN PASSWORD]: PORT 0 takes any free port. Runs until Enter or Ctrl+C. </summary>
    Shared Sub Main(ByVal args As String())
        Dim stub As New ProxyStub(CInt(args(0)), If(args.Length > 2, args(1), Nothing), If(args.Length > 2, args(2), Nothing))
        Console.WriteLine("Stand-in proxy on 127.0.0.1:" & stub.Port)
        ' Without a console (started in the background) it waits for Ctrl+C or kill.
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        stub.Stop()
    End Sub

End Class
