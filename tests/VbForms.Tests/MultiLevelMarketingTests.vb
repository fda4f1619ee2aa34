Imports System.IO
Imports System.Windows.Forms
Imports JalreTia
Imports Xunit

''' <summary>
''' 047: with automatic charge on, starting the server totals each partner's sales of the period,
''' credits the referrers up the levels set in My.Settings, writes the CSV and, once the
''' confirmation window is continued, the bonus payments.
''' </summary>
<Collection("Host")>
Public Class MultiLevelMarketingTests

    Private Shared Function Settings(server As DeviceServer) As Configuration.ApplicationSettingsBase
        Dim t As Type = server.GetType().Assembly.GetType("WarehouseProElectronicPointsMultiLvl.My.MySettings")
        Return CType(t.GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
    End Function

    <Fact>
    Public Sub Bonuses_CreditThePartnerAndItsReferrersAndArePaidOnContinue()
        GlobalData.WHProInit(False)
        Dim db = GlobalData.WHPro.dbApp
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Warehouse Pro writes a blank (" ") into an empty referrer field; rows other tests' stand-ins
        ' wrote leave it NULL.
        db.ExecuteNonQuery("UPDATE Partners SET BankVATName=' ' WHERE BankVATName IS NULL")
        db.ExecuteNonQuery("DELETE FROM ApplicationLog WHERE MessageSource='Utility Center - Multi level marketing'")
        ' A (a first-level partner) invited B, B invited C.
        Dim ids As New List(Of Integer)
        Dim parent As String = " "
        For Each name In {"A", "B", "C"}
            db.ExecuteNonQuery("INSERT INTO Partners (Code, Company, Company2, BankAcct, BankVATName, Type, Deleted, GroupID) VALUES (?,?,?,?,?,0,0,1)",
                               name & tag, name & tag, name & tag, If(name = "A", "1", " "), parent)
            ids.Add(CInt(db.ExecuteScalar("SELECT ID FROM Partners WHERE Code=?", name & tag)))
            parent = ids.Last().ToString()
        Next
        ' C also invited D, whom the list (by company) shows before C; a first-level partner with no sales comes last.
        For Each p In {New String() {"0D", parent, " "}, New String() {"ЯЯ", " ", "1"}}
            db.ExecuteNonQuery("INSERT INTO Partners (Code, Company, Company2, BankAcct, BankVATName, Type, Deleted, GroupID) VALUES (?,?,?,?,?,0,0,1)",
                               p(0) & tag, p(0) & tag, p(0) & tag, p(2), p(1))
            ids.Add(CInt(db.ExecuteScalar("SELECT ID FROM Partners WHERE Code=?", p(0) & tag)))
        Next
        ' Sales in January 2031: A 100, B 200, C 300; C's February sale is outside the period.
        For Each s In {New Object() {0, 100, "2031-01-10"}, New Object() {1, 200, "2031-01-15"}, New Object() {2, 300, "2031-01-20"}, New Object() {2, 999, "2031-02-02"}}
            db.ExecuteNonQuery("INSERT INTO Payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, Type) VALUES (1,2,?,?,-1,-1,?,1,1,1)",
                               ids(CInt(s(0))), s(1), DateTime.Parse(CStr(s(2))))
        Next

        Dim server As DeviceServer = HostFixture.NewServer("MLM", "WarehousePro Multi Level Marketing",
            Sub(c)
                c.StartTypeSendData = StartTypes.TurningOff
                c.AlternativeUnload = True
                c.StartDate = New DateTime(2031, 1, 1)
                c.EndDate = New DateTime(2031, 1, 31)
            End Sub)
        ' Own bonus 5 %, first referrer 3 %, second referrer 2 %.
        Dim my As Configuration.ApplicationSettingsBase = Settings(server)
        my("LevelDepth") = CByte(2)
        my("SystemType") = CByte(1)
        my("Field0") = "5;0;0"
        my("Field1") = "3;0;0"
        my("Field2") = "2;0;0"

        ' The user continues the confirmation window as soon as it shows.
        Dim shown As Boolean = False, treeHasD As Boolean = False
        Dim charge As Action(Of DeviceServer) =
            Sub(s)
                Dim clicker As New Timer With {.Interval = 200}
                AddHandler clicker.Tick,
                    Sub()
                        For Each f As Form In Application.OpenForms
                            If f.GetType().Name = "ShowWarning" Then
                                shown = True
                                treeHasD = CType(f.Controls.Find("TreeView2", True)(0), TreeView).Nodes.Find(CStr(ids(3)), True).Length = 1
                                clicker.Stop()
                                CType(f.Controls.Find("btnContinue", True)(0), Button).PerformClick()
                                Exit For
                            End If
                        Next
                    End Sub
                clicker.Start()
                Try
                    s.StartWorking()
                Finally
                    clicker.Dispose()
                End Try
            End Sub
        charge(server)
        Try
            Assert.True(shown, server.ServerMessage)
            Assert.True(treeHasD)
            Assert.False(server.Started)
            Dim paid As DataTable = db.ExecuteDataset("SELECT PartnerID, Qtty FROM Payments WHERE OperType=36 AND Mode=1 AND PartnerID IN (?,?,?) ORDER BY PartnerID", ids(0), ids(1), ids(2)).Tables(0)
            ' A: 100 x 5 % + 200 x 3 % (B) + 300 x 2 % (C) = 17; B: 200 x 5 % + 300 x 3 % = 19; C: 300 x 5 % = 15.
            Assert.Equal(New Double() {17, 19, 15}, paid.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r("Qtty"))).ToArray())
            Assert.Equal("Period: 01.01.2031-31.01.2031", db.ExecuteScalar("SELECT Message FROM ApplicationLog WHERE MessageSource='Utility Center - Multi level marketing' AND Message LIKE 'Period:%'"))
            Dim csv As String = File.ReadAllText(GlobalData.AppWorkingFolder & "Bonuses_" & Now.ToString("dd.MM.yyyy") & ".csv")
            Assert.Contains("C" & tag & ",", csv)
            Assert.Contains("C" & tag & "\B" & tag & "\A" & tag, csv)
            ' February is charged next, after January's logged period (dd.MM.yyyy) is read under this en-US culture:
            ' C's 999 gives A 19.98, B 29.97 and C 49.95 more.
            charge(HostFixture.NewServer("MLM February", "WarehousePro Multi Level Marketing",
                Sub(c)
                    c.StartTypeSendData = StartTypes.TurningOff
                    c.AlternativeUnload = True
                    c.StartDate = New DateTime(2031, 2, 1)
                    c.EndDate = New DateTime(2031, 2, 28)
                End Sub))
            paid = db.ExecuteDataset("SELECT PartnerID, SUM(Qtty) AS Qtty FROM Payments WHERE OperType=36 AND Mode=1 AND PartnerID IN (?,?,?) GROUP BY PartnerID ORDER BY PartnerID", ids(0), ids(1), ids(2)).Tables(0)
            Assert.Equal(New Double() {36.98, 48.97, 64.95}, paid.Rows.Cast(Of DataRow)().Select(Function(r) Math.Round(CDbl(r("Qtty")), 2)).ToArray())
        Finally
            ' 035 reads the same column as suppliers' licences: the chain goes with the test.
            db.ExecuteNonQuery("DELETE FROM Payments WHERE PartnerID IN (?,?,?,?,?)", ids.Cast(Of Object)().ToArray())
            db.ExecuteNonQuery("DELETE FROM Partners WHERE ID IN (?,?,?,?,?)", ids.Cast(Of Object)().ToArray())
        End Try
    End Sub

    <Fact>
    Public Sub ManualCharge_StartOpensTheLoginWhichOpensMainOnlyForAKnownUser()
        GlobalData.WHProInit(False)
        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Partners SET BankVATName=' ' WHERE BankVATName IS NULL")
        Dim server As DeviceServer = HostFixture.NewServer("MLM manual", "WarehousePro Multi Level Marketing",
            Sub(c)
                c.StartTypeSendData = StartTypes.TurningOff
                c.AlternativeUnload = False
                c.StartDate = New DateTime(2031, 3, 1)
                c.EndDate = New DateTime(2031, 3, 31)
            End Sub)
        server.StartWorking()
        Dim login As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "Login")
        Try
            Assert.False(server.Started)
            Assert.Equal(" and ppp.date>='2031-03-01' and ppp.date<='2031-03-31' ", login.GetType().GetField("Dates").GetValue(login))
            CType(AlcoholicDeclarationTests.Member(login, "CbUser"), ComboBox).SelectedValue = 1
            CType(AlcoholicDeclarationTests.Member(login, "BoxPassword"), TextBox).Text = "wrong"
            Assert.Null(AlcoholicDeclarationTests.Invoke(login, "SignIn"))
            CType(AlcoholicDeclarationTests.Member(login, "BoxPassword"), TextBox).Text = ""
            Dim main As Form = CType(AlcoholicDeclarationTests.Invoke(login, "SignIn"), Form)
            Assert.Equal(CByte(3), main.GetType().GetField("UserLevel").GetValue(main))
            main.Show()
            Assert.True(CType(main.Controls.Find("ButtSettings", True)(0), Button).Visible)
            main.Close()
        Finally
            login.Close()
        End Try
    End Sub
End Class
