' Builds CSV exports of sales, purchase and payment totals from the WarehousePro database for a
' chosen date range and object, as a DeviceServer the host starts and stops. The constructor sets
' the inherited setting flags, translations and licensing, and Initialize publishes the list of
' export methods the user picks from. StartWorking reads the picked method from OptionList1, runs
' grouped SQL queries through GlobalData.WHPro.dbApp and writes each result table to a
' semicolon-separated file in GlobalExchangeFolder. It then calls StopWorking, which clears the
' Started flag so the next start can export again.
Imports System.Windows.Forms
Imports JalreTia

''' <summary>
''' Класът е основния клас и се наследява от класа DeviceServer
''' </summary>
Public Class WarehouseProExportToMegaSoft
    Inherits DeviceServer

    ''' <summary>
    ''' ToString returns this constant, and the constructor passes ToString as the key into
    ''' GlobalTranslateManager, so changing the text also changes which translation entry the labels
    ''' below are stored under.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To MegaSoft"

    ''' <summary>
    ''' Set from ServerEncoding on each StartWorking; the CSV writers in this class open their files
    ''' with code page 1251 directly.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
    ''' <summary>
    ''' Holds the result table of the "Продажби, дебитни и кредитни известия" export after
    ''' StartWorking runs that option.
    ''' </summary>
    Public ds As New DataSet
