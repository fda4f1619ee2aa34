Imports System.Globalization
Imports System.Threading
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

<CollectionDefinition("VbJobs")>
Public Class VbJobsCollection
    Implements ICollectionFixture(Of HostFixture)
End Class

Partial Public Module Host

    ''' <summary>What each new section of these tests holds before the test's own settings.</summary>
    Private Sub NewSection(ssc As ServerSectionConfig)
        ' The program's window thread carries the culture GlobalData.Instance set; the test's thread takes it on.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        ' The encoding as the settings window offers it: a key of GlobalData.EncodingDictionary.
        ssc.ServerEncoding = GlobalData.EncodingDictionary.First(Function(e) e.Value = 1251).Key
    End Sub

    Public Function NewGood(code As String, groupId As Integer, priceIn As Double, Optional barcode As String = " ", Optional isRecipe As Integer = 0) As Integer
        Return Insert("goods", "Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted",
                      code, barcode, "", "", "", "", "", "Good " & code, "Good " & code, "pcs", "pcs", 1, priceIn, priceIn * 2, priceIn * 2, 0, isRecipe, 1, 0, groupId, 0)
    End Function

    Public Function NewOperation(operType As Integer, acct As Integer, goodId As Integer, partnerId As Integer, objectId As Integer, qtty As Double, sign As Integer,
                                 priceIn As Double, priceOut As Double, [date] As Date, Optional note As String = "", Optional srcDocId As Integer = 0) As Integer
        Return Insert("operations", "OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime",
                      operType, acct, goodId, partnerId, objectId, 1, qtty, sign, priceIn, priceOut, 0, 0, 0, 1, 1, [date], " ", 1, note, srcDocId, 1, Date.Now)
    End Function

    Public Function NewPartner(company As String, groupId As Integer, Optional cardNumber As String = "", Optional type As Integer = 0) As Integer
        Return Insert("partners", "Code,Company,Company2,MOL,City,Address,Phone,Bulstat,Type,IsVeryUsed,GroupID,Deleted,CardNumber,PriceGroup,Discount,UserID,UserRealTime",
                      company, company, company, "", "Sofia", "", "", "", type, -1, groupId, 0, cardNumber, 1, 0, 1, Date.Now)
    End Function

    ''' <summary>A fresh document number of the type, above every number the type has.</summary>
    Public Function NewAcct(operType As Integer) As Integer
        Return CInt(Scalar("SELECT COALESCE(MAX(Acct), 0) FROM operations WHERE OperType = ?", operType)) + 1000
    End Function

    ''' <summary>A new empty folder under the system's temporary folder.</summary>
    Public Function NewFolder() As String
        Return NewFolder("vbjobs-")
    End Function

End Module
