Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

''' <summary>
''' Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config and registers the
''' plug-ins of bin/DeviceDrivers (the tests run from bin/). The rest is in tests/Shared/VbHost.vb.
''' </summary>
Public Class HostFixture
    Public Sub New()
        StartHost()
        GlobalData.WHProInit(False)
    End Sub
End Class

<CollectionDefinition("VbExports")>
Public Class VbExportsCollection
    Implements ICollectionFixture(Of HostFixture)
End Class

Partial Public Module Host

    ''' <summary>Starts the job as the program does once the licence check is passed, answering its message boxes.</summary>
    Public Function RunJob(server As DeviceServer) As List(Of String)
        Using boxes As New BoxAnswerer(DialogResult.OK)
            server.StartWorking()
            Return boxes.Said
        End Using
    End Function

    ''' <summary>A new empty folder under the system's temporary folder.</summary>
    Public Function NewFolder() As String
        Return NewFolder("vbexports-")
    End Function

    ''' <summary>
    ''' Two partners, two goods (VAT 20 %, prices with VAT as the seeded configuration says) and three invoices on
    ''' two days of a year no other test uses: sale S1 (cash, day 1) of 2 x 12.00 + 1 x 6.00, sale S2 (bank, day 2)
    ''' of 3 x 6.00, delivery D1 (bank, day 2) of 5 x 6.00 bought.
    ''' </summary>
    Public Class Sample
        Public ReadOnly T As String = Tag()
        Public ReadOnly Day1 As Date = New Date(1950, 1, 1).AddDays(New Random().Next(0, 15000))
        Public ReadOnly Day2 As Date = Day1.AddDays(1)
        Public Partner1, Partner2, Good1, Good2 As Integer
        Public S1, S2, D1 As Integer
        Public N1, N2, N3 As String

        Public Sub New()
            Partner1 = NewPartner("Alpha" & T, "111" & T.Substring(0, 6))
            Partner2 = NewPartner("Beta" & T, "222" & T.Substring(0, 6))
            Good1 = NewGood("GA" & T, "Coffee " & T, "ACC-A")
            Good2 = NewGood("GB" & T, "Tea " & T, "ACC-B")
            Dim n As Long = CLng(Scalar("SELECT COALESCE(MAX(CAST(InvoiceNumber AS DECIMAL(20,0))), 0) FROM documents WHERE InvoiceNumber REGEXP '^[0-9]+$'")) + 10
            N1 = (n + 1).ToString("0000000000") : N2 = (n + 2).ToString("0000000000") : N3 = (n + 3).ToString("0000000000")
            S1 = NewDocument(2, N1, Day1, Partner1, 1, {Good1, 2, 12, 2}, {Good2, 1, 6, 1})
            S2 = NewDocument(2, N2, Day2, Partner2, 2, {Good2, 3, 6, 1})
            D1 = NewDocument(1, N3, Day2, Partner2, 2, {Good1, 5, 6, 1})
        End Sub

        Private Function NewPartner(company As String, bulstat As String) As Integer
            Return Insert("partners", "Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,TaxNo,Bulstat,BankName,BankCode,BankAcct,Type,IsVeryUsed,GroupID,Deleted,CardNumber,PriceGroup,Discount,UserID,UserRealTime,PaymentDays",
                          company, company, company, "MOL " & company, "MOL " & company, "Sofia", "Sofia", "1 Street", "1 Street", "+359", "BG" & bulstat, bulstat, "Bank", "BANKBGSF", "BG00", 0, -1, 1, 0, "", 1, 0, 1, Date.Now, 0)
        End Function

        Private Function NewGood(code As String, name As String, account As String) As Integer
            Return Insert("goods", "Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted",
                          code, " ", "", "", account, account & "-S", "", name, name, "pcs", "pcs", 1, 6, 12, 12, 0, 0, 1, 0, 1, 0)
        End Function

        ''' <summary>A document of the type with its lines {good, qtty, price with VAT, VAT} and its payment.</summary>
        Public Function NewDocument(operType As Integer, number As String, day As Date, partner As Integer, paymentType As Integer, ParamArray lines As Object()()) As Integer
            Dim acct As Integer = CInt(Scalar("SELECT COALESCE(MAX(Acct), 0) FROM operations WHERE OperType = ?", operType)) + 1000 + New Random().Next(0, 100000)
            Dim sign As Integer = If(operType = 1, 1, -1), total As Double = 0
            For Each l As Object() In lines
                Dim priceIn As Double = If(operType = 1, CDbl(l(2)), 6), vatIn As Double = If(operType = 1, CDbl(l(3)), 1)
                Insert("operations", "OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime",
                       operType, acct, l(0), partner, 1, 1, l(1), sign, priceIn, If(operType = 1, 12, l(2)), vatIn, If(operType = 1, 2, l(3)), 0, 1, 1, day, " ", 1, "", 0, 1, Date.Now)
                total += CDbl(l(1)) * CDbl(l(2))
            Next
            Insert("documents", "Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place",
                   acct, number, operType, day, 1, "", paymentType, "Recipient " & number, "", "", day, "", "Deal " & number, "Sofia")
            Insert("payments", "Acct,OperType,PartnerID,Qtty,Mode,Sign,Date,UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate",
                   acct, operType, partner, total, 1, If(operType = 1, -1, 1), day, 1, 1, Date.Now, paymentType, "", day)
            Return acct
        End Function
    End Class

End Module
