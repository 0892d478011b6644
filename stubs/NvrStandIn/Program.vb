''' <summary>
''' Stand-in for one network video recorder, for running and testing the NVRStatus service without the
''' device. Usage: mono NvrStandIn.exe port user password statefile
''' It listens on http://127.0.0.1:port/ and checks HTTP Digest (MD5, qop=auth) on every request.
''' GET  /stw-cgi/eventstatus.cgi                    the event lines, CRLF between them
''' GET  /stw-cgi/recording.cgi?ChannelIDList=N&FromDate=...&ToDate=...
'''                                                  TotalCount=k, the recordings of channel N that start in the window
''' POST /index.php/network/network_p2p_update       body "p2p_support V" sets the P2P setting and saves it
''' any other path                                   404
''' The state file is plain text, one item a line:
'''   event Name=Value                    e.g. event SystemEvent.HDDFail=True
'''   recording N yyyy-MM-dd HH:mm:ss     a recording on channel N and its start
'''   p2p V                               the P2P setting (1 on, 0 off)
''' </summary>
Module Program
    Const Realm As String = "NVR stand-in"
    Dim user As String
    Dim password As String
    Dim stateFile As String
    ReadOnly nonce As String = Guid.NewGuid().ToString("N")

    Sub Main(ByVal args() As String)
        user = args(1)
        password = args(2)
        stateFile = args(3)
        Dim listener As New System.Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" + args(0) + "/")
        listener.Start()
        Console.WriteLine("NVR stand-in listening on port " + args(0))
        Do
            Dim context As System.Net.HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine("Error: " + ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Sub Answer(ByVal context As System.Net.HttpListenerContext)
        Dim request As System.Net.HttpListenerRequest = context.Request
        Dim body As String = New System.IO.StreamReader(request.InputStream).ReadToEnd()
        If Not Authorized(request) Then
            context.Response.StatusCode = 401
            context.Response.AddHeader("WWW-Authenticate", "Digest realm=""" + Realm + """, nonce=""" + nonce + """, qop=""auth""")
            Return
        End If

        Dim state As List(Of String) = System.IO.File.ReadAllLines(stateFile).ToList()
        Dim reply As String
        If request.HttpMethod = "GET" And request.Url.AbsolutePath = "/stw-cgi/eventstatus.cgi" Then
            reply = String.Join(vbCrLf, From line In state Where line.StartsWith("event ") Select line.Substring(6))
        ElseIf request.HttpMethod = "GET" And request.Url.AbsolutePath = "/stw-cgi/recording.cgi" Then
            Dim fromDate As Date = Date.ParseExact(request.QueryString("FromDate"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Dim toDate As Date = Date.ParseExact(request.QueryString("ToDate"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Dim count As Integer = 0
            For Each line As String In state.Where(Function(l) l.StartsWith("recording "))
                Dim fields() As String = line.Split(New Char() {" "c}, 3)
                Dim start As Date = Date.ParseExact(fields(2), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                If fields(1) = request.QueryString("ChannelIDList") And start >= fromDate And start < toDate Then
                    count += 1
                End If
            Next
            reply = "TotalCount=" + count.ToString()
        ElseIf request.HttpMethod = "POST" And request.Url.AbsolutePath = "/index.php/network/network_p2p_update" Then
            Dim fields() As String = body.Split(" "c)
            If fields.Length <> 2 Or fields(0) <> "p2p_support" Then
                context.Response.StatusCode = 400
                Return
            End If
            state.RemoveAll(Function(l) l.StartsWith("p2p "))
            state.Add("p2p " + fields(1))
            System.IO.File.WriteAllLines(stateFile, state)
            Console.WriteLine("P2P set to " + fields(1))
            reply = "p2p_support=" + fields(1)
        Else
            context.Response.StatusCode = 404
            Return
        End If

        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(reply)
        context.Response.ContentType = "text/plain"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Checks the request's Digest Authorization against user, password and this run's nonce.</summary>
    Function Authorized(ByVal request As System.Net.HttpListenerRequest) As Boolean
        Dim header As String = request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Digest ") Then
            Return False
        End If
        Dim fields As New Dictionary(Of String, String)
        For Each found As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(header, "(\w+)=(?:""([^""]*)""|([^,\s]*))")
            fields(found.Groups(1).Value.ToLowerInvariant()) = found.Groups(2).Value + found.Groups(3).Value
        Next
        For Each name As String In {"username", "realm", "nonce", "uri", "response", "qop", "nc", "cnonce"}
            If Not fields.ContainsKey(name) Then
                Return False
            End If
        Next
        If fields("username") <> user Or fields("realm") <> Realm Or fields("nonce") <> nonce Or fields("qop") <> "auth" Or fields("uri") <> request.RawUrl Then
            Return False
        End If
        Dim ha1 As String = Md5Hex(user + ":" + Realm + ":" + password)
        Dim ha2 As String = Md5Hex(request.HttpMethod + ":" + fields("uri"))
        Return fields("response") = Md5Hex(ha1 + ":" + nonce + ":" + fields("nc") + ":" + fields("cnonce") + ":auth:" + ha2)
    End Function

    Function Md5Hex(ByVal text As String) As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Module
