' Stand-in for the Warehouse Pro vendor library (Telbebex.Operations): documents written to the operations,
' payments and store tables.
'
' operations.OperType per document, and Sign (the direction of the store quantity):
'   1 delivery +1, 2 sale -1, 3 waste -1, 4 revision (the counted difference, +1), 5 production materials -1,
'   6 production products +1, 7 transfer out -1, 8 transfer in +1, 9 write-off -1, 19 order 0 (no stock), 34 refund +1.
'   Production reads the recipes: 20 ingredient rows and 21 product row of one Acct.
' payments rows: Mode -1 the amount due (EndDate = date + partner's PaymentDays), Mode 1 each amount paid;
'   Sign +1 money in (sale), -1 money out (delivery, refund).
Imports Telbebex.Common.CommonModule
Imports Telbebex.Data
Imports Telbebex.Setup

Namespace Telbebex.Operations

    ' One line of a document: the columns of operations plus the good's descriptive data.
    Public Class OperationData
        Public GoodID As Integer
        Public Code, Name, Measure, Barcode1, Catalog1, Currency, Lot, SerialNo, Location As String
        Public Quantity, PriceIn, PriceOut, FixedPrice, Discount, VATValue As Double
        Public Ratio As Double = 1
        Public CurrencyRate As Double = 1
        Public CurrencyID As Integer = 1
        Public LotID As Integer
        Public IsFixedPrice, IsRecipe As Boolean
    End Class

    Public Class OperationOptions
        Public HasPayment As Boolean
    End Class

    Public Class Payments
        Public PaymentTable As DataTable
    End Class

    ' Save found the document number already taken.
    Public Class ConcurrencyException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public MustInherit Class operations

        Private Shared ReadOnly Columns As Object() = {
            "GoodID", GetType(Integer), "Code", GetType(String), "Name", GetType(String), "Measure", GetType(String),
            "Barcode1", GetType(String), "Catalog1", GetType(String), "Quantity", GetType(Double), "PriceIn", GetType(Double),
            "PriceOut", GetType(Double), "FixedPrice", GetType(Double), "IsFixedPrice", GetType(Boolean), "IsRecipe", GetType(Boolean),
            "Discount", GetType(Double), "VATValue", GetType(Double), "Ratio", GetType(Double), "Currency", GetType(String),
            "CurrencyID", GetType(Integer), "CurrencyRate", GetType(Double), "Lot", GetType(String), "LotID", GetType(Integer),
            "SerialNo", GetType(String), "Location", GetType(String)}

        Protected ReadOnly db As Database
        Protected ReadOnly cfg As Configuration
        Protected ReadOnly operType As Integer
        Protected sign As Integer
        Protected paySign As Integer
        Protected needsPartner As Boolean
        Protected byPriceIn As Boolean
        Private loadedAcct As Integer

        Public OperationTable As DataTable
        Public DocNumber As Integer
        Public DocDate As Date = Date.Now
        Public DocNote As String = ""
        Public ObjectID As Integer
        Public PartnerID As Integer
        Public OperatorID As Integer
        Public Options As New OperationOptions()
        Public Payment As Payments
        Public PriceGroupToUpdate As GoodPriceGroup = GoodPriceGroup.Price2
        Public InvalidData As TInvalidData?

        Protected Sub New(db As Database, cfg As Configuration, operType As Integer, sign As Integer)
            Me.db = db : Me.cfg = cfg : Me.operType = operType : Me.sign = sign
            ClearOperation()
        End Sub

        ' The OperTypes this document writes.
        Protected Overridable ReadOnly Property Types As Integer()
            Get
                Return {operType}
            End Get
        End Property

        ' Starts an empty document: one placeholder line whose GoodID is 0, no payment.
        Public Sub ClearOperation()
            OperationTable = New DataTable("operations")
            For i As Integer = 0 To Columns.Length - 1 Step 2
                OperationTable.Columns.Add(CStr(Columns(i)), CType(Columns(i + 1), Type))
            Next
            AddOperationRow(New OperationData())
            Payment = Nothing : DocNumber = 0 : DocDate = Date.Now : DocNote = "" : InvalidData = Nothing : loadedAcct = 0
        End Sub

        Public Sub AddOperationRow(data As OperationData)
            OperationTable.Rows.Add(RowValues(data))
        End Sub

        ' The user written as the document's operator (011).
        Public Sub FillOperator(userID As Integer)
            OperatorID = userID
        End Sub

        Public Sub ModifyOperationRow(index As Integer, data As OperationData)
            OperationTable.Rows(index).ItemArray = RowValues(data)
        End Sub

        Public Sub DeleteOperationRow(index As Integer)
            OperationTable.Rows.RemoveAt(index)
        End Sub

        Public Function GetOperationRow(index As Integer) As OperationData
            Dim r As DataRow = OperationTable.Rows(index), d As New OperationData()
            d.GoodID = CInt(r("GoodID")) : d.Code = CStr(r("Code")) : d.Name = CStr(r("Name")) : d.Measure = CStr(r("Measure"))
            d.Barcode1 = CStr(r("Barcode1")) : d.Catalog1 = CStr(r("Catalog1")) : d.Quantity = CDbl(r("Quantity"))
            d.PriceIn = CDbl(r("PriceIn")) : d.PriceOut = CDbl(r("PriceOut")) : d.FixedPrice = CDbl(r("FixedPrice"))
            d.IsFixedPrice = CBool(r("IsFixedPrice")) : d.IsRecipe = CBool(r("IsRecipe")) : d.Discount = CDbl(r("Discount"))
            d.VATValue = CDbl(r("VATValue")) : d.Ratio = CDbl(r("Ratio")) : d.Currency = CStr(r("Currency"))
            d.CurrencyID = CInt(r("CurrencyID")) : d.CurrencyRate = CDbl(r("CurrencyRate")) : d.Lot = CStr(r("Lot"))
            d.LotID = CInt(r("LotID")) : d.SerialNo = CStr(r("SerialNo")) : d.Location = CStr(r("Location"))
            Return d
        End Function

        Private Shared Function RowValues(d As OperationData) As Object()
            Return {d.GoodID, If(d.Code, ""), If(d.Name, ""), If(d.Measure, ""), If(d.Barcode1, ""), If(d.Catalog1, ""),
                    d.Quantity, d.PriceIn, d.PriceOut, d.FixedPrice, d.IsFixedPrice, d.IsRecipe, d.Discount, d.VATValue, d.Ratio,
                    If(d.Currency, ""), d.CurrencyID, d.CurrencyRate, If(d.Lot, ""), d.LotID, If(d.SerialNo, ""), If(d.Location, "")}
        End Function

        ' The real lines (the placeholder and other GoodID 0 rows are left out).
        Protected Function Lines() As List(Of DataRow)
            Return OperationTable.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso CInt(r("GoodID")) <> 0).ToList()
        End Function

        ' Sum of the lines at the document's price (purchase price for stock documents), after discount, with VAT.
        Public ReadOnly Property TotalSum As Double
            Get
                Dim sum As Double = 0
                For Each r As DataRow In Lines()
                    Dim price As Double = CDbl(r(If(byPriceIn, "PriceIn", "PriceOut"))) * (1 - CDbl(r("Discount")) / 100)
                    If Not cfg.VATPrice Then price *= 1 + CDbl(r("VATValue")) / 100
                    sum += CDbl(r("Quantity")) * price
                Next
                Return Math.Round(sum, 2)
            End Get
        End Property

        Public ReadOnly Property SumToPay As Double
            Get
                Return TotalSum
            End Get
        End Property

        Public Function GetSupposedNextAcct() As Integer
            Return CInt(db.ExecuteScalar("SELECT COALESCE(MAX(Acct), 0) + 1 FROM operations WHERE OperType = ?", operType))
        End Function

        ' Creates the payment table (reset drops earlier rows) and adds one cash row of SumToPay.
        Public Sub InitPayment(reset As Boolean, acct As Integer)
            If reset OrElse Payment Is Nothing Then
                Dim t As New DataTable("payments")
                For Each c As String In {"Acct", "OperType", "PartnerID", "ObjectID", "UserID", "Mode", "Sign", "Type"}
                    t.Columns.Add(c, GetType(Integer))
                Next
                t.Columns.Add("Qtty", GetType(Double)) : t.Columns.Add("Date", GetType(Date))
                t.Columns.Add("EndDate", GetType(Date)) : t.Columns.Add("TransactionNumber", GetType(String))
                Payment = New Payments With {.PaymentTable = t}
            End If
            Payment.PaymentTable.Rows.Add(acct, operType, PartnerID, ObjectID, OperatorID, 1, paySign, CInt(TPaymentType.Cash),
                                          SumToPay, DocDate, DocDate, "")
        End Sub

        Public Function Validate() As Boolean
            InvalidData = Invalid()
            Return Not InvalidData.HasValue
        End Function

        Protected Overridable Function Invalid() As TInvalidData?
            If Lines().Count = 0 Then Return Problem("GoodID", "The document has no goods.")
            If ObjectID = 0 Then Return Problem("ObjectID", "No object is chosen.")
            If needsPartner AndAlso PartnerID = 0 Then Return Problem("PartnerID", "No partner is chosen.")
            Return Nothing
        End Function

        Protected Shared Function Problem(column As String, message As String) As TInvalidData?
            Return New TInvalidData With {.ColumnName = column, .Message = message}
        End Function

        ' Writes the document: operations rows, store quantities and (for a new document) its payments.
        Public Function Save() As Boolean
            If Not Validate() Then Return False
            If DocNumber = 0 Then DocNumber = GetSupposedNextAcct()
            Dim own As Boolean = Not db.InTransaction
            If own Then db.BeginTransaction()
            Try
                Dim typeList As String = String.Join(",", Types)
                If loadedAcct <> 0 AndAlso loadedAcct = DocNumber Then
                    ' A document loaded from the database is replaced: its old rows leave the store first.
                    For Each r As DataRow In db.ExecuteDataset("SELECT ObjectID, GoodID, Qtty, [Sign], Lot FROM operations WHERE Acct = ? AND OperType IN (" & typeList & ")", DocNumber).Tables(0).Rows
                        Store(CInt(r("ObjectID")), CInt(r("GoodID")), -CDbl(r("Qtty")) * CInt(r("Sign")), r("Lot").ToString(), 0, 0)
                    Next
                    db.ExecuteNonQuery("DELETE FROM operations WHERE Acct = ? AND OperType IN (" & typeList & ")", DocNumber)
                ElseIf CInt(db.ExecuteScalar("SELECT COUNT(*) FROM operations WHERE Acct = ? AND OperType IN (" & typeList & ")", DocNumber)) > 0 Then
                    Throw New ConcurrencyException("Document " & DocNumber & " already exists.")
                End If
                WriteLines()
                If Options.HasPayment AndAlso loadedAcct = 0 Then WritePayments()
                If own Then db.CommitTransaction()
                Return True
            Catch
                If own Then db.RollBackTransaction()
                Throw
            End Try
        End Function

        Protected Overridable Sub WriteLines()
            For Each r As DataRow In Lines()
                Insert(operType, ObjectID, r, sign, CDbl(r("Quantity")))
            Next
        End Sub

        ' One operations row (price after discount, VAT amounts per unit) and its store change.
        Protected Sub Insert(type As Integer, objectID As Integer, r As DataRow, rowSign As Integer, qtty As Double)
            Dim priceOut As Double = CDbl(r("PriceOut")) * (1 - CDbl(r("Discount")) / 100), priceIn As Double = CDbl(r("PriceIn"))
            Dim lot As String = If(CStr(r("Lot")) = "", " ", CStr(r("Lot")))
            db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, [Sign], PriceIn, PriceOut, " &
                               "VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, Note, SrcDocID, UserID, UserRealTime) " &
                               "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 0, ?, ?)",
                               type, DocNumber, r("GoodID"), PartnerID, objectID, OperatorID, qtty, rowSign, priceIn, priceOut,
                               Vat(priceIn, CDbl(r("VATValue"))), Vat(priceOut, CDbl(r("VATValue"))), r("Discount"), r("CurrencyID"),
                               r("CurrencyRate"), DocDate.Date, lot, r("LotID"), If(DocNote, ""), cfg.ActiveUserID, Date.Now)
            If rowSign <> 0 Then Store(objectID, CInt(r("GoodID")), rowSign * qtty, lot, CInt(r("LotID")), priceIn)
        End Sub

        Private Function Vat(price As Double, percent As Double) As Double
            Return If(cfg.VATPrice, price * percent / (100 + percent), price * percent / 100)
        End Function

        ' Adds delta to the good's store row in the object (its lot's row when working with lots).
        Protected Sub Store(objectID As Integer, goodID As Integer, delta As Double, lot As String, lotID As Integer, price As Double)
            Dim where As String = " WHERE ObjectID = ? AND GoodID = ?" & If(cfg.Lot, " AND Lot = ?", "")
            If db.ExecuteNonQuery("UPDATE store SET Qtty = Qtty + ?" & where & " ORDER BY ID LIMIT 1", delta, objectID, goodID, lot) = 0 Then
                db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot, LotID, LotOrder) VALUES (?, ?, ?, ?, ?, ?, 1)",
                                   objectID, goodID, delta, price, lot, lotID)
            End If
        End Sub

        Private Sub WritePayments()
            Dim days As Object = db.ExecuteScalar("SELECT PaymentDays FROM partners WHERE ID = ?", PartnerID)
            Dim due As Date = DocDate.Date.AddDays(If(days Is Nothing OrElse TypeOf days Is DBNull, 0, CInt(days)))
            Dim sql As String = "INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, [Sign], [Date], UserID, ObjectID, UserRealTime, [Type], TransactionNumber, EndDate) " &
                                "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            db.ExecuteNonQuery(sql, DocNumber, operType, PartnerID, TotalSum, -1, paySign, DocDate.Date, cfg.ActiveUserID, ObjectID, Date.Now, CInt(TPaymentType.Cash), "", due)
            If Payment Is Nothing Then Return
            For Each p As DataRow In Payment.PaymentTable.Rows
                If CDbl(p("Qtty")) = 0 Then Continue For
                db.ExecuteNonQuery(sql, DocNumber, operType, PartnerID, p("Qtty"), 1, paySign, DocDate.Date, cfg.ActiveUserID, ObjectID, Date.Now,
                                   p("Type"), If(p("TransactionNumber") Is DBNull.Value, "", p("TransactionNumber")), DocDate.Date)
            Next
        End Sub

        Public Sub LoadOperationFromDatabase(type As TOperType, acct As Integer)
            LoadDocument(CInt(type), acct)
        End Sub

        Public Sub LoadOperationFromDatabase(acct As Integer)
            LoadDocument(operType, acct)
        End Sub

        Private Sub LoadDocument(type As Integer, acct As Integer)
            ClearOperation()
            Dim t As DataTable = db.ExecuteDataset("SELECT o.*, g.Code AS GCode, g.Name AS GName, g.Measure1, g.BarCode1, g.Catalog1, g.Ratio AS GRatio, " &
                "g.IsRecipe, g.PriceOut2, g.[Type] AS GType, v.VATValue FROM operations o LEFT JOIN goods g ON g.ID = o.GoodID " &
                "LEFT JOIN vatgroups v ON v.ID = g.TaxGroup WHERE o.OperType = ? AND o.Acct = ? ORDER BY o.ID", type, acct).Tables(0)
            If t.Rows.Count = 0 Then Return
            OperationTable.Rows.Clear()
            Dim h As DataRow = t.Rows(0)
            DocNumber = acct : DocDate = CDate(h("Date")) : DocNote = h("Note").ToString()
            ObjectID = CInt(h("ObjectID")) : PartnerID = CInt(h("PartnerID")) : OperatorID = CInt(h("OperatorID"))
            For Each r As DataRow In t.Rows
                Dim d As New OperationData(), disc As Double = N(r("Discount"))
                d.GoodID = CInt(r("GoodID")) : d.Code = r("GCode").ToString() : d.Name = r("GName").ToString() : d.Measure = r("Measure1").ToString()
                d.Barcode1 = r("BarCode1").ToString() : d.Catalog1 = r("Catalog1").ToString() : d.Quantity = N(r("Qtty"))
                d.PriceIn = N(r("PriceIn")) : d.PriceOut = If(disc < 100, N(r("PriceOut")) / (1 - disc / 100), 0) : d.Discount = disc
                d.FixedPrice = N(r("PriceOut2")) : d.IsFixedPrice = N(r("GType")) = CInt(GoodType.FixedPriceGood)
                d.IsRecipe = N(r("IsRecipe")) <> 0 : d.VATValue = N(r("VATValue")) : d.Ratio = If(N(r("GRatio")) = 0, 1, N(r("GRatio")))
                d.CurrencyID = CInt(N(r("CurrencyID"))) : d.CurrencyRate = N(r("CurrencyRate")) : d.Lot = r("Lot").ToString().Trim()
                d.LotID = CInt(N(r("LotID")))
                AddOperationRow(d)
            Next
            loadedAcct = acct
        End Sub

        Private Shared Function N(v As Object) As Double
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, 0, Convert.ToDouble(v))
        End Function

        ' The recipe (OperType 21 product row, 20 ingredient rows) of a good: its Acct, or 0; made = its product quantity.
        Friend Shared Function Recipe(db As Database, goodID As Integer, ByRef made As Double) As Integer
            Dim acct As Object = db.ExecuteScalar("SELECT MAX(Acct) FROM operations WHERE OperType = 21 AND GoodID = ?", goodID)
            If acct Is Nothing OrElse TypeOf acct Is DBNull Then Return 0
            made = N(db.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE OperType = 21 AND Acct = ? AND GoodID = ?", acct, goodID))
            Return If(made = 0, 0, CInt(acct))
        End Function

    End Class

    Public Class Sale
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration, type As TOperType)
            MyBase.New(db, cfg, CInt(type), -1)
            paySign = 1 : needsPartner = True : Options.HasPayment = True
        End Sub
    End Class

    Public Class Refund
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 34, 1)
            paySign = -1 : needsPartner = True : Options.HasPayment = True
        End Sub
    End Class

    Public Class Delivery
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 1, 1)
            paySign = -1 : needsPartner = True : byPriceIn = True : Options.HasPayment = True
        End Sub
    End Class

    Public Class Order
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 19, 0)
            needsPartner = True
        End Sub
    End Class

    Public Class WriteOff
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 9, -1)
            byPriceIn = True
        End Sub
    End Class

    Public Class Waste
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 3, -1)
            byPriceIn = True
        End Sub
    End Class

    ' Transfer out of ObjectID (7) into ObjectToID (8).
    Public Class Transfer
        Inherits operations
        Public ObjectToID As Integer

        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 7, -1)
            byPriceIn = True
        End Sub

        Protected Overrides ReadOnly Property Types As Integer()
            Get
                Return {7, 8}
            End Get
        End Property

        Protected Overrides Function Invalid() As TInvalidData?
            Dim p As TInvalidData? = MyBase.Invalid()
            If Not p.HasValue AndAlso (ObjectToID = 0 OrElse ObjectToID = ObjectID) Then p = Problem("ObjectToID", "No other object to transfer into.")
            Return p
        End Function

        Protected Overrides Sub WriteLines()
            For Each r As DataRow In Lines()
                Insert(7, ObjectID, r, -1, CDbl(r("Quantity")))
                Insert(8, ObjectToID, r, 1, CDbl(r("Quantity")))
            Next
        End Sub
    End Class

    ' Stock-taking: each line holds the counted quantity; the row records the difference to the store.
    Public Class Revision
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 4, 1)
            byPriceIn = True
        End Sub

        Protected Overrides Sub WriteLines()
            For Each r As DataRow In Lines()
                Dim current As Object = db.ExecuteScalar("SELECT SUM(Qtty) FROM store WHERE ObjectID = ? AND GoodID = ?", ObjectID, r("GoodID"))
                Dim had As Double = If(current Is Nothing OrElse TypeOf current Is DBNull, 0, Convert.ToDouble(current))
                Insert(4, ObjectID, r, 1, CDbl(r("Quantity")) - had)
            Next
        End Sub
    End Class

    ' Production by recipe: the lines are the products (6); their recipes' ingredients leave the store (5).
    Public Class ProductionStandard
        Inherits operations
        Public Sub New(db As Database, dbRepl As Database, cfg As Configuration)
            MyBase.New(db, cfg, 6, 1)
            byPriceIn = True
        End Sub

        Protected Overrides ReadOnly Property Types As Integer()
            Get
                Return {6, 5}
            End Get
        End Property

        Protected Overrides Sub WriteLines()
            For Each r As DataRow In Lines()
                Insert(6, ObjectID, r, 1, CDbl(r("Quantity")))
                Dim made As Double, acct As Integer = Recipe(db, CInt(r("GoodID")), made)
                If acct = 0 Then Continue For
                For Each m As DataRow In db.ExecuteDataset("SELECT o.GoodID, o.Qtty, g.PriceIn FROM operations o JOIN goods g ON g.ID = o.GoodID " &
                                                           "WHERE o.OperType = 20 AND o.Acct = ? ORDER BY o.ID", acct).Tables(0).Rows
                    Dim line As DataRow = OperationTable.NewRow()
                    line.ItemArray = r.ItemArray
                    line("GoodID") = m("GoodID") : line("PriceIn") = m("PriceIn") : line("PriceOut") = 0 : line("Discount") = 0
                    Insert(5, ObjectID, line, -1, CDbl(r("Quantity")) * Convert.ToDouble(m("Qtty")) / made)
                Next
            Next
        End Sub
    End Class

    ' Sets the purchase price of a production document's products to their recipe's ingredient cost.
    Public Class RecalculatePriceIn
        Private ReadOnly db As Database

        Public Sub New(db As Database, cfg As Configuration)
            Me.db = db
        End Sub

        Public Sub Recalculate(type As TOperType, acct As Integer)
            For Each r As DataRow In db.ExecuteDataset("SELECT ID, GoodID FROM operations WHERE OperType = ? AND Acct = ?", type, acct).Tables(0).Rows
                Dim made As Double, recipeAcct As Integer = operations.Recipe(db, CInt(r("GoodID")), made)
                If recipeAcct = 0 Then Continue For
                Dim cost As Object = db.ExecuteScalar("SELECT SUM(o.Qtty * g.PriceIn) FROM operations o JOIN goods g ON g.ID = o.GoodID " &
                                                      "WHERE o.OperType = 20 AND o.Acct = ?", recipeAcct)
                If cost Is Nothing OrElse TypeOf cost Is DBNull Then Continue For
                db.ExecuteNonQuery("UPDATE operations SET PriceIn = ? WHERE ID = ?", Convert.ToDouble(cost) / made, r("ID"))
            Next
        End Sub
    End Class

End Namespace
