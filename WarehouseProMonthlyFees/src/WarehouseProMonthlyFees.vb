' Defines a device-server plug-in that bills every active partner in selected partner groups a
' fixed monthly fee as a cash sale. StartWorking runs once as a batch job: it checks the database
' type, patches the application's label dictionary via CheckforDictionary, loads the partners,
' drops those already billed this month, asks for confirmation, then saves one sale per remaining
' partner and stops itself. A timer handler separately polls for new type-12 operations of the
' server partner and marks them so each is announced once. The partner DataSet and the
' HaveDictionaryChanges flag are the state shared between these steps.
Imports Telbebex.Common.CommonModule
Imports Telbebex.Data
Imports Telbebex.Nomenclatures
Imports Telbebex.Common
Imports Telbebex.Setup
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.BitConverter
Imports System.Text.Encoding

Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Text

Imports System.Data
Imports System.Timers

Imports JalreTia
Imports JalreTia.Managers

''' <summary>
''' Settings, licensing and start/stop plumbing come from the inherited DeviceServer; this class
''' supplies the billing logic and the display name.
''' </summary>
Public Class WarehouseProMonthlyFees
    Inherits JalreTia.DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Monthly Fees"

    ''' <summary>
    ''' Filled on every StartWorking from the configured server encoding; nothing in this class
    ''' reads it afterwards.
    ''' </summary>
    Private Shared defString As Encoding

    ''' <summary>
    ''' Elapsed events drive myTimer_Tick; StopWorking stops the timer, but no code in this class
    ''' starts it.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    Public ds As New DataSet
    Public ds1 As New DataSet
    Public ds2 As New DataSet
    Public ds3 As New DataSet
    Public dsPartners As New DataSet
    ''' <summary>
    ''' Set by CheckforDictionary when at least one label line was rewritten; StartWorking then
    ''' aborts so the application can reload its labels.
    ''' </summary>
    Private HaveDictionaryChanges As Boolean = False

    ''' <summary>
    ''' Sets the base class's per-setting flags, licensing and the supported interface and file
    ''' type, then initialises the shared global data before any start.
    ''' </summary>
    Public Sub New()

        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = False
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
        _GlobalExchangeFolder = False
        _StringOption0 = False
        _StringOption1 = False
        _PartnersGroupsList = True
        _OptionList = False

        LicenseRequired = True

        SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WareHouse_Pro}

        SetCulture()
        JalreTia.GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString

        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.DBF}

    End Sub

    ''' <summary>
    ''' Announces each recent order from the server partner once. The notes of announced rows get
    ''' the text 'Marked' appended, so the next tick's "not like '%Marked%'" filter skips them.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Dim ReceivedOrders As Boolean = False
        Try
            ' Apostrophes in the partner name are doubled so the name stays one SQL string
            ' literal. "date>=getdate()-10" limits the check to the last ten days.
            ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company" & _
                                                                                " FROM Operations o left join [Objects] ob on o.ObjectID=ob.ID" & _
                                                                                " left join partners p on o.PartnerID=p.id" & _
                                                                                " where o.OperType=12 and p.Company like '" & ServerPartner.ToString.Replace("'", "''") & "'" & _
                                                                                " and date>=getdate()-10" & _
                                                                                " and note not like '%Marked%'")


            ' Each returned row opens its own modal message box, so the loop waits until the user
            ' dismisses each one.
            For Each dr As DataRow In ds.Tables(0).Rows
                MsgBox("Получена нова заявка №" & dr(0).ToString & _
                       " от обект:" & dr(1).ToString, MsgBoxStyle.Information, _
                      "Telbebex Warehouse Pro Received orders")

                ReceivedOrders = True
            Next

            If ReceivedOrders Then
                ' Runs only after at least one row was shown. It appends 'Marked' to every
                ' matching unmarked type-12 note of the partner, the same filter as the select
                ' minus the date window.
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.note=operations.note+'Marked' from operations left join partners on operations.partnerid=partners.id where operations.Opertype=12 and partners.company like '" & ServerPartner.ToString.Replace("'", "''") & "' and note not like '%Marked%'")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Batch entry point: each successful run bills the filtered partners once and then calls
    ''' StopWorking itself, so the server never stays running.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Dim ChangeQualityStart As Double = 0.0
        Dim ChangeQuantityStart As Double = 1.0


        ' Only database type 1 is accepted; any other type warns, stops the base server and sets
        ' the Error state without starting.
        Dim accesstype As Integer = JalreTia.GlobalData.WHPro.dbApp.DatabaseType


        If Not accesstype = 1 Then
            MsgBox("Поддържат се само база от данни тип: MSDE,MS Sql Server!.За повече информация се свържете с office@support.example", MsgBoxStyle.Exclamation, "Внимание")

            GC.Collect()
            MyBase.StopWorking()
            Logger.RegisterMessage(Me, "Stopped")
            ServerActiveState = JalreTia.ServerActiveState.Error

            Exit Sub
        End If

        ' The base start runs before the Started check below, so it also runs when this server is
        ' already marked as started.
        MyBase.StartWorking()

        ' The encoding name is looked up in the global dictionary using ServerEncoding as key.
        defString = Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary.Item(ServerEncoding))

        Try
            ' The guard makes a second call while a run is in progress do nothing beyond the base
            ' start.
            If Not Started Then
                Started = True

                JalreTia.GlobalData.WHProInit(True)

                Logger.RegisterMessage(Me, "Started")

                ServerActiveState = JalreTia.ServerActiveState.OK

                ' On the first start after installation the labels are rewritten and the run stops
                ' with a restart request. Later starts find no old labels, so the flag stays False
                ' and billing proceeds.
                CheckforDictionary()
                If HaveDictionaryChanges Then
                    MsgBox("Нанесени са промени в речника на Telbebex Склад Pro. " & vbNewLine & "Моля, рестартирайте приложението.")
                    StopWorking()
                    Exit Sub
                End If

                If GlobalData.WHPro.config.VATPrice Then
                    ChangeQualityStart = 1.0
                    ChangeQuantityStart = 0.0
                End If

                Dim AllObjects As String = ServerObject

                If ServerObject = " " Then
                    AllObjects = "%"
                End If

                Dim GroupsIDList As String = ""

                ' Drops the first and last character of the group list, so a value like "(3,5)"
                ' becomes "3,5" for the IN clauses below.
                GroupsIDList = PartnersGroupsIDList.Substring(1, Len(PartnersGroupsIDList) - 2)

                ' Falls back to object ID 1 when the configured object is not found. The found
                ' object becomes the current one, whose ID is used in the already-billed query.
                If GlobalData.WHPro.objects.Find(ServerObject) <> INomenclature.SearchResultsType.Found Then
                    GlobalData.WHPro.objects.Find(1)
                End If

                ' Active partners of the chosen groups (isveryused=-1). Column 3 holds the price
                ' text and column 4 the price selector used below.
                dsPartners = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT p.id,p.company,pg.name,p.Cardnumber,p.type FROM Partners p" & _
                                                                   " left join partnersgroups pg on abs(p.groupid)=abs(pg.id)" & _
                                                                   " where pg.id in (" & GroupsIDList.ToString & ") and p.isveryused=-1")
                Dim ds2 As New DataSet
                Dim ds3 As New DataSet

                ' ds3 refers to the same DataSet as dsPartners, so rows deleted through dsPartners
                ' also vanish from ds3 during the matching loop.
                ds3 = dsPartners

                ' Finds partners that already have a sale (opertype 2) this month at the current
                ' object for the month's goods code. For example, in March the code filter is
                ' '103'.
                ds2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT p.id,p.company,pg.name,p.Cardnumber,p.type" & _
                                                                   " FROM operations o" & _
                                                                   " left join goods g on o.goodid=g.id" & _
                                                                   " left join Partners p on o.partnerid=p.id" & _
                                                                   " left join partnersgroups pg on abs(p.groupid)=abs(pg.id)" & _
                                                                   " where pg.id in (" & GroupsIDList.ToString & ") and p.isveryused=-1" & _
                                                                   " and month(o.date)=" & DateTime.Now.Month.ToString & _
                                                                   " and year(o.date)=" & DateTime.Now.Year.ToString & _
                                                                   " and g.code like '" & (100 + DateTime.Now.Month).ToString & "'" & _
                                                                   " and o.opertype=2 and o.objectid=" & GlobalData.WHPro.objects.Object.ID.ToString & _
                                                                   "")

                ' Accepting first means the Delete calls below only mark unchanged rows, and each
                ' later AcceptChanges removes them outright.
                dsPartners.AcceptChanges()

                If ds2.Tables(0).Rows.Count > 0 Then
                    For i As Integer = 0 To ds2.Tables(0).Rows.Count - 1
                        For j As Integer = 0 To ds3.Tables(0).Rows.Count - 1
                            ' Matches by partner ID. The deleted row index j is valid in
                            ' dsPartners because ds3 is the same table.
                            If ds2.Tables(0).Rows(i)(0) = ds3.Tables(0).Rows(j)(0) Then

                                Dim Row As DataRow = dsPartners.Tables(0).Rows(j)
                                Row.Delete()

                                ' Removing the row at once keeps the indices of the remaining rows
                                ' contiguous for the next outer iteration. Exit For is needed
                                ' because the inner loop's bound was fixed before the deletion.
                                dsPartners.AcceptChanges()

                                Exit For
                            End If
                        Next
                    Next
                End If

                Application.DoEvents()


                ' Any answer other than Yes stops the server before any sale is created.
                Dim mesAnswer As MsgBoxResult = MsgBox("Автоматично ще бъдат създадени продажби на всички активни клиенти." + vbCrLf + _
                                                       "                                     Желаете ли да продължите?", _
                                                       MsgBoxStyle.YesNo, "Внимание!")

                If mesAnswer = MsgBoxResult.Yes Then
                Else
                    StopWorking()
                    Exit Sub
                End If


                For j As Integer = 0 To dsPartners.Tables(0).Rows.Count - 1

                    Dim OL As New JalreTia.Operations.SaleOperation(GlobalData.WHPro)

                    ' Partner is looked up by its ID; on a miss no sale is created for this row.
                    If GlobalData.WHPro.partners.Find(CInt(dsPartners.Tables(0).Rows.Item(j).Item(0))) <> INomenclature.SearchResultsType.Found Then
                        Continue For
                    End If

                    ' The object is found again for each partner, so every sale is booked to the
                    ' configured object or to object 1.
                    If GlobalData.WHPro.objects.Find(ServerObject) <> INomenclature.SearchResultsType.Found Then
                        GlobalData.WHPro.objects.Find(1)
                    End If

                    Dim Price As Double = 0

                    ' The goods code for this month's fee is 100 plus the month number, the same
                    ' code used by the already-billed query.
                    Dim FromDate As Integer = 100 + DateTime.Now.Month

                    Try
                        ' The price field has the form "first/second". For example, "12.50/15"
                        ' with selector 1 gives 15, and any other selector gives 12.50.
                        Dim PriceString As String() = dsPartners.Tables(0).Rows(j)(3).ToString.Split("/"c)
                        If dsPartners.Tables(0).Rows(j)(4) = 1 Then
                            Price = PriceString(1)
                        Else
                            Price = PriceString(0)
                        End If
                    Catch ex As Exception
                        ' A field without '/' has no second part, so index 1 throws and the whole
                        ' field is used as the price. A non-numeric field would throw again into
                        ' the outer handler.
                        Price = dsPartners.Tables(0).Rows(j)(3)
                    End Try

                    If Not GlobalData.WHPro.config.VATPrice Then
                        ' When prices are kept without VAT, the gross amount is divided by 1.2.
                        ' For example, 15 becomes 12.5, rounded to 4 decimals.
                        Price = Math.Round(Price / 1.2, 4)
                    End If

                    ' The sale uses the partner and object made current by the Find calls above;
                    ' it adds quantity 1 of the month's goods code at the computed price.
                    OL.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object)
                    OL.AddByCode(FromDate, 1, Price)
                    OL.DocDate = Date.Now
                    OL.Payment(TPaymentType.Cash, 0)
                    OL.Save()
                    ' After saving, the payment's end date is set to 30 days from today by its
                    ' document number, written as yyyy-MM-dd for SQL Server.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("update payments set enddate='" & _
                                                            DateAdd(DateInterval.Day, 30, Date.Now).ToString("yyyy-MM-dd") & _
                                                            "' where opertype=2 and acct=" & OL.DocNumber.ToString & "")
                    ' Clearing after the update keeps DocNumber readable for the update above.
                    OL.Clear()

                Next

                ' Afterwards StopWorking sees Started as True, so it stops the base server and
                ' sets the state again.
                ServerActiveState = JalreTia.ServerActiveState.None

                StopWorking()

                ' Row count equals the number of documents created, since the loop above saves one
                ' sale per remaining row; a partner no longer found by its ID is skipped but counted.
                MsgBox("Създадохте " & dsPartners.Tables(0).Rows.Count.ToString & " документа", MsgBoxStyle.Information, "Информация")

            End If

        Catch ex As System.Exception
            ' Any failure in the run is logged, the server is stopped, and Started is reset so a
            ' later start can try again.
            Logger.RegisterMessage(Me, ex)
            ServerActiveState = JalreTia.ServerActiveState.Error
            StopWorking()
            Started = False
        End Try
    End Sub


    ''' <summary>
    ''' Uses the first install folder holding the dictionary: the registry's (where WarehousePro.Init
    ''' reads App.config), Program Files, then Program Files (x86). With none present it returns with
    ''' nothing changed.
    ''' </summary>
    Public Sub CheckforDictionary()

        Dim DictionaryPath As String = ""
        Dim DictionaryFound As Boolean = False
        ' An empty string is the default when the registry value is missing, so the existence
        ' check below then fails and the fixed path is tried.
        Dim WHProPath As String = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Telbebex\Warehouse Pro", "Install Path", ""))
        If Not System.IO.File.Exists(WHProPath & "\Resources\Dictionary.bg.xml") Then WHProPath = "C:\Program Files\Telbebex\Warehouse Pro"

        If System.IO.File.Exists(WHProPath & "\Resources\Dictionary.bg.xml") Then
            DictionaryPath = WHProPath

            ' Keeps only the first backup of the untouched dictionary. A failed copy is ignored
            ' and does not stop the patching.
            If System.IO.File.Exists(WHProPath & "\Resources\Dictionary.bg_original.xml") Then
                DictionaryFound = True
            Else
                Try
                    System.IO.File.Copy(WHProPath & "\Resources\Dictionary.bg.xml", _
                                        WHProPath & "\Resources\Dictionary.bg_original.xml")
                Catch ex As Exception

                End Try
            End If


            ' Overwrites three report files with the embedded copies on every call. Write
            ' failures, such as a missing folder or no write access, are silently skipped.
            Try
                Dim data As Byte() = My.Resources.InvoiceClassic
                File.WriteAllBytes(DictionaryPath & "\Documents\InvoiceClassic.rpt", data)

                data = My.Resources.SaleReceiptClassic
                File.WriteAllBytes(DictionaryPath & "\Documents\SaleReceiptClassic.rpt", data)

                data = My.Resources.PartnersStatus
                File.WriteAllBytes(DictionaryPath & "\UsersReports\PartnersStatus.mur", data)
            Catch ex As Exception

            End Try

        ElseIf System.IO.File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.bg.xml") Then
            ' This branch repeats the same backup and report steps for the x86 install folder.
            DictionaryPath = "C:\Program files (x86)\Telbebex\Warehouse Pro"

            If System.IO.File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.bg_original.xml") Then
                DictionaryFound = True
            Else
                Try
                    System.IO.File.Copy("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.bg.xml", _
                                        "C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.bg_original.xml")
                Catch ex As Exception

                End Try
            End If

            Try
                Dim data As Byte() = My.Resources.InvoiceClassic
                File.WriteAllBytes(DictionaryPath & "\Documents\InvoiceClassic.rpt", data)

                data = My.Resources.SaleReceiptClassic
                File.WriteAllBytes(DictionaryPath & "\Documents\SaleReceiptClassic.rpt", data)

                data = My.Resources.PartnersStatus
                File.WriteAllBytes(DictionaryPath & "\UsersReports\PartnersStatus.mur", data)
            Catch ex As Exception

            End Try

        ElseIf DictionaryPath = "" Then

            ' At this point DictionaryPath is still empty, so the method leaves the dictionary and
            ' the flag unchanged.
            Return

        End If

        Try
            Dim oldStr As String()
            ' The file is edited line by line, so each label must sit on its own line for Contains
            ' to match.
            oldStr = File.ReadAllLines(DictionaryPath & "\Resources\Dictionary.bg.xml")

            For i As Integer = 0 To oldStr.Length - 1
                If oldStr(i).Contains("<value>Партньорът се използва често, подрежда се преди другите</value>") Then
                    ' Matching lines are replaced whole, so any other markup sharing the line and
                    ' the original indentation are lost.
                    oldStr(i) = " <value>Партньорът е активен</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Партньорът се използва</value>") Then
                    oldStr(i) = " <value>Партньорът е неактивен</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Банкова ДДС сметка</value>") Then
                    oldStr(i) = "<value>Брой асансьори/ескалатори</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Карта №</value>") Then
                    oldStr(i) = "<value>Първа цена/втора цена</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Клиент</value>") Then
                    oldStr(i) = "<value>Първа цена</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Доставчик</value>") Then
                    oldStr(i) = "<value>Втора цена</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>Тип</value>") Then
                    oldStr(i) = "<value>Активна цена</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>IBAN</value>") Then
                    oldStr(i) = "<value>Забележка</value>"
                    HaveDictionaryChanges = True
                End If
                If oldStr(i).Contains("<value>IBAN</value>") Then
                    oldStr(i) = "<value>Забележка</value>"
                    HaveDictionaryChanges = True
                End If
            Next

            ' Rewrites the file through StreamWriter's default UTF-8 encoding; any error clears
            ' the flag.
            Using sw As New StreamWriter(DictionaryPath & "\Resources\Dictionary.bg.xml")
                ' Writing back the lines in order keeps the file's line structure apart from the
                ' replaced labels.
                For Each line As String In oldStr
                    sw.WriteLine(line)
                Next
            End Using

        Catch ex As Exception
            ' On a read or write error the run goes on as if nothing changed, so no restart is
            ' requested.
            HaveDictionaryChanges = False
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer, the base server and logging only while Started is True, so repeated calls
    ''' just run the final garbage collection.
    ''' </summary>
    Public Overrides Sub StopWorking()

        Try
            If Started Then
                Started = False
                myTimer.Stop()

                GC.Collect()

                MyBase.StopWorking()

                Logger.RegisterMessage(Me, "Stopped")

                ' The Error state is set on every stop, including the normal end of a billing run.
                ServerActiveState = JalreTia.ServerActiveState.Error
            End If
        Catch ex As Exception
            Throw
        End Try
        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the constant display name instead of the type name.
        Return SERVER_TYPE_NAME
    End Function

End Class
