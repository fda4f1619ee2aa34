' Runs six document jobs end to end. Each test seeds its own rows, builds a server of one job type
' with settings set in a lambda, starts it, removes it, and then reads back operations, payments,
' notes, files, message boxes or the server message. Data is kept apart by a random tag or a
' random past day, not by cleanup. Rows left by other tests can therefore share the tables, so
' most assertions filter by partner, account, day or tag. Tests that print point UC_PRINT_FOLDER
' at a fresh folder and clear it in a Finally block.
Imports System.IO
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

''' <summary>007 Monthly Fees, 012 Automatic Transfers, 014 Delete Exported Period, 015 Orders Received,
''' 037 Deleted Documents Trace, 046 Merge Operations.</summary>
<Collection("VbJobs")>
Public Class DocumentJobsTests

    ''' <summary>
    ''' One generator is shared by every call to PastDay in the class, so successive calls in one
    ''' run draw different days from a single sequence.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    ''' <summary>A day long past that no other run of these tests uses.</summary>
    Private Shared Function PastDay() As Date
        ' Next(0, 6000) yields 0 to 5999, so the day falls between 1 Jan 2001 (for 0) and 5 Jun
        ' 2017 (for 5999).
        Return New Date(2001, 1, 1).AddDays(Rnd.Next(0, 6000))
    End Function

    Private Shared Function InstallFolder() As String
        ' The root under which the tests read Resources, Documents and UsersReports after the jobs
        ' have written there.
        Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Telbebex\Warehouse Pro", "Install Path", ""))
    End Function

    Private Shared Function NewPartnersGroup(name As String, code As String) As Integer
        ' Gives back whatever Insert returns for the new row; the fee test still looks the group
        ' ID up by name before using it.
        Return Insert("partnersgroups", "Code,Name", code, name)
    End Function

    Private Shared Function FeeGood() As String
        ' The code is 100 plus the current month, for example 103 in March. The good is created
        ' only when no good has that code, so every fee test in the same month reuses one good.
        Dim code As String = (100 + Date.Now.Month).ToString()
        If CInt(Scalar("SELECT COUNT(*) FROM goods WHERE Code = ?", code)) = 0 Then NewGood(code, 1, 0)
        Return code
    End Function

    ''' <summary>
    ''' Builds a fresh server on each call. The fee test needs a new one for every start, because
    ''' each server is removed after it runs.
    ''' </summary>
    Private Shared Function FeesServer(group As String) As DeviceServer
        Return NewServer("WarehousePro Monthly Fees", Sub(s)
                                                          s.ServerObject = "Main store"
                                                          s.PartnersGroupsList = group
                                                      End Sub)
    End Function

    ''' <summary>
    ''' On the Warehouse Pro install folder as stubs/whpro-env.sh lays it (the CI run's is fresh): the first start
    ''' relabels its dictionary, the next bills, and a start later in the month bills nobody again.
    ''' </summary>
    <Fact>
    Public Sub MonthlyFees_PatchesTheDictionaryThenBillsEachActivePartnerOnce()
        Dim t As String = Tag()
        Dim resources As String = Path.Combine(InstallFolder(), "Resources")
        Dim code As String = FeeGood()
        Dim group As String = "Fees" & t
        ' The group code is "F" plus the first two characters of the tag, which keeps it short
        ' while varying between runs.
        NewPartnersGroup(group, "F" & t.Substring(0, 2))
        Dim groupId As Integer = CInt(Scalar("SELECT ID FROM partnersgroups WHERE Name = ?", group))
        ' The third argument is a "first/second" price pair. The type-0 partner is expected to be
        ' billed 120 and the type-1 partner 90.
        Dim first As Integer = NewPartner("FeeA" & t, groupId, "120/150", 0), second As Integer = NewPartner("FeeB" & t, groupId, "60/90", 1)
        ' A second partner of the same name is billed on its own.
        Dim twin As Integer = NewPartner("FeeA" & t, groupId, "30/40", 0)

        ' The first start relabels the dictionary and stops, asking for a restart.
        Dim server As DeviceServer = FeesServer(group)
        ' The first start must raise exactly one message box. It is answered Yes, and the job
        ' stops after relabelling.
        Using boxes As New BoxAnswerer(DialogResult.Yes)
            server.StartWorking()
            Assert.Single(boxes.Said)
        End Using
        ' Removing the server before the next FeesServer call leaves only one fee server at a
        ' time.
        Remove(server)
        ' Assert.Contains on a string array matches whole lines. The leading space in the second
        ' expected label is therefore part of the check. The _original file must still hold the
        ' label that the working dictionary lost, which shows the old file was kept before it was
        ' rewritten.
        Dim labels As String() = File.ReadAllLines(Path.Combine(resources, "Dictionary.bg.xml"))
        Assert.Contains("<value>Първа цена/втора цена</value>", labels)
        Assert.Contains(" <value>Партньорът е активен</value>", labels)
        Assert.DoesNotContain("<value>Карта №</value>", labels)
        Assert.Contains("<value>Карта №</value>", File.ReadAllLines(Path.Combine(resources, "Dictionary.bg_original.xml")))
        ' The first start must also place an invoice report and a user report in the install
        ' folder.
        Assert.True(File.Exists(Path.Combine(InstallFolder(), "Documents", "InvoiceClassic.rpt")))
        Assert.True(File.Exists(Path.Combine(InstallFolder(), "UsersReports", "PartnersStatus.mur")))

        ' After the restart it bills: the first price of "first/second" for type 0, the second for type 1 (prices with
        ' VAT); started again, it finds both billed this month.
        For run As Integer = 1 To 2
            ' Two starts in turn: the first bills, and the second must add nothing. Assert.Single
            ' on each partner's sale below catches a second bill.
            server = FeesServer(group)
            Using boxes As New BoxAnswerer(DialogResult.Yes)
                server.StartWorking()
            End Using
            Remove(server)
        Next
        ' The expected prices are 120 from "120/150" (type 0), 90 from "60/90" (type 1) and 30
        ' from "30/40". The twin's 30 shows that a same-name partner is priced from its own row.
        For Each p In {New Object() {first, 120.0}, New Object() {second, 90.0}, New Object() {twin, 30.0}}
            Dim sale As DataRow() = Rows("SELECT o.Acct, o.PriceOut, o.Qtty FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE o.OperType = 2 AND o.PartnerID = ? AND g.Code = ?", p(0), code)
            Assert.Single(sale)
            Assert.Equal(CDbl(p(1)), CDbl(sale(0)("PriceOut")))
            ' The payment written with the sale's account must end 30 days after today, whatever
            ' time of day it was stored.
            Assert.Equal(Date.Today.AddDays(30), CDate(Scalar("SELECT MAX(EndDate) FROM payments WHERE OperType = 2 AND Acct = ?", sale(0)("Acct"))).Date)
        Next
    End Sub

    <Fact>
    Public Sub AutomaticTransfers_TurnsAnOrderIntoASaleOfTheStockedLinesAndPrintsIt()
        Dim t As String = Tag()
        Dim printed As String = NewFolder()
        ' The print folder is set in the environment before the server starts, so the printed
        ' pages land in this test's own empty folder.
        Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", printed)
        Dim partner As Integer = NewPartner("Ord" & t, 1)
        Dim stocked As Integer = NewGood("TRA" & t, 1, 1), scarce As Integer = NewGood("TRB" & t, 1, 1)
        For Each g In {stocked, scarce}
            ' Both goods receive a delivery of 10. The order then asks for 4 of one and 20 of the
            ' other, so only the first line fits the stock.
            NewOperation(1, NewAcct(1), g, 1, 1, 10, 1, 1, 0, Date.Today)
        Next
        Dim order As Integer = NewAcct(19)
        NewOperation(19, order, stocked, partner, 1, 4, 0, 1, 2, Date.Today)
        NewOperation(19, order, scarce, partner, 1, 20, 0, 1, 2, Date.Today)
        ' An order of nothing the store can serve waits for its stock.
        Dim waiting As Integer = NewPartner("Owt" & t, 1), unserved As Integer = order + 1
        ' This order asks only for the good that cannot be served, so it must come out with no
        ' sale and no mark.
        NewOperation(19, unserved, scarce, waiting, 1, 20, 0, 1, 2, Date.Today)
        Dim server As DeviceServer = NewServer("WarehousePro Automatic Transfers", Sub(s)
                                                                                       s.StartTypeGetData = StartTypes.OnRequest
                                                                                       s.DocumentType = MIOperation.SaleOrder
                                                                                       s.OptionList = "Sale;"
                                                                                       s.AlternativeUnload = True
                                                                                       s.ServerObject = "Main store"
                                                                                   End Sub)
        ' The environment variable is cleared and the server removed even if the start throws, so
        ' a failure here does not leak the folder into later tests.
        Try
            server.StartWorking()
        Finally
            Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", Nothing)
            Remove(server)
        End Try

        ' Only the line the store can serve (10 in stock for 4 ordered) goes into the sale.
        Dim sale As DataRow() = Rows("SELECT Acct, GoodID, Qtty FROM operations WHERE OperType = 2 AND PartnerID = ?", partner)
        Assert.Single(sale)
        Assert.Equal(stocked, CInt(sale(0)("GoodID")))
        Assert.Equal(4.0, CDbl(sale(0)("Qtty")))
        ' Both lines of the turned order carry the Transfers marker, including the 20-unit line
        ' that was not sold. The count is therefore 2, not 1.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Acct = ? AND Note LIKE '%Processed:Transfers;%'", order)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND PartnerID = ?", waiting)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Acct = ? AND Note LIKE '%Processed:Transfers;%'", unserved)))
        ' Orders other tests left are turned and printed too; this order's page is the one with its goods.
        Dim page As String = Directory.GetFiles(printed, "PrintDocEN_*.txt").Select(Function(f) File.ReadAllText(f)).Single(Function(p) p.Contains("TRA" & t))
        Assert.Contains("Report: PrintDocEN.rpt", page)
        Assert.DoesNotContain("TRB" & t, page)
    End Sub

    ''' <summary>An order from the transfer's own target is left as it is; the order after it is turned.</summary>
    <Fact>
    Public Sub AutomaticTransfers_SkipsAnOrderFromTheTargetAndTurnsTheNext()
        Dim t As String = Tag()
        ' Adds a new object so that the two orders below can differ by object.
        Dim branch As Integer = Insert("objects", "Code,Name,Name2,PriceGroup,IsVeryUsed,GroupID,Deleted", "B" & t.Substring(0, 4), "Branch " & t, "Branch " & t, 1, -1, 1, 0)
        Dim partner As Integer = NewPartner("Trf" & t, 1)
        Dim good As Integer = NewGood("TRT" & t, 1, 1)
        Dim own As Integer = NewAcct(19), other As Integer = own + 1
        ' The two orders differ only in object (1 against the new branch) and quantity. The
        ' assertions expect the object-1 order to be left unmarked and the branch order to be
        ' marked.
        NewOperation(19, own, good, partner, 1, 1, 0, 1, 2, Date.Today)
        NewOperation(19, other, good, partner, branch, 2, 0, 1, 2, Date.Today)
        Dim server As DeviceServer = NewServer("WarehousePro Automatic Transfers", Sub(s)
                                                                                       s.StartTypeGetData = StartTypes.OnRequest
                                                                                       s.DocumentType = MIOperation.SaleOrder
                                                                                       s.OptionList = "Transfer;"
                                                                                       s.ServerObject = "Main store"
                                                                                   End Sub)
        Try
            server.StartWorking()
        Finally
            Remove(server)
        End Try

        Dim marked As String = "SELECT COUNT(*) FROM operations WHERE OperType = 19 AND Acct = ? AND Note LIKE '%Processed:Transfers;%'"
        Assert.Equal(0, CInt(Scalar(marked, own)))
        Assert.Equal(1, CInt(Scalar(marked, other)))
    End Sub

    ''' <summary>
    ''' The period covers three days, from the given day to day + 2 inclusive. AlternativeUnload
    ''' switches the job from stripping the marker to adding it.
    ''' </summary>
    Private Shared Function ExportedPeriodServer(options As String, mark As Boolean, from As Date) As DeviceServer
        Return NewServer("WarehousePro Delete Exported Period", Sub(s)
                                                                    s.StartTypeSendData = StartTypes.EventExport
                                                                    s.OptionList = options
                                                                    s.AlternativeUnload = mark
                                                                    s.StartDate = from
                                                                    s.EndDate = from.AddDays(2)
                                                                End Sub)
    End Function

    Private Shared Function Notes(ids As Integer()) As String()
        ' Notes are read one by one, in the order of the IDs passed, so the assertions can compare
        ' arrays by position.
        Return ids.Select(Function(id) CStr(Scalar("SELECT Note FROM operations WHERE ID = ?", id))).ToArray()
    End Function

    <Fact>
    Public Sub DeleteExportedPeriod_StripsTheExchangesMarkerFromTheSalesOfThePeriod()
        Dim day As Date = PastDay()
        ' The four sales fall on day, day + 1, day + 2 and day + 3, so only the first three are
        ' inside the period.
        Dim ids As Integer() = {NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day, "ProcessedGetti; first"),
                                NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day.AddDays(1), "second ProcessedGetti;"),
                                NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day.AddDays(2), "ProcessedDisco;"),
                                NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day.AddDays(3), "ProcessedGetti; later")}
        Dim server As DeviceServer = ExportedPeriodServer("Getti;", False, day)
        server.StartWorking()
        Remove(server)
        ' "ProcessedGetti;" is removed wherever it stands: "ProcessedGetti; first" becomes "
        ' first". The Disco marker is another exchange's and stays. The day + 3 note is outside
        ' the period, so only 2 rows change.
        Assert.Equal({" first", "second ", "ProcessedDisco;", "ProcessedGetti; later"}, Notes(ids))
        Assert.Equal("2 row(s)", server.ServerMessage)

        ' Marking the period instead puts the marker back in front of the notes that lack it.
        server = ExportedPeriodServer("Getti;", True, day)
        server.StartWorking()
        Remove(server)
        ' The marker is put back as a "ProcessedGetti; " prefix. " first" therefore becomes
        ' "ProcessedGetti;  first" with two spaces. The Disco note gains the prefix too. The day +
        ' 3 note is still outside the period.
        Assert.Equal({"ProcessedGetti;  first", "ProcessedGetti; second ", "ProcessedGetti; ProcessedDisco;", "ProcessedGetti; later"}, Notes(ids))
    End Sub

    <Fact>
    Public Sub DeleteExportedPeriod_WithNoExchangeChosenOnlyTellsTheLongestNote()
        Dim day As Date = PastDay()
        Dim ids As Integer() = {NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day, "ProcessedGetti; 12345"),
                                NewOperation(2, NewAcct(2), 1, 1, 1, 1, -1, 1, 2, day.AddDays(1), "abc")}
        ' With an empty option list, the job changes nothing and only reports in one message box.
        Dim server As DeviceServer = ExportedPeriodServer("", False, day)
        Using boxes As New BoxAnswerer(DialogResult.OK)
            server.StartWorking()
            Assert.Single(boxes.Said)
            ' 21 is the length of "ProcessedGetti; 12345": 15 characters for the marker, one space
            ' and five digits.
            Assert.EndsWith("Max symbols in note: 21", boxes.Said(0))
        End Using
        Remove(server)
        Assert.Equal({"ProcessedGetti; 12345", "abc"}, Notes(ids))
    End Sub

    <Fact>
    Public Sub OrdersReceived_AnnouncesPrintsAndMarksTheNewRequests()
        Dim t As String = Tag()
        Dim printed As String = NewFolder()
        Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", printed)
        Dim partner As Integer = NewPartner("Req" & t, 1)
        Dim good As Integer = NewGood("REQ" & t, 1, 1)
        ' The two requests use consecutive account numbers, so each forms its own document.
        Dim accts As Integer() = {NewAcct(12), NewAcct(12) + 1}
        NewOperation(12, accts(0), good, partner, 1, 3, 0, 1, 2, Date.Today)
        NewOperation(12, accts(1), good, partner, 1, 5, 0, 1, 2, Date.Today)
        Dim server As DeviceServer = NewServer("WarehousePro Orders Received", Sub(s)
                                                                                   s.StartTypeSendData = StartTypes.ManualSend
                                                                                   s.DocumentType = MIOperation.Order
                                                                                   s.ServerPartner = "Req" & t
                                                                                   s.ServerObject = "Main store"
                                                                                   s.BoolOption1 = True
                                                                                   s.BoolOption2 = True
                                                                                   s.BoolOption3 = True
                                                                               End Sub)
        Try
            server.StartWorking()
        Finally
            Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", Nothing)
            Remove(server)
        End Try

        ' The server message names only one request. Assert.Contains accepts either account, so
        ' the test does not depend on which request is announced last.
        Assert.Contains(server.ServerMessage, accts.Select(Function(a) "Received request №" & a & " from Main store"))
        ' Both requests must be marked with SrcDocID = 1 after the run.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM operations WHERE OperType = 12 AND PartnerID = ? AND SrcDocID = 1", partner)))
        ' One page per request. Sorting fixes the order of the pages, and each page must show this
        ' run's good.
        Dim pages As String() = Directory.GetFiles(printed, "PrintDoc_*.txt").Select(Function(f) File.ReadAllText(f)).OrderBy(Function(p) p).ToArray()
        Assert.Equal(2, pages.Length)
        Assert.All(pages, Sub(p) Assert.Contains("REQ" & t, p))
    End Sub

    <Fact>
    Public Sub DeletedDocumentsTrace_AddsTheDeletedOperationTypesAndTheReportTemplate()
        Dim reports As String = Path.Combine(InstallFolder(), "UsersReports")
        ' Removing the template and every operation type above 200 puts the database in its state
        ' before the first install, so the job has something to add.
        File.Delete(Path.Combine(reports, "template100_DeletedEditedDocuments.mur"))
        ' As before the first install: no "deleted" operation types yet.
        Db.ExecuteNonQuery("DELETE FROM OperationType WHERE ID > 200")
        Dim server As DeviceServer = NewServer("WarehousePro Deleted Documents Trace", Sub(s)
                                                                                           s.StartTypeSendData = StartTypes.OnStart
                                                                                           s.OptionList = "Sale;"
                                                                                       End Sub)
        Using boxes As New BoxAnswerer(DialogResult.OK)
            ' The trigger step fails and the job reports it in exactly one box. The remaining
            ' steps must still run, which the checks after Remove show.
            server.StartWorking()
            ' The trigger is SQL Server's own language, which MariaDB refuses; the job says so and goes on.
            Assert.Single(boxes.Said)
            Assert.Contains("Error:", boxes.Said(0))
        End Using
        Remove(server)
        Assert.Equal("Sale - deleted", CStr(Scalar("SELECT EN FROM OperationType WHERE ID = 202")))
        ' 13 operation types above 200 are recreated; type 202 is the deleted-sale type.
        Assert.Equal(13, CInt(Scalar("SELECT COUNT(*) FROM OperationType WHERE ID > 200")))
        Assert.True(File.Exists(Path.Combine(reports, "template100_DeletedEditedDocuments.mur")))
        ' The message holds two lines joined by CR LF.
        Assert.Equal("Update was successful" & vbCrLf & "Report: Reports->Manager reports->Documents", server.ServerMessage)
    End Sub

    <Fact>
    Public Sub MergeOperations_MergesTheDaysSalesProductionAndCashBook()
        Dim t As String = Tag()
        Dim day As Date = PastDay()
        Dim partner As Integer = NewPartner("Mrg" & t, 1)
        Dim a As Integer = NewGood("MRA" & t, 1, 1), b As Integer = NewGood("MRB" & t, 1, 1), c As Integer = NewGood("MRC" & t, 1, 1)
        Dim sales As Integer() = {NewAcct(2), NewAcct(2) + 1}
        ' Sale one holds a and b at quantities 1 and 2, and sale two holds a at 3. At a price of
        ' 10 per unit, each sale totals 30.
        NewOperation(2, sales(0), a, partner, 1, 1, -1, 1, 10, day)
        NewOperation(2, sales(0), b, partner, 1, 2, -1, 1, 10, day)
        NewOperation(2, sales(1), a, partner, 1, 3, -1, 1, 10, day)
        ' The first sale (30) was paid as 25: the merged debt takes the merged sale's total, 60.
        For Each acct In sales
            For Each mode In {-1, 1}
                ' Each sale gets a debt row (mode -1) and a payment row (mode 1) of the same
                ' amount: 25 for the first sale and 30 for the second.
                Insert("payments", "Acct,OperType,PartnerID,Qtty,Mode,Sign,Date,UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate", acct, 2, partner, If(acct = sales(0), 25, 30), mode, 1, day, 1, 1, Date.Now, 1, "", day)
            Next
        Next
        Dim made As Integer() = {NewAcct(6), NewAcct(6) + 1}
        ' Two production documents, each with a type-6 line of c and a type-5 line of a. They
        ' should merge into made(1) with c totalling 1 + 2 = 3 and a totalling 1 + 4 = 5.
        NewOperation(6, made(0), c, partner, 1, 1, 1, 2, 0, day)
        NewOperation(6, made(1), c, partner, 1, 2, 1, 2, 0, day)
        NewOperation(5, made(0), a, partner, 1, 1, -1, 1, 0, day)
        NewOperation(5, made(1), a, partner, 1, 4, -1, 1, 0, day)
        ' Cash entries of +10.5 and -4 should net to one entry of 6.5 with Sign 1.
        For Each p In {New Object() {10.5, 1}, New Object() {4, -1}}
            Insert("cashbook", "Date,`Desc`,OperType,Sign,Profit,UserID,UserRealtime,ObjectID", day, "x", 1, p(1), p(0), 1, Date.Now, 1)
        Next
        Dim server As DeviceServer = NewServer("WarehousePro Merge Operations", Sub(s)
                                                                                    s.StartTypeSendData = StartTypes.OnceAllData
                                                                                    s.OptionList = "Sale;Production;Cashbook;"
                                                                                    s.StartDate = day
                                                                                    s.EndDate = day
                                                                                End Sub)
        ' On a machine whose numbers have a decimal comma.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A decimal comma exercises how the job handles 10.5 and 6.5. The old culture is restored
        ' in Finally so the assertions format numbers as before.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
        Try
            server.StartWorking()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Sales taken off the list are left as they are on the next run.
        Dim later As Date = PastDay(), other As Integer = NewPartner("Mrl" & t, 1)
        NewOperation(2, NewAcct(2), a, other, 1, 1, -1, 1, 10, later)
        NewOperation(2, NewAcct(2), a, other, 1, 1, -1, 1, 10, later)
        ' The second run reuses the same server over a later day but lists only the cashbook. The
        ' two sales of that day must keep their separate accounts.
        server.OptionList = "Cashbook;"
        server.StartDate = later
        server.EndDate = later
        server.StartWorking()
        Remove(server)
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(DISTINCT Acct) FROM operations WHERE OperType = 2 AND PartnerID = ?", other)))

        Dim sold As DataRow() = Rows("SELECT Acct, GoodID, Qtty FROM operations WHERE OperType = 2 AND PartnerID = ? ORDER BY GoodID", partner)
        ' The merged sale survives under the later account, sales(1). Good a holds 1 + 3 = 4 and
        ' good b holds 2.
        Assert.Equal({sales(1), sales(1)}, sold.Select(Function(r) CInt(r("Acct"))))
        Assert.Equal({4.0, 2.0}, sold.Select(Function(r) CDbl(r("Qtty"))))
        ' The debt takes the merged sale total of 30 + 30 = 60. The payments add up to 25 + 30 =
        ' 55.
        Assert.Equal({"-1:60", "1:55"}, Rows("SELECT Mode, Qtty FROM payments WHERE OperType = 2 AND Acct IN (?, ?) ORDER BY Mode", sales(0), sales(1)).Select(Function(r) r("Mode").ToString() & ":" & r("Qtty").ToString()))
        Assert.Equal({made(1) & ":6:3", made(1) & ":5:5"}, Rows("SELECT Acct, OperType, Qtty FROM operations WHERE OperType IN (5, 6) AND PartnerID = ? ORDER BY OperType DESC", partner).Select(Function(r) r("Acct").ToString() & ":" & r("OperType").ToString() & ":" & r("Qtty").ToString()))
        Assert.Equal({"7:1:6.5"}, Rows("SELECT OperType, Sign, Profit FROM cashbook WHERE Date = ?", day).Select(Function(r) r("OperType").ToString() & ":" & r("Sign").ToString() & ":" & r("Profit").ToString()))
        ' Exactly one log row names the merged period, written as day>day in dd.MM.yyyy format.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM applicationlog WHERE MessageSource = 'Utility Center Merge Operations' AND Message = ?", "Merge operations," & day.ToString("dd.MM.yyyy") & ">" & day.ToString("dd.MM.yyyy"))))
    End Sub

    <Fact>
    Public Sub MergeOperations_DailyMergesOnTheMinuteTickAfterItsSecond()
        Dim day As Date = PastDay()
        Dim server As DeviceServer = NewServer("WarehousePro Merge Operations", Sub(s)
                                                                                    s.StartTypeSendData = StartTypes.DailyAllData
                                                                                    ' The send time is two seconds ahead. The daily
                                                                                    ' schedule fires on a later minute tick, so the wait
                                                                                    ' below allows up to 75 seconds.
                                                                                    s.TimeToSendData = Date.Now.AddSeconds(2)
                                                                                    s.OptionList = "Cashbook;"
                                                                                    s.StartDate = day
                                                                                    s.EndDate = day
                                                                                End Sub)
        Try
            server.StartWorking()
            ' PumpUntil keeps pumping until the log row appears, so a tick that depends on message
            ' processing can still fire.
            Assert.True(PumpUntil(Function() CInt(Scalar("SELECT COUNT(*) FROM applicationlog WHERE MessageSource = 'Utility Center Merge Operations' AND Message = ?", "Merge operations," & day.ToString("dd.MM.yyyy") & ">" & day.ToString("dd.MM.yyyy"))) = 1, 75))
        Finally
            ' Removal in Finally stops the daily schedule even when the wait times out.
            Remove(server)
        End Try
    End Sub

End Class
