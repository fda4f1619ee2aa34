Imports System.IO
Imports JalreTia
Imports Xunit

<Collection("Host")>
Public Class FeedbackTests
    <Fact>
    Public Sub Feedback_WritesTheThreeCountersToTheLogAndResetsTheDevice()
        Dim state As String = Path.GetTempFileName()
        File.WriteAllText(state, "{""counters"": [4, 7, 2], ""presses"": [[1, 0, 3]]}")
        ' Port 41 here and PortNumber 41 below meet at the COM41 link in the working folder.
        Dim device = HostFixture.StartDevice(41, "stubs/feedback/feedback.py", state)
        Try
            GlobalData.WHProInit(False)
            Dim before As Integer = CInt(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT COUNT(*) FROM ApplicationLog"))
            Dim server As DeviceServer = HostFixture.NewServer("Feedback", "WarehousePro Feedback",
                Sub(s)
                    s.PortNumber = 41
                    s.StartTypeSendData = StartTypes.SpecificDay
                End Sub)
            GlobalData.ServerManager.StartServer(server.ServerId)

            ' The server stops itself after its single pass; up to 20 seconds are allowed.
            Assert.True(HostFixture.WaitUntil(Function() Not server.Started, 20))
            Dim rows As DataTable = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Message, MessageSource FROM ApplicationLog ORDER BY ID DESC").Tables(0)
            ' Exactly one new log row, read newest first.
            Assert.Equal(before + 1, rows.Rows.Count)
            ' The plug-in asks G02 first: it is its first counter.
            Assert.Equal("7@4@2@" & System.Net.Dns.GetHostName(), rows.Rows(0)("Message").ToString())
            Assert.Equal("Utility Center Feedback", rows.Rows(0)("MessageSource").ToString())
            Assert.Contains("""counters"": [1, 0, 3]", File.ReadAllText(state))
        Finally
            device.Kill()
        End Try
    End Sub
End Class
