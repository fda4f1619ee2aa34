' Turns recent purchase or sale orders in the warehouse database into sale or transfer documents
' on a schedule, and can print each new document. The constructor switches on the settings this
' server reads and relabels two of them, Initialize picks the UI wording and the operation choices
' from the UI culture, and StartWorking copies the report templates and arms the timer for the
' chosen start type. Each tick calls WorkWithOrders, which stops the timer while it runs and
' restarts it only when every order has been handled. A handled order is tagged by appending
' "Processed:Transfers;" to its note, which keeps it out of later runs. Initialize must run before
' WorkWithOrders, because the culture strings it sets choose the note wording and the print
' template.
Imports System.Text
Imports System.Timers
Imports JalreTia


''' <summary>
''' Device server hosted by the JalreTia framework; the host reads its settings through the
''' inherited properties and drives it through StartWorking and StopWorking.
''' </summary>
Public Class WarehouseProAutomaticTransfers
    Inherits JalreTia.DeviceServer

    ''' <summary>
    ''' ToString returns this name, and the constructor uses ToString as the key into
    ''' GlobalTranslateManager, so changing it changes which translation set is edited.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Automatic Transfers"
    ''' <summary>
    ''' Set in StartWorking from the ServerEncoding setting through GlobalData.EncodingDictionary.
    ''' </summary>
    Shared defString As Encoding
    Dim OrderNumString As String = ""
    Dim FromString As String = ""
    ''' <summary>
    ''' Raises Elapsed on a thread-pool thread, handled by myTimer_Tick; StartWorking sets its
    ''' interval, and WorkWithOrders stops it for the length of a run.
    ''' </summary>
    Dim WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' End of the previous tick window in the PerTime modes; StartWorking resets it so the first
    ''' window begins when the server starts.
    ''' </summary>
    Private LastTickTime As Date = Date.Now

    Dim ds As New DataSet
    Dim ds1 As New DataSet
    ''' <summary>
    ''' Uppercase code ("BG", "EN", "RU" or "RO") set in Initialize; WorkWithOrders picks the order
    ''' wording and the report template by it. It stays empty for any other UI language, which
    ''' leaves printTemplate empty.
    ''' </summary>
    Dim Culture As String = ""
    Dim NoSupportServerMsg As String = ""
    Dim NoSupportMethod As String = ""
    Dim Errormsg As String = ""
    ''' <summary>
    ''' Order wording placed in the note of each new document; it keeps its last value when Culture
    ''' matches no branch.
    ''' </summary>
    Dim StrOpertype As String = ""
    Dim AutomaticTransferMsg As String = ""
    Dim NewTransferStr As String = ""
    Dim ToObjectStr As String = ""
    Dim NewSaleStr As String = ""
    Dim AutomaticSaleMsg As String = ""

    ''' <summary>
    ''' The inherited flags set to True cover the settings this class reads, among them
    ''' DocumentType, ServerObject, OptionList, AlternativeUnload, StartTypeGetData, GetDataInterval
    ''' and TimeToGetData.
    ''' </summary>
    Sub New()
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
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = True
        _ServerPartner = False

        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False

        _DocumentType = True
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _StringOption2 = False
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

        _OptionList = True
        LicenseRequired = True
        ' Each key is removed before it is added, so the label is replaced rather than added a
        ' second time. AlternativeUnload is shown as automatic print because WorkWithOrders uses
        ' it to print each new document, and also to filter order lines by stock.
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("AlternativeUnload", "Automatic print")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("AlternativeUnload", "Автоматическая печать")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("AlternativeUnload", "Автоматичен печат")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("AlternativeUnload", "Imprimarea automată")
        ' OptionList is shown as the target operation because it carries the Sale or Transfer
        ' choice that WorkWithOrders parses.
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("OptionList", "To operation")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("OptionList", "К операции")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("OptionList", "Към операция")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("OptionList", "Pentru funcționarea")

        ' The two order kinds this server reads. WorkWithOrders maps PurchaseOrder to OperType 12
        ' and SaleOrder to OperType 19 in its queries.
        DocumentTypes = New List(Of JalreTia.MIOperation) From {JalreTia.MIOperation.SaleOrder, JalreTia.MIOperation.PurchaseOrder}
        SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.Com}

        MyBase.SetCulture()

        ' StartWorking calls WHProInit(True) again before the first run.
        GlobalData.WHProInit(True)
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString()
        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.XML}
    End Sub

    ''' <summary>
    ''' Picks the wording by the parent of the UI culture, so "bg-BG" takes the "bg" branch. The two
    ''' list items become the OptionList choices, and WorkWithOrders matches their exact text in all
    ''' four languages, so any word changed here must also change in its Select Case. For any other
    ''' language no strings are set and the list stays empty.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim lv As New System.Windows.Forms.ListView
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            OrderNumString = "Получена заявка №"
            FromString = " от "
            Culture = "BG"
            NoSupportServerMsg = "Тази функция работи само с бази данни тип MSDE,MS SQL Server и MySQL Server"
            NoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. Приложението не работи с партиди!"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            AutomaticTransferMsg = "Автоматичен трансфер по "
            AutomaticSaleMsg = "Автоматична продажба по "
            NewSaleStr = "Издадена нова продажба "
            NewTransferStr = "Издаден нов трансфер "
            ToObjectStr = " към обект: "
            lv.Items.Add("Продажба")
            lv.Items.Add("Трансфер")
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            OrderNumString = "Received order №"
            FromString = " from "
            Culture = "EN"
            NoSupportServerMsg = "This function work only with database type MSDE,MS SQL Server and MySql Server"
            NoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. Приложението не работи с партиди!"
            Errormsg = "An error has occurred, a description of the error:"
            AutomaticTransferMsg = "Automatic transfer "
            NewTransferStr = "Released a new transfer "
            AutomaticSaleMsg = "Automatic sale "
            NewSaleStr = "Released a new sale"
            ToObjectStr = " to object: "
            lv.Items.Add("Sale")
            lv.Items.Add("Transfer")
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            OrderNumString = "Получен клиентский заказ №"
            FromString = " от "
            Culture = "RU"
            NoSupportServerMsg = "Эта функция работает только с базами данных  MSDE,MS SQL Server и MySQL Server"
            NoSupportMethod = "Для текущей базы данных выбран метод работы с партиями. Модуль не работает с партиями!"
            Errormsg = "Произошла ошибка, описание ошибки:"
            AutomaticTransferMsg = "Автоматическое перемещение по "
            NewTransferStr = "Выполнено новое перемещение "
            AutomaticSaleMsg = "Автоматическая продажа "
            NewSaleStr = "Выполнена новая продажа "
            ToObjectStr = " на объект: "
            lv.Items.Add("Продажа")
            lv.Items.Add("Перемещение")
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            FromString = " de la "
            Culture = "RO"
            NoSupportServerMsg = "Această lucrare funcție numai cu tipul de bază de date MSDE, MS SQL Server si MySQL server"
            NoSupportMethod = "Baza de date curentă este selectată metoda de lucru cu părțile.Modulul nu a conlucra cu părțile!"
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            AutomaticTransferMsg = "Automată circulație "
            NewTransferStr = "Realizat un nou transfer "
            ToObjectStr = " de opoziție: "
            AutomaticSaleMsg = "Automată vânzare  "
            NewSaleStr = "Realizat un nou vânzare "
            lv.Items.Add("Vânzare")
            lv.Items.Add("Transfer")
        End If

        ' The list is handed to the host through GlobalData.ListViewOption. It has checkboxes but
        ' no single-check limit; WorkWithOrders accepts exactly one checked item.
        lv.CheckBoxes = True
        lv.MultiSelect = False
        lv.Scrollable = True
        lv.Height = 200
        lv.View = View.List
        GlobalData.ListViewOption = lv
    End Sub

    ''' <summary>
    ''' Runs on each Elapsed event and chooses what to do from StartTypeGetData. Any exception is
    ''' logged, the timer stops and the server is put in the Error state.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeGetData

                Case JalreTia.StartTypes.PerInterval
                    ' Runs on every tick; StartWorking set the interval to GetDataInterval
                    ' minutes.
                    WorkWithOrders()

                Case JalreTia.StartTypes.PerTime
                    ' Every whole second since the previous tick is checked, so a tick that
                    ' arrives late does not skip the scheduled second. A run fires at most once a
                    ' day.
                    Dim cTime As Date = Date.Now
                    ' LastTickTime is updated before the check, so the next window starts here
                    ' even if WorkWithOrders throws.
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' The time of day is tried on the previous tick's date and on the current
                    ' date, so a window that spans midnight still matches. Example: scheduled
                    ' 00:00:00, previous tick 23:59:59.6 on day 1, current tick 00:00:00.6 on day
                    ' 2; only the day-2 candidate lies in the window.
                    If SecondPassed(lastTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) Then
                        WorkWithOrders()
                    End If

                Case JalreTia.StartTypes.PerTimeInterval
                    ' The date is compared too, so this mode runs only once.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' TimeToGetData is used whole, date included.
                    If SecondPassed(TimeToGetData, lastTime, cTime) Then
                        WorkWithOrders()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = "Error:" & ControlChars.CrLf & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = JalreTia.ServerActiveState.Error
        End Try

        ' Runs after both the normal path and the catch.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Writes the four embedded report templates into a Documents folder under the current
    ''' directory when they are missing. Existing files are left as they are, so an edited template
    ''' stays. Errors are ignored, so a failure only shows up when printing loads the template.
    ''' </summary>
    Private Sub CopyFilesToDocuments()
        Try
            If Not IO.Directory.Exists(Environment.CurrentDirectory & "\Documents") Then
                IO.Directory.CreateDirectory(Environment.CurrentDirectory & "\Documents")
            End If
            If Not IO.File.Exists(Environment.CurrentDirectory & "\Documents\PrintDocBG.rpt") Then
                Dim buffer() As Byte = My.Resources.RptPrintDocBG
                IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocBG.rpt", buffer)
            End If
            If Not IO.File.Exists(Environment.CurrentDirectory & "\Documents\PrintDocEN.rpt") Then
                Dim buffer() As Byte = My.Resources.RptPrintDocEN
                IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocEN.rpt", buffer)
            End If
            If Not IO.File.Exists(Environment.CurrentDirectory & "\Documents\PrintDocRU.rpt") Then
                Dim buffer() As Byte = My.Resources.RptPrintDocRU
                IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocRU.rpt", buffer)
            End If
            If Not IO.File.Exists(Environment.CurrentDirectory & "\Documents\PrintDocRO.rpt") Then
                Dim buffer() As Byte = My.Resources.RptPrintDocRO
                IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocRO.rpt", buffer)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reloads goods, checks the database and settings, reads untagged orders from the last 30 days
    ''' and turns each into one document. Each document is saved, printed when AlternativeUnload is
    ''' on, and its order tagged. The timer stays stopped after any early exit or error and restarts
    ''' only when the loop finishes.
    ''' </summary>
    Private Sub WorkWithOrders()
        GlobalData.WHPro.LoadGoods(True)

        ' No further ticks are raised while orders are being processed; the timer starts again
        ' only at the end of the loop.
        myTimer.Stop()
        Dim DB As Integer
        Dim d As New DataSet
        Dim d1 As New DataSet
        Dim orderLines As DataSet
        Dim dr As DataRow
        Dim val As Object
        Dim ToObjectName As String
        Dim InObjectName As String
        Dim ToObject As Telbebex.Common.CommonModule.TObject
        Dim InObject As Telbebex.Common.CommonModule.TObject
        Dim OperType As Integer = 0
        Dim DocType As Integer = 0
        Dim strInPath As String
        Dim dr0 As DataRow
        Dim CrystalReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim CrystalReportViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer
        Dim Partner As Telbebex.Common.CommonModule.TPartner

        If Culture = "BG" Then
            If DocumentType = JalreTia.MIOperation.PurchaseOrder Then
                StrOpertype = " заявка "
            End If
            If DocumentType = JalreTia.MIOperation.SaleOrder Then
                StrOpertype = " поръчка "
            End If
        End If
        If Culture = "EN" Then
            If DocumentType = JalreTia.MIOperation.PurchaseOrder Then
                StrOpertype = " request "
            End If
            If DocumentType = JalreTia.MIOperation.SaleOrder Then
                StrOpertype = " order "
            End If
        End If
        If Culture = "RU" Then
            If DocumentType = JalreTia.MIOperation.PurchaseOrder Then
                StrOpertype = " заказ поставщику "
            End If
            If DocumentType = JalreTia.MIOperation.SaleOrder Then
                StrOpertype = " клиентский заказ "
            End If
        End If
        If Culture = "RO" Then
            If DocumentType = JalreTia.MIOperation.PurchaseOrder Then
                StrOpertype = " request "
            End If
            If DocumentType = JalreTia.MIOperation.SaleOrder Then
                StrOpertype = " order "
            End If
        End If
        ServerActiveState = JalreTia.ServerActiveState.OK
        DB = CInt(GlobalData.WHPro.dbApp.DatabaseType)
        Dim WorkMetod As Integer
        WorkMetod = CInt(GlobalData.WHPro.config.WorkMethod)
        ' WorkMethod values above 1 stop the server. MsgBox blocks this thread until the user
        ' closes it.
        If WorkMetod > 1 Then
            MsgBox(NoSupportMethod, MsgBoxStyle.Information)
            MyBase.StopWorking()
            Me.StopWorking()
            myTimer.Stop()
            GC.Collect()
            Exit Sub
        End If
        ' DB 1 is queried with SQL Server syntax and DB 2 with MySQL syntax, and DB 0 is refused
        ' here. Any other value leaves d without tables, so d.Tables(0) throws and the catch stops
        ' the server.
        If DB = 0 Then
            MyBase.StopWorking()
            Me.StopWorking()
            myTimer.Stop()
            MsgBox(NoSupportServerMsg, MsgBoxStyle.Information)
            GC.Collect()
            Exit Sub
        End If
        Dim printTemplate As String = ""
        ' DocType is the OperType of the orders to read; it stays 0 if DocumentType is neither
        ' order kind.
        If DocumentType = JalreTia.MIOperation.PurchaseOrder Then
            DocType = 12
        End If
        If DocumentType = JalreTia.MIOperation.SaleOrder Then
            DocType = 19
        End If
        ' A relative path joined to the current directory when printing, the same folder
        ' CopyFilesToDocuments fills.
        If Culture = "BG" Then
            printTemplate = "\Documents\PrintDocBG.rpt"
        End If
        If Culture = "EN" Then
            printTemplate = "\Documents\PrintDocEN.rpt"
        End If
        If Culture = "RU" Then
            printTemplate = "\Documents\PrintDocRU.rpt"
        End If
        If Culture = "RO" Then
            printTemplate = "\Documents\PrintDocRO.rpt"
        End If

        ' The checked items arrive joined by ";", and removing it gives the bare word. With two
        ' items checked, "Sale;Transfer;" becomes "SaleTransfer", which matches no case and stops
        ' the server.
        Dim strTypeOper As String = OptionList.Replace(";", "")

        Select Case strTypeOper
            Case "Продажба", "Sale", "Продажа", "Vânzare"
                OperType = 2
            ' English and Romanian share the word "Transfer", so it is listed twice.
            Case "Трансфер", "Transfer", "Перемещение", "Transfer"
                OperType = 8
            Case Else
                MsgBox("Choose operation", MsgBoxStyle.Critical, "Error")
                ' The timer was already stopped, so nothing runs until the server is started
                ' again.
                StopWorking()
                Exit Sub
        End Select
        ToObjectName = ""
        ' Empty or a single space becomes "%", which LIKE matches against any object name, so
        ' stock is summed over all objects. Any other name is also used as a LIKE pattern, so "%"
        ' or "_" in it act as wildcards.
        If ServerObject = "" Or ServerObject = " " Then
            ToObjectName = "%"
        Else
            ToObjectName = ServerObject
        End If
        Dim Number As String
        ' Holds the current order's Acct; it goes into the new document's note and selects the
        ' rows to tag.
        Number = " "
        Try

            If DB = 1 Then
                ' Reads orders of type DocType that have a partner, are dated within the last 30
                ' days and carry no tag. Grouping gives one row per Acct, object and partner.
                d = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id where o.partnerid<>0 and o.OperType=" & DocType.ToString & " and o.date>=getdate()-30 and o.note not like '%Processed:Transfers%' group by o.objectid,o.Acct,ob.name,p.company")
            End If
            If DB = 2 Then
                d = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id where o.partnerid<>0 and o.OperType=" & DocType.ToString & " and o.date>=CURDATE()-30 and o.note not like '%Processed:Transfers%' group by o.objectid,o.Acct,ob.name,p.company")
            End If

            ' dr(0) is the order's Acct.
            For Each dr In d.Tables(0).Rows
                Number = dr(0).ToString
                orderLines = New DataSet
                If DB = 1 Then
                    ' Reads the order's lines in id order. The columns are GoodId (0), Qtty (1),
                    ' PartnerCompany (2), Object (3) and the stock sum (4), which adds qtty*sign
                    ' over all operations of that good in objects whose name matches ToObjectName.
                    ' Single quotes are doubled to keep each value inside its SQL literal.
                    orderLines = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.goodid AS [GoodId], operations.Qtty AS [Qtty],partners.Company AS [PartnerCompany],objects.Name AS [Object],ISNULL((select sum(o.qtty*o.sign) from operations o left join objects ob on o.objectid=ob.id where o.goodid=operations.goodid and ob.name like '" & ToObjectName.Replace("'", "''") & "'),0) as [Nali4novobekta] FROM ((operations LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID  WHERE operations.PartnerID <> 0 AND operations.acct = '" & dr(0).ToString.Replace("'", "''") & "' AND operations.OperType = " & DocType.ToString & "  ORDER BY operations.id")
                End If
                If DB = 2 Then
                    orderLines = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.goodid AS `GoodID`, operations.Qtty AS `Qtty`,partners.Company AS `PartnerCompany`,objects.Name AS `Object`,IFNULL((select sum(o.qtty*o.sign) from operations o left join objects ob on o.objectid=ob.id where o.goodid=operations.goodid and ob.name like '" & ToObjectName.Replace("'", "''") & "'),0) as `Nali4novobekta` FROM ((operations LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID  WHERE operations.PartnerID <> 0 AND operations.acct = '" & dr(0).ToString.Replace("'", "''") & "' AND operations.OperType = " & DocType.ToString & "  ORDER BY operations.id")
                End If
                ' val is late-bound, so Init, AddByID, Save, note, DocDate and DocNumber are
                ' resolved at run time on whichever operation was created.
                val = New Object
                If OperType = 8 Then
                    val = New JalreTia.Operations.TransferOperation(GlobalData.WHPro)
                End If
                If OperType = 2 Then
                    val = New JalreTia.Operations.SaleOperation(GlobalData.WHPro)
                End If

                ' Takes the order's object from its first line; the first query found this Acct
                ' under the same filters, so at least one line is expected.
                InObjectName = orderLines.Tables(0).Rows(0).Item(3).ToString

                If Not GlobalData.WHPro.objects.Find(InObjectName) = False Then
                    GlobalData.WHPro.objects.Find(1)
                End If
                ' InObject is read right after the Find calls on the order's object, before the
                ' ServerObject Find below moves the objects collection to another record.
                InObject = GlobalData.WHPro.objects.Object


                If Not GlobalData.WHPro.objects.Find(ServerObject) = False Then
                    GlobalData.WHPro.objects.Find(1)
                End If

                If Not GlobalData.WHPro.partners.Find(orderLines.Tables(0).Rows(0).Item(2).ToString) = False Then
                    GlobalData.WHPro.partners.Find(1)
                End If

                ' ToObject is read after the ServerObject Find, and Partner after the partner
                ' Find; the order of these reads decides which record each variable gets.
                ToObject = GlobalData.WHPro.objects.Object
                Partner = GlobalData.WHPro.partners.Partner

                ' A transfer gets the ServerObject record and the order's object; a sale gets the
                ' order's partner and the order's object.
                If OperType = 8 Then
                    val.Init(ToObject, InObject)
                End If
                If OperType = 2 Then
                    val.Init(Partner, InObject)
                End If

                Dim linesRead As Integer = 0

                ' A transfer to its own source is skipped and this order stays unmarked; the orders
                ' after it are still turned.
                If ToObject.Name = InObject.Name And OperType = 8 Then
                    Continue For
                Else
                    ' linesRead counts the lines added.
                    For Each dr0 In orderLines.Tables(0).Rows
                        If AlternativeUnload Then
                            ' Only lines whose stock sum exceeds the ordered quantity are added,
                            ' and the test is strict. Example: ordered 5 with stock 8 is added;
                            ' with stock 5 it is not.
                            If dr0(4) > dr0(1) Then
                                val.AddByID(dr0(0), dr0(1))
                                linesRead = linesRead + 1
                            End If
                        Else
                            val.AddByID(dr0(0), dr0(1))
                            linesRead = linesRead + 1
                        End If
                    Next

                    ' An order with no line added is skipped without being marked, so it is read
                    ' again on every run.
                    If linesRead = 0 Then
                        Continue For
                    End If
                    ' The note joins the chosen wording with the order number, so with EN wording
                    ' a transfer from purchase order 1042 reads "Automatic transfer " + " " + "
                    ' request " + "1042".
                    val.DocDate() = Date.Today
                    If OperType = 8 Then
                        val.note = AutomaticTransferMsg & " " & StrOpertype & Number.ToString
                    End If
                    If OperType = 2 Then
                        val.note = AutomaticSaleMsg & " " & StrOpertype & Number.ToString
                    End If
                    ' DocNumber is read after Save. It is used in the status message and, when
                    ' printing, as the Acct that selects the new document's rows.
                    val.Save()
                    If OperType = 8 Then
                        ServerMessage = NewTransferStr & val.DocNumber.ToString & ToObjectStr & InObjectName.ToString
                    End If
                    If OperType = 2 Then
                        ServerMessage = NewSaleStr & val.DocNumber.ToString
                    End If

                    ' Rereads the new document's rows by its Acct and OperType 2 or 8, with goods,
                    ' partner, object, user, the default registration row and the configuration
                    ' row whose key matches "configkey20". The order's object name is added as the
                    ' constant column InObject.
                    If AlternativeUnload Then
                        If DB = 1 Then
                            d1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS [Acct], operations.Date AS [Date],goods.Code AS [Code],goods.Name AS [GoodName],goods.Name2 AS [GoodName2],goods.Barcode1 AS [Barcode1],goods.Barcode2 AS [Barcode2],goods.Barcode3 AS [Barcode3],goods.Catalog1 AS [Catalog1],goods.Catalog2 AS [Catalog2],goods.Catalog3 AS [Catalog3],goodsgroups.name AS [GroupName],goods.Measure1 AS [Measure1],goods.Measure2 AS [Measure2],goods.Ratio AS [Ratio],partners.Company AS [PartnerCompany],partners.City AS [PartnerCity],partners.Address AS [PartnerAddress],partners.MOL AS [PartnerMOL],partners.Phone AS [PartnerPhone],objects.Name AS [Object], users.Name AS [UserName], goods.Measure1 AS Measure1, operations.Qtty AS [Qtty],operations.PriceOut AS [Price],  operations.VatOut AS [VAT], (operations.Qtty * operations.PriceOut) AS [Sum], (operations.Qtty * operations.VatOut) AS [VAT1], operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as [MyCompany],Registration.City as [MyCity],Registration.Address as [MyAddress],Registration.MOL  as [MyMol],Registration.Phone as [MyPhone],Registration.Bulstat as [MyBulstat],configuration.value as [PricesWithVat],'" & InObjectName.ToString.Replace("'", "''") & "' as [InObject] FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & val.DocNumber.ToString.Replace("'", "''") & "' AND operations.OperType = " & OperType & " and registration.isdefault = -1 and configuration.[key] like '" & "configkey20" & "' ORDER BY operations.id")

                        End If
                        If DB = 2 Then
                            d1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS `Acct`, operations.Date AS `Date`,goods.Code AS `Code`,goods.Name AS `GoodName`,goods.Name2 AS `GoodName2`,goods.Barcode1 AS `Barcode1`,goods.Barcode2 AS `Barcode2`,goods.Barcode3 AS `Barcode3`,goods.Catalog1 AS `Catalog1`,goods.Catalog2 AS `Catalog2`,goods.Catalog3 AS `Catalog3`,goodsgroups.name AS `GroupName`,goods.Measure1 AS `Measure1`,goods.Measure2 AS `Measure2`,goods.Ratio AS `Ratio`,partners.Company AS `PartnerCompany`,partners.City AS `PartnerCity`,partners.Address AS `PartnerAddress`,partners.MOL AS `PartnerMOL`,partners.Phone AS `PartnerPhone`,objects.Name AS `Object`, users.Name AS `UserName`, goods.Measure1 AS `Measure1`, operations.Qtty AS `Qtty`,operations.PriceOut AS `Price`,  operations.VatOut AS `VAT`, (operations.Qtty * operations.PriceOut) AS `Sum`, (operations.Qtty * operations.VatOut) AS `VAT1`, operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as `MyCompany`,Registration.City as `MyCity`,Registration.Address as `MyAddress`,Registration.MOL  as `MyMol`,Registration.Phone as `MyPhone`,Registration.Bulstat as `MyBulstat`,configuration.value as `PricesWithVat`,'" & InObjectName.ToString.Replace("'", "''") & "' as `InObject` FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & val.DocNumber.ToString.Replace("'", "''") & "' AND operations.OperType = " & OperType & " and registration.isdefault = -1 and configuration.`key` like '" & "configkey20" & "' ORDER BY operations.id")
                        End If
                        strInPath = Environment.CurrentDirectory & printTemplate
                        CrystalReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                        CrystalReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                        ' Loads the template, binds the rows and prints one collated copy of all
                        ' pages to the default printer; the viewer is never shown and is disposed
                        ' with the report.
                        CrystalReport.Load(strInPath)
                        CrystalReport.SetDataSource(d1.Tables(0))
                        CrystalReportViewer.ReportSource = CrystalReport
                        CrystalReport.PrintToPrinter(1, True, 0, 0)
                        CrystalReport.Close()
                        CrystalReport.Dispose()
                        CrystalReportViewer.Dispose()
                    End If

                    ' Tags every row of this order that lacks the tag, which keeps it out of the
                    ' first query next time. Tagging comes after Save and printing, so an
                    ' exception in either reaches the catch first and leaves the order untagged.
                    ' Acct is matched with LIKE.
                    If DB = 1 Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.note=operations.note+' Processed:Transfers;' from operations left join partners on operations.partnerid=partners.id" & " where operations.Opertype=" & DocType.ToString & " and operations.note not like '%Processed:Transfers%' and operations.acct like '" & Number.ToString.Replace("'", "''") & "'")
                    End If
                    If DB = 2 Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations,partners set operations.note=CONCAT(operations.note,' Processed:Transfers;') where operations.partnerid=partners.id" & " and operations.Opertype=" & DocType.ToString & " and operations.note not like '%Processed:Transfers%' and operations.acct like '" & Number.ToString.Replace("'", "''") & "'")
                    End If
                End If
            Next
            ' Reached only when every order has been handled without an exception.
            myTimer.Start()
            GC.Collect()
        Catch ex As Exception
            ' The error is logged and shown as the server message; the timer stays stopped until
            ' the server is started again.
            Managers.Logger.RegisterMessage(Me, ex)
            ServerMessage = Errormsg & ControlChars.CrLf & ex.Message
            MyBase.StopWorking()
            Me.StopWorking()
            myTimer.Stop()
            GC.Collect()
            Exit Sub
        End Try
        ' Reached only after the loop finishes, since the catch and the early checks all exit.
        ServerActiveState = JalreTia.ServerActiveState.Free
        GC.Collect()

    End Sub

    ''' <summary>
    ''' The start block runs only when Started is False, so a second call while running does
    ''' nothing. Errors in the timer setup reset Started and set the Error state; other errors are
    ''' logged by the outer handlers.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()

            ' A ServerEncoding with no entry in EncodingDictionary throws here, and the outer
            ' catch only logs it.
            defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

            Try
                If Me.Started = False Then
                    Me.Started = True
                    GlobalData.WHProInit(True)
                    CopyFilesToDocuments()
                    Try

                        Select Case StartTypeGetData
                            ' One run happens immediately, then the server is stopped and left in
                            ' the Error state; Exit Sub skips the "Started" log and the Free
                            ' state.
                            Case JalreTia.StartTypes.OnRequest
                                WorkWithOrders()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                Me.StopWorking()
                                ServerActiveState = JalreTia.ServerActiveState.Error
                                Exit Sub
                            Case JalreTia.StartTypes.PerInterval
                                ' The interval is in milliseconds, so a GetDataInterval of 5 gives
                                ' 5 * 60000 = 300000 ms. Inside this branch the If always takes
                                ' its first value.
                                myTimer.Interval = If(StartTypeGetData = JalreTia.StartTypes.PerInterval, GetDataInterval * 60000, 60000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case JalreTia.StartTypes.PerTime
                                ' One-second ticks let myTimer_Tick test each second against
                                ' TimeToGetData.
                                myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case JalreTia.StartTypes.PerTimeInterval
                                myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()


                        End Select
                        Managers.Logger.RegisterMessage(Me, "Started")
                        GC.Collect()

                    Catch ex As Exception
                        ' Started is reset to False so a later StartWorking call can try again.
                        Managers.Logger.RegisterMessage(Me, ex)
                        ServerMessage = "Error:" & ControlChars.CrLf & ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = JalreTia.ServerActiveState.Error
                        Me.Started = False
                        Exit Sub
                    End Try

                    ' Reached only after a start in one of the three timer modes.
                    ServerActiveState = JalreTia.ServerActiveState.Free

                End If

            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
                ServerActiveState = JalreTia.ServerActiveState.Error
                Me.StopWorking()
                Me.Started = False
            End Try

        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while Started is True and clears it first, so repeat calls from the error paths do
    ''' nothing after the first. A stopped server is reported with the Error state.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.Error
            End If

        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The constructor keys its translation edits on this value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
