Imports Xunit

Public Class HealthCheckTests

    <Fact>
    Public Sub CheckNvrReportsEveryFaultNumberedFromOne()
        Dim yesterdayNoon As String = Date.Today.AddDays(-1).AddHours(12).ToString("yyyy-MM-dd HH:mm:ss")
        Dim twoDaysAgo As String = Date.Today.AddDays(-2).AddHours(12).ToString("yyyy-MM-dd HH:mm:ss")
        Using nvr As New StandInNvr("event SystemEvent.HDDFail=True", "event Channel.0.Videoloss=True", "event Channel.1.Videoloss=False",
                                    "event SystemEvent.HDDNone=True", "event Channel.0.RecordingError=True", "event Channel.2.Recording=True",
                                    "event SystemEvent.CPUFanError=True", "event Channel.3.NetworkCameraConnect=True", "event Channel.4.NetworkCameraConnect=True",
                                    "recording 3 " + twoDaysAgo, "recording 4 " + yesterdayNoon, "p2p 1")
            ' Only events set to True give messages, in the order of the state lines, and
            ' Channel.0 is reported as camera 1. Going by the expected text, Channel.3, whose only
            ' recording is two days old, is reported as channel 4, while Channel.4's recording
            ' from yesterday keeps it out.
            Assert.Equal("Has problem with a disk harddisk;Has videoloss on camera: 1;Has a lost harddisk;Has problem with recording;" +
                         "Has recording always on;Has a broken CPU Fan;Has no recorded video on channel 4;",
                         New Service1().Check_NVR(nvr.Address, "admin", "secret"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordAndMissingPathFail()
        Using nvr As New StandInNvr("event SystemEvent.HDDFail=True", "p2p 1")
            ' A rejected login comes back from Check_NVR as this text, not as an exception.
            Assert.Equal("No connection to NVR", New Service1().Check_NVR(nvr.Address, "admin", "wrong"))
            Dim missing As System.Net.WebException = Assert.Throws(Of System.Net.WebException)(
                Function() New NUI.DigestAuthFixer("http://" + nvr.Address, "admin", "secret").GrabResponse("/stw-cgi/missing.cgi"))
            Assert.Contains("404", missing.Message)
        End Using
    End Sub

End Class
