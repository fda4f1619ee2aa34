Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

''' <summary>
''' What the Visual Basic test projects share (linked into each of them): the host's start, servers made from
''' server sections, the message loop, the message-box answerer and the database helpers.
''' </summary>
Partial Public Module Host

    ''' <summary>
    ''' Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config and registers the
    ''' plug-ins of bin/DeviceDrivers (the tests run from bin/).
    ''' </summary>
    Public Sub StartHost()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        If GlobalData.ServerManager Is Nothing Then
            GlobalData.Instance(New String() {})
            GlobalData.UpdateProperty("Culture", "en-US")
        End If
    End Sub

    ''' <summary>Writes a server section named name, as the settings window does, and makes the server from it as ServerManager does (AddServer).</summary>
    Public Function NewServer(name As String, type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        Dim id As String = "S" & Guid.NewGuid().ToString("N")
        GlobalData.SectionManager.CreateSection(id, name)
        Dim ssc As ServerSectionConfig = CType(GlobalData.SectionManager.SectionHandle(id), ServerSectionConfig)
        ssc.ServerType = type
        settings(ssc)
        GlobalData.SectionManager.UpdateInfo(id)
        Return GlobalData.ServerManager.AddServer(id)
    End Function

    ''' <summary>
    ''' Writes a server section of the type, as the settings window does, and makes the server from it as
    ''' ServerManager does (AddServer); the test then starts its job itself, behind the licence check.
    ''' </summary>
    Public Function NewServer(type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        Dim server As DeviceServer = NewServer(type, type, Sub(ssc)
                                                               ssc.AutoStart = False
                                                               NewSection(ssc)
                                                               settings(ssc)
                                                           End Sub)
        Assert.NotNull(server)
        Return server
    End Function

    ''' <summary>What a project sets on each new section before the test's own settings.</summary>
    Partial Private Sub NewSection(ssc As ServerSectionConfig)
    End Sub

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

    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>Runs the message loop until the condition holds or the time is up, as the plug-ins' timers need.</summary>
    Public Function PumpUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim [end] As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < [end]
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>A new empty folder under the system's temporary folder, its name beginning with prefix.</summary>
    Public Function NewFolder(prefix As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), prefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>
    ''' Answers the message boxes a job shows on this thread with one button, as its user would, and keeps
    ''' what they said.
    ''' </summary>
    Public Class BoxAnswerer
        Implements IDisposable

        Public ReadOnly Said As New List(Of String)
        Private ReadOnly answer As DialogResult
        Private WithEvents ticker As New System.Windows.Forms.Timer With {.Interval = 100}

        Public Sub New(answer As DialogResult)
            Me.answer = answer
            ticker.Start()
        End Sub

        Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles ticker.Tick
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If box.Modal Then
                    Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Said.Add(box.Text & ": " & If(text Is Nothing, "", CStr(text.GetValue(box))))
                    box.DialogResult = answer
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ticker.Stop()
            ticker.Dispose()
        End Sub
    End Class

End Module
