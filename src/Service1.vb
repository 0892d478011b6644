' Runs as a Windows service that, once a day at a configured hour and minute, checks a list of
' network video recorders and writes an HTML status report. OnStart calls GetSettings, which fills
' the shared fields for the list file, output folder and run time; the timer starts only if that
' succeeds. Each tick compares the clock with the run time and, on a match, reads the recorder
' list and calls Build_htmldoc. For each recorder, Build_htmldoc sends a P2P-off request, then
' uses Check_NVR, which queries the device over digest-authenticated HTTP and turns its event
' status into semicolon-separated issue texts. These issues become rows spliced into a template
' file.
Imports NVR_report.NUI

Public Class Service1
    ''' <summary>
    ''' Path of the recorder list file; empty until GetSettings reads the third line of
    ''' settings.ini.
    ''' </summary>
    Dim filelist As String = ""
    Dim outputfolder As String = ""
    Dim firstrun As Boolean = True
    ''' <summary>
    ''' Kept as strings but compared with integer clock values in the timer handler through implicit
    ''' conversion; GetSettings overwrites both defaults.
    ''' </summary>
    Dim timetorunhour As String = "3"
    Dim timetorunminute As String = "0"
    Public WithEvents m_timer As New System.Timers.Timer()

    Protected Overrides Sub OnStart(ByVal args() As String)
        If GetSettings() = True Then
            ' The first tick comes after one second; the handler then takes over the interval.
            m_timer.Interval = 1000
            m_timer.Start()
        End If
    End Sub


    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub

    Public Sub m_timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_timer.Elapsed
        ' Stopping the timer while the handler runs keeps ticks from overlapping during a long
        ' report run.
        m_timer.Stop()
        m_timer.Interval = 10000

        ' The string settings are converted to numbers for the comparison, so "3" matches hour 3.
        ' Ticks every 10 seconds make sure the target minute is seen at least once.
        If timetorunhour = Date.Now.Hour And Date.Now.Minute = timetorunminute Then
            Dim nvrs As ArrayList = Getlistofnvrs(Me.filelist)
            Me.Build_htmldoc(nvrs, Me.outputfolder)

            ' After a run the next check waits four minutes, so later ticks inside the same
            ' matching minute cannot start a second report.
            m_timer.Interval = 240000
        End If

        m_timer.Start()
    End Sub

    ''' <summary>
    ''' Posts the body "p2p_support 0" to the device's P2P update page with digest credentials. It
    ''' returns the response body, or an empty string after logging any error.
    ''' </summary>
    Public Function SetP2POff(ByVal IP As String, ByVal user As String, ByVal pass As String) As String
        Try
            EventLog.WriteEntry("Setting P2P off on " + IP)
            Dim url As String = "http://" + IP + "/index.php/network/network_p2p_update"
            Dim data As String
            Dim buffer As Byte()
            Dim request As System.Net.HttpWebRequest 'Request object'
            'Create credential cache object'
            Dim networkCredentials As New System.Net.CredentialCache()

            'Create Uri object'
            Dim uriObject As New Uri(url)

            'Add credentials to the cache object'
            networkCredentials.Add(uriObject, "Digest", New _
            System.Net.NetworkCredential(user, pass))

            ' This setting is process-wide. It makes the POST send its body without waiting for a
            ' 100-Continue reply.
            System.Net.ServicePointManager.Expect100Continue = False
            'Create WebRequest object'
            request = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

            'Add credentials to the request'
            request.Credentials = networkCredentials
            Dim encoding As New System.Text.UTF8Encoding()
            data = "p2p_support 0"
            buffer = encoding.GetBytes(data)

            request.Method = "POST"

            request.ContentType = "application/x-www-form-urlencoded"

            ' add content-length that is the byte size of the request.
            request.ContentLength = buffer.Length

            Using requestStream As System.IO.Stream = request.GetRequestStream()

                'Write the data to the request stream.'
                requestStream.Write(buffer, 0, buffer.Length)


            End Using
            ' Build_htmldoc discards this result, so a failed request is visible only through the
            ' event log entry.
            Using webResponse As System.Net.WebResponse = request.GetResponse()
                Return New System.IO.StreamReader(webResponse.GetResponseStream()).ReadToEnd()
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("Error P2P " + ex.Message)
            Return String.Empty
        End Try
    End Function
    Function Getlistofnvrs(ByVal filelist As String) As ArrayList
        Dim nvrslist As New ArrayList
        Try

            Dim sr As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(filelist)

            Dim line As String = ""
            Do While (sr.EndOfStream = False)
                line = sr.ReadLine
                If line.Contains(",") Then
                    Dim splitted() As String
                    splitted = Split(line, ",")
                    If splitted.Count = 3 Then
                        If splitted(0) <> "" And splitted(1) <> "" And splitted(2) <> "" Then
                            nvrslist.Add(line)
                        End If
                    End If

                End If
            Loop
            sr.Close()

            Return nvrslist

        Catch ex As Exception
            Return nvrslist
        End Try
    End Function
    ''' <summary>
    ''' Before any rows are written, the template must supply at least 84 lines: 48 header lines
    ''' copied verbatim, a five-line row template and 31 footer lines. Lines two to four of the row
    ''' template carry the "XXX" placeholder for the device IP, the issue text and the timestamp.
    ''' </summary>
    Sub Build_htmldoc(ByVal nvrdetails As ArrayList, ByVal outputfolder As String)
        Dim reader As System.IO.StreamReader = Nothing
        Dim writer As System.IO.StreamWriter = Nothing
        Try
            ' 1. Open base file
            Call CopyDirectory(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\vendor", outputfolder + "\vendor")
            Call CopyDirectory(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\css", outputfolder + "\css")
            Call CopyDirectory(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\fonts", outputfolder + "\fonts")
            Call CopyDirectory(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\images", outputfolder + "\images")
            Call CopyDirectory(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\js", outputfolder + "\js")

            reader = My.Computer.FileSystem.OpenTextFileReader(System.IO.Path.GetDirectoryName(System.Environment.GetCommandLineArgs(0)) + "\indexbase.txt")

            ' Passing False overwrites any earlier Report.html instead of appending to it.
            writer = My.Computer.FileSystem.OpenTextFileWriter(outputfolder + "\Report.html", False)
            For i = 1 To 48
                writer.WriteLine(reader.ReadLine)
            Next

            Dim templine1 As String = reader.ReadLine
            Dim templine2 As String = reader.ReadLine
            Dim templine3 As String = reader.ReadLine
            Dim templine4 As String = reader.ReadLine
            Dim templine5 As String = reader.ReadLine
            Dim newline2 As String = ""
            Dim newline3 As String = ""
            Dim newline4 As String = ""
            Dim ip As String = ""
            Dim user As String = ""
            Dim password As String = ""
            Dim anyissues As Boolean = False
            ' Each entry is assumed to have three fields, which Getlistofnvrs guarantees. Any
            ' exception from the device checks ends the whole loop in the Catch below, leaving a
            ' partial report.
            For Each nvrline As String In nvrdetails
                Dim splitted() As String
                splitted = Split(nvrline, ",")
                ip = splitted(0)
                user = splitted(1)
                password = splitted(2)
                ' Set P2P off
                SetP2POff(ip, user, password)
                Dim issues As String = Check_NVR(ip, user, password)
                ' Issues found in event lines end with ";", so each non-empty piece becomes its
                ' own row. For example, "Has a lost harddisk;Has videoloss on camera: 2;" yields
                ' two rows.
                If issues.Contains(";") = True Then
                    Dim splittederror() As String
                    splittederror = Split(issues, ";")
                    For Each issue As String In splittederror
                        If issue <> "" Then
                            newline2 = templine2.Replace("XXX", ip)
                            newline3 = templine3.Replace("XXX", issue)
                            newline4 = templine4.Replace("XXX", Date.Now)
                            writer.WriteLine(templine1)
                            writer.WriteLine(newline2)
                            writer.WriteLine(newline3)
                            writer.WriteLine(newline4)
                            writer.WriteLine(templine5)
                        End If
                    Next
                    anyissues = True
                Else
                    ' Connection failures come back from Check_NVR without a ";", so they produce
                    ' a single row here.
                    If issues <> "" Then
                        newline2 = templine2.Replace("XXX", ip)
                        newline3 = templine3.Replace("XXX", issues)
                        newline4 = templine4.Replace("XXX", Date.Now)
                        writer.WriteLine(templine1)
                        writer.WriteLine(newline2)
                        writer.WriteLine(newline3)
                        writer.WriteLine(newline4)
                        writer.WriteLine(templine5)
                        anyissues = True
                    End If
                End If

            Next

            If anyissues = False Then
                ' One summary row appears only when no device reported anything. With four devices
                ' it reads "No errors found in any of the 4 NVRs", with an empty issue cell.
                newline2 = templine2.Replace("XXX", "No errors found in any of the " + nvrdetails.Count.ToString + " NVRs")
                newline3 = templine3.Replace("XXX", "")
                newline4 = templine4.Replace("XXX", Date.Now)
                writer.WriteLine(templine1)
                writer.WriteLine(newline2)
                writer.WriteLine(newline3)
                writer.WriteLine(newline4)
                writer.WriteLine(templine5)
            End If

            ' Copies the footer that follows the row template. If the template is shorter,
            ' ReadLine returns Nothing and empty lines are written.
            For i = 1 To 31
                writer.WriteLine(reader.ReadLine)
            Next

        Catch ex As Exception
            EventLog.WriteEntry("Error report " + ex.Message)
        Finally
            ' The Finally block closes both files whether or not an error occurred, which flushes
            ' the partial report to disk.
            If writer IsNot Nothing Then writer.Close()
            If reader IsNot Nothing Then reader.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Recursively copies a folder tree, creating destination folders as needed and overwriting
    ''' existing files. Every exception is swallowed, so an error stops copying the rest of that
    ''' folder without telling the caller.
    ''' </summary>
    Sub CopyDirectory(ByVal sourcePath As String, ByVal destinationPath As String)
        Try
            ' Copy a directory and its contents to a new location.
            Dim aFile As System.IO.FileSystemInfo
            Dim subDestinationPath As String
            Dim di As New System.IO.DirectoryInfo(sourcePath)
            If Not System.IO.Directory.Exists(destinationPath) Then
                System.IO.Directory.CreateDirectory(destinationPath)
            End If

            For Each aFile In di.GetFileSystemInfos
                subDestinationPath = System.IO.Path.Combine(destinationPath, aFile.Name)
                If TypeOf aFile Is System.IO.FileInfo Then
                    ' If aFile is a System.IO.FileInfo:

                    System.IO.File.Copy(aFile.FullName, subDestinationPath, True)
                Else
                    CopyDirectory(aFile.FullName, subDestinationPath)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a semicolon-terminated list of issue texts from the device's event status. It returns
    ''' an empty string when nothing is wrong, or a single message without ";" when the device
    ''' cannot be reached.
    ''' </summary>
    Public Function Check_NVR(ByVal ipaddress As String, ByVal user As String, ByVal password As String) As String
        Dim issuelist As String = ""
        ' Find out wheck for issues
        Dim getevents As String = CheckStatus(ipaddress, user, password)
        ' CheckStatus reports failure as "" for any error and as "01" when the error message
        ' mentions 404.
        If getevents = "" Then
            ' Does not respond
            issuelist = "No connection to NVR"
        ElseIf getevents = "01" Then
            ' Wrong protocol
            issuelist = "No connection to NVR, wrong protocol"
        Else
            Dim splittedlines() As String
            ' Each CR-separated segment is tested against the branches in order, and only the
            ' first matching branch applies to that segment.
            splittedlines = Split(getevents, vbCr)
            For Each newline As String In splittedlines
                If newline.Contains("SystemEvent.HDDFail=True") Then
                    ' Has a broken HDD
                    issuelist = issuelist + "Has problem with a disk harddisk;"
                ElseIf newline.Contains("Videoloss=True") Then
                    ' Has a videoloss
                    Dim camera As Integer = Int(Split(newline, ".")(1)) + 1
                    ' The camera number is the second dot-separated field plus one. For
                    ' "X.2.Videoloss=True" that gives 2 + 1 = 3. A non-numeric field throws, and
                    ' since nothing here catches it, the exception ends the report in
                    ' Build_htmldoc.
                    issuelist = issuelist + "Has videoloss on camera: " + camera.ToString + ";"
                ElseIf newline.Contains("HDDNone=True") Then
                    ' Has a lost harddisk
                    issuelist = issuelist + "Has a lost harddisk;"

                ElseIf newline.Contains("RecordingError=True") Then
                    ' Recording is not working
                    issuelist = issuelist + "Has problem with recording;"

                ElseIf newline.Contains("Recording=True") Then
                    ' Recording is stuck
                    issuelist = issuelist + "Has recording always on;"
                ElseIf newline.Contains("CPUFanError=True") Then
                    ' PSU Fan is not turning
                    issuelist = issuelist + "Has a broken CPU Fan;"
                ElseIf newline.Contains("NetworkCameraConnect=True") Then
                    'has a not connecting camera

                    Dim channel As Integer = Int(Split(newline, ".")(1))
                    ' The channel stays zero-based for the device query and is shown plus one in
                    ' the issue text.
                    Dim recordstatus As String = ""
                    recordstatus = CheckRecordingStatus(ipaddress, user, password, channel)
                    If recordstatus IsNot Nothing Then
                        ' The error values "" and "01" from CheckRecordingStatus do not contain
                        ' "TotalCount=0", so a failed query adds no issue.
                        If recordstatus.Contains("TotalCount=0") Then
                            issuelist = issuelist + "Has no recorded video on channel " + (channel + 1).ToString + ";"
                        End If
                    End If

                ElseIf newline.Contains("SystemEvent.HDDFail=False") Then
                ElseIf newline.Contains("Videoloss=False") Then
                ElseIf newline.Contains("HDDNone=False") Then
                ElseIf newline.Contains("RecordingError=False") Then
                Else
                    ' OK
                End If
            Next


        End If

        Return issuelist
    End Function
    Public Function CheckStatus(ByVal IP As String, ByVal Username As String, ByVal Password As String) As String
        ' Check what are the events
        Try
            ' The device is addressed over plain HTTP, and the digest handshake is done by
            ' NUI.DigestAuthFixer.
            Dim authenticator = New NUI.DigestAuthFixer("http://" + IP, Username, Password)
            Return authenticator.GrabResponse("/stw-cgi/eventstatus.cgi?msubmenu=eventstatus&action=check")

        Catch ex As Exception
            ' Telling a missing page apart from other failures depends only on the exception
            ' message containing "404".
            If ex.Message.Contains("404") Then
                Return "01"
            End If

            Return ""

        End Try
    End Function

    Public Function CheckRecordingStatus(ByVal IP As String, ByVal Username As String, ByVal Password As String, ByVal Channel As String) As String
        Try
            Dim authenticator = New NUI.DigestAuthFixer("http://" + IP, Username, Password)
            ' Asks for the timeline from midnight yesterday to midnight today, with "%20" encoding
            ' the space before the time. For a run on 2024-05-10, FromDate is 2024-05-09 00:00:00
            ' and ToDate is 2024-05-10 00:00:00. The integer channel passed in is converted to a
            ' string implicitly.
            Return authenticator.GrabResponse("/stw-cgi/recording.cgi?msubmenu=timeline&action=view&ChannelIDList=" + Channel + "&FromDate=" + Date.Now.AddDays(-1).ToString("yyyy-MM-dd") + "%2000:00:00&ToDate=" + Date.Now.ToString("yyyy-MM-dd") + "%2000:00:00")
        Catch ex As Exception
            If ex.Message.Contains("404") Then
                Return "01"
            End If

            Return ""
        End Try
    End Function

    Public Function GetSettings() As Boolean
        Dim answer As Boolean = False
        Dim SR As System.IO.StreamReader = Nothing
        Try
            ' Settings are kept in a fixed folder under the machine-wide application data folder.
            ' The folder is created if needed, but settings.ini itself must already exist or the
            ' function returns False.
            Dim dataFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\ElveVio_NVRStatus"
            If Not IO.Directory.Exists(dataFolder) Then
                IO.Directory.CreateDirectory(dataFolder)
            End If
            SR = My.Computer.FileSystem.OpenTextFileReader(dataFolder + "\settings.ini")
            Dim line As String = ""
            Dim zeit As Date = Nothing
            line = SR.ReadLine
            ' The first line must contain "1.0.0". The next three lines are the list file path,
            ' the output folder and a time of day.
            If line.Contains("1.0.0") Then
                Me.filelist = SR.ReadLine
                Me.outputfolder = SR.ReadLine
                ' The implicit conversion from String to Date throws on unparseable text, which
                ' makes the function return False and keeps the service idle.
                zeit = SR.ReadLine
            End If
            ' If the version line did not match, zeit keeps its default of midnight, so the run
            ' time becomes 0:00 and the function still returns True.
            Me.timetorunhour = zeit.Hour
            Me.timetorunminute = zeit.Minute

            answer = True


        Catch ex As Exception
            answer = False

        Finally
            If SR IsNot Nothing Then SR.Close()
        End Try
        Return answer
    End Function

End Class
