Imports System.Diagnostics
Imports System.IO
Imports JalreTia
Imports Xunit

''' <summary>
''' Starts the host once, as UtilityCenter.exe does (the tests run from bin/, beside bin/DeviceDrivers),
''' and creates servers from server sections as a user does in the main window (tests/Shared/VbHost.vb).
''' </summary>
Public Class HostFixture
    Public Sub New()
        StartHost()
    End Sub

    Public Shared Function NewServer(name As String, type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        Return Host.NewServer(name, type, settings)
    End Function

    Public Shared Function WaitUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Return Host.PumpUntil(condition, seconds)
    End Function

    ''' <summary>
    ''' Starts a device stand-in behind a pseudo-terminal linked as COM{port} in the working folder.
    ''' </summary>
    Public Shared Function StartDevice(port As Integer, script As String, state As String) As Process
        Dim link As String = Path.Combine(Directory.GetCurrentDirectory(), "COM" & port)
        Dim repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        Dim p As Process = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} ""EXEC:python3 {1} {2}""", link, Path.Combine(repo, script), state)) With {.UseShellExecute = False})
        WaitUntil(Function() File.Exists(link), 10)
        Return p
    End Function
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
