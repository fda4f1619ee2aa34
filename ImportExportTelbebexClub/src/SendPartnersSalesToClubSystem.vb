' Sends partners' unsent sales documents (operation types 2 and 34) to the club web service and
' records each accepted one in the local TelbebexClub table. The caller builds it with a partner
' table whose FoundInSystem flags are already set. It calls InitTable so that the tracking table
' exists, because the unsent-document query reads it, and then calls SendPartnerSalesToClub. For
' each flagged partner, the pending Acct/OperType pairs are queried and each is turned into an
' Operations document, sent with setOrder, and recorded in the table only if the club accepts it.
' Failures are reported through strErrorMessage, and OperationsSentToTelbebexClub counts the
' documents that were recorded.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Math
Imports System.text.RegularExpressions
Imports JalreTia.JSON

Imports JalreTia
Imports JalreTia.GlobalData
Imports Telbebex.Data


''' <summary>
''' Sends each found partner's unsent documents to the club and records each accepted one in
''' TelbebexClub, so later runs skip it.
''' </summary>
Public Class SendPartnersSalesToClubSystem
    Inherits DeviceServer
    Private dtPartners As DataTable
    Private RegistrationCompany As String = String.Empty
    Public OperationsSentToTelbebexClub As Integer = 0
    Public strErrorMessage As String = String.Empty
    Public Sub New(ByVal dtPartners As DataTable)
        Me.dtPartners = dtPartners
        ' Read once per instance from the Registration row flagged IsDefault=-1, and sent as
        ' companyName on every document.
        RegistrationCompany = WHPRO.dbApp.ExecuteScalar("select Company from Registration where IsDefault=-1")
    End Sub
    ''' <summary>
    ''' Makes sure the TelbebexClub tracking table exists for the configured database type. Unknown
    ''' types return False; exceptions also return False and keep the message in strErrorMessage.
    ''' </summary>
    Public Function InitTable() As Boolean
        Try
            ' MSSQL and SQL share one check, while Access and MySQL each use their own
            ' probe-then-create check.
            Select Case WHPRO.config.DatabaseType
                Case Telbebex.Common.TDBAccessType.Access
                    Return CheckForAccessTable()
                Case Telbebex.Common.TDBAccessType.MSSQL, Telbebex.Common.TDBAccessType.SQL
                    Return CheckForMsSQLTable()
                Case Telbebex.Common.TDBAccessType.MySQL
                    Return CheckForMySQLTable()
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            strErrorMessage = ex.Message
        End Try
        ' Reached only after an exception, because every Select branch returns.
        Return False
    End Function

    ''' <summary>
    ''' Only rows with FoundInSystem set by SyncPartnersWithClubSystem are processed. A document is
    ''' counted only when both sending and recording succeed. One the club accepts but that fails to
    ''' record stays out of TelbebexClub, so it is offered again next run. Returns True even when
    ''' single documents fail.
    ''' </summary>
    Public Function SendPartnerSalesToClub() As Boolean
        Try
            ' Read once per run and passed to every document, so all documents in a run use the
            ' same price basis.
            Dim VatPrice = WHPRO.config.VATPrice
            For i As Integer = 0 To dtPartners.Rows.Count - 1
                If dtPartners.Rows(i)("FoundInSystem") = True Then
                    Dim UnSentOperationsAcct As New DataTable
                    UnSentOperationsAcct = GetUnSentOperationsAcctByPartnerID(dtPartners.Rows(i)("ID"))
                    If UnSentOperationsAcct.Rows.Count > 0 Then
                        For j As Integer = 0 To UnSentOperationsAcct.Rows.Count - 1
                            ' A document that fails here is neither marked nor counted and gets no
                            ' error message, so it is simply picked up again on the next run.
                            If PrepareDataAndSendToClubSystem(dtPartners.Rows(i)("CardNumber"), UnSentOperationsAcct.Rows(j)("Acct"), UnSentOperationsAcct.Rows(j)("Opertype"), VatPrice) = True Then
                                ' Marking comes only after the club has accepted the document, so
                                ' the table never lists a document the club did not take.
                                If MarkOperationInSystem(UnSentOperationsAcct.Rows(j)("Acct"), UnSentOperationsAcct.Rows(j)("Opertype")) Then
                                    OperationsSentToTelbebexClub += 1
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            strErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function GetUnSentOperationsAcctByPartnerID(ByVal PartnerID As Integer) As DataTable
        Dim UnSentAcct As New DataTable
        ' Types 2 and 34 are excluded each against their own TelbebexClub rows, so an Acct
        ' recorded under one type does not hide the same Acct number under the other.
        UnSentAcct = WHPRO.dbApp.ExecuteDataset("select acct,opertype from operations  where operations.opertype=2 and operations.partnerid=" & PartnerID & " and acct not in (select acct from TelbebexClub where opertype=2)  group by acct,opertype union all " &
                                                " select acct,opertype from operations  where operations.opertype=34 and operations.partnerid=" & PartnerID & " and acct not in (select acct from TelbebexClub where opertype=34)   group by acct,opertype ").Tables(0)
        Return UnSentAcct
    End Function

    ''' <summary>
    ''' Returns True when the club accepts the document, and also when the operation query returns
    ''' no rows. Any exception, including a failed service call or a reply that does not parse,
    ''' returns False and leaves strErrorMessage unchanged.
    ''' </summary>
    Private Function PrepareDataAndSendToClubSystem(ByVal CardNumber As String, ByVal Acct As Integer, ByVal Opertype As Integer, ByVal VatPrice As Boolean) As Boolean
        Dim ord As Operations = New Operations
        Dim vatFactor As Integer = 0
        ' vatFactor is a 0/1 multiplier on VATOut in the price and rowSum formulas. Example: PriceOut
        ' 10 and VATOut 2 give 10 when VATPrice is set, and 12 otherwise.
        If VatPrice Then
            vatFactor = 0
        Else
            vatFactor = 1
        End If
        With ord
            .companyName = RegistrationCompany
            .cardNumber = CardNumber
            .opertype = Opertype
            Try
                ' Multiplying by -sign flips the stored sign. Example: sign -1, qtty 3, PriceOut
                ' 10, VATOut 2 and vatFactor 1 give quantity 3, price 12 and rowSum 36. The
                ' sumdiscount column starts at 0.00 and is filled in below.
                Dim dtOperations As DataTable = WHPRO.dbApp.ExecuteDataset("Select g.name2 as goodName,g.Measure1 as measureName,-o.sign*o.qtty as quantity,-o.sign*(o.PriceOut+(" & vatFactor & "*o.VATOut)) as price,o.Discount as discount,0.00 as sumdiscount,-(o.PriceOut+(" & vatFactor & "*o.VATOut))*o.qtty*o.sign as rowSum, u.name,ob.Name2 as objectName,o.userrealtime as dateCreated,curr.Currency as currencyName from ((((Operations o left join goods g on o.goodid=g.id) left join Objects ob on o.ObjectID=ob.id) left join Users u on o.OperatorID=u.id) left join Currencies curr on o.CurrencyID=curr.id) where o.OperType=? and o.Acct=?", Opertype, Acct).Tables(0)
                If dtOperations.Rows.Count > 0 Then
                    ' Currency, object and date for the whole document are taken from the first
                    ' row only.
                    .currencyName = dtOperations.Rows(0)("currencyName")
                    .objectName = dtOperations.Rows(0)("objectName")
                    Dim dtc As DateTime = dtOperations.Rows(0)("dateCreated")
                    ' The format string zeroes the seconds before the value is parsed back, so
                    ' 14:35:47 becomes 14:35:00.
                    Dim dateCreated = dtc.ToString("yyyy-MM-dd HH:mm:00")
                    .dateCreated = DateTime.Parse(dateCreated)
                    For i As Integer = 0 To dtOperations.Rows.Count - 1
                        ' Discounts of 0 or less, and of 100 or more, keep sumdiscount at 0;
                        ' excluding 100 also avoids dividing by zero below.
                        If dtOperations.Rows(i)("discount") > 0 AndAlso dtOperations.Rows(i)("discount") < 100 Then
                            ' Price is treated as already discounted, and price/(1-d/100) recovers
                            ' the undiscounted price. Example: price 90, discount 10, quantity 2
                            ' gives 100-90=10 per unit, so sumdiscount is 20.
                            dtOperations.Rows(i)("sumdiscount") = ((dtOperations.Rows(i)("price") / (1 - (dtOperations.Rows(i)("discount") / 100))) - dtOperations.Rows(i)("price")) * dtOperations.Rows(i)("quantity")
                        End If
                    Next

                    ' ToTable followed by Clone yields an empty table with only these seven
                    ' columns, in this order; the loop below fills it in the same column order and
                    ' adds each rowSum to documentTotal.
                    .dtOperations = dtOperations.DefaultView.ToTable(False, "goodName", "measureName", "quantity", "price", "discount", "sumdiscount", "rowSum").Clone()
                    For i As Integer = 0 To dtOperations.Rows.Count - 1
                        .documentTotal += dtOperations.Rows(i)("rowSum")
                        .dtOperations.Rows.Add(dtOperations.Rows(i)("goodName"), dtOperations.Rows(i)("measureName"),
                                               dtOperations.Rows(i)("quantity"), dtOperations.Rows(i)("price"), dtOperations.Rows(i)("discount"), dtOperations.Rows(i)("sumdiscount"), dtOperations.Rows(i)("rowSum"))
                    Next

                    Dim client As telbebexclub.TelbebexClub = New telbebexclub.TelbebexClub
                    ' The request is the whole Operations object as JSON, encoded as UTF-8 and
                    ' then Base64; the reply is decoded the same way in reverse.
                    Dim documentS As String = Json.JsonConvert.SerializeObject(ord)
                    Dim documentByte As Byte() = Encoding.UTF8.GetBytes(documentS)
                    Dim documentBase64 As String = Convert.ToBase64String(documentByte)
                    Dim resultByte As Byte() = Convert.FromBase64String(client.setOrder(documentBase64))
                    Dim resultS As String = Encoding.UTF8.GetString(resultByte)
                    Dim resp As responce = New responce
                    resp = Json.JsonConvert.DeserializeObject(Of responce)(resultS)
                    ' Both conditions must hold, so success with a nonzero errorNo still counts as
                    ' a rejection. Because errorNo is a String, VB converts it to a number for
                    ' this comparison, and text that is not numeric throws and ends in the Catch.
                    If resp.success And resp.errorNo = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                ' When there are no operation rows nothing is sent, yet True is returned, so the
                ' caller still records this Acct/OperType pair.
                Return True
            Catch ex As Exception
                Return False
            End Try
        End With

    End Function
    Private Function MarkOperationInSystem(ByVal Acct As Integer, ByVal Opertype As Integer) As Boolean
        Try
            ' The time is written as formatted text, so a row is only ever inserted with a
            ' UserRealTime value.
            WHPRO.dbApp.ExecuteNonQuery("INSERT INTO TelbebexClub (OperType,Acct,UserRealTime) VALUES (?,?,?)", CStr(Opertype), Acct, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Return True
        Catch ex As Exception
            strErrorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function CheckForMsSQLTable() As Boolean
        Try
            ' The sysobjects guard creates the table only when no user table of that name exists,
            ' so the call returns True whether the table was created or already there.
            WHPRO.dbApp.ExecuteNonQuery("if not exists (select * from sysobjects where name='TelbebexClub' and xtype='U') CREATE TABLE [dbo].[TelbebexClub](  " &
vbTab & "[ID] [int] IDENTITY(1,1) NOT NULL, " &
" " & vbTab & "[OperType] [int] NOT NULL, " &
" " & vbTab & "[Acct] [int] NOT NULL, " &
" " & vbTab & "[UserRealTime] [datetime] NOT NULL,  " &
" CONSTRAINT [PK_TelbebexClub] PRIMARY KEY CLUSTERED   " &
"([ID] ASC )" &
"  WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]) ON [PRIMARY] ")
            Return True
        Catch ex As Exception
            strErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function CheckForAccessTable() As Boolean
        Dim Exist As Boolean = False
        Try
            ' Existence is tested by querying the table; if the query succeeds the function
            ' returns True at once, and any failure is taken to mean the table is missing.
            WHPRO.dbApp.ExecuteDataset("Select top 1 ID from TelbebexClub")
            Exist = True
            Return True
        Catch ex As Exception
            Exist = False
        End Try
        Try
            If Exist = False Then
                ' Runs only after the probe failed, and the result is True if the table is
                ' created.
                WHPRO.dbApp.ExecuteNonQuery("CREATE TABLE TelbebexClub(" &
                            vbTab & vbTab & vbTab & "[ID] AUTOINCREMENT PRIMARY KEY, " &
                            vbTab & "[OperType] INTEGER," & vbTab & vbTab & vbTab & vbTab & vbTab &
                            "[Acct] INTEGER," & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                            "[UserRealTime] DATETIME DEFAULT NOW() )")
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            strErrorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function CheckForMySQLTable() As Boolean
        Dim Exist As Boolean = False
        Try
            ' Uses the same probe-then-create pattern as the Access check, but with MySQL LIMIT
            ' syntax and backtick quoting.
            WHPRO.dbApp.ExecuteDataset("Select ID from TelbebexClub limit 1")
            Exist = True
            Return True
        Catch ex As Exception
            Exist = False
        End Try
        Try
            If Exist = False Then
                ' Unlike the Access table, UserRealTime has no default here, so it relies on the
                ' insert supplying the time.
                WHPRO.dbApp.ExecuteNonQuery("CREATE TABLE TelbebexClub(" &
                            vbTab & vbTab & vbTab & "`ID` INT AUTO_INCREMENT PRIMARY KEY, " &
                            vbTab & "`OperType` INT," & vbTab & vbTab & vbTab & vbTab & vbTab &
                            "`Acct` INT," & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                            "`UserRealTime` DATETIME )")
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            strErrorMessage = ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Describes the JSON reply from setOrder. errorNo is a String, and data is left untyped.
''' </summary>
Public Class responce
    Public errorNo As String
    Public success As Boolean
    Public data As Object
End Class
