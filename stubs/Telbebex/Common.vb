' Stand-in for the Warehouse Pro vendor library (Telbebex.Common): the members the parts call.
Imports System.Security.Cryptography
Imports System.Text

Namespace Telbebex.Common

    ' Names of one meaning share one value: 0 Access, 1 SQL Server, 2 MySQL syntax, 4 Oracle.
    Public Enum TDBAccessType
        ACCESS = 0
        SQL = 1
        MSSQL = 1
        NETBASE = 2
        MySql = 2
        mdbtPostgreSql = 2
        MSDE = 3
        ORACLE = 4
    End Enum

    Public NotInheritable Class Encryption
        ' The stand-in keeps configuration values in plain text.
        Public Shared Function DecryptConfigurationValue(value As String) As String
            Return value
        End Function
    End Class

    ' A reversible encoding (prefix + Base64 of UTF-8) for the values the parts store.
    Public NotInheritable Class Crypto
        Private Const Prefix As String = "TBX1:"

        Public Shared Function EncryptText(text As String) As String
            Return Prefix & Convert.ToBase64String(Encoding.UTF8.GetBytes(If(text, "")))
        End Function

        Public Shared Function DecryptText(text As String) As String
            Try
                If text Is Nothing OrElse Not text.StartsWith(Prefix) Then Return "Bad Data"
                Return Encoding.UTF8.GetString(Convert.FromBase64String(text.Substring(Prefix.Length)))
            Catch
                Return "Bad Data"
            End Try
        End Function
    End Class

    ' The licence check of the host: this stand-in accepts no number, ever.
    Public Class Licensing
        Public Extended As Boolean = False

        ' The machine's 25-digit serial shown to the user (derived from the machine name and ID).
        Public Function GenTN(userID As String) As String
            Dim hash As Byte()
            Using sha As SHA256 = SHA256.Create()
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & "|" & userID))
            End Using
            Dim sb As New StringBuilder()
            For i As Integer = 0 To 24
                sb.Append(CStr(hash(i) Mod 10))
            Next
            Return sb.ToString()
        End Function

        Public Function CheckNumber(number As String, sn As String) As String
            Return CheckNumber(number, sn, False)
        End Function

        Public Function CheckNumber(number As String, sn As String, update As Boolean) As String
            Return String.Empty
        End Function

        Public Function ExtractUserID(number As String, sn As String) As String
            Return String.Empty
        End Function

        Public Sub bLogSqr(number As String, ByRef value As String)
        End Sub
    End Class

End Namespace
