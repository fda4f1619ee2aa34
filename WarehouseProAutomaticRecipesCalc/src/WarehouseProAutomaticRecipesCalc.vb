' Recalculates recipe prices in a WarehousePro database as a scheduled device server. StartWorking
' configures the timer from StartTypeGetData, and each qualifying tick calls WorkWithRecipes.
' WorkWithRecipes reads recipe operations (opertype 20 and 21) with their goods, and sums the
' ingredient costs within each acct. It writes that sum into the type-21 operation row through
' CorrectOnlyRecipePrice, and into the good and its store rows through CorrectRecipePrice when no
' stock remains. The timer is stopped while a run is in progress and restarted only after a run
' succeeds.
Imports System.Data
Imports System.Text
Imports JalreTia

Public Class WarehouseProAutomaticRecipesCalc
    Inherits DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Automatic Recipes Calculation"
    Private Shared defString As System.Text.Encoding
    Private OrderNumString As String = ""
    Private FromString As String = ""
    ''' <summary>
    ''' System.Timers.Timer, so the Elapsed event is handled by myTimer_Tick; its interval and start
    ''' are set only in StartWorking.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Time of the previous tick in the two exact-time modes; StartWorking resets it to the start
    ''' moment, so a scheduled second before the server started is not treated as missed.
    ''' </summary>
    Private LastTickTime As Date = Date.Now
    Private ds As New DataSet
    Private ds1 As New DataSet
    Private Culture As String = ""
    Private NoSupportServerMsg As String = ""
    Private NoSupportMethod As String = ""
    Private Errormsg As String = ""
    Private Readymsg As String = ""

    Public Sub New()
        ' Each underscore flag is a DeviceServer field set for this server type; the ones set True
        ' include GetDataInterval, StartTypeGetData, TimeToGetData and AlternativeUnload, which
        ' the code below reads.
        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = False
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = False
        _ECRSerialNumber = False
        _Liter = False
        _Partner = False
        _Object = False
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject1 = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _StringOption9 = False
        _SendDataInterval = False
        _GetDataInterval = True
        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = True
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False
        _StringOption9 = False
        LicenseRequired = False

        ' Messages are chosen by the parent (neutral) UI culture, so for example "bg-BG" matches
        ' "bg"; for any other language the four message fields keep their initial values.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
            Culture = "BG"
            NoSupportServerMsg = "Тази функция работи само с бази данни тип MSDE,MS SQL Server и MySQL Server"
            NoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. Приложението не работи с партиди!"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            Readymsg = "Преизчислени рецепти"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
            Culture = "EN"
            NoSupportServerMsg = "This function work only with database type MSDE,MS SQL Server and MySql Server"
            NoSupportMethod = "The current database is selected method of working with the parties. The module does not work with the parties!"
            Errormsg = "An error has occurred, a description of the error:"
            Readymsg = "Recalculated recipes"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
            Culture = "RU"
            NoSupportServerMsg = "Эта функция работает только с базами данных  MSDE,MS SQL Server и MySQL Server"
            NoSupportMethod = "Для текущей базы данных выбран метод работы с партиями. Модуль не работает с партиями!"
            Errormsg = "Произошла ошибка, описание ошибки:"
            Readymsg = "Преисчисленные рецепты"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
            Culture = "RO"
            NoSupportServerMsg = "Această funcție lucrează numai cu tipul de baze de date MSDE, MS SQL Server și MySQL server"
            NoSupportMethod = "Din baza de date curentă selectați metoda de lucru cu partide. Modulul nu lucrează cu partide!"
            Errormsg = "A avut loc o eroare, descrierea erorii:"
            Readymsg = "Rețete recalculate"
        End If

        DocumentTypes = New List(Of MIOperation)(New MIOperation() {MIOperation.Production, MIOperation.Recipes})
        SupportedInterfaces = New List(Of Interfaces)(New Interfaces() {Interfaces.MI_WarehousePro})
        MyBase.SetCulture()
        GlobalData.WHProInit(True)

        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString()

        Me.FileTypes = New List(Of FileTypes)(New FileTypes() {JalreTia.FileTypes.SBS})
        ' ToString returns SERVER_TYPE_NAME, so the translation entries are keyed by this server
        ' type; each AlternativeUnload label is removed before being added so the key is replaced
        ' rather than added twice.
        GlobalData.GlobalTranslateManager.Item(ToString).bg.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString).bg.Add("AlternativeUnload", "Информация след преизчисление")
        GlobalData.GlobalTranslateManager.Item(ToString).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString).ru.Add("AlternativeUnload", "Информация после пересчета")
        GlobalData.GlobalTranslateManager.Item(ToString).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString).en.Add("AlternativeUnload", "Information after recalculation")
        GlobalData.GlobalTranslateManager.Item(ToString).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString).ro.Add("AlternativeUnload", "Informații după recalculare")
    End Sub

    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            ' OnlyStart has no case here because StartWorking never starts the timer in that mode.
            Select Case StartTypeGetData
                Case StartTypes.MinInterval
                    WorkWithRecipes()
                Case StartTypes.EveryDayAtExactTime
                    ' In this mode the timer ticks every second. Every whole second since the
                    ' previous tick is checked, so a tick that arrives late does not skip the
                    ' scheduled second, which comes once a day.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' Two candidate moments are tested so a tick that spans midnight still fires:
                    ' with lastTime 23:59:59.6, cTime 00:00:00.4 next day and TimeToGetData
                    ' 00:00:00, only the moment on cTime's date lies between them.
                    If SecondPassed(lastTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) Then
                        WorkWithRecipes()
                    End If
                Case StartTypes.AfterIntervals
                    ' The date is compared as well, so this mode runs only once, for the one
                    ' moment in TimeToGetData.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    If SecondPassed(TimeToGetData, lastTime, cTime) Then
                        WorkWithRecipes()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex.Message)
            Me.ServerMessage = Errormsg & vbNewLine & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Walks the recipe rows and corrects prices, then restarts the timer; in MinInterval mode the
    ''' next interval therefore counts from the end of the run, not its start.
    ''' </summary>
    Private Sub WorkWithRecipes()
        Try
            ' Stopped first so no further Elapsed event fires while the database work runs.
            myTimer.Stop()
            Me.ServerActiveState = JalreTia.ServerActiveState.Active
            Dim DatabaseType As Integer = GlobalData.WHPro.dbApp.DatabaseType
            Dim WorkMethod As Integer = GlobalData.WHPro.config.WorkMethod
            ' Only WorkMethod values up to 1 are processed; a higher value shows a message box and
            ' shuts the server down without touching any prices.
            If WorkMethod > 1 Then
                MsgBox(NoSupportMethod, MsgBoxStyle.Information)
                MyBase.StopWorking()
                StopWorking()
                myTimer.Stop()
                GC.Collect()
                Exit Sub
            End If
            If DatabaseType = 0 Then
                MyBase.StopWorking()
                StopWorking()
                myTimer.Stop()
                MsgBox(NoSupportServerMsg, MsgBoxStyle.Information)
                GC.Collect()
                Exit Sub
            End If
            Dim dt As New DataTable
            ' Ordering by acct and then opertype puts each acct's type-20 ingredient rows before
            ' its type-21 result row, which the running sum below depends on.
            dt = GlobalData.WHPro.dbApp.ExecuteDataset("select o.id,g.name,o.goodid,o.opertype,o.acct,o.qtty,o.pricein as opricein,g.pricein as gpricein from operations o left join goods g on o.goodid=g.id where o.opertype=20 or o.opertype=21 order by o.acct,o.opertype").Tables(0)
            If dt.Rows.Count > 0 Then
                Dim pricein As Double = 0
                ' pricein is a running cost, reset after every type-21 row. Example: ingredients
                ' qtty 2 at gpricein 1.5 and qtty 1 at gpricein 3 give 6; a type-21 row with
                ' opricein 5 is rewritten to 6, and if its good's gpricein is also not 6, the good
                ' is updated as well.
                For i = 0 To dt.Rows.Count - 1
                    If dt.Rows(i)("opertype") = 21 Then
                        ' The sum is written into the type-21 operation row only when it differs
                        ' from the stored operation price.
                        If Not pricein = CDbl(dt.Rows(i)("opricein")) Then
                            CorrectOnlyRecipePrice(pricein, dt.Rows(i)("goodid"), dt.Rows(i)("id"))
                        End If

                        ' This check is separate from the one above, so the good's price can be
                        ' corrected even when the operation price already matches.
                        If Not pricein = CDbl(dt.Rows(i)("gpricein")) Then
                            ' The product price and the stock price change only when the
                            ' summed stock quantity is exactly zero or the good has no store
                            ' row (the sum is NULL), so stock still on hand keeps its valuation.
                            Dim stock As Object = GlobalData.WHPro.dbApp.ExecuteScalar("select sum(qtty) from store where goodid=" & CStr(dt.Rows(i)("goodid")) & "")
                            If IsDBNull(stock) OrElse stock = 0 Then
                                CorrectRecipePrice(pricein, dt.Rows(i)("goodid"), dt.Rows(i)("id"))
                            End If
                        End If
                        pricein = 0
                    Else
                        ' qtty and gpricein are multiplied as late-bound objects from the DataRow;
                        ' a DBNull gpricein from the left join would throw here and end the whole
                        ' run through the catch below.
                        pricein = pricein + (dt.Rows(i)("qtty") * dt.Rows(i)("gpricein"))
                    End If
                Next
            End If

            ' AlternativeUnload only controls whether a completion message is shown; the
            ' recalculation runs either way.
            If AlternativeUnload = True Then
                ServerMessage = Readymsg
            End If
            myTimer.Start()
            Me.ServerActiveState = JalreTia.ServerActiveState.Live
            GC.Collect()
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
            Me.ServerMessage = Errormsg & vbNewLine & ex.Message
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Updates goods.pricein and every store row of the good in one transaction, so the two prices
    ''' cannot diverge if one statement fails; errors are rolled back and reported, not rethrown, so
    ''' the calling loop continues with the next row.
    ''' </summary>
    Private Sub CorrectRecipePrice(ByVal pricein As Double, ByVal goodid As Integer, ByVal operationsid As Integer)
        GlobalData.WHPro.dbApp.BeginTransaction()
        Try
            ' InvariantCulture keeps the decimal point as "." in the SQL text whatever the current
            ' culture is, e.g. 6.5 rather than 6,5.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set pricein=" & pricein.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where id=" & goodid.ToString & "")
            GlobalData.WHPro.dbApp.ExecuteNonQuery("update store set price=" & pricein.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where goodid=" & goodid.ToString & "")
            GlobalData.WHPro.dbApp.CommitTransaction()
        Catch ex As Exception
            GlobalData.WHPro.dbApp.RollBackTransaction()
            Me.ServerMessage = Errormsg & vbNewLine & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites only the pricein of the given operation row; like CorrectRecipePrice, it reports
    ''' failures through ServerMessage and rolls back instead of throwing.
    ''' </summary>
    Private Sub CorrectOnlyRecipePrice(ByVal pricein As Double, ByVal goodid As Integer, ByVal operationsid As Integer)
        GlobalData.WHPro.dbApp.BeginTransaction()
        Try
            GlobalData.WHPro.dbApp.ExecuteNonQuery("update operations set pricein=" & pricein.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where id=" & operationsid.ToString & "")
            GlobalData.WHPro.dbApp.CommitTransaction()
        Catch ex As Exception
            GlobalData.WHPro.dbApp.RollBackTransaction()
            Me.ServerMessage = Errormsg & vbNewLine & ex.Message
        End Try
    End Sub

    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' The encoding is looked up by the ServerEncoding setting and stored in a shared
            ' field, so all instances use the one set by the most recent start.
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(Me.ServerEncoding))
            Try
                ' The Started flag makes a second call a no-op while the server is already
                ' running.
                If Not Started Then
                    Started = True
                    GlobalData.WHProInit(True)
                    Try
                        Select Case StartTypeGetData
                            Case StartTypes.OnlyStart
                                ' OnlyStart runs one recalculation synchronously and then shuts
                                ' the server down; WorkWithRecipes restarts the timer on success,
                                ' so it is stopped again right after.
                                WorkWithRecipes()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                StopWorking()
                                Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
                                Exit Sub
                            Case StartTypes.MinInterval
                                ' Inside this case the condition is always met, so the interval is
                                ' GetDataInterval minutes in milliseconds, e.g. 5 gives 300000.
                                myTimer.Interval = If(StartTypeGetData = StartTypes.MinInterval, GetDataInterval * 60000, 1 * 60 * 1000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.EveryDayAtExactTime
                                ' A one-second tick lets myTimer_Tick detect the exact scheduled
                                ' second.
                                myTimer.Interval = 1 * 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.AfterIntervals
                                myTimer.Interval = 1 * 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        Managers.Logger.RegisterMessage(Me, "Started")
                        GC.Collect()
                    Catch ex As Exception
                        Managers.Logger.RegisterMessage(Me, ex)
                        Me.ServerMessage = Errormsg & vbNewLine & ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
                        Started = False
                        Exit Sub
                    End Try

                    Me.ServerActiveState = JalreTia.ServerActiveState.Live
                End If
            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
                Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
                Me.StopWorking()
                Started = False
            End Try
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    Public Overrides Sub StopWorking()
        Try
            ' Started is cleared before anything else, so repeated or nested calls, such as those
            ' from WorkWithRecipes, do nothing after the first.
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
            End If
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ' ReSharper disable InconsistentNaming
    Public Overrides Function ToString() As String
        ' ReSharper restore InconsistentNaming
        Return SERVER_TYPE_NAME
    End Function

End Class
