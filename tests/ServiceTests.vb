Imports Xunit

''' <summary>
''' The service as stubs/start-service.sh runs it, and the rules its start rests on. These tests share
''' settings.ini, so they stay in this one class and run one after another.
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' This folder holds indexbase.txt and is passed to start-service.sh as its argument.
    ''' </summary>
    Private ReadOnly serviceFolder As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub DailyRunWritesReportAndTurnsP2POff()
        Using faulty As New StandInNvr("event SystemEvent.HDDFail=True", "event Channel.1.Videoloss=True", "p2p 1"),
              healthy As New StandInNvr("event SystemEvent.HDDFail=False", "p2p 1")
            ' The port is free and nothing listens on it, so this NVR can only fail to connect.
            Dim dead As String = "127.0.0.1:" + StandInNvr.FreePort().ToString()
            Dim output As String = RunService(faulty.Address + ",admin,secret", healthy.Address + ",admin,secret", dead + ",admin,secret")

            Dim template() As String = IO.File.ReadAllLines(IO.Path.Combine(serviceFolder, "indexbase.txt"))
            Dim report() As String = IO.File.ReadAllLines(IO.Path.Combine(output, "Report.html"))
            Assert.Equal(template.Take(48), report.Take(48))
            Assert.Equal(template.Skip(53), report.Skip(report.Length - 31))
            ' The healthy NVR adds no row. The faulty one adds a row for each issue, and the
            ' unreachable one adds one row.
            Assert.Equal({faulty.Address, "Has problem with a disk harddisk", faulty.Address, "Has videoloss on camera: 2", dead, "No connection to NVR"}, Rows(report))
            Assert.True(IO.File.Exists(IO.Path.Combine(output, "css", "report.css")))
            ' Each reachable NVR, faulty or not, received the P2P-off post that rewrote its state
            ' file.
            Assert.Contains("p2p 0", IO.File.ReadAllLines(faulty.StateFile))
            Assert.Contains("p2p 0", IO.File.ReadAllLines(healthy.StateFile))

            output = RunService(healthy.Address + ",admin,secret")
            ' With no faults at all, the report holds a single row with this message and an empty
            ' second cell.
            Assert.Equal({"No errors found in any of the 1 NVRs", ""}, Rows(IO.File.ReadAllLines(IO.Path.Combine(output, "Report.html"))))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsNeedARunTimeAndNvrLinesNeedThreeFields()
        ' A run time in HH:mm form is accepted, and text that is not a time makes GetSettings
        ' return False.
        WriteSettings("NVRStatus 1.0.0", "/nvrs.txt", "/report", "03:00")
        Assert.True(New Service1().GetSettings())
        WriteSettings("NVRStatus 1.0.0", "/nvrs.txt", "/report", "not a time")
        Assert.False(New Service1().GetSettings())

        Dim list As String = IO.Path.GetTempFileName()
        ' Of these six lines, only the two with exactly three fields and no empty field are
        ' expected back.
        IO.File.WriteAllLines(list, {"nvr1,admin,pass", "nvr2,admin", "nvr3,admin,pa,ss", "nvr4,,pass", "nvr5", "nvr6,user,pw"})
        Assert.Equal({"nvr1,admin,pass", "nvr6,user,pw"}, New Service1().Getlistofnvrs(list).Cast(Of String)())
    End Sub

    ''' <summary>Starts the service with a run time of the current minute, waits for its report and stops it.</summary>
    Private Function RunService(ByVal ParamArray nvrs() As String) As String
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim output As String = IO.Path.Combine(work, "report")
        IO.Directory.CreateDirectory(output)
        IO.File.WriteAllLines(IO.Path.Combine(work, "nvrs.txt"), nvrs)
        ' The run time is written as the current minute. Starting before second 45 leaves at least
        ' 15 seconds for the service to start within that same minute, and otherwise the loop
        ' waits for the next minute.
        Do While Date.Now.Second >= 45
            Threading.Thread.Sleep(1000)
        Loop
        WriteSettings("NVRStatus 1.0.0", IO.Path.Combine(work, "nvrs.txt"), output, Date.Now.ToString("HH:mm"))

        ' The stubs folder is reached by going four levels up from the test output folder.
        Dim script As String = IO.Path.Combine(serviceFolder, "..", "..", "..", "..", "stubs", "start-service.sh")
        Dim service As Process = Process.Start(New ProcessStartInfo("bash", """" + script + """ """ + serviceFolder + """") With {.UseShellExecute = False})
        Try
            Dim report As String = IO.Path.Combine(output, "Report.html")
            Dim deadline As Date = Date.Now.AddSeconds(90)
            ' Waits until the closing tag is present, because the file can exist while it is still
            ' being written. After 90 seconds, Assert.True fails the test.
            Do Until IO.File.Exists(report) AndAlso IO.File.ReadAllText(report).Contains("</html>")
                Assert.True(Date.Now < deadline, "no Report.html within 90 s")
                Threading.Thread.Sleep(500)
            Loop
        Finally
            ' SIGTERM, so that mono-service stops the service and removes its lock file.
            Process.Start("kill", service.Id.ToString()).WaitForExit()
            ' Waiting for the exit keeps the next run's settings write and service start from
            ' overlapping this one.
            service.WaitForExit()
        End Try
        Return output
    End Function

    Private Shared Sub WriteSettings(ByVal ParamArray lines() As String)
        Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElveVio_NVRStatus")
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllLines(IO.Path.Combine(folder, "settings.ini"), lines)
    End Sub

    ''' <summary>The NVR and issue cells of the report's rows, in order.</summary>
    Private Shared Function Rows(ByVal report() As String) As String()
        Dim cells As New List(Of String)
        ' Rows start at index 48, five lines each, and the NVR and issue cells sit at offsets 1
        ' and 2. For example, two rows make 48 + 10 + 31 = 89 lines, so the loop runs 48 To 57 and
        ' visits 48 and 53.
        For row As Integer = 48 To report.Length - 32 Step 5
            cells.Add(report(row + 1).Replace("<td>", "").Replace("</td>", ""))
            cells.Add(report(row + 2).Replace("<td>", "").Replace("</td>", ""))
        Next
        Return cells.ToArray()
    End Function
End Class
