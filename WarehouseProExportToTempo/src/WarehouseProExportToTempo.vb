' Exports per-invoice net and VAT totals from a WarehousePro database to a pipe-delimited text
' file, as a device server that runs one export and then stops itself. The constructor sets which
' settings the server exposes and registers its interface and file type. StartWorking builds a
' query from those settings (object, date range, partner ID column, VAT-price mode), writes every
' result row to a file in the exchange folder, then calls StopWorking. The Started flag links the
' two methods: StartWorking exports only while it is False, and StopWorking tears down only while
' it is True.
Imports Telbebex.Data
Imports JalreTia
Imports JalreTia.GlobalData
Imports JalreTia.Managers
Imports JalreTia.WarehousePro

Public Class WarehouseProExportToTempo
    Inherits JalreTia.DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Tempo"
    Private Shared defString As Text.Encoding
    ''' <summary>
    ''' Only stopped in StopWorking; nothing here starts it or handles its events.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Replaced by the query result in StartWorking; only its first table is written to the file.
    ''' </summary>
    Public ds As New DataSet
    Public ds1 As New DataSet
    Sub New()
        MyBase.New()
        With Me
            ._FileType = True
            ._AutoStart = True
            ._BaudRate = False
            ._Clients = True
            ._DataBits = False
            ._Enabled = True
            ._Interface = True
            ._Parity = False
            ._Permission = True
            ._PortNumber = False
            ._RequestInterval = False
            ._ServerId = True
            ._ServerName = True
            ._ServerType = True
            ._Started = True
            ._StopBit = False
            ._SupportedInterfaces = True
            ._ECRSerialNumber = False
            ._Liter = True
            ._Partner = True
            ._Object = True
            ._RecordId = False
            ._DecimalPlaces = False
            ._ServerEncoding = False
            ._ServerObject = True
            ._ServerPartner = False
            ._IPAddress = False
            ._IPPort = False
            ._Company = False
            ._DatabasePath = False
            ._DocumentType = False
            ._StartDate = True
            ._EndDate = True
            ._GoodsGroup = False
            ._GoodsGroupList = False
            ._DocumentTypesList = False
            ._GlobalExchangeFolder = True
            ._AlternativeUnload = False
            ._PartnerIDField = True
            ' Declares WarehousePro as the only interface and, below, Tempo as the only file type
            ' this server offers.
            .SupportedInterfaces = New System.Collections.Generic.List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WarehousePro}
            SetCulture()
            WHProInit(True)
            ' GetName.ToString gives the full assembly display name (name, version, culture and
            ' public key token), not only the version number.
            Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            .FileTypes = New System.Collections.Generic.List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.Tempo}
            .LicenseRequired = True
            .ExtendedLicenseRequired = True
            ' ToString returns SERVER_TYPE_NAME, so this replaces the Bulgarian label for
            ' PartnerIDField in that server type's translations. The old entry is removed before
            ' the new one is added.
            GlobalTranslateManager(Me.ToString).bg.Remove("PartnerIDField")
            GlobalTranslateManager(Me.ToString).bg.Add("PartnerIDField", "Счетоводен картон на клиента")
        End With
    End Sub
    Public Overrides Sub StartWorking()
        Dim pDiscount As Double = 0
        ' Used in the SQL as PriceOut - ABS(1 - tempFinalPrice) * VatOut. At 1 the price is used
        ' as is; at 0 the per-unit VAT is subtracted. For example, PriceOut 12, VatOut 2 and Qtty
        ' 3 give 36 at 1 and 30 at 0.
        Dim tempFinalPrice As Double = 1
        Dim DatabaseType As Integer = WHPro.dbApp.DatabaseType
        Dim VATPrice = WHPro.config.VATPrice
        ' Only MS SQL Server gets past this check. Any other type shows a warning, disables the
        ' server and returns before MyBase.StartWorking runs.
        If Not (DatabaseType = Database.DBTypes.MS_SqlServer) Then
            MsgBox("Експорта се поддържа само за база от данни тип: MSDE,MS Sql Server." & vbNewLine & "За повече информация се свържете с support@vendor.example", MsgBoxStyle.Exclamation, "Внимание")
            Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
            Me.StopWorking()
            Exit Sub
        End If
        MyBase.StartWorking()
        defString = Text.Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary(Me.ServerEncoding))
        Try
            ' Guards against running a second export while one is marked as started. Started is
            ' cleared again after the file is written or on error.
            If Not Me.Started Then
                Me.Started = True
                WHProInit(True)
                JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = JalreTia.ServerActiveState.Active
                If VATPrice Then
                    pDiscount = 1
                    tempFinalPrice = 0
                End If
                Dim ObjectType As String = ""
                ' An empty or single-space object means no filter: "%" matches every object name
                ' in the LIKE. Otherwise the name is used as the LIKE pattern itself, so it
                ' matches that name exactly unless it contains wildcard characters.
                If Me.ServerObject = "" Or Me.ServerObject = " " Then
                    ObjectType = "%"
                Else
                    ObjectType = Me.ServerObject
                End If
                ' Gives one row per invoice, payment type and partner. The columns are: invoice
                ' number; date as dd.mm.yyyy (style 104); net amount; VAT amount; partner name,
                ' Bulstat and TaxNo; a type code (1 for OperType 2 or 16, 2 for 26, 3 for 27); the
                ' configured partner ID column; and the payment type. OperType 27 amounts are
                ' negated. Operations must share the document's OperType. Both date bounds are
                ' inclusive, compared as yyyy-MM-dd strings. PartnerIDField is inserted as a bare
                ' column name.
                Dim sSQL As String = "SELECT d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,104),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                    ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                    ")) *o.VatOut) end), sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Company2,p.Bulstat,p.TaxNo, (case d.opertype when 2 then 1 when 16 then 1 when 26 then 2 when 27 then 3 else 0 end),p." & Me.PartnerIDField.ToString &
                    " ,d.PaymentType  FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) where d.OperType in (2,16,26,27) and d.OperType=o.Opertype  and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") &
                    "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy-MM-dd") &
                    "'  AND ob.Name LIKE '" & ObjectType.Replace("'", "''") &
                    "'  Group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company2,p." & Me.PartnerIDField.ToString &
                    " Order by d.InvoiceNumber"
                If DatabaseType = Database.DBTypes.MS_SqlServer Then
                    ds = WHPro.dbApp.ExecuteDataset(sSQL)
                End If
                If DatabaseType = Database.DBTypes.MS_Access Then
                    ds = WHPro.dbApp.ExecuteDataset("SELECT d.InvoiceNumber,format(d.invoicedate,""dd.mm.yyyy""),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Company,p.Bulstat,p.TaxNo       choose([d.opertype],""1"",""1"",""2"",""3""),choose([d.PaymentType],""1"",""2"",""2"",""2""),   AAAAA,p.City FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") &
                        "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy-MM-dd") &
                        "' AND ob.Name LIKE '" & Me.ServerObject.ToString.Replace("'", "''") &
                        "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city union all select 4,1,o.acct,format(o.date,""yyyymmdd"") ,sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        " )) *o.VatOut) end) , sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city from ((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" & Me.StartDate.ToString("yyyy-MM-dd") &
                        "' and o.Date<='" & Me.EndDate.ToString("yyyy-MM-dd") &
                        "' AND ob.Name LIKE '" & Me.ServerObject.ToString.Replace("'", "''") &
                        "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                End If
                If DatabaseType = Database.DBTypes.PostgreSQL Then
                    ds = WHPro.dbApp.ExecuteDataset("SELECT d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,112),    (case d.opertype when 2 then 1 else 0 end) + (case d.opertype when 16 then 1 else 0 end) + (case d.opertype when 27 then 3 else 0 end) + (case d.opertype when 26 then 2 else 0 end),(case d.PaymentType when 1 then 1 when 2 then 2 when 3 then 2 else 2 end),sum(case d.opertype when 27 then o.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        ")) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        ")) *o.VatOut) end),sum(case d.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.Bulstat,p.TaxNo,p.Company,p.City FROM (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where d.OperType in (2,16,26,27) and d.OperType=o.opertype and d.InvoiceDate>='" & Me.StartDate.ToString("yyyy-MM-dd") &
                        "' and d.InvoiceDate<='" & Me.EndDate.ToString("yyyy-MM-dd") &
                        "' AND ob.Name LIKE '" & Me.ServerObject.ToString.Replace("'", "''") &
                        "%' group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.Bulstat,p.TaxNo,p.Company,p.city union all  select 4,1,o.acct,convert(nvarchar(8),o.date,112),sum(case o.opertype when 27 then O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        " )) *o.VatOut)*-1 else O.qtty*(o.PriceOut - (ABS(1 - " & tempFinalPrice &
                        " )) *o.VatOut) end) , sum(case o.opertype when 27 then o.VatOut*o.Qtty*-1 else o.VatOut*o.Qtty end),p.bulstat,p.taxno,p.company,p.city from ((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) where o.Acct not in (select Acct from Documents) and o.OperType in (2,16,26,27) and o.Date>='" & Me.StartDate.ToString("yyyy-MM-dd") &
                        "' and o.Date<='" & Me.EndDate.ToString("yyyy-MM-dd") &
                        "' AND ob.Name LIKE '" & Me.ServerObject.ToString.Replace("'", "''") &
                        "%' group by o.opertype,o.acct,o.date,p.Bulstat,p.TaxNo,p.Company,p.city,ob.name")
                End If

                ' The dates in the file name are written as dd.MM.yyyy.
                Dim path As String = Me.GlobalExchangeFolder.ToString() & "\ExportTempo_" + Me.StartDate.ToString("dd.MM.yyyy") + " - " + Me.EndDate.ToString("dd.MM.yyyy") + ".txt"
                ' False overwrites any existing file with the same date range. The file is written
                ' in the system default encoding.
                Dim file As New System.IO.StreamWriter(path, False, Text.Encoding.Default)
                ' Each value is followed by "|", including the last one, so a row with values A
                ' and B becomes "A|B|" plus a newline. Null database values are written as empty
                ' text.
                For Each row As DataRow In ds.Tables(0).Rows
                    For Each column As DataColumn In ds.Tables(0).Columns
                        file.Write(row(column).ToString + "|")
                    Next
                    file.Write(vbNewLine)
                Next
                file.Close()
                Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
                ' StopWorking must run while Started is still True, or its body (base stop, log
                ' entry) would be skipped. That is why Started is cleared only after this call.
                Me.StopWorking()
                Me.Started = False
                MsgBox("Успешен експорт в файл: " & path, MsgBoxStyle.Information, "Информация")
            End If
        Catch ex As Exception
            ' The exception is logged and the server is shut down the same way as after a
            ' successful export. No success message is shown.
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
            Me.StopWorking()
            Me.Started = False
        End Try
    End Sub
    Public Overrides Sub StopWorking()
        Try
            ' Acts only on a running server, so repeated calls after the first do nothing except
            ' the final garbage collection.
            If Me.Started Then
                ' Cleared first, so a call that reaches here again during teardown skips the body.
                Me.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = JalreTia.ServerActiveState.Disabled
            End If
        Catch ex As Exception
            ' Rethrows to the caller, so the log entry and the Disabled state are skipped if
            ' teardown fails.
            Throw
        End Try
        GC.Collect()
    End Sub
    Public Overrides Function ToString() As String
        ' Also serves as the key for this server's translations in the constructor.
        Return SERVER_TYPE_NAME
    End Function
End Class
