' Exports warehouse data for a chosen invoice-date range from an MS SQL Server database into one
' XML file in the global exchange folder. StartWorking runs the whole export in one pass: it
' checks the database type, opens an XmlTextWriter, then runs three queries (operation lines,
' partners, document headers) and writes each result row as one empty element. It then closes the
' file and calls StopWorking, so each start produces one file and leaves the server stopped. The
' shared DataSet field ds holds each query's result in turn and is set to Nothing between
' sections.
Imports Telbebex.Data
Imports Telbebex.Setup
Imports JalreTia
Imports JalreTia.Managers
Imports System.Xml

''' <summary>
''' A DeviceServer that does not poll a device; a start runs the export once and then stops itself.
''' </summary>
Public Class WarehouseProToPrecizCX
    Inherits DeviceServer

#Region "Constructor"

    ''' <summary>
    ''' Each underscored Boolean marks whether a base-class setting applies to this server; among
    ''' the True ones are StartDate, EndDate and GlobalExchangeFolder, which StartWorking reads.
    ''' </summary>
    Public Sub New()

        _FileType = True
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = True
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = True
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = True
        _EndDate = True
        _GoodsGroup = False
        _GoodsGroupList = False
        _DocumentTypesList = False
        _GlobalExchangeFolder = True
        LicenseRequired = True
        ExtendedLicenseRequired = True

        SupportedInterfaces = New List(Of Interfaces) From {JalreTia.Interfaces.DataBase}
        MyBase.SetCulture()
        ' WHProInit(True) runs here and again on every start inside StartWorking.
        WHProInit(True)
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.DBF}
    End Sub

#End Region

#Region "Constants"

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To PrecizCX"
    ''' <summary>
    ''' Shared across instances and reassigned on every start from ServerEncoding through
    ''' GlobalData.EncodingDictionary.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
    ''' <summary>
    ''' Holds the current query result; each export section replaces it and then sets it back to
    ''' Nothing.
    ''' </summary>
    Public ds As DataSet = New DataSet
    Public ds1 As DataSet = New DataSet

