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
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        If GlobalData.ServerManager Is Nothing Then
            GlobalData.Instance(New String() {})
            GlobalData.UpdateProperty("Culture", "en-US")
        End If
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

Public Module Host

    ''' <summary>
    ''' Writes a server section of the type, as the settings window does, and makes the server from it as
    ''' ServerManager does (AddServer); the test then starts its job itself, behind the licence check.
    ''' </summary>
    Public Function NewServer(type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        ' The jobs run on this thread, in the program's language (its "Culture" setting).
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Dim id As String = "S" & Guid.NewGuid().ToString("N")
        GlobalData.SectionManager.CreateSection(id, type)
        Dim ssc As ServerSectionConfig = CType(GlobalData.SectionManager.SectionHandle(id), ServerSectionConfig)
        ssc.ServerType = type
        ssc.AutoStart = False
        settings(ssc)
        GlobalData.SectionManager.UpdateInfo(id)
        Dim server As DeviceServer = GlobalData.ServerManager.AddServer(id)
        Assert.NotNull(server)
        Return server
    End Function

    Public Sub Remove(server As DeviceServer)
        server.StopWorking()
        GlobalData.ServerManager.RemoveServer(server.ServerId)
        GlobalData.SectionManager.DeleteSection(server.ServerId)
    End Sub

    Public Function Db() As Telbebex.Data.Database
        Return GlobalData.WHPro.dbApp
    End Function

    Public Function Rows(sql As String, ParamArray args() As Object) As DataRow()
        Return Db.ExecuteDataset(sql, args).Tables(0).Rows.Cast(Of DataRow)().ToArray()
    End Function

    Public Function Scalar(sql As String, ParamArray args() As Object) As Object
        Return Db.ExecuteScalar(sql, args)
    End Function

    ''' <summary>Runs an INSERT and returns the ID of the row it added.</summary>
    Public Function Insert(table As String, columns As String, ParamArray values() As Object) As Integer
        Db.ExecuteNonQuery("INSERT INTO " & table & " (" & columns & ") VALUES (" & String.Join(",", values.Select(Function(v) "?")) & ")", values)
        Return CInt(Db.ExecuteScalar("SELECT MAX(ID) FROM " & table))
    End Function

    Public Function NewGood(code As String, priceIn As Double) As Integer
        Return Insert("goods", "Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted",
                      code, " ", "", "", "", "", "", "Good " & code, "Good " & code, "pcs", "pcs", 1, priceIn, priceIn * 2, priceIn * 2, 0, 0, 1, -1, 1, 0)
    End Function

    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>A new empty folder under the system's temporary folder (no "_" in its path: 011 splits file names there).</summary>
    Public Function NewFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "vbexchanges" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

End Module
