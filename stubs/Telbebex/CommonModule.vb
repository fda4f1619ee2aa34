' Stand-in for the Warehouse Pro vendor library (Telbebex.Common.CommonModule): records and enums the parts use.
' Names of one meaning share one value; the parts write them differently.

Namespace Telbebex.Common.CommonModule

    Public Structure TGood
        Public ID As Integer
        Public Code, BarCode1, BarCode2, BarCode3, Catalog1, Catalog2, Catalog3 As String
        Public Name, DisplayName, Measure1, Measure2, Description As String
        Public GroupID, VATGroupID As Integer
        Public Type As GoodType
        Public IsRecipe, IsVeryUsed As Boolean
        Public Ratio, MinQtty, NominalQtty, PriceIn, PriceOut As Double
        Public PriceOut1, PriceOut2, PriceOut3, PriceOut4, PriceOut5, PriceOut6, PriceOut7, PriceOut8, PriceOut9, PriceOut10 As Double
        ' Read only: the VAT % of the good's VAT group and its stock in the current object.
        Public VATValue, Qtty As Double
    End Structure

    Public Structure TPartner
        Public ID As Integer
        Public Code, Company, MOL, City, Address, Phone, Fax, email, TaxNo, Bulstat As String
        Public BankName, BankCode, BankAcct, BankVATAcct As String
        Public DisplayCompany, DisplayMOL, DisplayCity, DisplayAddress, DisplayPhone As String
        Public Note1, Note2, CardNumber, Search As String
        Public GroupID, PaymentDays As Integer
        Public Discount As Double
        Public Disabled, IsVeryUsed As Boolean
        Public Type As PartnerType
        Public PriceGroup As GoodPriceGroup
    End Structure

    Public Structure TObject
        Public ID As Integer
        Public Code, Name, DisplayName As String
        Public GroupID As Integer
        Public Disabled, IsVeryUsed As Boolean
        Public PriceGroup As GoodPriceGroup
    End Structure

    Public Structure TUser
        Public ID As Integer
    End Structure

    Public Structure TVATGroup
        Public ID As Integer
        Public Code, Name As String
        Public VATValue As Double
    End Structure

    ' Why Validate() failed.
    Public Structure TInvalidData
        Public ColumnName As String
        Public Message As String
    End Structure

    ' payments.Type
    Public Enum TPaymentType
        Cash = 1
        PType_Cash = 1
        Check = 2
        Card = 3
        Others = 4
    End Enum

    ' partners.Type: the customer names share 0.
    Public Enum PartnerType
        Client = 0
        ptClient = 0
        _client = 0
        Customer = 0
        ptCorporateClient = 0
        OwnFirm = 0
        Partner = 0
        Supplier = 1
        BothCustomerAndSupplier = 2
    End Enum

    ' PriceGroup columns: 0..9 = PriceOut1..PriceOut10; 1 (PriceOut2) is retail.
    Public Enum GoodPriceGroup
        Price1 = 0
        First = 0
        Group1 = 0
        Level1 = 0
        PriceIn1 = 0
        __1 = 0
        e1 = 0
        Price2 = 1
        ByRetailPrice = 1
        MainPriceGroup = 1
        Price3 = 2
        Price4 = 3
        Price5 = 4
        Price6 = 5
        Price7 = 6
        Price8 = 7
        Price9 = 8
        Price10 = 9
    End Enum

    ' goods.Type
    Public Enum GoodType
        Stockable = 0
        gtStandard = 0
        GoodForSale = 0
        Product = 0
        Material = 0
        Service = 1
        FixedPriceGood = 2
        GType_Fixed_Price = 2
    End Enum

    ' operations.OperType of the documents named (see Operations.vb for the full list).
    Public Enum TOperType
        Sale = 2
        otSale = 2
        otWBill = 2
        otReproduced = 6
    End Enum

End Namespace
