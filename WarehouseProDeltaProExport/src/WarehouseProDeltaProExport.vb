''' <summary>
''' Exports warehouse sales and purchase documents from the WHPro SQL Server database into XML
''' accounting files, each holding a Companies block and an Accountings block of debit and credit
''' lines. StartWorking prepares the data layer and, depending on StartTypeGetData, either runs one
''' export or arms myTimer, whose Elapsed handler calls ExportData at an interval or at a set time.
''' ExportData sets the VAT switches vatconst and vatconstinv, fills dsP through ExportPartners, and
''' then runs MSTExport, AlternativeExport or both according to the ';'-joined OptionList1, each
''' writing its own file under GlobalExchangeFolder. The two writers build their SQL text from those
''' switches and from StartDate and EndDate, fold adjacent query rows of one invoice into a single
''' balanced entry, and write every value as an attribute through AddElement. The modes that do not
''' repeat end by calling StopWorking, whose Started check lets it be called more than once.
''' </summary>
Public Class WarehouseProDeltaProExport
    Inherits JalreTia.DeviceServer


    ''' <summary>
    ''' Editing this text changes the translation key as well as the displayed type name, because
    ''' both come from ToString.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro DeltaPro Export"

    Dim OrderNumString As String = ""
    Dim FromString As String = ""


#Region "Private members"
    ''' <summary>
    ''' Shared by all instances, so it holds the encoding resolved by the most recent StartWorking
    ''' of any instance of this server type. The value is looked up through EncodingDictionary by
    ''' the ServerEncoding setting.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
#End Region

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so myTimer_Tick and ExportData
    ''' run off the UI thread. StartWorking sets its interval for each mode. ExportData stops it for
    ''' the length of each export and starts it again only while Started is True.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer
    ''' <summary>
    ''' Start of the window that the time-of-day modes test on each tick. Those modes reset it when
    ''' they start, so the first window begins at start-up and not at construction. A window from
    ''' construction could match a target time that passed before the server was started.
    ''' </summary>
    Private LastTickTime As Date = Date.Now
    Dim ds, ds1 As New DataSet
    Dim Culture As String = ""
    ''' <summary>
    ''' Filled by the constructor in the UI language. ExportData shows it in a message box when the
    ''' database is not of type 1.
    ''' </summary>
    Dim NoSupportServerMsg As String = ""
    Dim NoSupportMethod As String = ""
    ''' <summary>
    ''' ExportData's catch puts this before the exception message in ServerMessage. It stays empty
    ''' for UI cultures other than bg, en, ru and ro.
    ''' </summary>
    Dim Errormsg As String = ""
    Dim StrOpertype As String = ""
    Dim strNoScript As String = ""
    Dim strAttention As String = ""
    Dim StrOfficialCharge As String = ""
    ''' <summary>
    ''' Written into the SQL as a literal number inside ABS(1 - x), so only 0 and 1 work as an
    ''' on/off switch for the VAT term. A value of 2 gives ABS(1 - 2) = 1, the same as 0, and 3
    ''' gives 2, which counts the VAT twice. ExportData sets it to 0 or 1 before each export.
    ''' </summary>
    Dim vatconst As Integer = 0
    ''' <summary>
    ''' The starting values match the VATPrice True case. ExportData overwrites both before every
    ''' export.
    ''' </summary>
    Dim vatconstinv As Integer = 1
    ''' <summary>
    ''' Partner rows for the Companies block. ExportPartners replaces them at the start of every
    ''' export, and both writers read them by column position.
    ''' </summary>
    Dim dsP As New DataSet
    ''' <summary>
    ''' Keeps its value between exports and is changed only by MSTExport, from OptionList. MSTExport
    ''' writes sales when it is Not = 1 and purchases when it is Not = 2. So 1 writes purchases
    ''' only, 2 writes sales only, and -1 or any other value writes both.
    ''' </summary>
    Dim Opertype As Int16 = -1


