' Runs each export plug-in against freshly seeded documents and checks what it writes. Each test
' builds a Sample, creates a server of the plug-in's type, sets its section through a lambda, runs
' the job while its message boxes are answered, and removes the server in a Finally block. It then
' reads the output from the test's own new folder. Expected values come from the Sample's prices:
' sale S1 of 2 x 12.00 and 1 x 6.00, with VAT of 2.00 and 1.00 per unit, gives 30 gross, 5 VAT and
' 25 net. The class sits in the shared collection, so the host fixture starts once and its tests
' run one after another.
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports JalreTia
Imports Xunit

''' <summary>
''' The export plug-ins 005, 006, 010, 038, 039, 040, 041, 042 and 043: each is made from its server section and its
''' job is run on the seeded documents; the test reads the file it writes.
''' </summary>
<Collection("VbExports")>
Public Class ExportTests

    ''' <summary>
    ''' The plug-ins write several files in code page 1251, so reading them with this encoding lets
    ''' the Cyrillic fields be compared as text.
    ''' </summary>
    Private Shared ReadOnly Cp1251 As Encoding = Encoding.GetEncoding(1251)

    ''' <summary>
    ''' Creates the server, runs its job and always removes it, even when the job throws. The server
    ''' is returned after removal so that tests can still read its state, message and folder.
    ''' </summary>
    Private Shared Function Run(type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        Dim server As DeviceServer = NewServer(type, settings)
        Try
            RunJob(server)
        Finally
            Remove(server)
        End Try
        Return server
    End Function

    ''' <summary>
    ''' Limits the export to the sample's two days and points it at the test's folder. A plug-in
    ''' that reads a range will then pick up S1, S2 and D1 and no documents from other tests.
    ''' </summary>
    Private Shared Sub Range(s As ServerSectionConfig, data As Sample, folder As String)
        s.StartDate = data.Day1
        s.EndDate = data.Day2
        s.GlobalExchangeFolder = folder
    End Sub

    ''' <summary>
    ''' Many output names carry the date of the run, not the dates of the documents, so the expected
    ''' file name is built from today's date in the same day.month.year form.
    ''' </summary>
    Private Shared Function Today() As String
        Return Date.Today.ToString("dd.MM.yyyy")
    End Function

    <Fact>
    Public Sub PrecizCX_WritesTheRangesOperationsPartnersAndDocumentsAsXml()
        Dim data As New Sample(), folder As String = NewFolder()
        ' RunJob is called directly rather than through Run because this test also needs the list
        ' of what the message boxes said.
        Dim server As DeviceServer = NewServer("WarehousePro Export To PrecizCX", Sub(s) Range(s, data, folder))
        Dim said As List(Of String)
        Try
            said = RunJob(server)
        Finally
            Remove(server)
        End Try

        Dim file As String = Path.Combine(folder, "ExportPrecizCX_" & Today() & ".XML")
        ' Single() requires exactly one message box, and that message must end with the path of
        ' the written file.
        Assert.EndsWith("\ExportPrecizCX_" & Today() & ".XML", said.Single())
        Dim xml As XDocument = XDocument.Load(file)
        Dim docs = xml.Root.Element("Documents").Elements("Documents").ToList()
        Dim s1 As XElement = docs.Single(Function(d) d.@InvoiceNumber = data.N1)
        ' DocumentSum is the net sum and TotalAmmount the gross one: 2 x 10 + 1 x 5 = 25 and 2 x
        ' 12 + 1 x 6 = 30. The type is 2 for a sale.
        Assert.Equal({"2", data.Day1.ToString("dd.MM.yyyy"), data.Partner1.ToString(), "25", "30"}, {s1.@DocType, s1.@Date, s1.@PartnerID, s1.@DocumentSum, s1.@TotalAmmount})
        Dim d1 As XElement = docs.Single(Function(d) d.@InvoiceNumber = data.N3)
        ' The delivery's 5 x 6.00 with VAT 1.00 per unit gives the same figures as S1: 25 net and
        ' 30 gross, with type 1.
        Assert.Equal({"1", "25", "30"}, {d1.@DocType, d1.@DocumentSum, d1.@TotalAmmount})
        ' Operation rows are matched by the Acct that NewDocument returned, and sorted by good
        ' code so that GA comes before GB whatever order the file uses.
        Dim lines = xml.Root.Element("Operations").Elements("Operations").Where(Function(o) o.@Acct = data.S1.ToString() AndAlso o.@DocType = "2").OrderBy(Function(o) o.@GoodCode).ToList()
        ' Price is the unit price without VAT: 12 - 2 = 10 and 6 - 1 = 5. The amounts are qtty
        ' times that price: 2 x 10 = 20 and 1 x 5 = 5.
        Assert.Equal({"GA" & data.T & "|2|10|20", "GB" & data.T & "|1|5|5"}, lines.Select(Function(o) o.@GoodCode & "|" & o.@Qtty & "|" & o.@Price & "|" & o.@AmmountExclVat))
        ' Partner2 appears in the partners list, so it is written even though it has no sale on
        ' day 1.
        Assert.Contains(xml.Root.Element("Partners").Elements("Partners"), Function(p) p.@Company = "Beta" & data.T AndAlso p.@Bulstat = "222" & data.T.Substring(0, 6))
    End Sub

    <Fact>
    Public Sub Tempo_WritesOnePipeLinePerSalesInvoice()
        Dim data As New Sample(), folder As String = NewFolder()
        ' A Cyrillic name, written in the machine's default encoding (UTF-8 under en_US.UTF-8).
        Scalar("UPDATE partners SET Code = ?, Company2 = ? WHERE ID = ?", "Бета" & data.T, "Бета" & data.T, data.Partner2)
        ' With PartnerIDField set to Code, the partner code column carries the Cyrillic code set
        ' just above, not the company name.
        Run("WarehousePro Export To Tempo", Sub(s)
                                                Range(s, data, folder)
                                                s.PartnerIDField = PartnerIDFields.Code
                                            End Sub)

        ' The file name carries both ends of the range, not today's date.
        Dim file As String = Path.Combine(folder, "ExportTempo_" & data.Day1.ToString("dd.MM.yyyy") & " - " & data.Day2.ToString("dd.MM.yyyy") & ".txt")
        ' The file is read as UTF-8, in line with the default-encoding comment above. The expected
        ' lines then include the Cyrillic code unchanged.
        Dim lines As String() = IO.File.ReadAllLines(file, Encoding.UTF8)
        ' Only the two sales are written, in number order, and the delivery D1 is left out. S2
        ' gives 3 x 6 = 18 gross, so 15 net and 3 VAT. The last field follows each sale's payment
        ' type: 1 for cash, 2 for bank.
        Assert.Equal({data.N1 & "|" & data.Day1.ToString("dd.MM.yyyy") & "|25|5|Alpha" & data.T & "|111" & data.T.Substring(0, 6) & "|BG111" & data.T.Substring(0, 6) & "|1|Alpha" & data.T & "|1|",
                      data.N2 & "|" & data.Day2.ToString("dd.MM.yyyy") & "|15|3|Бета" & data.T & "|222" & data.T.Substring(0, 6) & "|BG222" & data.T.Substring(0, 6) & "|1|Бета" & data.T & "|2|"}, lines)
    End Sub

    <Fact>
    Public Sub MegaSoft_WritesSalesWithDebitAndCreditNotesForTheObject()
        Dim data As New Sample(), folder As String = NewFolder()
        Run("WarehousePro Export To MegaSoft", Sub(s)
                                                   Range(s, data, folder)
                                                   ' The store name set here appears at the end of the
                                                   ' output file name.
                                                   s.ServerObject = "Main store"
                                                   s.OptionList1 = "Продажби, дебитни и кредитни известия;"
                                               End Sub)

        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "ExportMS_" & Today() & "_Main store.csv"), Cp1251)
        ' The second field follows the payment type in these expectations: T for S1, which is paid
        ' in cash, and P for S2, which is paid by bank. The amounts run gross, net, VAT: 30;25;5
        ' and 18;15;3.
        Assert.Equal({data.N1 & ";T;" & data.Day1.ToString("dd.MM.yyyy") & ";0;30;25;5;0;0;0;0;Alpha" & data.T & ";BG111" & data.T.Substring(0, 6) & ";",
                      data.N2 & ";P;" & data.Day2.ToString("dd.MM.yyyy") & ";0;18;15;3;0;0;0;0;Beta" & data.T & ";BG222" & data.T.Substring(0, 6) & ";"}, lines)
    End Sub

    <Fact>
    Public Sub MegaSoft_TheOtherMethodWritesSalesAndDeliveriesToTheirOwnFiles()
        Dim data As New Sample(), folder As String = NewFolder()
        ' A credit note with no invoice, paid in cash, takes back 1 x 12.00 (VAT 2.00) at the selling price.
        Dim note As Integer = CInt(Scalar("SELECT GREATEST(COALESCE(MAX(Acct), 0), (SELECT COALESCE(MAX(Acct), 0) FROM operations)) FROM documents")) + 1000
        ' The note's Acct is placed 1000 above the highest Acct in both documents and operations,
        ' so it cannot meet an existing document. It gets operations and a payment but no
        ' documents row.
        Insert("operations", "OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime",
               27, note, data.Good1, data.Partner1, 1, 1, 1, 1, 6, 12, 1, 2, 0, 1, 1, data.Day2, " ", 1, "", 0, 1, Date.Now)
        ' Mode and Sign are -1 and the amount is 12, the gross value of one unit of Good1. The
        ' payment type is 1, cash.
        Insert("payments", "Acct,OperType,PartnerID,Qtty,Mode,Sign,Date,UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate",
               note, 27, data.Partner1, 12, -1, -1, data.Day2, 1, 1, Date.Now, 1, "", data.Day2)
        Run("WarehousePro Export To MegaSoft", Sub(s)
                                                   Range(s, data, folder)
                                                   s.ServerObject = "Main store"
                                                   ' This option selects the second method, which
                                                   ' splits its output by kind into separate files.
                                                   s.OptionList1 = "Доставки, продажби и разплащания;"
                                               End Sub)

        Dim sales As String() = File.ReadAllLines(Path.Combine(folder, "ExportMSInvProd_" & Today() & "_Main store.csv"), Cp1251)
        Dim deliveries As String() = File.ReadAllLines(Path.Combine(folder, "ExportMSInvDost_" & Today() & "_Main store.csv"), Cp1251)
        ' The sales file has one line per sale line, not per invoice: two lines from S1 and one
        ' from S2 make 3.
        Assert.Equal(3, sales.Length)
        ' Compared with the first method, this line adds the good's qtty (3), name and code.
        Assert.Contains(data.N2 & ";P;" & data.Day2.ToString("dd.MM.yyyy") & ";0;18;15;3;3;0;Tea " & data.T & ";GB" & data.T & ";Beta" & data.T & ";BG222" & data.T.Substring(0, 6) & ";", sales)
        ' D1 is written to the deliveries file with the same gross, net and VAT figures as S1 (30,
        ' 25 and 5), followed by its qtty of 5.
        Assert.Equal({data.N3 & ";P;" & data.Day2.ToString("dd.MM.yyyy") & ";0;30;25;5;5;0;Coffee " & data.T & ";GA" & data.T & ";Beta" & data.T & ";BG222" & data.T.Substring(0, 6) & ";"}, deliveries)
        ' The second method does not write the first method's combined file.
        Assert.False(File.Exists(Path.Combine(folder, "ExportMS_" & Today() & "_Main store.csv")))
        ' The cash-sale receipts file carries the credit note with negative figures: qtty -1,
        ' gross -12, net -10 and VAT -2.
        Assert.Contains(File.ReadAllLines(Path.Combine(folder, "ExportMSReceiptsSaleCash_" & Today() & "_Main store.csv"), Cp1251),
                        Function(l) l.EndsWith(";0;-12;-10;-2;-1;0;Coffee " & data.T & ";GA" & data.T & ";Клиент в брой;999999991;"))
    End Sub

    <Fact>
    Public Sub DeltaPro_WritesCompaniesAndTheSalesAndPurchaseAccountings()
        Dim data As New Sample(), folder As String = NewFolder()
        Run("WarehousePro DeltaPro Export", Sub(s)
                                                Range(s, data, folder)
                                                ' StartTime makes the job export as soon as it is
                                                ' started. The next test covers the OnlyTime case.
                                                s.StartTypeGetData = StartTypes.StartTime
                                                s.OptionList = "Продажби+доставки;"
                                                s.OptionList1 = "Стандартен;"
                                                ' Catalog1 (ACC-A, ACC-B) names the goods accounts
                                                ' used for deliveries. Catalog2 (ACC-A-S, ACC-B-S)
                                                ' names those used for sales.
                                                s.GoodsIDField = GoodIDFields.Catalog1
                                                s.GoodsIDField1 = GoodIDFields.Catalog2
                                                s.StringOption0 = "411"
                                                s.StringOption1 = "401"
                                                s.StringOption2 = " "
                                                s.StringOption3 = "702"
                                                s.StringOption8 = "501"
                                                s.StringOption9 = "453"
                                            End Sub)

        ' The output file is named after the database, not after a date.
        Dim xml As XDocument = XDocument.Load(Path.Combine(folder, "ExportDeltaPro__" & Db.DatabaseName & ".xml"))
        Dim ns As XNamespace = "urn:Transfer"
        Assert.Contains(xml.Root.Element(ns + "Companies").Elements(ns + "Company"), Function(c) c.@Name = "Alpha" & data.T AndAlso c.@Bulstat = "111" & data.T.Substring(0, 6))
        Dim accountings = xml.Root.Element(ns + "Accountings").Elements(ns + "Accounting").ToList()
        ' Finds the one accounting entry for the document number and term, then joins its details
        ' as account=amount+direction. The details are sorted, so the order in the file does not
        ' matter.
        Dim details = Function(number As String, term As String) String.Join(" ", accountings.Single(Function(a) a.Element(ns + "Document").@Number = number AndAlso a.@Term = term).
                                                                     Element(ns + "AccountingDetails").Elements().Select(Function(d) d.@AccountNumber & "=" & d.@Amount & d.@Direction).OrderBy(Function(d) d))
        ' Sale S1 debits the account from StringOption1 with the gross 30.00 and credits
        ' StringOption9 with the VAT 5.00. Each good's Catalog2 account is credited with its net
        ' amount: 20.00 and 5.00.
        Assert.Equal("401=30.00Debit 453=5.00Credit ACC-A-S=20.00Credit ACC-B-S=5.00Credit", details(data.N1, "продажба"))
        ' Delivery D1 credits the StringOption0 account with 30 and debits StringOption8 with the
        ' VAT 5.00 and ACC-A, Good1's Catalog1, with the net 25. The expected amounts are compared
        ' exactly as written, so 30 and 30.00 must match the file.
        Assert.Equal("411=30Credit 501=5.00Debit ACC-A=25Debit", details(data.N3, "доставка на стоки"))
    End Sub

    <Fact>
    Public Sub DeltaPro_OnlyTimeExportsAtTheGetSidesTime()
        Dim data As New Sample(), folder As String = NewFolder()
        Dim server As DeviceServer = NewServer("WarehousePro DeltaPro Export", Sub(s)
                                                                                  Range(s, data, folder)
                                                                                  ' OnlyTime waits for TimeToGetData, set two seconds
                                                                                  ' ahead. The send time lies three hours in the past,
                                                                                  ' so only the get time can trigger the export.
                                                                                  s.StartTypeGetData = StartTypes.OnlyTime
                                                                                  s.TimeToGetData = Date.Now.AddSeconds(2)
                                                                                  s.TimeToSendData = Date.Now.AddHours(-3)
                                                                                  s.OptionList = "Продажби ;"
                                                                                  s.OptionList1 = "Стандартен;"
                                                                              End Sub)
        Try
            RunJob(server)
            ' The job leaves the server started and waiting, so the file does not exist yet when
            ' RunJob returns.
            Assert.True(server.Started)
            ' Keeps pumping until the file appears or the limit runs out. A False result means the
            ' timed export never ran.
            Assert.True(PumpUntil(Function() File.Exists(Path.Combine(folder, "ExportDeltaPro__" & Db.DatabaseName & ".xml")), 10))
            ' The export repeats the next day, so the server stays started.
            Assert.False(PumpUntil(Function() Not server.Started, 3))
        Finally
            ' Removing the server ends its wait for the next day's run.
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub PharmaStore_WritesTheInvoiceLinesTabSeparated()
        Dim data As New Sample(), folder As String = NewFolder()
        ' No range is set here. The invoice number in StringOption0 picks the single document to
        ' export.
        Dim server As DeviceServer = Run("WarehousePro Export To Pharma Store", Sub(s)
                                                                                     s.GlobalExchangeFolder = folder
                                                                                     s.StringOption0 = data.N1
                                                                                     s.ServerObject = "Main store"
                                                                                 End Sub)

        ' The output is named after the invoice number with the .S$$ extension.
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, data.N1 & ".S$$"), Encoding.Default)
        ' One line per invoice line, tab-separated. Qtty is followed by the measure and the unit
        ' price without VAT, 10 and 5 for S1, given twice.
        Assert.Equal({String.Join(vbTab, "GA" & data.T, "Coffee " & data.T, "2", "pcs", "10", "10", "", " ", "", "12"),
                      String.Join(vbTab, "GB" & data.T, "Tea " & data.T, "1", "pcs", "5", "5", "", " ", "", "12")}, lines)
        ' After a single export the server stops instead of staying started.
        Assert.Equal(ServerActiveState.Stopped, server.ServerActiveState)
    End Sub

    <Fact>
    Public Sub PharmaStore_AnUnknownInvoiceNumberWritesNoFileAndSaysSo()
        Dim folder As String = NewFolder()
        Dim server As DeviceServer = NewServer("WarehousePro Export To Pharma Store", Sub(s)
                                                                                         s.GlobalExchangeFolder = folder
                                                                                         ' Tag() makes the number unique, so no document can
                                                                                         ' match it.
                                                                                         s.StringOption0 = "NoSuch" & Tag()
                                                                                     End Sub)
        Dim said As List(Of String)
        Try
            said = RunJob(server)
        Finally
            Remove(server)
        End Try
        ' With no matching document nothing is written to the folder. Exactly one message box
        ' reports it, and the server stops with errors.
        Assert.Empty(Directory.GetFiles(folder))
        Assert.Single(said)
        Assert.Equal(ServerActiveState.StoppedWithErrors, server.ServerActiveState)
    End Sub

    <Fact>
    Public Sub Lanravio_WritesTheInvoiceLinesWithThePermitColumnInCp1251()
        Dim data As New Sample(), folder As String = NewFolder()
        Run("WarehousePro Export To Lanravio", Sub(s)
                                                   s.GlobalExchangeFolder = folder
                                                   s.StringOption0 = data.N2
                                                   s.ServerObject = "Main store"
                                                   ' Catalog1 fills the column that reads ACC-B for
                                                   ' Good2.
                                                   s.GoodsIDField = GoodIDFields.Catalog1
                                               End Sub)

        ' Unlike the export above, this one is read in code page 1251.
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, data.N2 & ".S$$"), Cp1251)
        ' No lot: the expiry date is written as 20000101.
        Assert.Equal({String.Join(vbTab, "GB" & data.T, "Tea " & data.T, "3", "pcs", "5", "5", "20000101", " ", "ACC-B", "")}, lines)
    End Sub

    ''' <summary>
    ''' Shared settings for the PlusMinus tests: the range, version 6, Catalog1 and Catalog2 as
    ''' goods identifiers, and four account strings.
    ''' </summary>
    Private Shared Sub PlusMinus6(s As ServerSectionConfig, data As Sample, folder As String)
        Range(s, data, folder)
        s.OptionList = "Версия 6;"
        s.GoodsIDField = GoodIDFields.Catalog1
        s.GoodsIDField1 = GoodIDFields.Catalog2
        s.StringOption0 = "401/1"
        s.StringOption1 = "411"
        s.StringOption2 = "602"
        s.StringOption3 = "702"
    End Sub

    <Fact>
    Public Sub PlusMinus_Version6_WritesThePartnerParametersAndTheTransferFile()
        Dim data As New Sample(), folder As String = NewFolder()
        ' A sale whose partner is no longer there.
        Dim lost As String = (CLng(data.N3) + 1).ToString("0000000000")
        ' Partner ID 999999 is not inserted by the sample, so this sale points at a partner row
        ' that is not there.
        data.NewDocument(2, lost, data.Day2, 999999, 1, {data.Good1, 1, 12, 2})
        Run("WarehousePro Export To PlusMinus", Sub(s) PlusMinus6(s, data, folder))

        Dim partners As String() = File.ReadAllLines(Path.Combine(folder, "PartnerParams.txt"), Cp1251)
        ' The partner parameters file writes company names in upper case. Partner1 is listed under
        ' one group with its Bulstat, and Partner2 under the other with its VAT number, the
        ' BG-prefixed TaxNo.
        Assert.Contains("КЛИЕНТИ\ALPHA" & data.T & "\ПАРАМЕТРИ\БУЛСТАТ\111" & data.T.Substring(0, 6), partners)
        Assert.Contains("ДОСТАВЧИЦИ\BETA" & data.T & "\ПАРАМЕТРИ\ИНДДС\BG222" & data.T.Substring(0, 6), partners)
        ' The transfer file name carries the range's end day, Day2.
        Dim transfer As String() = File.ReadAllLines(Path.Combine(folder, "PMExport" & data.Day2.ToString("dd.MM.yyyy") & ".txt"), Cp1251)
        Assert.Equal("DEMO COMPANY LTD", transfer(0))
        ' The third line holds the start of the range, and the end of the range appears somewhere
        ' in the file.
        Assert.Equal(data.Day1.ToString("yyyyMMdd"), transfer(2))
        Assert.Contains(data.Day2.ToString("yyyyMMdd"), transfer)
        ' The document number is written as a number, so CLng drops the leading zeros of the
        ' ten-digit invoice number. 30 is S1's gross total.
        Assert.Contains("20" & vbTab & "Import" & vbTab & "01" & vbTab & "1" & vbTab & "00:00:00" & vbTab & data.Day1.ToString("yyyyMMdd") & vbTab & "5" & vbTab & CLng(data.N1) & vbTab & "-ФЕ" & vbTab &
                        "КЛИЕНТИ:Alpha" & data.T & vbTab & "0" & vbTab & "Recipient " & data.N1 & vbTab & "30" & vbTab & "1" & vbTab & "FALSE" & vbTab & "TRUE" & vbTab, transfer)
        Assert.Contains("Main store" & vbTab & "1" & vbTab & "СТОКИ:Coffee " & data.T & vbTab & "1" & vbTab & "5" & vbTab & "5" & vbTab, transfer)
        ' The supplier account is written as it was set.
        Assert.Contains(transfer, Function(l) l.Contains(vbTab & "401/1" & vbTab & CLng(data.N3) & vbTab))
        ' The sale without a partner is written with an empty partner field.
        Assert.Contains(transfer, Function(l) l.Contains(vbTab & CLng(lost) & vbTab & "-ФЕ" & vbTab & vbTab))
    End Sub

    <Fact>
    Public Sub PlusMinus_AFolderThatIsNotThereShowsTheFailureNotSuccess()
        Dim data As New Sample()
        ' NewFolder creates its folder, but the "gone" subfolder is never created, so the export
        ' has nowhere to write.
        Dim server As DeviceServer = NewServer("WarehousePro Export To PlusMinus", Sub(s) PlusMinus6(s, data, Path.Combine(NewFolder(), "gone")))
        Dim said As List(Of String)
        Try
            said = RunJob(server)
        Finally
            Remove(server)
        End Try
        ' No message box is shown. The failure is reported only through the server message.
        Assert.Empty(said)
        Assert.StartsWith("Настъпила е грешка", server.ServerMessage)
    End Sub

    <Fact>
    Public Sub PlusMinus_AnUnknownVersionExportsNothing()
        Dim folder As String = NewFolder()
        ' Only the folder and an unsupported version are set. The export refuses before reading
        ' any range.
        Dim server As DeviceServer = Run("WarehousePro Export To PlusMinus", Sub(s)
                                                                                 s.GlobalExchangeFolder = folder
                                                                                 s.OptionList = "Версия 7;"
                                                                             End Sub)
        ' No file is written, and the message reports that the export type is not valid.
        Assert.Empty(Directory.GetFiles(folder))
        Assert.Equal("Невалиден избор на тип експорт", server.ServerMessage)
    End Sub

    <Fact>
    Public Sub SantaAccount_WritesTheCashAndTheBankPaymentFiles()
        Dim data As New Sample(), folder As String = NewFolder()
        Run("WarehousePro Export To Santa Account", Sub(s) Range(s, data, folder))

        ' Both file names carry the range with underscores, not dots, in the dates.
        Dim period As String = data.Day1.ToString("dd_MM_yyyy") & " - " & data.Day2.ToString("dd_MM_yyyy")
        ' The cash file holds only S1, the cash sale, with net 25 and VAT 5. The delivery appears
        ' in neither file.
        Assert.Equal({"1;" & data.N1 & ";" & data.Day1.ToString("dd/MM/yyyy") & ";2;BG111" & data.T.Substring(0, 6) & ";Alpha" & data.T & ";25;5;"},
                     File.ReadAllLines(Path.Combine(folder, "Export_SantaAccount_CashPayments_" & period & ".TXT"), Cp1251))
        ' The bank file holds only S2, with net 15 and VAT 3.
        Assert.Equal({"1;" & data.N2 & ";" & data.Day2.ToString("dd/MM/yyyy") & ";2;BG222" & data.T.Substring(0, 6) & ";Beta" & data.T & ";15;3;"},
                     File.ReadAllLines(Path.Combine(folder, "Export_SantaAccount_BankPayments_" & period & ".TXT"), Cp1251))
    End Sub

    <Fact>
    Public Sub SantaAccount_NoDocumentsInTheRangeGiveEmptyFiles()
        Dim folder As String = NewFolder()
        ' Sample days fall between 1950 and about 1991, so no seeded document lies on this day.
        Dim day As New Date(1901, 1, 1)
        Run("WarehousePro Export To Santa Account", Sub(s)
                                                        s.StartDate = day
                                                        s.EndDate = day
                                                        s.GlobalExchangeFolder = folder
                                                    End Sub)
        ' Both payment files are still created, even with nothing to export: two files, each zero
        ' bytes long.
        Assert.Equal(2, Directory.GetFiles(folder).Length)
        Assert.All(Directory.GetFiles(folder), Sub(f) Assert.Equal(0L, New FileInfo(f).Length))
    End Sub

    ''' <summary>One WizCount export of the sample's range into the folder.</summary>
    Private Shared Function WizCount(data As Sample, folder As String) As DeviceServer
        ' The send start type is None, and the server is started through the manager instead of
        ' RunJob, so no message boxes are answered here.
        Dim server As DeviceServer = NewServer("WarehousePro Export To WizCount", Sub(s)
                                                                                     Range(s, data, folder)
                                                                                     s.StartTypeSendData = StartTypes.None
                                                                                 End Sub)
        Try
            ' No licence is asked for: the program's own start runs it.
            GlobalData.ServerManager.StartServer(server.ServerId)
        Finally
            ' The server is removed even if starting it fails. It is returned afterwards so that
            ' callers can read its folder and message.
            Remove(server)
        End Try
        Return server
    End Function

    <Fact>
    Public Sub WizCount_ExportsTheUnmarkedDocumentsThenMarksThemSoTheyGoOutOnce()
        Dim data As New Sample(), folder As String = NewFolder()
        ' Documents on other days, not yet marked, go out too.
        Dim other As New Sample()
        ' A sale with the same line twice.
        Dim twice As String = (CLng(other.N3) + 1).ToString("0000000000")
        ' Two identical lines in one sale check that both are kept and not merged into one or
        ' dropped.
        data.NewDocument(2, twice, data.Day1, data.Partner1, 1, {data.Good1, 1, 12, 2}, {data.Good1, 1, 12, 2})
        WizCount(data, folder)

        ' The file name is only known by its prefix, and Single() requires exactly one export
        ' file.
        Dim file As String = Directory.GetFiles(folder, "WarehouseProExport_*.xml").Single()
        Dim xml As XDocument = XDocument.Load(file)
        Dim s1 As XElement = xml.Root.Elements("ExportData").Single(Function(e) e.Element("InvoiceNo").Value = data.N1)
        Assert.Equal({"2", data.Day1.ToString("dd.MM.yyyy"), "Alpha" & data.T}, {s1.Element("StockReceiptType").Value, s1.Element("InvoiceDate").Value, s1.Element("PartnerName").Value})
        ' Exported operations get the Note "Marked", where NewDocument wrote "". MIN is "Marked"
        ' only if every line of S1 was marked, because a single "" left behind would sort first.
        Assert.Equal("Marked", CStr(Scalar("SELECT MIN(Note) FROM operations WHERE OperType = 2 AND Acct = ?", data.S1)))
        Assert.Equal("Marked", CStr(Scalar("SELECT MIN(Note) FROM operations WHERE OperType = 1 AND Acct = ?", data.D1)))
        ' Unlike the other exports, this one writes prices and VAT with VAT included, per unit: 12
        ' and 2 for GA, 6 and 1 for GB.
        Assert.Equal({"GA" & data.T & "|2|12|2", "GB" & data.T & "|1|6|1"}, s1.Element("OperationItems").Elements().Select(Function(i) i.Element("Good_Code").Value & "|" & i.Element("Qtty").Value & "|" & i.Element("PriceOut").Value & "|" & i.Element("VATOut").Value))
        ' The VAT of each line counts every unit: 2 x 2 + 1 x 1.
        Assert.Equal(5.0, s1.Element("Vats").Elements().Sum(Function(v) CDbl(v.Element("SumVatOut").Value)))
        ' The other sample lies outside the range but is still exported with both of its S1 lines.
        Dim o1 As XElement = xml.Root.Elements("ExportData").Single(Function(e) e.Element("InvoiceNo").Value = other.N1)
        Assert.Equal(2, o1.Element("OperationItems").Elements().Count())
        Dim w As XElement = xml.Root.Elements("ExportData").Single(Function(e) e.Element("InvoiceNo").Value = twice)
        ' Two lines of 1 x Good1 give a qtty of 2, and VAT of 2 x 2 = 4.
        Assert.Equal({2.0, 4.0}, {w.Element("OperationItems").Elements().Sum(Function(i) CDbl(i.Element("Qtty").Value)), w.Element("Vats").Elements().Sum(Function(v) CDbl(v.Element("SumVatOut").Value))})

        ' A second run finds nothing new: no file, and it says so.
        Dim again As DeviceServer = WizCount(data, NewFolder())
        ' The first run marked every unmarked document, so a second run into a fresh folder finds
        ' none. This holds because the tests of this collection run one after another.
        Assert.Empty(Directory.GetFiles(again.GlobalExchangeFolder))
        Assert.Equal("Successfull export 0 document(s) ", again.ServerMessage)
    End Sub

    <Fact>
    Public Sub WizCount_AFileThatIsNotWrittenLeavesTheDocumentsUnmarked()
        Dim data As New Sample()
        ' The missing subfolder makes writing the file fail.
        Dim server As DeviceServer = WizCount(data, Path.Combine(NewFolder(), "gone"))
        Assert.StartsWith("Error:", server.ServerMessage)
        ' Marking happens only after the file is written. When writing fails, S1's Note stays the
        ' empty string NewDocument gave it.
        Assert.Equal("", CStr(Scalar("SELECT MIN(Note) FROM operations WHERE OperType = 2 AND Acct = ?", data.S1)))
    End Sub

    <Fact>
    Public Sub WorkFlow_Version1_WritesEachInvoiceWithItsLines()
        Dim data As New Sample(), folder As String = NewFolder()
        ' Prices without VAT, so that the totals with VAT add it.
        Dim vatPrice As Boolean = GlobalData.WHPro.config.VATPrice
        ' The setting is global, so it is restored in Finally to keep other tests working with
        ' prices that include VAT.
        GlobalData.WHPro.config.VATPrice = False
        Try
            Run("WarehousePro Export To WorkFlow", Sub(s)
                                                       Range(s, data, folder)
                                                       s.OptionList = "Версия 1;"
                                                   End Sub)
        Finally
            GlobalData.WHPro.config.VATPrice = vatPrice
        End Try

        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "ExportWF_" & Today() & ".txt"), Cp1251)
        ' Finds D1's header line. On failure, the whole file is printed in the assertion message.
        Dim i As Integer = Array.FindIndex(lines, Function(l) l.StartsWith(data.N3 & vbTab))
        Assert.True(i >= 0, String.Join(vbLf, lines))
        ' A delivery's total with VAT adds its own VAT (VATIn), not the sale's.
        Assert.StartsWith(data.N3 & vbTab & "1" & vbTab & data.N3 & vbTab & data.Day2.ToString("dd.MM.yyyy") & vbTab & "30" & vbTab & "5" & vbTab & "35" & vbTab, lines(i))
        ' The line right after the header is D1's only line: type 2, amount 30 and the good's
        ' name.
        Assert.StartsWith(data.N3 & vbTab & "2" & vbTab & "30" & vbTab & "Coffee " & data.T, lines(i + 1))
    End Sub

    <Fact>
    Public Sub WorkFlow_Version2_WritesEachHeaderWithItsOwnLines()
        Dim data As New Sample(), folder As String = NewFolder()
        ' A credit note (38) numbered before the range's other documents.
        Dim credit As String = (CLng(data.N1) - 1).ToString("0000000000")
        ' Operation type 38 with the number just below N1, so the credit note comes first in
        ' number order within the range.
        data.NewDocument(38, credit, data.Day1, data.Partner2, 1, {data.Good2, 1, 6, 1})
        Run("WarehousePro Export To WorkFlow", Sub(s)
                                                   Range(s, data, folder)
                                                   s.OptionList = "Версия 2 - 2014;"
                                               End Sub)

        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "ExportWF_" & Today() & ".txt"), Cp1251)
        For Each number In {credit, data.N1}
            ' A header line starts with "F" and has the document number in column 9, counting from
            ' 0.
            Dim i As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("F" & vbTab) AndAlso l.Split(CChar(vbTab))(9) = number)
            Assert.True(i >= 0, String.Join(vbLf, lines))
            ' The line right after each header must carry the same number in column 2, so every
            ' header is followed by its own line and not by the other document's.
            Assert.Equal(number, lines(i + 1).Split(CChar(vbTab))(2))
        Next
    End Sub

End Class
