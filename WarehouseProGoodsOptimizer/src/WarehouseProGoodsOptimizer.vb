' Runs warehouse goods maintenance as a scheduled device server: a timer fires Optimize, which
' applies one database operation chosen from the checked option list. CheckForOpertypesFromList
' turns the OptionList text into GlobalOpertype, and FindGoodsGroups turns GoodsGroupList into the
' SQL fragment GlobalGoodsGroupsIDs; Optimize reads both and must run after them. StartWorking
' arms myTimer from the send-side schedule settings and StopWorking disarms it, with Started
' guarding both against repeated calls. GlobalProduction builds production documents per object
' for recipe goods with negative stock, pausing the timer while it runs.
Imports System.Windows.Forms
Imports JalreTia
Imports JalreTia.Managers


Public Class WarehouseProGoodsOptimizer
    Inherits DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Goods Optimizer"

    Private Shared defString As System.Text.Encoding

    Private DS As New DataSet

    ''' <summary>
    ''' Elapsed handler is myTimer_Tick; the interval is set in StartWorking, either the configured
    ''' interval in minutes or one minute for time-based starts.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Operation chosen from the option list: 0 means nothing checked or recognised, and 1 to 4
    ''' select the branches of Optimize.
    ''' </summary>
    Private GlobalOpertype As Integer = 0
    ''' <summary>
    ''' End of the previous tick's window for the AtTime and AtDateTime checks; reset in
    ''' StartWorking so the first window starts at start-up.
    ''' </summary>
    Private LastTickTime As Date = Date.Now
    ''' <summary>
    ''' SQL prefix ending in " and ", placed directly before the rest of a WHERE clause; empty until
    ''' FindGoodsGroups builds it, and it keeps its last value when the group list is empty.
    ''' </summary>
    Private GlobalGoodsGroupsIDs As String = ""

    ''' <summary>
    ''' Localised success text chosen in StartWorking; it stays empty for a UI culture other than
    ''' the four handled.
    ''' </summary>
    Private MsgString As String = ""

    Private MsgStringBG As String = "Глобалното производство беше извършено успешно."
    Private MsgStringEN As String = "Global production was carried out successfully."
    Private MsgStringRO As String = "Producția globală a fost efectuat cu succes."
    Private MsgStringRU As String = "Глобальное производство было выполнено успешно"

    ''' <summary>
    ''' Suffix appended after the document count in the GlobalProduction message, chosen together
    ''' with MsgString.
    ''' </summary>
    Private MsgDocsString As String = ""
    Private MsgDocsStringBG As String = " документ(а)"
    Private MsgDocsStringEN As String = " document(s)"
    Private MsgDocsStringRO As String = " document(e)"
    Private MsgDocsStringRU As String = " документ(ы)"

    ''' <summary>
    ''' Sets the base-class switches, builds the option list that CheckForOpertypesFromList later
    ''' reads back as text, and registers this server's captions.
    ''' </summary>
    Public Sub New()
        Me._AutoStart = True
        Me._Enabled = True

        Me._Interface = False

        Me._Prefix = True

        Me._ServerId = True

        Me._ServerName = True

        Me._ServerType = True

        Me._Started = True

        ' Only the send-side schedule members are switched on, and those are the ones myTimer_Tick
        ' and StartWorking read (StartTypeSendData, TimeToSendData, SendDataInterval).
        Me._StartTypeSendData = True
        Me._StartTypeGetData = False

        Me._TimeToGetData = False
        Me._TimeToSendData = True

        Me._SendDataInterval = True
        Me._GetDataInterval = False

        Me._GlobalExchangeFolder = False

        Me._HTTPAddress = True

        Me._GoodsGroupList = True

        Me._UserLogin = True
        Me._UserPassword = True

        Me._OnlyTimeToGetData = False
        Me._OnlyTimeToSendData = True

        Me._MIPrice = False

        Me._ServerObject = True

        Me._UsePricesWithVAT = False

        Me._ImageFolder = False

        Me._StartDate = False
        Me._EndDate = False

        Me._FileType = False

        Me._AlternativeUnload = False


        Me._StringOption0 = False
        Me._PortNumber = False
        Me._BoolOption0 = False
        Me._OptionList = True

        Dim ListView As New ListView
        ' Each culture branch adds the same four labels. Their order is not the operation order:
        ' the third label selects operation 4 and the fourth selects 3. The label texts must stay
        ' identical to the Case strings in CheckForOpertypesFromList, because selection is matched
        ' by text. A culture outside the four leaves the list empty.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            ListView.Items.Add("Маркиране на стоки като често-използвани")
            ListView.Items.Add("Маркиране на стоки като изтрити")

            ListView.Items.Add("Маркиране на всички рецепти като често използвани")

            ListView.Items.Add("Изтриване на стоки без операции")
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            ListView.Items.Add("Маркиране на стоки като често-използвани")
            ListView.Items.Add("Маркиране на стоки като изтрити")

            ListView.Items.Add("Маркиране на всички рецепти като често използвани")

            ListView.Items.Add("Изтриване на стоки без операции")
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            ListView.Items.Add("Маркиране на стоки като често-използвани")
            ListView.Items.Add("Маркиране на стоки като изтрити")

            ListView.Items.Add("Маркиране на всички рецепти като често използвани")

            ListView.Items.Add("Изтриване на стоки без операции")
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            ListView.Items.Add("Маркиране на стоки като често-използвани")
            ListView.Items.Add("Маркиране на стоки като изтрити")

            ListView.Items.Add("Маркиране на всички рецепти като често използвани")

            ListView.Items.Add("Изтриване на стоки без операции")
        End If

        ' Check boxes let the user tick several labels; CheckForOpertypesFromList acts on just one
        ' of them.
        ListView.CheckBoxes = True
        ListView.MultiSelect = False
        ListView.Scrollable = True
        ListView.Height = 200
        ListView.View = View.List

        GlobalData.ListViewOption = ListView

        Me.LicenseRequired = True

        Me.SupportedInterfaces = New Generic.List(Of Interfaces) From {Interfaces.Unknown}

        Call MyBase.SetCulture()

        Call GlobalData.WHProInit(True)

        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

        Me.FileTypes = New Generic.List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.XLSX}

        ' Each key is removed and then added, so the text set here is the one left under that key.
        GlobalData.TranslateManager.bg.Remove("BoolOption0")
        GlobalData.TranslateManager.bg.Add("BoolOption0", "Стока 1")

        GlobalData.TranslateManager.bg.Remove("Optionlist")
        GlobalData.TranslateManager.bg.Add("Optionlist", "Вид оптимизация")

        GlobalData.TranslateManager.en.Remove("Optionlist")
        GlobalData.TranslateManager.en.Add("Optionlist", "Optimization type")

        GlobalData.TranslateManager.ro.Remove("Optionlist")
        GlobalData.TranslateManager.ro.Add("Optionlist", "Tip de optimizare")

        GlobalData.TranslateManager.ru.Remove("Optionlist")
        GlobalData.TranslateManager.ru.Add("Optionlist", "Тип оптимизации")


    End Sub

    ''' <summary>
    ''' Runs on each timer elapse and decides from StartTypeSendData whether this tick should
    ''' optimize; AtInterval optimizes on every tick because the interval itself is the schedule.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case Me.StartTypeSendData
                Case StartTypes.AtInterval
                    CheckForOpertypesFromList()
                    Optimize()
                Case StartTypes.AtTime
                    ' The timer ticks once a minute, so every whole second since the previous tick
                    ' is checked against TimeToSendData's time of day.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    ' The window is moved forward before the check, so each second is tested by
                    ' one tick only and the target fires once.
                    LastTickTime = cTime
                    ' Both the previous tick's date and the current date are tried so a target
                    ' just before midnight is still caught; e.g. last tick 23:59:30, now 00:00:30,
                    ' target 23:59:45 matches through lastTime's date.
                    If SecondPassed(lastTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) Then
                        CheckForOpertypesFromList()
                        Optimize()
                    End If
                Case StartTypes.AtDateTime
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' Here TimeToSendData is used as a full date and time, so this fires at most
                    ' once, on the tick whose window contains it.
                    If SecondPassed(TimeToSendData, lastTime, cTime) Then
                        CheckForOpertypesFromList()
                        Optimize()
                    End If
            End Select
        Catch ex As Exception
            ' Any failure stops the server and shows the error text, so a bad tick does not repeat
            ' every minute.
            Logger.RegisterMessage(Me, ex.Message)
            Me.StopWorking()
            Me.Started = False
            Me.ServerMessage = "Error: " & vbNewLine & ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Applies the single operation in GlobalOpertype; CheckForOpertypesFromList must have run
    ''' first. Every branch reports its counts through ServerMessage.
    ''' </summary>
    Private Sub Optimize()

        ' Nothing is checked, so no query runs and ServerMessage is left unchanged.
        If GlobalOpertype = 0 Then

            Return

        End If


        ' The group filter is rebuilt on every run, including operation 4, whose query does not
        ' use it.
        FindGoodsGroups()
        Dim dsGoodsNO As New DataSet
        Dim dsGoodsYES As New DataSet

        Dim rowGoodsNO As DataRow
        Dim rowGoodsYES As DataRow

        Dim Counter As Integer = 0
        Dim management As Integer = 0
        Select Case GlobalOpertype
            Case 1
                ' Total stock is summed over store rows per good; e.g. rows 5 and -2 give 3, which
                ' counts as positive. A good with no store rows gets a NULL sum, so neither this
                ' query nor the =0 query picks it up, and a negative total is not touched either.
                dsGoodsYES = GlobalData.WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " & GlobalGoodsGroupsIDs & " 1=1 group by goods.id having sum(store.qtty)>0 ")
                For Each rowGoodsYES In dsGoodsYES.Tables(0).Rows
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=-1 where id=" & CStr(rowGoodsYES.Item("ID")) & "")
                    Counter = Counter + 1
                Next

                ' Goods whose stock sums to exactly zero have the flag cleared, and management
                ' counts them.
                dsGoodsNO = GlobalData.WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " & GlobalGoodsGroupsIDs & " 1=1 group by goods.id having sum(store.qtty)=0 ")
                For Each rowGoodsNO In dsGoodsNO.Tables(0).Rows
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=0 where id=" & CStr(rowGoodsNO.Item("ID")) & "")
                    management = management + 1
                Next

                ' Counter holds goods flagged, management holds goods cleared.
                Me.ServerMessage = "Updated " & Counter & " goods as frequently used" & vbCrLf & management & " as used"

                dsGoodsNO = Nothing
                dsGoodsYES = Nothing

                Exit Sub
            Case 2

                ' The inverse of operation 1 on the deleted flag: zero-stock goods are marked
                ' deleted, and goods with positive stock are marked not deleted.
                dsGoodsNO = GlobalData.WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " & GlobalGoodsGroupsIDs & " 1=1 group by goods.id having sum(store.qtty)=0 ")
                For Each rowGoodsNO In dsGoodsNO.Tables(0).Rows
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set deleted=-1 where id=" & CStr(rowGoodsNO.Item("ID")) & "")
                    Counter = Counter + 1
                Next

                dsGoodsYES = GlobalData.WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " & GlobalGoodsGroupsIDs & " 1=1 group by goods.id having sum(store.qtty)>0 ")
                For Each rowGoodsYES In dsGoodsYES.Tables(0).Rows
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set deleted=0 where id=" & CStr(rowGoodsYES.Item("ID")) & "")
                    management = management + 1
                Next

                Me.ServerMessage = "Updated " & Counter & " goods as deleted" & vbCrLf & management & " as used"

                dsGoodsNO = Nothing
                dsGoodsYES = Nothing

                Exit Sub
            Case 3


                Dim DS_noOperationGoods As New DataSet
                Dim removed As Integer = 0

                ' Picks goods in the chosen groups that appear in no operations row, whatever
                ' their stock.
                DS_noOperationGoods = GlobalData.WHPro.dbApp.ExecuteDataset("select id from goods where " & GlobalGoodsGroupsIDs & " id not in ( select goodid from operations group by goodid ) ")
                For Each row As DataRow In DS_noOperationGoods.Tables(0).Rows
                    ' Positions the goods object on the id and removes it through Delete rather
                    ' than a direct SQL delete.
                    GlobalData.WHPro.goods.Find(CInt(row.Item("ID")))
                    GlobalData.WHPro.goods.Delete()
                    removed = removed + 1
                Next

                ServerMessage = "Deleted " & removed & " goods"

                DS_noOperationGoods = Nothing

                Exit Sub
            Case 4
                ' Ignores the group filter: every recipe not yet flagged is flagged, so running it
                ' again finds only newly added recipes.
                dsGoodsYES = GlobalData.WHPro.dbApp.ExecuteDataset("select id from goods where isRecipe=-1 and isveryused<>-1 ")
                For Each rowGoodsYES In dsGoodsYES.Tables(0).Rows
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=-1 where id=" & CStr(rowGoodsYES.Item("ID")) & "")
                    Counter = Counter + 1
                Next

                Me.ServerMessage = "Updated " & Counter & " goods as frequently used"

                dsGoodsYES = Nothing

                Exit Sub

        End Select


    End Sub

    ''' <summary>
    ''' Creates one production document per object for recipe goods with negative stock. The timer
    ''' is paused for the run and restarted only if the run reaches its end.
    ''' </summary>
    Private Sub GlobalProduction()
        Me.ServerActiveState = ServerActiveState.Optimizing
        Me.myTimer.Stop()
