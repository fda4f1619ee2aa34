' Exports the lines of one sales invoice from the warehouse database to a tab-separated text file
' in the exchange folder. The constructor sets the base-class option flags, declares a single-file
' interface and the CSV file type, initialises the global data, and relabels the string option
' that carries the invoice number. StartWorking checks the database type, runs a query written for
' that engine, writes every result row as one line, then calls StopWorking and shows a message.
' Each start therefore performs one export and ends in a stopped state.
Imports System.Timers
Imports JalreTia

Public Class WarehouseProExportToPharmaStore
    Inherits JalreTia.DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Pharma Store"
    Private Shared defString As System.Text.Encoding
    Private WithEvents myTimer As New Timers.Timer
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
        _ServerObject = True
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _DocumentTypesList = False
        _GlobalExchangeFolder = True
        _StringOption0 = True
        'To use event Timer you should use WithEvents
        SupportedInterfaces = New List(Of JalreTia.Interfaces)(New JalreTia.Interfaces() {JalreTia.Interfaces.oneFile})


        SetCulture()

        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

        FileTypes = New List(Of JalreTia.FileTypes)(New JalreTia.FileTypes() {JalreTia.FileTypes.CSV})


        ' ToString returns SERVER_TYPE_NAME, so that name is the key here. The label is removed
        ' before it is added so the entry is replaced rather than added a second time.
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Add("StringOption0", "Фактура №")

        LicenseRequired = True
        ExtendedLicenseRequired = True
    End Sub
    Public Overrides Sub StartWorking()
        Dim summaBDDS As Double = 0
        ' Each of these two values is 0 or 1. Only summaBDDS is spliced into the queries, where it
        ' multiplies vatout.
        Dim summasDDS As Double = 1
        Dim dbType As Integer
        dbType = GlobalData.WHPro.dbApp.DatabaseType
        Dim priceswithvat As Boolean = GlobalData.WHPro.config.VATPrice
        ' When stored prices include VAT, summaBDDS becomes 1, so priceout - vatout*1 strips the
        ' VAT. Otherwise the multiplier 0 leaves priceout unchanged.
        If priceswithvat = True Then
            summaBDDS = 1
            summasDDS = 0
        End If
        ' Only type 0, which gets the IIF/format query, and type 1, which gets the CASE/CONVERT
        ' query, are handled. Any higher type stops before the base start.
        If (dbType > 1) Then
            MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." & vbNewLine & "За повече информация се свържете с office@vendor.example", MsgBoxStyle.Exclamation, "Внимание")
            ServerActiveState = JalreTia.ServerActiveState.StoppedWithErrors
            StopWorking()
            Return
        End If
        MyBase.StartWorking()
        defString = Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try
            ' Skips the whole export if the server is already started.
            If Not Started Then
                Started = True
                GlobalData.WHProInit(True)
                Managers.Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.Started

                Dim ds As New DataSet
                Dim qtext As String
                Dim subText As String

                ' Single quotes are doubled so the value stays inside the SQL literal. Because
                ' LIKE is used, wildcard characters in the option also match.
                subText = " and d.invoicenumber like '" + Replace(StringOption0, "'", "''") + "' order by o.id"
                ' Example with VAT prices, priceout 12, vatout 2 and discount 20: the first price
                ' column is (12-2)/(1-0.2) = 12.5 and the second is 10. A discount of 100 yields
                ' 0, which avoids dividing by zero.
                qtext = "select g.code as [GCode],g.name as [Gname],o.qtty as [Kvo],g.measure1 as [Опаковка],IIF(o.discount=100,0,round((o.priceout-o.vatout*" + summaBDDS.ToString() + ")/(1-o.discount/100),4)) as [Цена без ДДС без отстъпка],IIF(o.discount=100,0,round(o.priceout-o.vatout*" + summaBDDS.ToString + ",4)) as [Цена с отстъпка без ДДС],format(l.EndDate,""yyyymmdd"") as [Срок Годност],o.lot as [Партида],'' as [Разрешение],round(g.priceout2,4) as prodcena from ((((operations o left join goods g on o.goodid=g.id) left join documents d on (d.acct=o.acct and d.opertype=o.opertype)) left join lots l on o.lotid=l.id) left join objects ob on o.objectid=ob.id) where o.opertype in (2,16) and ob.name like '" + Replace(ServerObject, "'", "''") & "' " & subText.ToString() + ""
                If (dbType = 0) Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset(qtext)
                End If
                If (dbType = 1) Then
                    ' CONVERT style 112 gives the expiry date as yyyymmdd, matching the format
                    ' call in the other query.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("select g.code as [GCode],g.name as [Gname],o.qtty as [Kvo],g.measure1 as [Опаковка],(case o.discount when 100 then 0 else round((o.priceout-o.vatout*" + summaBDDS.ToString() + ")/(1-o.discount/100),4) end) as [Цена без ДДС без отстъпка],(case o.discount when 100 then 0 else round(o.priceout-o.vatout*" + summaBDDS.ToString + ",4) end) as [Цена с отстъпка без ДДС],convert(nvarchar(8),l.EndDate,112) as [Срок Годност],o.lot as [Партида],'' as [Разрешение],round(g.priceout2,4) as prodcena from ((((operations o left join goods g on o.goodid=g.id) left join documents d on (d.acct=o.acct and d.opertype=o.opertype)) left join lots l on o.lotid=l.id) left join objects ob on o.objectid=ob.id) where o.opertype in (2,16) and ob.name like '" + Replace(ServerObject, "'", "''") & "' " & subText.ToString() & "")
                End If
                ' No matching rows means no invoice was found, so the server stops and reports the
                ' invoice number instead of writing an empty file.
                If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                    ds = Nothing
                    ServerActiveState = JalreTia.ServerActiveState.StoppedWithErrors
                    StopWorking()
                    Started = False
                    MsgBox("Не е намерена фактура с номер: " & StringOption0, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Внимание")
                    Exit Sub
                End If
                Dim filepath As String
                ' The file name is the invoice number with the extension .S$$.
                filepath = GlobalExchangeFolder.ToString & "\" & StringOption0 & ".S$$"
                ' The False argument means an existing file with this name is overwritten.
                Dim export As New IO.StreamWriter(filepath, False, Text.Encoding.Default)
                ' No header row is written. Columns are separated by tabs with none after the last
                ' column, and each row ends with a newline.
                For Each dr As DataRow In ds.Tables(0).Rows
                    For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        If i <> ds.Tables(0).Columns.Count - 1 Then
                            export.Write(dr(i).ToString() + vbTab)
                        Else
                            export.Write(dr(i).ToString())
                        End If
                    Next
                    export.Write(vbNewLine)
                Next
                export.Close()
                ds = Nothing
                ' StopWorking sets StoppedWithErrors, so the state is set to Stopped afterwards to
                ' mark success.
                StopWorking()
                ServerActiveState = JalreTia.ServerActiveState.Stopped
                MsgBox("Успешен експорт в файл: " & filepath, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Информация")
            End If
        Catch ex As Exception
            ' Any exception is logged and the server stops, with no message box shown.
            Managers.Logger.RegisterMessage(Me, ex)
            ServerActiveState = JalreTia.ServerActiveState.StoppedWithErrors
            StopWorking()
            Started = False
        End Try


    End Sub
    Public Overrides Sub StopWorking()
        Try
            ' Does nothing unless Started is true, so repeated calls, including those from
            ' StartWorking's failure paths, have no further effect.
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.StoppedWithErrors
            End If
        Catch ex As Exception
            ' Rethrows to the caller after the guarded block, so GC.Collect below is skipped on
            ' failure.
            Throw
        End Try
        GC.Collect()
    End Sub
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
