' Exports documents from the WHPro warehouse database to an XML file in GlobalExchangeFolder,
' running as a JalreTia device server. StartWorking chooses how runs are triggered: start type
' None exports once and stops, Interval fires the timer every SendDataInterval minutes, and Time
' and DateAndTime poll each second and compare against TimeToSendData. ExporttoWizCount stops the
' timer and runs three queries: document headers, item lines and per-good VAT sums. It formats the
' header rows in place and passes all three tables to WriteXML, which nests each document's items
' and VAT rows under its header by matching OperType and Acct. With AlternativeUnload the
' documents are chosen by the StartDate to EndDate range; otherwise unmarked documents are taken,
' and their operations are marked after the file is written so later runs skip them.
Imports System.Xml

Imports JalreTia
Imports JalreTia.Managers

Public Class WarehouseProExportWizCount
    Inherits JalreTia.DeviceServer
    ''' <summary>
    ''' ToString returns this constant, the same for every instance.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To WizCount"

    ''' <summary>
    ''' Shared by every instance of this class, so each StartWorking call replaces the encoding for
    ''' all of them; it is looked up from ServerEncoding through GlobalData.EncodingDictionary.
    ''' </summary>
    Shared defString As System.Text.Encoding


    ''' <summary>
    ''' WithEvents lets myTimer_Tick attach through Handles. System.Timers.Timer raises Elapsed on a
    ''' thread-pool thread and, with the default AutoReset, keeps repeating until stopped;
    ''' ExporttoWizCount stops it for the length of each export.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer
    ''' <summary>
    ''' End of the previous polling window for the Time and DateAndTime start types. StartWorking
    ''' resets it to the start moment, so the first window begins when the server starts.
    ''' </summary>
    Private LastTickTime As Date = Date.Now

    ''' <summary>
    ''' Header rows of the current export. ExporttoWizCount replaces it with each query result and
    ''' sets it to Nothing after a file is written.
    ''' </summary>
    Public ds As DataSet = New DataSet("Telbebex")

    ''' <summary>
    ''' Sets the base class's per-setting True/False flags and capabilities for this server type;
    ''' the flags are only assigned in this class, and what each one controls is not decided here.
    ''' </summary>
    Sub New()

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
        _TimeToSendData = True
        _SendDataInterval = True

        _OnlyTimeToSendData = True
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
        _AlternativeUnload = True
        _StartTypeSendData = True

        LicenseRequired = False

        SupportedInterfaces = New Generic.List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WarehousePROExport}

        MyBase.SetCulture()

        ' GlobalData.WHProInit(True) runs at construction and again in each StartWorking, before
        ' any query on GlobalData.WHPro.
        GlobalData.WHProInit(True)

        ' Stores the full assembly display name, which holds the name together with version,
        ' culture and public key token, not just the version number.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString

        ' XML is the only file type offered, matching what WriteXML produces.
        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.XML}

    End Sub

    ''' <summary>
    ''' Runs on each timer Elapsed. Interval exports on every tick; Time and DateAndTime advance
    ''' LastTickTime on each tick and export only when the target second falls in the window since
    ''' the previous tick. Start types with no case here do nothing on a tick.
    ''' </summary>
    Private Sub myTimer_Tick(sender As Object, e As EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                Case StartTypes.Time
                    ' Compares only the time of day, to the second. Every whole second since the
                    ' previous tick is checked, so a tick that arrives late does not skip the
                    ' configured second, which comes once per day.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' The target time of day is placed on both the previous tick's date and the
                    ' current date, so a window that crosses midnight is still checked: previous
                    ' tick 23:59:59.6, current tick 00:00:00.4, target 00:00:00 matches only on
                    ' the current date.
                    If SecondPassed(lastTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) Then
                        ExporttoWizCount()
                    End If
                Case StartTypes.Interval
                    ExporttoWizCount()
                Case StartTypes.DateAndTime
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' Here TimeToSendData is used with its full date, so the export is tied to one
                    ' date and time rather than repeating every day.
                    If SecondPassed(TimeToSendData, lastTime, cTime) Then
                        ExporttoWizCount()
                    End If
            End Select

            ' Forces a full garbage collection after every tick, including ticks that export
            ' nothing.
            GC.Collect()
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = "Error:" & vbNewLine & ex.Message
            myTimer.Stop()
            ' The base StopWorking is called directly rather than this class's override, so the
            ' override's Started flag change and its logging are bypassed; the timer is stopped
            ' explicitly just above.
            MyBase.StopWorking()
            ServerActiveState = JalreTia.ServerActiveState.Stopped 'added because the service was trying to stop but the service was not updated with the current state 
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs one export: queries headers, items and VAT sums, formats the header rows, writes the
    ''' file when at least one document was found and, in the marking mode, marks the written
    ''' documents. If anything throws, the timer is not restarted here and the tick handler's catch
    ''' stops the server.
    ''' </summary>
    Private Sub ExporttoWizCount()

        ' Cnt is written into the VAT query as a 0 or 1 multiplier on the per-unit VAT. With
        ' VATPrice on, Qtty 2, PriceIn 12 and VATIn 2 give SumInWithoutVat 24 - 4 = 20; with it
        ' off, the VAT term is zeroed and the result is 24.
        Dim Cnt As Double = 0.0
        Dim Cnt1 As Double = 1.0

        Dim VATPayer As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim dtVATVat = New DataTable
        Dim dtItems = New DataTable

        ' Stopped first so that Elapsed cannot start a second export while this one runs; it is
        ' started again at the end.
        myTimer.Stop()
        ServerActiveState = JalreTia.ServerActiveState.Processing

        If GlobalData.WHPro.config.VATPrice Then
            Cnt = 1.0
            Cnt1 = 0.0
        End If

        ' Collects the WHERE clause for the marking UPDATE; it starts as a blank and is used only
        ' when count is above zero.
        Dim Condition As String = " "
        ' The marking mode takes the items and VAT rows of the documents it selected.
        Dim ItemsCondition As String = ""
        ' Number of header documents found; the file is written, and documents are marked, only
        ' when it is above zero.
        Dim count As Integer = 0

        ' AlternativeUnload chooses by date range and never marks. Types 1, 2 and 16 use the
        ' invoice date when there is one and the operation date when the invoice number is empty;
        ' type 34 counts only without an invoice, by operation date; types 26 and 27 use the
        ' invoice date. Dates are compared as yyyy-MM-dd text, and BETWEEN includes both ends.
        If AlternativeUnload Then

            ' The inner GROUP BY collapses operation lines into one row per document with its
            ' date, partner, object, currency and note. The ' ' texts and DocumentType -1 are
            ' placeholders filled by the loop below. VATTotal takes the VAT share of a gross
            ' price: price 120 at VATValue 20 gives 120 - 120/1.2 = 20 per unit. DocTotal uses
            ' PriceIn for type 1 and PriceOut for the rest, and PaymentType is the lowest method
            ' among Mode 1 payments. Only this branch returns ObjectCode, so the two modes write
            ' different element sets.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.OperType AS StockReceiptType, o.Acct AS StockReceiptNoDatabase, ' ' AS StockReceiptNo, " &
                                     "o.Date AS StockReceiptDateDatabase, ' ' AS StockReceiptDate, d.InvoiceNumber AS InvoiceNo, " &
                                     "  d.InvoiceDate AS InvoiceDateDatabase, ' ' AS InvoiceDate,-1 AS DocumentType, " &
                                     "  (SELECT SUM(operations.Qtty * CASE operations.OperType WHEN 1 THEN operations.PriceIn ELSE operations.PriceOut END) " &
                                     "  FROM operations WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS DocTotal, " &
                                     " (SELECT SUM(operations.Qtty * operations.PriceOut ) FROM operations WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS SaleSumTotal, " &
                                     " (SELECT SUM(operations.Qtty * CASE operations.OperType WHEN 1 THEN " &
                                     "(operations.PriceIn - (operations.PriceIn / (1 + vg.VATValue/100))) " &
                                     "  ELSE (operations.PriceOut - (operations.PriceOut / (1 + vg.VATValue/100))) END) FROM operations, goods, vatgroups vg " &
                                     "  WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS VATTotal, " &
                                     " (SELECT SUM(operations.Qtty * operations.PriceIn / (1 + vg.VATValue/100)) FROM operations, goods, vatgroups vg WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS NetAssetTotal, " &
                                     " (SELECT SUM(paym.Qtty) FROM payments paym WHERE paym.OperType = o.OperType AND paym.Acct = o.Acct AND paym.Mode = 1) AS PaymentAmount,  " &
                                     " (SELECT MIN(pt.PaymentMethod) FROM payments pay1, paymenttypes pt WHERE pay1.OperType = o.OperType AND pay1.Acct = o.Acct AND pay1.Mode = 1 AND pay1.Type = pt.ID) AS PaymentType,  " &
                                     " p.Code AS PartnerCode, p.Company AS PartnerName, p.City AS PartnerCity, p.Address AS PartnerAddress, p.MOL AS PartnerContactName, p.Bulstat AS PartnerTaxID, " &
                                     " p.TaxNo AS PartnerVATID,pg.name as PartnerGroup,Currencies.Currency as Currency,o.CurrencyRate as CurrencyRate,ob.Code as ObjectCode,ob.Name as ObjectName,  " &
                                     " o.Note AS OperationDescription" &
                                     " FROM ((((((SELECT OperType, Acct,CurrencyRate,CurrencyID, [Date], PartnerID, ObjectID, [Note] FROM operations GROUP BY OperType, Acct, [Date], PartnerID,CurrencyID ,ObjectID,CurrencyRate, [Note]) o  " &
                                     " LEFT JOIN documents d ON (o.OperType = d.OperType AND o.Acct = d.Acct)) LEFT JOIN partners p ON o.PartnerID = p.ID) " &
                                     "  LEFT JOIN PartnersGroups PG on abs(p.groupid)=abs(pg.id)) LEFT JOIN Currencies on o.CurrencyID=Currencies.id) " &
                                     "  LEFT JOIN Objects ob on o.objectid=ob.id) WHERE ((o.OperType = 1 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')  " &
                                        " OR (o.OperType = 1 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 26 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 27 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')) " &
                                        "GROUP BY o.OperType, o.Acct, o.Date, o.Note, d.InvoiceNumber, d.InvoiceDate, d.OperType, p.Code, p.Company, p.City, p.Address, " &
                                        "p.MOL, p.Bulstat, p.TaxNo,pg.name, d.OperType, d.Acct,Currencies.Currency,o.CurrencyRate,ob.Name,ob.Code")
            ' In this mode no Condition is built, because nothing is marked.
            count = ds.Tables(0).Rows.Count

        Else
            ' Marking mode: takes documents whose Note does not contain 'Marked'. Types 1, 2, 16,
            ' 26 and 27 are taken regardless of date; only type 34 is limited to the StartDate to
            ' EndDate range and to rows without an invoice number.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.OperType AS StockReceiptType, o.Acct AS StockReceiptNoDatabase, ' ' AS StockReceiptNo, " &
                                     "o.Date AS StockReceiptDateDatabase, ' ' AS StockReceiptDate, d.InvoiceNumber AS InvoiceNo, " &
                                     " d.InvoiceDate AS InvoiceDateDatabase, ' ' AS InvoiceDate,-1 AS DocumentType, " &
                                     " (SELECT SUM(operations.Qtty * CASE operations.OperType WHEN 1 THEN operations.PriceIn ELSE operations.PriceOut END) " &
                                     "FROM operations WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS DocTotal, " &
                                     "(SELECT SUM(operations.Qtty * operations.PriceOut ) FROM operations WHERE operations.OperType = o.OperType AND operations.Acct = o.Acct) AS SaleSumTotal, " &
                                     " (SELECT SUM(operations.Qtty * CASE operations.OperType WHEN 1 THEN " &
                                     "(operations.PriceIn - (operations.PriceIn / (1 + vg.VATValue/100))) " &
                                     "ELSE (operations.PriceOut - (operations.PriceOut / (1 + vg.VATValue/100))) END) " &
                                     " FROM operations, goods, vatgroups vg WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS VATTotal, " &
                                     " (SELECT SUM(operations.Qtty * operations.PriceIn / (1 + vg.VATValue/100)) FROM operations, goods, vatgroups vg WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID AND operations.OperType = o.OperType AND operations.Acct = o.Acct) AS NetAssetTotal, " &
                                     " (SELECT SUM(paym.Qtty) FROM payments paym WHERE paym.OperType = o.OperType AND paym.Acct = o.Acct AND paym.Mode = 1) AS PaymentAmount, " &
                                     "(SELECT MIN(pt.PaymentMethod) FROM payments pay1, paymenttypes pt WHERE pay1.OperType = o.OperType AND pay1.Acct = o.Acct AND pay1.Mode = 1 AND pay1.Type = pt.ID) AS PaymentType, " &
                                     "p.Code AS PartnerCode, p.Company AS PartnerName, p.City AS PartnerCity, p.Address AS PartnerAddress, p.MOL AS PartnerContactName, p.Bulstat AS PartnerTaxID, " &
                                     "p.TaxNo AS PartnerVATID,pg.name as PartnerGroup,Currencies.Currency as Currency,o.CurrencyRate as CurrencyRate,ob.Name as ObjectName, o.Note AS OperationDescription " &
                                     "FROM ((((((SELECT OperType, Acct,CurrencyRate,CurrencyID, [Date], PartnerID, ObjectID, [Note] FROM operations GROUP BY OperType, Acct, [Date], PartnerID,CurrencyID ,ObjectID,CurrencyRate, [Note]) o " &
                                     "LEFT JOIN documents d ON (o.OperType = d.OperType AND o.Acct = d.Acct)) LEFT JOIN partners p ON o.PartnerID = p.ID) " &
                                     "LEFT JOIN PartnersGroups PG on abs(p.groupid)=abs(pg.id)) LEFT JOIN Currencies on o.CurrencyID=Currencies.id) " &
                                     "LEFT JOIN Objects ob on o.objectid=ob.id) WHERE o.Note not like '%Marked%' and ((o.OperType = 1 ) OR (o.OperType = 1 AND d.InvoiceNumber IS NULL) OR " &
                                     "(o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                     "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL ) OR " &
                                     "((o.OperType = 2 OR o.OperType = 16) ) OR " &
                                     "(o.OperType = 26 ) OR " &
                                     "(o.OperType = 27 )) " &
                                     "GROUP BY o.OperType, o.Acct, o.Date, o.Note, d.InvoiceNumber, d.InvoiceDate, d.OperType, p.Code, p.Company, p.City, p.Address, " &
                                     "p.MOL, p.Bulstat, p.TaxNo, d.OperType,pg.name, d.Acct,Currencies.currency,o.CurrencyRate,ob.Name")

            ' Columns 0 and 1 are OperType and Acct, so each header adds one OR term to each
            ' condition.
            For Each row As DataRow In ds.Tables(0).Rows
                ' This unaliased form feeds the UPDATE on operations; the o.-aliased
                ' ItemsCondition feeds the items and VAT queries.
                Condition &= "(opertype=" & row(0).ToString & " and acct=" & row(1).ToString & " )  or "
                ' Kept with its trailing OR, which the queries close with 1=0. With no documents
                ' the filter is (1=0) and returns no rows; with one document of type 2 and Acct 15
                ' it becomes ((o.OperType=2 AND o.Acct=15) OR 1=0).
                ItemsCondition &= "(o.OperType=" & row(0).ToString & " AND o.Acct=" & row(1).ToString & ") OR "
                count += 1
            Next

            If count > 0 Then
                ' Drops the final 'or ' (three characters) so the UPDATE's WHERE ends on a
                ' complete term, e.g. '(opertype=2 and acct=15 )  or ' becomes '(opertype=2 and
                ' acct=15 )  '.
                Condition = Left(Condition, Len(Condition) - 3)
            End If
        End If

        ' Filtered by the date range with AlternativeUnload, else by the documents the marking
        ' mode selected. The inner GROUP BY joins a document's lines of one good, date, prices and
        ' discount into one row with their summed quantity. Opertype and Acct must stay the
        ' first two columns, because WriteItemsToXML skips them.
        dtItems = GlobalData.WHPro.dbApp.ExecuteDataset("Select o.Opertype,o.Acct,g.Code as Good_Code,Qtty, o.PriceIn, o.PriceOut, o.Discount,o.VATIn,o.VATOut" &
                       " FROM (((SELECT GoodID, OperType, Acct, VATIn, VATOut, [Date], SUM(Qtty) AS Qtty, PriceIn, PriceOut, Discount FROM operations GROUP BY GoodID, OperType, Acct, VATIn, VATOut, [Date], PriceIn, PriceOut, Discount) o  " &
                      " LEFT JOIN documents d ON (o.OperType = d.OperType AND o.Acct = d.Acct) LEFT JOIN Goods g on o.GoodID=g.id) LEFT JOIN VATGroups VG on g.TaxGroup=vg.ID) " &
                       " WHERE " & If(AlternativeUnload, "((o.OperType = 1 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')  " &
                                        " OR (o.OperType = 1 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 26 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 27 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')) ", "(" & ItemsCondition & "1=0) ") &
                                         " GROUP BY o.GoodID, o.OperType, o.Acct, o.[Date],g.code,o.Qtty,o.PriceIn,o.PriceOut,o.Discount,o.VATIn,o.VATOut "
                                     ).Tables(0)

        ' Grouped per good, document, date and VAT rate, so there is not just one row per rate: a
        ' document with two goods at 20% gives two rows, and WriteVatsToXML writes each one as its
        ' own VatPercent_20 element. Opertype and Acct must stay the first two columns because the
        ' writer skips them, while VATValue is written as a child too.
        dtVATVat = GlobalData.WHPro.dbApp.ExecuteDataset("Select o.Opertype,o.Acct,Sum(o.Qtty*o.PriceIn-o.Qtty*o.VATIn*" & Cnt & ") as SumInWithoutVat, Sum(o.Qtty*o.VATIn) as SumVatIn, Sum(o.Qtty*o.PriceOut-o.Qtty*o.VATOut*" & Cnt & ") as SumOutWithoutVat,Sum(o.Qtty*o.VATOut) as SumVatOut,vg.VATValue " &
                         " FROM (((Select GoodID, OperType, Acct, VATIn, VATOut, [Date],SUM(Qtty) AS Qtty,PriceIn,PriceOut FROM operations GROUP BY GoodID, OperType, Acct, VATIn, VATOut,[Date], PriceIn, PriceOut) o " &
                         " LEFT JOIN documents d ON (o.OperType = d.OperType AND o.Acct = d.Acct) LEFT JOIN Goods g on o.GoodID=g.id) LEFT JOIN VATGroups VG on g.TaxGroup=vg.ID) " &
                         " WHERE " & If(AlternativeUnload, "((o.OperType = 1 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')  " &
                                        " OR (o.OperType = 1 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 34 AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceNumber IS NULL AND o.Date BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "((o.OperType = 2 OR o.OperType = 16) AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 26 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "') OR " &
                                        "(o.OperType = 27 AND d.InvoiceDate BETWEEN '" & StartDate.ToString("yyyy-MM-dd") & "' AND '" & EndDate.ToString("yyyy-MM-dd") & "')) ", "(" & ItemsCondition & "1=0) ") &
                                        " GROUP BY o.GoodID, o.OperType, o.Acct, o.[Date],vg.VATValue"
                                     ).Tables(0)

        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                ' These names are set on the DataSet, but WriteXML writes the literal names
                ' Telbebex and ExportData itself.
                ds.DataSetName = "Telbebex"
                ds.Tables(0).TableName = "ExportData"
                ' A single space stands in for missing or blank text values throughout the header
                ' rows.
                Dim NullValue = " "

                If ds.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In ds.Tables(0).Rows
                        ' A document with no invoice number gets DocumentType 2 and a blank
                        ' InvoiceNo; one with an invoice number gets 1.
                        If row("InvoiceNo") Is System.Convert.DBNull Then
                            row("DocumentType") = 2
                            row("InvoiceNo") = NullValue
                        Else
                            row("DocumentType") = 1
                        End If

                        ' Both dates become dd.MM.yyyy text, and a missing invoice date becomes
                        ' the blank placeholder.
                        row("StockReceiptDate") = CDate(row("StockReceiptDateDatabase")).ToString("dd.MM.yyyy")
                        If Not row("InvoiceDateDatabase") Is System.Convert.DBNull Then
                            row("InvoiceDate") = CDate(row("InvoiceDateDatabase")).ToString("dd.MM.yyyy")
                        Else
                            row("InvoiceDate") = NullValue
                        End If

                        ' Formats the remaining columns by data type. StockReceiptNoDatabase comes
                        ' before StockReceiptNo in column order, so the padded number is already
                        ' in place when the blank-text rule reaches StockReceiptNo. InvoiceNo and
                        ' InvoiceDate are skipped because they were set above. Columns of other
                        ' types, such as Decimal or Date, are left as they are.
                        For Each col As DataColumn In ds.Tables(0).Columns
                            Select Case col.ColumnName
                                Case "StockReceiptNoDatabase"
                                    ' Pads the document number to ten digits, so 123 becomes
                                    ' 0000000123; WriteXML later matches this text back to Acct as
                                    ' an Integer.
                                    row("StockReceiptNo") = Format(row(col), "0000000000")
                                Case "InvoiceNo", "InvoiceDate"
                                Case Else
                                    If col.DataType Is GetType(String) Then
                                        If row(col) Is System.Convert.DBNull Then
                                            row(col) = NullValue
                                        ElseIf CStr(row(col)).Trim = String.Empty Then
                                            row(col) = NullValue
                                        End If
                                    ElseIf col.DataType Is GetType(Double) Then
                                        If row(col) Is DBNull.Value Then
                                            ' Missing numeric totals, such as PaymentAmount for a
                                            ' document without Mode 1 payments, become 0.
                                            row(col) = 0
                                        Else
                                            ' Math.Round by default rounds halves to even, so
                                            ' 0.125 becomes 0.12 while 0.375 becomes 0.38.
                                            row(col) = Math.Round(CDbl(row(col)), 2)
                                        End If
                                    ElseIf col.DataType Is GetType(Integer) Then
                                        If row(col) Is DBNull.Value Then
                                            row(col) = 0
                                        Else
                                            row(col) = CInt(row(col))
                                        End If
                                    ElseIf col.DataType Is GetType(Long) Then
                                        If row(col) Is DBNull.Value Then
                                            row(col) = 0
                                        Else
                                            row(col) = CLng(row(col))
                                        End If
                                    End If
                            End Select
                        Next
                    Next
                End If

                ' The raw database columns are dropped only after every row has been formatted
                ' from them, so they do not appear in the XML.
                ds.Tables(0).Columns.Remove("StockReceiptNoDatabase")
                ds.Tables(0).Columns.Remove("StockReceiptDateDatabase")
                ds.Tables(0).Columns.Remove("InvoiceDateDatabase")

            End If
        End If

        ' With no documents nothing is written or marked, but the status message below is still
        ' set.
        If count > 0 Then
            Dim Hour = Now.Hour.ToString
            Dim Minute = Now.Minute.ToString
            Dim Second = Now.Second.ToString
            Dim Month = Today.Month.ToString
            Dim Day = Today.Day.ToString

            ' Each part is padded to two digits, e.g. 7 becomes 07, so the name reads
            ' WarehouseProExport_yyyyMMdd-HHmmss.xml.
            If Len(Hour) = 1 Then Hour = "0" + Hour
            If Len(Minute) = 1 Then Minute = "0" + Minute
            If Len(Second) = 1 Then Second = "0" + Second
            If Len(Month) = 1 Then Month = "0" + Month
            If Len(Day) = 1 Then Day = "0" + Day

            ' A backslash is always inserted between GlobalExchangeFolder and the file name.
            Dim FileName As String = GlobalExchangeFolder.ToString & "\WarehouseProExport_" & Today.Year.ToString & _
            Month.ToString & Day.ToString & "-" & _
            Hour.ToString & Minute.ToString & Second.ToString & ".xml"

            ' The file is finished before marking, so an exception while writing leaves the
            ' documents unmarked for the next run.
            WriteXML(FileName, ds, dtVATVat, dtItems)
            ' Prefixes 'Marked' to Note, which is what the NOT LIKE '%Marked%' filter above
            ' tests. Marking happens only once the file is written.
            If Not AlternativeUnload Then GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set note='Marked'+note where " & Condition & " ")
            ' Releases the header rows; the next export assigns ds afresh.
            ds = Nothing
            ServerActiveState = JalreTia.ServerActiveState.Started

        End If
        ' Reports the count even when it is zero.
        ServerMessage = "Successfull export " & count.ToString & " document(s) "

        ServerActiveState = JalreTia.ServerActiveState.Started
        ' Restarts the schedule; under start type None, StartWorking stops the timer again right
        ' after this returns.
        myTimer.Start()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Writes a standalone UTF-8 document: a Telbebex root with one ExportData element per header
    ''' row. Each column becomes a child element in column order, followed by that document's items
    ''' and VAT rows.
    ''' </summary>
    Private Sub WriteXML(ByVal FileName As String, ByVal ds As DataSet, ByVal dtVat As DataTable, ByVal dtItems As DataTable)


        ' Encoding.UTF8 starts the file with a byte order mark, and a file already at FileName is
        ' overwritten.
        Dim writer As XmlTextWriter = New XmlTextWriter(FileName, System.Text.Encoding.UTF8)
        Dim navigator As XmlWriterSettings = New XmlWriterSettings
        navigator.NewLineOnAttributes = True

        ' True writes standalone="yes" in the XML declaration; the indentation below is two spaces
        ' per nesting level.
        writer.WriteStartDocument(True)
        writer.Formatting = Formatting.Indented
        writer.Indentation = 2

        writer.WriteStartElement("Telbebex")

        For j As Integer = 0 To ds.Tables(0).Rows.Count - 1
            writer.WriteStartElement("ExportData")
            For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                writer.WriteStartElement(ds.Tables(0).Columns(i).ColumnName)
                ' WriteValue writes each value in its XML form, so a Double is written with a dot
                ' as decimal separator regardless of the current culture.
                writer.WriteValue(ds.Tables(0).Rows(j)(i))
                writer.WriteEndElement()
            Next

            ' StockReceiptNo is padded text here and converts to the Integer Acct parameter, so
            ' 0000000123 matches Acct 123; the argument order is Acct first, then OperType.
            WriteItemsToXML(writer, dtItems, ds.Tables(0).Rows(j).Item("StockReceiptNo"), ds.Tables(0).Rows(j).Item("StockReceiptType"))
            WriteVatsToXML(writer, dtVat, ds.Tables(0).Rows(j).Item("StockReceiptNo"), ds.Tables(0).Rows(j).Item("StockReceiptType"))

            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        writer.WriteEndDocument()
        writer.Close()
    End Sub

    ''' <summary>
    ''' Scans every item row for each header, so the work grows with header rows times item rows. An
    ''' OperationItems element is written even when the document has no items, and the columns from
    ''' index 2 on, Good_Code through VATOut, become its children.
    ''' </summary>
    Private Sub WriteItemsToXML(writer As XmlTextWriter, dtItems As DataTable, ByVal Acct As Integer, ByVal Opertype As Integer)
        writer.WriteStartElement("OperationItems")
        For i As Integer = 0 To dtItems.Rows.Count - 1
            If (dtItems.Rows(i)("Opertype") = Opertype And dtItems.Rows(i)("Acct") = Acct) Then

                writer.WriteStartElement("OperationItem")
                For j As Integer = 2 To dtItems.Columns.Count - 1
                    writer.WriteStartElement(dtItems.Columns(j).ColumnName)
                    writer.WriteValue(dtItems.Rows(i)(j))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()

            End If
        Next
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Uses the same matching as WriteItemsToXML; a Vats element is written for every document,
    ''' empty when no VAT rows match.
    ''' </summary>
    Private Sub WriteVatsToXML(writer As XmlTextWriter, dtVat As DataTable, ByVal Acct As Integer, ByVal Opertype As Integer)
        writer.WriteStartElement("Vats")
        For i As Integer = 0 To dtVat.Rows.Count - 1
            If (dtVat.Rows(i)("Opertype") = Opertype And dtVat.Rows(i)("Acct") = Acct) Then
                ' The element name carries the rate, e.g. VATValue 20 gives VatPercent_20;
                ' VATValue also appears as a child, because column 6 lies within the written
                ' range.
                writer.WriteStartElement("VatPercent_" & dtVat.Rows(i)("VatValue"))
                For j As Integer = 2 To dtVat.Columns.Count - 1
                    writer.WriteStartElement(dtVat.Columns(j).ColumnName)
                    writer.WriteValue(dtVat.Rows(i)(j))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
            End If
        Next
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes an empty element with the given name.
    ''' </summary>
    Private Sub createNode(ByVal FormatedString As String, ByVal writer As XmlTextWriter)
        writer.WriteStartElement(FormatedString)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes an attribute rather than an element, on the element currently open, so it must be
    ''' called before that element gets any content.
    ''' </summary>
    Private Sub AddElement(ByVal Element As String, ByVal Value As String, ByVal writer As XmlTextWriter)
        writer.WriteStartAttribute(Element)
        writer.WriteValue(Value)
        writer.WriteEndAttribute()
    End Sub

    ''' <summary>
    ''' Base StartWorking and the encoding lookup run before the Try, so a failure there reaches the
    ''' caller. The Started check makes a call while already running do nothing.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()

        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        Try
            If Not Started Then
                Started = True

                ' Reinitialises WHPro on every start, before the first export can query it.
                GlobalData.WHProInit(True)
                Try
                    Select Case StartTypeSendData
                        ' Exports once, synchronously within this call, then stops.
                        ' ExporttoWizCount restarts the timer as it finishes, so it is stopped
                        ' again here, and StopWorking then clears Started, which was set just
                        ' above.
                        Case StartTypes.None
                            ExporttoWizCount()
                            myTimer.Stop()
                            StopWorking()
                            ServerActiveState = JalreTia.ServerActiveState.Stopped
                            Return
                        Case StartTypes.Interval
                            ' Converts minutes to milliseconds, e.g. SendDataInterval 5 gives
                            ' 300000. The one-minute fallback is never taken here.
                            myTimer.Interval = If(StartTypeSendData = StartTypes.Interval, SendDataInterval * 60000, 60000)
                            myTimer.Enabled = True
                            myTimer.Start()
                        Case StartTypes.Time
                            ' Polls every second, and LastTickTime is reset so the first window
                            ' starts now.
                            myTimer.Interval = 1000
                            LastTickTime = Date.Now
                            myTimer.Enabled = True
                            myTimer.Start()

                        ' Covers DateAndTime and any other start type with the same one-second
                        ' polling; start types that the tick handler has no case for then do
                        ' nothing on each tick.
                        Case Else
                            myTimer.Interval = 1000
                            LastTickTime = Date.Now
                            myTimer.Enabled = True
                            myTimer.Start()
                    End Select

                    Logger.RegisterMessage(Me, "Started")

                    GC.Collect()
                Catch ex As Exception
                    Logger.RegisterMessage(Me, ex.Message)
                    ServerMessage = "Error:" & vbNewLine & ex.Message
                    myTimer.Stop()
                    StopWorking()
                    ServerActiveState = JalreTia.ServerActiveState.Stopped
                    ' Cleared after StopWorking so that a later StartWorking can run its set-up
                    ' again.
                    Started = False
                    Return
                End Try

                ' Reached only when the schedule was set up without error; start type None has
                ' already returned.
                ServerActiveState = JalreTia.ServerActiveState.Started
            End If
        Catch ex As Exception
            ' Logs the exception object itself, where the inner handler logs only its message.
            Logger.RegisterMessage(Me, ex)
            ServerActiveState = JalreTia.ServerActiveState.Stopped
            StopWorking()
            Started = False
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while Started, so further calls do nothing after the first; the timer is stopped
    ''' before the base shutdown, and any exception is rethrown unchanged.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Throw
        End Try
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Returns the constant type name rather than any instance details.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function


End Class
