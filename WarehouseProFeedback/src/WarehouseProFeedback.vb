' Polls a serial counter device on a timer and records its three counter readings in the WHPro
' application log. StartWorking sets the timer to a 500 ms tick, or to SendDataInterval minutes in
' TimeInterval mode, and each tick decides by StartTypeSendData whether to call Readvalues.
' Readvalues queries the device with three framed "G" commands, writes one log row when any
' reading is positive, and then sends an "R" frame. Started and ServerActiveState are shared
' between the tick handler and the start and stop paths. Any exception that escapes a tick stops
' the server.
Imports System.Text
Imports System.Timers
Imports System.IO.Ports
Imports System.Net

Imports JalreTia
Imports JalreTia.Managers

Public Class WarehouseProFeedback
    Inherits DeviceServer
    ''' <summary>
    ''' Display name that ToString returns.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Feedback"

    Private Shared defString As Encoding
    Private DS As DataSet = New DataSet
    ''' <summary>
    ''' WithEvents is needed so that myTimer_Tick can bind to Elapsed through Handles.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    Private WithEvents Device As New SerialPort()
    Private MSGError As String = ""
    ''' <summary>
    ''' Guards lastSpecificTimeRun, which FirstTickOfSecond reads and writes from timer callbacks.
    ''' </summary>
    Private ReadOnly specificTimeLock As New Object
    ''' <summary>
    ''' Holds the "yyyyMMdd HH:mm:ss" key of the last scheduled run, or an empty string before the
    ''' first run.
    ''' </summary>
    Private lastSpecificTimeRun As String = ""
    
    Public Sub New()
        _AutoStart = False
        _Enabled = True
        _Interface = True
        _Prefix = True

        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True

        'starting option group
        _StartTypeSendData = True
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = True
        _SendDataInterval = True
        _GetDataInterval = False

        'exchange folders
        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = False

        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _FileType = False
        _AlternativeUnload = False
        _PortNumber = True
        'base device variables ends here

        LicenseRequired = False

        ' RS232 is the only interface listed, which matches the serial-only I/O in Readvalues.
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.RS232}
        MyBase.SetCulture()

        ' StartWorking calls this initialisation again on every start.
        GlobalData.WHProInit(True)  'WH_Pro Initialization

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.XLS}

        ' The prefix is chosen from the parent culture's name. For any culture other than these
        ' four, MSGError stays empty and tick errors show only the exception text.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then MSGError = "Възникнала е грешка, описание на грешката:"
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then MSGError = "An error has occurred, a description of the error:"
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then MSGError = "Произошла ошибка, описание ошибки:"
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then MSGError = "O eroare a avut loc, o descriere a erorii:"
    End Sub

    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
        Try
            ' SpecificDay polls on the first 500 ms tick and then stops the server, so it runs
            ' once per start.
            Select Case StartTypeSendData
                Case StartTypes.SpecificDay
                    CheckForReport()
                    Readvalues()
                    StopWorking()
                    Exit Select
                Case StartTypes.TimeInterval
                    CheckForReport()
                    Readvalues()
                    Exit Select
                Case StartTypes.SpecificTime
                    ' The comparison is exact to the second and ignores the date, so this fires
                    ' once a day; of the two 500 ms ticks in that second only the first runs.
                    Dim tickTime As Date = Date.Now
                    If tickTime.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") AndAlso FirstTickOfSecond(tickTime) Then
                        CheckForReport()
                        Readvalues()
                    End If
                    Exit Select
                ' The date is part of the comparison here, so this case matches at most once for a
                ' given TimeToSendData.
                Case StartTypes.SpecificDayAndTime
                    Dim tickTime As Date = DateTime.Now
                    If tickTime.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") AndAlso FirstTickOfSecond(tickTime) Then
                        CheckForReport()
                        Readvalues()
                    End If
                    Exit Select
            End Select
        Catch ex As Exception
            ' StopWorking clears Started only if it was set, so Started is set to False again
            ' afterwards to make sure it ends up False.
            Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Started = False
            ServerMessage = MSGError & vbCrLf & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for the first call within a given calendar second. For example, ticks at
    ''' 08:00:00.100 and 08:00:00.600 give True and then False. The key includes the date, so the
    ''' same second on the next day is not blocked.
    ''' </summary>
    Private Function FirstTickOfSecond(ByVal tickTime As Date) As Boolean
        ' Timers.Timer can raise Elapsed on pool threads that overlap, so the check and the store
        ' must happen together.
        SyncLock specificTimeLock
            If tickTime.ToString("yyyyMMdd HH:mm:ss") = lastSpecificTimeRun Then Return False
            lastSpecificTimeRun = tickTime.ToString("yyyyMMdd HH:mm:ss")
            Return True
        End SyncLock
    End Function

    Private Sub Readvalues()
        ' Every exit from this method resets the state to NoContact; it stays SendingData only
        ' while the method runs.
        ServerActiveState = ServerActiveState.SendingData

        Dim counter1 As Integer = 0
        Dim counter2 As Integer = 0
        Dim counter3 As Integer = 0
        Dim q As String = ""

        Try
            ' The port is set up again on each call from PortNumber, so a changed port number
            ' takes effect on the next poll.
            Device.PortName = "COM" & PortNumber.ToString()
            Device.BaudRate = 115200
            Device.DataBits = 8
            Device.Parity = Parity.None
            Device.StopBits = StopBits.One
            Device.Handshake = Handshake.None
            Device.ReadTimeout = 2000

            If Not Device.IsOpen Then Device.Open()

            q = ""
            ' Each request frame is STX, a command letter, a two-digit code, "00000;" and ETX, for
            ' example STX G02;00000; ETX, which is 12 characters.
            q += Chr(2)
            q += "G"
            q += "02;"
            q += "00000;"
            q += Chr(3)
            Device.Write(q)
            System.Threading.Thread.Sleep(150)
            ' ReadExisting returns only what is already buffered, so the reply must arrive within
            ' the 150 ms sleep. Characters 5 to 9 of the reply are converted to Integer. A shorter
            ' or non-numeric reply throws. The port is then closed and nothing is logged or
            ' reset.
            counter1 = Device.ReadExisting.ToString.Substring(5, 5)
            q = ""
            q += Chr(2)
            q += "G"
            q += "01;"
            q += "00000;"
            q += Chr(3)
            Device.Write(q)
            System.Threading.Thread.Sleep(150)
            ' Code 01 fills counter2 and code 03 fills counter3, so the log order is 02, 01, 03.
            counter2 = Device.ReadExisting.ToString.Substring(5, 5)

            q = ""
            q += Chr(2)
            q += "G"
            q += "03;"
            q += "00000;"
            q += Chr(3)
            Device.Write(q)
            System.Threading.Thread.Sleep(150)
            counter3 = Device.ReadExisting.ToString.Substring(5, 5)

            If Device.IsOpen Then Device.Close()
        Catch ex As Exception
            ServerMessage = "error" & vbCrLf & ex.Message
            ServerActiveState = ServerActiveState.NoContact
            If Device.IsOpen Then Device.Close()
            Exit Sub
        End Try
        Try
            ' Nothing is logged when all three readings are zero or negative. Or evaluates every
            ' operand, which has no side effect here.
            If counter1 > 0 Or counter3 > 0 Or counter2 > 0 Then
                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog ([Message],[UserID],[UserRealtime],[MessageSource])" & " VALUES " _
                                                       & "('" & counter1.ToString() & "@" & counter2.ToString() & "@" & counter3.ToString() & "@" & Dns.GetHostName.ToString.Replace("'", "''") & "',1,getdate(),'Utility Center Feedback')")
            End If

        Catch exx As Exception
            ServerMessage = "error" & vbCrLf & exx.Message
            ServerActiveState = ServerActiveState.NoContact
            Exit Sub
        End Try
        ' The "R" frame is sent only after a successful read and a successful or skipped insert.
        ' Both catch blocks exit before this point.
        q = ""
        q += Chr(2)
        q += "R"
        q += "00;"
        q += "00000;"
        q += Chr(3)

        ' The port was closed after the reads. The guard avoids opening it twice.
        If Not Device.IsOpen Then Device.Open()
        Device.Write(q)
        If Device.IsOpen Then Device.Close()

        ServerActiveState = ServerActiveState.NoContact
    End Sub
    Private Sub CheckForReport()
        'Do Nothing
    End Sub

    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        ' The base start runs first. Encoding.GetEncoding receives whatever EncodingDictionary
        ' maps ServerEncoding to.
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(ServerEncoding))

        Try
            ' Calling this a second time while running only repeats the base start and the
            ' encoding lookup.
            If Not Started Then
                Started = True
                'Initialize WH_Pro
                GlobalData.WHProInit(True)
                'WH_Pro Initialization
                myTimer.Interval = If(StartTypeSendData = StartTypes.TimeInterval, SendDataInterval * 60000, 500)
                myTimer.Enabled = True

                myTimer.Start()

                Logger.RegisterMessage(Me, "Started")
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        GC.Collect()
    End Sub

    Public Overrides Sub StopWorking()
        Try
            ' Stopping when the server has not started does nothing, so the state is not set to
            ' Disabled.
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Disabled
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
