Imports System.IO
Imports System.Text
Imports JalreTia
Imports Xunit

''' <summary>004 Goods Optimizer, 008 SQL Scheduler, 009 Barcode Generator, 036 Automatic Recipes Calculation.</summary>
<Collection("VbJobs")>
Public Class GoodsAndQueriesTests

    Private Shared Function NewGoodsGroup(name As String) As Integer
        ' Name and code get the same tagged text, so the group can be chosen by name in
        ' GoodsGroupList.
        Return Insert("goodsgroups", "Name,Code", name, name)
    End Function

    <Fact>
    Public Sub GoodsOptimizer_MarksTheCheckedGroupsGoodsDeletedByStock()
        Dim t As String = Tag()
        Dim group As Integer = NewGoodsGroup("Opt" & t)
        ' Three goods: two in the new group and one in group 1, outside it.
        Dim empty As Integer = NewGood("OPTA" & t, group, 1), stocked As Integer = NewGood("OPTB" & t, group, 1), outside As Integer = NewGood("OPTC" & t, 1, 1)
        ' The stocked good starts marked deleted, so the job has a mark to undo.
        Db.ExecuteNonQuery("UPDATE goods SET Deleted = -1 WHERE ID = ?", stocked)
        For Each s In {New Object() {empty, 0}, New Object() {stocked, 5}, New Object() {outside, 0}}
            ' The store rows follow the column list: object 1, the good, its quantity (0, 5, 0),
            ' price 1, lot " ", lot ID 1 and lot order 1.
            Insert("store", "ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder", 1, s(0), s(1), 1, " ", 1, 1)
        Next
        Dim server As DeviceServer = NewServer("WarehousePro Goods Optimizer", Sub(s)
                                                                                   s.StartTypeSendData = StartTypes.AtStart
                                                                                   ' The option text picks the marking step; the group
                                                                                   ' list takes group names, each ended by ";".
                                                                                   s.OptionList = "Маркиране на стоки като изтрити;"
                                                                                   s.GoodsGroupList = "Opt" & t & ";"
                                                                               End Sub)
        Try
            server.StartWorking()

            ' Traced: the empty good in the group becomes -1. The stocked one returns to 0 despite
            ' its earlier -1. The good outside the group stays 0, though its stock is also 0.
            Assert.Equal(-1, CInt(Scalar("SELECT Deleted FROM goods WHERE ID = ?", empty)))
            Assert.Equal(0, CInt(Scalar("SELECT Deleted FROM goods WHERE ID = ?", stocked)))
            Assert.Equal(0, CInt(Scalar("SELECT Deleted FROM goods WHERE ID = ?", outside)))
            ' One good marked deleted and one restored as used, on two lines joined by vbCrLf.
            Assert.Equal("Updated 1 goods as deleted" & vbCrLf & "1 as used", server.ServerMessage)
            ' An AtStart run finishes within the call, and the server does not stay started.
            Assert.False(server.Started)

            ' With every option unticked the next start changes nothing.
            Db.ExecuteNonQuery("UPDATE goods SET Deleted = 0 WHERE ID = ?", empty)
            ' The good was reset to 0 first, so a marking run would visibly set it to -1 again;
            ' staying at 0 proves no step ran.
            server.OptionList = ""
            server.StartWorking()
            Assert.Equal(0, CInt(Scalar("SELECT Deleted FROM goods WHERE ID = ?", empty)))
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub GoodsOptimizer_AtTimeRunsOnTheMinuteTickAfterItsSecond()
        Dim t As String = Tag()
        Dim group As Integer = NewGoodsGroup("Opt" & t)
        Dim empty As Integer = NewGood("OPTF" & t, group, 1)
        Insert("store", "ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder", 1, empty, 0, 1, " ", 1, 1)
        Dim server As DeviceServer = NewServer("WarehousePro Goods Optimizer", Sub(s)
                                                                                   s.StartTypeSendData = StartTypes.AtTime
                                                                                   ' The start lies two seconds ahead, and the wait
                                                                                   ' limit of 75 exceeds a minute, so the tick falls
                                                                                   ' inside it.
                                                                                   s.TimeToSendData = Date.Now.AddSeconds(2)
                                                                                   s.OptionList = "Маркиране на стоки като изтрити;"
                                                                                   s.GoodsGroupList = "Opt" & t & ";"
                                                                               End Sub)
        Try
            server.StartWorking()
            Assert.True(PumpUntil(Function() CInt(Scalar("SELECT Deleted FROM goods WHERE ID = ?", empty)) = -1, 75))
            ' Unlike the AtStart case, an AtTime job is still started after it has run.
            Assert.True(server.Started)
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub GoodsOptimizer_DeletesTheGroupsGoodsWithoutOperations_AndAnUnknownOptionDoesNothing()
        Dim t As String = Tag()
        Dim group As Integer = NewGoodsGroup("Opt" & t)
        Dim unused As Integer = NewGood("OPTD" & t, group, 1), used As Integer = NewGood("OPTE" & t, group, 1)
        ' Only the used good gets an operation, a single type 1 line.
        NewOperation(1, NewAcct(1), used, 1, 1, 1, 1, 1, 1, Date.Today)
        ' The unknown option runs first, so the unused good still exists when the deleting option
        ' runs.
        For Each options In {"No such optimization;", "Изтриване на стоки без операции;"}
            Dim server As DeviceServer = NewServer("WarehousePro Goods Optimizer", Sub(s)
                                                                                       s.StartTypeSendData = StartTypes.AtStart
                                                                                       s.OptionList = options
                                                                                       s.GoodsGroupList = "Opt" & t & ";"
                                                                                   End Sub)
            Try
                server.StartWorking()
            Finally
                Remove(server)
            End Try
            Dim left As Integer = CInt(Scalar("SELECT COUNT(*) FROM goods WHERE ID = ?", unused))
            ' In a single-line If, everything after Else up to the end of the line belongs to
            ' Else. Both the zero count and the message check therefore apply only to the deleting
            ' option.
            If options.StartsWith("No") Then Assert.Equal(1, left) Else Assert.Equal(0, left) : Assert.Equal("Deleted 1 goods", server.ServerMessage)
        Next
        ' The good with an operation survives both runs.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM goods WHERE ID = ?", used)))
    End Sub

    <Fact>
    Public Sub SqlScheduler_WritesTheSelectAsCsvAndRunsTheUpdate()
        Dim t As String = Tag()
        Dim folder As String = NewFolder()
        NewGood("SqlA" & t, 1, 1) : NewGood("SqlB" & t, 1, 2)
        Dim server As DeviceServer = NewServer("WarehousePro SQL Scheduler", Sub(s)
                                                                                 s.StartTypeSendData = StartTypes.Manual
                                                                                 s.GlobalExchangeFolder = folder
                                                                                 ' The leading file and delimiter parts set the CSV
                                                                                 ' file's name and separator; the SELECT after them
                                                                                 ' supplies the rows.
                                                                                 s.StringOption0 = "<<file:Goods" & t & ">> <<delimiter:;>> SELECT Code, Name FROM goods WHERE Code LIKE 'SqlA" & t & "' OR Code LIKE 'SqlB" & t & "' ORDER BY Code"
                                                                                 ' In LIKE, _ matches exactly one character, so
                                                                                 ' 'Sql_' plus the tag hits both the SqlA and SqlB
                                                                                 ' rows.
                                                                                 s.StringOption1 = "UPDATE goods SET Name2 = 'Done' WHERE Code LIKE 'Sql_" & t & "'"
                                                                             End Sub)
        Try
            server.StartWorking()

            ' The file is read as code page 1251. The first line holds the column names, then one
            ' line per row in Code order, with names in the "Good " plus code form the expected
            ' lines assume.
            Dim csv As String() = File.ReadAllLines(Path.Combine(folder, "Goods" & t & ".csv"), Encoding.GetEncoding(1251))
            Assert.Equal({"Code;Name", "SqlA" & t & ";Good SqlA" & t, "SqlB" & t & ";Good SqlB" & t}, csv)
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM goods WHERE Code LIKE ? AND Name2 = 'Done'", "Sql_" & t)))
            ' After a Manual start the server is no longer started.
            Assert.False(server.Started)
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub SqlScheduler_AFailingStatementIsReportedAndTheNextOneStillRuns()
        Dim t As String = Tag()
        Dim good As Integer = NewGood("SqlC" & t, 1, 1)
        Dim server As DeviceServer = NewServer("WarehousePro SQL Scheduler", Sub(s)
                                                                                 s.StartTypeSendData = StartTypes.Manual
                                                                                 ' The first statement names a table that does not
                                                                                 ' exist.
                                                                                 s.StringOption0 = "UPDATE no_such_table SET x = 1"
                                                                                 s.StringOption1 = "UPDATE goods SET Name2 = 'After' WHERE ID = " & good
                                                                             End Sub)
        Try
            server.StartWorking()
            ' The message begins with "Error: ", the failing statement and a comma.
            Assert.StartsWith("Error: UPDATE no_such_table SET x = 1, ", server.ServerMessage)
            ' The second statement must have run even though the first failed.
            Assert.Equal("After", CStr(Scalar("SELECT Name2 FROM goods WHERE ID = ?", good)))
        Finally
            Remove(server)
        End Try
    End Sub

    ''' <summary>
    ''' A timed start runs the statements on the timer's thread, in the machine's culture (en-US here): the file of a
    ''' SELECT is still named with the day as dd.MM.yyyy.
    ''' </summary>
    <Fact>
    Public Sub SqlScheduler_OnItsTimeNamesTheFileWithTheDay()
        Dim t As String = Tag()
        Dim folder As String = NewFolder()
        NewGood("SqlT" & t, 1, 1)
        Dim server As DeviceServer = NewServer("WarehousePro SQL Scheduler", Sub(s)
                                                                                 s.StartTypeSendData = StartTypes.Time_ToDay
                                                                                 s.TimeToSendData = Date.Now.AddSeconds(2)
                                                                                 s.GlobalExchangeFolder = folder
                                                                                 s.StringOption0 = "SELECT Code FROM goods WHERE Code = 'SqlT" & t & "'"
                                                                             End Sub)
        Try
            server.StartWorking()
            ' A SELECT without a file part must give a file named Query1_ plus the day. The
            ' expected name uses an explicit format, so it does not depend on the test thread's
            ' culture.
            Dim file As String = Path.Combine(folder, "Query1_" & Date.Today.ToString("dd.MM.yyyy") & ".csv")
            ' 15 is the wait limit; on failure the message names the file that is missing.
            Assert.True(PumpUntil(Function() IO.File.Exists(file), 15), "no " & file)
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub BarcodeGenerator_FillsTheGroupsEmptyBarcodesWithFollowingEan13Codes()
        Dim t As String = Tag()
        Dim group As Integer = NewGoodsGroup("Bar" & t)
        Dim first As Integer = NewGood("BARA" & t, group, 1), second As Integer = NewGood("BARB" & t, group, 1), outside As Integer = NewGood("BARC" & t, 1, 1)
        ' The highest existing 13-digit barcode starting with 20, read as a number; it is NULL
        ' when no such barcode exists.
        Dim max As Object = Scalar("SELECT MAX(CAST(BarCode1 AS DECIMAL(20,0))) FROM goods WHERE BarCode1 LIKE '20%' AND CHAR_LENGTH(BarCode1) = 13")
        ' Integer division by 10 drops the check digit: a highest code of 2000000000459 gives
        ' 200000000045. With no such code, 200000000001 is used.
        Dim last As Long = If(max Is Nothing OrElse IsDBNull(max), 200000000001L, CLng(max) \ 10)
        Dim server As DeviceServer = NewServer("WarehousePro Barcode Generator", Sub(s)
                                                                                     s.StartTypeSendData = StartTypes.OnlyOneTime
                                                                                     s.OptionList = "EAN 13;"
                                                                                     s.GoodsGroupList = "Bar" & t & ";"
                                                                                     ' Group codes are given quoted and comma-ended.
                                                                                     s.GoodsGroupCodes = "'Bar" & t & "',"
                                                                                 End Sub)
        Try
            server.StartWorking()
            ' The test waits, up to a limit of 30, until the job no longer reports itself started.
            Assert.True(PumpUntil(Function() Not server.Started, 30))

            Dim expected As New List(Of String)
            ' The two new codes are the next two numbers after last, each with its check digit
            ' appended. With last = 200000000001, the first is 200000000002 followed by 2, the
            ' digit the check-digit test below confirms.
            For Each n In {last + 1, last + 2}
                ' CallByName reaches ChecksumEAN13 by name through late binding.
                expected.Add(n.ToString() & CallByName(server, "ChecksumEAN13", CallType.Method, n.ToString()).ToString())
            Next
            Assert.Equal(expected, {first, second}.Select(Function(id) CStr(Scalar("SELECT BarCode1 FROM goods WHERE ID = ?", id))))
            ' The good outside the group keeps its " " barcode.
            Assert.Equal(" ", CStr(Scalar("SELECT BarCode1 FROM goods WHERE ID = ?", outside)))
            Assert.Contains(",2 barcode(s) generated", server.ServerMessage)
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub BarcodeGenerator_CheckDigits()
        Dim server As DeviceServer = NewServer("WarehousePro Barcode Generator", Sub(s) s.StartTypeSendData = StartTypes.OnlyOneTime)
        Try
            ' EAN-13 weights the twelve digits 1, 3, 1, 3 and so on from the left: 2×1 + 2×3 = 8,
            ' and 10 - 8 = 2.
            Assert.Equal(2, CInt(CallByName(server, "ChecksumEAN13", CallType.Method, "200000000002")))
            ' 5+27+0+3+2+9+4+3+2+9+4+15 = 83, and 10 - 3 = 7.
            Assert.Equal(7, CInt(CallByName(server, "ChecksumEAN13", CallType.Method, "590123412345")))
            ' EAN-8 weights the seven digits 3, 1, 3 and so on from the left: 2×3 + 2×3 = 12, and
            ' 10 - 2 = 8. For "2000008" the sum is 6 + 24 = 30, a multiple of 10.
            Assert.Equal(8, CInt(CallByName(server, "ChecksumEAN8", CallType.Method, "2000002")))
            ' A weighted sum that is a multiple of 10 gives 10, the mark of a number the generator skips.
            Assert.Equal(10, CInt(CallByName(server, "ChecksumEAN8", CallType.Method, "2000008")))
        Finally
            Remove(server)
        End Try
    End Sub

    <Fact>
    Public Sub RecipesCalc_SumsIngredientCostsIntoTheRecipeRows()
        Dim t As String = Tag()
        ' The assertions below treat NewGood's third argument as the ingredient's purchase price:
        ' 2 for flour and 3 for sugar.
        Dim flour As Integer = NewGood("RCPA" & t, 1, 2), sugar As Integer = NewGood("RCPB" & t, 1, 3)
        Dim cake As Integer = NewGood("RCPC" & t, 1, 0, isRecipe:=-1), pie As Integer = NewGood("RCPD" & t, 1, 1, isRecipe:=-1)
        ' The cake's store row has no stock; the pie's has 5 in stock at price 1.
        Insert("store", "ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder", 1, cake, 0, 0, " ", 1, 1)
        Insert("store", "ObjectID,GoodID,Qtty,Price,Lot,LotID,LotOrder", 1, pie, 5, 1, " ", 1, 1)
        Dim acct As Integer = NewAcct(20)
        ' Type 20 lines are the ingredients and the type 21 line is the recipe itself, grouped by
        ' document number. The cake uses 2 flour and 1 sugar, the pie 4 sugar.
        NewOperation(20, acct, flour, 0, 1, 2, -1, 0, 0, Date.Today)
        NewOperation(20, acct, sugar, 0, 1, 1, -1, 0, 0, Date.Today)
        Dim cakeRow As Integer = NewOperation(21, acct, cake, 0, 1, 1, 1, 0, 0, Date.Today)
        NewOperation(20, acct + 1, sugar, 0, 1, 4, -1, 0, 0, Date.Today)
        Dim pieRow As Integer = NewOperation(21, acct + 1, pie, 0, 1, 1, 1, 0, 0, Date.Today)
        ' A recipe whose good has no store row has no stock either.
        Dim soup As Integer = NewGood("RCPF" & t, 1, 1, isRecipe:=-1)
        ' The soup uses 3 flour, on a third document.
        NewOperation(20, acct + 2, flour, 0, 1, 3, -1, 0, 0, Date.Today)
        NewOperation(21, acct + 2, soup, 0, 1, 1, 1, 0, 0, Date.Today)
        Dim server As DeviceServer = NewServer("WarehousePro Automatic Recipes Calculation", Sub(s)
                                                                                                 s.StartTypeGetData = StartTypes.OnlyStart
                                                                                                 s.AlternativeUnload = True
                                                                                             End Sub)
        Try
            server.StartWorking()

            ' Cake: 2 × 2 + 1 × 3 = 7. Pie: 4 × 3 = 12.
            Assert.Equal(7.0, CDbl(Scalar("SELECT PriceIn FROM operations WHERE ID = ?", cakeRow)))
            Assert.Equal(12.0, CDbl(Scalar("SELECT PriceIn FROM operations WHERE ID = ?", pieRow)))
            ' Without stock (or without a store row) the recipe's own price and its store price follow; with stock they stay.
            Assert.Equal(7.0, CDbl(Scalar("SELECT PriceIn FROM goods WHERE ID = ?", cake)))
            ' The cake had 0 in stock, so both its prices become 7. The pie, with 5 in stock,
            ' keeps its price of 1. The soup has no store row, and its good's price becomes 3 × 2
            ' = 6.
            Assert.Equal(7.0, CDbl(Scalar("SELECT Price FROM store WHERE GoodID = ?", cake)))
            Assert.Equal(1.0, CDbl(Scalar("SELECT PriceIn FROM goods WHERE ID = ?", pie)))
            Assert.Equal(1.0, CDbl(Scalar("SELECT Price FROM store WHERE GoodID = ?", pie)))
            Assert.Equal(6.0, CDbl(Scalar("SELECT PriceIn FROM goods WHERE ID = ?", soup)))
            Assert.Equal("Recalculated recipes", server.ServerMessage)
        Finally
            Remove(server)
        End Try
    End Sub

End Class
