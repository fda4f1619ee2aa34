' Checks each partner's card number with the club's getCardInfo service and marks the partners the
' club knows by setting FoundInSystem on their rows. When the club's name, city, address or email
' differs from the local row, those values are copied into the partners table. The caller's
' DataTable is changed in place and returned by GetdtPartners for the later sales upload. Each
' card goes out as JSON, ASCII-encoded and then Base64, and each reply is decoded from Base64 as
' UTF-8 JSON.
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


Public Class SyncPartnersWithClubSystem
    Inherits DeviceServer
    Private dtPartners As DataTable
    Public CountPartnersInSystem As Integer = 0
    Public CountPartnersWithUpdatedData As Integer = 0

    Public StrErrorMessage As String
    Public Sub New(ByVal dtPartners As DataTable)
        Me.dtPartners = dtPartners
        CountPartnersInSystem = 0
    End Sub
    Public Function CheckPartnersForAvailibilityInSystem() As Boolean
        Try
            For i As Integer = 0 To dtPartners.Rows.Count - 1
                Dim client As telbebexclub.TelbebexClub = New telbebexclub.TelbebexClub
                Dim cardNumberObj As cardNumber = New cardNumber(dtPartners.Rows(i)("CardNumber"))

                Dim documentS As String = Json.JsonConvert.SerializeObject(cardNumberObj)
                ' ASCII encoding turns any non-ASCII character in the request into '?'.
                Dim documentByte As Byte() = Encoding.ASCII.GetBytes(documentS)
                Dim documentBase64 As String = Convert.ToBase64String(documentByte)
                Dim resultByte As Byte() = Convert.FromBase64String(client.getCardInfo(documentBase64))
                Dim resultS As String = Encoding.UTF8.GetString(resultByte)
                Dim resp As New responce
                resp = Json.JsonConvert.DeserializeObject(Of responce)(resultS)
                If resp.success Then
                    If resp.errorNo = 0 Then
                        Dim d As New data
                        ' data arrives as an untyped JSON object, so its text is parsed a second
                        ' time into the data class.
                        d = JSON.JsonConvert.DeserializeObject(Of data)(resp.data.ToString)
                        ' Convert.ToString turns DBNull into an empty string, so a null local
                        ' column differs from any non-empty club value and triggers an update.
                        If (Convert.ToString(dtPartners.Rows(i)("NameFamily")) <> d.NameFamily Or Convert.ToString(dtPartners.Rows(i)("city")) <> d.city Or Convert.ToString(dtPartners.Rows(i)("address")) <> d.address Or Convert.ToString(dtPartners.Rows(i)("email")) <> d.email) Then
                            ' If the update fails, the partner is still counted and flagged below,
                            ' and only the update counter is skipped.
                            If ChangePartnerData(dtPartners.Rows(i)("ID"), d.NameFamily, d.city, d.address, d.email) = False Then

                            Else
                                CountPartnersWithUpdatedData += 1
                            End If
                        End If
                        CountPartnersInSystem += 1
                        ' Requires a writable FoundInSystem column; rows the club does not know
                        ' keep whatever value they already had.
                        dtPartners.Rows(i)("FoundInSystem") = True
                    End If
                End If

            Next
            Return True
        Catch ex As Exception
            StrErrorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function ChangePartnerData(ByVal PartnerID As Integer, ByVal Company As String, ByVal city As String, ByVal address2 As String, ByVal Email As String) As Boolean
        Try
            ' Each club value is written to both of its paired columns; NameFamily goes to Company
            ' and Company2.
            WHPRO.dbApp.ExecuteNonQuery("Update partners set Company=?,Company2=?,Email=?,City=?,City2=?,address=?,address2=? where ID=?", Company, Company, Email, city, city, address2, address2, PartnerID)
            Return True
        Catch ex As Exception
            StrErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function GetdtPartners() As DataTable
        Return dtPartners
    End Function

    ''' <summary>
    ''' Serializes to JSON as an object with a single field b that holds the card number.
    ''' </summary>
    Public Class cardNumber
        Public Sub New(ByVal cardNumber As String)
            Me.b = cardNumber
        End Sub
        Public b As String
    End Class
    Public Class responce
        Public errorNo As String
        Public success As Boolean
        Public data As Object
    End Class

    Public Class data
        Public NameFamily As String
        Public email As String
        Public country As String
        Public city As String
        Public address As String
    End Class

End Class