#End Region

    ''' <summary>
    ''' The export needs an SQL Server database; any other type shows a warning and stops before the
    ''' base start runs. On success or on an exception it ends through StopWorking and leaves
    ''' Started False, so the next start exports again.
    ''' </summary>
    Public Overrides Sub StartWorking()

        Dim GratisCoef As Double = 0
        Dim noGratisCoef As Double = 1
        Dim db As Integer = WHPro.dbApp.DatabaseType
        Dim vatincluded As Boolean = WHPro.config.VATPrice
        If db <> Setup.Database.DatabaseTypes.SQL Then
            MsgBox("Експорта се поддържа само за база от данни тип: MS Sql Server." & vbNewLine & "За повече информация се свържете с support@vendor.example", MsgBoxStyle.Exclamation, "Внимание")
            ServerActiveState = JalreTia.ServerActiveState.Unknown
            StopWorking()
            Return
        End If

        MyBase.StartWorking()
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try
            ' When Started is already True the export is skipped, so a start issued while the flag
            ' is set writes nothing.
            If Not Started Then

                Started = True
                WHProInit(True)
                Logger.RegisterMessage(Me, "Started")

                ServerActiveState = JalreTia.ServerActiveState.Active
                ' The coefficients pick a pricing formula in the SQL below. ABS(1 - noGratisCoef)
                ' is 1 when prices include VAT (VAT is subtracted) and 0 otherwise (price kept).
                ' ABS(1 - GratisCoef) is 0 when prices include VAT and 1 otherwise (VAT added).
                ' Example: qtty 3, PriceOut 12, VatOut 2 with VAT included gives 3*(12-2)=30 net
                ' and 3*12=36 gross.
                If vatincluded = True Then
                    GratisCoef = 1
                    noGratisCoef = 0
                End If
                ' The name carries only the current day as dd.MM.yyyy, so a second export on the
                ' same day writes to the same path.
                Dim FileXML As String = GlobalExchangeFolder.ToString() & "\ExportPrecizCX_" & Today.ToString("dd.MM.yyyy") & ".XML"
                ' XmlTextWriter opened on a path creates or overwrites the file and writes UTF-16
                ' text.
                Dim writer As XmlTextWriter = New XmlTextWriter(FileXML, System.Text.Encoding.Unicode)

                writer.WriteStartDocument(True)
                writer.Formatting = Formatting.Indented
                writer.Indentation = 2
                writer.WriteStartElement("Data")

                writer.WriteStartElement("Operations")
                ds = Nothing

                If (db = Setup.Database.DatabaseTypes.SQL) Then
                    ' One row per operation line of types 1, 2, 16, 26, 27, 37 and 38 with a
                    ' nonzero good and partner, whose document's invoice date lies in
                    ' StartDate..EndDate, both ends included. Date style 104 gives dd.mm.yyyy.
                    ' Price and amount are net of VAT via noGratisCoef. pp sums payments per
                    ' (Acct, OperType) as -SUM(Qtty*Sign*Mode).
                    ds = WHPro.dbApp.ExecuteDataset("SELECT o.ID,o.Acct,o.OperType,CONVERT(VARCHAR(10), o.date, 104),o.GoodID,g.name,g.measure1,o.qtty,(case o.opertype when 1 then sum((o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 2 then sum((o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 7 then sum((o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 8 then sum((o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN))  when 16 then sum((o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 26 then sum((o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 27 then sum((o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut))  when 37 then sum((o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 38 then sum((o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) end),(case o.opertype when 1 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 2 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 16 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 26 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 27 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut))  when 37 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 38 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) end),v.vatvalue,o.objectid,o.objectid,pp.sumata,g.code as Code from operations o left join goods g on o.goodid=g.id left join documents d on (o.acct=d.acct and o.opertype=d.opertype) left join vatgroups v on g.taxgroup=v.id LEFT JOIN (SELECT -SUM(Qtty*Sign*Mode) AS Sumata, Opertype, Acct FROM payments GROUP BY Opertype, Acct) pp ON (d.acct=pp.acct AND d.opertype=pp.opertype)  where o.OperType in (1,2,16,26,27,37,38) and o.goodid<>0 and o.partnerid<>0 and d.invoicedate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.invoicedate<='" & EndDate.ToString("yyyy-MM-dd") & "' group by o.ID,o.Acct,o.OperType,o.Date,o.GoodID,g.name,g.measure1,o.qtty,o.PriceOut,o.VATOut,v.VATValue,o.ObjectID,pp.sumata,g.code order by o.acct,o.opertype")
                End If
                For Each row As DataRow In ds.Tables(0).Rows
                    ' Attribute order follows the query's column positions; ObjectID fills both
                    ' SrcStoreId and DestStoreId. Double quotes are removed from text fields so
                    ' they cannot end an attribute, and in GoodName "&" also becomes "&amp;".
                    createNode("Operations ID=" & """" & row(0).ToString & """" & " Acct=" & """" & row(1).ToString & """" & " DocType=" & """" & row(2).ToString & """" & " Date=" & """" & row(3).ToString & """" & " GoodID=" & """" & row(4).ToString & """" & "  GoodName=" & """" & Replace(Replace(row(5).ToString, """", ""), "&", "&amp;") & """" & " GoodMea=" & """" & Replace(row(6).ToString, """", "") & """" & " Qtty=" & """" & row(7).ToString & """" & " Price=" & """" & row(8).ToString & """" & " AmmountExclVat=" & """" & row(9).ToString & """" & " VAT_Perc=" & """" & row(10).ToString & """" & " SrcStoreId=" & """" & row(11).ToString & """" & " DestStoreId=" & """" & row(12).ToString & """" & " Payment=" & """" & row(13).ToString & """" & " GoodCode=" & """" & row(14).ToString & """", writer)
                Next

                writer.WriteEndElement()
                ds = Nothing

                writer.WriteStartElement("Partners")
                ' Only the SQL branch can run here, since any other database type returned at the
                ' top of StartWorking.
                If (db = Setup.Database.DatabaseTypes.MDB) Then
                    ds = WHPro.dbApp.ExecuteDataset("SELECT [ID],[Company],[MOL],[City],[Address],[TaxNo],[Bulstat] FROM [Partners]")
                End If
                If (db = Setup.Database.DatabaseTypes.SQL) Then
                    ds = WHPro.dbApp.ExecuteDataset("SELECT [ID],[Company],[MOL],[City],[Address],[TaxNo],[Bulstat] FROM [Partners]")
                End If
                If (db = Setup.Database.DatabaseTypes.MySql) Then
                    ds = WHPro.dbApp.ExecuteDataset("SELECT `ID`,`Company`,`MOL`,`City`,`Address`,`TaxNo`,`Bulstat` FROM `Partners`")
                End If
                For Each row As DataRow In ds.Tables(0).Rows
                    ' Partners are exported in full, without the date filter; TaxNo is written
                    ' under the attribute name DanNo.
                    createNode("Partners ID=" & """" & row(0).ToString & """" & " Company=" & """" & Replace(Replace(row(1).ToString, """", ""), "&", "&amp;") & """" & " MOL=" & """" & Replace(row(2).ToString, """", "") & """" & " City=" & """" & Replace(row(3).ToString, """", "") & """" & " Address=" & """" & Replace(row(4).ToString, """", "") & """" & " DanNo=" & """" & Replace(row(5).ToString, """", "") & """" & " Bulstat=" & """" & Replace(row(6).ToString, """", "") & """", writer)
                Next

                writer.WriteEndElement()
                ds = Nothing

                writer.WriteStartElement("Documents")
                If (db = Setup.Database.DatabaseTypes.SQL) Then
                    ' One row per document with an invoice date in range, grouped with its
                    ' operations' partner and date. A document whose operations carry several
                    ' distinct dates therefore yields one row per date. DocumentSum is the net
                    ' total and TotalAmmount the gross total, both rounded to 2 decimals. For an
                    ' OperType outside the CASE list both sums are NULL and are written as empty
                    ' text.
                    ds = WHPro.dbApp.ExecuteDataset("Select d.acct,d.InvoiceNumber,d.opertype,CONVERT(VARCHAR(10), d.InvoiceDate, 104),o.partnerid,p.Taxno,round((case o.opertype when 1 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 2 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 7 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 8 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN))  when 16 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut))  when 26 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut)) when 27 then sum(o.qtty*(o.PriceOut - (ABS(1 - " & noGratisCoef & ")) *o.VatOut))  when 37 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) when 38 then sum(o.qtty*(o.PriceIN - (ABS(1 - " & noGratisCoef & ")) *o.VatIN)) end),2),d.externalinvoicenumber,CONVERT(VARCHAR(10), d.ExternalInvoiceDate, 104),d.recipient,pp.sumata,d.description,round((case o.opertype when 1 then sum(o.qtty*(o.PriceIN + (ABS(1 - " & GratisCoef & ")) *o.VatIN)) when 2 then sum(o.qtty*(o.PriceOut + (ABS(1 - " & GratisCoef & ")) *o.VatOut)) when 7 then sum(o.qtty*(o.PriceIN + (ABS(1 - " & GratisCoef & ")) *o.VatIN)) when 8 then sum(o.qtty*(o.PriceIN + (ABS(1 - " & GratisCoef & ")) *o.VatIN))  when 16 then sum(o.qtty*(o.PriceOut + (ABS(1 - " & GratisCoef & ")) *o.VatOut)) when 26 then sum(o.qtty*(o.PriceOut + (ABS(1 - " & GratisCoef & ")) *o.VatOut)) when 27 then sum(o.qtty*(o.PriceOut + (ABS(1 - " & GratisCoef & ")) *o.VatOut))  when 37 then sum(o.qtty*(o.PriceIN + (ABS(1 - " & GratisCoef & ")) *o.VatIN)) when 38 then sum(o.qtty*(o.PriceIN + (ABS(1 - " & GratisCoef & ")) *o.VatIN)) end),2),d.paymenttype,CONVERT(VARCHAR(10), o.Date, 104) from documents d left join operations o on (d.acct=o.acct and d.opertype=o.opertype) left join (SELECT -SUM(Qtty*Sign*Mode) AS Sumata, Opertype, Acct FROM payments GROUP BY Opertype, Acct) pp ON (d.acct=pp.acct AND d.opertype=pp.opertype)  left join partners p on o.partnerid=p.id where d.invoicedate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.invoicedate<='" & EndDate.ToString("yyyy-MM-dd") & "' group by d.paymenttype,d.description,d.acct,d.opertype,o.opertype,d.invoicedate,o.partnerid,p.taxno,d.externalinvoicenumber,d.externalinvoicedate,o.date,d.recipient,d.InvoiceNumber,pp.sumata order by d.acct,d.opertype")
                End If
                For Each row As DataRow In ds.Tables(0).Rows
                    createNode("Documents Acct=" & """" & row(0).ToString & """" & " InvoiceNumber=" & """" & row(1).ToString & """" & " DocType=" & """" & row(2).ToString & """" & " Date=" & """" & row(3).ToString & """" & " PartnerID=" & """" & row(4).ToString & """" & " DanNo=" & """" & Replace(row(5).ToString, """", "") & """" & " DocumentSum=" & """" & row(6).ToString & """" & " LinkDocNumber=" & """" & row(7).ToString & """" & " LinkDocDate=" & """" & row(8).ToString & """" & " Recipient=" & """" & Replace(row(9).ToString, """", "") & """" & " Payment=" & """" & row(10).ToString & """" & " DealDescription=" & """" & Replace(row(11).ToString, """", "") & """" & " TotalAmmount=" & """" & row(12).ToString & """" & " PaymentType=" & """" & row(13).ToString & """" & " ReceiptDate=" & """" & row(14).ToString & """", writer)
                Next

                ' Closes Documents and then the root Data element, in the reverse order they were
                ' opened.
                writer.WriteEndElement()
                writer.WriteEndElement()
                writer.WriteEndDocument()
                ds = Nothing
                writer.Close()
                ServerActiveState = JalreTia.ServerActiveState.Unknown
                ' StopWorking still sees Started True here, so it runs its full shutdown before
                ' Started is cleared again.
                StopWorking()
                Started = False

                MsgBox("Успешен експорт в файл: " & FileXML, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Информация")
            End If
        Catch ex As Exception
            ' The writer is not closed on this path, and the error goes only to the log, with no
            ' message box.
            Logger.RegisterMessage(Me, ex)
            ServerActiveState = JalreTia.ServerActiveState.Unknown
            StopWorking()
            Started = False
        End Try
    End Sub

    ''' <summary>
    ''' The whole tag text, including the attribute pairs, is passed as the element name and closed
    ''' right away, so the caller must do all the quoting and escaping itself.
    ''' </summary>
    Private Sub createNode(ByVal FormatedString As String, ByVal writer As XmlTextWriter)

        writer.WriteStartElement(FormatedString)
        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Acts only while Started is True, so repeated calls, or a call before any start, do nothing
    ''' except force a garbage collection.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Unknown
            End If

        Catch ex As Exception
            ' Rethrows with the original stack trace, so errors from the base stop reach the
            ' caller.
            Throw

        End Try

        GC.Collect()

    End Sub

    ''' <summary>
    ''' Stopped by StopWorking each time the server stops.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer

    ''' <summary>
    ''' Returns the fixed type name, used as this server's display name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
