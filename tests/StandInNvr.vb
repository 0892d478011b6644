''' <summary>
''' Test helper: runs one stand-in NVR (stubs/NvrStandIn) on a free loopback port with the given state
''' lines, user "admin" and password "secret"; disposing it stops the stand-in.
''' </summary>
Friend Class StandInNvr
    Implements IDisposable

    Public ReadOnly Address As String
    Public ReadOnly StateFile As String = System.IO.Path.GetTempFileName()
    Private ReadOnly standIn As Process

    Public Sub New(ByVal ParamArray state() As String)
        System.IO.File.WriteAllLines(StateFile, state)
        Dim port As Integer = FreePort()
        Address = "127.0.0.1:" + port.ToString()
        Dim exe As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NvrStandIn.exe")
        standIn = Process.Start(New ProcessStartInfo("mono", """" + exe + """ " + port.ToString() + " admin secret """ + StateFile + """") With {.UseShellExecute = False})
        ' Polls a TCP connect every 200 ms. Once the 20 seconds have passed, the When filter no
        ' longer matches and the SocketException escapes the constructor.
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do
            Try
                Using client As New System.Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As System.Net.Sockets.SocketException When Date.Now < deadline
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 lets the system choose a free loopback port. The value is returned through the
        ' function name, and the listener is stopped so the caller can bind that port.
        FreePort = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Kill()
        standIn.WaitForExit()
    End Sub
End Class
