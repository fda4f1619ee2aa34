' Exports the lines of one sales invoice from the WarehousePro database into a tab-separated file,
' named after the invoice number, in the global exchange folder. The constructor sets which
' settings the server exposes, relabels two free-text settings and requires a license.
' StartWorking then does the whole export in one pass: it checks the database type, builds a query
' for the configured object and invoice number, writes every returned row and finally calls
' StopWorking. StopWorking is guarded by Started, so the calls from the success, not-found and
' error paths each take effect once. ToString supplies the name that also serves as the
' translation key.
Imports JalreTia
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

''' <summary>
''' Основен клас за връзка със сървъра
''' </summary>
''' <remarks></remarks>
Public Class WarehouseProExportToLanravio : Inherits DeviceServer

    'Сървъра работи с фактури - смяна на кодировката
    'Разделителя - TAB
    Private Shared defString As System.Text.Encoding
    ''' <summary>
    ''' Returned by ToString, so it is also the key under which the constructor edits this server's
    ''' translation labels.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Lanravio"

    ''' <summary>
    ''' StopWorking stops this timer on each effective stop, while the export itself runs straight
    ''' through inside StartWorking.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer

#Region "Public Subs (initializers)"
    ''' <summary>
    ''' Инициализираща функция - зареждане на модулите и езиковата настройка
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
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
        _GoodsIDField = True


        ' Only database access is offered, because the export reads the WarehousePro tables
        ' directly.
        SupportedInterfaces = New List(Of Interfaces)({Interfaces.Database})
        SetCulture()

        GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

        FileTypes = New List(Of FileTypes)( _
                                           {JalreTia.FileTypes.SDF})


        ' StringOption0 carries the invoice number and GoodsIDField the goods column with the
        ' permit number. Each key is removed before it is added so the new label replaces any
        ' earlier entry, and all four languages get the same Bulgarian text.
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Add("StringOption0", "Фактура №")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Add("StringOption0", "Фактура №")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Add("StringOption0", "Фактура №")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Add("StringOption0", "Фактура №")

        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString()).bg.Add("GoodsIDField", "Поле за разрешително №")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString()).ru.Add("GoodsIDField", "Поле за разрешително №")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString()).en.Add("GoodsIDField", "Поле за разрешително №")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(Me.ToString()).ro.Add("GoodsIDField", "Поле за разрешително №")

        'Лиценза е задължителен
        LicenseRequired = True
        ExtendedLicenseRequired = True
    End Sub