#Region "Constructors"
    ''' <summary>
    ''' Конструктор по подразбиране на класа
    ''' </summary>
    Public Sub New()
        ' These underscore fields are inherited flags, one per server setting, each set to True or
        ' False for this server type.
        _FileType = False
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
        _GlobalExchangeFolder = True
        _AlternativeUnload = False
        _OptionList1 = True
        _BoolOption0 = True
        ' Each key is removed before it is added, so an entry left by an earlier instance is
        ' replaced and the same key is never added twice.
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("OptionList1")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("OptionList1", "Метод на обмен")
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Закръгляне на стойностите до 2 знак")
        GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption0", "Закръгляне на стойностите до 2 знак")
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption0", "Закръгляне на стойностите до 2 знак")
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption0", "Закръгляне на стойностите до 2 знак")
        ' Обозначаване на изисквания за лицензен ключ
        LicenseRequired = True
        ' Both the standard and the extended licence are required before this server can be used.
        ExtendedLicenseRequired = True
        ' Action_interface is the single interface this server lists as supported.
        SupportedInterfaces = New List(Of Interfaces)((New Interfaces() {Interfaces.Action_interface}))
        SetCulture()
        ' GlobalData.WHPro must be initialised before Initialize and StartWorking use it;
        ' StartWorking calls WHProInit again before it queries.
        GlobalData.WHProInit(True)
        ' Инициализиране версията на продукта
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        ' инициализиране полето Разширение на файл
        FileTypes = New List(Of FileTypes)((New FileTypes() {JalreTia.FileTypes.Accounting_file}))
        ' Initialize runs last, after culture, WHPro and file types are set, so the option list is
        ' built on a fully set up instance.
        Initialize()
    End Sub
#End Region
#Region "Procedures and functions"
    ''' <summary>
    ''' Процедура за задаване на стойности по подразбиране на свойствата на класа
    ''' </summary>
    Public Overrides Sub Initialize()
        ' The two item texts must match, letter for letter, the strings StartWorking compares
        ' against each entry of OptionList1; if either side is edited alone, that export never
        ' runs.
        Dim optionListView As New ListView
        optionListView.Items.Add("Доставки, продажби и разплащания")
        optionListView.Items.Add("Продажби, дебитни и кредитни известия")
        optionListView.CheckBoxes = True
        optionListView.MultiSelect = False
        optionListView.Scrollable = True
        optionListView.Height = 200
        optionListView.View = View.List
        ' The list is handed over through GlobalData rather than kept on the instance; CheckBoxes
        ' lets the user tick methods, and the ticked texts come back through OptionList1 separated
        ' by ";".
        GlobalData.ListViewOption1 = optionListView
    End Sub
    ''' <summary>
    ''' Старт на работа на сървъра
    ''' </summary>
    Public Overrides Sub StartWorking()
        ' vatPriceAdd and vatPriceSub go into the SQL as ABS(1 - x) multipliers of VAT. With
        ' VATPrice False (0 and 1), the with-VAT sum is PriceOut + 1*VatOut and the without-VAT
        ' sum is PriceOut - 0*VatOut. With VATPrice True (1 and 0), the with-VAT sum is PriceOut +
        ' 0*VatOut and the without-VAT sum is PriceOut - 1*VatOut.
        Dim vatPriceAdd As Double = 0
        Dim vatPriceSub As Double = 1
        ' The database type is read before any work, and only type 1 gets past the check below, so
        ' MyBase.StartWorking is never called for any other database.
        Dim dbType As Integer = CInt(GlobalData.WHPro.dbApp.DatabaseType)
        Dim vatP As Boolean = GlobalData.WHPro.config.VATPrice
        ' BoolOption0 is read once here; it only selects the ROUND precision put into the SQL.
        Dim boolOption As Boolean = BoolOption0
        If dbType <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MSDE,MS Sql Server!", MsgBoxStyle.Exclamation, "Внимание")
            Exit Sub
        End If

        MyBase.StartWorking()

        ' кодиране на изходните данни
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        ' Each of the four datasets is filled by one query in the first export option and written
        ' to its own file.
        Dim dsMSInvProd As New DataSet
        Dim dsMSReceiptsSaleCashProd As New DataSet
        Dim dsMSReceiptsSaleNoCashProd As New DataSet
        Dim dsMSGratisProd As New DataSet
        ' Any exception inside the export is logged and followed by StopWorking, so the server
        ' leaves the started state whether or not the export finished.
        Try
            ' The export runs only when the server is not already started; it sets Started first,
            ' and StopWorking later clears it, so a second call while an export is running does
            ' nothing.
            If Started = False Then
                Started = True
                GlobalData.WHProInit(True)
                Managers.Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.Working
                ' When the configured prices include VAT, the multipliers are swapped so the SQL
                ' subtracts VAT for the net sum instead of adding it for the gross sum.
                If vatP = True Then
                    vatPriceAdd = 1
                    vatPriceSub = 0
                End If
                Dim objF As String
                ' An empty or single-space ServerObject becomes "%", so "ob.name like" matches
                ' every object; otherwise single quotes are doubled for the SQL literal, e.g.
                ' O'Brien becomes O''Brien.
                If ServerObject = "" Or ServerObject = " " Then objF = "%" Else objF = ServerObject.Replace("'", "''")
                ' File names use the raw ServerObject and today's date as dd.MM.yyyy,
                ' and with no object the name ends in '_.csv'. The writers open with
                ' append False, so a second run on the same day for the same object overwrites
                ' these files.
                Dim file1MSInvProd As String = GlobalExchangeFolder.ToString & "\ExportMSInvProd_" & Today.ToString("dd.MM.yyyy") & "_" & ServerObject & ".csv"
                Dim file1MSInvDost As String = GlobalExchangeFolder.ToString & "\ExportMSInvDost_" & Today.ToString("dd.MM.yyyy") & "_" & ServerObject & ".csv"
                Dim file2MSInvProd As String = GlobalExchangeFolder.ToString & "\ExportMSReceiptsSaleCash_" & Today.ToString("dd.MM.yyyy") & "_" & ServerObject & ".csv"
                Dim file2MSInvProd1 As String = GlobalExchangeFolder.ToString & "\ExportMSReceiptsSaleNoCash_" & Today.ToString("dd.MM.yyyy") & "_" & ServerObject & ".csv"

                ' db is the length argument of every SQL ROUND call: 10 decimal places by default,
                ' or 2 when BoolOption0 is ticked.
                Dim db As Integer = 10
                If boolOption = True Then db = 2
                Dim strAllExportFiles As String = ""
                ' Every path through the loop body ends in a GoTo to exitButton, so only the first
                ' entry of OptionList1 is processed.
                For Each s As String In OptionList1.Split(";")
                    ' The sales query returns one row per invoice, good, partner and quantity,
                    ' because o.qtty is in the GROUP BY. Rows of operation type 27 are summed with
                    ' a minus sign, and PaymentType 1 is written as 'T' and anything else as 'P'.
                    If s.ToString = "Доставки, продажби и разплащания" Then
                        ' Запълване на обекта данни DataSet dsMSInvProd съдържанието редове от базата продажби в обекта Dataset
                        dsMSInvProd = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                            "convert(nvarchar(10),d.invoicedate,104),0,Round(Sum(case o.opertype when 27 then " & _
                                                                            "-O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) else " & _
                                                                            "O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) end)," & db & ") as [Сума с ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                            "-O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) else " & _
                                                                            "O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) end)," & db & ") as [Сума без ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                            "-o.VatOut*o.Qtty else o.VatOut*o.Qtty end)," & db & ") as [ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                            "-o.qtty else o.qtty end)," & db & ") as qtty,0,g.name,g.code,p.company,p.taxno " & _
                                                                            "from documents d " & _
                                                                            " left join Operations o on d.Acct=o.acct and d.OperType=o.OperType " & _
                                                                            "left join goods g on o.goodid=g.id " & _
                                                                            "left join Partners p on o.PartnerID=p.id " & _
                                                                            "Left join Objects Ob on o.objectid=ob.id " & _
                                                                            "where d.OperType in (2,16,27) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                            "and ob.name like '" & objF & "' " & _
                                                                            "group by g.name,g.code,o.qtty,d.invoicenumber,d.paymenttype,d.InvoiceDate,p.Company,p.taxno")
                        ' This query is built like the sales query but reads purchase prices
                        ' (PriceIn, VatIn) for operation types 1 and 38, and negates rows whose
                        ' o.sign is -1 instead of testing the operation type.
                        dsMSReceiptsSaleCashProd = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                                  "convert(nvarchar(10),d.invoicedate,104),0,Round(Sum(case o.sign when -1 then " & _
                                                                                  "-1*O.qtty*(o.PriceIn + (ABS(1 - " & vatPriceAdd & " )) *o.VatIN) else " & _
                                                                                  "O.qtty*(o.PriceIN + (ABS(1 - " & vatPriceAdd & " )) *o.VatIN) end)," & db & ") as [Сума с ДДС],Round(Sum(case o.sign when -1 then " & _
                                                                                  "-1*O.qtty*(o.PriceIN - (ABS(1 - " & vatPriceSub & " )) *o.VatIN) else " & _
                                                                                  "O.qtty*(o.PriceIN - (ABS(1 - " & vatPriceSub & " )) *o.VatIN) end)," & db & ") as [Сума без ДДС],Round(Sum(case o.sign when -1 then " & _
                                                                                  "-1*o.VatIN*o.Qtty else o.VatIN*o.Qtty end)," & db & ") as [ДДС],Round(Sum(case o.sign when -1 then " & _
                                                                                  "-1*o.qtty else o.qtty end)," & db & ") as qtty,0,g.name,g.code,p.company,p.taxno " & _
                                                                                  "from documents d " & _
                                                                                  " left join Operations o on d.Acct=o.acct and d.OperType=o.OperType " & _
                                                                                  "left join goods g on o.goodid=g.id " & _
                                                                                  "left join Partners p on o.PartnerID=p.id " & _
                                                                                  "Left join Objects Ob on o.objectid=ob.id " & _
                                                                                  "where d.OperType in (1,38) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                                  "and ob.name like '" & objF & "' " & _
                                                                                  "group by g.name,g.code,o.qtty,d.invoicenumber,d.paymenttype,d.InvoiceDate,p.Company,p.taxno")

                        ' лице без фактура продажба в брой
                        dsMSReceiptsSaleNoCashProd = GlobalData.WHPro.dbApp.ExecuteDataset(" select '000100000'+cast((" & EndDate.ToString("MM") & ") as nvarchar),(case pp.Type when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                          "'" & EndDate.ToString("dd.MM.yyyy") & "',0,Round(Sum(case o.opertype when 27 then " & _
                                                                          "-O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) else " & _
                                                                          "O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) end)," & db & ") as [Сума с ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) else " & _
                                                                          "O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) end)," & db & ") as [Сума без ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-o.VatOut*o.Qtty else o.VatOut*o.Qtty end)," & db & ") as [ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-o.qtty else o.qtty end)," & db & ") as qtty,0,g.name,g.code,'Клиент в брой', " & _
                                                                          "           '999999991' from Operations o " & _
                                                                          "left join payments pp on (o.acct=pp.acct and o.opertype=pp.opertype and pp.mode=-1) " & _
                                                                          "left join goods g on o.goodid=g.id " & _
                                                                          "Left join Objects Ob on o.objectid=ob.id " & _
                                                                          "where pp.type=1  and o.OperType in (2,16,27) and o.Date>='" & StartDate.ToString("yyyy-MM-dd") & "' and o.Date<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                          "and o.acct not in (select acct from documents) and ob.name like '" & objF & "' " & _
                                                                          "group by g.name,g.code,o.qtty,o.Date,pp.type")

                        ' This query and the one above it take operations that have no document,
                        ' splitting them by whether the linked payment type is 1 (the one above)
                        ' or not (this one), with fixed partner name and tax number literals.
                        ' Every row gets EndDate as its date and a number built from a prefix plus
                        ' EndDate's month. For a March EndDate, "MM" gives 03, SQL casts (03) to
                        ' '3', and this query yields '0002000003'.
                        dsMSGratisProd = GlobalData.WHPro.dbApp.ExecuteDataset("select '000200000'+cast((" & EndDate.ToString("MM") & ") as nvarchar),(case pp.Type when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                          "'" & EndDate.ToString("dd.MM.yyyy") & "',0,Round(Sum(case o.opertype when 27 then " & _
                                                                          "-O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) else " & _
                                                                          "O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) end)," & db & ") as [Сума с ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) else " & _
                                                                          "O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) end)," & db & ") as [Сума без ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-o.VatOut*o.Qtty else o.VatOut*o.Qtty end)," & db & ") as [ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                          "-o.qtty else o.qtty end)," & db & ") as qtty,0,g.name,g.code,'Свободни продажби с карта'," & _
                                                                          "'999999995' from Operations o " & _
                                                                          "left join payments pp on (o.acct=pp.acct and o.opertype=pp.opertype and pp.mode=-1) " & _
                                                                          "left join goods g on o.goodid=g.id " & _
                                                                          "Left join Objects Ob on o.objectid=ob.id " & _
                                                                          "where pp.type<>1 and o.OperType in (2,16,27) and o.Date>='" & StartDate.ToString("yyyy-MM-dd") & "' and o.Date<='" & EndDate.ToString("yyyy-MM-dd") & "' " & _
                                                                          "and o.acct not in (select acct from documents) and ob.name like '" & objF & "' " & _
                                                                          "group by g.name,g.code,o.qtty,o.Date,pp.type")

                        ' Запис във файл dsMSInvProd
                        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(file1MSInvProd, False, System.Text.Encoding.GetEncoding(1251))
                        ' Each cell is written with ToString followed by ";", the last cell
                        ' included, so numbers follow the formatting of the current culture and
                        ' each line ends in a trailing separator.
                        Dim row As DataRow
                        Dim col As DataColumn
                        For Each row In dsMSInvProd.Tables(0).Rows
                            For Each col In dsMSInvProd.Tables(0).Columns
                                ' None of the four queries in this option names a column PT,
                                ' because they already turn the payment type into 'T' or 'P' in
                                ' SQL, so every cell here goes to the Else branch.
                                If col.Caption = "PT" Then
                                    If row(col) = 1 Then sw.Write("T" & ";")
                                    If row(col) <> 1 Then sw.Write("P" & ";")
                                Else
                                    sw.Write(row(col).ToString & ";")
                                End If
                            Next
                            ' vbNewLine ends each data row; no header row is written, so the
                            ' columns are identified only by their position in the SELECT.
                            sw.Write(vbNewLine)
                        Next
                        ' Each writer is closed before the next file is opened on the same
                        ' variable, which flushes the buffered text to disk.
                        sw.Close()

                        ' Запис във файл dsMSReceiptsSaleCashProd
                        sw = New System.IO.StreamWriter(file1MSInvDost, False, System.Text.Encoding.GetEncoding(1251))

                        For Each row In dsMSReceiptsSaleCashProd.Tables(0).Rows
                            For Each col In dsMSReceiptsSaleCashProd.Tables(0).Columns
                                If col.Caption = "PT" Then
                                    If row(col) = 1 Then sw.Write("T" & ";")
                                    If row(col) <> 1 Then sw.Write("P" & ";")
                                Else
                                    sw.Write(row(col).ToString & ";")
                                End If
                            Next
                            sw.Write(vbNewLine)
                        Next
                        sw.Close()

                        ' Запис във файл dsMSReceiptsSaleNoCashProd Лице без фактура Продажба в брой
                        sw = New System.IO.StreamWriter(file2MSInvProd, False, System.Text.Encoding.GetEncoding(1251))

                        For Each row In dsMSReceiptsSaleNoCashProd.Tables(0).Rows
                            For Each col In dsMSReceiptsSaleNoCashProd.Tables(0).Columns
                                If col.Caption = "PT" Then
                                    If row(col) = 1 Then sw.Write("T" & ";")
                                    If row(col) <> 1 Then sw.Write("P" & ";")
                                Else
                                    sw.Write(row(col).ToString & ";")
                                End If
                            Next
                            sw.Write(vbNewLine)
                        Next
                        sw.Close()

                        ' Запис във файл dsMSGratisProd
                        sw = New System.IO.StreamWriter(file2MSInvProd1, False, System.Text.Encoding.GetEncoding(1251))

                        For Each row In dsMSGratisProd.Tables(0).Rows
                            For Each col In dsMSGratisProd.Tables(0).Columns
                                If col.Caption = "PT" Then
                                    If row(col) = 1 Then sw.Write("T" & ";")
                                    If row(col) <> 1 Then sw.Write("P" & ";")
                                Else
                                    sw.Write(row(col).ToString & ";")
                                End If
                            Next
                            sw.Write(vbNewLine)
                        Next
                        sw.Close()

                    End If
                    ' The second option exports one row per invoice rather than per good, with the
                    ' quantity and goods columns filled with 0 placeholders.
                    If s.ToString = "Продажби, дебитни и кредитни известия" Then
                        ' This query names the payment column PT, so the writer below maps a value
                        ' of 1 to "T" and any other value to "P".
                        If dbType = 0 Then

                            ' продажби, дебитни и кредитни известия
                            ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,d.PaymentType as [PT],format(d.invoicedate,""dd.mm.yyyy""),0,Round(Sum(O.qtty*(o.PriceOut + ((1 - " & vatPriceAdd & " )) *o.VatOut))," & db & "),Round(Sum(O.qtty*(o.PriceOut - ((1 - " & vatPriceSub & " )) *o.VatOut))," & db & "),Round(Sum(o.VatOut*o.Qtty)," & db & "),0,0,0,0,p.company,p.taxno from (((documents d left join Operations o on d.Acct=o.acct and d.OperType=o.OperType) left join Partners p on o.PartnerID=p.id) Left join Objects Ob on o.objectid=ob.id) where (d.OperType=2 or d.OperType=16 or d.opertype=26 or d.opertype=27) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' and ob.name like  '" & objF & "' group by d.invoicenumber,d.paymenttype,d.InvoiceDate,p.Company,p.taxno")

                        End If

                        If dbType = 1 Then
                            ' Operation type is added to the SELECT and the GROUP BY, so documents
                            ' with the same number but of different operation types stay on
                            ' separate rows.
                            ds = GlobalData.WHPro.dbApp.ExecuteDataset("select d.invoicenumber,(case d.PaymentType when 1 then 'T' when 2 then 'P' else 'P' end)," & _
                                                                       "convert(nvarchar(10),d.invoicedate,104),0,Round(Sum(case o.opertype when 27 then " & _
                                                                       "-O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) else " & _
                                                                       "O.qtty*(o.PriceOut + (ABS(1 - " & vatPriceAdd & " )) *o.VatOut) end)," & db & ") as [Сума с ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                       "-O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) else " & _
                                                                       "O.qtty*(o.PriceOut - (ABS(1 - " & vatPriceSub & " )) *o.VatOut) end)," & db & ") as [Сума без ДДС],Round(Sum(case o.opertype when 27 then " & _
                                                                       "-o.VatOut*o.Qtty else o.VatOut*o.Qtty end)," & db & ") as [ДДС],0,0,0,0,p.company,p.taxno,d.opertype as Opertype from documents d " & _
                                                                       " left join Operations o on d.Acct=o.acct and d.OperType=o.OperType " & _
                                                                       "left join Partners p on o.PartnerID=p.id left join objects ob on o.objectid=ob.id " & _
                                                                       "where d.OperType in (2,16,27) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' and ob.name like  '" & objF & "' group by d.invoicenumber,d.paymenttype,d.InvoiceDate,p.Company,p.taxno,d.opertype")

                        End If
                        ' Opertype is needed only for grouping and is removed here so it is not
                        ' written as an extra CSV column.
                        ds.Tables(0).Columns.Remove("Opertype")
                        ' запис във файл
                        Dim file1MS As String = GlobalExchangeFolder.ToString & "\ExportMS_" & Today.ToString("dd.MM.yyyy") & "_" & ServerObject & ".csv"
                        ' The file name follows the same pattern as the four files above (date and
                        ' raw ServerObject) with the prefix ExportMS_, and append False overwrites
                        ' a same-day file.
                        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(file1MS, False, System.Text.Encoding.GetEncoding(1251))
                        Dim row As DataRow
                        Dim col As DataColumn
                        For Each row In ds.Tables(0).Rows
                            For Each col In ds.Tables(0).Columns
                                If col.Caption = "PT" Then
                                    If row(col) = 1 Then sw.Write("T" & ";")
                                    If row(col) <> 1 Then sw.Write("P" & ";")
                                Else
                                    sw.Write(row(col).ToString & ";")
                                End If
                            Next
                            sw.Write(vbNewLine)
                        Next
                        sw.Close()

                        MsgBox("Успешен експорт в файл: " & file1MS, MsgBoxStyle.Information, "Информация")
                        ' Jumping out of the For Each ends the export after the first option,
                        ' whichever branch ran.
                        GoTo exitButton
                    Else
                        MsgBox("Успешен експорт.Генерирани файлове:" & vbNewLine & file1MSInvProd & vbNewLine & file1MSInvDost & vbNewLine & file2MSInvProd & vbNewLine & file2MSInvProd1, MsgBoxStyle.Information, "Информация")
                        GoTo exitButton
                    End If

                Next
' Both success paths reach this label, which returns the state to Connected and then stops the
' server, so every export is a single run.
exitButton:
                ' StopWorking then sets the state to Disconnected when Started is True, which it
                ' is at this point, so Connected lasts only until that call returns.
                ServerActiveState = JalreTia.ServerActiveState.Connected
                Me.StopWorking()
            End If
        Catch ex As Exception
            ' The exception is logged through the shared logger and not rethrown, so a caller of
            ' StartWorking sees no error beyond the log entry.
            Managers.Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Спиране на работа на сървъра
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            ' The Started check makes repeated calls harmless: only the first one after a start
            ' runs the base StopWorking and logs "Stopped".
            If Started = True Then
                Started = False
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Disconnected
            End If
        Catch ex As Exception
            ' Throw without an argument rethrows the exception with its original stack trace, so
            ' callers see where it was raised.
            Throw
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' The returned name serves both as the server's display text and as the GlobalTranslateManager
    ''' key used in the constructor.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
#End Region

End Class
