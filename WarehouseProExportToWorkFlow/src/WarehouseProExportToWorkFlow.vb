' Exports invoice data for a chosen date range from the application's SQL Server database into a
' tab-separated text file in the global exchange folder. Initialize offers three export layouts as
' list items. StartWorking checks the database type, reads the chosen layout from OptionList and
' runs one of three export methods. Each export method runs a header query and an item query over
' the same dates, writes every header line followed by its item lines, then calls StopWorking and
' shows the file path. StopWorking acts only while Started is True, so the several paths that call
' it stop the server once.
Imports JalreTia
Imports JalreTia.Managers
Imports System.Windows.Forms

Public Class WarehouseProExportToWorkFlow
    Inherits DeviceServer

    ''' <summary>
    ''' Returned by ToString, so it is also the key under which the constructor edits this server's
    ''' translation table.
    ''' </summary>
    Public Const SERVER_TYPE_NAME = "WarehousePro Export To WorkFlow"
    Shared defString As System.Text.Encoding
    ''' <summary>
    ''' The timer is stopped, together with a forced collection, on both shutdown paths: in
    ''' StartWorking's database check and in StopWorking.
    ''' </summary>
    Dim WithEvents myTimer As New System.Timers.Timer
    ''' <summary>
    ''' ds holds the header query result and ds1 the item query result of the two version-1 exports.
    ''' Both are replaced on each such export and stay filled afterwards.
    ''' </summary>
    Public ds As New DataSet
    Public ds1 As New DataSet
    Sub New()
        MyBase.New()

        ' The underscore flags are inherited from DeviceServer. Among those set True are
        ' StartDate, EndDate, GlobalExchangeFolder and OptionList, which are the properties the
        ' export methods and StartWorking read.
        _FileType = True
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = True
        _Parity = False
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
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = False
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
        _GlobalExchangeFolder = True
        _OptionList = True
        LicenseRequired = True
        ExtendedLicenseRequired = True

        ' Export is the only interface listed and csv the only file type.
        Me.SupportedInterfaces = New List(Of Interfaces) From {Interfaces.Export}
        MyBase.SetCulture()

        ' StartWorking calls WHProInit(True) again on each successful start, so the data layer is
        ' set up both when the object is built and when an export begins.
        GlobalData.WHProInit(True)

        ' AssemblyName.ToString gives the full display name, so the stored value holds the name,
        ' version, culture and public key token.
        Me.AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        Me.FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.csv}

        ' Me.ToString returns SERVER_TYPE_NAME, so these lines edit that entry of the translation
        ' manager. Removing the key before adding it leaves one OptionList caption per language,
        ' and all four languages get the same caption.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Тип експорт ")

        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Тип експорт ")

        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Тип експорт ")

        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Тип експорт ")
    End Sub

    ''' <summary>
    ''' The three captions added here must match the Case strings in StartWorking exactly, because
    ''' the chosen text is compared with them as plain strings. The finished list is handed over
    ''' through GlobalData.ListViewOption.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim lvItems As New ListView
        With lvItems
            .Items.Add("Версия 1")
            .Items.Add("Версия 1+код на стока")
            .Items.Add("Версия 2 - 2014")
            .CheckBoxes = True
            .MultiSelect = False
            .Scrollable = True
            .Height = 200
            .View = View.List
        End With
        GlobalData.ListViewOption = lvItems
    End Sub


    ''' <summary>
    ''' Writes the version-1 layout: one header line per grouped row from ds, then the matching item
    ''' lines from ds1. Both queries take document types 1, 2, 16, 26, 27, 37 and 38 whose
    ''' InvoiceDate lies between StartDate and EndDate, formatted as yyyy.MM.dd text.
    ''' </summary>
    Private Sub ExportVersion1_OLD()
        ' resivalue and recivalue switch the SQL arithmetic between prices that include VAT and
        ' prices that do not. With qtty 3, price 12 and VAT 2: if config.VATPrice is True, net is
        ' 3*(12-2*1)=30 and gross is 3*(12+2*0)=36. If it is False, net is 3*(12-2*0)=36 and gross
        ' is 3*(12+2*1)=42.
        Dim resivalue As Double = 0, recivalue As Double = 1
        Dim numberI, numberO As Integer
        If GlobalData.WHPro.config.VATPrice Then
            resivalue = 1 : recivalue = 0
        End If

        ' The header query sums operations per invoice and partner. It uses pricein and vatin for
        ' types 1, 37 and 38 and priceout and vatout for the others, and negates all three sums
        ' for types 27 and 37. Column 0 is invoicenumber, used below to find item rows, and the
        ' constant Oper 1 marks header lines. Because partner fields are grouped, an invoice whose
        ' operations have several partners yields several header rows. Convert style 104 renders
        ' dates as dd.mm.yyyy.
        Me.ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,1 as Oper,d.invoicenumber," _
        & "convert(nvarchar(10),d.InvoiceDate,104) as invoicedate," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " else 0 end) as sumabezdds," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 1 then round(SUM(o.qtty*o.Vatin),2) " _
        & " when 16 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 26 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 27 then round(SUM(o.qtty*o.Vatout),2)*-1" _
        & " when 37 then round(SUM(o.qtty*o.Vatin),2)*-1" _
        & " when 38 then round(SUM(o.qtty*o.Vatin),2) " _
        & " else 0 end) as SumVat,(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
        & " else 0 end) as SumWithVat,p.company2,p.bulstat,p.TaxNo," _
        & "(case d.opertype when 2 then 'ФАКТУРА' when 1 then 'ФАКТУРА' " _
        & " when 16 then 'ФАКТУРА' when 26 then 'ДЕБИТНО ИЗВЕСТИЕ' when 27 then 'КРЕДИТНО ИЗВЕСТИЕ' when 37 then 'ДЕБИТНО ИЗВЕСТИЕ' when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
        & " else 'НЕПОЗНАТ' end) as [Типа на документа]," _
        & "(case d.opertype when 2 then 'ПР' when 1 then 'П' " _
        & " when 16 then 'ПР' when 26 then 'ПР' when 27 then 'ПР' when 37 then 'П' when 38 then 'П' " _
        & " else 'НЕПОЗНАТ' end) as [Вид на документа]," _
        & "(case d.paymenttype when 1 then 'в брой' when 2 then 'по сметка' when 3 then 'по сметка' when 4 then 'по сметка' end) as [Вид на плащане]," _
        & "d.ExternalInvoiceNumber as [Към ф-ра номер за КИ]," _
        & "convert(nvarchar(10),ISNULL(d.ExternalInvoiceDate,''),104) as [Към ф-ра дата за КИ],d.Reason," _
        & "(case d.opertype when 2 then 'ФАКТУРА' when 1 then 'ФАКТУРА' " _
        & " when 16 then 'ФАКТУРА' when 26 then 'ДЕБИТНО ИЗВЕСТИЕ' when 27 then 'КРЕДИТНО ИЗВЕСТИЕ' when 37 then 'ДЕБИТНО ИЗВЕСТИЕ' when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
        & " else 'НЕПОЗНАТ' end) as [Име на документа] from Operations o left join Documents d on o.Acct=d.acct" _
        & " left join Partners p on o.partnerid=p.id" _
        & " where o.OperType=d.OperType and d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") &
        "' group by d.InvoiceNumber,d.InvoiceDate,p.Company2,p.Bulstat,p.TaxNo,d.opertype,d.PaymentType,d.ExternalInvoiceDate,d.ExternalInvoiceNumber,d.reason order by d.invoicenumber")

        ' The item query gives one row per distinct operation line, and the constant oper 2 marks
        ' item lines. [Ст-ст] is the line total and [Ед. Цена] the unit price, both net of VAT
        ' according to resivalue and negated for types 27 and 37. [Вид на ресурса] is 'U' when
        ' Catalog1 is 'U' and 'M' otherwise. The matching loop below depends on this query being
        ' ordered by invoicenumber, like the header query.
        Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,2 as oper," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " else 0 end) as [Ст-ст],g.name as [Наименование],g.Measure1 as [Мярка],(case g.Catalog1 when 'U' then 'U' else 'M' end) as [Вид на ресурса], (case d.opertype when 2 then round((o.priceout-o.vatout*" & resivalue & "),2) when 1 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " when 16 then round((o.priceout-o.vatout*" & resivalue & "),2) when 26 then round((o.priceout-o.vatout*" & resivalue & "),2) when 27 then round((o.priceout-o.vatout*" & resivalue & "),2)*-1 when 37 then round((o.pricein-o.vatin*" & resivalue & "),2)*-1 when 38 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " else 0 end) as [Ед. Цена],o.Qtty as [К-во] from Operations o" _
        & " left join Goods g on o.GoodID=g.id left join Documents d on o.Acct=d.Acct" _
        & " where o.OperType=d.OperType and d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") &
        "' group by D.InvoiceDate,d.invoicenumber,o.acct,g.Name,g.Measure1,o.priceout,o.qtty,g.Catalog1,d.opertype,o.pricein,o.vatin,o.vatout" _
        & " order by d.invoicenumber")

        ' The name carries today's date as dd.MM.yyyy. A second export on the same
        ' day overwrites the file, because the writer does not append.
        Dim fs As String = GlobalExchangeFolder.ToString & "\ExportWF_" & Today.ToString("dd.MM.yyyy") & ".txt"
        ' Code page 1251 is the Windows Cyrillic encoding, so the Cyrillic captions in the results
        ' are written in it whatever ServerEncoding is set to.
        Dim srExportFile As New System.IO.StreamWriter(fs, False, System.Text.Encoding.GetEncoding(1251))

        ' inumber holds the invoice number of the current header row, and itrackCount counts the
        ' item rows written so far.
        Dim inumber As String = ""
        Dim itrackCount As Integer = 0
        With ds
            For numberI = 0 To .Tables(0).Rows.Count - 1
                inumber = .Tables(0).Rows(numberI)(0).ToString
                For numberNI As Integer = 0 To .Tables(0).Columns.Count - 1
                    ' Every field, the last included, is followed by a tab, and the line then ends
                    ' with CRLF. DBNull values render as empty text.
                    srExportFile.Write(.Tables(0).Rows(numberI)(numberNI).ToString & vbTab)
                Next
                srExportFile.Write(ControlChars.CrLf)
                With ds1
                    ' The scan starts at itrackCount to skip item rows already written. Both
                    ' tables are ordered by invoicenumber, so rows written for earlier headers sit
                    ' at the front of ds1. For example, after invoice 100 with two items, the scan
                    ' for invoice 101 starts at row 2. The match compares ToString values, so both
                    ' column 0 values must render alike.
                    For numberO = itrackCount To .Tables(0).Rows.Count - 1
                        If .Tables(0).Rows(numberO)(0).ToString = inumber Then
                            For numberNO As Integer = 0 To .Tables(0).Columns.Count - 1
                                srExportFile.Write(.Tables(0).Rows(numberO)(numberNO).ToString & vbTab)
                            Next
                            srExportFile.Write(ControlChars.CrLf)
                            itrackCount += 1
                        End If
                    Next
                End With
            Next
        End With

        ' Closing flushes the buffered writer, so the file is complete only after this call.
        srExportFile.Close()
        ' Free is set first, then StopWorking sets Terminated if the server was Started. The
        ' message box blocks until the user dismisses it.
        Me.ServerActiveState = ServerActiveState.Free
        Me.StopWorking()
        MsgBox("Успешен експорт в файл: " & fs, MsgBoxStyle.Information, "Информация")
    End Sub

    ''' <summary>
    ''' Uses the same queries, file and writing loop as ExportVersion1_OLD, except that item rows
    ''' carry g.code as [Код] right after [Ст-ст], and code is added to the item query's grouping.
    ''' </summary>
    Private Sub ExportVersion1_plus_Code_OLD()
        Dim resivalue As Double = 0, recivalue As Double = 1
        Dim numberI, numberO As Integer
        If GlobalData.WHPro.config.VATPrice Then
            resivalue = 1 : recivalue = 0
        End If

        Me.ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,1 as Oper,d.invoicenumber," _
        & "convert(nvarchar(10),d.InvoiceDate,104) as invoicedate," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " else 0 end) as sumabezdds," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 1 then round(SUM(o.qtty*o.Vatin),2) " _
        & " when 16 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 26 then round(SUM(o.qtty*o.Vatout),2)" _
        & " when 27 then round(SUM(o.qtty*o.Vatout),2)*-1" _
        & " when 37 then round(SUM(o.qtty*o.Vatin),2)*-1" _
        & " when 38 then round(SUM(o.qtty*o.Vatin),2) " _
        & " else 0 end) as SumVat,(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
        & " else 0 end) as SumWithVat,p.company2,p.bulstat,p.TaxNo," _
        & "(case d.opertype when 2 then 'ФАКТУРА' when 1 then 'ФАКТУРА' " _
        & " when 16 then 'ФАКТУРА' when 26 then 'ДЕБИТНО ИЗВЕСТИЕ' when 27 then 'КРЕДИТНО ИЗВЕСТИЕ' when 37 then 'ДЕБИТНО ИЗВЕСТИЕ' when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
        & " else 'НЕПОЗНАТ' end) as [Типа на документа]," _
        & "(case d.opertype when 2 then 'ПР' when 1 then 'П' " _
        & " when 16 then 'ПР' when 26 then 'ПР' when 27 then 'ПР' when 37 then 'П' when 38 then 'П' " _
        & " else 'НЕПОЗНАТ' end) as [Вид на документа]," _
        & "(case d.paymenttype when 1 then 'в брой' when 2 then 'по сметка' when 3 then 'по сметка' when 4 then 'по сметка' end) as [Вид на плащане]," _
        & "d.ExternalInvoiceNumber as [Към ф-ра номер за КИ]," _
        & "convert(nvarchar(10),ISNULL(d.ExternalInvoiceDate,''),104) as [Към ф-ра дата за КИ],d.Reason," _
        & "(case d.opertype when 2 then 'ФАКТУРА' when 1 then 'ФАКТУРА' " _
        & " when 16 then 'ФАКТУРА' when 26 then 'ДЕБИТНО ИЗВЕСТИЕ' when 27 then 'КРЕДИТНО ИЗВЕСТИЕ' when 37 then 'ДЕБИТНО ИЗВЕСТИЕ' when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
        & " else 'НЕПОЗНАТ' end) as [Име на документа] from Operations o left join Documents d on o.Acct=d.acct" _
        & " left join Partners p on o.partnerid=p.id" _
        & " where o.OperType=d.OperType and d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") &
        "' group by d.InvoiceNumber,d.InvoiceDate,p.Company2,p.Bulstat,p.TaxNo,d.opertype,d.PaymentType,d.ExternalInvoiceDate,d.ExternalInvoiceNumber,d.reason order by d.invoicenumber")

        Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,2 as oper," _
        & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
        & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
        & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
        & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
        & " else 0 end) as [Ст-ст],g.code as [Код],g.name as [Наименование],g.Measure1 as [Мярка],(case g.Catalog1 when 'U' then 'U' else 'M' end) as [Вид на ресурса], (case d.opertype when 2 then round((o.priceout-o.vatout*" & resivalue & "),2) when 1 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " when 16 then round((o.priceout-o.vatout*" & resivalue & "),2) when 26 then round((o.priceout-o.vatout*" & resivalue & "),2) when 27 then round((o.priceout-o.vatout*" & resivalue & "),2)*-1 when 37 then round((o.pricein-o.vatin*" & resivalue & "),2)*-1 when 38 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " else 0 end) as [Ед. Цена],o.Qtty as [К-во] from Operations o" _
        & " left join Goods g on o.GoodID=g.id left join Documents d on o.Acct=d.Acct" _
        & " where o.OperType=d.OperType and d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") &
        "' group by D.InvoiceDate,d.invoicenumber,g.code,o.acct,g.Name,g.Measure1,o.priceout,o.qtty,g.Catalog1,d.opertype,o.pricein,o.vatin,o.vatout" _
        & " order by d.invoicenumber")

        Dim fs As String = GlobalExchangeFolder.ToString & "\ExportWF_" & Today.ToString("dd.MM.yyyy") & ".txt"
        Dim srExportFile As New System.IO.StreamWriter(fs, False, System.Text.Encoding.GetEncoding(1251))

        Dim inumber As String = ""
        Dim itrackCount As Integer = 0
        With ds
            For numberI = 0 To .Tables(0).Rows.Count - 1
                inumber = .Tables(0).Rows(numberI)(0).ToString
                For numberNI As Integer = 0 To .Tables(0).Columns.Count - 1
                    srExportFile.Write(.Tables(0).Rows(numberI)(numberNI).ToString & vbTab)
                Next
                srExportFile.Write(ControlChars.CrLf)
                With ds1
                    For numberO = itrackCount To .Tables(0).Rows.Count - 1
                        If .Tables(0).Rows(numberO)(0).ToString = inumber Then
                            For numberNO As Integer = 0 To .Tables(0).Columns.Count - 1
                                srExportFile.Write(.Tables(0).Rows(numberO)(numberNO).ToString & vbTab)
                            Next
                            srExportFile.Write(ControlChars.CrLf)
                            itrackCount += 1
                        End If
                    Next
                End With
            Next
        End With
        srExportFile.Close()
        Me.ServerActiveState = ServerActiveState.Free
        Me.StopWorking()
        MsgBox("Успешен експорт в файл: " & fs, MsgBoxStyle.Information, "Информация")
    End Sub


    ''' <summary>
    ''' Writes the 2014 layout: header lines marked 'F' and item lines marked 'U' or 'M'. Headers
    ''' and items are linked by an ID that a run-numbering pass assigns in each table. The last
    ''' column of each table, the document type, serves only that numbering and is left out of the
    ''' file.
    ''' </summary>
    Private Sub ExportVersion2_2014()
        Dim resivalue As Double = 0
        Dim recivalue As Double = 1
        Dim invtable, opertable, newQuery As DataTable
        Dim fs As String
        Dim invoice, opertype, icount, row1, row2, row3, row4, column1, column2 As Integer
        Dim query As String

        invtable = New DataTable
        opertable = New DataTable
        newQuery = New DataTable

        If GlobalData.WHPro.config.VATPrice Then
            resivalue = 1 : recivalue = 0
        End If

        ' Documents is the left side of the join here, with both Acct and OperType in the ON
        ' clause, and objects supplies ObjectName. The row starts with 'F' and a placeholder ID of
        ' 1 that the numbering loop may overwrite. DocumentType is 'Покупка' for types 1, 37 and
        ' 38 and 'Продажба' for 2, 16, 26 and 27. Opertype must stay the last column.
        query = "select 'F' as FirstRow, 1 as [ID], d.Reason as [Reason],(case d.paymenttype when 1 then 'в брой' when 2 then 'по сметка' when 3 then 'по сметка' when 4 then 'по сметка' end) as [Вид на плащане]," _
        & "p.Bulstat as [Bulstat], p.Company2 as [Company]," _
         & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
         & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
         & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
         & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
         & " else 0 end) as SumWithoutVat, " _
         & "(case d.opertype when 2 then round(SUM(o.qtty*o.Vatout),2)" _
         & " when 1 then round(SUM(o.qtty*o.Vatin),2) " _
         & " when 16 then round(SUM(o.qtty*o.Vatout),2)" _
         & " when 26 then round(SUM(o.qtty*o.Vatout),2)" _
         & " when 27 then round(SUM(o.qtty*o.Vatout),2)*-1" _
         & " when 37 then round(SUM(o.qtty*o.Vatin),2)*-1" _
         & " when 38 then round(SUM(o.qtty*o.Vatin),2) " _
         & " else 0 end) as SumVAT,(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
         & " when 1 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
         & " when 16 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
         & " when 26 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)" _
         & " when 27 then round(SUM(o.qtty*(o.priceout+o.vatout*" & recivalue & ")),2)*-1" _
         & " when 37 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2)*-1" _
         & " when 38 then round(SUM(o.qtty*(o.pricein+o.vatin*" & recivalue & ")),2) " _
         & " else 0 end) as SumWithVat, " _
        & "d.invoicenumber as [InvoiceNumber], convert(nvarchar(10),d.InvoiceDate,104) as Invoicedate, " _
        & "(case d.opertype when 2 then 'Продажба' when 1 then 'Покупка' " _
        & " when 16 then 'Продажба' when 26 then 'Продажба' when 27 then 'Продажба' when 37 then 'Покупка' when 38 then 'Покупка' " _
        & " else 'НЕПОЗНАТ' end) as DocumentType,(case d.opertype when 2 then 'ФАКТУРА' when 1 then 'ФАКТУРА' " _
        & " when 16 then 'ФАКТУРА' when 26 then 'ДЕБИТНО ИЗВЕСТИЕ' when 27 then 'КРЕДИТНО ИЗВЕСТИЕ' when 37 then 'ДЕБИТНО ИЗВЕСТИЕ' when 38 then 'КРЕДИТНО ИЗВЕСТИЕ' " _
        & " else 'НЕПОЗНАТ' end) as DocumentName,ob.name as ObjectName," _
        & "d.ExternalInvoiceNumber as [Към ф-ра номер за КИ]," _
        & "convert(nvarchar(10),ISNULL(d.ExternalInvoiceDate,''),104) as [Към ф-ра дата за КИ]," _
        & "d.reason as [ReasonDKI],d.Opertype as Opertype From Documents d Left Join Operations o on d.OperType=o.OperType and o.Acct=d.acct" _
        & " left join Partners p on o.partnerid=p.id left join objects ob on o.objectID=ob.ID where d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") _
        & "' group by d.InvoiceNumber,d.InvoiceDate,p.Company2,d.opertype,d.PaymentType,d.ExternalInvoiceDate,d.ExternalInvoiceNumber,d.reason,ob.Name,p.bulstat,d.opertype order by d.invoicenumber"

        invtable = GlobalData.WHPro.dbApp.ExecuteDataset(query).Tables(0)

        ' Item rows use g.Name2 as ItemName and carry the invoice number in their third column.
        ' d.opertype is again last, so it can be dropped on output. Grouping per line makes
        ' SumWithoutVat the line's net total and PriceWithoutVat its net unit price, both negated
        ' for types 27 and 37.
        query = "select (case g.Catalog1 when 'U' then 'U' else 'M' end) as FirstRow, 1 as ID, d.invoicenumber as [InvoiceNumber], g.Name2 as ItemName,g.Measure1 as ItemMeasure,o.Qtty as Qtty,(case d.opertype when 2 then round((o.priceout-o.vatout*" & resivalue & "),2) when 1 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " when 16 then round((o.priceout-o.vatout*" & resivalue & "),2) when 26 then round((o.priceout-o.vatout*" & resivalue & "),2) when 27 then round((o.priceout-o.vatout*" & resivalue & "),2)*-1 when 37 then round((o.pricein-o.vatin*" & resivalue & "),2)*-1 when 38 then round((o.pricein-o.vatin*" & resivalue & "),2) " _
        & " else 0 end) as PriceWithoutVat, " _
         & "(case d.opertype when 2 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 1 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
         & " when 16 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 26 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)" _
         & " when 27 then round(SUM(o.qtty*(o.priceout-o.vatout*" & resivalue & ")),2)*-1" _
         & " when 37 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2)*-1" _
         & " when 38 then round(SUM(o.qtty*(o.pricein-o.vatin*" & resivalue & ")),2) " _
         & " else 0 end) as [SumWithoutVat],d.opertype " _
         & " FROM Documents d Left Join Operations o on d.Acct=o.Acct and d.OperType=o.OperType left join Goods g on o.GoodID=g.id" _
         & " where d.opertype in (1,2,16,26,27,37,38)" _
        & " and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy.MM.dd") _
        & "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy.MM.dd") _
        & "' group by D.InvoiceDate,d.invoicenumber,o.acct,g.Name2,g.Measure1,o.priceout,o.qtty,g.Catalog1,d.opertype,o.pricein,o.vatin,o.vatout,d.opertype order by d.invoicenumber"

        opertable = GlobalData.WHPro.dbApp.ExecuteDataset(query).Tables(0)

        ' Both tables must hold at least one row, since the numbering is seeded from row 0.
        ' invoice is an Integer, so each InvoiceNumber is converted to a whole number on
        ' assignment.
        icount = 1
        invoice = invtable.Rows(0)("InvoiceNumber")
        opertype = invtable.Rows(0)("Opertype")

        For row1 = 0 To invtable.Rows.Count - 1
            ' A new run starts when the invoice number or the document type differs from the
            ' previous row. Only the first row of a new run gets the raised counter; rows that
            ' repeat the previous pair keep the ID the query gave them. Row 0 always matches the
            ' seed values, so it keeps ID 1.
            If invoice <> invtable.Rows(row1)("InvoiceNumber") Or opertype <> invtable.Rows(row1)("Opertype") Then
                icount = icount + 1
                invtable.Rows(row1)("ID") = icount
                invoice = invtable.Rows(row1)("InvoiceNumber")
                opertype = invtable.Rows(row1)("Opertype")
            End If
        Next


        icount = 1
        invoice = opertable.Rows(0)("InvoiceNumber")
        opertype = opertable.Rows(0)("Opertype")

        ' Every item row gets the number of its run, so item IDs line up with header IDs when both
        ' tables list the same invoice and type runs in the same order. For example, item rows for
        ' invoices 5, 5 and 6 of one type get IDs 1, 1 and 2.
        For row2 = 0 To opertable.Rows.Count - 1
            If invoice <> opertable.Rows(row2)("InvoiceNumber") Or opertype <> opertable.Rows(row2)("Opertype") Then
                icount = icount + 1
                opertable.Rows(row2)("ID") = icount
                invoice = opertable.Rows(row2)("InvoiceNumber")
                opertype = opertable.Rows(row2)("Opertype")
            Else
                opertable.Rows(row2)("ID") = icount
                invoice = opertable.Rows(row2)("InvoiceNumber")
                opertype = opertable.Rows(row2)("Opertype")
            End If
        Next

        ' Uses the same name scheme as the version-1 exports, so every layout writes to the same
        ' daily file.
        fs = GlobalExchangeFolder.ToString & "\ExportWF_" & Today.ToString("dd.MM.yyyy") & ".txt"
        Dim srExportFile As New System.IO.StreamWriter(fs, False, System.Text.Encoding.GetEncoding(1251))

        For row3 = 0 To invtable.Rows.Count - 1
            ' Stopping at Columns.Count - 2 leaves out the final Opertype column.
            For column1 = 0 To invtable.Columns.Count - 2
                srExportFile.Write(invtable.Rows(row3)(column1).ToString & vbTab)
            Next
            srExportFile.Write(ControlChars.CrLf)
            ' After each header line, the whole item table is scanned and every row with the same
            ' ID is written. The ID comparison is late-bound between the two column values.
            For row4 = 0 To opertable.Rows.Count - 1
                If invtable.Rows(row3)("ID") = opertable.Rows(row4)("ID") Then
                    For column2 = 0 To opertable.Columns.Count - 2
                        srExportFile.Write(opertable.Rows(row4)(column2).ToString & vbTab)
                    Next
                    srExportFile.Write(ControlChars.CrLf)
                End If
            Next
        Next
        ' As in the other exports, the server is marked Free and stopped before the success
        ' message appears.
        srExportFile.Close()
        Me.ServerActiveState = ServerActiveState.Free
        Me.StopWorking()
        MsgBox("Успешен експорт в файл: " & fs, MsgBoxStyle.Information, "Информация")
    End Sub

    ''' <summary>
    ''' Runs one export synchronously on the calling thread. Once past the Started check, the server
    ''' is left stopped whether the export succeeds, fails or the option is not recognised.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Dim resivalue As Double = 0
        Dim recivalue As Double = 1
        ' The queries use SQL Server syntax, such as convert style 104, ISNULL and bracketed
        ' names, so any DatabaseType other than 1 is refused before anything else runs.
        If CInt(GlobalData.WHPro.dbApp.DatabaseType) <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MSDE,MS Sql Server!.За повече информация се свържете с office@company.example", MsgBoxStyle.Exclamation, "Внимание")
            Me.myTimer.Stop()
            GC.Collect()
            ' Teardown is done inline rather than through Me.StopWorking, whose body runs only
            ' when Started is True.
            MyBase.StopWorking()
            Logger.RegisterMessage(Me, "Stopped")
            Me.ServerActiveState = ServerActiveState.Terminated

            Exit Sub
        End If

        MyBase.StartWorking()

        ' defString is Shared, so this encoding, looked up from ServerEncoding, is visible to
        ' every instance of the class.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try
            ' If the server is already marked started, a second call does nothing. Each export
            ' method resets Started through StopWorking.
            If Not Me.Started Then
                Me.Started = True
                GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = ServerActiveState.Busy

                ' Semicolons are stripped from the option value before it is compared with the
                ' captions from Initialize.
                Dim ExportVersion = OptionList.ToString.Replace(";", "")

                Select Case ExportVersion
                    Case "Версия 1"
                        ExportVersion1_OLD()
                    Case "Версия 1+код на стока"
                        ExportVersion1_plus_Code_OLD()
                    Case "Версия 2 - 2014"
                        ExportVersion2_2014()

                    ' Option text that matches no caption sets a server message and stops without
                    ' writing a file.
                    Case Else
                        ServerMessage = "Неправилен избор тип експорт!"
                        StopWorking()
                        Return
                End Select
            End If

        Catch ex As Exception
            ' Any exception from the queries or the file writing ends here: the message carries
            ' ex.Message, the exception is logged and the server is stopped.
            ServerMessage = "Настъпила е грешка по време на експорта. Описание на грешката:" & ex.Message
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
    End Sub

    ''' <summary>
    ''' Resets Started, stops the timer and runs the base teardown and log entry only when the
    ''' server was started. Repeated calls from the export methods and from StartWorking's error
    ''' paths therefore do nothing extra.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Terminated
            End If
        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace, and the GC.Collect
            ' after the Try is then skipped.
            Throw
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Callers that display or look up this server get the fixed type name instead of the class
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function


End Class
