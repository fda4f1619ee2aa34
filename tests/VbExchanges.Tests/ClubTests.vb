Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports JalreTia
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>020 Import/Export Telbebex Club: club cards synced into partners, their sales sent to the club's SOAP service.</summary>
<Collection("VbExchanges")>
Public Class ClubTests

    ''' <summary>
    ''' This is the plug-in settings key whose value is the club service's URL.
    ''' </summary>
    Private Const UrlKey As String = "ImportExportTelbebexClub_telbebexclub_TelbebexClub"
    Private ReadOnly fx As ExchangesFixture

    Public Sub New(fx As ExchangesFixture)
        Me.fx = fx
        ' Each test instance points that URL at the fixture's local club service. The unreachable
        ' test changes it and puts it back.
        ClubSettings()(UrlKey) = "http://127.0.0.1:" & fx.ClubPort & "/svc/index.php"
    End Sub

    ''' <summary>The plug-in's My.Settings, whose key names the club's address (UtilityCenter.exe.config's applicationSettings).</summary>
    Private Shared Function ClubSettings() As ApplicationSettingsBase
        Dim plugin As Assembly = GlobalData.ServerDictionary("Import/Export Telbebex Club").Assembly
        ' The settings class lives in the plug-in's assembly, so it is reached by reflection.
        ' Default is a shared property, hence GetValue(Nothing).
        Return CType(plugin.GetType("ImportExportTelbebexClub.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
    End Function

    Private Shared Function ClubServer() As DeviceServer
        ' OnlyManually means the job runs only when the test calls StartWorking.
        Return NewServer("Import/Export Telbebex Club", Sub(s) s.StartTypeSendData = StartTypes.OnlyManually)
    End Function

    ''' <summary>A card of the club's register (the stand-in answers getCardInfo from cards.json).</summary>
    Private Sub HoldCard(card As String, name As String, city As String)
        Dim path As String = IO.Path.Combine(fx.ClubFolder, "cards.json")
        ' Read, add and write back, so cards held by earlier calls stay in cards.json.
        Dim cards As JObject = If(File.Exists(path), JObject.Parse(File.ReadAllText(path)), New JObject())
        cards(card) = JObject.FromObject(New With {.NameFamily = name, .email = "club@example.com", .country = "BG", .city = city, .address = "Club st 1"})
        File.WriteAllText(path, cards.ToString())
    End Sub

    Private Shared Function NewCardHolder(card As String) As Integer
        ' The partner's CardNumber is the card. Its "Old" names, Sofia city and old e-mail let the
        ' test see whether the sync overwrote them.
        Return Insert("partners", "Code,Company,Company2,MOL,City,City2,Address,Address2,Phone,eMail,Bulstat,Type,IsVeryUsed,GroupID,Deleted,CardNumber,PriceGroup,Discount,UserID,UserRealTime",
                      card, "Old " & card, "Old " & card, "", "Sofia", "Sofia", "", "Old st", "", "old@example.com", "", 0, -1, 1, 0, card, 1, 0, 1, Date.Now)
    End Function

    ''' <summary>A document of the type (2 sale, 34 refund) with lines {goodID, qtty, price, discount}; returns its number.</summary>
    Private Shared Function NewDocument(operType As Integer, partnerId As Integer, sign As Integer, ParamArray lines As Double()()) As Integer
        ' The number is 1000 above the highest Acct of that type, so a maximum of 57 gives 1057.
        ' Every line of the document shares it.
        Dim acct As Integer = CInt(Scalar("SELECT COALESCE(MAX(Acct), 0) FROM operations WHERE OperType = ?", operType)) + 1000
        For Each l As Double() In lines
            ' Each line is {goodID, qtty, price, discount}. Callers pass sign -1 for sales and 1
            ' for refunds.
            Insert("operations", "OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime",
                   operType, acct, CInt(l(0)), partnerId, 1, 1, l(1), sign, 1, l(2), 0, 0, l(3), 1, 1, Date.Today, " ", 1, "", 0, 1, Date.Now)
        Next
        Return acct
    End Function

    ''' <summary>The orders the club's stand-in kept for the card.</summary>
    Private Function Orders(card As String) As JObject()
        Dim folder As String = Path.Combine(fx.ClubFolder, "orders")
        If Not Directory.Exists(folder) Then Return {}
        ' The service writes one file per order. Every file is parsed and kept if its cardNumber
        ' matches, and with no folder nothing was sent.
        Return Directory.GetFiles(folder).Select(Function(f) JObject.Parse(File.ReadAllText(f))).Where(Function(o) CStr(o("cardNumber")) = card).ToArray()
    End Function

    <Fact>
    Public Sub Exchange_SyncsTheHeldCardsAndSendsTheirSalesAndRefunds()
        Dim t As String = Tag().Substring(0, 6)
        ' Each card is 968001, six tag characters and a final digit. Only A and B are held by the
        ' club; C is not.
        Dim cardA As String = "968001" & t & "1", cardB As String = "968001" & t & "2", cardC As String = "968001" & t & "3"
        HoldCard(cardA, "Ivan Petrov " & t, "Plovdiv")
        HoldCard(cardB, "Maria Ivanova " & t, "Varna")
        Dim a As Integer = NewCardHolder(cardA), b As Integer = NewCardHolder(cardB), c As Integer = NewCardHolder(cardC)
        ' B's e-mail was never filled in.
        Db().ExecuteNonQuery("UPDATE partners SET eMail = NULL WHERE ID = ?", b)
        ' A's sale has rows 2×10 = 20 and 1×90 with discount 10. That gives rowSums 20 and 90 and
        ' a documentTotal of 110.
        Dim saleA As Integer = NewDocument(2, a, -1, {1, 2, 10, 0}, {2, 1, 90, 10})
        ' A's refund of 1×10 is expected back with a documentTotal of -10.
        Dim refundA As Integer = NewDocument(34, a, 1, {1, 1, 10, 0})
        Dim saleB As Integer = NewDocument(2, b, -1, {2, 3, 5, 0})
        Dim saleC As Integer = NewDocument(2, c, -1, {1, 1, 10, 0})

        Dim server As DeviceServer = ClubServer()
        server.StartWorking()
        Remove(server)

        ' The held cards' holders are copied into partners; the card the club does not hold is left as it was.
        Dim partnerA As DataRow = Rows("SELECT Company, Company2, City, Address2, eMail FROM partners WHERE ID = ?", a)(0)
        ' Company and Company2 come from the card's name, City from its city, Address2 from its
        ' address, and eMail from its e-mail.
        Assert.Equal({"Ivan Petrov " & t, "Ivan Petrov " & t, "Plovdiv", "Club st 1", "club@example.com"}, partnerA.ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal("Varna", CStr(Scalar("SELECT City FROM partners WHERE ID = ?", b)))
        Assert.Equal("Old " & cardC, CStr(Scalar("SELECT Company FROM partners WHERE ID = ?", c)))
        ' The club got A's sale and refund and B's sale, each line of them; C's sale was not sent.
        Dim ordersA As JObject() = Orders(cardA).OrderBy(Function(o) CInt(o("opertype"))).ToArray()
        Assert.Equal({2, 34}, ordersA.Select(Function(o) CInt(o("opertype"))))
        Assert.Equal("Demo Company Ltd", CStr(ordersA(0)("companyName")))
        Dim lines As JArray = CType(ordersA(0)("dtOperations"), JArray)
        Assert.Equal({2.0, 1.0}, lines.Select(Function(l) CDbl(l("quantity"))))
        Assert.Equal({20.0, 90.0}, lines.Select(Function(l) CDbl(l("rowSum"))))
        ' The discount is compared to 6 decimal places.
        Assert.Equal(10.0, CDbl(lines(1)("sumdiscount")), 6)
        Assert.Equal(110.0, CDbl(ordersA(0)("documentTotal")))
        Assert.Equal(-10.0, CDbl(ordersA(1)("documentTotal")))
        Assert.Equal(3.0, CDbl(Orders(cardB).Single()("dtOperations")(0)("quantity")))
        Assert.Empty(Orders(cardC))
        ' Each sent document is recorded, so it is not sent again.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM TelbebexClub WHERE OperType = 2 AND Acct = ?", saleA)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM TelbebexClub WHERE OperType = 34 AND Acct = ?", refundA)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM TelbebexClub WHERE OperType = 2 AND Acct = ?", saleC)))
        ' Three operations were sent: A's sale, A's refund and B's sale.
        Assert.Equal("Sent 3 operations to TelbebexClub", server.ServerMessage)
    End Sub

    <Fact>
    Public Sub SecondRun_SendsNoDocumentTwice()
        Dim card As String = "968001" & Tag().Substring(0, 6) & "4"
        HoldCard(card, "Once " & card, "Ruse")
        Dim sale As Integer = NewDocument(2, NewCardHolder(card), -1, {1, 1, 10, 0})

        ' Two servers run in turn on the same database. The second must find the sale already
        ' recorded and skip it.
        For run As Integer = 1 To 2
            Dim server As DeviceServer = ClubServer()
            server.StartWorking()
            Remove(server)
        Next

        Assert.Single(Orders(card))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM TelbebexClub WHERE OperType = 2 AND Acct = ?", sale)))
    End Sub

    <Fact>
    Public Sub ClubUnreachable_StopsTheServerWithTheSyncErrorAndSendsNothing()
        Dim card As String = "968001" & Tag().Substring(0, 6) & "5"
        Dim partner As Integer = NewCardHolder(card)
        Dim sale As Integer = NewDocument(2, partner, -1, {1, 1, 10, 0})
        Dim settings As ApplicationSettingsBase = ClubSettings()
        Try
            ' The job is pointed at port 1 on localhost, where the service does not listen, so the
            ' card sync fails.
            settings(UrlKey) = "http://127.0.0.1:1/svc/index.php"
            Dim server As DeviceServer = ClubServer()
            server.StartWorking()
            Remove(server)

            Assert.StartsWith("Error occurred while synchronize cards with Telbebex Club. Description of error:", server.ServerMessage)
            Assert.False(server.Started)
        Finally
            settings(UrlKey) = "http://127.0.0.1:" & fx.ClubPort & "/svc/index.php"
        End Try
        ' A failure at the card sync leaves the partner untouched and sends no order.
        Assert.Equal("Old " & card, CStr(Scalar("SELECT Company FROM partners WHERE ID = ?", partner)))
        Assert.Empty(Orders(card))
    End Sub

End Class
