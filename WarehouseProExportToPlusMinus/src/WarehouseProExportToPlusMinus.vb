' Exports invoice documents from the WarehousePro database into text files for a PlusMinus import,
' as a JalreTia device server that does one export per start and then stops itself. StartWorking
' rejects any database type other than 1 (MS SQL Server). It then uses the OptionList choice to
' run either Export_OLD, which writes one pipe-separated file from two grouped queries, or
' Export_v6, which loads four tables and passes them to WritePartnersFile and WriteTransferFile.
' WriteTransferFile builds a tagged, tab-separated file by calling CreateDateTag,
' CreateInformationTag, CreateWarehouseTag and CreateAccountTag for each document. StartDate,
' EndDate, ServerObject, GlobalExchangeFolder and the StringOption and GoodsIDField settings are
' the shared state that every query and writer reads.
Imports System.Text
Imports JalreTia
Imports System.IO

''' <summary>
''' Me.ToString returns SERVER_TYPE_NAME, so that constant is the key under which every
''' GlobalTranslateManager label of this class is stored.
''' </summary>
Public Class WarehouseProExportToPlusMinus
    Inherits JalreTia.DeviceServer
#Region "Members"
    ''' <summary>
    ''' Sets the inherited underscore flags to True or False and marks the module as needing both
    ''' license kinds. It limits the module to the SQL interface and the Dat file type, records the
    ''' executing assembly's full name in AssemblyVersion and replaces the OptionList caption.
    ''' </summary>
    Public Sub New()
        ' Тип на изходния файл (Име и съдържание) 
        _FileType = False
        ' Стартиране на сървъра при стартиране на програмата 
        _AutoStart = True
        ' Базова скорост 
        _BaudRate = False
        ' Използван СОМ порт 
        _Clients = True
        ' Брой информационни битове 
        _DataBits = False
        'Допълнителни опции за работата на  сървъра 
        _Enabled = True
        _Interface = True
        ' Контрол на четността 
        _Parity = False
        ' Права на потребителите за работа с модула 
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = True
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True


        _Object = False
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False

        _ServerObject = True
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False

        _StartDate = True
        _EndDate = True
        _GoodsGroup = False
        _GoodsGroupList = False
        _DocumentTypesList = False

        ' GlobalExchangeFolder is the folder into which every export file is written.
        _GlobalExchangeFolder = True

        ' OptionList holds the export-type choice, which Initialize and StartWorking read back
        ' after stripping semicolons.
        _OptionList = True


        ' GoodsIDField and GoodsIDField1 are spliced into the dtO query of Export_v6 as column
        ' names of the Goods table, so their values must name real columns there.
        _GoodsIDField = True
        _GoodsIDField1 = True

        LicenseRequired = True
        ExtendedLicenseRequired = True
        ' Only the SQL interface is offered, which matches the database-type check in
        ' StartWorking.
        Me.SupportedInterfaces = New List(Of Interfaces)({Interfaces.SQL})
        Me.SetCulture()
        ' Задаване на текущата версия на сървърния тип за нуждите на лицензионния ключ 

        JalreTia.GlobalData.WHProInit(True)
        Me.AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString


        FileTypes = New List(Of JalreTia.FileTypes)({JalreTia.FileTypes.Dat})

        ' Each language table drops the OptionList key and adds it again, so the caption set here
        ' replaces any earlier one; bg, en, ru and ro all receive the same Bulgarian text.
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Тип експорт")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Тип експорт")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Тип експорт")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
        JalreTia.GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Тип експорт")

    End Sub
    ''' <summary>
    ''' Publishes a two-item checkbox list of export types through GlobalData.ListViewOption. From
    ''' the current OptionList it then switches on or off the six account settings that only the
    ''' version 6 export reads.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim lv As New System.Windows.Forms.ListView
        lv.Items.Add("Предишни версии")
        lv.Items.Add("Версия 6")
        lv.CheckBoxes = True
        lv.MultiSelect = False
        lv.Scrollable = True
        lv.Height = 200
        lv.View = System.Windows.Forms.View.List
        GlobalData.ListViewOption = lv

        ' Semicolons are stripped before the comparison, so a stored value such as 'Версия 6;'
        ' matches 'Версия 6'. A value holding both labels becomes 'Предишни версииВерсия 6' and
        ' matches neither here nor in StartWorking.
        Dim str As String = OptionList.Replace(";", "")

        ' The item texts here must stay identical to the Case labels in StartWorking, or the
        ' chosen export is rejected as invalid.
        If str = "Версия 6" Then
            _StringOption0 = True
            _StringOption1 = True
            _StringOption2 = True
            _StringOption3 = True
            _GoodsIDField = True
            _GoodsIDField1 = True
        Else
            _StringOption0 = False
            _StringOption1 = False
            _StringOption2 = False
            _StringOption3 = False
            _GoodsIDField = False
            _GoodsIDField1 = False
        End If

        ' Captions are replaced on every Initialize, whichever branch ran above.
        RenameFields()
    End Sub
#End Region
#Region "Private Members"

    ''' <summary>
    ''' ToString returns this constant, so it is the key for this class's translation entries;
    ''' changing it moves every label added in the constructor and in RenameFields.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To PlusMinus"
    ''' <summary>
    ''' This field is Shared by all instances, and StartWorking sets it again from ServerEncoding on
    ''' each start.
    ''' </summary>
    Private Shared defString As System.Text.Encoding

    ' Таблица  с документи
    Public ds As New DataSet
    ''' <summary>
    ''' ds and ds1 hold the two result sets of Export_OLD; the rows of ds1 are written after those
    ''' of ds into the same file.
    ''' </summary>
    Public ds1 As New DataSet

    ''' <summary>
    ''' Gives StringOption0 to StringOption3 and the two GoodsIDField settings Bulgarian captions in
    ''' all four language tables. Each key is removed before it is added, so the caption written
    ''' last wins.
    ''' </summary>
    Private Sub RenameFields()
        ' StringOption0 is read as ConsumerDebitField: Export_v6 puts it in КРЕДИТ for type 1
        ' lines, and CreateAccountTag puts it in the type 1 VAT row.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption0", "Сметка доставчици")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption0", "Сметка доставчици")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption0", "Сметка доставчици")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption0", "Сметка доставчици")

        ' StringOption1 is read as ConsumerCreditField: it fills ДЕБИТ for types 2, 16, 26 and 27
        ' and the second field of their VAT row.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption1", "Сметка клиенти")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption1", "Сметка клиенти")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption1", "Сметка клиенти")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption1", "Сметка клиенти")

        ' StringOption2 is read as TransportDebitField and appears only in the type 1 VAT row of
        ' CreateAccountTag.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption2", "ДДС сметка доставки")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption2", "ДДС сметка доставки")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption2", "ДДС сметка доставки")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption2", "ДДС сметка доставки")

        ' StringOption3 is read as SaleCreditField and appears only in the VAT row for types 2,
        ' 16, 26 and 27.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption3", "ДДС сметка продажби")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption3", "ДДС сметка продажби")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption3", "ДДС сметка продажби")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption3", "ДДС сметка продажби")

        ' GoodsIDField names the Goods column used as ДЕБИТ for type 1 lines in the dtO query.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("GoodsIDField", "Сметка стоки (доставки) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("GoodsIDField", "Сметка стоки (доставки) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("GoodsIDField", "Сметка стоки (доставки) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("GoodsIDField", "Сметка стоки (доставки) в поле")

        ' GoodsIDField1 names the Goods column used as КРЕДИТ for lines of types 2, 16, 26 and 27.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("GoodsIDField1")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("GoodsIDField1", "Сметка стоки (продажби) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("GoodsIDField1")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("GoodsIDField1", "Сметка стоки (продажби) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("GoodsIDField1")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("GoodsIDField1", "Сметка стоки (продажби) в поле")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("GoodsIDField1")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("GoodsIDField1", "Сметка стоки (продажби) в поле")
    End Sub

    ''' <summary>
    ''' Runs two grouped queries over the date range: one over types 2, 16, 26, 27, 36 and 37 with
    ''' out-prices, and one over type 1 with in-prices. Both are written into one code page 1251
    ''' file, and then the server stops.
    ''' </summary>
    Private Sub Export_OLD()
        ' Discount and DiscountIn are 0 and 1 when VATPrice is off and swap to 1 and 0 when it is
        ' on; the queries use them through ABS(1 - x), so one SQL text serves both price modes.
        Dim Discount As Double = 0
        Dim DiscountIn As Double = 1

        Dim dbtype As Integer = GlobalData.WHPro.dbApp.DatabaseType

        Dim isVat As Boolean = GlobalData.WHPro.config.VATPrice

        If isVat Then
            Discount = 1
            DiscountIn = 0
        End If

        Dim FileName As String

        Dim SQL As String = ""

        ' A blank or single-space ServerObject means no object filter. Otherwise the name is
        ' matched with LIKE after its quotes are doubled, so % and _ in it still act as wildcards.
        If Me.ServerObject = "" Or Me.ServerObject = " " Then
            SQL = ""
        Else : SQL = " and ob.name like '" & Me.ServerObject.Replace("'", "''") & "'"
        End If

        ' Only database type 1 is queried; StartWorking has already rejected any other type before
        ' this runs.
        If dbtype = 1 Then
            ' Col11 is the net unit price, PriceOut - ABS(1 - DiscountIn) * VatOut. With VATPrice
            ' on, DiscountIn is 0, so price 12 with VatOut 2 gives 12 - 1*2 = 10; with it off,
            ' PriceOut is taken as is. Col24 instead adds ABS(1 - Discount) * VatOut, which gives
            ' the gross amount in both modes. Col2 is the invoice date in SQL Server style 103
            ' with the slashes removed (ddmmyyyy), and Col18 maps payment types 1, 2 and 3 to N, B
            ' and D and any other to NULL.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("select '1' as [Col1],replace(convert(nvarchar(10),d.invoicedate,103),'/','') as [Col2],d.InvoiceNumber as [Col3],p.company2 as [Col4]," & _
            "p.Bulstat as [Col5],p.TaxNo as [Col6],ob.name as [Col7],gg.name as [Col8],'' as [Col9],g.name as [Col10],(o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut) as [Col11],Sum(O.qtty*(o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut)) as [Col12],Sum((o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut))*c.ExchangeRate as [Col13]," & _
            "Sum(O.qtty*(o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut))*c.ExchangeRate as [Col14],'лв.' as [Col15],o.Qtty as [Col16],g.Measure1 as [Col17]," & _
            "(case d.PaymentType when 1 then 'N' when 2 then 'B' when 3 then 'D' end) as [Col18],Sum(O.qtty*(o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut)) as [Col19],0 as [Col20],0 as [Col21],SUM(o.vatout) as [Col22],SUM(o.vatout) as [Col23]," & _
            "Sum(O.qtty*(o.PriceOut + (ABS(1 - " & Discount & " )) *o.VatOut)) as [Col24],(o.PriceOut - (ABS(1 - " & DiscountIn & " )) *o.VatOut) as [Col25] from Documents d left join Operations o on (d.acct=o.acct and d.OperType=o.opertype) left join partners p on o.PartnerID=p.id" & _
            " left join Goods g on o.GoodID=g.id left join Objects ob on o.ObjectID=ob.id left join GoodsGroups gg on g.GroupID=gg.id " & _
            " left join Currencies c on o.CurrencyID=c.id where d.OperType in (2,16,26,27,36,37) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
            SQL & " group by d.Acct,o.Acct,d.Invoicenumber,d.InvoiceDate,p.Company2,p.Bulstat,p.TaxNo,ob.name,gg.Name,g.Name,o.PriceOut,o.VATOut,o.pricein,o.Qtty,c.ExchangeRate,g.Measure1,d.PaymentType ")
        End If
        If dbtype = 1 Then
            ' Has the same column layout as the query above, but Col1 is '21' and the prices come
            ' from PriceIn and VatIn for type 1 documents, so the two kinds of row can be told
            ' apart in the shared file.
            ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select '21' as [Col1],replace(convert(nvarchar(10),d.invoicedate,103),'/','') as [Col2],d.InvoiceNumber as [Col3],p.company2 as [Col4]," & _
            "p.Bulstat as [Col5],p.TaxNo as [Col6],ob.name as [Col7],gg.name as [Col8],'' as [Col9],g.name as [Col10],(o.Pricein - (ABS(1 - " & DiscountIn & " )) *o.VatIn) as [Col11],Sum(O.qtty*(o.PriceIN - (ABS(1 - " & DiscountIn & " )) *o.VatIN)) as [Col12],Sum((o.PriceIN - (ABS(1 - " & DiscountIn & " )) *o.VatIN))*c.ExchangeRate as [Col13]," & _
            "Sum(O.qtty*(o.PriceIN - (ABS(1 - " & DiscountIn & " )) *o.VatIN))*c.ExchangeRate as [Col14],'лв.' as [Col15],o.Qtty as [Col16],g.Measure1 as [Col17]," & _
            "(case d.PaymentType when 1 then 'N' when 2 then 'B' when 3 then 'D' end) as [Col18],Sum(O.qtty*(o.PriceIN - (ABS(1 - " & DiscountIn & " )) *o.VatIN)) as [Col19],0 as [Col20],0 as [Col21],SUM(o.vatIN) as [Col22],SUM(o.vatIN) as [Col23]," & _
            "Sum(O.qtty*(o.PriceIN + (ABS(1 - " & Discount & " )) *o.VatIN)) as [Col24],(o.PriceIN - (ABS(1 - " & DiscountIn & " )) *o.VatIN) as [Col25] from Documents d left join Operations o on (d.acct=o.acct and d.OperType=o.opertype) left join partners p on o.PartnerID=p.id" & _
            " left join Goods g on o.GoodID=g.id left join Objects ob on o.ObjectID=ob.id left join GoodsGroups gg on g.GroupID=gg.id " & _
            " left join Currencies c on o.CurrencyID=c.id where d.OperType in (1) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
            SQL & " group by d.Acct,o.Acct,d.Invoicenumber,d.InvoiceDate,p.Company2,p.Bulstat,p.TaxNo,ob.name,gg.Name,g.Name,o.VATIN,o.pricein,o.Qtty,c.ExchangeRate,g.Measure1,d.PaymentType ")
        End If
        ' The name carries today's date as dd.MM.yyyy, and an export
        ' on the same day overwrites the earlier file.
        FileName = GlobalExchangeFolder.ToString & "\" & "PMExport" & Today.ToString("dd.MM.yyyy") & ".txt"

        ' Only ds decides whether the file is written: with rows, both sets are written; with
        ' none, no file is written and only a message is left.
        If ds.Tables(0).Rows.Count > 0 Then
            ' Overwrites any existing file and encodes it in code page 1251. Every field,
            ' including the last one of a row, is followed by '|'.
            Dim fs As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1251))
            For Each dr As DataRow In ds.Tables(0).Rows
                For Each dc As DataColumn In ds.Tables(0).Columns
                    fs.Write(dr.Item(dc).ToString & "|")
                Next
                fs.Write(vbNewLine)
            Next
            For Each dr As DataRow In ds1.Tables(0).Rows
                For Each dc As DataColumn In ds1.Tables(0).Columns
                    fs.Write(dr.Item(dc).ToString & "|")
                Next
                fs.Write(vbNewLine)
            Next
            fs.Close()
            MsgBox("Успешен експорт в файл: " & FileName, MsgBoxStyle.Information, "Информация")
        Else
            Me.ServerMessage = "Няма данни за експорт"
        End If

        ' Started is still True here, so StopWorking goes on to log Stopped and set the state to
        ' Stopped, replacing StoppedSuccess.
        Me.ServerActiveState = ServerActiveState.StoppedSuccess
        Me.StopWorking()
    End Sub
    ''' <summary>
    ''' Loads four tables for the same date range and object filter: partners, one row per document
    ''' (dtI), one row per document line (dtS) and one accounting row per line (dtO). It then writes
    ''' the partner file and the transfer file and stops the server.
    ''' </summary>
    Private Sub Export_v6()
        Dim Discount As Double = 0
        Dim DiscountIn As Double = 1

        Dim dbtype As Integer = GlobalData.WHPro.dbApp.DatabaseType

        Dim isVat As Boolean = GlobalData.WHPro.config.VATPrice


        Dim dtPartners As New DataTable
        Dim dtI As New DataTable
        Dim dtS As New DataTable
        Dim dtO As New DataTable

        ' These prefixes go in front of partner and goods names in the queries; strPrefix is also
        ' passed on, so CreateWarehouseTag prefixes goods names the same way.
        Dim strConsumer As String = "КЛИЕНТИ:"
        Dim strSupplier As String = "ДОСТАВЧИЦИ:"
        Dim strPrefix As String = "СТОКИ:"

        ' The two goods settings become column names of Goods in the dtO query, while the four
        ' string settings become quoted literals.
        Dim GoodDebitField As String = Me.GoodsIDField.ToString
        Dim GoodCreditField As String = Me.GoodsIDField1.ToString
        Dim ConsumerDebitField As String = Me.StringOption0
        Dim ConsumerCreditField As String = Me.StringOption1
        Dim TransportDebitField As String = Me.StringOption2
        Dim SaleCreditField As String = Me.StringOption3

        ' dtS and dtO subtract VAT times Discount to get net prices, and dtI adds VAT times
        ' DiscountIn to get a gross total, so both hold whichever way VATPrice is set.
        If isVat Then
            Discount = 1
            DiscountIn = 0
        End If

        Dim SQL As String = ""

        If Me.ServerObject = "" Or Me.ServerObject = " " Then
            SQL = ""
        Else : SQL = " and ob.name like '" & Me.ServerObject.Replace("'", "''") & "'"
        End If

        ' Reads the company name of the default registration; it becomes the first line of the
        ' transfer file.
        Dim CompanyName As String = CStr(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Company FROM Registration WHERE isdefault=-1"))

        ' Returns one row per distinct partner and operation type. Spaces are stripped from
        ' Bulstat and TaxNo, City2 fills both ГРАД and КЛОН, and PREFIX marks types 2, 16, 26 and
        ' 27 as КЛИЕНТИ: and type 1 as ДОСТАВЧИЦИ:. Column order matters, because
        ' WritePartnersFile treats column 0 as the partner name.
        dtPartners = GlobalData.WHPro.dbApp.ExecuteDataset("select p.company2 [Company],replace(p.Bulstat,' ','') as [Булстат],replace(p.TaxNo,' ','') as [ИНДДС],p.BankCode as [BIC]," & _
                                   "p.BankAcct as [IBAN],p.Address2 as [Адрес],p.BankName as [Банка],p.City2 as [ГРАД],p.City2 as [КЛОН],p.Mol2 as [МОЛ], " & _
                                   " (CASE d.opertype WHEN 2 THEN '" & strConsumer & "' when 16 then '" & strConsumer & "' when 26 then '" & strConsumer & "' when 27 then '" & strConsumer & "'" & _
                                   " WHEN 1 THEN '" & strSupplier & "' WHEN 37 THEN '" & strSupplier & "' WHEN 38 THEN '" & strSupplier & "' END) as [PREFIX]  " & _
                                   " FROM Documents d " & _
                                   " LEFT JOIN Operations o ON (d.acct = o.acct AND d.OperType = o.opertype) " & _
                                   " LEFT JOIN Partners p ON o.PartnerID = p.id " & _
                                   " LEFT JOIN Objects ob ON o.ObjectID=ob.id " & _
                                   " WHERE d.OperType IN (2,16,26,27,1) AND d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                   Me.EndDate.ToString("yyyy-MM-dd") & "' " & SQL & " " & _
                                   " GROUP BY d.Opertype,p.company2,p.Bulstat,p.TaxNo,p.BankCode,p.BankAcct,p.Address2,p.BankName,p.City2,p.City2,p.Mol2").Tables(0)

        ' Returns one row per document, ordered by date and then number, which lets
        ' WriteTransferFile write each date tag once. ДДС is the rounded sum of quantity times
        ' VAT. СУМА is the rounded gross total: 3 units at price 10 with VAT 2 and VATPrice off
        ' give 3 * (10 + 2*1) = 36. ПЛАТЕНО is fixed at 0, and InvoiceNumber and OperType are
        ' helper columns used for matching and left out of the file.
        dtI = GlobalData.WHPro.dbApp.ExecuteDataset(" SELECT 20 as [VATPER],'Import' as [АВТОР], " & _
                                  " (CASE d.opertype WHEN 2 THEN '01' when 16 then '01' when 26 then '02' when 27 then '03' WHEN 1 THEN '01' WHEN 37 THEN '02' WHEN 38 THEN '03' END) as [ВИДДОК], " & _
                                  " (CASE d.PaymentType when 1 then 1 when 2 then 2 else 2 end) as [ВИДПЛА], " & _
                                  " CONVERT(VARCHAR(8), d.Invoicedate, 108) as [ВРЕМЕ], " & _
                                  " CONVERT(VARCHAR(8), d.Invoicedate, 112) AS [ДАТА], " & _
                                  " (CASE d.opertype WHEN 2 THEN ROUND(SUM(o.Qtty * o.VatOut),2) when 16 then ROUND(SUM(o.Qtty * o.VatOut),2) when 26 then ROUND(SUM(o.Qtty * o.VatOut),2) when 27 then ROUND(SUM(o.Qtty * o.VatOut),2) WHEN 1 THEN ROUND(SUM(o.Qtty * o.VatIn),2) END) as [ДДС], " & _
                                  " Cast(d.invoicenumber as bigint) as [ДОКУМ.No], " & _
                                  " (CASE d.opertype WHEN 2 THEN '-ФЕ' when 16 then '-ФЕ' when 26 then '-ФЕ' when 27 then '-ФЕ' WHEN 1 THEN '+ФЕ' WHEN 37 THEN '+ФЕ' WHEN 38 THEN '+ФЕ' END) as [ДОКУМЕНТ], " & _
                                  " (CASE d.opertype WHEN 2 THEN '" & strConsumer & "'+p.Company2 when 16 then '" & strConsumer & "'+p.Company2 when 26 then '" & strConsumer & "'+p.Company2 when 27 then '" & strConsumer & "'+p.Company2" & _
                                  " WHEN 1 THEN '" & strSupplier & "'+p.Company2 WHEN 37 THEN '" & strSupplier & "'+p.Company2 WHEN 38 THEN '" & strSupplier & "'+p.Company2 END) as [ПАРТНЬОР], " & _
                                  "  /* ISNULL((SELECT SUM(Qtty) FROM Payments p where d.OperType = p.OperType and d.Acct=p.Acct and p.Mode = 1),0) */ 0 as [ПЛАТЕНО], " & _
                                  " d.recipient as [ПРИЕЛ], " & _
                                  " (CASE d.opertype WHEN 2 THEN ROUND(SUM(o.qtty*(o.priceout+o.vatOut*" & DiscountIn & ")),2) when 16 then ROUND(SUM(o.qtty*(o.priceout+o.vatOut*" & DiscountIn & ")),2) when 26 then ROUND(SUM(o.qtty*(o.priceout+o.vatOut*" & DiscountIn & ")),2) when 27 then ROUND(SUM(o.qtty*(o.priceout+o.vatOut*" & DiscountIn & ")),2)" & _
                                  " WHEN 1 THEN ROUND(SUM(o.qtty*(o.pricein+o.vatIn*" & DiscountIn & ")),2)  END) AS [СУМА], " & _
                                  " 1 as [ТИП], " & _
                                  " (CASE d.opertype WHEN 2 THEN 'FALSE' when 16 then 'FALSE' when 26 then 'FALSE' when 27 then 'FALSE' WHEN 1 THEN 'TRUE' WHEN 37 THEN 'TRUE' WHEN 38 THEN 'TRUE' END) as [ПОКУП], " & _
                                  " (CASE d.opertype WHEN 2 THEN 'TRUE' when 16 then 'TRUE' when 26 then 'TRUE' when 27 then 'TRUE' WHEN 1 THEN 'FALSE' WHEN 37 THEN 'FALSE' WHEN 38 THEN 'FALSE' END) as [ПРОД], " & _
                                  " Cast(d.invoicenumber as bigint) as InvoiceNumber, " & _
                                  " d.OperType   " & _
                                  " FROM " & _
                                  " Operations o " & _
                                  " LEFT JOIN Documents d ON o.OperType = d.OperType AND o.Acct = d.Acct " & _
                                  " LEFT JOIN Partners p ON o.PartnerID = p.ID  " & _
                                  " LEFT JOIN Objects ob ON o.ObjectID = ob.ID    " & _
                                  " WHERE d.OperType in (2,16,26,27,1) AND d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                  Me.EndDate.ToString("yyyy-MM-dd") & "' " & SQL & " " & _
                                  "  GROUP BY d.InvoiceDate,d.paymenttype,d.opertype,d.InvoiceNumber,p.Company2,d.acct,d.recipient " & _
                                  "   ORDER BY d.invoicedate,d.InvoiceNumber ").Tables(0)

        ' Returns one row per document line; ID numbers the lines from 1 within each invoice
        ' number. ЦЕНА is the net unit price rounded to 2 places: with VATPrice on, PriceOut 12
        ' and VatOut 2 give 12 - 2*1 = 10. СКЛОПЕР is 2 for types 2, 16, 26 and 27 and 1 for type
        ' 1.
        dtS = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ob.Name as [СКЛАД], " & _
                                                    "                    (CASE d.opertype WHEN 2 THEN 2 when 16 then 2 when 26 then 2 when 27 then 2 WHEN 1 THEN 1 END) as [СКЛОПЕР], " & _
                                                    "		  g.Name as [СТОКИ], " & _
                                                    "		  ROW_NUMBER() Over( Partition by d.Invoicenumber order by d.invoicenumber) as ID, " & _
                                                    "		  o.Qtty as [КОЛИЧЕСТВО], " & _
                                                    "		  Round((CASE d.opertype WHEN 2 THEN o.PriceOut-o.vatOut*" & Discount & " when 16 then o.PriceOut-o.vatOut*" & Discount & " when 26 then o.PriceOut-o.vatOut*" & Discount & " when 27 then o.PriceOut-o.vatOut*" & Discount & " WHEN 1 THEN o.PriceIn-o.vatIn*" & Discount & " END),2) as [ЦЕНА], " & _
                                                    "		  Cast(d.invoicenumber as bigint) as InvoiceNumber, " & _
                                                    "		  d.Opertype as OperType," & _
                                                    "          p.Company2 as [ПАРТНЬОР]" & _
                                                    "           FROM " & _
                                                    "           Operations o" & _
                                                    "            LEFT JOIN Documents d ON o.OperType = d.OperType AND o.Acct = d.Acct" & _
                                                    "            LEFT JOIN Partners p ON o.PartnerID = p.ID  " & _
                                                    "		   LEFT JOIN Goods g on o.GoodID = g.id  " & _
                                                    "            LEFT JOIN Objects ob ON o.ObjectID = ob.ID " & _
                                                    "           WHERE d.OperType in (2,16,26,27,1) AND d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                    Me.EndDate.ToString("yyyy-MM-dd") & "' " & SQL & " " & _
                                                    "           ORDER BY d.InvoiceNumber").Tables(0)

        ' Returns one accounting row per document line. For types 2, 16, 26 and 27 the debit side
        ' is КЛИЕНТИ: plus the partner with account StringOption1, and the credit side is СТОКИ:
        ' plus the goods name with the Goods column named by GoodsIDField1. Type 1 reverses this,
        ' with the GoodsIDField column as debit and ДОСТАВЧИЦИ: plus the partner with
        ' StringOption0 as credit. СУМА is quantity times the net unit price, rounded to 2 places.
        dtO = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " & _
                                                    "  (CASE d.opertype WHEN 2 THEN '" & strConsumer & "'+p.Company2 when 16 then '" & strConsumer & "'+p.Company2 when 26 then '" & strConsumer & "'+p.Company2 when 27 then '" & strConsumer & "'+p.Company2 WHEN 1 THEN '" & strPrefix & "'+g.Name END) as [АНАЛДЕБ], " & _
                                                    " (CASE d.opertype WHEN 2 THEN '" & strPrefix & "'+g.Name when 16 then '" & strPrefix & "'+g.Name when 26 then '" & strPrefix & "'+g.Name when 27 then '" & strPrefix & "'+g.Name WHEN 1 THEN '" & strSupplier & "'+p.Company2 END) as [АНАЛКРЕ], " & _
                                                    " (CASE d.opertype WHEN 2 THEN '" & ConsumerCreditField & "' when 16 then '" & ConsumerCreditField & "' when 26 then '" & ConsumerCreditField & "' when 27 then '" & ConsumerCreditField & "' WHEN 1 THEN g." & GoodDebitField & "  END) as [ДЕБИТ], " & _
                                                    " (CASE d.opertype WHEN 2 THEN g." & GoodCreditField & " when 16 then g." & GoodCreditField & " when 26 then g." & GoodCreditField & " when 27 then g." & GoodCreditField & " WHEN 1 THEN  '" & ConsumerDebitField.Replace("'", "''") & "' END) as [КРЕДИТ], " & _
                                                    " 		 Cast(d.invoicenumber as bigint) as [ДОКУМ.No], " & _
                                                    "		 (CASE d.opertype WHEN 2 THEN '-ФЕ' when 16 then '-ФЕ' when 26 then '-ФЕ' when 27 then '-ФЕ' WHEN 1 THEN '+ФЕ' END) as [ДОКУМЕНТ], " & _
                                                    "		 o.Qtty as [КОЛИЧЕСТВО], " & _
                                                    "        Round(o.Qtty*(CASE d.opertype WHEN 2 THEN o.PriceOut-o.vatOut*" & Discount & " when 16 then o.PriceOut-o.vatOut*" & Discount & " when 26 then o.PriceOut-o.vatOut*" & Discount & " when 27 then o.PriceOut-o.vatOut*" & Discount & " WHEN 1 THEN o.PriceIn-o.vatIn*" & Discount & " END),2) as [СУМА], " & _
                                                    "		 Cast(d.invoicenumber as bigint) as InvoiceNumber, " & _
                                                    "		 d.Opertype as OperType" & _
                                                    "         FROM " & _
                                                    "         Operations o " & _
                                                    "        LEFT JOIN Documents d ON o.OperType = d.OperType AND o.Acct = d.Acct " & _
                                                    "         LEFT JOIN Partners p ON o.PartnerID = p.ID " & _
                                                    "         LEFT JOIN Goods g on o.GoodID = g.id   " & _
                                                    "         LEFT JOIN Objects ob ON o.ObjectID = ob.ID " & _
                                                    "         WHERE d.OperType in (2,16,26,27,1) AND d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & _
                                                    Me.EndDate.ToString("yyyy-MM-dd") & "' " & SQL & " " & _
                                                    "         ORDER BY d.InvoiceNumber").Tables(0)

        ' Output is attempted when either documents or partners were found; when both are empty,
        ' only the no-data message is set.
        If dtI.Rows.Count > 0 Or dtPartners.Rows.Count > 0 Then
            ' Both files are written; a failure leaves its message in ServerMessage instead of the
            ' success message.
            If WritePartnersFile(dtPartners) And WriteTransferFile(CompanyName, dtI, dtS, dtO, strPrefix) Then
                MsgBox("Успешен експорт", MsgBoxStyle.Information, "Информация")
            End If
        Else
            Me.ServerMessage = "Няма данни за експорт"
        End If

        ' As in Export_OLD, the StopWorking call below leaves the final state at Stopped.
        Me.ServerActiveState = ServerActiveState.StoppedSuccess
        Me.StopWorking()
    End Sub

    ''' <summary>
    ''' Writes PartnerParams.txt in GlobalExchangeFolder with one upper-cased line per non-empty
    ''' partner attribute, in the form PREFIX\PARTNER\ПАРАМЕТРИ\COLUMN\VALUE. Any exception sets
    ''' ServerMessage and returns False.
    ''' </summary>
    Private Function WritePartnersFile(ByVal dtPartners As DataTable) As Boolean
        Try
            Dim PartnerFileName As String  ' Име на изходния файл 

            ' Създаване на нова инстанция за работа с низове

            Dim s As New StringBuilder()

            PartnerFileName = GlobalExchangeFolder + "\" + "PartnerParams.txt"

            Dim I As Integer
            Dim COL As Integer
            Dim Part As String

            ' Worked example: a row with PREFIX 'КЛИЕНТИ:', Company ' abc ' and IBAN 'bg00x'
            ' yields the line КЛИЕНТИ\ABC\ПАРАМЕТРИ\IBAN\BG00X, because the colon is removed and
            ' every part is upper-cased.
            For I = 0 To dtPartners.Rows.Count - 1

                ' Trimming both ends keeps the name segment identical across all of a partner's
                ' lines.
                Part = dtPartners.Rows(I).Item("Company").ToString().TrimEnd().TrimStart()

                ' Starts at column 1 because column 0 is Company, which is already the path
                ' segment. Values that are empty or a single space are skipped, and so is the
                ' PREFIX column; a NULL becomes an empty string through ToString and is skipped as
                ' well.
                For COL = 1 To dtPartners.Columns.Count - 1
                    If (dtPartners.Rows.Item(I).Item(COL).ToString <> "" And dtPartners.Rows.Item(I).Item(COL).ToString <> " " And dtPartners.Columns(COL).ColumnName.ToUpper <> "PREFIX") Then _
                        s.AppendLine(dtPartners.Rows.Item(I).Item("PREFIX").ToString.ToUpper.Replace(":", "") & "\" & Part.ToUpper & "\" & "ПАРАМЕТРИ\" & dtPartners.Columns(COL).ColumnName.ToUpper & "\" & dtPartners.Rows.Item(I).Item(COL).ToString.ToUpper)
                Next COL

            Next I


            ' Записване на данните във файла: 

            Dim sw As New StreamWriter(PartnerFileName, False, System.Text.Encoding.GetEncoding(1251))
            ' The file is overwritten on each run and encoded in code page 1251.
            sw.Write(s.ToString)
            sw.Close()

            Return True

        Catch ex As Exception
            ' Този типа модули по правило не съдържат съобщения
            Me.ServerMessage = "Настъпила е грешка по време на записа на файла с партньори." + Microsoft.VisualBasic.vbCrLf + _
            "Описание на грешката:" + Microsoft.VisualBasic.vbCrLf + ex.Message

            Return False

        End Try
    End Function
    ''' <summary>
    ''' Builds the whole transfer file in memory and writes it only after every document has been
    ''' built, so an exception during the build writes nothing and reports through ServerMessage.
    ''' </summary>
    Private Function WriteTransferFile(ByVal CompanyName As String, ByVal dtIElements As DataTable, ByVal dtSElements As DataTable, ByVal dtOElements As DataTable, ByVal PrefixItems As String) As Boolean

        ' The file is named after EndDate, so it has the same PMExport<dd.MM.yyyy>.txt form as the
        ' Export_OLD file and the same name when EndDate is today.
        Dim TransferFileName As String = GlobalExchangeFolder + "\" + "PMExport" + Me.EndDate.ToString("dd.MM.yyyy") + ".txt"

        Dim s As New StringBuilder()
        ' A tab separates the fields in every tag writer, and each field, including the last, is
        ' followed by one.
        Dim delimiter As String = vbTab

        Try
            s.AppendLine(CompanyName.ToUpper)
            ' Rows(0) throws when dtIElements is empty, and the Catch turns that into a failure
            ' message.
            s.Append(CreateDateTag(dtIElements.Rows(0).Item("ДАТА").ToString))
            ' Създаване на информационния файл:
            For I As Integer = 0 To dtIElements.Rows.Count - 1
                ' A new date block starts only when ДАТА changes from the previous row; because
                ' dtI is ordered by date, each day gets one block holding all of its documents.
                If I <> 0 Then
                    If dtIElements.Rows(I - 1).Item("ДАТА").ToString <> dtIElements.Rows(I).Item("ДАТА").ToString Then
                        s.Append(CreateDateTag(dtIElements.Rows(I).Item("ДАТА").ToString))
                    End If
                End If

                ' Each block opens with '<' plus character codes and closes with '\', the same
                ' codes and '>'; every tag writer below uses this pattern.
                s.AppendLine("<" & ChrW(1044) & ChrW(1054) & ChrW(1050))
                s.Append(CreateInformationTag(dtIElements, I, delimiter))
                ' InvoiceNumber and OperType together select this document's rows from dtS, and
                ' from dtO below.
                s.Append(CreateWarehouseTag(dtSElements, CStr(dtIElements.Rows(I).Item("InvoiceNumber")), CInt(dtIElements.Rows(I).Item("OperType")), PrefixItems, delimiter))
                s.AppendLine("\" & ChrW(1044) & ChrW(1054) & ChrW(1050) & ">")
                ' The account block comes after the document's closing marker and carries this
                ' document's ДДС total as its VAT amount.
                s.Append(CreateAccountTag(dtOElements, CStr(dtIElements.Rows(I).Item("InvoiceNumber")), CInt(dtIElements.Rows(I).Item("OperType")), CDbl(dtIElements.Rows(I).Item("ДДС")), delimiter))

            Next

            ' Записване на данните във файла: 

            Dim sw As New StreamWriter(TransferFileName, False, System.Text.Encoding.GetEncoding(1251))
            sw.Write(s.ToString)
            sw.Close()
            Return True

        Catch ex As Exception
            ' Този типа модули по правило не съдържат съобщения
            Me.ServerMessage = "Настъпила е грешка по време на записа на файла за експорт. " + _
            "Описание на грешката:" + Microsoft.VisualBasic.vbCrLf + ex.Message

            Return False

        End Try
    End Function
    ''' <summary>
    ''' Returns three lines: the opening marker, the date text (ДАТА, in yyyymmdd form) and the
    ''' closing marker.
    ''' </summary>
    Private Function CreateDateTag(ByVal data As String) As String
        Dim r As New StringBuilder
        r.AppendLine("<" & ChrW(1044))
        r.AppendLine(data)
        r.AppendLine("\" & ChrW(1044) & ">")
        Return r.ToString
    End Function
    ''' <summary>
    ''' Writes a header line of column names and a line with the values of the given row, skipping
    ''' the InvoiceNumber and OperType helper columns.
    ''' </summary>
    Private Function CreateInformationTag(ByVal dt As DataTable, ByVal row As Integer, ByVal delimiter As String) As String
        Dim r As New StringBuilder
        r.AppendLine("<" & ChrW(1048))
        For I As Integer = 0 To dt.Columns.Count - 1
            If dt.Columns(I).ColumnName <> "InvoiceNumber" And dt.Columns(I).ColumnName <> "OperType" Then
                r.Append(dt.Columns(I).ColumnName & delimiter)
            End If
        Next
        r.Append(vbNewLine)
        For I As Integer = 0 To dt.Columns.Count - 1
            If dt.Columns(I).ColumnName <> "InvoiceNumber" And dt.Columns(I).ColumnName <> "OperType" Then
                ' A null, such as an empty recipient, is written as an empty field. Numbers are
                ' written with the current culture's decimal separator.
                r.Append(dt.Rows(row).Item(I) & delimiter)
            End If
        Next
        r.Append(vbNewLine)
        r.AppendLine("\" & ChrW(1048) & ">")
        Return r.ToString
    End Function
    ''' <summary>
    ''' Writes a header line, then one line per dtS row that belongs to the given document. It
    ''' leaves out the two helper columns and one more column whose name is built from character
    ''' codes.
    ''' </summary>
    Private Function CreateWarehouseTag(ByVal dt As DataTable, ByVal InvoiceNumber As String, ByVal Opertype As Integer, ByVal PrefixItems As String, ByVal delimiter As String) As String
        Dim R As New StringBuilder
        R.AppendLine("<" & ChrW(1057))
        For I As Integer = 0 To dt.Columns.Count - 1
            If dt.Columns(I).ColumnName <> "InvoiceNumber" And dt.Columns(I).ColumnName <> "OperType" And dt.Columns(I).ColumnName <> ChrW(1055) & ChrW(1040) & ChrW(1056) & ChrW(1058) & ChrW(1053) & ChrW(1068) & ChrW(1054) & ChrW(1056) Then
                R.Append(dt.Columns(I).ColumnName & delimiter)
            End If
        Next
        R.Append(vbNewLine)
        For I As Integer = 0 To dt.Rows.Count - 1
            ' Scans the whole table for each document, so the work grows with documents times
            ' lines. The row values are compared with the InvoiceNumber string and the OperType
            ' integer through Visual Basic's late-bound conversions.
            If dt.Rows(I).Item("InvoiceNumber") = InvoiceNumber And dt.Rows(I).Item("OperType") = Opertype Then
                For j As Integer = 0 To dt.Columns.Count - 1
                    If dt.Columns(j).ColumnName <> "InvoiceNumber" And dt.Columns(j).ColumnName <> "OperType" And dt.Columns(j).ColumnName <> ChrW(1055) & ChrW(1040) & ChrW(1056) & ChrW(1058) & ChrW(1053) & ChrW(1068) & ChrW(1054) & ChrW(1056) Then
                        ' The value of the column whose name matches these codes gets PrefixItems
                        ' in front, the same prefix the dtO query puts before goods names.
                        If dt.Columns(j).ColumnName = ChrW(1057) & ChrW(1058) & ChrW(1054) & ChrW(1050) & ChrW(1048) Then
                            R.Append(CStr(PrefixItems + dt.Rows(I).Item(j)) + delimiter)
                        Else
                            R.Append(CStr(dt.Rows(I).Item(j)) & delimiter)
                        End If
                    End If
                Next
                R.Append(vbNewLine)
            End If
        Next
        R.AppendLine("\" & ChrW(1057) & ">")
        Return R.ToString
    End Function
    ''' <summary>
    ''' Writes one block per dtO row of the document, then a closing VAT block whose fields depend
    ''' on OperType.
    ''' </summary>
    Private Function CreateAccountTag(ByVal dt As DataTable, ByVal InvoiceNumber As String, ByVal Opertype As Integer, ByVal Vat As Double, ByVal delimiter As String) As String
        Dim R As New StringBuilder
        Dim ConsumerDebitField As String = Me.StringOption0
        Dim ConsumerCreditField As String = Me.StringOption1
        Dim VAT_Field As String = String.Empty
        Dim TransportDebitField As String = Me.StringOption2
        Dim SaleCreditField As String = Me.StringOption3
        Dim DEB1 As String = ""
        Dim CRE1 As String = ""

        ' The first matching row supplies the analytic debit and credit names and the document
        ' marker for the VAT block; if no row matches, these stay empty but the VAT block is still
        ' written.
        For I As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(I).Item("InvoiceNumber") = InvoiceNumber And dt.Rows(I).Item("OperType") = Opertype Then
                DEB1 = dt.Rows(I).Item("АНАЛДЕБ").ToString
                CRE1 = dt.Rows(I).Item("АНАЛКРЕ").ToString
                ' VAT_Field holds the ДОКУМЕНТ marker, such as '-ФЕ' or '+ФЕ'.
                VAT_Field = CStr(dt.Rows(I).Item("ДОКУМЕНТ"))
                Exit For
            End If
        Next
        ' Each matching row gets its own block with its own header line.
        For I As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(I).Item("InvoiceNumber") = InvoiceNumber And dt.Rows(I).Item("OperType") = Opertype Then
                R.AppendLine("<" & ChrW(1054))
                For j As Integer = 0 To dt.Columns.Count - 1
                    If dt.Columns(j).ColumnName <> "InvoiceNumber" And dt.Columns(j).ColumnName <> "OperType" Then
                        R.Append(dt.Columns(j).ColumnName & delimiter)
                    End If
                Next
                R.Append(vbNewLine)
                For j As Integer = 0 To dt.Columns.Count - 1
                    If dt.Columns(j).ColumnName <> "InvoiceNumber" And dt.Columns(j).ColumnName <> "OperType" Then
                        R.Append(dt.Rows(I).Item(j) & delimiter)
                    End If
                Next
                R.Append(vbNewLine)
                R.AppendLine("\" & ChrW(1054) & ">")
            End If
        Next
        R.AppendLine("<" & ChrW(1054))
        ' Any other OperType writes only the opening and closing markers, with nothing between
        ' them.
        Select Case Opertype
            Case 2, 16, 26, 27
                ' For types 2, 16, 26 and 27 the data row holds the АНАЛДЕБ name, StringOption1,
                ' the invoice number, the document marker, StringOption3 and the VAT amount.
                R.Append(ChrW(1040) & ChrW(1053) & ChrW(1040) & ChrW(1051) & ChrW(1044) & ChrW(1045) & ChrW(1041) & delimiter).Append(ChrW(1044) & ChrW(1045) & ChrW(1041) & ChrW(1048) & ChrW(1058) & delimiter).Append(ChrW(1044) & ChrW(1054) & ChrW(1050) & ChrW(1059) & ChrW(1052) & ".No" & delimiter).Append(ChrW(1044) & ChrW(1054) & ChrW(1050) & ChrW(1059) & ChrW(1052) & ChrW(1045) & ChrW(1053) & ChrW(1058) & delimiter).Append(ChrW(1050) & ChrW(1056) & ChrW(1045) & ChrW(1044) & ChrW(1048) & ChrW(1058) & delimiter).Append(ChrW(1057) & ChrW(1059) & ChrW(1052) & ChrW(1040) & delimiter).Append(vbNewLine)
                R.Append(DEB1 & (delimiter)).Append(ConsumerCreditField & delimiter).Append(InvoiceNumber & delimiter).Append(VAT_Field & delimiter).Append(SaleCreditField & delimiter).Append(CStr(Vat) & delimiter).Append(vbNewLine)
            Case 1
                ' Type 1 uses a different first header name, and its data row holds the АНАЛКРЕ
                ' name, StringOption2, the number, the marker, StringOption0 and the VAT amount.
                ' The VAT amount goes through CStr, so it uses the current culture's decimal
                ' separator.
                R.Append(ChrW(1040) & ChrW(1053) & ChrW(1040) & ChrW(1051) & ChrW(1050) & ChrW(1056) & ChrW(1045) & delimiter).Append(ChrW(1044) & ChrW(1045) & ChrW(1041) & ChrW(1048) & ChrW(1058) & delimiter).Append(ChrW(1044) & ChrW(1054) & ChrW(1050) & ChrW(1059) & ChrW(1052) & ".No" & delimiter).Append(ChrW(1044) & ChrW(1054) & ChrW(1050) & ChrW(1059) & ChrW(1052) & ChrW(1045) & ChrW(1053) & ChrW(1058) & delimiter).Append(ChrW(1050) & ChrW(1056) & ChrW(1045) & ChrW(1044) & ChrW(1048) & ChrW(1058) & delimiter).Append(ChrW(1057) & ChrW(1059) & ChrW(1052) & ChrW(1040) & delimiter).Append(vbNewLine)
                R.Append(CRE1 & (delimiter)).Append((TransportDebitField) & delimiter).Append(InvoiceNumber & delimiter).Append(VAT_Field & delimiter).Append(ConsumerDebitField & delimiter).Append(CStr(Vat) & delimiter).Append(vbNewLine)
        End Select

        R.AppendLine("\" & ChrW(1054) & ">")
        Return R.ToString
    End Function


    ''' <summary>
    ''' Checks the database type, starts the server, runs the selected export within this same call,
    ''' and logs and stops on any exception.
    ''' </summary>
    Public Overrides Sub StartWorking()

        Dim dbtype As Integer = GlobalData.WHPro.dbApp.DatabaseType
        ' Returns before MyBase.StartWorking, so a database of any other type never starts the
        ' server.
        If dbtype <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MS Sql Server!", MsgBoxStyle.Exclamation, "Внимание")
            Exit Sub
        End If

        MyBase.StartWorking()

        ' defString comes from the ServerEncoding choice through GlobalData.EncodingDictionary;
        ' the export files themselves are written in code page 1251.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

        Try
            ' Because of the Started guard, a second call on a running server skips the export.
            If Not Me.Started Then

                Me.Started = True

                ' Инициализация на връзката с базата данни, ако е необходимо 
                GlobalData.WHProInit(True)

                Managers.Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = ServerActiveState.StartedSuccess

                ' The Case labels must match the ListView items created in Initialize.
                Select Case OptionList.Replace(";", "")
                    Case "Предишни версии"
                        Export_OLD()
                    Case "Версия 6"
                        Export_v6()

                    ' Any other value leaves a message and stops the server without exporting.
                    Case Else
                        Me.ServerMessage = "Невалиден избор на тип експорт"
                        StopWorking()
                        Exit Sub
                End Select
            End If

        Catch ex As Exception
            ' An exception from either export is logged, and the server is stopped so that Started
            ' is reset.
            Managers.Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try

        GC.Collect()
    End Sub
    ''' <summary>
    ''' Acts only while Started, so later calls do nothing but collect garbage and Stopped is logged
    ''' once per run. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                GC.Collect()
                MyBase.StopWorking()

                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped

            End If

        Catch ex As Exception
            Throw
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Callers use this value as the GlobalTranslateManager key, so it must stay equal to
    ''' SERVER_TYPE_NAME.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

#End Region


End Class