#Region "Public Methods"


    ''' <summary>
    ''' Assigns the base-class setting flags, replaces this server's Bulgarian option labels and
    ''' chooses message texts by UI culture. It then builds the option lists through Initialize and
    ''' registers purchases and sales as document types, GIN as the interface and TXT as the file
    ''' type.
    ''' </summary>
    Sub New()
        'Declaring server properties state
        Me._FileType = False
        Me._AutoStart = True
        Me._BaudRate = False
        Me._Clients = True
        Me._DataBits = False
        Me._Enabled = True
        Me._Interface = True
        Me._Parity = False
        Me._Permission = True
        Me._PortNumber = False
        Me._RequestInterval = False
        Me._ServerId = True
        Me._ServerName = True
        Me._ServerType = True
        Me._Started = True
        Me._StopBit = False
        Me._SupportedInterfaces = False
        Me._ECRSerialNumber = False
        Me._Liter = True
        Me._Partner = True
        Me._Object = True
        Me._RecordId = False
        Me._DecimalPlaces = False
        Me._ServerEncoding = False
        Me._ServerObject = True
        Me._ServerPartner = False
        Me._IPAddress = False
        Me._IPPort = False
        Me._Company = False
        Me._DatabasePath = False
        Me._DocumentType = False
        Me._StartDate = True
        Me._EndDate = True
        Me._GoodsGroup = False
        Me._GoodsGroupList = False
        Me._GlobalExchangeFolder = True
        Me._SendDataInterval = False
        Me._GetDataInterval = True
        Me._StartTypeGetData = True
        Me._StartTypeSendData = False
        Me._AlternativeUnload = False
        Me._StartTime = True
        Me._TimeToGetData = True
        Me._TimeToSendData = False
        Me._OnlyTimeToGetData = True
        Me._OnlyTimeToSendData = False
        Me._OptionList = False
        Me._StringOption0 = True
        Me._StringOption1 = True
        Me._StringOption2 = True
        Me._StringOption8 = True
        Me._StringOption9 = True
        Me._StringOption3 = True
        Me._GoodsIDField = True
        Me._GoodsIDField1 = True
        ' _OptionList was already set to False further up. This later assignment is the one that
        ' holds, so the value after construction is True.
        Me._OptionList = True
        Me._OptionList1 = True


        Me.LicenseRequired = True
        Me.ExtendedLicenseRequired = True



        ' Each label is removed before it is added again, so the Add does not meet a key already
        ' stored under this server name. Only the bg labels are replaced.
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption0")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption0", "Сметка - доставчици")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption1")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption1", "Сметка - клиенти")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption2")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption2", "Идентификатор подсметка")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption3")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption3", "Сметка разплащане")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption8")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption8", "ДДС Сметка-покупки")


        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption9")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption9", "ДДС Сметка-продажби")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("GoodsIDField")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("GoodsIDField", "Сметка стоки (доставки) в поле")


        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("GoodsIDField1")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("GoodsIDField1", "Сметка стоки (продажби) в поле")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Експорт на:")

        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList1")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList1", "Метод на обмен")
        ' This compares the parent of the UI culture, so bg-BG matches "bg". A neutral culture
        ' such as plain bg has the invariant culture as its parent and matches nothing, which
        ' leaves all messages empty.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"

            NoSupportServerMsg = "Тази функция работи само с бази данни тип MS SQL Server"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            strAttention = "Внимание!"
        End If
        ' Each culture check is a separate If on the same parent name, so at most one of them
        ' matches and the order of the checks does not matter.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"

            NoSupportServerMsg = "This function work only with database type MS SQL Server"
            Errormsg = "An error has occurred, a description of the error:"
            strAttention = "Attention!"


        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then

            Culture = "RU"

            NoSupportServerMsg = "Эта функция работает только с базами данных MS SQL Server"
            Errormsg = "Произошла ошибка, описание ошибки:"
            strAttention = "Внимание!"


        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"

            NoSupportServerMsg = "Această caracteristică funcționează numai cu baze de date MS SQL Server"
            Errormsg = "A apărut o eroare, descriere eroare:"
            strAttention = "Atenție!"
        End If

        ' Initialize assigns GlobalData.ListViewOption and ListViewOption1. Every new instance
        ' therefore replaces both lists with fresh ones whose items start unchecked.
        Initialize()

        ' Purchase and Sales correspond to the two document queries that each writer runs.
        DocumentTypes = New List(Of JalreTia.MIOperation)
        DocumentTypes.Add(JalreTia.MIOperation.Purchase)
        DocumentTypes.Add(JalreTia.MIOperation.Sales)

        SupportedInterfaces = New List(Of JalreTia.Interfaces)
        SupportedInterfaces.Add(JalreTia.Interfaces.GIN_Interface)

        MyBase.SetCulture()
        ' StartWorking calls WHProInit(True) again before WHPro.Init, so the data layer is
        ' prepared on each start as well as at construction.
        JalreTia.GlobalData.WHProInit(True)
        ' GetName().ToString returns the full display name: the assembly name followed by Version,
        ' Culture and PublicKeyToken, not the version number alone.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        FileTypes = New List(Of JalreTia.FileTypes)
        FileTypes.Add(JalreTia.FileTypes.TXT_Files)
    End Sub

    ''' <summary>
    ''' CheckBoxes lets the user tick several items even though MultiSelect is False. For this
    ''' reason MSTExport and ExportData loop over every ';'-separated part of the returned option
    ''' text rather than reading a single value.
    ''' </summary>
    Public Overrides Sub Initialize()


        ' These item texts, trailing spaces included, are the values MSTExport compares against.
        ' Changing one here without changing it there makes that choice ignored.
        Dim LW As New ListView
        LW.Items.Add("Продажби ")
        LW.Items.Add("Доставки ")
        LW.Items.Add("Продажби+доставки")
        LW.CheckBoxes = True
        LW.MultiSelect = False
        LW.Scrollable = True
        LW.Height = 200
        LW.View = View.List
        JalreTia.GlobalData.ListViewOption = LW

        ' These texts are compared in ExportData to choose between MSTExport and
        ' AlternativeExport.
        Dim LW1 As New ListView
        LW1.Items.Add("Стандартен")
        LW1.Items.Add("Вариант 1")
        LW1.CheckBoxes = True
        LW1.MultiSelect = False
        LW1.Scrollable = True
        LW1.Height = 200
        LW1.View = View.List
        JalreTia.GlobalData.ListViewOption1 = LW1
    End Sub

    ''' <summary>
    ''' This runs on a thread-pool thread each time the timer elapses. StartTimeInterval exports on
    ''' every tick. OnlyTime and OnlyDateTime tick every second. Every whole second since the
    ''' previous tick is checked, so a tick that arrives late does not skip TimeToGetData.
    ''' OnlyDateTime also compares the date, so it can match only once. Any exception stops
    ''' the timer and the server.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            ' StartTypeGetData is compared as an Integer against the StartTypes values. StartTime
            ' has no case here because StartWorking runs that mode once without the timer. Any
            ' other value makes a tick do nothing.
            Select Case CInt(Me.StartTypeGetData)
                Case JalreTia.StartTypes.StartTimeInterval
                    ' ExportData stops the timer when it begins and restarts it when it ends. In
                    ' this mode the next interval is therefore counted from the end of an export,
                    ' not from this tick.
                    Me.ExportData()
                Case JalreTia.StartTypes.OnlyTime
                    Dim myTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    ' Stored before the check, so the next tick's window starts at this tick
                    ' whether this one exports, skips or throws.
                    LastTickTime = myTime
                    ' Two candidate times are tested: the time of day of TimeToGetData on
                    ' lastTime's date and on myTime's date. When a window crosses midnight, the
                    ' target on lastTime's date covers the part before midnight and the target on
                    ' myTime's date covers the part after it.
                    If SecondPassed(lastTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, myTime) OrElse SecondPassed(myTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, myTime) Then Me.ExportData()
                Case JalreTia.StartTypes.OnlyDateTime
                    Dim myTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = myTime
                    If SecondPassed(TimeToGetData, lastTime, myTime) Then Me.ExportData()
            End Select

            GC.Collect()
        Catch ex As Exception
            ' ExportData catches its own errors, so this catch sees failures in the mode selection
            ' and the time checks. Only ex.Message is logged here, whereas ExportData logs the
            ' exception object.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = "Error:" & vbNewLine & ex.Message
            Me.myTimer.Stop()
            ' Only the base StopWorking is called, not this class's override. The override's
            ' Started check, timer stop and 'Stopped' log entry therefore do not run from this
            ' catch.
            MyBase.StopWorking()
            Me.ServerActiveState = JalreTia.ServerActiveState.Stopped
        End Try
        ' This runs after both the normal path and the catch, so a successful tick collects twice.
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Writes the fixed-account layout. Customers get 411/1, 411/2 or 411/3 and suppliers 401/1,
    ''' 401/2 or 401/3 by currency, goods accounts come from a word in catalog3, cash payments use
    ''' 501, and VAT uses StringOption8 and StringOption9. Unlike MSTExport it reads neither
    ''' ServerObject nor OptionList, so sales and purchases of every object go into one file per
    ''' database. The Companies block still takes its account numbers from StringOption0,
    ''' StringOption1 and StringOption2.
    ''' </summary>
    Private Sub AlternativeExport()

        Dim dsortg_g, ds_out_g As New DataSet
        ' Characters 61 to 75 of catalog3, trimmed, hold a word that the loops below turn into an
        ' account. It is lowered before comparing, so case does not matter.
        Dim goodatcct As String = "ltrim(rtrim(substring(g.catalog3,61,15)))"
        ' Style 20 of convert gives yyyy-mm-dd hh:mi:ss, and nvarchar(10) keeps only the date
        ' part. The date bounds are compared as midnight values, so a row dated EndDate is
        ' included only if its time part is zero.
        ds_out_g = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,convert(nvarchar(10),d.invoicedate,20) as invoicedate,p.company2 as Company,p.mol2 as mol,p.bulstat,p.taxno, " & _
                                                                                      " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty),3) as SumOut," & _
                                                                              "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & "))*o.vatin*o.qtty),3) as SumIn," & _
                                                                              "round(sum(o.qtty*o.vatout),3) as VatOut," & _
                                                                              "round(sum(o.qtty*o.vatin),3) as VatIn,  " & _
                                                                              "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty),3) as SumOutWithVat," & _
                                                                           "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & "))*o.vatin*o.qtty),3) as SumInWithVat, " & _
                                                                             "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOutWithVat]," & _
                                                                             "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueInWithVat], " & _
                                                                             " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOut]," & _
                                                                             "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueIn],curr.currency,o.CurrencyRate,d.opertype as Opertype,ltrim(rtrim(d.reason)) as reason,d.Description," & goodatcct & " as GoodAccount,d.paymenttype as PaymentType " & _
                                                                             " from Documents d left join operations o on (d.opertype=o.opertype and d.acct=o.acct) left join goods g on o.goodid=g.id " & _
                                                                             " left join currencies curr on o.CurrencyID=curr.id left join partners p on o.partnerid=p.id" & _
                                                                             " where d.opertype in (2,16,26,27) and d.invoicedate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.invoicedate<='" & Me.EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                             " group by " & goodatcct & ",d.paymenttype,d.invoicenumber,d.invoicedate,p.company2,p.bulstat,p.taxno,p.mol2,d.OperType,curr.currency,o.CurrencyRate,ltrim(rtrim(d.reason)),d.Description order by d.invoicenumber asc")

        ' This is the purchase query of this variant. It has no site filter, and its rows are
        ' written one Accounting each, without grouping by invoice.
        dsortg_g = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,convert(nvarchar(10),d.invoicedate,20) as invoicedate,p.company2 as Company,p.mol2 as mol,p.bulstat,p.taxno, " & _
                                                                                      " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty),3) as SumOut," & _
                                                                              "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & "))*o.vatin*o.qtty),3) as SumIn," & _
                                                                              "round(sum(o.qtty*o.vatout),3) as VatOut," & _
                                                                              "round(sum(o.qtty*o.vatin),3) as VatIn,  " & _
                                                                              "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty),3) as SumOutWithVat," & _
                                                                           "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & "))*o.vatin*o.qtty),3) as SumInWithVat, " & _
                                                                             "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOutWithVat]," & _
                                                                             "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueInWithVat], " & _
                                                                             " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOut]," & _
                                                                             "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueIn],curr.currency,o.CurrencyRate,d.opertype as Opertype,ltrim(rtrim(d.reason)) as reason,d.Description," & goodatcct & " as GoodAccount,d.paymenttype as PaymentType,o.note as note,min(o.date) as odate " & _
                                                                             " from Documents d left join operations o on (d.opertype=o.opertype and d.acct=o.acct) left join goods g on o.goodid=g.id " & _
                                                                             " left join currencies curr on o.CurrencyID=curr.id left join partners p on o.partnerid=p.id" & _
                                                                             " where (d.opertype in (1) or (d.opertype=37 and d.documenttype=109)) and o.date>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and o.date<='" & Me.EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                             " group by " & goodatcct & ",d.paymenttype,d.invoicenumber,d.invoicedate,p.company2,p.bulstat,p.taxno,p.mol2,d.OperType,curr.currency,o.CurrencyRate,ltrim(rtrim(d.reason)),d.Description,o.note order by d.invoicenumber asc")


        ' There is one file per database name, so rerunning overwrites the previous file.
        ' GlobalExchangeFolder must already exist, or the writer throws.
        Dim FileName = Me.GlobalExchangeFolder & "\" & "ExportDeltaPro_" & JalreTia.GlobalData.WHPro.dbApp.DatabaseName & ".xml"
        ' Encoding.UTF8 makes the writer emit a UTF-8 byte-order mark before the XML declaration,
        ' and the declaration names utf-8 as the encoding.
        Dim writer As New System.Xml.XmlTextWriter(FileName, System.Text.Encoding.UTF8)
        Dim setting As New System.Xml.XmlWriterSettings
        Dim i As Integer

        setting.NewLineOnAttributes = True

        ' True writes standalone="yes" into the XML declaration.
        writer.WriteStartDocument(True)
        ' Indentation counts IndentChar, which is a space by default, so each nesting level steps
        ' two spaces. Attributes stay on their element's line.
        writer.Formatting = Xml.Formatting.Indented
        writer.Indentation = 2

        ' Root element of the file. It stays open until the end of the method, and every Company
        ' and Accounting is nested inside it.
        writer.WriteStartElement("TransferData")
        ' This gives TransferData the urn:Transfer namespace declaration, written through
        ' AddElement as an attribute.
        Me.AddElement("xmlns", "urn:Transfer", writer)

        writer.WriteStartElement("Companies")
        ' Columns are read by position in the SELECT of ExportPartners, 0 Name to 8 BankCode.
        ' Reordering that SELECT shifts every attribute written here.
        For i = 0 To Me.dsP.Tables(0).Rows.Count - 1

            ' One Company element is written per dsP row. Its attributes are written before the
            ' Address, BankAccount and CompanyAccounts children, as AddElement requires.
            writer.WriteStartElement("Company")
            Me.AddElement("Name", Me.dsP.Tables(0).Rows(i).Item(0), writer)
            Me.AddElement("ContactName", Me.dsP.Tables(0).Rows(i).Item(1), writer)
            Me.AddElement("Bulstat", Me.dsP.Tables(0).Rows(i).Item(2), writer)
            Me.AddElement("VatNumber", Me.dsP.Tables(0).Rows(i).Item(3), writer)

            writer.WriteStartElement("Address")
            Me.AddElement("Location", Me.dsP.Tables(0).Rows(i).Item(4), writer)
            Me.AddElement("City", Me.dsP.Tables(0).Rows(i).Item(5), writer)
            Me.AddElement("Phone", Me.dsP.Tables(0).Rows(i).Item(6), writer)
            writer.WriteEndElement() 'Адрес

            writer.WriteStartElement("BankAccount")
            Me.AddElement("BankName", Me.dsP.Tables(0).Rows(i).Item(7), writer)
            Me.AddElement("BankCode", Me.dsP.Tables(0).Rows(i).Item(8), writer)
            Me.AddElement("AccountNumber", " ", writer)
            writer.WriteEndElement() 'Банкова сметка

            ' Both account options are written under every company, so all Company elements carry
            ' the same supplier and customer accounts. Only the name, address and bank data differ
            ' between them.
            writer.WriteStartElement("CompanyAccounts")

            ' Only a single space counts as unset. An empty StringOption0 still writes a
            ' CompanyAccount with an empty AccountNumber.
            If Not StringOption0 = " " Then
                writer.WriteStartElement("CompanyAccount")
                ' The sub-account is appended only when StringOption2 is neither empty nor a
                ' single space. For example, 401 and 7 give 401/7.
                If Not StringOption2 = " " And Not StringOption2 = "" Then
                    Me.AddElement("AccountNumber", StringOption0 & "/" & StringOption2, writer)
                Else
                    Me.AddElement("AccountNumber", StringOption0, writer)
                End If
                writer.WriteEndElement()
            End If

            ' The customer account follows the supplier rules: a single space leaves it out, and a
            ' set StringOption2 is appended after '/'.
            If Not StringOption1 = " " Then
                writer.WriteStartElement("CompanyAccount")
                If Not StringOption2 = " " And Not StringOption2 = "" Then
                    Me.AddElement("AccountNumber", StringOption1 & "/" & StringOption2, writer)
                Else
                    Me.AddElement("AccountNumber", StringOption1, writer)
                End If
                writer.WriteEndElement()
            End If

            writer.WriteEndElement() 'CompanyAccounts

            writer.WriteEndElement() 'Company
        Next

        writer.WriteEndElement() ' Companies


        ' Int16 covers every goods account used here, from 412 to 709. AddElement turns it into
        ' text when it is written.
        Dim mainbalsmetka As Int16 = 701
        ' vies marks an entry whose VAT goes on a separate line. It is reset for each row, and the
        ' reason text below decides its value.
        Dim vies As Boolean = False


        writer.WriteStartElement("Accountings")

        ' The sales query groups by goods word, rate, currency, partner, reason and payment type
        ' as well as by invoice, so one invoice can give several adjacent rows. The loop folds
        ' each run of such rows into one Accounting.
        If ds_out_g.Tables(0).Rows.Count > 0 Then
            vies = False
            ' Declared outside the row loop, so its value carries over between rows. Each row sets
            ' it again from Opertype before the grouping uses it.
            Dim Actioncode As Int16 = 1
            Dim invfor As Int64
            For i = 0 To ds_out_g.Tables(0).Rows.Count - 1

                ' Unknown words, including an empty field, fall back to 701. Inside a group each
                ' row gets the account of its own word.
                Dim pico As String = ds_out_g.Tables(0).Rows(i).Item("GoodAccount").ToString.ToLower

                If pico = "продукция" Then
                    mainbalsmetka = 701
                ElseIf pico = "стока" Then
                    mainbalsmetka = 702
                ElseIf pico = "услуга" Then
                    mainbalsmetka = 703
                ElseIf pico = "други" Then
                    mainbalsmetka = 709
                ElseIf pico = "аванс" Then
                    mainbalsmetka = 412
                Else
                    mainbalsmetka = 701
                End If
                vies = False

                writer.WriteStartElement("Accounting")
                ' The row names used here differ in case from the SQL aliases, for example
                ' InvoiceDate against invoicedate and Mol against mol. DataRow lookup by name
                ' ignores case as long as no two columns differ only by case. ViesMonth gets the
                ' full date, the same text as AccountingDate.
                Me.AddElement("AccountingDate", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("ViesMonth", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("Reference", "", writer)
                ' Reason must match one of these texts exactly after the SQL trim. The listed
                ' reasons keep vies False, so no VAT line is written for them. Any other reason,
                ' including an empty one, is written as an ordinary sale: vies becomes True and
                ' the entry is split into net amounts plus a VAT credit on StringOption9.
                Select Case ds_out_g.Tables(0).Rows(i).Item("Reason")
                    Case "чл. 7 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 7 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "2", writer)
                        Me.AddElement("VatTerm", "13", writer)
                        vies = False
                    Case "чл. 32 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 32 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "12", writer)
                        vies = False
                    Case "чл. 28 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 28 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "12", writer)
                        vies = False
                    Case "чл. 21 ал. 2 от ЗДДС - услуги в ЕС"
                        Me.AddElement("Term", "чл. 21 ал. 2 от ЗДДС - услуги в ЕС", writer)
                        Me.AddElement("Vies", "4", writer)
                        Me.AddElement("VatTerm", "15", writer)
                        vies = False
                    Case "чл. 69 ал. 2 - доставки извън територията на страната"
                        Me.AddElement("Term", "чл. 69 ал. 2 - доставки извън територията на страната", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "16", writer)
                        vies = False
                    Case "чл. 163а ал. 1 - доставки по приложение 2 към глава 19"
                        Me.AddElement("Term", "чл. 163а ал. 1 - доставки по приложение 2 към глава 19", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "7", writer)
                        vies = False
                    Case Else
                        Me.AddElement("Term", "продажба", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "7", writer)
                        vies = True
                End Select

                ' Document, Company and AccountingDetails are written in this order as children of
                ' Accounting, after all of Accounting's own attributes.
                writer.WriteStartElement("Document")

                ' The query returns only opertypes 2, 16, 26 and 27, so one of these branches
                ' always sets Actioncode. Opertype 27 makes it -1, which negates the amounts taken
                ' from its rows.
                If ds_out_g.Tables(0).Rows(i).Item("Opertype") = 2 Or ds_out_g.Tables(0).Rows(i).Item("Opertype") = 16 Then
                    Me.AddElement("DocumentType", "1", writer)
                    Actioncode = 1
                End If
                If ds_out_g.Tables(0).Rows(i).Item("Opertype") = 26 Then
                    Me.AddElement("DocumentType", "2", writer)
                    Actioncode = 1
                End If
                If ds_out_g.Tables(0).Rows(i).Item("Opertype") = 27 Then
                    Me.AddElement("DocumentType", "3", writer)
                    Actioncode = -1
                End If
                ' InvoiceNumber is written as the column's text. Further down, the same value is
                ' parsed to Int64 to find the other rows of the invoice.
                Me.AddElement("Number", ds_out_g.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                Me.AddElement("Date", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                writer.WriteEndElement() 'Document

                writer.WriteStartElement("Company")
                Me.AddElement("Name", ds_out_g.Tables(0).Rows(i).Item("Company"), writer)
                Me.AddElement("ContactName", ds_out_g.Tables(0).Rows(i).Item("Mol"), writer)
                Me.AddElement("Bulstat", ds_out_g.Tables(0).Rows(i).Item("Bulstat"), writer)
                Me.AddElement("VatNumber", ds_out_g.Tables(0).Rows(i).Item("TaxNo"), writer)
                writer.WriteEndElement()
                ' Opened here and closed at the end of whichever branch below runs. When a payment
                ' Accounting is written, it comes after this element and its Accounting are
                ' closed.
                writer.WriteStartElement("AccountingDetails")

                ' Invoice numbers are compared as Int64. A non-numeric or NULL number throws, and
                ' ExportData's catch then ends the whole export.
                invfor = System.Convert.ToInt64(ds_out_g.Tables(0).Rows(i).Item("InvoiceNumber"))
                Dim is_agregat As Boolean = False
                Dim ind As Integer = 0
                ' Holds one row per grouped query row. The amounts are already multiplied by
                ' Actioncode, and Account holds the text of the goods account chosen for that row.
                Dim dttotal As New DataTable
                dttotal.Columns.Add("Account", GetType(String))
                dttotal.Columns.Add("SumOutWithVat", GetType(Double))
                dttotal.Columns.Add("SumOut", GetType(Double))
                dttotal.Columns.Add("CurrencyValueOutWithVat", GetType(Double))
                dttotal.Columns.Add("CurrencyValueOut", GetType(Double))
                dttotal.Columns.Add("Currency", GetType(String))
                dttotal.Columns.Add("CurrencyRate", GetType(Double))
                dttotal.Columns.Add("VatOut", GetType(Double))
                ' Grouping only runs while row i is not the last row. It starts at i itself, so
                ' any such invoice, even one with a single line, takes the aggregated branch
                ' below. Only the final row of the result set, which then always starts a new
                ' invoice, reaches the single-row branch.
                If ds_out_g.Tables(0).Rows.Count - 1 > i Then
                    Dim ij As Integer
                    ' The scan begins at i, so row i is always the first member of its own group.
                    For ij = i To ds_out_g.Tables(0).Rows.Count - 1
                        ' Rows belong to one invoice only while they are adjacent, which depends
                        ' on the ORDER BY d.invoicenumber in the query. The first different number
                        ' ends the group.
                        If System.Convert.ToInt64(ds_out_g.Tables(0).Rows(ij).Item("InvoiceNumber")) = invfor Then

                            ' The word is mapped again for each grouped row, so the lines of one
                            ' invoice can post to different goods accounts. Afterwards
                            ' mainbalsmetka holds the account of the last row in the group.
                            Dim pos As String = ds_out_g.Tables(0).Rows(ij).Item("GoodAccount").ToString.ToLower

                            If pos = "продукция" Then
                                mainbalsmetka = 701
                            ElseIf pos = "стока" Then
                                mainbalsmetka = 702
                            ElseIf pos = "услуга" Then
                                mainbalsmetka = 703
                            ElseIf pos = "други" Then
                                mainbalsmetka = 709
                            ElseIf pos = "аванс" Then
                                mainbalsmetka = 412
                            Else
                                mainbalsmetka = 701
                            End If


                            is_agregat = True
                            ' Actioncode comes from row i and is applied to every row of the
                            ' group. Currency and CurrencyRate pass through CStr and CDbl, so a
                            ' row whose currency or rate is NULL throws here.
                            dttotal.Rows.Add(CStr(mainbalsmetka), Actioncode * ds_out_g.Tables(0).Rows(ij).Item("SumOutWithVat"), Actioncode * ds_out_g.Tables(0).Rows(ij).Item("SumOut"), Actioncode * ds_out_g.Tables(0).Rows(ij).Item("CurrencyValueOutWithVat"), Actioncode * ds_out_g.Tables(0).Rows(ij).Item("CurrencyValueOut"), CStr(ds_out_g.Tables(0).Rows(ij).Item("Currency")), CDbl(ds_out_g.Tables(0).Rows(ij).Item("CurrencyRate")), Actioncode * ds_out_g.Tables(0).Rows(ij).Item("VatOut"))
                            ' After the scan, ind is the index of the last row that matched,
                            ' because the loop leaves at the first row with a different number.
                            ind = ij
                        Else
                            Exit For
                        End If

                    Next
                End If

                If is_agregat Then
                    ' These totals start at zero for each group and are local to this branch, so
                    ' nothing carries over to the next invoice.
                    Dim debitTotal As Double = 0
                    Dim currencyTotal As Double = 0
                    Dim vatTotal As Double = 0
                    Dim roundedNetsBeforeLast As Double = 0
                    ' roundedNetsBeforeLast leaves out the last row, so that the last row can
                    ' absorb the rounding difference.
                    For k As Integer = 0 To dttotal.Rows.Count - 1

                        ' With vies True the debit is built from the gross columns SumOutWithVat
                        ' and CurrencyValueOutWithVat; otherwise it is built from the net ones.
                        ' vatTotal sums VatOut in both cases.
                        If vies Then

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumOutWithVat")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumOut"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueOutWithVat")
                            vatTotal = vatTotal + dttotal.Rows(k).Item("VatOut")
                        Else

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumOut")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumOut"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueOut")
                            vatTotal = vatTotal + dttotal.Rows(k).Item("VatOut")
                        End If
                    Next
                    ' This balances the rounding. The last row's net becomes rounded total minus
                    ' rounded VAT minus the rounded nets of all earlier rows, so the credit lines
                    ' plus the VAT line add up to the debit exactly. Example: two lines, each with
                    ' SumOutWithVat 12.004, SumOut 10.003 and VatOut 2.001. The total 24.008
                    ' rounds to 24.01, the VAT 4.002 to 4.00 and the first net to 10.00, so the
                    ' last net becomes 10.01, and 10.00 + 10.01 + 4.00 = 24.01. The adjusted value
                    ' is only read back when vies is True; otherwise the credit lines print
                    ' SumOutWithVat.
                    If dttotal.Rows.Count > 0 Then dttotal.Rows(dttotal.Rows.Count - 1).Item("SumOut") = Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(roundedNetsBeforeLast, 2, MidpointRounding.AwayFromZero)


                    ' The customer debit line carries the rounded total of the whole group,
                    ' against which the credit lines below are balanced.
                    writer.WriteStartElement("AccountingDetail")
                    ' Only BGN, EUR and USD get a customer account. For any other currency the
                    ' AccountNumber attribute is left out.
                    Select Case ds_out_g.Tables(0).Rows(i).Item("Currency")
                        Case "BGN"
                            Me.AddElement("AccountNumber", "411/1", writer)
                        Case "EUR"
                            Me.AddElement("AccountNumber", "411/2", writer)
                        Case "USD"
                            Me.AddElement("AccountNumber", "411/3", writer)
                    End Select


                    ' Rounding is half away from zero, so a total of 2.125 is written as 2.13,
                    ' where the default ToEven rounding would give 2.12. Format then adds the two
                    ' decimals, using the culture's decimal separator.
                    Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                    Me.AddElement("Direction", "Debit", writer)
                    ' Lines in a foreign currency also carry the rate and the amount in that
                    ' currency. BGN lines do not.
                    If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        ' currencyTotal is written as it stands. It is a sum of values the query
                        ' rounded to three decimals, so it can show three decimals where Amount
                        ' shows two.
                        Me.AddElement("CurrencyAmount", currencyTotal, writer)

                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    ' Writes one credit line per grouped row, on that row's goods account.
                    For w As Integer = 0 To dttotal.Rows.Count - 1
                        writer.WriteStartElement("AccountingDetail")

                        Me.AddElement("AccountNumber", dttotal.Rows(w).Item("Account"), writer)

                        ' With vies True each credit line takes its net SumOut rounded to two
                        ' places. For the last row that is the balancing value set above.
                        If vies Then
                            If w = dttotal.Rows.Count - 1 Then
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumOut"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            Else
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumOut"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            End If
                        Else
                            ' When vies is False the credit line carries SumOutWithVat, and no VAT
                            ' line follows.
                            Me.AddElement("Amount", Format(dttotal.Rows(w).Item("SumOutWithVat"), "0.00"), writer)
                        End If
                        Me.AddElement("Direction", "Credit", writer)

                        ' This checks each grouped row's own currency, while the debit line above
                        ' checked row i's.
                        If Not dttotal.Rows(w).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dttotal.Rows(w).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dttotal.Rows(w).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Actioncode * dttotal.Rows(w).Item("CurrencyValueOut"), writer)

                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                    Next
                    ' VAT is credited to StringOption9 with the rounded VAT total of the group.
                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        ' StringOption9 is written as entered, because this variant does not pass
                        ' it through AddSubAccounts.
                        Me.AddElement("AccountNumber", StringOption9, writer)
                        Me.AddElement("Amount", Format(Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    ' Payment type 1 adds a second Accounting, document type 8, that debits 501
                    ' and credits the customer account with the same total. Other payment types
                    ' get no payment entry.
                    If ds_out_g.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        ' The payment entry's Term, Vies and VatTerm are fixed, whatever reason
                        ' the invoice itself carried.
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", ds_out_g.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement()
                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", ds_out_g.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", ds_out_g.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", ds_out_g.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", ds_out_g.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", "501", writer)
                        ' Here Format alone rounds the unrounded debitTotal to two places, with no
                        ' Math.Round step in front.
                        Me.AddElement("Amount", Format(debitTotal, "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)

                        If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteStartElement("AccountingDetail")

                        ' Inside this block PaymentType is 1, so the currency choice runs each
                        ' time. A currency other than BGN, EUR or USD again leaves AccountNumber
                        ' out.
                        Select Case ds_out_g.Tables(0).Rows(i).Item("PaymentType")
                            Case 1
                                Select Case ds_out_g.Tables(0).Rows(i).Item("Currency")
                                    Case "BGN"
                                        Me.AddElement("AccountNumber", "411/1", writer)
                                    Case "EUR"
                                        Me.AddElement("AccountNumber", "411/2", writer)
                                    Case "USD"
                                        Me.AddElement("AccountNumber", "411/3", writer)
                                End Select
                        End Select
                        Me.AddElement("Amount", Format(debitTotal, "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)

                        If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                    ' ind is the last row the group consumed. Setting i to it makes the For loop's
                    ' Next continue with the first row of the next invoice, so no row is written
                    ' twice.
                    If ds_out_g.Tables(0).Rows.Count - 1 > ind + 1 Then
                        i = ind
                    Else
                        i = ind
                    End If
                Else

                    ' This branch is reached only for the last row of the result set. Amounts come
                    ' straight from row i, rounded half away from zero and signed by Actioncode.
                    writer.WriteStartElement("AccountingDetail")
                    ' The customer account is chosen from row i's currency, using the same three
                    ' cases as the aggregated branch.
                    Select Case ds_out_g.Tables(0).Rows(i).Item("Currency")
                        Case "BGN"
                            Me.AddElement("AccountNumber", "411/1", writer)
                        Case "EUR"
                            Me.AddElement("AccountNumber", "411/2", writer)
                        Case "USD"
                            Me.AddElement("AccountNumber", "411/3", writer)
                    End Select

                    If vies Then
                        ' Format turns the rounded value into text and CDbl reads it back in the
                        ' same culture, so the number passed on is the two-place Double. For
                        ' opertype 27 Actioncode is -1, so 12.13 is written as -12.13.
                        Me.AddElement("Amount", Actioncode * CDbl(Format((Math.Round(ds_out_g.Tables(0).Rows(i).Item("SumOutWithVat"), 2, MidpointRounding.AwayFromZero)), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Actioncode * (CDbl(Format((Math.Round(ds_out_g.Tables(0).Rows(i).Item("SumOutWithVat"), 2, MidpointRounding.AwayFromZero)), "0.00")) - CDbl(Format((Math.Round(ds_out_g.Tables(0).Rows(i).Item("VatOut"), 2, MidpointRounding.AwayFromZero)), "0.00"))), writer)
                    End If

                    Me.AddElement("Direction", "Debit", writer)
                    If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        If vies Then
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out_g.Tables(0).Rows(i).Item("CurrencyValueOutWithVat"), "0.00"), writer)
                        Else
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out_g.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)

                        End If
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    writer.WriteStartElement("AccountingDetail")
                    ' mainbalsmetka still holds the account chosen from row i's word at the top of
                    ' the loop, because the grouping scan did not run in this branch.
                    Me.AddElement("AccountNumber", mainbalsmetka, writer)
                    If vies Then
                        Me.AddElement("Amount", Actioncode * CDbl(Format((Math.Round(ds_out_g.Tables(0).Rows(i).Item("SumOut"), 2, MidpointRounding.AwayFromZero)), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Format(Math.Round(Actioncode * ds_out_g.Tables(0).Rows(i).Item("SumOutWithVat"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                    End If
                    Me.AddElement("Direction", "Credit", writer)

                    If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out_g.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    ' The VAT credit goes to StringOption9 with row i's VatOut, signed by
                    ' Actioncode and rounded to two places.
                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", StringOption9, writer)
                        Me.AddElement("Amount", Format(Math.Round(Actioncode * ds_out_g.Tables(0).Rows(i).Item("VatOut"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    If ds_out_g.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", ds_out_g.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(ds_out_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement() 'Document

                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", ds_out_g.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", ds_out_g.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", ds_out_g.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", ds_out_g.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")

                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", "501", writer)
                        Me.AddElement("Amount", Format(Math.Round(Actioncode * ds_out_g.Tables(0).Rows(i).Item("SumOutWithVat"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)

                        If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out_g.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                        writer.WriteStartElement("AccountingDetail")

                        Select Case ds_out_g.Tables(0).Rows(i).Item("PaymentType")
                            Case 1
                                Select Case ds_out_g.Tables(0).Rows(i).Item("Currency")
                                    Case "BGN"
                                        Me.AddElement("AccountNumber", "411/1", writer)
                                    Case "EUR"
                                        Me.AddElement("AccountNumber", "411/2", writer)
                                    Case "USD"
                                        Me.AddElement("AccountNumber", "411/3", writer)
                                End Select
                        End Select


                        ' This amount is the rounded Double converted by AddElement, not Format
                        ' text. A whole amount such as 24 therefore comes out as '24', not
                        ' '24.00'.
                        Me.AddElement("Amount", Math.Round(Actioncode * ds_out_g.Tables(0).Rows(i).Item("SumOutWithVat"), 2, MidpointRounding.AwayFromZero), writer)
                        Me.AddElement("Direction", "Credit", writer)

                        If Not ds_out_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out_g.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out_g.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                End If
            Next
        End If

        ' The purchase loop sets its account and vies afresh for every row. dok begins at 304,
        ' which is also the fallback for an unknown word.
        If dsortg_g.Tables(0).Rows.Count > 0 Then
            Dim dok As String = "304"
            vies = False
            For i = 0 To dsortg_g.Tables(0).Rows.Count - 1

                ' The purchase goods word comes from the same catalog3 slice. Unknown words map to
                ' 304.
                Dim pico As String = dsortg_g.Tables(0).Rows(i).Item("GoodAccount").ToString.ToLower
                If pico = "материал" Then
                    dok = "302/1"
                ElseIf pico = "стока" Then
                    dok = "304"
                ElseIf pico = "аванс" Then
                    dok = "402"
                Else
                    dok = "304"
                End If
                vies = False

                writer.WriteStartElement("Accounting")
                ' Purchases in this variant are dated by odate, the earliest operation date of the
                ' group, which is also the field the query filters on. The Document element still
                ' carries the invoice date.
                Me.AddElement("AccountingDate", CDate(dsortg_g.Tables(0).Rows(i).Item("odate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("ViesMonth", CDate(dsortg_g.Tables(0).Rows(i).Item("odate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("Reference", "", writer)
                ' The lowered note decides the purchase kind. Any other note, including an empty
                ' one, is an ordinary purchase with vies True and a VAT debit on StringOption8.
                Dim iper As String = dsortg_g.Tables(0).Rows(i).Item("Note").ToString.ToLower
                If iper = "митническа" Then
                    Me.AddElement("Term", "митническа", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "1", writer)
                    vies = False
                ElseIf iper = "воп" Then
                    Me.AddElement("Term", "воп", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "1", writer)
                    vies = False
                Else
                    Me.AddElement("Term", "доставка на стоки", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "2", writer)
                    vies = True
                End If


                ' DocumentType is 1 for every purchase row in this variant, opertype 37 included,
                ' and the amounts keep the sign they have in the query.
                writer.WriteStartElement("Document")
                Me.AddElement("DocumentType", "1", writer)
                Me.AddElement("Number", dsortg_g.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                Me.AddElement("Date", CDate(dsortg_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                writer.WriteEndElement() 'Document

                writer.WriteStartElement("Company")
                Me.AddElement("Name", dsortg_g.Tables(0).Rows(i).Item("Company"), writer)
                Me.AddElement("ContactName", dsortg_g.Tables(0).Rows(i).Item("Mol"), writer)
                Me.AddElement("Bulstat", dsortg_g.Tables(0).Rows(i).Item("Bulstat"), writer)
                Me.AddElement("VatNumber", dsortg_g.Tables(0).Rows(i).Item("TaxNo"), writer)
                writer.WriteEndElement()

                writer.WriteStartElement("AccountingDetails")
                writer.WriteStartElement("AccountingDetail")


                ' Only BGN, EUR and USD get a supplier account. Any other currency leaves
                ' AccountNumber out.
                Select Case dsortg_g.Tables(0).Rows(i).Item("Currency")
                    Case "BGN"
                        Me.AddElement("AccountNumber", "401/1", writer)
                    Case "EUR"
                        Me.AddElement("AccountNumber", "401/2", writer)
                    Case "USD"
                        Me.AddElement("AccountNumber", "401/3", writer)
                End Select

                ' The supplier line is credited with the gross amount when VAT is split out, and
                ' with SumIn otherwise.
                If vies Then
                    ' Purchase amounts in this variant are the query values as they are, with up
                    ' to three decimals. AddElement turns them into text without Format or
                    ' rounding.
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumInWithVat"), writer)
                Else
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumIn"), writer)
                End If

                Me.AddElement("Direction", "Credit", writer)
                ' Currency detail is added for every row not in BGN, and its amount follows vies
                ' in the same way as Amount.
                If Not dsortg_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                    writer.WriteStartElement("AccountingCurrencyDetail")
                    Me.AddElement("Currency", dsortg_g.Tables(0).Rows(i).Item("Currency"), writer)
                    Me.AddElement("ExchangeRate", dsortg_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                    If vies Then
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueInWithVat"), writer)
                    Else
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueIn"), writer)
                    End If
                    writer.WriteEndElement()
                End If
                writer.WriteEndElement() 'AccountingDetail
                writer.WriteStartElement("AccountingDetail")

                Me.AddElement("AccountNumber", dok, writer)
                If vies Then
                    ' The debit on the goods account is gross minus VAT. With SumInWithVat 36 and
                    ' VatIn 6 it is 30, and the VAT line below adds the 6 on StringOption8.
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumInWithVat") - dsortg_g.Tables(0).Rows(i).Item("VatIn"), writer)
                Else
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumInWithVat"), writer)
                End If
                Me.AddElement("Direction", "Debit", writer)
                If Not dsortg_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                    writer.WriteStartElement("AccountingCurrencyDetail")
                    Me.AddElement("Currency", dsortg_g.Tables(0).Rows(i).Item("Currency"), writer)
                    Me.AddElement("ExchangeRate", dsortg_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                    If vies Then
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueInWithVat"), writer)
                    Else
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueIn"), writer)
                    End If
                    writer.WriteEndElement()

                End If
                writer.WriteEndElement() 'AccountingDetail

                If vies Then
                    writer.WriteStartElement("AccountingDetail")
                    Me.AddElement("AccountNumber", StringOption8, writer)
                    ' VatIn is written unrounded, like the other purchase amounts of this variant.
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("VatIn"), writer)
                    Me.AddElement("Direction", "Debit", writer)
                    writer.WriteEndElement() 'AccountingDetail
                End If

                writer.WriteEndElement() 'AccountingDetails
                writer.WriteEndElement() 'Accounting

                ' Payment type 1 adds a document type 8 entry that credits 501 and debits the
                ' supplier account with the gross total.
                If dsortg_g.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                    writer.WriteStartElement("Accounting")
                    ' The payment entry is dated by odate, the same date as the purchase entry it
                    ' settles.
                    Me.AddElement("AccountingDate", CDate(dsortg_g.Tables(0).Rows(i).Item("odate")).ToString("yyyy-MM-dd"), writer)
                    Me.AddElement("ViesMonth", CDate(dsortg_g.Tables(0).Rows(i).Item("odate")).ToString("yyyy-MM-dd"), writer)
                    Me.AddElement("Reference", "", writer)
                    Me.AddElement("Term", "Разплащане по документ", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "1", writer)

                    writer.WriteStartElement("Document")

                    Me.AddElement("DocumentType", "8", writer)

                    Me.AddElement("Number", dsortg_g.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                    Me.AddElement("Date", CDate(dsortg_g.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                    writer.WriteEndElement() 'Document

                    writer.WriteStartElement("Company")
                    Me.AddElement("Name", dsortg_g.Tables(0).Rows(i).Item("Company"), writer)
                    Me.AddElement("ContactName", dsortg_g.Tables(0).Rows(i).Item("Mol"), writer)
                    Me.AddElement("Bulstat", dsortg_g.Tables(0).Rows(i).Item("Bulstat"), writer)
                    Me.AddElement("VatNumber", dsortg_g.Tables(0).Rows(i).Item("TaxNo"), writer)
                    writer.WriteEndElement()

                    writer.WriteStartElement("AccountingDetails")
                    writer.WriteStartElement("AccountingDetail")
                    Me.AddElement("AccountNumber", "501", writer)
                    ' 501 is credited with SumInWithVat whether or not VAT was split out above.
                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumInWithVat"), writer)
                    Me.AddElement("Direction", "Credit", writer)

                    If Not dsortg_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", dsortg_g.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", dsortg_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueIn"), writer)
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail
                    writer.WriteStartElement("AccountingDetail")

                    ' PaymentType is 1 inside this block, so a supplier account is picked by
                    ' currency. Other currencies leave AccountNumber out.
                    Select Case dsortg_g.Tables(0).Rows(i).Item("PaymentType")
                        Case 1
                            Select Case dsortg_g.Tables(0).Rows(i).Item("Currency")
                                Case "BGN"
                                    Me.AddElement("AccountNumber", "401/1", writer)
                                Case "EUR"
                                    Me.AddElement("AccountNumber", "401/2", writer)
                                Case "USD"
                                    Me.AddElement("AccountNumber", "401/3", writer)
                            End Select
                    End Select

                    Me.AddElement("Amount", dsortg_g.Tables(0).Rows(i).Item("SumInWithVat"), writer)
                    Me.AddElement("Direction", "Debit", writer)

                    If Not dsortg_g.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", dsortg_g.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", dsortg_g.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", dsortg_g.Tables(0).Rows(i).Item("CurrencyValueIn"), writer)
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    writer.WriteEndElement() 'AccountingDetails
                    writer.WriteEndElement() 'Accounting
                End If

            Next

        End If

        writer.WriteEndElement() 'Accountings

        writer.WriteEndElement() 'TransferData

        ' WriteEndDocument closes any element still open. A missing WriteEndElement above would
        ' therefore raise no error here, but it would change the nesting of the file.
        writer.WriteEndDocument()
        ' Close flushes the buffered output and releases the file handle. Until this call the file
        ' on disk can be incomplete.
        writer.Close()
        ' The success text is fixed Bulgarian, whatever language the constructor chose for the
        ' other messages.
        ServerMessage = "Успешен експорт." & "Местоположение на файловете: " & vbNewLine & FileName
        ' Only StartTimeInterval and OnlyTime keep running. In the other modes StopWorking clears
        ' Started, so the check at the end of ExportData does not start the timer again.
        If CInt(StartTypeGetData) <> JalreTia.StartTypes.StartTimeInterval AndAlso CInt(StartTypeGetData) <> JalreTia.StartTypes.OnlyTime Then Me.StopWorking()
    End Sub

    ''' <summary>
    ''' This fills empty sub-account segments with StringOption2; an account without '/' comes back
    ''' unchanged. With StringOption2 set to 5, '411/' gives '411/5' and '411//' gives '411/5/5',
    ''' while '411/1' stays as it is. Only segments 1 to 6 are filled; an empty first segment, or
    ''' any segment after the sixth, stays empty.
    ''' </summary>
    Private Function AddSubAccounts(ByVal Account As String) As String
        Dim strRet As String = ""
        If Not Account.Contains("/") Then Return Account
        Dim accounts() As String
        Dim strName As String = ""

        ' Splitting on '/' keeps empty parts. '411//' gives '411', '' and '', and a trailing '/'
        ' gives one empty last part.
        accounts = Account.Split("/")
        If accounts.Length > 1 Then
            ' Only empty parts are filled. With StringOption2 set to a single space, '411/'
            ' becomes '411/ ', and a part that already holds a space is left as it is.
            If accounts(1) = "" Then accounts(1) = StringOption2
        End If
        If accounts.Length > 2 Then
            If accounts(2) = "" Then accounts(2) = StringOption2
        End If
        If accounts.Length > 3 Then
            If accounts(3) = "" Then accounts(3) = StringOption2
        End If
        If accounts.Length > 4 Then
            If accounts(4) = "" Then accounts(4) = StringOption2
        End If
        If accounts.Length > 5 Then
            If accounts(5) = "" Then accounts(5) = StringOption2
        End If
        If accounts.Length > 6 Then
            If accounts(6) = "" Then accounts(6) = StringOption2
        End If
        Dim i As Integer
        ' Every part, filled or not, is written back followed by '/', so the number of parts and
        ' their order stay the same.
        For i = 0 To accounts.Length - 1
            If i = 0 Then
                strRet = accounts(i) & "/"
            Else
                strRet = strRet & accounts(i) & "/"
            End If
        Next
        ' This drops the '/' appended after the last segment.
        strRet = Microsoft.VisualBasic.Left(strRet, Len(strRet) - 1)
        Return strRet
    End Function

    ''' <summary>
    ''' Writes the standard layout, where account numbers come from settings. StringOption0 is the
    ''' supplier account, StringOption1 the customer account, StringOption3 the payment account, and
    ''' StringOption8 and StringOption9 the VAT accounts. Goods accounts are read from the goods
    ''' columns named by GoodsIDField and GoodsIDField1. Rows are limited to the object in
    ''' ServerObject, and OptionList selects sales, purchases or both.
    ''' </summary>
    Private Sub MSTExport()
        Dim dsortg, ds_out As New DataSet
        ' GoodsIDField names the goods column that holds the purchase goods account, and
        ' GoodsIDField1 the one for sales. Both names go straight into the SELECT and GROUP BY, so
        ' each must be a valid column of goods.
        Dim goodatcct As String = "g." & Me.GoodsIDField.ToString
        Dim goodatcct1 As String = "g." & Me.GoodsIDField1.ToString
        Dim ServerObj As String = Me.ServerObject & "%"
        Dim FileName As String
        ' A blank or single-space ServerObject becomes '%' and matches every object. Any other
        ' value is used without a wildcard, so LIKE matches only that exact name unless the
        ' setting itself contains % or _.
        If Me.ServerObject = "" Or Me.ServerObject = " " Then
            ServerObj = "%"
        Else
            ServerObj = Me.ServerObject
        End If
        ' Quotes are doubled so that an apostrophe in the name stays inside the SQL string
        ' literal.
        Dim ServerObjSql As String = ServerObj.Replace("'", "''")
        Dim myoptionlist As String = Me.OptionList

        ' Splitting an empty OptionList gives one empty part, which matches no item.
        Dim itemsno() As String = myoptionlist.Split(";"c)
        Dim j As Integer

        ' OptionList is the ';'-joined text of the items checked in Initialize, compared exactly,
        ' trailing spaces included. When several are checked the last match wins. When none
        ' matches, Opertype keeps its value from the previous run (-1 at first, meaning both).
        For j = 0 To itemsno.Length - 1
            If itemsno(j) = "Доставки " Then
                Me.Opertype = 1
            End If
            If itemsno(j) = "Продажби " Then
                Me.Opertype = 2
            End If
            If itemsno(j) = "Продажби+доставки" Then
                Me.Opertype = -1
            End If
        Next

        ' The query returns one row per invoice and goods account, partner, currency, rate, reason
        ' and payment type. Sales are opertypes 2, 16, 26 and 27, filtered by invoice date. The
        ' WHERE on ob.name also drops operations without an object, because a NULL name never
        ' matches LIKE. Sums are rounded to 3 decimals here and to 2 when written.
        ds_out = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,convert(nvarchar(10),d.invoicedate,20) as invoicedate,p.company2 as Company,p.mol2 as mol,p.bulstat,p.taxno, " & _
                                                                              " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty),3) as SumOut," & _
                                                                              "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & "))*o.vatin*o.qtty),3) as SumIn," & _
                                                                              "round(sum(o.qtty*o.vatout),3) as VatOut," & _
                                                                              "round(sum(o.qtty*o.vatin),3) as VatIn,  " & _
                                                                              "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty),3) as SumOutWithVat," & _
                                                                           "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & "))*o.vatin*o.qtty),3) as SumInWithVat, " & _
                                                                             "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOutWithVat]," & _
                                                                             "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueInWithVat], " & _
                                                                             " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOut]," & _
                                                                             "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueIn],curr.currency,o.CurrencyRate,d.opertype as Opertype,ltrim(rtrim(d.reason)) as reason,d.Description," & goodatcct1 & " as GoodAccount,d.paymenttype as PaymentType " & _
                                                                             " from Documents d left join operations o on (d.opertype=o.opertype and d.acct=o.acct) left join goods g on o.goodid=g.id " & _
                                                                             " left join currencies curr on o.CurrencyID=curr.id left join partners p on o.partnerid=p.id left join objects ob on o.objectid=ob.id" & _
                                                                             " where d.opertype in (2,16,26,27) and d.invoicedate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.invoicedate<='" & Me.EndDate.ToString("yyyy-MM-dd") & "' and ob.name like '" & ServerObjSql & "' " & _
                                                                             " group by " & goodatcct1 & ",d.paymenttype,d.invoicenumber,d.invoicedate,p.company2,p.bulstat,p.taxno,p.mol2,d.OperType,curr.currency,o.CurrencyRate,ltrim(rtrim(d.reason)),d.Description order by d.invoicenumber asc")


        ' Purchases are opertype 1, or opertype 37 with documenttype 109, filtered by operation
        ' date rather than invoice date. odate is the earliest operation date in each group.
        dsortg = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,convert(nvarchar(10),d.invoicedate,20) as invoicedate,p.company2 as Company,p.mol2 as mol,p.bulstat,p.taxno, " & _
                                                                           " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty),3) as SumOut," & _
                                                                              "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & "))*o.vatin*o.qtty),3) as SumIn," & _
                                                                              "round(sum(o.qtty*o.vatout),3) as VatOut," & _
                                                                              "round(sum(o.qtty*o.vatin),3) as VatIn,  " & _
                                                                              "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty),3) as SumOutWithVat," & _
                                                                           "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & "))*o.vatin*o.qtty),3) as SumInWithVat, " & _
                                                                             "round(sum(o.qtty*o.priceout+(ABS(1 - " & vatconstinv & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOutWithVat]," & _
                                                                             "round(sum(o.qtty*o.pricein+(ABS(1 - " & vatconstinv & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueInWithVat], " & _
                                                                             " round(sum(o.qtty*o.priceout-(ABS(1 - " & vatconst & ")) *o.vatout*o.qtty)/o.CurrencyRate,3) as [CurrencyValueOut]," & _
                                                                             "round(sum(o.qtty*o.pricein-(ABS(1 - " & vatconst & ")) *o.vatin*o.qtty)/o.CurrencyRate,3) as [CurrencyValueIn],curr.currency,o.CurrencyRate,d.opertype as Opertype,ltrim(rtrim(d.reason)) as reason,d.Description," & goodatcct & " as GoodAccount,d.paymenttype as PaymentType,o.note as note,min(o.date) as odate " & _
                                                                             " from Documents d left join operations o on (d.opertype=o.opertype and d.acct=o.acct) left join goods g on o.goodid=g.id " & _
                                                                             " left join currencies curr on o.CurrencyID=curr.id left join partners p on o.partnerid=p.id left join objects ob on o.objectid=ob.id" & _
                                                                             " where (d.opertype in (1) or (d.opertype=37 and d.documenttype=109)) and ob.name like '" & ServerObjSql & "' and o.date>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and o.date<='" & Me.EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                             " group by " & goodatcct & ",d.paymenttype,d.invoicenumber,d.invoicedate,p.company2,p.bulstat,p.taxno,p.mol2,d.OperType,curr.currency,o.CurrencyRate,ltrim(rtrim(d.reason)),d.Description,o.note order by d.invoicenumber,p.company2 asc")


        ' The site text, with % removed, is part of the file name. Site Shop1 on database WH gives
        ' ExportDeltaPro_Shop1_WH.xml, and a blank site gives ExportDeltaPro__WH.xml. An existing
        ' file of that name is overwritten.
        FileName = Me.GlobalExchangeFolder & "\" & "ExportDeltaPro_" & Replace(ServerObj, "%", "") & "_" & JalreTia.GlobalData.WHPro.dbApp.DatabaseName & ".xml"
        ' Same writer setup as AlternativeExport: UTF-8, a standalone declaration and two-space
        ' indentation.
        Dim writer As New System.Xml.XmlTextWriter(FileName, System.Text.Encoding.UTF8)
        Dim setting As New System.Xml.XmlWriterSettings
        Dim i As Integer

        setting.NewLineOnAttributes = True

        writer.WriteStartDocument(True)
        writer.Formatting = Xml.Formatting.Indented
        writer.Indentation = 2

        writer.WriteStartElement("TransferData")
        Me.AddElement("xmlns", "urn:Transfer", writer)

        writer.WriteStartElement("Companies")
        For i = 0 To Me.dsP.Tables(0).Rows.Count - 1

            writer.WriteStartElement("Company")
            Me.AddElement("Name", Me.dsP.Tables(0).Rows(i).Item(0), writer)
            Me.AddElement("ContactName", Me.dsP.Tables(0).Rows(i).Item(1), writer)
            Me.AddElement("Bulstat", Me.dsP.Tables(0).Rows(i).Item(2), writer)
            Me.AddElement("VatNumber", Me.dsP.Tables(0).Rows(i).Item(3), writer)

            writer.WriteStartElement("Address")
            Me.AddElement("Location", Me.dsP.Tables(0).Rows(i).Item(4), writer)
            Me.AddElement("City", Me.dsP.Tables(0).Rows(i).Item(5), writer)
            Me.AddElement("Phone", Me.dsP.Tables(0).Rows(i).Item(6), writer)
            writer.WriteEndElement() 'Адрес

            writer.WriteStartElement("BankAccount")
            Me.AddElement("BankName", Me.dsP.Tables(0).Rows(i).Item(7), writer)
            Me.AddElement("BankCode", Me.dsP.Tables(0).Rows(i).Item(8), writer)
            Me.AddElement("AccountNumber", " ", writer)
            writer.WriteEndElement() 'Банкова сметка

            writer.WriteStartElement("CompanyAccounts")

            If Not StringOption0 = " " Then
                writer.WriteStartElement("CompanyAccount")
                ' Here the account options pass through AddSubAccounts instead of
                ' AlternativeExport's rule. '401' stays '401', and '401/' becomes '401/' followed
                ' by StringOption2. An empty StringOption0 still writes an empty AccountNumber.
                Me.AddElement("AccountNumber", AddSubAccounts(StringOption0), writer)
                writer.WriteEndElement()
            End If

            If Not StringOption1 = " " Then
                writer.WriteStartElement("CompanyAccount")
                Me.AddElement("AccountNumber", AddSubAccounts(StringOption1), writer)
                writer.WriteEndElement()
            End If

            writer.WriteEndElement() 'CompanyAccounts

            writer.WriteEndElement() 'Company
        Next

        writer.WriteEndElement() ' Companies

        writer.WriteStartElement("Accountings")

        ' Opertype 1 means purchases only, so sales are skipped. Both 2 and -1 export them.
        If ds_out.Tables(0).Rows.Count > 0 And Not Me.Opertype = 1 Then
            Dim balsmetka As String = ""
            Dim vies As Boolean = False
            Dim Actioncode As Int16 = 1
            Dim pe As Integer
            For i = 0 To ds_out.Tables(0).Rows.Count - 1

                ' The goods account is the text of the column named by GoodsIDField1, with empty
                ' sub-accounts filled from StringOption2.
                balsmetka = Me.AddSubAccounts(ds_out.Tables(0).Rows(i).Item("GoodAccount").ToString)
                vies = False

                ' Each query row or group produces one Accounting with the invoice date as its
                ' accounting date, and a payment Accounting may follow it.
                writer.WriteStartElement("Accounting")
                Me.AddElement("AccountingDate", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("ViesMonth", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("Reference", "", writer)
                ' This is the same reason mapping as in AlternativeExport; the texts must match
                ' exactly.
                Select Case ds_out.Tables(0).Rows(i).Item("Reason")
                    Case "чл. 7 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 7 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "2", writer)
                        Me.AddElement("VatTerm", "13", writer)
                        vies = False
                    Case "чл. 32 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 32 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "12", writer)
                        vies = False
                    Case "чл. 28 ал. 1 от ЗДДС"
                        Me.AddElement("Term", "чл. 28 ал. 1 от ЗДДС", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "12", writer)
                        vies = False
                    Case "чл. 21 ал. 2 от ЗДДС - услуги в ЕС"
                        Me.AddElement("Term", "чл. 21 ал. 2 от ЗДДС - услуги в ЕС", writer)
                        Me.AddElement("Vies", "4", writer)
                        Me.AddElement("VatTerm", "15", writer)
                        vies = False
                    Case "чл. 69 ал. 2 - доставки извън територията на страната"
                        Me.AddElement("Term", "чл. 69 ал. 2 - доставки извън територията на страната", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "16", writer)
                        vies = False
                    Case "чл. 163а ал. 1 - доставки по приложение 2 към глава 19"
                        Me.AddElement("Term", "чл. 163а ал. 1 - доставки по приложение 2 към глава 19", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "7", writer)
                        vies = False
                    Case Else
                        Me.AddElement("Term", "продажба", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "7", writer)
                        vies = True
                End Select

                writer.WriteStartElement("Document")

                ' Opertypes 2 and 16 give DocumentType 1 and opertype 26 gives 2, each with
                ' Actioncode 1.
                If ds_out.Tables(0).Rows(i).Item("Opertype") = 2 Or ds_out.Tables(0).Rows(i).Item("Opertype") = 16 Then
                    Me.AddElement("DocumentType", "1", writer)
                    Actioncode = 1
                End If
                If ds_out.Tables(0).Rows(i).Item("Opertype") = 26 Then
                    Me.AddElement("DocumentType", "2", writer)
                    Actioncode = 1
                End If
                ' As in AlternativeExport, opertype 27 sets Actioncode to -1, and the grouping
                ' below applies that sign to every row of the invoice.
                If ds_out.Tables(0).Rows(i).Item("Opertype") = 27 Then
                    Me.AddElement("DocumentType", "3", writer)
                    Actioncode = -1
                End If
                Me.AddElement("Number", ds_out.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                Me.AddElement("Date", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                writer.WriteEndElement() 'Document

                writer.WriteStartElement("Company")
                Me.AddElement("Name", ds_out.Tables(0).Rows(i).Item("Company"), writer)
                Me.AddElement("ContactName", ds_out.Tables(0).Rows(i).Item("Mol"), writer)
                Me.AddElement("Bulstat", ds_out.Tables(0).Rows(i).Item("Bulstat"), writer)
                Me.AddElement("VatNumber", ds_out.Tables(0).Rows(i).Item("TaxNo"), writer)
                writer.WriteEndElement()

                writer.WriteStartElement("AccountingDetails")

                ' Same Int64 key as in AlternativeExport. Rows of one invoice must be adjacent,
                ' which the ORDER BY d.invoicenumber of the sales query provides.
                Dim invfor As Int64 = System.Convert.ToInt64(ds_out.Tables(0).Rows(i).Item("InvoiceNumber"))
                Dim is_agregat As Boolean = False
                Dim ind As Integer = 0
                Dim dttotal As New DataTable
                dttotal.Columns.Add("Account", GetType(String))
                dttotal.Columns.Add("SumOutWithVat", GetType(Double))
                dttotal.Columns.Add("SumOut", GetType(Double))
                dttotal.Columns.Add("CurrencyValueOutWithVat", GetType(Double))
                dttotal.Columns.Add("CurrencyValueOut", GetType(Double))
                dttotal.Columns.Add("Currency", GetType(String))
                dttotal.Columns.Add("CurrencyRate", GetType(Double))
                dttotal.Columns.Add("VatOut", GetType(Double))
                If ds_out.Tables(0).Rows.Count - 1 > i Then
                    For pe = i To ds_out.Tables(0).Rows.Count - 1
                        If System.Convert.ToInt64(ds_out.Tables(0).Rows(pe).Item("InvoiceNumber")) = invfor Then
                            ' balsmetka is recomputed for each grouped row from its own goods
                            ' column value, so the lines of one invoice can carry different goods
                            ' accounts.
                            balsmetka = Me.AddSubAccounts(ds_out.Tables(0).Rows(pe).Item("GoodAccount").ToString)
                            is_agregat = True
                            ' Amounts are stored already signed by row i's Actioncode. Currency
                            ' and CurrencyRate pass through CStr and CDbl, which throw on NULL.
                            dttotal.Rows.Add(balsmetka, Actioncode * ds_out.Tables(0).Rows(pe).Item("SumOutWithVat"), Actioncode * ds_out.Tables(0).Rows(pe).Item("SumOut"), Actioncode * ds_out.Tables(0).Rows(pe).Item("CurrencyValueOutWithVat"), Actioncode * ds_out.Tables(0).Rows(pe).Item("CurrencyValueOut"), CStr(ds_out.Tables(0).Rows(pe).Item("Currency")), CDbl(ds_out.Tables(0).Rows(pe).Item("CurrencyRate")), Actioncode * ds_out.Tables(0).Rows(pe).Item("VatOut"))
                            ind = pe
                        Else
                            Exit For
                        End If

                    Next
                End If

                ' is_agregat is True whenever the scan ran, because row i matches its own number.
                ' The Else branch therefore handles only the final row.
                If is_agregat Then
                    Dim debitTotal As Double = 0
                    Dim currencyTotal As Double = 0
                    Dim vatTotal As Double = 0
                    Dim roundedNetsBeforeLast As Double = 0
                    ' Summing follows AlternativeExport: gross columns when vies is True, net
                    ' columns otherwise, with VatOut summed in both cases.
                    For k As Integer = 0 To dttotal.Rows.Count - 1

                        If vies Then

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumOutWithVat")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumOut"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueOutWithVat")
                            vatTotal = vatTotal + dttotal.Rows(k).Item("VatOut")
                        Else

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumOut")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumOut"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueOut")
                            vatTotal = vatTotal + dttotal.Rows(k).Item("VatOut")
                        End If
                    Next
                    ' This is the same rounding balance as in AlternativeExport: the last row's
                    ' net absorbs the difference so that the lines add up to the rounded debit.
                    If dttotal.Rows.Count > 0 Then dttotal.Rows(dttotal.Rows.Count - 1).Item("SumOut") = Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(roundedNetsBeforeLast, 2, MidpointRounding.AwayFromZero)


                    writer.WriteStartElement("AccountingDetail")
                    ' The customer account comes from StringOption1, with empty sub-accounts
                    ' filled by AddSubAccounts.
                    Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption1), writer)
                    ' The total is rounded half away from zero to two places before Format, as in
                    ' AlternativeExport.
                    Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                    Me.AddElement("Direction", "Debit", writer)
                    ' Whether the debit line carries currency detail depends on row i's currency
                    ' alone.
                    If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        ' The currency sum is written unrounded, as in AlternativeExport.
                        Me.AddElement("CurrencyAmount", currencyTotal, writer)

                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    ' Writes one credit line per grouped row, on that row's goods account.
                    For w As Integer = 0 To dttotal.Rows.Count - 1
                        writer.WriteStartElement("AccountingDetail")

                        Me.AddElement("AccountNumber", dttotal.Rows(w).Item("Account"), writer)

                        ' With vies True the credit takes the net SumOut rounded to two places,
                        ' and the last row carries the balancing value.
                        If vies Then
                            If w = dttotal.Rows.Count - 1 Then
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumOut"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            Else
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumOut"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            End If
                        Else
                            ' When VAT is not split out, the credit is SumOutWithVat rounded by
                            ' Format alone, with no Math.Round in front.
                            Me.AddElement("Amount", Format(dttotal.Rows(w).Item("SumOutWithVat"), "0.00"), writer)
                        End If
                        Me.AddElement("Direction", "Credit", writer)

                        If Not dttotal.Rows(w).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dttotal.Rows(w).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dttotal.Rows(w).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Actioncode * dttotal.Rows(w).Item("CurrencyValueOut"), writer)

                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                    Next
                    ' StringOption9 is written as entered, not passed through AddSubAccounts.
                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", StringOption9, writer)
                        Me.AddElement("Amount", Format(Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    ' Payment type 1 adds an entry that debits the payment account StringOption3
                    ' and credits the customer account StringOption1 with the rounded total.
                    If ds_out.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", ds_out.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement()
                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", ds_out.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", ds_out.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", ds_out.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", ds_out.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")
                        writer.WriteStartElement("AccountingDetail")
                        ' The payment account comes from StringOption3, with empty sub-accounts
                        ' filled from StringOption2.
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption3), writer)
                        ' The debit and the credit of the payment entry both use the rounded total
                        ' of the invoice, so the two lines balance.
                        Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)

                        If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteStartElement("AccountingDetail")

                        ' PaymentType is 1 inside this block, so the customer account is written
                        ' each time.
                        Select Case ds_out.Tables(0).Rows(i).Item("PaymentType")
                            Case 1
                                Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption1), writer)
                        End Select
                        Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)

                        If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                    If ds_out.Tables(0).Rows.Count - 1 > ind + 1 Then
                        i = ind
                    Else
                        i = ind
                    End If
                Else

                    ' This branch is reached only for the last row of the result set, when that
                    ' row starts a new invoice.
                    writer.WriteStartElement("AccountingDetail")
                    ' The customer account of a single row comes from StringOption1, as in the
                    ' grouped branch.
                    Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption1), writer)
                    If vies Then
                        ' Format rounds to two places and CDbl reads the text back before
                        ' Actioncode applies the sign. There is no Math.Round step here.
                        Me.AddElement("Amount", Actioncode * CDbl(Format(ds_out.Tables(0).Rows(i).Item("SumOutWithVat"), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Actioncode * (CDbl(Format(ds_out.Tables(0).Rows(i).Item("SumOutWithVat"), "0.00")) - CDbl(Format(ds_out.Tables(0).Rows(i).Item("VatOut"), "0.00"))), writer)
                    End If
                    Me.AddElement("Direction", "Debit", writer)
                    If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        If vies Then
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("CurrencyValueOutWithVat"), "0.00"), writer)
                        Else
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)

                        End If
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    writer.WriteStartElement("AccountingDetail")
                    ' balsmetka is set again from row i's goods column, which gives the same text
                    ' as at the top of the loop.
                    balsmetka = Me.AddSubAccounts(ds_out.Tables(0).Rows(i).Item("GoodAccount").ToString)
                    Me.AddElement("AccountNumber", balsmetka, writer)
                    If vies Then
                        Me.AddElement("Amount", Actioncode * CDbl(Format(ds_out.Tables(0).Rows(i).Item("SumOut"), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("SumOutWithVat"), "0.00"), writer)
                    End If
                    Me.AddElement("Direction", "Credit", writer)

                    If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", StringOption9, writer)
                        ' The VAT credit goes on StringOption9 from row i's VatOut, signed by
                        ' Actioncode and formatted to two places.
                        Me.AddElement("Amount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("VatOut"), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    ' A single-row invoice with payment type 1 gets the same payment entry, built
                    ' from row i's gross amount signed by Actioncode.
                    If ds_out.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", ds_out.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(ds_out.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement() 'Document

                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", ds_out.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", ds_out.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", ds_out.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", ds_out.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")

                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption3), writer)


                        Me.AddElement("Amount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("SumOutWithVat"), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)

                        If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption1), writer)


                        ' This amount is the signed product as a Double, turned into text by
                        ' AddElement without Format, so it can show three decimals or none.
                        Me.AddElement("Amount", Actioncode * ds_out.Tables(0).Rows(i).Item("SumOutWithVat"), writer)
                        Me.AddElement("Direction", "Credit", writer)

                        If Not ds_out.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", ds_out.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", ds_out.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * ds_out.Tables(0).Rows(i).Item("CurrencyValueOut"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                End If
            Next

        End If

        ' Opertype 2 means sales only, so purchases are skipped here.
        If dsortg.Tables(0).Rows.Count > 0 And Not Me.Opertype = 2 Then
            Dim balsmetka As String = ""
            Dim vies As Boolean = False
            Dim Actioncode As Int16 = 1
            Dim pe As Integer
            For i = 0 To dsortg.Tables(0).Rows.Count - 1

                ' The goods account is the text of the column named by GoodsIDField, with empty
                ' sub-accounts filled from StringOption2.
                balsmetka = Me.AddSubAccounts(dsortg.Tables(0).Rows(i).Item("GoodAccount").ToString)
                vies = False

                writer.WriteStartElement("Accounting")
                ' The entry is dated by InvoiceDate, while the query filters on operation date. An
                ' entry can therefore carry a date outside StartDate..EndDate.
                Me.AddElement("AccountingDate", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("ViesMonth", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                Me.AddElement("Reference", "", writer)
                ' Same note mapping as in AlternativeExport: 'митническа' and 'воп' keep vies
                ' False, and any other note splits out the VAT.
                Dim iper As String = dsortg.Tables(0).Rows(i).Item("Note").ToString.ToLower
                If iper = "митническа" Then
                    Me.AddElement("Term", "митническа", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "1", writer)
                    vies = False
                ElseIf iper = "воп" Then
                    Me.AddElement("Term", "воп", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "1", writer)
                    vies = False
                Else
                    Me.AddElement("Term", "доставка на стоки", writer)
                    Me.AddElement("Vies", "1", writer)
                    Me.AddElement("VatTerm", "2", writer)
                    vies = True
                End If

                writer.WriteStartElement("Document")

                ' The purchase query returns opertypes 1 and 37, and both keep Actioncode at 1.
                If dsortg.Tables(0).Rows(i).Item("Opertype") = 1 Then
                    Me.AddElement("DocumentType", "1", writer)
                    Actioncode = 1
                End If
                If dsortg.Tables(0).Rows(i).Item("Opertype") = 37 Then
                    Me.AddElement("DocumentType", "1", writer)
                    Actioncode = 1
                End If
                If dsortg.Tables(0).Rows(i).Item("Opertype") = 38 Then
                    Me.AddElement("DocumentType", "1", writer)
                    Actioncode = -1
                End If
                Me.AddElement("Number", dsortg.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                Me.AddElement("Date", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                writer.WriteEndElement() 'Document

                writer.WriteStartElement("Company")
                Me.AddElement("Name", dsortg.Tables(0).Rows(i).Item("Company"), writer)
                Me.AddElement("ContactName", dsortg.Tables(0).Rows(i).Item("Mol"), writer)
                Me.AddElement("Bulstat", dsortg.Tables(0).Rows(i).Item("Bulstat"), writer)
                Me.AddElement("VatNumber", dsortg.Tables(0).Rows(i).Item("TaxNo"), writer)
                writer.WriteEndElement()

                writer.WriteStartElement("AccountingDetails")

                Dim invfor As Int64 = System.Convert.ToInt64(dsortg.Tables(0).Rows(i).Item("InvoiceNumber"))
                ' The company name is the second key of the group, together with the invoice
                ' number.
                Dim kompo As String = dsortg.Tables(0).Rows(i).Item("Company")
                Dim is_agregat As Boolean = False
                Dim ind As Integer = 0
                Dim dttotal As New DataTable
                dttotal.Columns.Add("Account", GetType(String))
                dttotal.Columns.Add("SumInWithVat", GetType(Double))
                dttotal.Columns.Add("SumIn", GetType(Double))
                dttotal.Columns.Add("CurrencyValueInWithVat", GetType(Double))
                dttotal.Columns.Add("CurrencyValueIn", GetType(Double))
                dttotal.Columns.Add("Currency", GetType(String))
                dttotal.Columns.Add("CurrencyRate", GetType(Double))
                dttotal.Columns.Add("VatIn", GetType(Double))
                ' As for sales, the scan runs only when row i is not the last row, so only the
                ' final row of the result set reaches the single-row branch.
                If dsortg.Tables(0).Rows.Count - 1 > i Then
                    For pe = i To dsortg.Tables(0).Rows.Count - 1
                        ' Purchase rows join a group only when both the invoice number and the
                        ' company name match, so the same number from two suppliers stays in
                        ' separate entries. This needs the query's ORDER BY d.invoicenumber,
                        ' p.company2 to keep each pair adjacent.
                        If System.Convert.ToInt64(dsortg.Tables(0).Rows(pe).Item("InvoiceNumber")) = invfor And _
                           dsortg.Tables(0).Rows(pe).Item("Company") = kompo Then
                            balsmetka = Me.AddSubAccounts(dsortg.Tables(0).Rows(pe).Item("GoodAccount").ToString)
                            is_agregat = True
                            ' Amounts are stored signed by row i's Actioncode. For purchases that
                            ' is 1, because the query returns only opertypes 1 and 37.
                            dttotal.Rows.Add(balsmetka, Actioncode * dsortg.Tables(0).Rows(pe).Item("SumInWithVat"), Actioncode * dsortg.Tables(0).Rows(pe).Item("SumIn"), Actioncode * dsortg.Tables(0).Rows(pe).Item("CurrencyValueInWithVat"), Actioncode * dsortg.Tables(0).Rows(pe).Item("CurrencyValueIn"), CStr(dsortg.Tables(0).Rows(pe).Item("Currency")), CDbl(dsortg.Tables(0).Rows(pe).Item("CurrencyRate")), Actioncode * dsortg.Tables(0).Rows(pe).Item("VatIn"))
                            ind = pe
                        Else
                            Exit For
                        End If
                    Next
                End If

                ' As for sales, is_agregat is True whenever the scan ran, so the Else branch
                ' handles only the final row.
                If is_agregat Then
                    Dim debitTotal As Double = 0
                    Dim currencyTotal As Double = 0
                    Dim vatTotal As Double = 0
                    Dim roundedNetsBeforeLast As Double = 0
                    For k As Integer = 0 To dttotal.Rows.Count - 1

                        If vies Then

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumInWithVat")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumIn"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueInWithVat")
                            ' 'Vatin' finds the VatIn column because DataRow lookup by name
                            ' ignores case when no other column differs only by case.
                            vatTotal = vatTotal + dttotal.Rows(k).Item("Vatin")
                        Else

                            debitTotal = debitTotal + dttotal.Rows(k).Item("SumIn")
                            If Not k = dttotal.Rows.Count - 1 Then roundedNetsBeforeLast = roundedNetsBeforeLast + Math.Round(dttotal.Rows(k).Item("SumIn"), 2, MidpointRounding.AwayFromZero)
                            currencyTotal = currencyTotal + dttotal.Rows(k).Item("CurrencyValueIn")
                            vatTotal = vatTotal + dttotal.Rows(k).Item("VatIn")
                        End If
                    Next
                    ' This is the same balancing for purchases. The last row's SumIn is set so
                    ' that the debit lines plus the VAT debit on StringOption8 equal the rounded
                    ' credit on the supplier account. With two lines of SumInWithVat 12.004 and
                    ' SumIn 10.003, the nets come out as 10.00 and 10.01 with 4.00 VAT, against
                    ' 24.01.
                    If dttotal.Rows.Count > 0 Then dttotal.Rows(dttotal.Rows.Count - 1).Item("SumIn") = Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero) - Math.Round(roundedNetsBeforeLast, 2, MidpointRounding.AwayFromZero)


                    ' The supplier credit carries the rounded total of the group.
                    writer.WriteStartElement("AccountingDetail")
                    ' The supplier account comes from StringOption0 and is credited with the
                    ' rounded group total.
                    Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption0), writer)

                    Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                    Me.AddElement("Direction", "Credit", writer)
                    If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", currencyTotal, writer)

                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    For w As Integer = 0 To dttotal.Rows.Count - 1
                        writer.WriteStartElement("AccountingDetail")
                        ' Writes one debit line per grouped row, on that row's goods account.
                        Me.AddElement("AccountNumber", dttotal.Rows(w).Item("Account"), writer)

                        If vies Then
                            If w = dttotal.Rows.Count - 1 Then
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumIn"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            Else
                                Me.AddElement("Amount", Format(Math.Round(dttotal.Rows(w).Item("SumIn"), 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                            End If
                        Else
                            ' When VAT is not split out, each debit is the row's gross
                            ' SumInWithVat, rounded by Format alone.
                            Me.AddElement("Amount", Format(dttotal.Rows(w).Item("SumInWithVat"), "0.00"), writer)
                        End If
                        Me.AddElement("Direction", "Debit", writer)
                        If Not dttotal.Rows(w).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dttotal.Rows(w).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dttotal.Rows(w).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Actioncode * dttotal.Rows(w).Item("CurrencyValueIn"), writer)

                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                    Next
                    ' The VAT debit goes to StringOption8, as entered, with the rounded VAT of the
                    ' group.
                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", StringOption8, writer)
                        Me.AddElement("Amount", Format(Math.Round(vatTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    ' For purchases the payment entry goes the other way: StringOption3 is
                    ' credited and the supplier account StringOption0 is debited.
                    If dsortg.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", dsortg.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement()
                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", dsortg.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", dsortg.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", dsortg.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", dsortg.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")
                        writer.WriteStartElement("AccountingDetail")
                        ' StringOption3 is credited with the rounded group total, while the
                        ' currency detail uses the unrounded currency sum.
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption3), writer)
                        Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement() 'AccountingDetail


                        writer.WriteStartElement("AccountingDetail")
                        Dim ddd = dsortg.Tables(0).Rows(i).Item("PaymentType")
                        Select Case ddd
                            Case 1
                                ' PaymentType is 1 inside this block, so the supplier account from
                                ' StringOption0 is written each time.
                                Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption0), writer)
                        End Select
                        Me.AddElement("Amount", Format(Math.Round(debitTotal, 2, MidpointRounding.AwayFromZero), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)
                        If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", currencyTotal, writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                    If dsortg.Tables(0).Rows.Count - 1 > ind + 1 Then
                        i = ind
                    Else
                        i = ind
                    End If
                Else

                    ' This branch is reached only for the last row of the purchase result set.
                    writer.WriteStartElement("AccountingDetail")
                    ' The supplier account of a single row comes from StringOption0, as in the
                    ' grouped branch.
                    Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption0), writer)
                    If vies Then
                        Me.AddElement("Amount", Actioncode * CDbl(Format(dsortg.Tables(0).Rows(i).Item("SumInWithVat"), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Actioncode * (CDbl(Format(dsortg.Tables(0).Rows(i).Item("SumInWithVat"), "0.00")) - CDbl(Format(dsortg.Tables(0).Rows(i).Item("VatOut"), "0.00"))), writer)
                    End If
                    Me.AddElement("Direction", "Credit", writer)
                    If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        If vies Then
                            Me.AddElement("CurrencyAmount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("CurrencyValueInWithVat"), "0.00"), writer)
                        Else
                            Me.AddElement("CurrencyAmount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("CurrencyValueIn"), "0.00"), writer)

                        End If
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    writer.WriteStartElement("AccountingDetail")
                    balsmetka = Me.AddSubAccounts(dsortg.Tables(0).Rows(i).Item("GoodAccount").ToString)
                    Me.AddElement("AccountNumber", balsmetka, writer)
                    If vies Then
                        Me.AddElement("Amount", Actioncode * CDbl(Format(dsortg.Tables(0).Rows(i).Item("SumIn"), "0.00")), writer)
                    Else
                        Me.AddElement("Amount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("SumInWithVat"), "0.00"), writer)
                    End If
                    Me.AddElement("Direction", "Debit", writer)
                    If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                        writer.WriteStartElement("AccountingCurrencyDetail")
                        Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                        Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                        Me.AddElement("CurrencyAmount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("CurrencyValueIn"), "0.00"), writer)
                        writer.WriteEndElement() 'AccountingCurrencyDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetail

                    If vies Then
                        writer.WriteStartElement("AccountingDetail")
                        ' The VAT debit goes on StringOption8 from row i's VatIn, signed by
                        ' Actioncode and formatted to two places.
                        Me.AddElement("AccountNumber", StringOption8, writer)
                        Me.AddElement("Amount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("VatIn"), "0.00"), writer)
                        Me.AddElement("Direction", "Debit", writer)
                        writer.WriteEndElement() 'AccountingDetail
                    End If
                    writer.WriteEndElement() 'AccountingDetails

                    writer.WriteEndElement() 'Accounting

                    ' A single-row purchase with payment type 1 gets a payment entry built from
                    ' row i's gross SumInWithVat, with StringOption3 credited and StringOption0
                    ' debited.
                    If dsortg.Tables(0).Rows(i).Item("PaymentType") = 1 Then
                        writer.WriteStartElement("Accounting")
                        Me.AddElement("AccountingDate", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("ViesMonth", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)
                        Me.AddElement("Reference", "", writer)
                        Me.AddElement("Term", "Разплащане по документ", writer)
                        Me.AddElement("Vies", "1", writer)
                        Me.AddElement("VatTerm", "1", writer)

                        writer.WriteStartElement("Document")

                        Me.AddElement("DocumentType", "8", writer)

                        Me.AddElement("Number", dsortg.Tables(0).Rows(i).Item("InvoiceNumber"), writer)
                        Me.AddElement("Date", CDate(dsortg.Tables(0).Rows(i).Item("InvoiceDate")).ToString("yyyy-MM-dd"), writer)

                        writer.WriteEndElement() 'Document

                        writer.WriteStartElement("Company")
                        Me.AddElement("Name", dsortg.Tables(0).Rows(i).Item("Company"), writer)
                        Me.AddElement("ContactName", dsortg.Tables(0).Rows(i).Item("Mol"), writer)
                        Me.AddElement("Bulstat", dsortg.Tables(0).Rows(i).Item("Bulstat"), writer)
                        Me.AddElement("VatNumber", dsortg.Tables(0).Rows(i).Item("TaxNo"), writer)
                        writer.WriteEndElement()

                        writer.WriteStartElement("AccountingDetails")
                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption3), writer)


                        Me.AddElement("Amount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("SumInWithVat"), "0.00"), writer)
                        Me.AddElement("Direction", "Credit", writer)
                        If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("CurrencyValueIn"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail

                        writer.WriteStartElement("AccountingDetail")
                        Me.AddElement("AccountNumber", Me.AddSubAccounts(StringOption0), writer)
                        ' The signed product is passed as a Double without Format, so it can show
                        ' three decimals or none.
                        Me.AddElement("Amount", Actioncode * dsortg.Tables(0).Rows(i).Item("SumInWithVat"), writer)
                        Me.AddElement("Direction", "Debit", writer)
                        If Not dsortg.Tables(0).Rows(i).Item("Currency") = "BGN" Then
                            writer.WriteStartElement("AccountingCurrencyDetail")
                            Me.AddElement("Currency", dsortg.Tables(0).Rows(i).Item("Currency"), writer)
                            Me.AddElement("ExchangeRate", dsortg.Tables(0).Rows(i).Item("CurrencyRate"), writer)
                            Me.AddElement("CurrencyAmount", Format(Actioncode * dsortg.Tables(0).Rows(i).Item("CurrencyValueIn"), "0.00"), writer)
                            writer.WriteEndElement() 'AccountingCurrencyDetail
                        End If
                        writer.WriteEndElement() 'AccountingDetail
                        writer.WriteEndElement() 'AccountingDetails
                        writer.WriteEndElement() 'Accounting
                    End If
                End If
            Next

        End If

        writer.WriteEndElement() 'Accountings

        writer.WriteEndElement() 'TransferData

        writer.WriteEndDocument()
        writer.Close()
        ServerMessage = "Успешен експорт." & "Местоположение на файловете: " & vbNewLine & FileName
        If CInt(StartTypeGetData) <> JalreTia.StartTypes.StartTimeInterval AndAlso CInt(StartTypeGetData) <> JalreTia.StartTypes.OnlyTime Then Me.StopWorking()

    End Sub

    ''' <summary>
    ''' Replaces dsP on each call, so the Companies block reflects the current StartDate to EndDate
    ''' range. A document with no matching operation or partner gives a row of NULLs, and AddElement
    ''' throws when it meets one.
    ''' </summary>
    Private Sub ExportPartners()

        ' This selects the partners of every document with an invoice date in range, with no site
        ' filter. The grouping includes d.OperType, so a partner with both sales and purchases
        ' comes back once per operation type and is written as that many Company elements. The
        ' exports read the columns by position 0 to 8; BankAcct at position 9 is not read.
        Me.dsP = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select p.company2 as [Name],p.mol2 as [ContactName],p.bulstat as [Bulstat],p.taxno as [VatNumber],p.address2 as [Location],p.city2 as City,p.phone as [Phone],p.bankname as [BankName],p.bankcode as [BankCode],p.BankAcct as [BankAcct] " & _
                                                                                 " from Documents d left join operations o on (d.opertype=o.opertype and d.acct=o.acct) " & _
                                                                                 " left join partners p on o.partnerid=p.id where 1=1 and d.invoicedate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.invoicedate<='" & Me.EndDate.ToString("yyyy-MM-dd") & "'" & _
                                                                                 " group by p.company2,p.bulstat,p.taxno,p.mol2,p.city2,p.phone,p.address2,p.bankname,p.bankcode,p.BankAcct,d.OperType")
    End Sub

    ''' <summary>
    ''' Runs one export pass. It stops the timer, sets the VAT switches, checks the database type,
    ''' refreshes the partners, runs the checked variants, and restarts the timer if the server is
    ''' still started.
    ''' </summary>
    Private Sub ExportData()
        Try
            ' Stopped first so that, in the one-second modes, no further Elapsed event starts
            ' another export on a second thread while this one is still writing.
            Me.myTimer.Stop()
            Me.ServerActiveState = JalreTia.ServerActiveState.Active
            Dim DBtype As Integer = JalreTia.GlobalData.WHPro.dbApp.DatabaseType
            ' VATPrice is read on every export, so a change to that setting takes effect at the
            ' next export without restarting the server.
            Dim cnfg As Boolean = JalreTia.GlobalData.WHPro.config.VATPrice
            ' With VATPrice True the queries treat priceout and pricein as including VAT. The net
            ' sums subtract qtty*vat and the gross sums use the price as is. For example, qtty 3,
            ' price 12 and vat 2 give SumOut 30 and SumOutWithVat 36. With VATPrice False the net
            ' sums use the price as is and the gross sums add qtty*vat, so price 10 and vat 2 give
            ' the same 30 and 36. Both constants only enter the SQL through ABS(1 - x), which
            ' keeps exactly one of the two VAT terms. They must be set before MSTExport or
            ' AlternativeExport builds its query text.
            If cnfg = True Then
                vatconst = 0
                vatconstinv = 1

            Else
                vatconst = 1
                vatconstinv = 0

            End If

            ' The queries use T-SQL, and only DatabaseType 1 is run. Any other type stops the
            ' server and shows NoSupportServerMsg, which stays empty outside the bg, en, ru and ro
            ' UI cultures.
            If Not DBtype = 1 Then
                ' Both the base StopWorking and the override are called. The override acts only
                ' while Started is True, and it also stops the timer.
                MyBase.StopWorking()
                Me.StopWorking()
                Me.myTimer.Stop()
                ' MsgBox blocks the calling thread until it is closed. When the export comes from
                ' a timer tick, that thread is a thread-pool thread.
                MsgBox(NoSupportServerMsg, MsgBoxStyle.Information)
                GC.Collect()
                Exit Sub
            End If

            ' dsP must be filled before either export, because both write the Companies block from
            ' it.
            Me.ExportPartners()

            ' Each checked variant writes its own file: "Стандартен" runs MSTExport and "Вариант
            ' 1" runs AlternativeExport. Both can run in one pass, in list order. The texts must
            ' match the items of ListViewOption1 exactly.
            Dim itemsno() As String = OptionList1.Split(";"c)
            Dim k As Integer
            For k = 0 To itemsno.Length - 1

                If itemsno(k) = "Стандартен" Then
                    ' In a mode that does not repeat, MSTExport ends by calling StopWorking. This
                    ' loop still goes on to AlternativeExport when that item is also checked, so
                    ' both files are written.
                    Me.MSTExport()
                End If
                If itemsno(k) = "Вариант 1" Then
                    Me.AlternativeExport()
                End If
            Next

            ' The modes that repeat keep the server started, and their timer runs again.
            If Started Then Me.myTimer.Start()
            Me.ServerActiveState = JalreTia.ServerActiveState.Idle
        Catch ex As Exception
            ' The full exception object is logged here, while ServerMessage gets Errormsg and the
            ' message text. The timer stays stopped because the restart at the end of the Try is
            ' skipped.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            ServerMessage = Errormsg & vbNewLine & ex.Message
            MyBase.StopWorking()
            Me.StopWorking()
            Me.myTimer.Stop()
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Writes an empty element with the given name, which XmlTextWriter renders as &lt;Name /&gt;.
    ''' </summary>
    Private Sub createNode(ByVal FormatedString As String, ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartElement(FormatedString)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Despite its name this writes an XML attribute on the element that is currently open. Every
    ''' call for an element must therefore come before that element's first child element, because
    ''' XmlTextWriter throws when an attribute follows content. Value is a String, so numbers passed
    ''' in are converted to text with the current culture, and the decimal separator follows the
    ''' machine's regional settings. A DB NULL cannot be converted to String and throws.
    ''' </summary>
    Private Sub AddElement(ByVal Element As String, ByVal Value As String, ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartAttribute(Element)
        writer.WriteValue(Value)
        writer.WriteEndAttribute()
    End Sub

    ''' <summary>
    ''' Does its main work only while Started is False. It prepares WHPro, loads the nomenclatures,
    ''' sets Started and then, depending on StartTypeGetData, exports once or arms the timer. When
    ''' the server is already started, only MyBase.StartWorking and the encoding lookup run.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' A failure here comes before the Started check and is only logged by the outermost
            ' catch.
            defString = Text.Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary(ServerEncoding))
            Try
                If Not Started Then

                    JalreTia.GlobalData.WHProInit(True)
                    ' Init must report OK before the nomenclatures are loaded, and the result of
                    ' each step is checked before the next one runs.
                    Dim WHProInitOK As JalreTia.WhProInitResult = JalreTia.GlobalData.WHPro.Init()
                    ' If Init or the nomenclature load fails, Started stays False and no message
                    ' is set, so the server simply does not start.
                    If WHProInitOK <> JalreTia.WhProInitResult.OK Then Return

                    Dim isLoaded As Boolean = JalreTia.GlobalData.WHPro.LoadNomenclatures(True)
                    If Not isLoaded Then Return
                    If JalreTia.GlobalData.WHPro Is Nothing Then Exit Sub

                    ' Started is set before the export or the timer starts, because StopWorking
                    ' does nothing unless Started is True.
                    Started = True

                    Try
                        Select Case CInt(StartTypeGetData)

                            ' StartTime runs one export right away and then stops the server. No
                            ' timer is used.
                            Case JalreTia.StartTypes.StartTime
                                ExportData()
                                ' If no variant was checked, ExportData did not stop the server,
                                ' and these calls stop it. If a writer already stopped it, the
                                ' override finds Started False and does nothing.
                                Me.myTimer.Stop()
                                MyBase.StopWorking()
                                Me.StopWorking()
                                Me.ServerActiveState = JalreTia.ServerActiveState.Stopped
                                Exit Sub
                            Case JalreTia.StartTypes.StartTimeInterval
                                ' GetDataInterval is in minutes, so 15 gives 900000 ms. Zero or a
                                ' negative value makes the Timer reject the interval, and the
                                ' catch below then stops the server.
                                Me.myTimer.Interval = If(StartTypeGetData = JalreTia.StartTypes.StartTimeInterval, GetDataInterval * 60000, 60000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case JalreTia.StartTypes.OnlyTime
                                ' The time-of-day modes tick every second, and myTimer_Tick
                                ' decides on each tick whether the target time fell inside the
                                ' last window.
                                Me.myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case JalreTia.StartTypes.OnlyDateTime
                                Me.myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        ' The 'Started' log entry is written only after the setup for the chosen
                        ' mode has succeeded.
                        JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
                        GC.Collect()
                    Catch ex As Exception
                        ' A failure while choosing the mode or arming the timer stops the server
                        ' and clears Started here directly, because only the base StopWorking is
                        ' called.
                        JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                        Me.ServerMessage = "Error:" & vbNewLine & ex.Message
                        Me.myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = JalreTia.ServerActiveState.Stopped
                        Started = False
                        Exit Sub
                    End Try

                    ' Reached after one of the timer modes is armed, or when the mode matches no
                    ' case. StartTime has already left the method.
                    Me.ServerActiveState = JalreTia.ServerActiveState.Idle
                End If
            Catch ex As Exception
                ' Failures of WHProInit, Init or the nomenclature load end here before Started is
                ' set. StopWorking then normally finds Started False and skips its stop steps, and
                ' Started is cleared again all the same.
                JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                Me.ServerActiveState = JalreTia.ServerActiveState.Stopped
                Me.StopWorking()
                Started = False
            End Try
        Catch TelbebexException As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, TelbebexException)
        End Try
    End Sub
    ''' <summary>
    ''' Clears Started first, then stops the timer and the base server. An exception in any of these
    ''' steps is logged and not passed on.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            ' StopWorking is called from several places, including the end of an export that
            ' does not repeat. The Started check makes repeated calls do nothing.
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Stopped
            End If
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
        End Try
        ' Runs whether or not the server was started.
        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        ' This name is also the key under which the constructor stores the translated option
        ' labels.
        Return SERVER_TYPE_NAME
    End Function

#End Region

End Class
