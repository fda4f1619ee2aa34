' Stand-in for the Warehouse Pro vendor library (Telbebex.Nomenclatures): goods, partners, objects, users, groups,
' VAT groups and the default currency, read from and written to their tables.
Imports Telbebex.Common.CommonModule
Imports Telbebex.Data
Imports Telbebex.Setup

Namespace Telbebex.Nomenclatures

    Public Interface INomenclature
        ' Every "found" name the parts write is 0.
        Enum SearchResultsType
            Found = 0
            Record = 0
            SearchSuccessful = 0
            OneResult = 0
            rtFoundUnique = 0
            OK = 0
            Successful = 0
            _FoundByCode = 0
            FoundByID = 0
            srtExistingObject = 0
            LocatedAndSuccessed = 0
            [Nothing] = 1
        End Enum
    End Interface

    ' A table of records: Find loads the current record, Add/Edit/Delete write it, Load fills NomenclatureDataSet.
    Public MustInherit Class Nomenclature
        Implements INomenclature

        Protected ReadOnly db As Database
        Protected ReadOnly cfg As Configuration
        Public NomenclatureDataSet As New DataSet()

        Protected Sub New(db As Database, cfg As Configuration)
            Me.db = db : Me.cfg = cfg
        End Sub

        Protected MustOverride ReadOnly Property Table As String
        Protected MustOverride ReadOnly Property TextColumns As String()
        Protected MustOverride Property RecordID As Integer
        Protected MustOverride Sub ReadRecord(row As DataRow)
        ' Column, value, column, value, ... of the current record (without ID).
        Protected MustOverride Function Values() As Object()

        Protected Overridable ReadOnly Property SelectSql As String
            Get
                Return "SELECT x.* FROM " & Table & " x"
            End Get
        End Property

        Public Function Find(id As Integer) As INomenclature.SearchResultsType
            Return FindBy("ID", id)
        End Function

        Public Function Find(id As Long) As INomenclature.SearchResultsType
            Return Find(CInt(id))
        End Function

        ' A code, a name (or another text column of the table), else an ID written as text.
        Public Function Find(text As String) As INomenclature.SearchResultsType
            If String.IsNullOrWhiteSpace(text) Then Return INomenclature.SearchResultsType.Nothing
            For Each column As String In TextColumns
                If FindBy(column, text) = INomenclature.SearchResultsType.Found Then Return INomenclature.SearchResultsType.Found
            Next
            Dim id As Integer
            If Integer.TryParse(text.Trim(), id) Then Return Find(id)
            Return INomenclature.SearchResultsType.Nothing
        End Function

        Public Function Find(value As Object) As INomenclature.SearchResultsType
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return INomenclature.SearchResultsType.Nothing
            If TypeOf value Is String Then Return Find(CStr(value))
            Return Find(Convert.ToInt32(value))
        End Function

        Protected Function FindBy(column As String, value As Object) As INomenclature.SearchResultsType
            Dim t As DataTable = db.ExecuteDataset(SelectSql & " WHERE x.[" & column & "] = ?", New Object() {value}).Tables(0)
            If t.Rows.Count = 0 Then Return INomenclature.SearchResultsType.Nothing
            ReadRecord(t.Rows(0))
            Return INomenclature.SearchResultsType.Found
        End Function

        ' Inserts the current record and sets its ID.
        Public Function Add() As Boolean
            Try
                Dim v As Object() = Values(), cols As New List(Of String), args As New List(Of Object)
                For i As Integer = 0 To v.Length - 1 Step 2
                    cols.Add("[" & CStr(v(i)) & "]") : args.Add(v(i + 1))
                Next
                RecordID = db.ExecuteInsert("INSERT INTO " & Table & " (" & String.Join(",", cols) & ") VALUES (" &
                                            String.Join(",", cols.Select(Function(c) "?")) & ")", args.ToArray())
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function Edit() As Boolean
            Try
                Dim v As Object() = Values(), sets As New List(Of String), args As New List(Of Object)
                For i As Integer = 0 To v.Length - 1 Step 2
                    sets.Add("[" & CStr(v(i)) & "] = ?") : args.Add(v(i + 1))
                Next
                args.Add(RecordID)
                Return db.ExecuteNonQuery("UPDATE " & Table & " SET " & String.Join(",", sets) & " WHERE ID = ?", args.ToArray()) > 0
            Catch
                Return False
            End Try
        End Function

        Public Function Delete() As Boolean
            Try
                Return db.ExecuteNonQuery("DELETE FROM " & Table & " WHERE ID = ?", RecordID) > 0
            Catch
                Return False
            End Try
        End Function

        ' Fills NomenclatureDataSet with a table named after the nomenclature (goods, partners, ...).
        Public Sub Load(Optional showAll As Boolean = True)
            NomenclatureDataSet = db.ExecuteDataset(SelectSql & If(showAll, "", " WHERE COALESCE(x.Deleted, 0) = 0") & " ORDER BY x.ID", Table)
        End Sub

        Protected Shared Function S(row As DataRow, column As String) As String
            Return If(row.Table.Columns.Contains(column) AndAlso Not row.IsNull(column), row(column).ToString(), "")
        End Function

        Protected Shared Function I(row As DataRow, column As String) As Integer
            Return If(row.Table.Columns.Contains(column) AndAlso Not row.IsNull(column), Convert.ToInt32(row(column)), 0)
        End Function

        Protected Shared Function D(row As DataRow, column As String) As Double
            Return If(row.Table.Columns.Contains(column) AndAlso Not row.IsNull(column), Convert.ToDouble(row(column)), 0.0)
        End Function

        ' Booleans are stored as -1 / 0.
        Protected Shared Function B(value As Boolean) As Integer
            Return If(value, -1, 0)
        End Function

        Protected Shared Function T(value As String) As String
            Return If(value, "")
        End Function

    End Class

    Public Class Goods
        Inherits Nomenclature

        Public Good As TGood
        Public DisplayPriceOut As GoodPriceGroup = GoodPriceGroup.Price2

        Public Sub New(db As Database, dbRepl As Database, ByRef cfg As Configuration)
            MyBase.New(db, cfg)
        End Sub

        Protected Overrides ReadOnly Property Table As String
            Get
                Return "goods"
            End Get
        End Property

        Protected Overrides ReadOnly Property TextColumns As String()
            Get
                Return {"Code", "Name", "BarCode1", "BarCode2", "BarCode3", "Catalog1", "Catalog2", "Catalog3"}
            End Get
        End Property

        Protected Overrides Property RecordID As Integer
            Get
                Return Good.ID
            End Get
            Set(value As Integer)
                Good.ID = value
            End Set
        End Property

        Protected Overrides ReadOnly Property SelectSql As String
            Get
                Return GoodsSql(cfg.GetObjectID())
            End Get
        End Property

        ' goods with their VAT % and their stock (in one object, or in all when objectID is 0).
        Private Shared Function GoodsSql(objectID As Integer) As String
            Return "SELECT x.*, v.VATValue AS VATGroupValue, (SELECT SUM(s.Qtty) FROM store s WHERE s.GoodID = x.ID" &
                   If(objectID <> 0, " AND s.ObjectID = " & objectID, "") & ") AS StoreQtty FROM goods x LEFT JOIN vatgroups v ON v.ID = x.TaxGroup"
        End Function

        Public Overloads Sub Load(objectID As Integer, showAll As Boolean)
            NomenclatureDataSet = db.ExecuteDataset(GoodsSql(objectID) & If(showAll, "", " WHERE COALESCE(x.Deleted, 0) = 0") & " ORDER BY x.ID", Table)
        End Sub

        Public Function FindByBarcode(barcode As String) As Boolean
            If String.IsNullOrWhiteSpace(barcode) Then Return False
            For Each column As String In {"BarCode1", "BarCode2", "BarCode3"}
                If FindBy(column, barcode) = INomenclature.SearchResultsType.Found Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub ReadRecord(row As DataRow)
            Dim g As New TGood()
            g.ID = I(row, "ID") : g.Code = S(row, "Code") : g.Name = S(row, "Name") : g.DisplayName = S(row, "Name2")
            g.BarCode1 = S(row, "BarCode1") : g.BarCode2 = S(row, "BarCode2") : g.BarCode3 = S(row, "BarCode3")
            g.Catalog1 = S(row, "Catalog1") : g.Catalog2 = S(row, "Catalog2") : g.Catalog3 = S(row, "Catalog3")
            g.Measure1 = S(row, "Measure1") : g.Measure2 = S(row, "Measure2") : g.Description = S(row, "Description")
            g.Ratio = D(row, "Ratio") : g.PriceIn = D(row, "PriceIn") : g.MinQtty = D(row, "MinQtty") : g.NominalQtty = D(row, "NormalQtty")
            g.PriceOut1 = D(row, "PriceOut1") : g.PriceOut2 = D(row, "PriceOut2") : g.PriceOut3 = D(row, "PriceOut3")
            g.PriceOut4 = D(row, "PriceOut4") : g.PriceOut5 = D(row, "PriceOut5") : g.PriceOut6 = D(row, "PriceOut6")
            g.PriceOut7 = D(row, "PriceOut7") : g.PriceOut8 = D(row, "PriceOut8") : g.PriceOut9 = D(row, "PriceOut9")
            g.PriceOut10 = D(row, "PriceOut10")
            g.PriceOut = D(row, "PriceOut" & (CInt(DisplayPriceOut) + 1))
            g.Type = CType(I(row, "Type"), GoodType) : g.IsRecipe = I(row, "IsRecipe") <> 0 : g.IsVeryUsed = I(row, "IsVeryUsed") <> 0
            g.GroupID = I(row, "GroupID") : g.VATGroupID = I(row, "TaxGroup")
            g.VATValue = D(row, "VATGroupValue") : g.Qtty = D(row, "StoreQtty")
            Good = g
        End Sub

        Protected Overrides Function Values() As Object()
            Dim g As TGood = Good
            Return {"Code", T(g.Code), "BarCode1", T(g.BarCode1), "BarCode2", T(g.BarCode2), "BarCode3", T(g.BarCode3),
                    "Catalog1", T(g.Catalog1), "Catalog2", T(g.Catalog2), "Catalog3", T(g.Catalog3), "Name", T(g.Name),
                    "Name2", T(g.DisplayName), "Measure1", T(g.Measure1), "Measure2", T(g.Measure2), "Ratio", g.Ratio,
                    "PriceIn", g.PriceIn, "PriceOut1", g.PriceOut1, "PriceOut2", g.PriceOut2, "PriceOut3", g.PriceOut3,
                    "PriceOut4", g.PriceOut4, "PriceOut5", g.PriceOut5, "PriceOut6", g.PriceOut6, "PriceOut7", g.PriceOut7,
                    "PriceOut8", g.PriceOut8, "PriceOut9", g.PriceOut9, "PriceOut10", g.PriceOut10, "MinQtty", g.MinQtty,
                    "NormalQtty", g.NominalQtty, "Description", T(g.Description), "Type", CInt(g.Type), "IsRecipe", B(g.IsRecipe),
                    "TaxGroup", g.VATGroupID, "IsVeryUsed", B(g.IsVeryUsed), "GroupID", g.GroupID, "Deleted", 0}
        End Function

    End Class

    Public Class Partners
        Inherits Nomenclature

        Public Partner As TPartner

        Public Sub New(db As Database, dbRepl As Database, ByRef cfg As Configuration)
            MyBase.New(db, cfg)
        End Sub

        Protected Overrides ReadOnly Property Table As String
            Get
                Return "partners"
            End Get
        End Property

        Protected Overrides ReadOnly Property TextColumns As String()
            Get
                Return {"Code", "Company", "Bulstat", "TaxNo", "CardNumber"}
            End Get
        End Property

        Protected Overrides Property RecordID As Integer
            Get
                Return Partner.ID
            End Get
            Set(value As Integer)
                Partner.ID = value
            End Set
        End Property

        Protected Overrides Sub ReadRecord(row As DataRow)
            Dim p As New TPartner()
            p.ID = I(row, "ID") : p.Code = S(row, "Code") : p.Company = S(row, "Company") : p.DisplayCompany = S(row, "Company2")
            p.MOL = S(row, "MOL") : p.DisplayMOL = S(row, "MOL2") : p.City = S(row, "City") : p.DisplayCity = S(row, "City2")
            p.Address = S(row, "Address") : p.DisplayAddress = S(row, "Address2") : p.Phone = S(row, "Phone") : p.DisplayPhone = S(row, "Phone2")
            p.Fax = S(row, "Fax") : p.email = S(row, "eMail") : p.TaxNo = S(row, "TaxNo") : p.Bulstat = S(row, "Bulstat")
            p.BankName = S(row, "BankName") : p.BankCode = S(row, "BankCode") : p.BankAcct = S(row, "BankAcct") : p.BankVATAcct = S(row, "BankVATAcct")
            p.PriceGroup = CType(I(row, "PriceGroup"), GoodPriceGroup) : p.Discount = D(row, "Discount") : p.Type = CType(I(row, "Type"), PartnerType)
            p.IsVeryUsed = I(row, "IsVeryUsed") <> 0 : p.GroupID = I(row, "GroupID") : p.Disabled = I(row, "Deleted") <> 0
            p.CardNumber = S(row, "CardNumber") : p.Note1 = S(row, "Note1") : p.Note2 = S(row, "Note2") : p.PaymentDays = I(row, "PaymentDays")
            p.Search = p.Company
            Partner = p
        End Sub

        Protected Overrides Function Values() As Object()
            Dim p As TPartner = Partner
            Return {"Code", T(p.Code), "Company", T(p.Company), "Company2", T(p.DisplayCompany), "MOL", T(p.MOL), "MOL2", T(p.DisplayMOL),
                    "City", T(p.City), "City2", T(p.DisplayCity), "Address", T(p.Address), "Address2", T(p.DisplayAddress),
                    "Phone", T(p.Phone), "Phone2", T(p.DisplayPhone), "Fax", T(p.Fax), "eMail", T(p.email), "TaxNo", T(p.TaxNo),
                    "Bulstat", T(p.Bulstat), "BankName", T(p.BankName), "BankCode", T(p.BankCode), "BankAcct", T(p.BankAcct),
                    "BankVATAcct", T(p.BankVATAcct), "PriceGroup", CInt(p.PriceGroup), "Discount", p.Discount, "Type", CInt(p.Type),
                    "IsVeryUsed", B(p.IsVeryUsed), "UserID", cfg.ActiveUserID, "GroupID", p.GroupID, "UserRealTime", Date.Now,
                    "Deleted", B(p.Disabled), "CardNumber", T(p.CardNumber), "Note1", T(p.Note1), "Note2", T(p.Note2),
                    "PaymentDays", p.PaymentDays}
        End Function

    End Class

    Public Class Objects
        Inherits Nomenclature

        Public [Object] As TObject

        Public Sub New(db As Database, dbRepl As Database, ByRef cfg As Configuration)
            MyBase.New(db, cfg)
        End Sub

        Protected Overrides ReadOnly Property Table As String
            Get
                Return "objects"
            End Get
        End Property

        Protected Overrides ReadOnly Property TextColumns As String()
            Get
                Return {"Code", "Name"}
            End Get
        End Property

        Protected Overrides Property RecordID As Integer
            Get
                Return [Object].ID
            End Get
            Set(value As Integer)
                [Object].ID = value
            End Set
        End Property

        Protected Overrides Sub ReadRecord(row As DataRow)
            Dim o As New TObject()
            o.ID = I(row, "ID") : o.Code = S(row, "Code") : o.Name = S(row, "Name") : o.DisplayName = S(row, "Name2")
            o.PriceGroup = CType(I(row, "PriceGroup"), GoodPriceGroup) : o.IsVeryUsed = I(row, "IsVeryUsed") <> 0
            o.GroupID = I(row, "GroupID") : o.Disabled = I(row, "Deleted") <> 0
            [Object] = o
        End Sub

        Protected Overrides Function Values() As Object()
            Dim o As TObject = [Object]
            Return {"Code", T(o.Code), "Name", T(o.Name), "Name2", T(o.DisplayName), "PriceGroup", CInt(o.PriceGroup),
                    "IsVeryUsed", B(o.IsVeryUsed), "GroupID", o.GroupID, "Deleted", B(o.Disabled)}
        End Function

    End Class

    Public Class Users
        Inherits Nomenclature

        Public User As TUser

        Public Sub New(db As Database, dbRepl As Database, ByRef cfg As Configuration)
            MyBase.New(db, cfg)
        End Sub

        Protected Overrides ReadOnly Property Table As String
            Get
                Return "users"
            End Get
        End Property

        Protected Overrides ReadOnly Property TextColumns As String()
            Get
                Return {"Code", "Name"}
            End Get
        End Property

        Protected Overrides Property RecordID As Integer
            Get
                Return User.ID
            End Get
            Set(value As Integer)
                User.ID = value
            End Set
        End Property

        Public Overloads Sub Load(showAll As Boolean, showDeleted As Boolean)
            Load(showAll OrElse showDeleted)
        End Sub

        Protected Overrides Sub ReadRecord(row As DataRow)
            User.ID = I(row, "ID")
        End Sub

        Protected Overrides Function Values() As Object()
            Return New Object() {}
        End Function

    End Class

    Public Class VATGroup
        Inherits Nomenclature

        Public VATGroup As TVATGroup

        Public Sub New(db As Database, dbRepl As Database, ByRef cfg As Configuration)
            MyBase.New(db, cfg)
        End Sub

        Protected Overrides ReadOnly Property Table As String
            Get
                Return "vatgroups"
            End Get
        End Property

        Protected Overrides ReadOnly Property TextColumns As String()
            Get
                Return {"Code", "Name"}
            End Get
        End Property

        Protected Overrides Property RecordID As Integer
            Get
                Return VATGroup.ID
            End Get
            Set(value As Integer)
                VATGroup.ID = value
            End Set
        End Property

        Protected Overrides Sub ReadRecord(row As DataRow)
            Dim v As New TVATGroup()
            v.ID = I(row, "ID") : v.Code = S(row, "Code") : v.Name = S(row, "Name") : v.VATValue = D(row, "VATValue")
            VATGroup = v
        End Sub

        Protected Overrides Function Values() As Object()
            Return {"Code", T(VATGroup.Code), "Name", T(VATGroup.Name), "VATValue", VATGroup.VATValue}
        End Function

    End Class

    ' Group tables (goodsgroups, partnersgroups, objectsgroups) of a nomenclature.
    Public Class Groups
        Private ReadOnly db As Database
        Private ReadOnly groupTable As String
        Private names As Dictionary(Of Integer, String)

        Public Sub New(db As Database, dbRepl As Database, groupTable As String, itemTable As String)
            Me.db = db : Me.groupTable = groupTable
        End Sub

        Public Sub Load()
            names = New Dictionary(Of Integer, String)
            For Each row As DataRow In db.ExecuteDataset("SELECT ID, Name FROM " & groupTable).Tables(0).Rows
                names(Convert.ToInt32(row("ID"))) = row("Name").ToString()
            Next
        End Sub

        Public Function GetGroupName(groupID As Integer) As String
            If names Is Nothing Then Load()
            Return If(names.ContainsKey(groupID), names(groupID), "")
        End Function
    End Class

    Public Class Currency
        Public Currency As String

        ' The currency with ID 1 in the currencies table of the last database opened.
        Public Shared ReadOnly Property DefaultCurrency As Currency
            Get
                Dim c As New Currency With {.Currency = "BGN"}
                If Database.Last IsNot Nothing Then
                    Dim v As Object = Database.Last.ExecuteScalar("SELECT Currency FROM currencies WHERE ID = 1")
                    If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then c.Currency = v.ToString()
                End If
                Return c
            End Get
        End Property
    End Class

End Namespace
