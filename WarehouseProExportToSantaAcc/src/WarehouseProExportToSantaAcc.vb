' Exports per-invoice sales totals from the warehouse database into two semicolon-separated text
' files, one for cash payments and one for bank payments. StartWorking first checks the database
' type. It then runs one aggregate query per payment type over the StartDate–EndDate range and the
' object-name prefix. RewriteRowNum renumbers the returned rows, and WriteCsv writes each table
' into GlobalExchangeFolder. Each start runs the export once: the Started flag blocks re-entry,
' and on success or failure the server is stopped and left in the Waiting state.
Imports System.IO
Imports JalreTia
Imports System.Text
Imports System.Resources
Imports System.Reflection
Imports System.Threading



''' <summary>
''' Device server that runs a one-shot export when started, rather than polling a device.
''' </summary>
Public Class WarehouseProExportToSantaAcc
    Inherits JalreTia.DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Santa Account"

    Private Shared defString As Encoding
    Private WithEvents myTimer As New System.Timers.Timer


    ''' <summary>
    ''' Sets the inherited per-setting flags and declares one supported interface and the Xml file
    ''' type. It also sets the culture and initialises the warehouse data before the server is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._FileType = True
        Me._AutoStart = True
        Me._BaudRate = False
        Me._Clients = True
        Me._DataBits = False
        Me._Enabled = True
        Me._Interface = True
        Me._Parity = False
        Me._Permission = True
        Me._PortNumber = False
        Me._RequestInterval = False
        Me._ServerId = True
        Me._ServerName = True
        Me._ServerType = True
        Me._Started = True
        Me._StopBit = False
        Me._SupportedInterfaces = True


        Me._ECRSerialNumber = False
        Me._Liter = True
        Me._Partner = True

        Me._Object = True
        Me._RecordId = False
        Me._DecimalPlaces = False

        Me._ServerEncoding = False
        Me._ServerObject = True
        Me._ServerPartner = False
        Me._IPAddress = False
        Me._IPPort = False
        Me._Company = False
        Me._DatabasePath = False
        Me._DocumentType = False
        Me._StartDate = True
        Me._EndDate = True
        Me._GoodsGroup = False
        Me._GoodsGroupList = False
        Me._DocumentTypesList = False
        Me._GlobalExchangeFolder = True
        Me._AlternativeUnload = False

        LicenseRequired = True
        ExtendedLicenseRequired = True
        Me.SupportedInterfaces = New System.Collections.Generic.List(Of JalreTia.Interfaces)(New JalreTia.Interfaces() {JalreTia.Interfaces.WarehousePro})

        MyBase.SetCulture()
        GlobalData.WHProInit(True)

        AssemblyVersion = [Assembly].GetExecutingAssembly().GetName().ToString


        Me.FileTypes = New System.Collections.Generic.List(Of JalreTia.FileTypes)(New JalreTia.FileTypes() {JalreTia.FileTypes.Xml})

    End Sub

    ''' <summary>
    ''' VATPrice and NotVATPrice start at 0 and 1. They are swapped when the configuration says
    ''' prices include VAT, and NotVATPrice is spliced into the SQL below.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Dim VATPrice As Double = 0
        Dim NotVATPrice As Double = 1
        Dim type = GlobalData.WHPro.dbApp.DatabaseType
        Dim VATPricee = GlobalData.WHPro.config.VATPrice
        ' Database types above 1 are rejected before MyBase.StartWorking runs. The StopWorking
        ' call then does nothing unless Started is already True.
        If (type > 1) Then
            MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server", MsgBoxStyle.Exclamation, "Внимание")
            ServerActiveState = JalreTia.ServerActiveState.Waiting
            StopWorking()
            Exit Sub
        End If
        MyBase.StartWorking()
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        Try
            ' Started guards against a second export running while one is in progress. It is set
            ' before any query runs.
            If Me.Started = False Then
                Me.Started = True
                GlobalData.WHProInit(True)
                JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.Busy
                Dim dtCash As New DataTable
                Dim dtBank As New DataTable
                If VATPricee Then
                    VATPrice = 1
                    NotVATPrice = 0
                End If
                Dim Objectstr As String = ""
                ' A single space means no object filter: Objectstr becomes empty, so LIKE '%'
                ' matches every object name. Any other value is used as a name prefix, with single
                ' quotes doubled so they stay inside the SQL literal.
                If (ServerObject = " ") Then
                    Objectstr = ""
                Else
                    Objectstr = Replace(ServerObject, "'", "''")
                End If
                ' Type 0 uses format() for the date column and leaves the sums unrounded. Type 1
                ' uses T-SQL convert style 103 (dd/mm/yyyy) and rounds both sums to 2 decimals.
                ' Both branches select document types 2 and 16, split by paymenttype 1 (cash) and
                ' 2 (bank), with an inclusive date range compared as yyyy-MM-dd strings. The net
                ' column is qtty*(PriceOut - ABS(1-NotVATPrice)*VatOut). For example, with qtty 3,
                ' PriceOut 12 and VatOut 2, VAT-inclusive prices give 3*(12-2)=30, and otherwise
                ' 3*12=36.
                If (type = 0) Then
                    dtCash = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,format(d.invoicedate,""dd/MM/yyyy"")   ,2 as Opertype,p.TaxNo,p.Company,sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),sum(o.VatOut*o.Qtty) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=1 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company ").Tables(0)
                    dtBank = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,format(d.invoicedate,""dd/MM/yyyy"")   ,2 as Opertype,p.TaxNo,p.Company,sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),sum(o.VatOut*o.Qtty) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=2 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company ").Tables(0)

                End If
                If (type = 1) Then
                    dtCash = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,103),2 as Opertype,p.TaxNo,p.Company,round(sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),2),round(sum(o.VatOut*o.Qtty),2) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=1 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company").Tables(0)
                    dtBank = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,103),2 as Opertype,p.TaxNo,p.Company,round(sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),2),round(sum(o.VatOut*o.Qtty),2) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=2 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company").Tables(0)
                End If
                If (type = 2) Then
                    dtCash = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,103),2 as Opertype,p.TaxNo,p.Company,round(sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),2),round(sum(o.VatOut*o.Qtty),2) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=1 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company").Tables(0)
                    dtBank = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT 1 as RowNum,d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,103),2 as Opertype,p.TaxNo,p.Company,round(sum(O.qtty*(o.PriceOut - (ABS(1 - " & NotVATPrice & ")) *o.VatOut)),2),round(sum(o.VatOut*o.Qtty),2) FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16) and d.paymenttype=2 and d.OperType=o.opertype and d.InvoiceDate>='" + StartDate.ToString("yyyy-MM-dd") + "' and d.InvoiceDate<='" + EndDate.ToString("yyyy-MM-dd") + "' AND ob.Name LIKE '" + Objectstr + "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company").Tables(0)
                End If
                ' The queries return a constant 1 in RowNum, so both tables are renumbered before
                ' writing.
                dtCash = RewriteRowNum(dtCash)
                dtBank = RewriteRowNum(dtBank)


                WriteCsv(dtCash, "CashPayments")

                WriteCsv(dtBank, "BankPayments")
                ServerActiveState = JalreTia.ServerActiveState.Waiting
                ' StopWorking runs while Started is still True, so the base stop and the "Stopped"
                ' log entry actually execute.
                StopWorking()
                Me.Started = False
                MsgBox("Успешен експорт.Местоположението на файловете в :" + GlobalExchangeFolder, MsgBoxStyle.Information, "Информация")
            End If


        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            ServerActiveState = JalreTia.ServerActiveState.Waiting
            StopWorking()
            Me.Started = False


        End Try
    End Sub

    ''' <summary>
    ''' Overwrites RowNum with 1..n in the table's current row order. An empty table is returned
    ''' unchanged, and the same instance is returned, not a copy.
    ''' </summary>
    Private Function RewriteRowNum(dt As DataTable) As DataTable

        If (dt.Rows.Count > 0) Then
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("RowNum") = i + 1
            Next
        End If
        Return dt
    End Function
    Private Sub WriteCsv(dt As DataTable, PaymentType As String)
        ' File name pattern: Export_SantaAccount_<PaymentType>_<start dd_MM_yyyy> - <end
        ' dd_MM_yyyy>.TXT in GlobalExchangeFolder. Re-running for the same range and payment type
        ' produces the same path.
        Dim path = GlobalExchangeFolder.ToString() & "\Export_SantaAccount_" & PaymentType & "_" & StartDate.ToString("dd_MM_yyyy") & " - " & EndDate.ToString("dd_MM_yyyy") & ".TXT"
        ' append=False truncates any existing file. Output is encoded in code page 1251 regardless
        ' of ServerEncoding.
        Dim writer As New StreamWriter(path, False, Encoding.GetEncoding(1251))
        Try
            Dim str_row As String = ""
            ' Writes one line per row and no header line. Every field, including the last, is
            ' followed by ";", so a row with 8 columns ends in a trailing semicolon.
            For Each row As DataRow In dt.Rows

                For Each Col As DataColumn In dt.Columns
                    str_row = str_row + row(Col).ToString + ";"
                Next
                writer.WriteLine(str_row)
                str_row = ""
            Next
        Finally
            writer.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Only acts when Started is True, which makes repeated calls harmless. Any exception is
    ''' rethrown to the caller.
    ''' </summary>
    Public Overrides Sub StopWorking()

        Try
            If Me.Started Then
                Me.Started = False

                ' The timer is stopped before the base class stops, and the state is reset to
                ' Waiting after logging.
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Waiting

            End If
        Catch ex As Exception
            Throw
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the fixed display name instead of the default type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
