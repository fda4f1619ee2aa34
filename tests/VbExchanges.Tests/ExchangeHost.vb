Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports JalreTia
Imports Xunit

''' <summary>
''' Starts the host once, as UtilityCenter.exe does (the tests run from bin/, so the plug-ins load from
''' bin/DeviceDrivers), and the stand-in servers the exchanges talk to, each on a free 127.0.0.1 port:
''' the phone app's FTP server (Debian's pyftpdlib, stubs/servers/ftpnlst.py) and the club's SOAP service
''' (stubs/club/telbebexclub.py). They are stopped at the end.
''' The helpers the Visual Basic tests share are in tests/Shared/VbHost.vb.
''' </summary>
Public Class ExchangesFixture
    Implements IDisposable

    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "vbexchanges" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly FtpHome As String = Path.Combine(Work, "ftp")
    Public ReadOnly ClubFolder As String = Path.Combine(Work, "club")
    Public ReadOnly FtpPort As Integer
    Public ReadOnly ClubPort As Integer
    Private ReadOnly processes As New List(Of Process)

    Public Sub New()
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        StartHost()
        GlobalData.WHProInit(False)
        Directory.CreateDirectory(FtpHome)
        Directory.CreateDirectory(ClubFolder)
        FtpPort = Start("/usr/bin/python3", Stub("servers/ftpnlst.py") & " {0} " & FtpHome & " android s3cret")
        ClubPort = Start("/usr/bin/python3", Stub("club/telbebexclub.py") & " --port {0} --folder " & ClubFolder)
    End Sub

    Private Shared Function Stub(name As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", name))
    End Function

    Private Function Start(file As String, args As String) As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim p As Process = Process.Start(New ProcessStartInfo(file, String.Format(args, port)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        AddHandler p.OutputDataReceived, Sub(s, e)
                                         End Sub
        AddHandler p.ErrorDataReceived, Sub(s, e)
                                        End Sub
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        processes.Add(p)
        Dim [end] As Date = Date.Now.AddSeconds(30)
        While Date.Now < [end]
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit While
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        End While
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In processes
            Try
                p.Kill()
            Catch
            End Try
        Next
    End Sub
End Class

<CollectionDefinition("VbExchanges")>
Public Class VbExchangesCollection
    Implements ICollectionFixture(Of ExchangesFixture)
End Class

Partial Public Module Host

    ''' <summary>What each new section of these tests holds before the test's own settings.</summary>
    Private Sub NewSection(ssc As ServerSectionConfig)
        ' The jobs run on this thread, in the program's language (its "Culture" setting).
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
    End Sub

    Public Function NewGood(code As String, priceIn As Double) As Integer
        Return Insert("goods", "Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted",
                      code, " ", "", "", "", "", "", "Good " & code, "Good " & code, "pcs", "pcs", 1, priceIn, priceIn * 2, priceIn * 2, 0, 0, 1, -1, 1, 0)
    End Function

    ''' <summary>A new empty folder under the system's temporary folder (no "_" in its path: 011 splits file names there).</summary>
    Public Function NewFolder() As String
        Return NewFolder("vbexchanges")
    End Function

End Module
