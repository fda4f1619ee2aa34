' Polls a Warehouse Pro database for newly arrived documents of one configured operation type
' (orders, sales, supplier receipts, transfers or write-offs) and announces each one by message
' box, by tray text and by an automatic Crystal Reports printout. The constructor picks localized
' strings from the UI culture, registers the option captions and copies the culture's report
' template to disk. StartWorking then arms a timer whose Elapsed handler decides, per start type,
' whether to call WorkWithOrders. WorkWithOrders stops the timer, reads one header row per
' document number, loads its lines for the notice and the printout, flags the processed rows in
' automatic mode so later runs skip them, and then restarts the timer. The fields Culture,
' ReportFolder, OrderNumString and ds1 carry state between these steps, and a failure during a
' timer-driven run stops the server.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Windows.Forms
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
''' <summary>
''' The settings this class reads (ServerObject, ServerPartner, PartnersGroupsIDList, DocumentType,
''' StartDate, EndDate, BoolOption0 to BoolOption3, StartTypeSendData, SendDataInterval,
''' TimeToSendData, ServerEncoding) come from the base class. BoolOption0 shows a message box,
''' BoolOption1 sets ServerMessage, BoolOption2 prints and BoolOption3 selects automatic mode.
''' </summary>
Public Class WarehouseProOrdersReceived
   Inherits JalreTia.DeviceServer
   ''' <summary>
   ''' Returned by ToString, which the constructor uses as the key into GlobalTranslateManager, so
   ''' changing this text moves the option captions to a different key.
   ''' </summary>
   Public Const SERVER_TYPE_NAME As String = "WarehousePro Orders Received"
   ''' <summary>
   ''' Shared by all instances, and each StartWorking replaces it with the encoding named by that
   ''' instance's ServerEncoding, so the instance started last decides its value.
   ''' </summary>
   Private Shared defString As Encoding
   ''' <summary>
   ''' Localized prefix of the notice, chosen from culture and document type at the start of each
   ''' run; when neither matches, it keeps the previous run's text.
   ''' </summary>
   Dim OrderNumString As String = ""
   ''' <summary>
   ''' Localized word placed between the document number and the object name in the notice.
   ''' </summary>
   Dim FromString As String = ""
   ''' <summary>
   ''' WithEvents lets myTimer_Tick handle Elapsed. System.Timers.Timer raises that event on a pool
   ''' thread, so WorkWithOrders stops the timer before working to keep runs from overlapping.
   ''' </summary>
   WithEvents myTimer As New System.Timers.Timer
   Dim ds As New DataSet
   ''' <summary>
   ''' Lines of the current document. For transfers it is filled before the notice and then reused
   ''' as the print source; for other types it is filled only when printing.
   ''' </summary>
   Dim ds1 As New DataSet
   ''' <summary>
   ''' One of bg, en, ru or ro, or empty when the UI culture matches none of them; it selects the
   ''' notice texts and the embedded report template.
   ''' </summary>
   Dim Culture As String = ""
   ''' <summary>
   ''' Shown when the database type is 0; like the two messages below, it stays empty for an
   ''' unmatched culture.
   ''' </summary>
   Dim NoSupportServerMsg As String = ""
   Dim Errormsg As String = ""
   Dim ErrorCopyFile As String = ""
   ''' <summary>
   ''' Copied from BoolOption3 at the start of each run; when True, runs look only at recent
   ''' unflagged rows and flag each document they process.
   ''' </summary>
   Dim AutoMode As Boolean = True
   ''' <summary>
   ''' Documents folder chosen by CheckForCrystalDocuments. It stays empty if that method throws
   ''' before choosing a folder, and WorkWithOrders then loads the template from the Documents
   ''' folder under the current directory.
   ''' </summary>
   Dim ReportFolder As String = ""

   ''' <summary>
   ''' Order matters here: the culture strings are set before CheckForCrystalDocuments runs at the
   ''' end, because it picks the template by Culture and reports errors with ErrorCopyFile and
   ''' Errormsg.
   ''' </summary>
   Sub New()
      ' The underscore flags pair with the base settings of the same name. Initialize later
      ' toggles _StartDate and _EndDate according to automatic mode.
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
      _ServerPartner = True
      _IPAddress = False
      _IPPort = False
      _Company = False
      _DatabasePath = False
      _DocumentType = True
      _StartDate = True
      _PartnersGroupsList = True
      _EndDate = True
      _GoodsGroup = False
      _GoodsGroupList = False
      _GlobalExchangeFolder = False

      _BoolOption0 = True
      _BoolOption1 = True
      _BoolOption2 = True
      _BoolOption3 = True

      _SendDataInterval = True
      _StartTypeSendData = True
      _TimeToSendData = True
      _OnlyTimeToSendData = True
      _OptionList = False
      LicenseRequired = True

      ' Only the parent culture is checked. A UI culture such as bg-BG has the parent bg, while a
      ' neutral or unlisted culture matches none of the four blocks and leaves every localized
      ' string empty.
      If Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
         FromString = " от "
         Culture = "bg"
         NoSupportServerMsg = "Тази функция работи само с бази данни тип MSDE,MS SQL Server и MySQL Server"
         Errormsg = "Възникнала е грешка, описание на грешката:"
         ErrorCopyFile = "Отказан достъп до файловата система."
      End If
      If Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
         FromString = " from "
         Culture = "en"
         NoSupportServerMsg = "This function work only with database type MSDE,MS SQL Server and MySql Server"
         Errormsg = "An error has occurred, a description of the error:"
         ErrorCopyFile = "Denied access to the file system."
      End If
      If Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
         FromString = " от "
         Culture = "ru"
         NoSupportServerMsg = "Эта функция работает только с базами данных  MSDE,MS SQL Server и MySQL Server"
         Errormsg = "Произошла ошибка, описание ошибки:"
         ErrorCopyFile = "Отказан доступ к файловой системе."
      End If
      If Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
         FromString = " de la "
         Culture = "ro"
         NoSupportServerMsg = "Această lucrare funcție numai cu tipul de bază de date MSDE, MSSQL Server si MySQL server"
         Errormsg = "O eroare a avut loc, o descriere a erorii:"
         ErrorCopyFile = "Refuzat accesul la sistemul de fișiere."
      End If
      ' The operation types offered for DocumentType; WorkWithOrders maps each of these five to a
      ' numeric OperType code.
      DocumentTypes = New List(Of JalreTia.MIOperation) From {JalreTia.MIOperation.Sale, JalreTia.MIOperation.Order, JalreTia.MIOperation.ReceiptFromSupplier, JalreTia.MIOperation.Transfer, JalreTia.MIOperation.WriteOff}
      SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.SQLQuery}
      MyBase.SetCulture()
      ' StartWorking calls WHProInit(True) again on each start.
      JalreTia.GlobalData.WHProInit(True)
      AssemblyVersion = Assembly.GetExecutingAssembly.GetName.ToString
      Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.DB}
      ' Runs here with whatever BoolOption3 holds at construction time.
      Initialize()
      'Translates
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption1")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption2")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption3")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Remove("OptionList")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Информация в MSGBox")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption1", "Информация в Tray")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption2", "Автоматичен печат")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption3", "Автоматичен режим")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).bg.Add("OptionList", "Печат на принтер")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption1")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption2")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption3")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Remove("OptionList")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption0", "Показать сообщение")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption1", "Информация o сообщений")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption2", "Автоматическая печать")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption3", "Автоматический выбор")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ru.Add("OptionList", "Принтеры для печати")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption0")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption1")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption2")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption3")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Remove("OptionList")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption0", "Show info in MSGBox")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption1", "Show info in Tray")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption2", "Automatic print")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption3", "Automatic selection")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).en.Add("OptionList", "Print to printer")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption1")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption2")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption3")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Remove("OptionList")

      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption0", "Afișa informații în MsgBox")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption1", "Afișa informații în Tava")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption2", "Automată de imprimare")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption3", "Selectare automată")
      JalreTia.GlobalData.GlobalTranslateManager(ToString).ro.Add("OptionList", "Imprimanta Print")

      ' Runs last because it depends on Culture, ErrorCopyFile and Errormsg, which are set above.
      CheckForCrystalDocuments()
   End Sub

   ''' <summary>
   ''' Publishes a checkable list view as the global ListViewOption. When BoolOption3 (automatic
   ''' mode) is on, it hides the start and end date settings, because automatic runs use a fixed
   ''' recent window instead of that range.
   ''' </summary>
   Public Overrides Sub Initialize()
      Dim lstV As New ListView
      lstV.CheckBoxes = True
      lstV.MultiSelect = True
      lstV.Scrollable = True
      lstV.Height = 200
      lstV.View = View.List
      JalreTia.GlobalData.ListViewOption = lstV
      If BoolOption3 Then
         _StartDate = False
         _EndDate = False
      Else
         _StartDate = True
         _EndDate = True
      End If
   End Sub

   ''' <summary>
   ''' Writes the report template embedded for the current culture into the Documents subfolder of
   ''' the install folder, but only when PrintDoc.rpt is not there yet, so an edited template is
   ''' kept. The Program Files path is tried before the x86 one. If neither install folder exists,
   ''' it goes to Documents under the current folder, where WorkWithOrders loads it from. Errors,
   ''' including denied access to Program Files, end up in ServerMessage.
   ''' </summary>
   Private Sub CheckForCrystalDocuments()
      Dim DocsFolder As String = ""
      Try
         If IO.Directory.Exists("C:\Program Files\Telbebex\Utility Center\") Then 'Check Folder
            If Not IO.Directory.Exists("C:\Program Files\Telbebex\Utility Center\Documents") Then 'Check Folder    
               IO.Directory.CreateDirectory("C:\Program Files\Telbebex\Utility Center\Documents") 'Create dir
            End If
            DocsFolder = "C:\Program Files\Telbebex\Utility Center\Documents"
         Else
            If IO.Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\") Then 'Check Folder
               If Not IO.Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\Documents") Then 'Check Folder    
                  IO.Directory.CreateDirectory("C:\Program files (x86)\Telbebex\Utility Center\Documents") 'Create dir
               End If
               DocsFolder = "C:\Program files (x86)\Telbebex\Utility Center\Documents"
            Else
               DocsFolder = Environment.CurrentDirectory & "\Documents"
               IO.Directory.CreateDirectory(DocsFolder)
            End If
         End If
         ' Set before the file check, so WorkWithOrders finds the folder even when the template
         ' already exists.
         ReportFolder = DocsFolder
         If Not IO.File.Exists(DocsFolder & "\PrintDoc.rpt") Then
            Dim data As Byte() = Nothing
            ' Culture comes from the constructor. With an empty Culture, data stays Nothing and
            ' WriteAllBytes throws, which the Catch turns into a ServerMessage.
            If Culture = "bg" Then
               data = My.Resources.PrintDocBG
            End If
            If Culture = "ru" Then
               data = My.Resources.PrintDocRU
            End If
            If Culture = "en" Then
               data = My.Resources.PrintDocEN
            End If
            If Culture = "ro" Then
               data = My.Resources.PrintDocRO
            End If
            File.WriteAllBytes(DocsFolder & "\PrintDoc.rpt", data)
         End If
      Catch ex As Exception
         ServerMessage = ErrorCopyFile & vbNewLine & Errormsg & vbNewLine & ex.Message
      End Try
   End Sub

   ''' <summary>
   ''' Runs on every Elapsed event and lets the start type decide whether this tick performs a run.
   ''' Any exception that escapes WorkWithOrders is logged and put in ServerMessage, and the server
   ''' is then stopped through the base StopWorking and marked Terminated.
   ''' </summary>
   Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
      Try
         Select Case StartTypeSendData
            ' ManualSend and PerMinutes both run on every tick; for PerMinutes, the interval set
            ' in StartWorking already spaces the runs.
            Case JalreTia.StartTypes.ManualSend
               WorkWithOrders()
            Case JalreTia.StartTypes.PerMinutes
               WorkWithOrders()
            ' With the one-minute interval used for this type, only hour and minute are compared.
            ' With TimeToSendData at 14:30, a run happens on a tick that falls within 14:30 on any
            ' day.
            Case JalreTia.StartTypes.OnlyAtTime
               Dim str As String = DateTime.Now.ToString("HH:mm")
               If str = TimeToSendData.ToString("HH:mm") Then
                  WorkWithOrders()
               End If
            ' The same check with the date included, so it matches only within that one minute of
            ' that one day. Both sides use the same format and culture, so the culture-dependent
            ' date separator does not affect the comparison.
            Case JalreTia.StartTypes.OnlyOnTheDate
               Dim str As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm")
               If str = TimeToSendData.ToString("dd/MM/yyyy HH:mm") Then
                  WorkWithOrders()
               End If
         End Select
         GC.Collect()
      Catch ex As Exception
         ' Also reached for errors that occur outside WorkWithOrders' own Try, such as in the
         ' partner group parsing or in reading the database type.
         JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
         ServerMessage = Errormsg & vbNewLine & ex.Message
         myTimer.Stop()
         MyBase.StopWorking()
         ServerActiveState = JalreTia.ServerActiveState.Terminated
      End Try
      GC.Collect()
   End Sub

   ''' <summary>
   ''' Escapes a value for use inside a single-quoted SQL literal. Quotes are doubled, and for
   ''' dbType 2 (the type whose queries use backticks and CURDATE) backslashes are doubled first.
   ''' Example: O'Neil\A becomes O''Neil\\A for type 2 and O''Neil\A otherwise. Nothing is returned
   ''' unchanged.
   ''' </summary>
   Private Shared Function SqlText(ByVal value As String, ByVal dbType As Integer) As String
      If value Is Nothing Then Return value
      If dbType = 2 Then value = value.Replace("\", "\\")
      Return value.Replace("'", "''")
   End Function

   ''' <summary>
   ''' Performs one pass over the database: it builds filters from the settings, reads one header
   ''' row per matching document, notifies about each and optionally prints it, flags it in
   ''' automatic mode and rearms the timer. Database type 0 is refused. Types 1 and 2 get the same
   ''' queries in two SQL dialects, so any change to a query must be made in both branches.
   ''' </summary>
   Private Sub WorkWithOrders()
      ' Stopped first so that no tick starts a second run while this one, including any message
      ' box it shows, is still going; it is restarted only after the whole loop completes.
      myTimer.Stop()
      ' Database type of the Warehouse Pro connection: 0 is refused below, and 1 or 2 selects the
      ' dialect of every query.
      Dim DBTip As Integer = JalreTia.GlobalData.WHPro.dbApp.DatabaseType
      Dim ds4 As New DataSet
      Dim ds5 As New DataSet
      Dim ObjectStr As String
      Dim PartnerStr As String
      Dim acct As String
      Dim DocType As Integer = 0
      Dim PartnersGroupsListID = ""
      ' Settings are read once per run, so a change takes effect on the next run.
      ObjectStr = ServerObject
      PartnerStr = ServerPartner
      PartnersGroupsListID = PartnersGroupsIDList
      AutoMode = BoolOption3
      ' A blank or empty group list adds no group filter. Any other value must be at least two
      ' characters long: a single character such as ; is emptied by the first Remove, and the
      ' second Remove then throws.
      If PartnersGroupsListID = " " Or PartnersGroupsListID = "" Then
         PartnersGroupsListID = " "
      Else
         ' The list is expected to be delimited at both ends. For example, ;3;7; becomes ,3,7, and
         ' then 3,7 after one character is trimmed from each end, giving the filter and pg.id in
         ' (3,7). Characters other than digits, commas, minus signs and spaces are then dropped.
         PartnersGroupsListID = PartnersGroupsListID.Replace(";", ",")
         PartnersGroupsListID = PartnersGroupsListID.Remove(0, 1)
         PartnersGroupsListID = PartnersGroupsListID.Remove(Len(PartnersGroupsListID) - 1, 1)
         PartnersGroupsListID = New String(PartnersGroupsListID.Where(Function(ch) Char.IsDigit(ch) OrElse ch = ","c OrElse ch = "-"c OrElse ch = " "c).ToArray())
         PartnersGroupsListID = " and pg.id in (" & PartnersGroupsListID & ")"
      End If

      ' A blank object or partner becomes the LIKE wildcard %, which matches any non-null name.
      If (ObjectStr = " ") Or (ObjectStr = "") Then ObjectStr = "%"
      If (PartnerStr = " ") Or (PartnerStr.ToString = "") Then PartnerStr = "%"

      ' Database type 0 is not supported: the server stops and the localized notice is shown, and
      ' the timer is not restarted.
      If DBTip = 0 Then
         MyBase.StopWorking()
         StopWorking()
         myTimer.Stop()
         MsgBox(NoSupportServerMsg, MsgBoxStyle.Information)
         GC.Collect()
      Else
         ' Active for the duration of the run; set back to Waiting only after the loop succeeds.
         ServerActiveState = JalreTia.ServerActiveState.Active
         ' The notice prefix depends on both culture and document type; an unmatched pair keeps
         ' the previous run's text.
         If Culture = "bg" Then
            If DocumentType = JalreTia.MIOperation.Order Then
               OrderNumString = "Получена заявка №"
            End If
            If DocumentType = JalreTia.MIOperation.Sale Then
               OrderNumString = "Получена поръчка №"
            End If
            If DocumentType = JalreTia.MIOperation.ReceiptFromSupplier Then
               OrderNumString = "Издадена стокова разписка за продажба №"
            End If
            If DocumentType = JalreTia.MIOperation.Transfer Then
               OrderNumString = "Получен трансфер №"
            End If
            If DocumentType = JalreTia.MIOperation.WriteOff Then
               OrderNumString = "Издаден документ за изписване №"
            End If
         End If
         If Culture = "en" Then
            If DocumentType = JalreTia.MIOperation.Order Then
               OrderNumString = "Received request №"
            End If
            If DocumentType = JalreTia.MIOperation.Sale Then
               OrderNumString = "Received order №"
            End If
            If DocumentType = JalreTia.MIOperation.ReceiptFromSupplier Then
               OrderNumString = "Issued sale receipt №"
            End If
            If DocumentType = JalreTia.MIOperation.Transfer Then
               OrderNumString = "Received transfer №"
            End If
            If DocumentType = JalreTia.MIOperation.WriteOff Then
               OrderNumString = "Issued write off document №"
            End If
         End If
         If Culture = "ru" Then
            If DocumentType = JalreTia.MIOperation.Order Then
               OrderNumString = "Получен заказ поставщику №"
            End If
            If DocumentType = JalreTia.MIOperation.Sale Then
               OrderNumString = "Получен клиентский заказ №"
            End If
            If DocumentType = JalreTia.MIOperation.ReceiptFromSupplier Then
               OrderNumString = "Выдана товарная накладная №"
            End If
            If DocumentType = JalreTia.MIOperation.Transfer Then
               OrderNumString = "Получено перемещение №"
            End If
            If DocumentType = JalreTia.MIOperation.WriteOff Then
               OrderNumString = "Выданный документ списания №"
            End If
         End If
         If Culture = "ro" Then
            If DocumentType = JalreTia.MIOperation.Order Then
               OrderNumString = "Primit solicitarea №"
            End If
            If DocumentType = JalreTia.MIOperation.Sale Then
               OrderNumString = "Primit comanda №"
            End If
            If DocumentType = JalreTia.MIOperation.ReceiptFromSupplier Then
               OrderNumString = "Eliberat de vânzare primirea №"
            End If
            If DocumentType = JalreTia.MIOperation.Transfer Then
               OrderNumString = "Primite de transfer №"
            End If
            If DocumentType = JalreTia.MIOperation.WriteOff Then
               OrderNumString = "Eliberat scrie off documente №"
            End If
         End If

         ' These codes are the OperType values matched in the Operations table for the chosen
         ' DocumentType; any other DocumentType leaves DocType at 0.
         If DocumentType = JalreTia.MIOperation.Order Then
            DocType = 12
         End If
         If DocumentType = JalreTia.MIOperation.Sale Then
            DocType = 19
         End If
         If DocumentType = JalreTia.MIOperation.ReceiptFromSupplier Then
            DocType = 2
         End If
         If DocumentType = JalreTia.MIOperation.Transfer Then
            DocType = 7
         End If
         If DocumentType = JalreTia.MIOperation.WriteOff Then
            DocType = 11
         End If
         ' Used only when CheckForCrystalDocuments left ReportFolder empty.
         Dim DocSubPath = "\Documents\PrintDoc.rpt"
         acct = " "
         Dim TimePeriod As String = ""
         ' Automatic mode looks back 30 days and skips rows whose SrcDocID is already 1, the flag
         ' set at the end of each document. Manual mode uses the StartDate to EndDate range with
         ' no flag test, and nothing gets flagged, so every run reports every document in the
         ' range again.
         If AutoMode Then
            If DBTip = 1 Then
               TimePeriod = " and date>=getdate()-30 and srcdocid<>1 "
            End If
            If DBTip = 2 Then
               TimePeriod = " and date>=CURDATE()-30 and srcdocid<>1 "
            End If
         Else
            ' Dates are written as yyyy-MM-dd, so the literal does not depend on the machine's
            ' culture.
            If DBTip = 1 Then
               TimePeriod = " and date>='" & StartDate.ToString("yyyy-MM-dd") & "' and date<='" & EndDate.ToString("yyyy-MM-dd") & "'  "
            End If
            If DBTip = 2 Then
               TimePeriod = " and date>=`" & StartDate.ToString("yyyy-MM-dd") & "` and date<=`" & EndDate.ToString("yyyy-MM-dd") & "`  "
            End If
         End If
         Try
            ' Here DocType holds an OperType code and is compared with the numeric value of
            ' MIOperation.Transfer. The transfer header query filters only by OperType 7, object
            ' name and period. It uses ServerObject as entered, not the %-substituted ObjectStr,
            ' and applies no partner or group filter.
            If DocType = JalreTia.MIOperation.Transfer Then
               If DBTip = 1 Then
                  ds4 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name FROM Operations o left join Objects ob on o.ObjectID=ob.ID where o.OperType = 7 and ob.name like '" & SqlText(ServerObject.ToString, DBTip) & "' " & TimePeriod & "  group by o.Acct,ob.name ")
               End If
               If DBTip = 2 Then
                  ds4 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name FROM Operations o left join Objects ob on o.ObjectID=ob.ID where o.OperType = 7 and ob.name like '" & SqlText(ServerObject.ToString, DBTip) & "' " & TimePeriod & "  group by o.Acct,ob.name ")
               End If
            Else
               If DBTip = 1 Then
                  ' Returns one row per combination of Acct, object and partner company; columns 0
                  ' and 1 (Acct and object name) feed the notice.
                  ds4 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id left join partnersgroups pg on p.groupid=pg.id where o.OperType=" & DocType.ToString & " and p.Company like '" & SqlText(PartnerStr.ToString, DBTip) & "' and ob.name like '" & SqlText(ObjectStr.ToString, DBTip) & "' " & PartnersGroupsListID.ToString & " " & TimePeriod & " group by o.Acct,ob.name,p.company")
               End If
               If DBTip = 2 Then
                  ' The same text as the type 1 query; it needs no dialect change, since the only
                  ' dialect-specific part is the TimePeriod built above.
                  ds4 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id left join partnersgroups pg on p.groupid=pg.id where o.OperType=" & DocType.ToString & " and p.Company like '" & SqlText(PartnerStr.ToString, DBTip) & "' and ob.name like '" & SqlText(ObjectStr.ToString, DBTip) & "' " & PartnersGroupsListID.ToString & " " & TimePeriod & " group by o.Acct,ob.name,p.company")
               End If
            End If
            ' Each header row is handled in full (notice, print, flag) before the next one. An
            ' exception at any step leaves the loop and stops the server, so later documents wait
            ' for the next run after a restart.
            For Each objRow As DataRow In ds4.Tables(0).Rows
               acct = objRow.Item(0).ToString()
               ' For transfers, the lines loaded are those with OperType 8 under the same Acct,
               ' not the OperType 7 rows the header came from. ds1 is loaded here regardless of
               ' the print setting, because the notice needs its Object column.
               If DocType = JalreTia.MIOperation.Transfer Then
                  If DBTip = 1 Then
                     ' Each line row carries the goods, partner, object and user details, the
                     ' quantity, price and VAT with their products by quantity, the company
                     ' details of the default Registration row, the configkey20 value for userid
                     ' -1 as PricesWithVat, and ServerObject as InObject. Lines with PartnerID 0
                     ' are excluded. Example: Qtty 3 and PriceOut 2.50 give Sum 7.50.
                     ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT distinct configuration.value as [PricesWithVat]," & _
                        "objects.Name AS [Object], operations.Acct AS [Acct], operations.Date AS [Date]," & _
                        "goods.Code AS [Code],goods.Name AS [GoodName]," & _
                        "goods.Barcode1 AS [Barcode1]," & _
                        "goods.Barcode2 AS [Barcode2]," & _
                        "goods.Barcode3 AS [Barcode3]," & _
                        "goods.Catalog1 AS [Catalog1]," & _
                        "goods.Catalog2 AS [Catalog2]," & _
                        "goods.Catalog3 AS [Catalog3]," & _
                        "goodsgroups.name AS [GroupName]," & _
                        "goods.Measure1 AS [Measure1]," & _
                        "goods.Measure2 AS [Measure2]," & _
                        "goods.Ratio AS [Ratio]," & _
                        "partners.Company AS [PartnerCompany]," & _
                        "partners.City AS [PartnerCity]," & _
                        "partners.Address AS [PartnerAddress]," & _
                        "partners.MOL AS [PartnerMOL]," & _
                        "partners.Phone AS [PartnerPhone]," & _
                        "users.Name AS [UserName], " & _
                        "goods.Measure1 AS Measure1, " & _
                        "operations.Qtty AS [Qtty]," & _
                        "operations.PriceOut AS [Price], " & _
                        "operations.VatOut AS [VAT], " & _
                        "(operations.Qtty * operations.PriceOut) AS [Sum], " & _
                        "(operations.Qtty * operations.VatOut) AS [VAT1]," & _
                        " operations.Note," & _
                        " operationtype.BG," & _
                        "operationtype.RU," & _
                        "operationtype.EN," & _
                        "operationtype.RO," & _
                        "Registration.Company as [MyCompany]," & _
                        "Registration.City as [MyCity]," & _
                        "Registration.Address as [MyAddress]," & _
                        "Registration.MOL  as [MyMol]," & _
                        "Registration.Phone as [MyPhone]," & _
                        "Registration.Bulstat as [MyBulstat]," & _
                        "'" & SqlText(ServerObject.ToString, DBTip) & "' as [InObject]," & _
                        "operations.id " & _
                        "FROM (((((((operations " & _
                        " LEFT JOIN goods ON operations.GoodID=goods.ID) " & _
                        "LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) " & _
                        "LEFT JOIN partners ON operations.PartnerID=partners.ID) " & _
                        "LEFT JOIN objects ON operations.ObjectID=objects.ID) " & _
                        "LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID " & _
                        "WHERE operations.PartnerID <> 0 AND operations.acct = '" & SqlText(acct.ToString, DBTip) & "' AND operations.OperType = 8 and registration.isdefault = -1 and configuration.[key] like 'configkey20' and configuration.userid=-1 " & _
                        "ORDER BY operations.ID")
                  End If
                  ' The same query with backtick quoting for database type 2, including
                  ' configuration.`key`.
                  If DBTip = 2 Then
                     ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT distinct configuration.value as `PricesWithVat`," & _
                        "objects.Name AS `Object`, operations.Acct AS `Acct`, operations.Date AS `Date`," & _
                        "goods.Code AS `Code`,goods.Name AS `GoodName`," & _
                        "goods.Barcode1 AS `Barcode1`," & _
                        "goods.Barcode2 AS `Barcode2`," & _
                        "goods.Barcode3 AS `Barcode3`," & _
                        "goods.Catalog1 AS `Catalog1`," & _
                        "goods.Catalog2 AS `Catalog2`," & _
                        "goods.Catalog3 AS `Catalog3`," & _
                        "goodsgroups.name AS `GroupName`," & _
                        "goods.Measure1 AS `Measure1`," & _
                        "goods.Measure2 AS `Measure2`," & _
                        "goods.Ratio AS `Ratio`," & _
                        "partners.Company AS `PartnerCompany`," & _
                        "partners.City AS `PartnerCity`," & _
                        "partners.Address AS `PartnerAddress`," & _
                        "partners.MOL AS `PartnerMOL`," & _
                        "partners.Phone AS `PartnerPhone`," & _
                        "users.Name AS `UserName`, " & _
                        "goods.Measure1 AS Measure1, " & _
                        "operations.Qtty AS `Qtty`," & _
                        "operations.PriceOut AS `Price`, " & _
                        "operations.VatOut AS `VAT`, " & _
                        "(operations.Qtty * operations.PriceOut) AS `Sum`, " & _
                        "(operations.Qtty * operations.VatOut) AS `VAT1`," & _
                        " operations.Note," & _
                        " operationtype.BG," & _
                        "operationtype.RU," & _
                        "operationtype.EN," & _
                        "operationtype.RO," & _
                        "Registration.Company as `MyCompany`," & _
                        "Registration.City as `MyCity`," & _
                        "Registration.Address as `MyAddress`," & _
                        "Registration.MOL  as `MyMol`," & _
                        "Registration.Phone as `MyPhone`," & _
                        "Registration.Bulstat as `MyBulstat`," & _
                        "'" & SqlText(ServerObject.ToString, DBTip) & "' as `InObject`," & _
                        "operations.id " & _
                        "FROM (((((((operations " & _
                        " LEFT JOIN goods ON operations.GoodID=goods.ID) " & _
                        "LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) " & _
                        "LEFT JOIN partners ON operations.PartnerID=partners.ID) " & _
                        "LEFT JOIN objects ON operations.ObjectID=objects.ID) " & _
                        "LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID " & _
                        "WHERE operations.PartnerID <> 0 AND operations.acct = '" & SqlText(acct.ToString, DBTip) & "' AND operations.OperType = 8 and registration.isdefault = -1 and configuration.`key` like 'configkey20' and configuration.userid=-1 " & _
                        "ORDER BY operations.ID")
                  End If
                  ' The message box and the tray text use the same string. For transfers, the part
                  ' after FromString comes from the Object column of the first OperType 8 line.
                  If BoolOption0 Then
                     ' When ds1 has no rows for this Acct, Rows(0) throws here or in the tray line
                     ' below, and the run stops through the outer Catch.
                     MsgBox(OrderNumString & objRow.Item(0).ToString & FromString & ds1.Tables(0).Rows(0).Item("Object").ToString, MsgBoxStyle.Information, "Telbebex Warehouse Pro Received orders")
                  End If
                  If BoolOption1 Then
                     ServerMessage = OrderNumString & objRow.Item(0).ToString & FromString & ds1.Tables(0).Rows(0).Item("Object").ToString
                  End If
               Else
                  If BoolOption0 Then
                     ' Example: culture en, DocumentType Sale, Acct 0000123 and object Main
                     ' produce Received order №0000123 from Main.
                     MsgBox(OrderNumString & objRow.Item(0).ToString & FromString & objRow.Item(1).ToString, MsgBoxStyle.Information, "Telbebex Warehouse Pro Received orders")
                  End If
                  If BoolOption1 Then
                     ServerMessage = OrderNumString & objRow.Item(0).ToString & FromString & objRow.Item(1).ToString
                  End If
               End If
               ' BoolOption2 prints the document. Non-transfer lines are loaded here with the same
               ' columns plus GoodName2 and with InObject fixed to '1', while transfers reuse the
               ' ds1 loaded above.
               If BoolOption2 Then
                  If Not DocType = JalreTia.MIOperation.Transfer Then
                     If DBTip = 1 Then
                        ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT distinct configuration.value as [PricesWithVat]," & _
                            "operations.Acct AS [Acct], operations.Date AS [Date]," & _
                            "goods.Code AS [Code],goods.Name AS [GoodName],goods.Name2 AS [GoodName2]," & _
                            "goods.Barcode1 AS [Barcode1]," & _
                            "goods.Barcode2 AS [Barcode2]," & _
                            "goods.Barcode3 AS [Barcode3]," & _
                            "goods.Catalog1 AS [Catalog1]," & _
                            "goods.Catalog2 AS [Catalog2]," & _
                            "goods.Catalog3 AS [Catalog3]," & _
                            "goodsgroups.name AS [GroupName]," & _
                            "goods.Measure1 AS [Measure1]," & _
                            "goods.Measure2 AS [Measure2]," & _
                            "goods.Ratio AS [Ratio]," & _
                            "partners.Company AS [PartnerCompany]," & _
                            "partners.City AS [PartnerCity]," & _
                            "partners.Address AS [PartnerAddress]," & _
                            "partners.MOL AS [PartnerMOL]," & _
                            "partners.Phone AS [PartnerPhone]," & _
                            "objects.Name AS [Object], " & _
                            "users.Name AS [UserName], " & _
                            "goods.Measure1 AS Measure1, " & _
                            "operations.Qtty AS [Qtty]," & _
                            "operations.PriceOut AS [Price],  " & _
                            "operations.VatOut AS [VAT], " & _
                            "(operations.Qtty * operations.PriceOut) AS [Sum], " & _
                            "(operations.Qtty * operations.VatOut) AS [VAT1]," & _
                            " operations.Note," & _
                            " operationtype.BG," & _
                            "operationtype.RU," & _
                            "operationtype.EN," & _
                            "operationtype.RO," & _
                            "Registration.Company as [MyCompany]," & _
                            "Registration.City as [MyCity]," & _
                            "Registration.Address as [MyAddress]," & _
                            "Registration.MOL  as [MyMol]," & _
                            "Registration.Phone as [MyPhone]," & _
                            "Registration.Bulstat as [MyBulstat]," & _
                            "'1' as [InObject]," & _
                            "operations.id " & _
                            "FROM (((((((operations " & _
                            " LEFT JOIN goods ON operations.GoodID=goods.ID) " & _
                            "LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) " & _
                            "LEFT JOIN partners ON operations.PartnerID=partners.ID) " & _
                            "LEFT JOIN objects ON operations.ObjectID=objects.ID) " & _
                            "LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID " & _
                            "WHERE operations.PartnerID <> 0 AND operations.acct = '" & SqlText(acct.ToString, DBTip) & "' AND operations.OperType = " & DocType.ToString & " and registration.isdefault = -1 and configuration.[key] like 'configkey20' and configuration.userid=-1 " & _
                            "ORDER BY operations.id")
                     End If
                     If DBTip = 2 Then
                        ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT distinct configuration.value as `PricesWithVat`," & _
                            "operations.Acct AS `Acct`, operations.Date AS `Date`," & _
                            "goods.Code AS `Code`,goods.Name AS `GoodName`,goods.Name2 AS `GoodName2`," & _
                            "goods.Barcode1 AS `Barcode1`," & _
                            "goods.Barcode2 AS `Barcode2`," & _
                            "goods.Barcode3 AS `Barcode3`," & _
                            "goods.Catalog1 AS `Catalog1`," & _
                            "goods.Catalog2 AS `Catalog2`," & _
                            "goods.Catalog3 AS `Catalog3`," & _
                            "goodsgroups.name AS `GroupName`," & _
                            "goods.Measure1 AS `Measure1`," & _
                            "goods.Measure2 AS `Measure2`," & _
                            "goods.Ratio AS `Ratio`," & _
                            "partners.Company AS `PartnerCompany`," & _
                            "partners.City AS `PartnerCity`," & _
                            "partners.Address AS `PartnerAddress`," & _
                            "partners.MOL AS `PartnerMOL`," & _
                            "partners.Phone AS `PartnerPhone`," & _
                            "objects.Name AS `Object`, " & _
                            "users.Name AS `UserName`, " & _
                            "goods.Measure1 AS `Measure1`, " & _
                            "operations.Qtty AS `Qtty`," & _
                            "operations.PriceOut AS `Price`,  " & _
                            "operations.VatOut AS `VAT`, " & _
                            "(operations.Qtty * operations.PriceOut) AS `Sum`, " & _
                            "(operations.Qtty * operations.VatOut) AS `VAT1`," & _
                            " operations.Note," & _
                            " operationtype.BG," & _
                            "operationtype.RU," & _
                            "operationtype.EN," & _
                            "operationtype.RO," & _
                            "Registration.Company as `MyCompany`," & _
                            "Registration.City as `MyCity`," & _
                            "Registration.Address as `MyAddress`," & _
                            "Registration.MOL  as `MyMol`," & _
                            "Registration.Phone as `MyPhone`," & _
                            "Registration.Bulstat as `MyBulstat`," & _
                            "'1' as `InObject`," & _
                            "operations.id " & _
                            "FROM (((((((operations " & _
                            " LEFT JOIN goods ON operations.GoodID=goods.ID) " & _
                            "LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) " & _
                            "LEFT JOIN partners ON operations.PartnerID=partners.ID) " & _
                            "LEFT JOIN objects ON operations.ObjectID=objects.ID) " & _
                            "LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID " & _
                            "WHERE operations.PartnerID <> 0 AND operations.acct = '" & SqlText(acct.ToString, DBTip) & "' AND operations.OperType = " & DocType.ToString & " and registration.isdefault = -1 and configuration.`key` like 'configkey20' and configuration.userid=-1 " & _
                            "ORDER BY operations.id")
                     End If
                  End If
                  ' The template is loaded at print time from the Documents folder of the install
                  ' folder, or under the current directory when no install folder was found.
                  Dim ReportPath As String = If(ReportFolder = "", System.Environment.CurrentDirectory & DocSubPath, ReportFolder & "\PrintDoc.rpt")
                  Dim objRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                  Dim CCrystalReportViewer As New CrystalDecisions.Windows.Forms.CrystalReportViewer
                  Try
                     ' PrintToPrinter(1, True, 0, 0) sends one collated copy of all pages to the
                     ' printer set in the template. Finally closes and disposes the report even
                     ' when loading or printing throws, and the exception then reaches the outer
                     ' Catch.
                     objRpt.Load(ReportPath)
                     objRpt.SetDataSource(ds1.Tables(0))
                     objRpt.PrintToPrinter(1, True, 0, 0)
                  Finally
                     objRpt.Close()
                     objRpt.Dispose()
                     CCrystalReportViewer.Dispose()
                  End Try
               End If

               ' Flags the document as processed by setting SrcDocID to 1, which the automatic
               ' window excludes on later runs. This happens after the notice and the print, so a
               ' document whose notice or print throws stays unflagged. The partner filter here is
               ' a prefix match, PartnerStr followed by %, so the wildcard % becomes %%.
               If AutoMode Then
                  If DBTip = 1 Then
                     ' The T-SQL form uses UPDATE ... FROM with a join; the type 2 form below uses
                     ' a multi-table UPDATE with the join condition in WHERE.
                     JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.SrcDocID=1 from operations left join partners on operations.partnerid=partners.id where operations.Opertype=" & DocType.ToString & " and partners.company like '" & SqlText(PartnerStr.ToString, DBTip) & "%' and operations.srcdocid<>1 and operations.acct like '" & SqlText(acct.ToString, DBTip) & "'")
                  End If
                  If DBTip = 2 Then
                     JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations,partners set operations.SrcDocID=1 where operations.partnerid=partners.id and operations.Opertype=" & DocType.ToString & " and partners.company like '" & SqlText(PartnerStr.ToString, DBTip) & "%' and operations.srcdocid<>1 and operations.acct like '" & SqlText(acct.ToString, DBTip) & "'")
                  End If
               End If
            Next
            ' Reached only when every document succeeded; the timer resumes and the state returns
            ' to Waiting.
            myTimer.Start()
            ServerActiveState = JalreTia.ServerActiveState.Waiting
            GC.Collect()
         Catch ex As Exception
            ' Calls the base StopWorking and then this class's override, which clears Started,
            ' logs Stopped and sets Terminated when Started is still True.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            GC.Collect()
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Calls the base first and then sets the shared encoding. An error in the encoding lookup is
   ''' outside the Try and reaches the caller, while errors further down are only logged. A call
   ''' made while Started is already True does nothing more.
   ''' </summary>
   Public Overrides Sub StartWorking()
      MyBase.StartWorking()
      defString = Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary(Me.ServerEncoding))
      Try
         If Not Me.Started Then 'if doesn't work
            Me.Started = True
            JalreTia.GlobalData.WHProInit(True)
            ' PerMinutes uses SendDataInterval minutes, so 5 gives 300000 ms. Every other start
            ' type ticks each minute, which OnlyAtTime and OnlyOnTheDate need in order to catch
            ' their minute.
            myTimer.Interval = If(StartTypeSendData = JalreTia.StartTypes.PerMinutes, SendDataInterval * 60000, 60000)
            myTimer.Enabled = True
            myTimer.Start()
            JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
            ' ManualSend does one run immediately on the calling thread and then stops the server;
            ' the other start types wait for the timer.
            If StartTypeSendData = JalreTia.StartTypes.ManualSend Then
               WorkWithOrders()
               StopWorking()
            Else
               Me.ServerActiveState = JalreTia.ServerActiveState.Waiting
            End If
         End If
      Catch ex As Exception
         JalreTia.Managers.Logger.RegisterMessage(Me, ex)
      End Try
   End Sub

   ''' <summary>
   ''' Acts only when Started is True, and clears it first, so a second call, such as the one that
   ''' follows a failed manual run, returns at once.
   ''' </summary>
   Public Overrides Sub StopWorking()
      Try
         If Me.Started Then

            Me.Started = False
            myTimer.Stop()
            GC.Collect()
            MyBase.StopWorking()
            JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
            ServerActiveState = JalreTia.ServerActiveState.Terminated
         End If
      Catch ex As Exception
         JalreTia.Managers.Logger.RegisterMessage(Me, ex)
      End Try
      GC.Collect()
   End Sub
   Public Overrides Function ToString() As String
      Return SERVER_TYPE_NAME
   End Function
End Class
