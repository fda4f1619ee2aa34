' Stand-in for the Warehouse Pro vendor library (Telbebex.Setup.Configuration): the connection settings from the
' App.config in the Warehouse Pro install folder, and the per-database settings from the configuration table.
Imports System.Xml
Imports Telbebex.Common
Imports Telbebex.Data

Namespace Telbebex.Setup

    Public Class Configuration

        ' configuration table, key configkey23. Names of one meaning share one value: 0 average price,
        ' 1 the other method without lots, 2 and above work with lots.
        Public Enum TWorkMethod
            wmStandard = 0
            Delivery = 1
            Retail = 1
            OneWarehouse = 1
            mwInventory = 2
            PriceNotFixedValue = 2
            EnterpriseStoks = 2
            Demo = 2
        End Enum

        Public DatabaseType As TDBAccessType = TDBAccessType.SQL
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public DatabasePath As String = ""
        Public UserName As String = ""
        Public UserPassword As String = ""
        Public ReplicationServerName As String = ""
        Public OracleSID As String = ""
        Public UseThreading As Boolean
        Public UseTransactions As Boolean
        Public ActiveUserID As Integer = 1
        Public DocsByObjects As Boolean
        Public Lot As Boolean
        Public VATPrice As Boolean
        Public VATRegistration As Boolean
        Public WorkMethod As TWorkMethod = TWorkMethod.wmStandard
        Private objectID As Integer

        Public Sub New()
        End Sub

        ' appSettings keys: DatabaseType (SQL, NETBASE, ACCESS, ... or 0/1/2/4), ServerName, DatabaseName,
        ' DatabasePath, UserName, UserPassword, ReplicationServerName, OracleSID, UseThreading, UseTransactions.
        Public Sub New(appConfigPath As String)
            Dim doc As New XmlDocument()
            doc.Load(appConfigPath)
            For Each node As XmlElement In doc.SelectNodes("/configuration/appSettings/add")
                Dim value As String = node.GetAttribute("value")
                Select Case node.GetAttribute("key").ToLowerInvariant()
                    Case "databasetype" : DatabaseType = CType([Enum].Parse(GetType(TDBAccessType), value, True), TDBAccessType)
                    Case "servername" : ServerName = value
                    Case "databasename" : DatabaseName = value
                    Case "databasepath" : DatabasePath = value
                    Case "username" : UserName = value
                    Case "userpassword" : UserPassword = value
                    Case "replicationservername" : ReplicationServerName = value
                    Case "oraclesid" : OracleSID = value
                    Case "usethreading" : UseThreading = Boolean.Parse(value)
                    Case "usetransactions" : UseTransactions = Boolean.Parse(value)
                End Select
            Next
        End Sub

        ' configuration rows of UserID -1: configkey20 = prices include VAT, configkey23 = work method.
        ' The firm counts as VAT-registered when the default registration row has a VAT number.
        Public Sub Load(db As Database)
            For Each row As DataRow In db.ExecuteDataset("SELECT [Key], [Value] FROM configuration WHERE UserID = -1 ORDER BY ID").Tables(0).Rows
                Dim value As Integer
                Integer.TryParse(row("Value").ToString(), value)
                Select Case row("Key").ToString().ToLowerInvariant()
                    Case "configkey20" : VATPrice = value <> 0
                    Case "configkey23" : WorkMethod = CType(value, TWorkMethod) : Lot = value >= 2
                End Select
            Next
            Dim taxNo As Object = db.ExecuteScalar("SELECT TaxNo FROM registration WHERE IsDefault = -1")
            VATRegistration = taxNo IsNot Nothing AndAlso taxNo.ToString().Trim() <> ""
        End Sub

        Public Function GetObjectID() As Integer
            Return objectID
        End Function

        Public Sub SetObjectID(id As Integer)
            objectID = id
        End Sub

    End Class

End Namespace
