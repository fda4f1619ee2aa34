''' <summary>
''' Holds the values of one operation line: account, operation type, object, partner, user, good,
''' quantity, price and timestamp, as given to the constructor. Only the account can be read or
''' changed afterwards, through an Object-typed property whose setter converts the assigned value to
''' Integer.
''' </summary>
Public Class Operations

    Private _Acct As Integer
    Private _Opertype As Integer
    Private _GoodID As Integer
    Private _PartnerID As Integer
    Private _ObjectID As Integer
    Private _Qtty As Double
    Private _PriceOut As Double
    Private _UserID As Integer
    Private _UserRealTime As Date
    Sub New(ByVal Acct As Integer, ByVal Opertype As Integer, ByVal ObjectID As Integer,
            ByVal PartnerID As Integer, _
            ByVal UserID As Integer, ByVal GoodID As Integer, ByVal Qtty As Double, ByVal PriceOut As Double, _
            ByVal UserRealtime As Date)
        _Acct = Acct
        _Opertype = Opertype
        _ObjectID = ObjectID
        _PartnerID = PartnerID
        _UserID = UserID
        _GoodID = GoodID
        _Qtty = Qtty
        _PriceOut = PriceOut
        _UserRealTime = UserRealtime
    End Sub

    Public Property Acct() As Object
        Get
            Return _Acct
        End Get
        Set(ByVal value As Object)
            _Acct = value
        End Set
    End Property
End Class
