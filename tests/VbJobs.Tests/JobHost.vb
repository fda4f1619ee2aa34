Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

''' <summary>
''' Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config and registers the
''' plug-ins of bin/DeviceDrivers (the tests run from bin/).
''' </summary>
Public Class HostFixture
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        If GlobalData.ServerManager Is Nothing Then
            GlobalData.Instance(New String() {})
            GlobalData.UpdateProperty("Culture", "en-US")
        End If
        GlobalData.WHProInit(False)
    End Sub
End Class

<CollectionDefinition("VbJobs")>
Public Class VbJobsCollection
    Implements ICollectionFixture(Of HostFixture)
End Class

Public Module Host

    ''' <summary>
    ''' Writes a server section of the type, as the settings window does, and makes the server from it as
    ''' ServerManager does (AddServer); the test then starts its job itself, behind the licence check.
    ''' </summary>
    Public Function NewServer(type As String, settings As Action(Of ServerSectionConfig)) As DeviceServer
        ' The program's window thread carries the culture GlobalData.Instance set; the test's thread takes it on.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Dim id As String = "S" & Guid.NewGuid().ToString("N")
        GlobalData.SectionManager.CreateSection(id, type)
        Dim ssc As ServerSectionConfig = CType(GlobalData.SectionManager.SectionHandle(id), ServerSectionConfig)
        ssc.ServerType = type
        ssc.AutoStart = False
        ' The encoding as the settings window offers it: a key of GlobalData.EncodingDictionary.
        ssc.ServerEncoding = GlobalData.EncodingDictionary.First(Function(e) e.Value = 1251).Key
        settings(ssc)
        GlobalData.SectionManager.UpdateInfo(id)
        Dim server As DeviceServer = GlobalData.ServerManager.AddServer(id)
        Assert.NotNull(server)
        Return server
    End Function

    Public Sub Remove(server As DeviceServer)
        server.StopWorking()
        GlobalData.ServerManager.RemoveServer(server.ServerId)
        GlobalData.SectionManager.DeleteSection(server.ServerId)
    End Sub

    Public Function Db() As Telbebex.Data.Database
        Return GlobalData.WHPro.dbApp
    End Function

    Public Function Rows(sql As String, ParamArray args() As Object) As DataRow()
        Return Db.ExecuteDataset(sql, args).Tables(0).Rows.Cast(Of DataRow)().ToArray()
    End Function

    Public Function Scalar(sql As String, ParamArray args() As Object) As Object
        Return Db.ExecuteScalar(sql, args)
    End Function

    ''' <summary>Runs an INSERT and returns the ID of the row it added.</summary>
    Public Function Insert(table As String, columns As String, ParamArray values() As Object) As Integer
        Db.ExecuteNonQuery("INSERT INTO " & table & " (" & columns & ") VALUES (" & String.Join(",", values.Select(Function(v) "?")) & ")", values)
        Return CInt(Db.ExecuteScalar("SELECT MAX(ID) FROM " & table))
    End Function

    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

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

    ''' <summary>
    ''' Answers the message boxes a job shows on this thread with one button, as its user would, and keeps
    ''' what they said.
    ''' </summary>
    Public Class BoxAnswerer
        Implements IDisposable

        Public ReadOnly Said As New List(Of String)
        Private ReadOnly answer As DialogResult
        Private WithEvents ticker As New System.Windows.Forms.Timer With {.Interval = 100}

        Public Sub New(answer As DialogResult)
            Me.answer = answer
            ticker.Start()
        End Sub

        Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles ticker.Tick
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If box.Modal Then
                    Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Said.Add(box.Text & ": " & If(text Is Nothing, "", CStr(text.GetValue(box))))
                    box.DialogResult = answer
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ticker.Stop()
            ticker.Dispose()
        End Sub
    End Class

    ''' <summary>Runs the message loop until the condition holds or the time is up, as the plug-ins' timers need.</summary>
    Public Function PumpUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim [end] As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < [end]
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>A new empty folder under the system's temporary folder.</summary>
    Public Function NewFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "vbjobs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

End Module
