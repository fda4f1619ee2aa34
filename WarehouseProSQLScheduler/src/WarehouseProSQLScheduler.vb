' Runs up to ten SQL statements, taken from the settings StringOption0 to StringOption9, through
' GlobalData.WHPro.dbApp on a manual, periodic, daily or single-date schedule. StartWorking
' initialises WHPro and then either runs Maintaince once and stops, or arms myTimer so that each
' tick checks whether the schedule is due. Maintaince goes through the ten options in order. Text
' containing "select" goes to WriteCsv, which strips optional <<...>> tags for file name and
' delimiter and writes the first result table to a CSV file in the global exchange folder; any
' other text goes to ExecuteNonQuery. The timer is stopped for the whole run and restarted
' afterwards unless the mode is manual.
Imports JalreTia
Imports JalreTia.Managers
Imports System.IO
Imports System.Text
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class WarehouseProSQLScheduler : Inherits DeviceServer

    ''' <summary>
    ''' Set in StartWorking from GlobalData.EncodingDictionary using ServerEncoding; WriteCsv does
    ''' not use it and always writes with code page 1251.
    ''' </summary>
    Private Shared defString As System.Text.Encoding

    '--------------  ОСНОВНЫЕ НАСТРОЙКИ УТИЛИТЫ ---------------------
    '''<summary>
    ''' Название утилиты, используемой в ADD сервера.
    ''' </summary>
    ''' <remarks>НЕ МЕНЯТЬ!!! Используется в GlobalData.ServerTypes</remarks>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro SQL Scheduler"


    ''' <summary>
    ''' Поля фильтров по складам, которые проверяются асинхронно с выполнением основных функций обмена
    ''' Обязательно отключать другие фильтры
    ''' </summary>
    Public Sub New()

        'Включение/отключение фильтров
        Me._AutoStart = True
        ' Each True flag turns on one setting of the base DeviceServer for this server type and
        ' each False flag turns one off. Only the send-data schedule is used, which is why
        ' StartTypeGetData and TimeToGetData are off while their send-data counterparts are on.
        Me._Enabled = True

        Me._Interface = True
        Me._Prefix = False

        Me._ServerId = True
        Me._ServerName = True
        Me._ServerType = True
        Me._Started = True

        Me._StartTypeSendData = True
        Me._StartTypeGetData = False

        Me._TimeToGetData = False
        Me._TimeToSendData = True

        Me._SendDataInterval = True
        Me._GetDataInterval = True

        Me._GlobalExchangeFolder = True
        Me._HTTPAddress = True

        Me._GoodsGroupList = False
        Me._UserLogin = False
        Me._UserPassword = False
        Me._OnlyTimeToGetData = False
        Me._OnlyTimeToSendData = True
        Me._MIPrice = False
        Me._ServerObject = False
        Me._UsePricesWithVAT = False
        Me._ImageFolder = False
        Me._StartDate = False
        Me._EndDate = False
        Me._FileType = False
        Me._AlternativeUnload = False

        ' The ten string options hold the ten statements that Maintaince runs, in this order.
        Me._StringOption0 = True
        Me._StringOption1 = True
        Me._StringOption2 = True
        Me._StringOption3 = True
        Me._StringOption4 = True
        Me._StringOption5 = True
        Me._StringOption6 = True
        Me._StringOption7 = True
        Me._StringOption8 = True
        Me._StringOption9 = True

        'Редактирование переводов 
        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption0")
        ' Each label is removed before it is added, so the text set here replaces any entry
        ' already stored under that key for the language. The same pattern relabels StringOption0
        ' to StringOption9 as queries 1 to 10 in four languages.
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption0", "Query 1")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption0")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption0", "Запрос 1")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption0")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption0", "Solicitare 1")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption0")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption0", "Заявка 1")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption1")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption1", "Query 2")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption1")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption1", "Запрос 2")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption1")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption1", "Solicitare 2")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption1")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption1", "Заявка 2")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption2")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption2", "Query 3")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption2")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption2", "Запрос 3")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption2")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption2", "Solicitare 3")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption2")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption2", "Заявка 3")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption3")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption3", "Query 4")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption3")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption3", "Запрос 4")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption3")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption3", "Solicitare 4")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption3")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption3", "Заявка 4")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption4")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption4", "Query 5")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption4")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption4", "Запрос 5")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption4")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption4", "Solicitare 5")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption4")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption4", "Заявка 5")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption5")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption5", "Query 6")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption5")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption5", "Запрос 6")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption5")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption5", "Solicitare 6")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption5")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption5", "Заявка 6")


        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption6")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption6", "Query 7")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption6")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption6", "Запрос 7")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption6")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption6", "Solicitare 7")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption6")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption6", "Заявка 7")


        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption7")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption7", "Query 8")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption7")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption7", "Запрос 8")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption7")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption7", "Solicitare 8")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption7")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption7", "Заявка 8")


        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption8")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption8", "Query 9")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption8")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption8", "Запрос 9")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption8")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption8", "Solicitare 9")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption8")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption8", "Заявка 9")

        GlobalTranslateManager(Me.ToString()).en.Remove("StringOption9")
        GlobalTranslateManager(Me.ToString()).en.Add("StringOption9", "Query 10")
        GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption9")
        GlobalTranslateManager(Me.ToString()).ru.Add("StringOption9", "Запрос 10")
        GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption9")
        GlobalTranslateManager(Me.ToString()).ro.Add("StringOption9", "Solicitare 10")
        GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption9")
        GlobalTranslateManager(Me.ToString()).bg.Add("StringOption9", "Заявка 10")
        ' This server accepts only the SQL Server interface, which matches the use of WHPro.dbApp
        ' for every statement.
        Me.SupportedInterfaces = New List(Of JalreTia.Interfaces) From {Interfaces.SQL_Server}
        ' Called after the translation entries are edited, so culture setup runs once the new
        ' labels are in place.
        MyBase.SetCulture()
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        ' All file types are allowed; WriteCsv always produces .csv files.
        Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.ALL}
    End Sub

    ''' <summary>
    ''' Only StartWorking arms this timer. Its interval is SendDataInterval minutes in Periodical
    ''' mode and 500 ms in the two timed modes.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer()
    ''' <summary>
    ''' Holds the full date-and-second stamp of the last timed run. A second tick inside the same
    ''' second sees an equal stamp and is skipped.
    ''' </summary>
    Private lastTimedRun As String = String.Empty

    '''<summary>Таймер, запускающий события по расписанию</summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        ' Manual and Periodical run on every tick. In Periodical mode the timer interval itself is
        ' the schedule.
        Select Case Me.StartTypeSendData
            Case StartTypes.Manual
                Maintaince()
            Case StartTypes.Periodical
                Maintaince()
            Case StartTypes.Time_ToDay
                ' The match is to the second. That is why timed modes use a 500 ms interval: every
                ' second gets at least one tick; of two ticks in one second only the first runs.
                Dim tickTime As Date = DateTime.Now
                ' Only the time of day is compared, so this fires once every day at
                ' TimeToSendData.
                If (tickTime.ToString("HH:mm:ss") = Me.TimeToSendData.ToString("HH:mm:ss")) AndAlso tickTime.ToString("dd/MM/yyyy HH:mm:ss") <> lastTimedRun Then
                    lastTimedRun = tickTime.ToString("dd/MM/yyyy HH:mm:ss")
                    Maintaince()
                End If
            Case StartTypes.Time_ToDate
                Dim tickTime As Date = DateTime.Now
                ' Here the date is compared as well, so the run happens once, on that exact date
                ' and second, and no other tick ever matches.
                If (tickTime.ToString("dd/MM/yyyy HH:mm:ss") = Me.TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss")) AndAlso tickTime.ToString("dd/MM/yyyy HH:mm:ss") <> lastTimedRun Then
                    lastTimedRun = tickTime.ToString("dd/MM/yyyy HH:mm:ss")
                    Maintaince()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs the ten configured statements one after another. Each statement has its own Try, so a
    ''' failure in one is logged and the rest still run.
    ''' </summary>
    Private Sub Maintaince()
        ' Stopping first keeps ticks from starting a second run while this one is still going. In
        ' Periodical mode the next interval is counted from the end of the run, not its start.
        myTimer.Stop()

        ' Busy stays in place until the end of the method. In Manual mode it is never reset here.
        Me.ServerActiveState = ServerActiveState.Busy


        Try
            ' Options of three characters or fewer are skipped, and so is an unset option, because
            ' Len of Nothing is 0.
            If Len(Me.StringOption0) > 3 Then
                ' The test is a case-insensitive substring check, so any text containing "select"
                ' anywhere goes to the CSV path. That includes, for example, an INSERT ... SELECT.
                If Me.StringOption0.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption0.ToString, "Query1")
                Else
                    ' Any text that does not contain "select" is executed without reading results.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption0.ToString)
                End If
            End If
        Catch ex As Exception
            ' The message carries the statement text and the local time, not the exception text.
            ' WriteCsv catches its own failures, so this handler sees only errors raised outside
            ' it, such as from ExecuteNonQuery.
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption0.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption0.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption1) > 3 Then
                If Me.StringOption1.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption1.ToString, "Query2")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption1.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption1.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption1.ToString, ",", Now.ToString()))
        End Try
        Try
            If Len(Me.StringOption2) > 3 Then
                If Me.StringOption2.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption2.ToString, "Query3")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption2.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption2.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption2.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption3) > 3 Then
                If Me.StringOption3.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption3.ToString, "Query4")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption3.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption3.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption3.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption4) > 3 Then
                If Me.StringOption4.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption4.ToString, "Query5")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption4.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption4.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption4.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption5) > 3 Then
                If Me.StringOption5.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption5.ToString, "Query6")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption5.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption5.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption5.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption6) > 3 Then
                If Me.StringOption6.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption6.ToString, "Query7")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption6.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption6.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption6.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption7) > 3 Then
                If Me.StringOption7.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption7.ToString, "Query8")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption7.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption7.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption7.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption8) > 3 Then
                If Me.StringOption8.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption8.ToString, "Query9")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption8.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption8.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption8.ToString, ",", Now.ToString()))
        End Try

        Try
            If Len(Me.StringOption9) > 3 Then
                If Me.StringOption9.ToLower.Contains("select") Then
                    WriteCsv(Me.StringOption9.ToString, "Query10")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(Me.StringOption9.ToString)
                End If
            End If
        Catch ex As Exception
            Me.ServerMessage = String.Concat("Error: ", Me.StringOption9.ToString, ", ", Now.ToString())
            Logger.RegisterMessage(Me, String.Concat("Error: ", Me.StringOption9.ToString, ",", Now.ToString()))
        End Try

        ' Manual mode leaves the timer stopped after the run. StartWorking then stops the server
        ' itself.
        Dim [exit] As Boolean = False
        Select Case Me.StartTypeSendData
            Case StartTypes.Manual
                [exit] = True
        End Select
        If Not [exit] Then
            Me.ServerActiveState = ServerActiveState.Active
            ' Restarting resets the interval. In Periodical mode with SendDataInterval 5, the next
            ' tick comes 300000 ms after this point.
            myTimer.Start()
            GC.Collect()
        End If
    End Sub
    ''' <summary>
    ''' A shared holder for the query result, replaced on every WriteCsv call and cleared at the end
    ''' of it.
    ''' </summary>
    Private ds As New DataSet
    ''' <summary>
    ''' A field, not a local, so a value set by one query's &lt;&lt;delimiter:...&gt;&gt; tag stays
    ''' in force for later queries and runs until another tag changes it.
    ''' </summary>
    Dim Delimiter As String = ","
    ''' <summary>
    ''' Runs a query and writes its first result table to a CSV file. FromQuery names the default
    ''' file. Tags inside the query text can override the file name and the delimiter; each tag is
    ''' cut out of the text before the query is executed.
    ''' </summary>
    Private Sub WriteCsv(ByVal Query As String, ByVal FromQuery As String)

        Try


            'формируем название файла
            Dim FileName As String = GlobalExchangeFolder + "\" + FromQuery.ToString + "_" + Today.ToString("dd.MM.yyyy") + ".csv"
            ' The default name is "<FromQuery>_<dd.MM.yyyy>.csv" in the exchange folder. The file
            ' is opened with append False, so each run on the same day overwrites that day's file.
            ' If more than one name tag is present, the one handled last wins: file, then filed,
            ' then filedt.
            If Query.ToLower.Contains("file:") Then
                'обрабатываем название файла
                'custom_file
                Dim filestartindex As Integer = Query.ToLower.IndexOf("<" + "<file:") + 7
                Dim fileendindex As Integer = Query.ToLower.IndexOf(">>", filestartindex)
                Dim newFileName As String = Query.Substring(filestartindex, fileendindex - filestartindex).Trim
                FileName = GlobalExchangeFolder + "\" + newFileName.Trim + ".csv"
                'обрезаем запрос
                Query = Query.Remove(filestartindex - 7, fileendindex + 9 - filestartindex).Trim
            End If
            If Query.ToLower.Contains("filed:") Then
                'дополнение к названию файла
                'custom_filed
                Dim filestartindex As Integer = Query.ToLower.IndexOf("<<filed:") + 8
                ' Same parsing with the 8-character "<<filed:" prefix. "<<filed:stock>>" gives
                ' "stock_<dd.MM.yyyy>.csv", and the removal count of fileendindex + 10 -
                ' filestartindex again covers the whole tag.
                Dim fileendindex As Integer = Query.ToLower.IndexOf(">>", filestartindex)
                Dim newFileName As String = Query.Substring(filestartindex, fileendindex - filestartindex).Trim
                FileName = GlobalExchangeFolder + "\" + newFileName.Trim + "_" + Today.ToString("dd.MM.yyyy") + ".csv"
                'обрезаем запрос
                Query = Query.Remove(filestartindex - 8, fileendindex + 10 - filestartindex).Trim
            End If

            If Query.ToLower.Contains("filedt:") Then
                'дополнение к названию файла
                Dim filestartindex As Integer = Query.ToLower.IndexOf("<<filedt:") + 9
                ' Same parsing with the 9-character "<<filedt:" prefix. The name also gets the
                ' current short time with colons replaced by underscores.
                Dim fileendindex As Integer = Query.ToLower.IndexOf(">>", filestartindex)
                Dim newFileName As String = Query.Substring(filestartindex, fileendindex - filestartindex).Trim
                ' Example: a name "stock" with a time of 14:30 gives "stock_<dd.MM.yyyy>_14_30.csv".
                FileName = GlobalExchangeFolder + "\" + newFileName.Trim + "_" + Today.ToString("dd.MM.yyyy") + "_" + Replace(DateTime.Now.ToShortTimeString, ":", "_") + ".csv"
                'обрезаем запрос
                Query = Query.Remove(filestartindex - 9, fileendindex + 11 - filestartindex).Trim
            End If
            If Query.ToLower.Contains("<<delimiter:") Then
                'разделитель в csv
                Dim filestartindex As Integer = Query.ToLower.IndexOf("<<delimiter:") + 12
                ' "<<delimiter:;>>" sets Delimiter to ";". The value is trimmed, so a delimiter
                ' made only of spaces becomes empty.
                Dim fileendindex As Integer = Query.ToLower.IndexOf(">>", filestartindex)
                Delimiter = Query.Substring(filestartindex, fileendindex - filestartindex).Trim
                'обрезаем запрос
                Query = Query.Remove(filestartindex - 12, fileendindex + 14 - filestartindex).Trim
            End If
            ' The query is run only after all tags are removed, so the database receives the
            ' remaining plain SQL.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(Query.ToString())
            ' Only Tables(0) is written below, so a query that returns several result sets
            ' produces a file holding just the first one.
            Dim csv As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1251))
            'пишем наименования полей
            Dim i As Integer = 0
            ' The header line lists column names, with Delimiter placed before every name except
            ' the first.
            For Each dc As DataColumn In ds.Tables(0).Columns
                If i = 0 Then
                    csv.Write(dc.ColumnName)
                Else
                    csv.Write(Delimiter + dc.ColumnName)
                End If
                i += 1
            Next
            ' The counter is reset so that each data row, like the header, starts without a
            ' leading delimiter.
            i = 0
            'пишем список нужных записей
            csv.Write(vbCrLf)
            For Each dr As DataRow In ds.Tables(0).Rows
                'пишем поля для одной записи
                For Each dc As DataColumn In ds.Tables(0).Columns
                    If i = 0 Then
                        ' Each value is written as its ToString text, so a DBNull becomes an empty
                        ' field.
                        csv.Write(dr(dc).ToString)
                    Else
                        csv.Write(Delimiter + dr(dc).ToString)
                    End If
                    i += 1
                Next
                i = 0
                ' Every row, including the last, ends with CRLF.
                csv.Write(vbCrLf)
            Next
            ' Any error in tag parsing, the query or the file write falls into the empty Catch
            ' below. No message or log entry is produced for it.
            csv.Close()
        Catch ex As Exception

        End Try
        ' Releases the result set so it is not kept until the next call.
        ds = Nothing
    End Sub
    ''' <summary>
    ''' Starts the server once; the Started flag makes a second call do nothing until StopWorking
    ''' clears it. Manual mode runs everything immediately and stops again. The other modes hand off
    ''' to myTimer.
    ''' </summary>
    Public Overrides Sub StartWorking()

        MyBase.StartWorking()
        ' The lookup uses ServerEncoding as a key into GlobalData.EncodingDictionary, and the
        ' entry found is passed to GetEncoding.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(Me.ServerEncoding))
        Try
            If Not Me.Started Then
                ' WHPro is initialised before any timer start or run, because every statement goes
                ' through GlobalData.WHPro.dbApp.
                GlobalData.WHProInit(True)
                Me.Started = True

                Select Case StartTypeSendData
                    Case StartTypes.Manual
                        myTimer.Stop()
                        ' In Manual mode this single synchronous run is all the work the server
                        ' does.
                        Maintaince()

                        ' After stopping, the state is set to Deleted, which overrides the Busy
                        ' state Maintaince left behind.
                        StopWorking()
                        Me.ServerActiveState = ServerActiveState.Deleted
                        Exit Sub
                    Case Else
                        If Me.StartTypeSendData <> StartTypes.Manual Then
                            ' SendDataInterval is read as minutes, for example 2 gives 120000 ms.
                            ' The timed modes use a 500 ms interval instead.
                            myTimer.Interval = IIf(Me.StartTypeSendData = StartTypes.Periodical, Me.SendDataInterval * 60000, 500)
                            myTimer.Enabled = True
                            myTimer.Start()
                            Logger.RegisterMessage(Me, "Started")
                            Me.ServerActiveState = ServerActiveState.Active
                        End If
                End Select
            End If

        Catch ex As Exception
            ' A start-up failure, for example from WHProInit, is logged and the server is stopped.
            ' StopWorking only acts if Started was already set.
            Logger.RegisterMessage(Me, ex)

            StopWorking()
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Does anything only when Started is set, so repeated calls are harmless. Started is cleared
    ''' before the timer is stopped and the base class is stopped.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                myTimer.Stop()

                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

#Region "--- Требуемые функции обмена ----"


    ''' <summary>
    ''' Returns the fixed server type name. The constructor uses this as the translation key, so it
    ''' must stay equal to SERVER_TYPE_NAME.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

#End Region

End Class