ReproduceAgain:
        Dim production_standard As New Telbebex.Operations.ProductionStandard(GlobalData.WHPro.dbApp,
                                                                             GlobalData.WHPro.dbApp,
                                                                             GlobalData.WHPro.config)
        Dim CreatedDocs As New ArrayList
        ' Only the date part of now is kept, by formatting and converting back, and it is used as
        ' the date of every document made in this run.
        Dim DocDate As Date = CDate(DateTime.Now.ToString("dd-MM-yyyy"))
        Dim ObjectID As Integer = 0
        Dim ObjectsDT As New DataTable("Objects")
        ObjectsDT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects").Tables(0)

        ' Selects the store rows of recipe goods that have negative stock in the object bound to
        ' the ? parameter.
        Dim sql As String = "SELECT goods.ID AS GoodID, store.Qtty AS Qtty, store.Price AS PriceIn, store.Lot AS Lot,goods.Priceout2 as PriceOut " &
        "FROM store, goods " &
        "WHERE store.GoodID = goods.ID " &
        "AND goods.IsRecipe = -1 " &
        "AND ObjectID = ? " &
        "AND Qtty < 0"


        ' A fresh ProductionStandard is made for each object, so each document holds only that
        ' object's rows.
        For Each rObject As DataRow In ObjectsDT.Rows
            ObjectID = CInt(rObject("ID"))

            Dim values() As Object = {ObjectID}
            Dim sqlOpers As String
            production_standard = New Telbebex.Operations.ProductionStandard(GlobalData.WHPro.dbApp,
                                                                                GlobalData.WHPro.dbApp,
                                                                                GlobalData.WHPro.config)
            production_standard.ObjectID = ObjectID
            production_standard.OperatorID = GlobalData.WHPro.config.ActiveUserID

            Dim dtResult As DataTable
            dtResult = GlobalData.WHPro.dbApp.ExecuteDataset(sql, values).Tables(0)


            ' ---------------------------- Ако няма резултат , минаване към следващия обект
            Dim goodid As Integer
            Dim qtty As Double
            Dim PriceIn As Double
            Dim PriceOut As Double
            Dim Lot As String
            Dim OperationData As New Telbebex.Operations.OperationData

            For Each rowProduce As DataRow In dtResult.Rows
                goodid = CInt(rowProduce("GoodID"))
                ' Negative stock becomes the quantity to produce; e.g. Qtty -3 gives 3.
                qtty = Math.Abs(CDbl(rowProduce("Qtty")))
                PriceIn = CDbl(rowProduce("PriceIn"))
                PriceOut = CDbl(rowProduce("PriceOut"))
                Lot = CStr(rowProduce("Lot"))

                ' Looks for OperType 21 operations on documents (Acct) that also hold an OperType
                ' 20 operation of this good, limited to goods with negative stock in the same
                ' object.
                sqlOpers = "SELECT operations.GoodID FROM operations, store " &
                    "WHERE Acct IN " &
                    "(SELECT Acct FROM operations WHERE GoodID = " & goodid & " AND OperType = " & CByte(20) & " GROUP BY Acct) " &
                    "AND OperType = " & CByte(21) & " AND operations.GoodID = store.GoodID " &
                    "AND store.ObjectID = " & CInt(ObjectID) & " AND store.Qtty < 0 "

                Dim result As Object = GlobalData.WHPro.dbApp.ExecuteScalar(sqlOpers)
                ' No such row was found, so the good is added to the document with the absolute
                ' quantity and the store prices, in currency 1 at rate 1.
                If result Is Nothing Then
                    OperationData.Barcode1 = String.Empty
                    OperationData.Catalog1 = String.Empty
                    OperationData.Code = String.Empty
                    OperationData.Currency = String.Empty
                    OperationData.Measure = String.Empty
                    OperationData.CurrencyRate = 1.0
                    OperationData.Name = String.Empty
                    OperationData.GoodID = CInt(rowProduce("GoodID"))
                    OperationData.CurrencyID = 1
                    OperationData.Discount = 0.0
                    OperationData.PriceIn = CDbl(rowProduce("PriceIn"))
                    OperationData.PriceOut = CDbl(rowProduce("PriceOut"))
                    OperationData.Quantity = Math.Abs(CDbl(rowProduce("Qtty")))
                    production_standard.AddOperationRow(OperationData)
                End If
            Next
            ' изход на цикъла , за стоката
            ' излиза на докумнтите
            If dtResult.Rows.Count > 0 Then
                ' An object with no negative recipe rows produces no document.
                production_standard.DocDate = DocDate
                If Not production_standard.Validate() Then
                    MsgBox("Error during production...", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                End If
                ' Saving assigns the document number collected for the price recalculation and the
                ' final count.
                production_standard.Save()
                CreatedDocs.Add(production_standard.DocNumber)
            End If
        Next

        ' Only the standard work method recalculates purchase prices, one call per created
        ' document number.
        If GlobalData.WHPro.config.WorkMethod = Telbebex.Setup.Configuration.TWorkMethod.wmStandard Then
            Dim recalculate_price_in As _
                    New Telbebex.Operations.RecalculatePriceIn(GlobalData.WHPro.dbApp, GlobalData.WHPro.config)
            For Each DocNum As Integer In CreatedDocs
                recalculate_price_in.Recalculate(Telbebex.Common.CommonModule.TOperType.otReproduced, DocNum)
            Next
        End If

        ' Without any created document the previous ServerMessage is kept.
        If (CreatedDocs.Count > 0) Then
            ServerMessage = MsgString & vbNewLine & CreatedDocs.Count.ToString & MsgDocsString
        End If

        ' With AlternativeUnload on, the whole pass is repeated until a pass creates no document.
        If CreatedDocs.Count > 0 And AlternativeUnload = True Then
            GoTo ReproduceAgain
        End If

        Me.myTimer.Start()
        ServerActiveState = ServerActiveState.Idle
    End Sub

    ''' <summary>
    ''' Opens the Main form without waiting for it to close.
    ''' </summary>
    Private Sub OpenSettings()
        Dim mainForm As New Main
        mainForm.Show()
    End Sub

    ''' <summary>
    ''' Turns the OptionList text into GlobalOpertype; Optimize reads the result.
    ''' </summary>
    Private Sub CheckForOpertypesFromList()

        ' --- Split 
        Dim ConfigArray() As String
        ' OptionList holds the checked labels separated by ";"; an empty string gives one empty
        ' entry that matches no Case.
        ConfigArray = Me.OptionList.Split(";")
        ' Reset first, so a label unchecked since the last run no longer selects its operation.
        GlobalOpertype = 0

        ' --- Compare value with that in the top
        For i = 0 To ConfigArray.Length - 1

            ' Entries are compared in list order and each match overwrites GlobalOpertype, so with
            ' several boxes checked only the last matching one runs. An entry that matches nothing
            ' leaves the value in place; with no matching entry it stays 0.
            Select Case ConfigArray.GetValue(i)

                Case "Маркиране на стоки като често-използвани"
                    GlobalOpertype = 1
                Case "Маркиране на стоки като често-използвани"
                    GlobalOpertype = 1
                Case "Маркиране на стоки като често-използвани"
                    GlobalOpertype = 1
                Case "Маркиране на стоки като често-използвани"
                    GlobalOpertype = 1

                Case "Маркиране на стоки като изтрити"
                    GlobalOpertype = 2
                Case "Маркиране на стоки като изтрити"
                    GlobalOpertype = 2
                Case "Маркиране на стоки като изтрити"
                    GlobalOpertype = 2
                Case "Маркиране на стоки като изтрити"
                    GlobalOpertype = 2

                Case "Изтриване на стоки без операции"
                    GlobalOpertype = 3
                Case "Изтриване на стоки без операции"
                    GlobalOpertype = 3
                Case "Изтриване на стоки без операции"
                    GlobalOpertype = 3
                Case "Изтриване на стоки без операции"
                    GlobalOpertype = 3

                Case "Маркиране на всички рецепти като често използвани"
                    GlobalOpertype = 4
                Case "Маркиране на всички рецепти като често използвани"
                    GlobalOpertype = 4
                Case "Маркиране на всички рецепти като често използвани"
                    GlobalOpertype = 4
                Case "Маркиране на всички рецепти като често използвани"
                    GlobalOpertype = 4

            End Select

        Next

    End Sub



    ''' <summary>
    ''' Builds GlobalGoodsGroupsIDs from the group names in GoodsGroupList for the goods queries in
    ''' Optimize.
    ''' </summary>
    Private Sub FindGoodsGroups()
        ' With no groups the previous fragment is kept, so a first run leaves it empty and the
        ' queries start directly with their own condition.
        If GoodsGroupList = "" Then
            Return
        End If

        ' --- Find the Global configuration
        Dim ConfigArray() As String
        ' The loop stops one short of the last element, so text after the final ";" is ignored;
        ' "Drinks;Food;" yields the two names Drinks and Food.
        ConfigArray = Me.GoodsGroupList.Split(";")

        Dim id As Integer
        GlobalGoodsGroupsIDs = " goods.groupid in ("
        ' --- Compare value with that in the top
        For i = 0 To ConfigArray.Length - 2

            Dim groupValues() As Object = {ConfigArray.GetValue(i).ToString}
            ' The name is passed as a parameter and matched with LIKE; only the first matching
            ' group's id is taken.
            Dim dtGroup As DataTable = GlobalData.WHPro.dbApp.ExecuteDataset("select id from goodsgroups where name like ? ", groupValues).Tables(0)
            If dtGroup.Rows.Count > 0 Then
                id = CInt(dtGroup.Rows(0).Item(0))
            Else
                ' A name with no group gives id 0, so that entry adds 0 to the IN list and the
                ' name is simply not matched.
                id = 0
            End If

            ' The first id is written without a leading comma and later ids with one.
            If (i = 0) Then
                GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & "" & id.ToString & ""
            Else
                GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & "," & id.ToString & ""
            End If

        Next

        ' With group ids 5 and 7 this gives " goods.groupid in (5,7) and ".
        GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & ") and "

    End Sub

    ''' <summary>
    ''' Picks the localised messages, arms myTimer and, for AtStart, runs one optimization and stops
    ''' again.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        ' Only the parent (neutral) culture is compared, so every regional variant of a language
        ' gets that language's messages.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
            MsgString = MsgStringBG
            MsgDocsString = MsgDocsStringBG
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
            MsgString = MsgStringEN
            MsgDocsString = MsgDocsStringEN
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
            MsgString = MsgStringRU
            MsgDocsString = MsgDocsStringRU
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
            MsgString = MsgStringRO
            MsgDocsString = MsgDocsStringRO
        End If

        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(Me.ServerEncoding))

        Try
            ' The Started guard makes a second call a no-op, so the timer is not armed twice.
            If Not Me.Started Then
                Me.Started = True

                GlobalData.WHProInit(True)

                ' E.g. SendDataInterval 5 gives 300000 ms; the time-based start types poll every
                ' 60000 ms and test the window in myTimer_Tick.
                Me.myTimer.Interval = If(Me.StartTypeSendData = StartTypes.AtInterval, Me.SendDataInterval * 60000, 60000)
                LastTickTime = Date.Now
                myTimer.Enabled = True
                myTimer.Start()

                Select Case StartTypeSendData
                    ' AtStart runs once and then calls StopWorking, which stops the timer that was
                    ' just started.
                    Case StartTypes.AtStart
                        CheckForOpertypesFromList()
                        Optimize()
                        Me.StopWorking()

                End Select

                Logger.RegisterMessage(Me, "Started")
            End If
        Catch ex As Exception
            ' A start failure is logged and the server is stopped so Started does not stay true
            ' for a server that is not running.
            Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try

        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Started is cleared before anything else, so repeated calls, such as the one from the tick
    ''' error handler, do nothing.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                myTimer.Stop()
                System.GC.Collect()


                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try

        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' The server type name is returned as the display text of the instance.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