#End Region

    ''' <summary>
    ''' Публичен метод за стартиране на сървъра
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub StartWorking()
        ' Multiplier for the VAT part: with 0 the exported prices are priceout as stored, and with
        ' 1 (set when prices include VAT) vatout is subtracted first.
        Dim koef As Double = 0
        Dim skidka As Double = 1
        Dim dbType As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim vatprice As Boolean = GlobalData.WHPro.config.VATPrice
        Select Case dbType
            ' Only types 0 and 1 have a query below, and anything above 1 is refused before the
            ' base class starts. A negative type passes this check but runs no query, so it ends
            ' in the not-found branch.
            Case Is > 1
                MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." & vbNewLine & _
                       "За повече информация се свържете с support@company.example", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Внимание")
                ServerActiveState = ServerActiveState.Error
                StopWorking()
                Exit Sub
            Case Else
                MyBase.StartWorking()

                'Задава се енкодинга на текста
                defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

                Dim rs As DataSet
                Dim Path As String
                Dim strWhere As String
                Dim strWEddit As String
                Dim sw As System.IO.StreamWriter
                Dim strselect As String
                Try
                    If Not Started Then
                        Started = True

                        ' Initialised again on every start, so each export reads through a fresh
                        ' WarehousePro setup.
                        GlobalData.WHProInit(True)

                        Managers.Logger.RegisterMessage(Me, "Started")
                        ServerActiveState = ServerActiveState.Working

                        rs = New DataSet
                        If vatprice = True Then
                            koef = 1
                            skidka = 0
                        End If

                        ' Single quotes are doubled so the invoice number stays inside the SQL
                        ' literal, and the rows come out sorted by operation id.
                        strWhere = " and d.invoicenumber like '" & Replace(StringOption0, "'", "''") & "' order by o.id"
                        strWEddit = ""
                        ' Only a field name longer than one character adds the permit column; for
                        ' example, a setting of "X" is ignored.
                        If GoodsIDField.ToString.Trim.Length > 1 Then
                            strWEddit = ",g." & GoodsIDField.ToString & " as [Разрешение]"
                        End If


                        ' Only operations of types 2 and 16 for objects whose name matches
                        ' ServerObject are read. Access needs IIF here, where the SQL Server query
                        ' uses CASE for the same columns. Example with koef 1: priceout 12, vatout
                        ' 2 and discount 20 give a discounted net price of 10 and an undiscounted
                        ' one of 10/(1-0.2) = 12.5. A 100% discount yields 0 for both and never
                        ' reaches the division by zero.
                        If dbType = 0 Then
                            'за аксес базата от данни
                            strselect = "select g.code as [GCode],g.name as [Gname],o.qtty as [Kvo],g.measure1 as [Опаковка],IIF(o.discount=100,0,round((o.priceout-o.vatout*" & koef & ")/(1-o.discount/100),4)) as [Цена без ДДС без отстъпка],IIF(o.discount=100,0,round(o.priceout-o.vatout*" & koef & ",4)) as [Цена с отстъпка без ДДС],l.EndDate as [Срок Годност],o.lot as [Партида] " & strWEddit & " from ((((operations o left join goods g on o.goodid=g.id) left join documents d on (d.acct=o.acct and d.opertype=o.opertype)) left join lots l on o.lotid=l.id) left join objects ob on o.objectid=ob.id) where o.opertype in (2,16) and ob.name like '" & Replace(ServerObject, "'", "''") & "' " & strWhere.ToString & ""
                            rs = GlobalData.WHPro.dbApp.ExecuteDataset(strselect)
                        End If

                        If dbType = 1 Then
                            ' Same columns and price formulas as the Access query, written with
                            ' CASE.
                            rs = GlobalData.WHPro.dbApp.ExecuteDataset("select g.code as [GCode],g.name as [Gname],o.qtty as [Kvo],g.measure1 as [Опаковка],(case o.discount when 100 then 0 else round((o.priceout-o.vatout*" & koef & ")/(1-o.discount/100),4) end) as [Цена без ДДС без отстъпка],(case o.discount when 100 then 0 else round(o.priceout-o.vatout*" & koef & ",4) end) as [Цена с отстъпка без ДДС],l.EndDate as [Срок Годност],o.lot as [Партида] " & strWEddit & " from ((((operations o left join goods g on o.goodid=g.id) left join documents d on (d.acct=o.acct and d.opertype=o.opertype)) left join lots l on o.lotid=l.id) left join objects ob on o.objectid=ob.id) where o.opertype in (2,16) and ob.name like '" & Replace(ServerObject, "'", "''") & "' " & strWhere.ToString & "")
                        End If

                        ' An empty result means no line matched the invoice and object, so the
                        ' server is stopped in the Error state and the user is told which number
                        ' was not found.
                        If rs.Tables.Count = 0 OrElse rs.Tables(0).Rows.Count = 0 Then
                            rs = Nothing

                            'записваме оправния статус и спираме сървъра

                            ServerActiveState = ServerActiveState.Error
                            StopWorking()
                            Started = False

                            MsgBox("Не е намерена фактура с номер: " & StringOption0, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Внимание")

                            Exit Sub
                        End If

                        ' For example, folder C:\Exchange and invoice 123 give
                        ' C:\Exchange\123.S$$, and an existing file of that name is overwritten.
                        Path = GlobalExchangeFolder.ToString & "\" & StringOption0 & ".S$$"

                        ' The file is written in code page 1251 whatever ServerEncoding is set to.
                        sw = New System.IO.StreamWriter(Path, False, Encoding.GetEncoding(1251))
                        For Each dr As DataRow In rs.Tables(0).Rows
                            For Each cl As DataColumn In rs.Tables(0).Columns
                                ' The expiry date is written as yyyyMMdd. A null gives 20000101,
                                ' while text that TryParse cannot read leaves srok at
                                ' Date.MinValue and is written as 00010101.
                                If cl.ColumnName = "Срок Годност" Then
                                    Dim srok As Date = DateSerial(2000, 1, 1)
                                    If Not IsDBNull(dr(cl)) Then
                                        Date.TryParse(CStr(dr(cl)), srok)
                                    End If
                                    sw.Write(srok.ToString("yyyyMMdd") & vbTab)
                                Else
                                    ' Every value, including the last in a row, is followed by a
                                    ' tab, and each row ends with a newline.
                                    sw.Write(dr(cl).ToString & vbTab)
                                End If
                            Next
                            sw.Write(vbNewLine)
                        Next
                        sw.Close()
                        rs = Nothing

                        'записваме оправния статус и спираме сървъра

                        StopWorking()
                        ' StopWorking leaves the state at Error, so Stopped is assigned after it
                        ' to mark the export as successful.
                        ServerActiveState = ServerActiveState.Stopped
                        MsgBox("Успешен експорт в файл: " & Path, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Информация")
                    End If
                Catch ex As Exception
                    ' Any query, file or conversion failure is logged and stops the server.
                    ' Started is then cleared so that a later start can run the export again.
                    Managers.Logger.RegisterMessage(Me, ex)

                    ServerActiveState = ServerActiveState.Error

                    StopWorking()

                    Started = False
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Спиране на сървъра - спирането може да идва както от обекта на събитието, 
    ''' така и отвътре, при възникване на съответната грешка
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub StopWorking()
        ' Only a running server is stopped, so repeated calls, as from the not-found and error
        ' paths of StartWorking, do nothing further.
        Try
            'Текущия таймер работи
            If Started Then
                Started = False

                myTimer.Stop()

                GC.Collect()

                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")

                ' Every stop ends in Error here, and a caller that finished successfully overrides
                ' the state afterwards.
                ServerActiveState = ServerActiveState.Error
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace, so the caller
            ' sees where the failure arose.
            Throw
        End Try
        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
