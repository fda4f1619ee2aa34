''' <summary>
''' Groups public fields for a card number, company, object name, date, total, currency, numeric
''' type and a DataTable, with no behavior.
''' </summary>
Public Class Operations
    Public cardNumber As String
    Public companyName As String
    Public objectName As String
    Public dateCreated As DateTime
    Public documentTotal As Decimal
    Public currencyName As String
    Public opertype As Integer
    Public dtOperations As DataTable
End Class
