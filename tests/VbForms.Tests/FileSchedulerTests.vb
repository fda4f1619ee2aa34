Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports JalreTia
Imports Xunit

''' <summary>
''' The file scheduler (045) run once (MANUAL) from a server section, against Debian's aiosmtpd
''' (a maildir) and pyftpdlib (stubs/servers/ftpnlst.py) on free 127.0.0.1 ports.
''' </summary>
<Collection("Host")>
Public Class FileSchedulerTests
    ''' <summary>
    ''' The type name NewServer uses to pick the file scheduler for each server below.
    ''' </summary>
    Const TypeName As String = "WarehousePro File Scheduler"

    <Fact>
    Public Sub Smtp_ZipsTheFilesAndMailsTheArchive()
        Dim work As String = NewFolder()
        Dim folder As String = Path.Combine(work, "out")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "first file")
        File.WriteAllText(Path.Combine(folder, "b.txt"), "second file")
        Dim port As Integer = FreePort()
        ' The Mailbox handler stores each received message as a file under work/mail, in its new
        ' folder, which the test reads below.
        Dim smtp As Process = Run("-m aiosmtpd -n -l 127.0.0.1:" & port & " -c aiosmtpd.handlers.Mailbox " & Path.Combine(work, "mail"), port)
        Try
            RunOnce(Sub(s)
                        s.Interface = Interfaces.SMTP
                        ' For SMTP the HTTP address and port fields carry the mail server's
                        ' address and port.
                        s.HTTPAddress = "127.0.0.1"
                        s.HTTPPort = port
                        s.MailFrom = "scheduler@shop.test"
                        s.MailTo = "office@shop.test"
                        ' Only *.txt files are taken; BoolOption0 set packs them into one zip
                        ' before sending, as this test and the empty-mask one expect, while the
                        ' FTP upload without it sends each file alone.
                        s.StringOption0 = "*.txt"
                        s.BoolOption0 = True
                        s.OptionList = "Upload;"
                    End Sub, folder)

            Dim mails As String() = Directory.GetFiles(Path.Combine(work, "mail", "new"))
            Assert.Single(mails)
            ' Entries sorts by entry name, so a.txt comes before b.txt.
            Dim zip As Byte() = Attachment(File.ReadAllText(mails(0)), ".zip")
            Assert.Equal(New String() {"first file", "second file"}, Entries(zip))
            ' The sources went into the archive, and the archive was moved to ARCHIVE once mailed.
            Assert.Empty(Directory.GetFiles(folder))
            Assert.Single(Directory.GetFiles(Path.Combine(folder, "ARCHIVE"), "Upload_*.zip"))
        Finally
            smtp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Ftp_UploadsTheMatchingFilesToTheSetPort()
        Dim work As String = NewFolder()
        Dim folder As String = Path.Combine(work, "out")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "sales1.csv"), "1;bread;2")
        File.WriteAllText(Path.Combine(folder, "sales2.csv"), "2;milk;3")
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "stays")
        Dim home As String = Path.Combine(work, "ftp")
        Dim port As Integer = FreePort()
        Dim ftp As Process = Run(FtpServer(port, home), port)
        Try
            RunOnce(Sub(s)
                        UseFtpStandIn(s, port)
                        s.StringOption0 = "*.csv"
                        s.OptionList = "Upload;"
                    End Sub, folder)

            Assert.Equal("1;bread;2", File.ReadAllText(Path.Combine(home, "sales1.csv")))
            Assert.Equal("2;milk;3", File.ReadAllText(Path.Combine(home, "sales2.csv")))
            ' notes.txt fails the *.csv mask, so it is neither uploaded nor moved.
            Assert.False(File.Exists(Path.Combine(home, "notes.txt")))
            ' Without the zip option each uploaded file is moved to ARCHIVE as it is.
            Assert.Equal(2, Directory.GetFiles(Path.Combine(folder, "ARCHIVE")).Length)
            Assert.Equal(New String() {"notes.txt"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).ToArray())
        Finally
            ftp.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' An empty mask takes every file (*.*), also for the archive, and the zipped sources are deleted.
    ''' </summary>
    <Fact>
    Public Sub EmptyMask_ArchivesEveryFileAndUploadsOneZip()
        Dim work As String = NewFolder()
        Dim folder As String = Path.Combine(work, "out")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.xml"), "<a/>")
        File.WriteAllText(Path.Combine(folder, "b.csv"), "b;1")
        Dim home As String = Path.Combine(work, "ftp")
        Dim port As Integer = FreePort()
        Dim ftp As Process = Run(FtpServer(port, home), port)
        Try
            RunOnce(Sub(s)
                        UseFtpStandIn(s, port)
                        s.StringOption0 = ""
                        s.BoolOption0 = True
                        s.OptionList = "Upload;"
                    End Sub, folder)

            ' One file only: the whole folder went up as a single Upload_ archive.
            Dim uploaded As String() = Directory.GetFiles(home)
            Assert.Single(uploaded)
            Assert.StartsWith("Upload_", Path.GetFileName(uploaded(0)))
            Assert.Equal(New String() {"<a/>", "b;1"}, Entries(File.ReadAllBytes(uploaded(0))))
            ' GetFiles lists no subfolders, so this checks only that the zipped sources are gone.
            Assert.Empty(Directory.GetFiles(folder))
        Finally
            ftp.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Download: the files the FTP listing names (its lines end in CRLF) are fetched under those names and deleted on
    ''' the server, then archived together into ARCHIVE.
    ''' </summary>
    <Fact>
    Public Sub Ftp_DownloadsTheListedFilesUnderTheirNamesAndArchivesThem()
        Dim work As String = NewFolder()
        Dim folder As String = Path.Combine(work, "in")
        Directory.CreateDirectory(folder)
        Dim home As String = Path.Combine(work, "ftp")
        Directory.CreateDirectory(home)
        File.WriteAllText(Path.Combine(home, "orders1.csv"), "1;bread;2")
        File.WriteAllText(Path.Combine(home, "orders2.csv"), "2;milk;3")
        Dim port As Integer = FreePort()
        Dim ftp As Process = Run(FtpServer(port, home), port)
        Try
            RunOnce(Sub(s)
                        UseFtpStandIn(s, port)
                        s.StringOption0 = "*.csv"
                        s.OptionList = "Download;"
                    End Sub, folder)

            Assert.Empty(Directory.GetFiles(home))
            ' GetFiles has no set order, so names are sorted before comparing.
            Assert.Equal(New String() {"orders1.csv", "orders2.csv"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
            ' Single fails if the pass made no Download_ archive or more than one.
            Dim zip As String = Directory.GetFiles(Path.Combine(folder, "ARCHIVE"), "Download_*.zip").Single()
            Assert.Equal(New String() {"1;bread;2", "2;milk;3"}, Entries(File.ReadAllBytes(zip)))
        Finally
            ftp.Kill()
        End Try
    End Sub

    ''' <summary>A pass that fails (no sender address to mail from) leaves the scheduler waiting for its next time.</summary>
    <Fact>
    Public Sub AFailedPass_LeavesTheSchedulerReadyForItsNextTime()
        Dim folder As String = Path.Combine(NewFolder(), "out")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "first file")
        Dim server As DeviceServer = HostFixture.NewServer("Files", TypeName,
            Sub(s)
                ' The first run time is two seconds after now, so the pass starts soon after
                ' StartServer; MailFrom is left unset.
                s.StartTypeGetData = StartTypes.EveryDayAtExactTime
                s.TimeToGetData = Date.Now.AddSeconds(2)
                s.GlobalExchangeFolder = folder
                s.Interface = Interfaces.SMTP
                s.OptionList = "Upload;"
            End Sub)
        GlobalData.ServerManager.StartServer(server.ServerId)
        Try
            ' A change of the server's message marks the end of the pass; the message itself is
            ' not checked.
            Dim started As String = server.ServerMessage
            Assert.True(HostFixture.WaitUntil(Function() server.ServerMessage <> started, 20))
            ' Enabled again and still started means the failure did not stop the server.
            Assert.True(HostFixture.WaitUntil(Function() server.ServerActiveState = ServerActiveState.Enabled, 5))
            Assert.True(server.Started)
        Finally
            ' Unlike the servers RunOnce starts, this one keeps running, so it is stopped here.
            server.StopWorking()
        End Try
    End Sub

    ''' <summary>
    ''' Applies the common settings first and the test's own last, so a test may override them, then
    ''' starts the server and waits up to 60 seconds for the MANUAL pass to end with the server
    ''' stopped; the outcome is judged only from the files afterwards.
    ''' </summary>
    Private Shared Sub RunOnce(settings As Action(Of ServerSectionConfig), folder As String)
        Dim server As DeviceServer = HostFixture.NewServer("Files", TypeName,
            Sub(s)
                s.StartTypeGetData = StartTypes.MANUAL
                s.GlobalExchangeFolder = folder
                settings(s)
            End Sub)
        GlobalData.ServerManager.StartServer(server.ServerId)
        Assert.True(HostFixture.WaitUntil(Function() Not server.Started, 60))
    End Sub

    Private Shared Function NewFolder() As String
        ' A fresh folder under the temp path, named uc045 plus eight hex characters; it is not
        ' removed afterwards.
        Dim work As String = Path.Combine(Path.GetTempPath(), "uc045" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(work)
        Return work
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>The settings that send to the FTP stand-in on the port.</summary>
    Private Shared Sub UseFtpStandIn(s As ServerSectionConfig, port As Integer)
        s.Interface = Interfaces.FTP
        s.FTPServerAddress = "127.0.0.1"
        s.FTPServerPort = port.ToString()
        s.UserLogin = "ucftp"
        s.UserPassword = "ucsecret"
    End Sub

    Private Shared Function FtpServer(port As Integer, home As String) As String
        ' The repository root is taken as the parent of the test binaries' folder, where the stubs
        ' folder lives.
        Dim repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        ' Arguments are space-separated: script, port, home folder, login and password.
        Return Path.Combine(repo, "stubs", "servers", "ftpnlst.py") & " " & port & " " & home & " ucftp ucsecret"
    End Function

    ''' <summary>Starts Debian's python3 with the arguments and waits for the port to answer.</summary>
    Private Shared Function Run(args As String, port As Integer) As Process
        ' The shell is bypassed so python3 starts as a child process the test can kill.
        Dim p As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", args) With {.UseShellExecute = False})
        ' The wait's result is not checked; a server that never answers within 20 seconds shows as
        ' failures of the later steps.
        HostFixture.WaitUntil(Function()
                                  Try
                                      ' A successful connect means the server listens; until then
                                      ' the connect throws SocketException.
                                      Using c As New TcpClient("127.0.0.1", port)
                                          Return True
                                      End Using
                                  Catch ex As SocketException
                                      Return False
                                  End Try
                              End Function, 20)
        Return p
    End Function

    ''' <summary>The body of the MIME part whose file name ends with the extension, decoded.</summary>
    Private Shared Function Attachment(mail As String, extension As String) As Byte()
        ' Line ends become LF and folded header lines, those starting with a tab or space, are
        ' joined, so a file name split over header lines still matches Contains.
        Dim unfolded As String = mail.Replace(vbCrLf, vbLf).Replace(vbLf & vbTab, " ").Replace(vbLf & " ", " ")
        ' MIME boundary lines start with "--", so splitting there gives pieces that each hold one
        ' part's headers and body; pieces without a blank line are skipped.
        For Each part As String In unfolded.Split(New String() {"--"}, StringSplitOptions.None)
            Dim split As Integer = part.IndexOf(vbLf & vbLf)
            If split < 0 Then Continue For
            Dim headers As String = part.Substring(0, split)
            ' The part must name the extension and use base64 transfer encoding, the latter
            ' checked without regard to case.
            If headers.Contains(extension) AndAlso headers.ToLower().Contains("base64") Then
                ' The body starts at the blank line; its line breaks and edge whitespace are
                ' removed before decoding.
                Return Convert.FromBase64String(part.Substring(split).Replace(vbLf, "").Trim())
            End If
        Next
        ' The whole mail goes into the failure message to show what arrived.
        Throw New Xunit.Sdk.XunitException("no " & extension & " attachment in:" & vbLf & mail)
    End Function

    ''' <summary>The contents of the archive's entries, by entry name.</summary>
    Private Shared Function Entries(zip As Byte()) As String()
        Using archive As New ZipArchive(New MemoryStream(zip))
            ' Ordering by FullName makes the result comparable with the expected arrays; entries
            ' are read as text with StreamReader's default UTF-8.
            Return archive.Entries.OrderBy(Function(e) e.FullName).Select(Function(e) New StreamReader(e.Open()).ReadToEnd()).ToArray()
        End Using
    End Function
End Class
