' Consolidates old operation and cashbook rows in the WarehousePro database, one day at a time, as
' a device-server module. StartWorking either runs once or starts a timer whose Elapsed handler
' calls CheckForOpertypesFromList, CheckDates and MergeOperations in that order. The first turns
' the checked captions into the Opertype flags and Months. The second picks the StartDate..EndDate
' window and sets Merge. The third loops over the days calling the Shared merge methods, each of
' which rewrites one day in its own transaction and rethrows on failure. After a full window a row
' goes to applicationlog, which CheckDates reads on the next run to continue from there.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports JalreTia
Imports JalreTia.Managers
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports Telbebex.Data

''' <summary>
''' Settings such as StartDate, EndDate, OptionList, OptionList1, AlternativeUnload, TimeToSendData
''' and ServerMessage are read and written here without being declared in this class, as members of
''' the JalreTia DeviceServer base.
''' </summary>
Public Class WarehouseProMergeOperations
    Inherits JalreTia.DeviceServer

    ''' <summary>
    ''' Sets the underscore flags before Initialize runs, then replaces the captions of three
    ''' settings in each of the four languages and fills the interface and file-type lists. The
    ''' captions are stored under Me.ToString(), which returns SERVER_TYPE_NAME, so every instance
    ''' writes to the same entry.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StartTypeSendData = True
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = True
        _SendDataInterval = True
        _GetDataInterval = False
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
        _StartDate = True
        _EndDate = True
        _FileType = False
        _AlternativeUnload = True
        _StringOption0 = False
        _PortNumber = False
        _OptionList = True
        _OptionList1 = True
        ' LicenseRequired and the flags are set before Initialize, which fills the option lists
        ' and message strings from the current UI culture.
        LicenseRequired = True
        Initialize()

        ' Each caption is removed before it is added, so the label set here is the one left under
        ' the key however many times the server is constructed.
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Add("OptionList", "Операции")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Add("OptionList", "Operations")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Add("OptionList", "Operațiuni")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Add("OptionList", "Операции")

        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Add("OptionList1", "Период")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Add("OptionList1", "Period")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Add("OptionList1", "Perioadă")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Add("OptionList1", "Период")

        ' AlternativeUnload is shown as automatic mode; CheckDates reads it to choose between a
        ' computed window and the StartDate and EndDate as configured.
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Add("AlternativeUnload", "Автоматичен режим")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Add("AlternativeUnload", "Automatic mode")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Add("AlternativeUnload", "Modul automat")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Add("AlternativeUnload", "Автоматический режим")

        SupportedInterfaces = New List(Of Interfaces)(New Interfaces() {0})
        MyBase.SetCulture()
        ' WHProInit(True) is called here and again in StartWorking; GlobalData.WHPro supplies the
        ' dbApp and config that CheckDates and MergeOperations hand to the merge methods.
        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of FileTypes)(New FileTypes() {1})
    End Sub


    ''' <summary>
    ''' ToString returns this name, so it is also the key under which the constructor stores its
    ''' translated captions.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Merge Operations"
    ''' <summary>
    ''' Shared, so the encoding StartWorking picks from ServerEncoding is seen by every instance of
    ''' this class.
    ''' </summary>
    Private Shared defString As Encoding
    Private DS As New DataSet
    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread. StartWorking sets the interval, and
    ''' MergeOperations stops the timer while a window is being merged and starts it again
    ''' afterwards, so no further ticks are raised during that time.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer
    ''' <summary>
    ''' Time of the previous tick, used by the daily and periodic modes to see whether the
    ''' configured moment fell between two ticks; StartWorking resets it so the first tick only
    ''' looks back one interval.
    ''' </summary>
    Private LastTickTime As Date = Date.Now
    ''' <summary>
    ''' First part of the applicationlog message that MergeOperations writes. CheckDates splits that
    ''' message on ',' and takes the second part as the window, so none of the four translations may
    ''' contain a comma.
    ''' </summary>
    Private MsgString As String = ""
    Private MsgStringBG As String = "Обединяване на операции"
    Private MsgStringEN As String = "Merge operations"
    Private MsgStringRO As String = "Operațiuni de concentrare"
    Private MsgStringRU As String = "Слиянии операций"

    ''' <summary>
    ''' Set only by StartWorking; Initialize leaves it empty.
    ''' </summary>
    Private MsgDocsString As String = ""
    Private MsgDocsStringBG As String = " документ(а)"
    Private MsgDocsStringEN As String = " document(s)"
    Private MsgDocsStringRO As String = " document(e)"
    Private MsgDocsStringRU As String = " документ(ы)"

    ''' <summary>
    ''' Prefix of ServerMessage after a day's sales are merged, followed by that day in dd.MM.yyyy.
    ''' </summary>
    Private MsgSaleString As String = ""
    Private MsgSaleStringEN As String = "Sales: "
    Private MsgSaleStringRO As String = "Vânzări: "
    Private MsgSaleStringRU As String = "Продажи: "
    Private MsgSaleStringBG As String = "Продажби: "

    ''' <summary>
    ''' Prefix of ServerMessage after MergeRawMaterials and MergeProduction finish a day.
    ''' </summary>
    Private MsgProdString As String = ""
    Private MsgProdStringEN As String = "Production: "
    Private MsgProdStringRO As String = "Producere: "
    Private MsgProdStringRU As String = "Производство: "
    Private MsgProdStringBG As String = "Производство: "

    ''' <summary>
    ''' Stored in the Desc column of every row CheckCashBook inserts. Only Initialize sets it, so it
    ''' follows the UI culture seen when the option lists were built.
    ''' </summary>
    Private MsgDescription As String = ""
    Private MsgDescriptionEN As String = "Grouping period"
    Private MsgDescriptionRO As String = "Gruparea perioada"
    Private MsgDescriptionRU As String = "Группировка период"
    Private MsgDescriptionBG As String = "Групиране на период"

    ''' <summary>
    ''' Prefix of ServerMessage after CheckCashBook finishes a day; like MsgDescription it is set
    ''' only in Initialize.
    ''' </summary>
    Private MsgCashbookString As String = ""
    Private MsgCashbookStringEN As String = "Cashbook: "
    Private MsgCashbookStringRO As String = "Registru de casa: "
    Private MsgCashbookStringRU As String = "Кассовьй журнал: "
    Private MsgCashbookStringBG As String = "Касова книга: "


    ''' <summary>
    ''' Set to 1 by CheckForOpertypesFromList when the first caption of the option list is checked.
    ''' MergeOperations then runs MergeSalesToDate, and CheckDates adds type 2 to its first-run
    ''' query.
    ''' </summary>
    Private Opertype As Byte = 0
    ''' <summary>
    ''' Set to 1 when the second caption is checked. MergeRawMaterials and MergeProduction then run
    ''' for every day, and CheckDates adds types 5 and 6 to its first-run query.
    ''' </summary>
    Private Opertype1 As Byte = 0
    ''' <summary>
    ''' Set to 1 when the third caption is checked. CheckCashBook is only reached inside the
    ''' Opertype branch, so it also needs the first caption checked.
    ''' </summary>
    Private Opertype2 As Byte = 0
    Private bw As New BackgroundWorker
    ''' <summary>
    ''' Gate for MergeOperations, written by CheckDates. It starts True, and CheckDates leaves it
    ''' unchanged when AlternativeUnload is off, so the configured StartDate and EndDate are then
    ''' merged without the Months check.
    ''' </summary>
    Private Merge As Boolean = True
    ''' <summary>
    ''' Number of months a window's end must lie in the past before CheckDates lets it merge;
    ''' CheckForOpertypesFromList sets it from OptionList1 and falls back to 3.
    ''' </summary>
    Private Months As Int16 = 3

    ''' <summary>
    ''' Builds the checkbox lists whose captions CheckForOpertypesFromList later matches word for
    ''' word, and picks the message strings, all from the parent of the current UI culture. Parent
    ''' is the neutral language only for a specific culture such as en-US. A neutral UI culture such
    ''' as en has the invariant culture as parent, matches none of the four branches, and leaves
    ''' both lists empty and the messages blank.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim optionListView As New ListView
        Dim periodListView As New ListView

        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            optionListView.Items.Add("Продажба")
            optionListView.Items.Add("Производство")
            optionListView.Items.Add("Касова книга")
            ' Periods run from 12 down to 1; the caption checked here, followed by ';', is what
            ' the Select Case on OptionList1 expects.
            periodListView.Items.Add("12 месеца")
            periodListView.Items.Add("11 месеца")
            periodListView.Items.Add("10 месеца")
            periodListView.Items.Add("9 месеца")
            periodListView.Items.Add("8 месеца")
            periodListView.Items.Add("7 месеца")
            periodListView.Items.Add("6 месеца")
            periodListView.Items.Add("5 месеца")
            periodListView.Items.Add("4 месеца")
            periodListView.Items.Add("3 месеца")
            periodListView.Items.Add("2 месеца")
            periodListView.Items.Add("1 месец")
            MsgString = MsgStringBG
            MsgProdString = MsgProdStringBG
            MsgSaleString = MsgSaleStringBG
            MsgDescription = MsgDescriptionBG
            MsgCashbookString = MsgCashbookStringBG
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            optionListView.Items.Add("Sale")
            optionListView.Items.Add("Production")
            optionListView.Items.Add("Cashbook")
            periodListView.Items.Add("12 months")
            periodListView.Items.Add("11 months")
            periodListView.Items.Add("10 months")
            periodListView.Items.Add("9 months")
            periodListView.Items.Add("8 months")
            periodListView.Items.Add("7 months")
            periodListView.Items.Add("6 months")
            periodListView.Items.Add("5 months")
            periodListView.Items.Add("4 months")
            periodListView.Items.Add("3 months")
            periodListView.Items.Add("2 months")
            periodListView.Items.Add("1 month")
            MsgString = MsgStringEN
            MsgProdString = MsgProdStringEN
            MsgSaleString = MsgSaleStringEN
            MsgDescription = MsgDescriptionEN
            MsgCashbookString = MsgCashbookStringEN
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            optionListView.Items.Add("Продажа")
            optionListView.Items.Add("Производство")
            optionListView.Items.Add("Кассовьй журнал")
            periodListView.Items.Add("12 месяцев")
            periodListView.Items.Add("11 месяцев")
            periodListView.Items.Add("10 месяцев")
            periodListView.Items.Add("9 месяцев")
            periodListView.Items.Add("8 месяцев")
            periodListView.Items.Add("7 месяцев")
            periodListView.Items.Add("6 месяцев")
            periodListView.Items.Add("5 месяцев")
            periodListView.Items.Add("4 месяцев")
            periodListView.Items.Add("3 месяцев")
            periodListView.Items.Add("2 месяцев")
            periodListView.Items.Add("1 месяц")
            MsgString = MsgStringRU
            MsgProdString = MsgProdStringRU
            MsgSaleString = MsgSaleStringRU
            MsgDescription = MsgDescriptionRU
            MsgCashbookString = MsgCashbookStringRU
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            ' These captions must stay identical to the Case labels in CheckForOpertypesFromList,
            ' diacritics included, or the checked option is ignored.
            optionListView.Items.Add("Vănzare")
            optionListView.Items.Add("Productie")
            optionListView.Items.Add("Registru de casa")
            periodListView.Items.Add("12 luni")
            periodListView.Items.Add("11 luni")
            periodListView.Items.Add("10 luni")
            periodListView.Items.Add("9 luni")
            periodListView.Items.Add("8 luni")
            periodListView.Items.Add("7 luni")
            periodListView.Items.Add("6 luni")
            periodListView.Items.Add("5 luni")
            periodListView.Items.Add("4 luni")
            periodListView.Items.Add("3 luni")
            periodListView.Items.Add("2 luni")
            periodListView.Items.Add("1 lună")
            MsgString = MsgStringRO
            MsgProdString = MsgProdStringRO
            MsgSaleString = MsgSaleStringRO
            MsgDescription = MsgDescriptionRO
            MsgCashbookString = MsgCashbookStringRO
        End If

        ' MultiSelect limits selection but not checking. If OptionList1 ends up holding more than
        ' one period caption, no Case matches and Months falls back to 3.
        optionListView.CheckBoxes = True
        optionListView.MultiSelect = True
        optionListView.Scrollable = True
        optionListView.Height = 200
        optionListView.View = View.List
        GlobalData.ListViewOption = optionListView

        periodListView.CheckBoxes = True
        periodListView.MultiSelect = False
        periodListView.Scrollable = True
        periodListView.Height = 200
        periodListView.View = View.List
        GlobalData.ListViewOption1 = periodListView
    End Sub

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread. In AllData mode every tick merges. The other modes
    ''' tick once a minute and merge when the configured time's second passed since the previous
    ''' tick; the periodic mode also needs the same date.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            ' OnceAllData has no case here because StartWorking runs it directly. In AllData the
            ' interval itself is SendDataInterval minutes, so every tick merges.
            Select Case StartTypeSendData
                Case StartTypes.AllData
                    CheckForOpertypesFromList()
                    CheckDates()
                    MergeOperations()
                Case StartTypes.DailyAllData
                    ' The configured time of day is tried on both the previous tick's date and the
                    ' current date, so a span that crosses midnight still fires. With ticks at
                    ' 23:59:30 and 00:00:30 and a time of 00:00:00, only the candidate on the
                    ' current date falls in between.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    ' LastTickTime moves on before the merge runs, so a slow or failing merge does
                    ' not make the next tick look back past this one.
                    LastTickTime = cTime
                    If SecondPassed(lastTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) Then
                        CheckForOpertypesFromList()
                        CheckDates()
                        MergeOperations()
                    End If
                Case StartTypes.PeriodicallyAllData
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' The full TimeToSendData value is passed rather than its time on today's
                    ' date, so this branch fires once instead of daily.
                    If SecondPassed(TimeToSendData, lastTime, cTime) Then
                        CheckForOpertypesFromList()
                        CheckDates()
                        MergeOperations()
                    End If
            End Select
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Started = False
            ServerMessage = "Error: " & vbNewLine & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' OptionList holds the checked captions joined by ';', so each item must match a caption
    ''' from Initialize exactly, in one of the four languages. Each call clears the flags
    ''' first, so a type taken off the list is merged no more.
    ''' </summary>
    Private Sub CheckForOpertypesFromList()
        Opertype = 0 : Opertype1 = 0 : Opertype2 = 0
        ' Splitting "Sale;Cashbook;" yields Sale, Cashbook and a trailing empty item that matches
        ' no Case. Matching is exact and case-sensitive, so the list must hold the captions
        ' exactly as Initialize wrote them.
        For Each item In OptionList.Split(";"c)
            Select Case item
                Case "Продажба"
                    Opertype = 1
                Case "Sale"
                    Opertype = 1
                Case "Продажа"
                    Opertype = 1
                Case "Vănzare"
                    Opertype = 1
                ' Производство is both the Bulgarian and the Russian caption, so one Case covers
                ' both.
                Case "Производство"
                    Opertype1 = 1
                Case "Production"
                    Opertype1 = 1
                Case "Productie"
                    Opertype1 = 1
                Case "Касова книга"
                    Opertype2 = 1
                Case "Cashbook"
                    Opertype2 = 1
                Case "Кассовьй журнал"
                    Opertype2 = 1
                Case "Registru de casa"
                    Opertype2 = 1
            End Select
        Next
        ' OptionList1 is compared as a whole, trailing ';' included. "6 months;" gives 6, while "6
        ' months" without the semicolon reaches Case Else and gives 3.
        Select Case OptionList1
            Case "12 месеца;"
                Months = 12
            Case "12 months;"
                Months = 12
            Case "12 luni;"
                Months = 12
            Case "12 месяцев;"
                Months = 12
            Case "11 месеца;"
                Months = 11
            Case "11 months;"
                Months = 11
            Case "11 luni;"
                Months = 11
            Case "11 месяцев;"
                Months = 11
            Case "10 months;"
                Months = 10
            Case "10 месеца;"
                Months = 10
            Case "10 luni;"
                Months = 10
            Case "10 месяцев;"
                Months = 10
            Case "9 месеца;"
                Months = 9
            Case "9 months;"
                Months = 9
            Case "9 luni;"
                Months = 9
            Case "9 месяцев;"
                Months = 9
            Case "8 месеца;"
                Months = 8
            Case "8 months;"
                Months = 8
            Case "8 luni;"
                Months = 8
            Case "8 месяцев;"
                Months = 8
            Case "7 месеца;"
                Months = 7
            Case "7 months;"
                Months = 7
            Case "7 luni;"
                Months = 7
            Case "7 месяцев;"
                Months = 7
            Case "6 месеца;"
                Months = 6
            Case "6 months;"
                Months = 6
            Case "6 luni;"
                Months = 6
            Case "6 месяцев;"
                Months = 6
            Case "5 месеца;"
                Months = 5
            Case "5 months;"
                Months = 5
            Case "5 luni;"
                Months = 5
            Case "5 месяцев;"
                Months = 5
            Case "4 месеца;"
                Months = 4
            Case "4 months;"
                Months = 4
            Case "4 luni;"
                Months = 4
            Case "4 месяцев;"
                Months = 4
            Case "3 месеца;"
                Months = 3
            Case "3 months;"
                Months = 3
            Case "3 luni;"
                Months = 3
            Case "3 месяцев;"
                Months = 3
            Case "2 месеца;"
                Months = 2
            Case "2 months;"
                Months = 2
            Case "2 luni;"
                Months = 2
            Case "2 месяцев;"
                Months = 2
            Case "1 месец;"
                Months = 1
            Case "1 month;"
                Months = 1
            Case "1 lună;"
                Months = 1
            Case "1 месяц;"
                Months = 1
            Case Else
                Months = 3
        End Select

    End Sub
    ''' <summary>
    ''' Chooses the window to merge and sets Merge. Only in AlternativeUnload mode does it change
    ''' StartDate, EndDate and Merge; otherwise they stay as configured. The window resumes from the
    ''' latest logged end date, or on a first run starts at the oldest matching operation, and in
    ''' both cases ends 7 days after StartDate.
    ''' </summary>
    Public Sub CheckDates()
        If AlternativeUnload Then


            Dim rez As New DataTable
            Dim maxMergeDate As DateTime = New DateTime(2000, 1, 1)
            Dim StartDateMerge As DateTime
            Dim counter As Boolean = False
            ' Every log row with this source counts, whichever run wrote it; with no wildcards
            ' LIKE matches the whole source text.
            rez = GlobalData.WHPro.dbApp.ExecuteDataset("select message from applicationlog where MessageSource like 'Utility Center Merge Operations'").Tables(0)
            For Each row As DataRow In rez.Rows

                ' Records only that at least one logged window exists, which selects resume mode
                ' below.
                counter = True

                Dim message As String = row.Item(0).ToString
                ' MergeOperations writes "MsgString,start>end" with both dates as dd.MM.yyyy, so
                ' parts(1) is the window and dates(0) and dates(1) are its ends. A message without
                ' ',' or '>' makes the indexing throw, and the tick handler then stops the server.
                Dim parts As String() = message.Split(",")
                Dim period As String = parts(1)
                Dim dates As String() = period.Split(">")

                ' The logged dates are read in the dd.MM.yyyy format they are written in,
                ' whatever the current culture.
                If DateTime.ParseExact(dates(1), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture) > maxMergeDate Then

                    StartDateMerge = DateTime.ParseExact(dates(0), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    maxMergeDate = DateTime.ParseExact(dates(1), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)
                End If

            Next
            ' Resuming at the latest logged end date means that day is merged once more as the
            ' first day of the next window. A window ending on day D leads to a new one from D to
            ' D+7, eight days inclusive, since MergeOperations loops while the day is not past
            ' EndDate.
            If counter Then

                StartDate = maxMergeDate
                EndDate = DateAdd(DateInterval.Day, 7, StartDate)
            Else

                rez = Nothing
                Dim selectType As String = ""
                ' Only operations with a partner and of the checked types count: the first caption
                ' gives type 2, the second gives types 5 and 6, and both give all three.
                If Opertype = 1 And Opertype1 = 1 Then selectType = "2,5,6"
                If Opertype = 1 And Opertype1 = 0 Then selectType = "2"
                If Opertype = 0 And Opertype1 = 1 Then selectType = "5,6"
                ' min(date) gives the oldest such operation, which becomes the first day of the
                ' first window.
                rez = GlobalData.WHPro.dbApp.ExecuteDataset("select min(date) from operations where partnerid<>0 and opertype in (" & selectType & ")").Tables(0)

                If rez.Rows.Count > 0 Then
                    StartDate = CDate(rez.Rows(0).Item(0))
                    EndDate = DateAdd(DateInterval.Day, 7, StartDate)
                Else
                    ' Here the server is stopped and Merge cleared, so the MergeOperations call
                    ' that follows in the caller returns at once.
                    Merge = False
                    ServerMessage = "Няма операции за избраните типове данни..."
                    ServerActiveState = ServerActiveState.Stopped
                    StopWorking()

                    Exit Sub
                End If
            End If

            ' DateAdd with a negative month count gives the cutoff, and a window ending after it
            ' is too recent. With Months = 3, EndDate must be no later than today three months
            ' back. An EndDate equal to the cutoff still merges because the test is strict.
            If EndDate > DateAdd(DateInterval.Month, Months * -1, Date.Today) Then
                Merge = False
            Else
                Merge = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Merges each day from StartDate through EndDate, then logs the window. For each day the order
    ''' is MergeSalesToDate, then CheckCashBook, then MergeRawMaterials and MergeProduction. Each
    ''' commits its own transaction, so a failure mid-window leaves earlier days merged but writes
    ''' no log row.
    ''' </summary>
    Public Sub MergeOperations()
        If Not Merge Then Exit Sub

        ' The timer is stopped first so no tick starts another window while this one runs. It is
        ' started again only when the loop and the log insert complete, because an exception
        ' leaves the method before the restart.
        myTimer.Stop()
        ServerActiveState = ServerActiveState.Working

        Dim worker As New BackgroundWorker()
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True

        ' A local copy shadows the property. The loop advances the local, while Me.StartDate keeps
        ' the window start for the log row.
        Dim StartDate As Date = Me.StartDate

        Dim rez As New DataTable
        ' Lists, with their dates, the documents whose type 2 rows with a partner carry more than
        ' one distinct PartnerID. The inner o has one row per document and partner, so a count
        ' above 1 per document and date means several partners. Sales merging, and the cashbook
        ' step tied to it, is skipped on any such date.
        rez = GlobalData.WHPro.dbApp.ExecuteDataset("select o.acct, count(o.acct),dates.data from (select distinct acct, partnerid " & _
                                                   "from operations where opertype = 2 and partnerid <>0) as o left join (select acct,date as data from operations group by acct,date) as dates " & _
                                                   "on o.acct=dates.acct group by o.acct,dates.data having count(o.acct) > 1 order by dates.data ").Tables(0)
        While StartDate <= Me.EndDate
            If Opertype = 1 Then
                If rez.Rows.Count > 0 Then
                    ' The comparison is exact, so a day only matches a row whose date value equals
                    ' it, time of day included.
                    For checkdate As Int16 = 0 To rez.Rows.Count - 1
                        If rez.Rows(checkdate).Item("Data") = StartDate Then
                            ' GoTo jumps past the sales and cashbook steps to ContinueLoop; the
                            ' other operation types are still merged for that day.
                            GoTo ContinueLoop
                        End If
                    Next

                End If
                MergeSalesToDate(worker, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, StartDate)
                ServerMessage = MsgSaleString & StartDate.ToString("dd.MM.yyyy")

                If Opertype2 = 1 Then
                    ' The day's cashbook is collapsed after the sales of that day, inside the
                    ' sales branch.
                    CheckCashBook(worker, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, StartDate)
                    ServerMessage = MsgCashbookString & StartDate.ToString("dd.MM.yyyy")
                End If
            End If
ContinueLoop:
            If Opertype1 = 1 Then
                ' Raw materials and production run in this order, each in its own transaction, for
                ' every day in the window whatever the skip list holds.
                MergeRawMaterials(worker, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, StartDate)
                MergeProduction(worker, GlobalData.WHPro.dbApp, GlobalData.WHPro.config, StartDate)
                ServerMessage = MsgProdString & StartDate.ToString("dd.MM.yyyy")
            End If

            ' Days advance by one calendar day; the loop ends once the local date passes EndDate.
            StartDate = StartDate.AddDays(1)
        End While

        ' Written only after the whole window, as "MsgString,start>end" with both ends in
        ' dd.MM.yyyy, which is exactly what CheckDates parses. The language of MsgString does not
        ' matter to the parser, but a comma in it would.
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog ([Message],[UserID],[UserRealtime],[MessageSource]) VALUES ('" & MsgString & "," & Me.StartDate.ToString("dd.MM.yyyy") & ">" & EndDate.ToString("dd.MM.yyyy") & "',1,getdate(),'Utility Center Merge Operations')")

        ServerActiveState = ServerActiveState.Idle
        myTimer.Start()
    End Sub


    ''' <summary>
    ''' Collapses one day's cashbook into a single row per ObjectID holding the net of profit times
    ''' sign. A positive net is written with OperType 7 and Sign 1; a zero or negative net with
    ''' OperType 5, Sign -1 and the absolute value. For an object with +100, +50 and -30 the day
    ''' keeps one row of 120 with Sign 1; a net of -40 becomes 40 with Sign -1.
    ''' </summary>
    Public Sub CheckCashBook(ByVal worker As BackgroundWorker, ByVal db As Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)
        Dim sql As String = "select sum(profit*sign) as suma,objectid from cashbook where [Date] = ? group by objectid"
        ' Totals are read before the transaction starts and before the delete, so they reflect
        ' exactly the rows that the delete then removes.
        Dim dts As DataTable = db.ExecuteDataset(sql, toDate).Tables(0)

        Try
            db.BeginTransaction()

            ' All rows of the day are deleted, so the inserts below become the day's only cashbook
            ' rows.
            db.ExecuteNonQuery("delete from cashbook where [Date] = '" & toDate.ToString("yyyy-MM-dd") & "'")

            For Each dr As DataRow In dts.Rows
                If CDbl(dr("suma")) > 0 Then
                    ' InvariantCulture keeps '.' as the decimal separator in the SQL text whatever
                    ' the current culture.
                    db.ExecuteNonQuery("INSERT INTO CashBook ([Date],[Desc],OperType,[Sign],Profit,UserID,UserRealtime,ObjectID) VALUES ('" & toDate.ToString("yyyy-MM-dd") & "','" & MsgDescription & "',7,1," & CDbl(dr("suma")).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1,Getdate()," & CInt(dr("ObjectID")).ToString() & ")")
                Else
                    db.ExecuteNonQuery("INSERT INTO CashBook ([Date],[Desc],OperType,[Sign],Profit,UserID,UserRealtime,ObjectID) VALUES ('" & toDate.ToString("yyyy-MM-dd") & "','" & MsgDescription & "',5,-1," & CDbl(Math.Abs(dr("suma"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",1,Getdate()," & CInt(dr("ObjectID")).ToString() & ")")
                End If

            Next

            db.CommitTransaction()

        Catch ex As Exception
            ' Rolled back and rethrown, so the day's cashbook stays as it was and the tick handler
            ' stops the server.
            db.RollBackTransaction()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Merges one day's type 6 rows that have a partner. Rows are grouped by a key of date,
    ''' location, partner, prices and discount, plus lot when cfg.Lot is set, and rows of the same
    ''' good within a group are summed. Each group's source rows are then deleted and replaced by
    ''' one row per good under the group's MaxDocNumber, all in one transaction.
    ''' </summary>
    Public Shared Sub MergeProduction(ByVal worker As BackgroundWorker, ByVal db As Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)
        Dim curPercent As Integer = 0

        Dim dict As New Hashtable()
        Dim hlpKey As String
        Dim allIdsList As List(Of Integer)

        Dim sql As String = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, " & _
            "o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, " & _
            "Lot, LotID " & _
                    "FROM operations o " & _
                    "WHERE o.OperType = 6 And o.PartnerID <> 0 " & _
          "AND [Date] = ? ORDER BY 2, 3, 4, 5"
        ' Ordering by date, object, partner and Acct means rows of one group arrive in ascending
        ' Acct, so the last one seen leaves MaxDocNumber at the group's highest document number.
        Dim dts As DataTable = db.ExecuteDataset(sql, toDate).Tables(0)

        dict = New Hashtable()
        Dim idx As Integer = 0
        Dim len As Integer = dts.Rows.Count

        For Each dr As DataRow In dts.Rows
            ' Here both flags are fixed, so every selected row is merged; MergeSalesToDate fills
            ' them from the paid and invoiced checks instead.
            Dim mergeAllowed As Boolean = True
            Dim mergeKey As Boolean = False
            Dim docNumber As Integer = CInt(dr("Acct"))

            If mergeAllowed AndAlso Not mergeKey Then
                Dim hlpItem As New MergeSalesItem()
                Dim hlpMergeSalesHelper As MergeSalesHelper = Nothing
                Dim hlpID As Integer = CInt(dr("ID"))

                hlpItem.Date = CDate(dr("Date"))
                hlpItem.LocationID = CInt(dr("ObjectID"))
                hlpItem.CustomerID = CInt(dr("PartnerID"))
                hlpItem.ItemID = CInt(dr("GoodID"))
                hlpItem.Quantity = CDbl(dr("Qtty"))
                hlpItem.PriceIn = CDbl(dr("PriceIn"))
                hlpItem.PriceOut = CDbl(dr("PriceOut"))
                hlpItem.VATIn = CDbl(dr("VATIn"))
                hlpItem.VATOut = CDbl(dr("VATOut"))
                hlpItem.Discount = CDbl(dr("Discount"))
                hlpItem.LotName = CStr(dr("Lot"))
                hlpItem.LotID = CInt(dr("LotID"))

                If Not cfg.Lot Then
                    ' The key joins values converted with the current culture; under an English
                    ' culture location 2, partner 15, PriceIn 4.5, PriceOut 6 and no discount end
                    ' in "_2_15_4.5_6_0". Acct, GoodID and VAT are not in it, so rows from
                    ' different documents and of different goods share a group.
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount})
                Else
                    ' With cfg.Lot the lot name and LotID join the key, so different lots never
                    ' end up in one group.
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount, hlpItem.LotName, hlpItem.LotID})
                End If

                ' Check if key already exists in the HashTable
                If Not dict.ContainsKey(hlpKey) Then
                    hlpMergeSalesHelper = New MergeSalesHelper()
                    hlpMergeSalesHelper.Key = hlpKey
                    hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    dict.Add(hlpKey, hlpMergeSalesHelper)
                Else
                    ' Get MergeSalesHelper info from dictionary
                    hlpMergeSalesHelper = CType(dict.Item(hlpKey), MergeSalesHelper)

                    ' Check if item already exists in the Helper List of Items
                    Dim exMergeSalesItem As MergeSalesItem = hlpMergeSalesHelper.SaleItemsList.Find(Function(element) (element.ItemID = hlpItem.ItemID))

                    If exMergeSalesItem Is Nothing Then
                        ' Add item to list of items for this helper
                        hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    Else
                        ' Increase Quantity
                        exMergeSalesItem.Quantity += hlpItem.Quantity
                    End If
                End If

                ' DocNumbersToDelete keeps each Acct once, even when a document contributes
                ' several rows to the group.
                If Not hlpMergeSalesHelper.DocNumbersToDelete.Contains(docNumber) Then
                    hlpMergeSalesHelper.DocNumbersToDelete.Add(docNumber)
                End If

                ' Every source row's ID is recorded so the delete below removes exactly the rows
                ' that were folded in.
                hlpMergeSalesHelper.IDsToDelete.Add(hlpID)
                hlpMergeSalesHelper.MaxDocNumber = docNumber
            End If

            idx += 1
        Next
        curPercent += 50

        Try
            ' One transaction covers every group of the day; if any delete or insert fails, the
            ' whole day is rolled back.
            db.BeginTransaction()

            idx = 0
            len = dict.Count

            allIdsList = New List(Of Integer)()

            ' Hashtable enumeration order is not defined, so groups are written in no particular
            ' order.
            For Each entry As DictionaryEntry In dict
                Dim hlpMShelper As MergeSalesHelper = DirectCast(entry.Value, MergeSalesHelper)
                Dim allIDs As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.IDsToDelete.ToArray(), AddressOf ConvertIntToString)
                Dim allDocNumbers As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.DocNumbersToDelete.ToArray(), AddressOf ConvertIntToString)

                If (hlpMShelper.DocNumbersToDelete.Count > 0) Then
                    Dim areAlreadyExisting As Boolean = False

                    ' Check whether the document numbers were already handled by another group
                    For Each delDocNum As Integer In hlpMShelper.DocNumbersToDelete
                        If allIdsList.Contains(delDocNum) Then
                            areAlreadyExisting = True
                        End If
                    Next

                End If

                ' allIdsList gathers the Acct numbers of the groups already written during this
                ' call.
                allIdsList.AddRange(hlpMShelper.DocNumbersToDelete)

                ' Each group holds at least one row, so the IN list always has at least one ID.
                sql = "DELETE FROM operations " & _
                      "WHERE ID IN (" & String.Join(", ", allIDs) & ")"
                db.ExecuteNonQuery(sql)

                For Each mseItem As MergeSalesItem In hlpMShelper.SaleItemsList
                    ' The date goes in as a yyyy-MM-dd literal while the other values are bound in
                    ' order, so the twenty values below must line up with the twenty placeholders.
                    sql = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, " & _
                          "PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, " & _
                          "[Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                          " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & mseItem.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"

                    ' Written as type 6 with Sign 1 under MaxDocNumber, with CurrencyID and
                    ' CurrencyRate 1, SrcDocID 0, and the active user as both operator and user.
                    Dim sqlParams() As Object = New Object() {6, hlpMShelper.MaxDocNumber, mseItem.CustomerID, mseItem.LocationID, cfg.ActiveUserID, _
                                                              mseItem.ItemID, mseItem.Quantity, 1, mseItem.PriceIn, mseItem.PriceOut, _
                                                              mseItem.VATIn, mseItem.VATOut, mseItem.Discount, 1, 1, mseItem.LotName, _
                                                              mseItem.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sql, sqlParams)
                Next

                idx += 1
            Next

            db.CommitTransaction()
        Catch ex As Exception
            ' The day's production rows stay as they were, and the exception reaches the tick
            ' handler through MergeOperations.
            db.RollBackTransaction()
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Does for type 5 rows what MergeProduction does for type 6, with the same key, the same
    ''' summing by good and the same delete-and-insert per group in one transaction. Only the type
    ''' filter and the Sign of the written rows, -1 instead of 1, differ.
    ''' </summary>
    Public Shared Sub MergeRawMaterials(ByVal worker As BackgroundWorker, ByVal db As Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)
        Dim curPercent As Integer = 0

        Dim dict As New Hashtable()
        Dim hlpKey As String
        Dim allIdsList As List(Of Integer)

        Dim sql As String = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, " & _
            "o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, " & _
            "Lot, LotID " & _
                    "FROM operations o " & _
                    "WHERE o.OperType = 5 And o.PartnerID <> 0 " & _
          "AND [Date] = ? ORDER BY 2, 3, 4, 5"
        ' MergeOperations calls this before MergeProduction for the same day; the two run in
        ' separate transactions, so one may commit while the other fails.
        Dim dts As DataTable = db.ExecuteDataset(sql, toDate).Tables(0)

        dict = New Hashtable()
        Dim idx As Integer = 0
        Dim len As Integer = dts.Rows.Count

        For Each dr As DataRow In dts.Rows
            Dim mergeAllowed As Boolean = True
            Dim mergeKey As Boolean = False
            Dim docNumber As Integer = CInt(dr("Acct"))

            If mergeAllowed AndAlso Not mergeKey Then
                Dim hlpItem As New MergeSalesItem()
                Dim hlpMergeSalesHelper As MergeSalesHelper = Nothing
                Dim hlpID As Integer = CInt(dr("ID"))

                hlpItem.Date = CDate(dr("Date"))
                hlpItem.LocationID = CInt(dr("ObjectID"))
                hlpItem.CustomerID = CInt(dr("PartnerID"))
                hlpItem.ItemID = CInt(dr("GoodID"))
                hlpItem.Quantity = CDbl(dr("Qtty"))
                hlpItem.PriceIn = CDbl(dr("PriceIn"))
                hlpItem.PriceOut = CDbl(dr("PriceOut"))
                hlpItem.VATIn = CDbl(dr("VATIn"))
                hlpItem.VATOut = CDbl(dr("VATOut"))
                hlpItem.Discount = CDbl(dr("Discount"))
                hlpItem.LotName = CStr(dr("Lot"))
                hlpItem.LotID = CInt(dr("LotID"))

                If Not cfg.Lot Then
                    ' Acct is not in the key, so rows of several documents with equal date,
                    ' location, partner, prices and discount collapse into one document.
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount})
                Else
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount, hlpItem.LotName, hlpItem.LotID})
                End If

                ' Check if key already exists in the HashTable
                If Not dict.ContainsKey(hlpKey) Then
                    hlpMergeSalesHelper = New MergeSalesHelper()
                    hlpMergeSalesHelper.Key = hlpKey
                    hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    dict.Add(hlpKey, hlpMergeSalesHelper)
                Else
                    ' Get MergeSalesHelper info from dictionary
                    hlpMergeSalesHelper = CType(dict.Item(hlpKey), MergeSalesHelper)

                    ' Check if item already exists in the Helper List of Items
                    Dim exMergeSalesItem As MergeSalesItem = hlpMergeSalesHelper.SaleItemsList.Find(Function(element) (element.ItemID = hlpItem.ItemID))

                    If exMergeSalesItem Is Nothing Then
                        ' Add item to list of items for this helper
                        hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    Else
                        ' Increase Quantity
                        exMergeSalesItem.Quantity += hlpItem.Quantity
                    End If
                End If

                If Not hlpMergeSalesHelper.DocNumbersToDelete.Contains(docNumber) Then
                    hlpMergeSalesHelper.DocNumbersToDelete.Add(docNumber)
                End If

                hlpMergeSalesHelper.IDsToDelete.Add(hlpID)
                ' Rows come in ascending Acct within date, object and partner, so the final value
                ' is the group's highest Acct.
                hlpMergeSalesHelper.MaxDocNumber = docNumber
            End If

            idx += 1
        Next
        curPercent += 50

        Try
            db.BeginTransaction()

            idx = 0
            len = dict.Count

            allIdsList = New List(Of Integer)()

            For Each entry As DictionaryEntry In dict
                Dim hlpMShelper As MergeSalesHelper = DirectCast(entry.Value, MergeSalesHelper)
                Dim allIDs As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.IDsToDelete.ToArray(), AddressOf ConvertIntToString)
                Dim allDocNumbers As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.DocNumbersToDelete.ToArray(), AddressOf ConvertIntToString)

                If (hlpMShelper.DocNumbersToDelete.Count > 0) Then
                    Dim areAlreadyExisting As Boolean = False

                    ' Check whether the document numbers were already handled by another group
                    For Each delDocNum As Integer In hlpMShelper.DocNumbersToDelete
                        If allIdsList.Contains(delDocNum) Then
                            areAlreadyExisting = True
                        End If
                    Next

                End If

                allIdsList.AddRange(hlpMShelper.DocNumbersToDelete)

                sql = "DELETE FROM operations " & _
                      "WHERE ID IN (" & String.Join(", ", allIDs) & ")"
                ' Source rows are removed before the merged rows are inserted, inside the same
                ' transaction.
                db.ExecuteNonQuery(sql)

                For Each mseItem As MergeSalesItem In hlpMShelper.SaleItemsList
                    sql = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, " & _
                          "PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, " & _
                          "[Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                          " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & mseItem.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"

                    ' Type 5 with Sign -1; the other values are the same as in MergeProduction.
                    Dim sqlParams() As Object = New Object() {5, hlpMShelper.MaxDocNumber, mseItem.CustomerID, mseItem.LocationID, cfg.ActiveUserID, _
                                                              mseItem.ItemID, mseItem.Quantity, -1, mseItem.PriceIn, mseItem.PriceOut, _
                                                              mseItem.VATIn, mseItem.VATOut, mseItem.Discount, 1, 1, mseItem.LotName, _
                                                              mseItem.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sql, sqlParams)
                Next

                idx += 1
            Next

            db.CommitTransaction()
        Catch ex As Exception
            db.RollBackTransaction()
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Merges one day's type 2 rows that have a partner, but only for documents whose payments net
    ''' to zero and that have no invoice. Grouping and summing follow MergeProduction. In addition,
    ''' each group's payments and ecrreceipts are moved onto MaxDocNumber, and after all groups the
    ''' day's payment amounts are corrected to the merged totals. Everything after the read runs in
    ''' one transaction.
    ''' </summary>
    Public Shared Sub MergeSalesToDate(ByVal worker As BackgroundWorker, ByVal db As Database, ByVal cfg As Telbebex.Setup.Configuration, ByVal toDate As Date)
        Dim paidStatus As Dictionary(Of Integer, Boolean)
        Dim invoiceStatus As Dictionary(Of Integer, Boolean)

        Dim curPercent As Integer = 0

        Dim dict As New Hashtable()
        Dim hlpKey As String
        Dim allIdsList As List(Of Integer)

        Dim sql As String = "SELECT o.ID, o.Date, o.ObjectID, o.PartnerID, o.Acct, " & _
            "o.GoodID, o.PriceIn, o.PriceOut, o.Qtty, o.VATIn, o.VATOut, o.Discount, " & _
            "Lot, LotID " & _
                    "FROM operations o " & _
                    "WHERE o.OperType = 2 And o.PartnerID <> 0 " & _
          "AND [Date] = ? ORDER BY 2, 3, 4, 5"
        Dim dts As DataTable = db.ExecuteDataset(sql, toDate).Tables(0)

        dict = New Hashtable()
        ' Both caches live for this call only, so each Acct is looked up once per day even when it
        ' has many rows.
        paidStatus = New Dictionary(Of Integer, Boolean)()
        invoiceStatus = New Dictionary(Of Integer, Boolean)()
        Dim idx As Integer = 0
        Dim len As Integer = dts.Rows.Count

        For Each dr As DataRow In dts.Rows
            Dim docNumber As Integer = CInt(dr("Acct"))
            ' A document with payments that do not net to zero keeps its rows untouched, as does
            ' one with an invoice number.
            Dim mergeAllowed As Boolean = IsDocumentPaid(db, paidStatus, docNumber)
            Dim mergeKey As Boolean = IsSaleInvoiced(db, invoiceStatus, docNumber)

            If mergeAllowed AndAlso Not mergeKey Then
                Dim hlpItem As New MergeSalesItem()
                Dim hlpMergeSalesHelper As MergeSalesHelper = Nothing
                Dim hlpID As Integer = CInt(dr("ID"))

                hlpItem.Date = CDate(dr("Date"))
                hlpItem.LocationID = CInt(dr("ObjectID"))
                hlpItem.CustomerID = CInt(dr("PartnerID"))
                hlpItem.ItemID = CInt(dr("GoodID"))
                hlpItem.Quantity = CDbl(dr("Qtty"))
                hlpItem.PriceIn = CDbl(dr("PriceIn"))
                hlpItem.PriceOut = CDbl(dr("PriceOut"))
                hlpItem.VATIn = CDbl(dr("VATIn"))
                hlpItem.VATOut = CDbl(dr("VATOut"))
                hlpItem.Discount = CDbl(dr("Discount"))
                hlpItem.LotName = CStr(dr("Lot"))
                hlpItem.LotID = CInt(dr("LotID"))

                If Not cfg.Lot Then
                    ' Same key as in the other merges. A document whose rows carry several price
                    ' levels ends up in several groups, which is why the payment step below checks
                    ' for documents already handled.
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount})
                Else
                    hlpKey = String.Join("_", New String() {hlpItem.Date.ToShortDateString(), hlpItem.LocationID, hlpItem.CustomerID, hlpItem.PriceIn, hlpItem.PriceOut, hlpItem.Discount, hlpItem.LotName, hlpItem.LotID})
                End If

                ' Check if key already exists in the HashTable
                If Not dict.ContainsKey(hlpKey) Then
                    hlpMergeSalesHelper = New MergeSalesHelper()
                    hlpMergeSalesHelper.Key = hlpKey
                    hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    dict.Add(hlpKey, hlpMergeSalesHelper)
                Else
                    ' Get MergeSalesHelper info from dictionary
                    hlpMergeSalesHelper = CType(dict.Item(hlpKey), MergeSalesHelper)

                    ' Check if item already exists in the Helper List of Items
                    Dim exMergeSalesItem As MergeSalesItem = hlpMergeSalesHelper.SaleItemsList.Find(Function(element) (element.ItemID = hlpItem.ItemID))

                    If exMergeSalesItem Is Nothing Then
                        ' Add item to list of items for this helper
                        hlpMergeSalesHelper.SaleItemsList.Add(hlpItem)
                    Else
                        ' Increase Quantity
                        exMergeSalesItem.Quantity += hlpItem.Quantity
                    End If
                End If

                If Not hlpMergeSalesHelper.DocNumbersToDelete.Contains(docNumber) Then
                    hlpMergeSalesHelper.DocNumbersToDelete.Add(docNumber)
                End If

                hlpMergeSalesHelper.IDsToDelete.Add(hlpID)
                hlpMergeSalesHelper.MaxDocNumber = docNumber

                If Not hlpMergeSalesHelper.DocNumbersToDelete.Contains(docNumber) Then
                    hlpMergeSalesHelper.DocNumbersToDelete.Add(docNumber)
                End If
            End If

            idx += 1
        Next
        curPercent += 50

        Try
            db.BeginTransaction()

            idx = 0
            len = dict.Count

            allIdsList = New List(Of Integer)()

            For Each entry As DictionaryEntry In dict
                Dim hlpMShelper As MergeSalesHelper = DirectCast(entry.Value, MergeSalesHelper)
                Dim allIDs As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.IDsToDelete.ToArray(), AddressOf ConvertIntToString)
                Dim allDocNumbers As String() = Array.ConvertAll(Of Integer, String)(hlpMShelper.DocNumbersToDelete.ToArray(), AddressOf ConvertIntToString)

                If (hlpMShelper.DocNumbersToDelete.Count > 0) Then
                    Dim areAlreadyExisting As Boolean = False

                    ' Check if necessary to update Payments table records concerning specific deleted Source Document numbers
                    For Each delDocNum As Integer In hlpMShelper.DocNumbersToDelete
                        ' If any document of this group was already handled by an earlier group,
                        ' its payments were already moved, so the payment step is skipped for this
                        ' group.
                        If allIdsList.Contains(delDocNum) Then
                            areAlreadyExisting = True
                        End If
                    Next

                    If Not areAlreadyExisting Then
                        Dim drdp As DataRow
                        Dim drl As DataRow
                        Dim dp As DataTable
                        Dim ldp As DataTable
                        Dim sumdocdebt As Double
                        Dim sqlparam() As Object

                        ' Calculate total amount of DEBT
                        sql = "SELECT SUM(Qtty) AS DebtAmount, MIN(EndDate) AS EndDate " & _
                              "FROM payments " & _
                              "WHERE [Mode] = -1 AND (OperType = ? OR OperType = ?) " & _
                              "AND Acct IN (" & String.Join(", ", allDocNumbers) & ")"
                        dp = db.ExecuteDataset(sql, 2, 16).Tables(0)

                        ' Check if there are any PAYed debt - we must check if there was paying per PayType AND also per PartnerID 
                        ' (due to case of COMPLEX PAYMENT DOCUMENT which can split amount between several partners
                        ' !!!payed value is WITH SIGN '+' !!! (while debt is with '-')
                        sql = "SELECT [Type], PartnerID, MIN(EndDate) AS EndDate, SUM(Qtty) AS PaidAmount " & _
                              "FROM payments " & _
                              "WHERE [Mode] = 1 AND (OperType = ? OR OperType = ?) " & _
                              "AND Acct IN (" & String.Join(", ", allDocNumbers) & ") " & _
                              "GROUP BY [Type], PartnerID"
                        ldp = db.ExecuteDataset(sql, 2, 16).Tables(0)

                        ' Delete all payments for these documents
                        sql = "DELETE FROM payments " & _
                              "WHERE OperType IN (?, ?) " & _
                              "AND Acct IN (" & String.Join(", ", allDocNumbers) & ")"
                        db.ExecuteNonQuery(sql, 2, 16)

                        If dp.Rows.Count > 0 Then
                            drdp = dp.Rows(0)

                            ' SUM over no rows is null, so no debt row is written for documents
                            ' that had none.
                            If drdp("DebtAmount") IsNot Convert.DBNull Then
                                ' Save merged payment of the DEBT with Mode -1
                                sumdocdebt = CDbl(drdp("DebtAmount"))
                                ' Insert also Sale's DEBT during MERGE operation
                                sql = "INSERT INTO payments " & _
                                          "(Acct, OperType, PartnerID, Qtty, [Mode], [Sign], [Date], UserID, ObjectID, " & _
                                          "[Type], TransactionNumber, EndDate, UserRealTime) " & _
                                          "VALUES  " & _
                                          "(?, ?, ?, ?, ?, ?, '" & hlpMShelper.SaleItemsList(0).Date.ToString("yyyy-MM-dd") & "' , ?, ?, ?, ?, ?, GETDATE())"

                                ' The merged debt keeps the summed amount under MaxDocNumber, with
                                ' the first item's customer and location, Mode -1, Sign 1, Type 1
                                ' and an empty TransactionNumber.
                                sqlparam = New Object() {hlpMShelper.MaxDocNumber, 2, hlpMShelper.SaleItemsList(0).CustomerID, sumdocdebt, -1, 1, _
                                                         cfg.ActiveUserID, hlpMShelper.SaleItemsList(0).LocationID, 1, String.Empty, CDate(drdp("EndDate"))}
                                db.ExecuteNonQuerySpecial(sql, sqlparam)
                            End If

                        End If

                        ' Insert also Sale's PAYMENTs too for EACH ROW in the LDP table
                        For Each drl In ldp.Rows
                            sql = "INSERT INTO payments " & _
                                                  "(Acct, OperType, PartnerID, Qtty, [Mode], [Sign], [Date], UserID, ObjectID, " & _
                                                  "[Type], TransactionNumber, EndDate, UserRealTime) " & _
                                                  "VALUES  " & _
                                                  "(?, ?, ?, ?, ?, ?, '" & hlpMShelper.SaleItemsList(0).Date.ToString("yyyy-MM-dd") & "' , ?, ?, ?, ?, ?, GETDATE())"

                            sqlparam = New Object() {hlpMShelper.MaxDocNumber, 2, CInt(drl("PartnerID")), CDbl(drl("PaidAmount")), 1, 1, _
                                                     cfg.ActiveUserID, hlpMShelper.SaleItemsList(0).LocationID, CInt(drl("Type")), String.Empty, CDate(drl("EndDate"))}
                            db.ExecuteNonQuerySpecial(sql, sqlparam)
                        Next

                        ' If there were receipts, relate them to the merged document
                        sql = "UPDATE ecrreceipts " & _
                              "SET Acct = ? " & _
                              "WHERE OperType IN (?, ?) " & _
                              "AND Acct IN (" & String.Join(", ", allDocNumbers) & ")"
                        db.ExecuteNonQuery(sql, hlpMShelper.MaxDocNumber, 2, 16)
                    End If
                End If

                allIdsList.AddRange(hlpMShelper.DocNumbersToDelete)

                ' Operations are deleted and reinserted for every group, even when the payment
                ' step was skipped.
                sql = "DELETE FROM operations " & _
                      "WHERE ID IN (" & String.Join(", ", allIDs) & ")"
                db.ExecuteNonQuery(sql)

                For Each mseItem As MergeSalesItem In hlpMShelper.SaleItemsList
                    sql = "INSERT INTO operations (OperType, Acct, PartnerID, ObjectID, OperatorID, GoodID, Qtty, Sign, " & _
                          "PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, " & _
                          "[Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) " & _
                          " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, '" & mseItem.Date.ToString("yyyy-MM-dd") & "', ?, ?, ?, ?, ?, GETDATE())"

                    ' Sales are written as type 2 with Sign -1 under MaxDocNumber.
                    Dim sqlParams() As Object = New Object() {2, hlpMShelper.MaxDocNumber, mseItem.CustomerID, mseItem.LocationID, cfg.ActiveUserID, _
                                                              mseItem.ItemID, mseItem.Quantity, -1, mseItem.PriceIn, mseItem.PriceOut, _
                                                              mseItem.VATIn, mseItem.VATOut, mseItem.Discount, 1, 1, mseItem.LotName, _
                                                              mseItem.LotID, " ", 0, cfg.ActiveUserID}
                    db.ExecuteNonQuerySpecial(sql, sqlParams)
                Next

                idx += 1
            Next

            ' Correct the payments of the day against the merged operation totals
            Dim vatMode As Byte = 1
            Dim dbType As Integer
            Dim vatPrice As Boolean
            Dim operationsTable As DataTable
            Dim paymentsTable As DataTable
            Dim diffQtty, paidQtty, debtQtty As Double
            Dim foundAcct As Integer

            dbType = GlobalData.WHPro.dbApp.DatabaseType
            vatPrice = GlobalData.WHPro.config.VATPrice
            ' When prices include VAT, vatMode 0 multiplies VATOut by zero and leaves it out of
            ' the totals; otherwise VAT is added once per unit.
            If vatPrice Then
                vatMode = 0
            Else
                vatMode = 1
            End If

            operationsTable = New DataTable
            paymentsTable = New DataTable

            ' NewQtty and ForCorrect are working columns that both start at 0; ordering by ID then
            ' Mode fixes the order the correction loop walks.
            sql = "SELECT Acct,Qtty,[Mode],Opertype,0.00 as NewQtty,0 as ForCorrect FROM Payments WHERE (OperType = ? OR OperType = ?) and [Date]=? Order by ID,[Mode]"
            paymentsTable = db.ExecuteDataset(sql, 2, 16, toDate).Tables(0)

            ' The total per document and type is quantity times price, plus quantity times VAT
            ' when vatMode is 1, rounded to 2 places. Three units at 10 with VAT 2 give 36.00, or
            ' 30.00 when vatMode is 0.
            sql = "SELECT Acct,round(SUM(Qtty*Priceout+Qtty*Vatout*?),2) as Qtty,Opertype FROM Operations WHERE (OperType = ? OR OperType = ?) and [Date]=? group by Acct,Opertype"
            operationsTable = db.ExecuteDataset(sql, CInt(vatMode), 2, 16, toDate).Tables(0)

            If paymentsTable.Rows.Count > 0 Then
                ' Each payment row is matched to the operations total with the same Acct and
                ' Opertype; payment rows with no such total keep ForCorrect 0.
                For payIdx As Int16 = 0 To paymentsTable.Rows.Count - 1
                    For opIdx As Int16 = 0 To operationsTable.Rows.Count - 1
                        If paymentsTable.Rows(payIdx)("Acct") = operationsTable.Rows(opIdx)("Acct") And paymentsTable.Rows(payIdx)("Opertype") = operationsTable.Rows(opIdx)("Opertype") Then
                            diffQtty = 0
                            paidQtty = 0
                            debtQtty = 0
                            ' A debt row of 40 against a total of 45 gets NewQtty 45 and
                            ' ForCorrect 1. The amounts are compared as doubles, so only exact
                            ' equality counts as a match.
                            If CDbl(paymentsTable.Rows(payIdx)("Qtty")) <> CDbl(operationsTable.Rows(opIdx)("Qtty")) Then
                                If paymentsTable.Rows(payIdx)("Mode") = -1 Then
                                    paymentsTable.Rows(payIdx)("NewQtty") = CDbl(operationsTable.Rows(opIdx)("Qtty"))
                                    paymentsTable.Rows(payIdx)("ForCorrect") = 1
                                    debtQtty = CDbl(paymentsTable.Rows(payIdx)("NewQtty"))
                                End If
                                For nextIdx As Int16 = payIdx To paymentsTable.Rows.Count - 1
                                    If paymentsTable.Rows(nextIdx)("Acct") = paymentsTable.Rows(payIdx)("Acct") Then
                                        If paymentsTable.Rows(nextIdx)("Mode") <> -1 Then paidQtty = paidQtty + paymentsTable.Rows(nextIdx)("Qtty")
                                    Else
                                        If paidQtty > debtQtty Then
                                            paymentsTable.Rows(nextIdx)("NewQtty") = paidQtty - debtQtty
                                            paymentsTable.Rows(nextIdx)("ForCorrect") = 1
                                            payIdx = nextIdx
                                            Exit For
                                        End If
                                    End If
                                Next
                            Else
                                ' Matching amounts are marked -1, so the second pass neither
                                ' updates nor deletes them.
                                paymentsTable.Rows(payIdx)("ForCorrect") = -1
                            End If
                            Exit For
                        End If
                    Next
                Next
            End If

            If paymentsTable.Rows.Count > 0 Then
                ' In the second pass, rows marked 1 are written back, rows still at 0 are checked
                ' for a missing document, and rows marked -1 are left alone.
                For corrIdx As Int16 = 0 To paymentsTable.Rows.Count - 1
                    If paymentsTable.Rows(corrIdx)("ForCorrect") = 1 Then
                        ' The update touches every payment row with that Acct, Opertype and Mode,
                        ' not only the one row that was marked.
                        db.ExecuteNonQuery("Update Payments Set Qtty=? where Acct=? and Opertype=? and [Mode]=?", paymentsTable.Rows(corrIdx)("NewQtty"), paymentsTable.Rows(corrIdx)("Acct"), paymentsTable.Rows(corrIdx)("Opertype"), paymentsTable.Rows(corrIdx)("Mode"))
                    End If
                    If paymentsTable.Rows(corrIdx)("ForCorrect") = 0 Then
                        foundAcct = 0
                        ' When no operation row carries this Acct and Opertype, a Nothing result
                        ' becomes 0 through CInt, and the document's payments are then deleted.
                        foundAcct = CInt(db.ExecuteScalar("Select Acct from Operations where Acct=? and Opertype=?", paymentsTable.Rows(corrIdx)("Acct"), paymentsTable.Rows(corrIdx)("Opertype")))
                        If foundAcct = 0 Then
                            db.ExecuteNonQuery("Delete from Payments where Acct=? and Opertype=?", paymentsTable.Rows(corrIdx)("Acct"), paymentsTable.Rows(corrIdx)("Opertype"))
                        End If
                    End If
                Next
            End If

            ' The day's sales merge, payment rewrite and correction commit together.
            db.CommitTransaction()
        Catch ex As Exception
            db.RollBackTransaction()
            Throw
        End Try

    End Sub
    ' Support Methods
    Private Shared Function IsDocumentPaid(ByRef db As Database, ByRef docPaymentStatus As Dictionary(Of Integer, Boolean), ByVal docNo As Integer) As Boolean
        Dim paymentStatus As Boolean
        Dim sql As String

        If docPaymentStatus.ContainsKey(docNo) Then
            paymentStatus = docPaymentStatus(docNo)
        Else
            sql = "SELECT ROUND(SUM(Qtty * Mode), 2) " & _
                  "FROM payments " & _
                  "WHERE OperType IN (?, ?) AND Acct = ? " & _
                  "GROUP BY OperType, Acct"
            ' If the scalar comes back as Nothing, CDbl yields 0 and the document counts as
            ' settled.
            Dim totalPayment As Double = CDbl(db.ExecuteScalar(sql, 2, 16, docNo))
            paymentStatus = (totalPayment = 0)
            docPaymentStatus.Add(docNo, paymentStatus)
        End If

        Return paymentStatus
    End Function
    ''' <summary>
    ''' Only a Nothing result counts as not invoiced. Any other value, a database null included,
    ''' makes the document invoiced and keeps it out of the merge; results are cached per Acct like
    ''' the paid check.
    ''' </summary>
    Private Shared Function IsSaleInvoiced(ByRef db As Database, ByRef docInvoiceStatus As Dictionary(Of Integer, Boolean), ByVal docNo As Integer) As Boolean
        Dim invoiceStatus As Boolean
        Dim invoiceNumber As Object

        If docInvoiceStatus.ContainsKey(docNo) Then
            invoiceStatus = docInvoiceStatus(docNo)
        Else
            Dim sql As String = "SELECT InvoiceNumber " & _
                                "FROM documents " & _
                                "WHERE Acct = ? AND OperType IN (?, ?)"

            invoiceNumber = db.ExecuteScalar(sql, docNo, 2, 16)

            invoiceStatus = (Not invoiceNumber Is Nothing)
            docInvoiceStatus.Add(docNo, invoiceStatus)
        End If

        Return invoiceStatus
    End Function
    ''' <summary>
    ''' Used with Array.ConvertAll to turn ID and Acct lists into text for the IN clauses.
    ''' </summary>
    Private Shared Function ConvertIntToString(ByVal intParameter As Integer) As String
        Return intParameter.ToString()
    End Function

    ''' <summary>
    ''' Sets the culture-dependent messages and refuses to run when WorkMethod is above 1. It then
    ''' starts the timer: every SendDataInterval minutes in AllData mode, or every minute otherwise
    ''' so the tick handler can test the daily or periodic time. In OnceAllData mode it merges one
    ''' window at once and stops.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        Dim title As String = ""
        Dim message As String = ""

        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            MsgDocsString = MsgDocsStringBG
            MsgString = MsgStringBG
            MsgProdString = MsgProdStringBG
            MsgSaleString = MsgSaleStringBG
            title = "Внимание!"
            message = "В избраната база има избран метод за работа с партиди. Модула работи само с избран метод средна или последна доставна цена."
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            MsgString = MsgStringEN
            MsgProdString = MsgProdStringEN
            MsgSaleString = MsgSaleStringEN
            MsgDocsString = MsgDocsStringEN
            title = "Attention!"
            message = "The selected database uses the lots method. The module works only with the average or the last delivery price method."
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            MsgString = MsgStringRU
            MsgDocsString = MsgDocsStringRU
            MsgProdString = MsgProdStringRU
            MsgSaleString = MsgSaleStringRU
            title = "Внимание!"
            message = "База данных работает с методом работы по партиям. Модуль работает только с методом: Средняя приходная цена и Последняя приходная цена"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            MsgString = MsgStringRO
            MsgDocsString = MsgDocsStringRO
            MsgProdString = MsgProdStringRO
            MsgSaleString = MsgSaleStringRO
            title = "Atenție!"
            message = "În baza aleasă este metoda aleasă de lucru cu loturi. Modulul funcționează numai cu metoda de media selectat sau ultimul preț de livrare."
        End If

        ' The encoding is looked up from ServerEncoding on every call, before the Started check.
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        Try
            ' The Started guard makes a second call while running do nothing beyond the base call
            ' and the message setup.
            If Not Started Then
                Started = True
                GlobalData.WHProInit(True)
                If GlobalData.WHPro.config.WorkMethod > 1 Then
                    ' MsgBox is modal, so the server is stopped only after the user closes the
                    ' message.
                    MsgBox(message, MsgBoxStyle.Critical, title)
                    StopWorking()
                    Exit Sub
                End If

                ' SendDataInterval 15 gives 900000 ms in AllData mode; the other modes tick every
                ' 60000 ms.
                myTimer.Interval = If(StartTypeSendData = StartTypes.AllData, SendDataInterval * 60000, 60000)
                LastTickTime = Date.Now
                myTimer.Enabled = True
                myTimer.Start()

                ' This runs on the calling thread. MergeOperations restarts the timer when it
                ' finishes, and StopWorking then stops it again.
                If StartTypeSendData = StartTypes.OnceAllData Then
                    CheckForOpertypesFromList()
                    CheckDates()
                    MergeOperations()
                    StopWorking()
                End If

                Logger.RegisterMessage(Me, "Started")
            End If
        Catch ex As Exception
            ' Startup errors are logged and the server is stopped; StopWorking clears the Started
            ' flag set above.
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Acts only while Started, and clearing the flag first makes any repeated call do nothing.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try

        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

    ' Work Helper classes ( MergeSalesHelper, MergeSalesItem )
    Public Class MergeSalesHelper
        ''' <summary>
        ''' Holds the group key, while the merges store and look up groups through the Hashtable
        ''' key.
        ''' </summary>
        Public Property Key As String

        ''' <summary>
        ''' Created on first access, so a new helper can be used without setting up its lists. The
        ''' first item of a group also supplies the date, customer and location for the payment rows
        ''' MergeSalesToDate writes.
        ''' </summary>
        Public ReadOnly Property SaleItemsList() As List(Of MergeSalesItem)
            Get
                If listSaleItems Is Nothing Then
                    listSaleItems = New List(Of MergeSalesItem)()
                End If

                Return listSaleItems
            End Get
        End Property
        ''' <summary>
        ''' IDs of the operations rows folded into this group; all of them are deleted before the
        ''' merged rows are inserted.
        ''' </summary>
        Public ReadOnly Property IDsToDelete() As List(Of Integer)
            Get
                If m_idsToDelete Is Nothing Then
                    m_idsToDelete = New List(Of Integer)()
                End If

                Return m_idsToDelete
            End Get
        End Property
        ''' <summary>
        ''' Overwritten with each row's Acct, so it ends as the Acct of the last row added; given
        ''' the query order, that is the group's highest document number.
        ''' </summary>
        Public Property MaxDocNumber() As Integer
            Get
                Return m_maxDocNumber
            End Get
            Set(ByVal value As Integer)
                m_maxDocNumber = value
            End Set
        End Property
        ''' <summary>
        ''' Distinct Acct numbers of the group, used for the payment and receipt rewrite and for
        ''' spotting documents that an earlier group already handled.
        ''' </summary>
        Public ReadOnly Property DocNumbersToDelete() As List(Of Integer)
            Get
                If m_docNumbersToDelete Is Nothing Then
                    m_docNumbersToDelete = New List(Of Integer)()
                End If

                Return m_docNumbersToDelete
            End Get
        End Property

        Private listSaleItems As List(Of MergeSalesItem)
        Private m_idsToDelete As List(Of Integer)
        Private m_maxDocNumber As Integer
        Private m_docNumbersToDelete As List(Of Integer)
    End Class
    ''' <summary>
    ''' One output row of a merged group. All values come from the first source row of its good,
    ''' except Quantity, which accumulates the later rows.
    ''' </summary>
    Public Class MergeSalesItem
        ''' <summary>
        ''' Holds the full value read from the Date column; the key uses only its short date text
        ''' and the insert only yyyy-MM-dd, so any time of day is dropped.
        ''' </summary>
        Property [Date]() As Date
            Get
                Return m_Date
            End Get
            Set(ByVal Value As Date)
                m_Date = Value
            End Set
        End Property
        Property LocationID() As Integer
            Get
                Return m_locationID
            End Get
            Set(ByVal Value As Integer)
                m_locationID = Value
            End Set
        End Property
        Property CustomerID() As Integer
            Get
                Return m_customerID
            End Get
            Set(ByVal Value As Integer)
                m_customerID = Value
            End Set
        End Property
        Property ItemID() As Integer
            Get
                Return m_itemID
            End Get
            Set(ByVal Value As Integer)
                m_itemID = Value
            End Set
        End Property
        Property Quantity() As Double
            Get
                Return m_qtty
            End Get
            Set(ByVal Value As Double)
                m_qtty = Value
            End Set
        End Property
        Property PriceIn() As Double
            Get
                Return m_priceIn
            End Get
            Set(ByVal Value As Double)
                m_priceIn = Value
            End Set
        End Property
        Property PriceOut() As Double
            Get
                Return m_priceOut
            End Get
            Set(ByVal Value As Double)
                m_priceOut = Value
            End Set
        End Property
        Property VATIn() As Double
            Get
                Return m_vatIn
            End Get
            Set(ByVal Value As Double)
                m_vatIn = Value
            End Set
        End Property
        Property VATOut() As Double
            Get
                Return m_vatOut
            End Get
            Set(ByVal Value As Double)
                m_vatOut = Value
            End Set
        End Property
        Property Discount() As Double
            Get
                Return m_discount
            End Get
            Set(ByVal Value As Double)
                m_discount = Value
            End Set
        End Property
        ''' <summary>
        ''' Part of the group key only when cfg.Lot is set; otherwise the first row's lot is written
        ''' for the whole summed item.
        ''' </summary>
        Property LotName() As String
            Get
                Return m_lot
            End Get
            Set(ByVal Value As String)
                m_lot = Value
            End Set
        End Property
        Property LotID() As Integer
            Get
                Return m_lotID
            End Get
            Set(ByVal Value As Integer)
                m_lotID = Value
            End Set
        End Property

        Private m_Date As Date
        Private m_locationID As Integer
        Private m_customerID As Integer
        Private m_itemID As Integer
        Private m_qtty, m_priceIn, m_priceOut, m_vatIn, m_vatOut, m_discount As Double
        Private m_lot As String
        Private m_lotID As Integer
    End Class
End Class
