' Assigns generated barcodes to goods records that have no barcode, as a server driven by a timer.
' StartWorking sets the timer interval. Each tick decides from the start type whether to run now.
' CheckForExportTypesFromList turns the chosen option into GlobalOpertype, then GenerateBarcodes
' runs. GenerateBarcodes reads the group-filtered goods whose barcode is blank and the highest
' existing barcode of that kind. It then numbers the rows upward from that value, adding a check
' digit for EAN types. GlobalOpertype, GlobalGoodsGroupsIDs, LastTickTime and rrows are shared
' between these steps, so the option check must run before generation.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports Telbebex.Data
Imports JalreTia
Imports JalreTia.Managers


Public Class WarehouseProBarcodeGenerator
    Inherits JalreTia.DeviceServer

    ''' <summary>
    ''' Also returned by ToString, so it is the key the constructor uses into
    ''' GlobalData.GlobalTranslateManager.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Barcode Generator"

    Shared defString As Encoding

    ''' <summary>
    ''' Written in front of the log line after each run; nothing here assigns it, so it stays empty.
    ''' </summary>
    Dim Rebuildtype As String = ""
    Dim rrows As Integer = 0

    Private WithEvents myTimer As New System.Timers.Timer
    Private BarodesSTR As String = ""
    Private Errormsg As String = ""

    Private StrAttention As String = ""
    Private StrPleaseChooseBarcodeType As String = ""

    ''' <summary>
    ''' Barcode kind for the current run: 0 none chosen, 1 EAN 13, 2 EAN 8, 3 weight barcodes. Set
    ''' by CheckForExportTypesFromList and read by every generation helper.
    ''' </summary>
    Private GlobalOpertype As Byte = 0

    Private GlobalGoodsGroupsIDs As String = String.Empty

    ''' <summary>
    ''' End of the previous tick's time window for the EveryDay and TimeTable schedules; reset in
    ''' StartWorking.
    ''' </summary>
    Private LastTickTime As Date = Date.Now

    ''' <summary>
    ''' Sets the base-class flags, then picks UI strings by the parent UI culture name. For a
    ''' culture other than bg, en, ru or ro the message strings stay empty.
    ''' </summary>
    Public Sub New()

        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True

        _StartTypeSendData = True
        _StartTypeGetData = False

        _TimeToGetData = False
        _TimeToSendData = True

        _SendDataInterval = True
        _GetDataInterval = False

        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = True

        _UserLogin = False
        _UserPassword = False

        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True

        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False

        _ImageFolder = False
        _StartDate = False
        _EndDate = False

        _GlobalExchangeFolder = False
        _FileType = False
        _AlternativeUnload = False

        _OptionList = True

        Me.LicenseRequired = True
        Me.SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.USB}
        MyBase.SetCulture()

        GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString

        Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.NODATA}


        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Errormsg = "Настъпила е грешка, описание на грешката:"
            BarodesSTR = " генериран(и) баркод(а) "
            StrAttention = "Внимание!"
            StrPleaseChooseBarcodeType = "Не е избран стандарт за баркод."
        End If

        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Errormsg = "An error occurred, a description of the error:"
            BarodesSTR = " barcode(s) generated "
            StrAttention = "Attention!"
            StrPleaseChooseBarcodeType = "Barcode standart is not choosen."
        End If

        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Errormsg = "Произошла ошибка, описание ошибки:"
            BarodesSTR = " сгенерированы(х) штрих-код(ов) "
            StrAttention = "Внимание!"
            StrPleaseChooseBarcodeType = "Не выбран стандарт для штрих-кодов"
        End If

        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            BarodesSTR = " cod de bare generat "
            StrAttention = "Atenție!"
            StrPleaseChooseBarcodeType = "Coduri de bare standard nu selectat."
        End If


        ' Each language entry for "OptionList" is removed before being added, so an existing entry
        ' is replaced rather than added a second time.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Баркод стандарт")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Barcode standart")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Стандарт штрих-кода")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Standard de coduri de bare")

    End Sub


    ''' <summary>
    ''' Builds the checkbox list of barcode standards. The localised weight label must stay
    ''' identical to one of the strings matched in CheckForExportTypesFromList, or choosing it stops
    ''' the server.
    ''' </summary>
    Public Overrides Sub Initialize()

        Dim LView As New ListView

        LView.Items.Add("EAN 13")
        LView.Items.Add("EAN 8")

        If (Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg") Then
            LView.Items.Add("Теглови баркодове")
        End If

        If (Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en") Then
            LView.Items.Add("Weight barcodes")
        End If

        If (Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru") Then
            LView.Items.Add("Весовые ШК")
        End If

        If (Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro") Then
            LView.Items.Add("De greutate")
        End If

        LView.CheckBoxes = True
        LView.MultiSelect = False
        LView.Scrollable = True
        LView.Height = 200
        LView.View = View.List

        GlobalData.ListViewOption = LView

    End Sub


    ''' <summary>
    ''' Scans the semicolon-separated OptionList and takes the first recognised entry, leaving the
    ''' sub at once. An empty OptionList splits into one empty element, which falls to Case Else.
    ''' </summary>
    Private Sub CheckForExportTypesFromList()

        Dim ExportListArray() As String
        ExportListArray = OptionList.Split(";"c)
        Dim i As Integer
        For i = 0 To ExportListArray.Length - 1
            Select Case (ExportListArray.GetValue(i))

                Case "EAN 13"

                    GlobalOpertype = 1
                    Exit Sub

                Case "EAN 8"
                    GlobalOpertype = 2
                    Exit Sub


                Case "Теглови баркодове", "Weight barcodes", "Весовые ШК", "De greutate"

                    GlobalOpertype = 3

                    Exit Sub
                ' Any unrecognised entry clears the type, stops the server and shows a message,
                ' and then the loop goes on to the next entry.
                Case Else
                    GlobalOpertype = 0
                    Me.StopWorking()
                    MsgBox(StrPleaseChooseBarcodeType, MsgBoxStyle.Information, StrAttention)
            End Select
        Next i

    End Sub

    ''' <summary>
    ''' Timer handler that decides whether to generate on this tick. Any exception stops the timer
    ''' and server and shows the localised error in ServerMessage.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                ' Runs one time only. GenerateBarcodes restarts the timer at its end, so it is
                ' stopped again here.
                Case StartTypes.OnlyOneTime
                    CheckForExportTypesFromList()
                    GenerateBarcodes()
                    ServerActiveState = ServerActiveState.IsOffline
                    myTimer.Stop()
                    StopWorking()
                Case StartTypes.InterVal
                    CheckForExportTypesFromList()
                    GenerateBarcodes()
                Case StartTypes.EveryDay
                    Dim cTime As Date = Date.Now
                    ' Every whole second since the previous tick is checked, so a tick that
                    ' arrives late does not skip the scheduled second.
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' Both today's and the previous tick's date are combined with the configured
                    ' time of day, so a window that crosses midnight still matches. For example,
                    ' with the last tick at 23:59:59 and a set time of 00:00:00, the second check
                    ' hits today's 00:00:00.
                    If SecondPassed(lastTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToSendData.TimeOfDay), lastTime, cTime) Then
                        CheckForExportTypesFromList()
                        GenerateBarcodes()
                    End If
                Case StartTypes.TimeTable
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' Here the full configured date and time is tested, so the run happens once at
                    ' that moment rather than daily.
                    If SecondPassed(TimeToSendData, lastTime, cTime) Then
                        CheckForExportTypesFromList()
                        GenerateBarcodes()
                    End If

            End Select

        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            Me.StopWorking()
            Started = False
            myTimer.Stop()
            ServerMessage = Errormsg + vbCrLf + ex.Message
            ServerActiveState = ServerActiveState.IsOffline
        End Try
    End Sub

    ''' <summary>
    ''' Does one generation pass. The timer is stopped while rows are updated, so ticks cannot start
    ''' a second pass, and it is restarted only when the pass completes normally. Database types 0,
    ''' 1 and 2 take identical steps; any other type stops the server without generating.
    ''' </summary>
    Private Sub GenerateBarcodes()

        ' Leaves before touching the timer or state when no barcode standard was recognised.
        If GlobalOpertype = 0 Then Exit Sub

        myTimer.Stop()

        ServerActiveState = ServerActiveState.IsBusy

        Dim TempDBType As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim TempDBTable As DataTable
        Dim TempMaxBarcodeString As String
        Dim TempMaxBarcodeInt64 As Int64 = 0

        Dim chknum As Integer

        Dim TempBarCode As String

        ' Must run before GetItemsWithoutBarcodeAccess, which appends the filter it builds.
        FindGoodsGroups()

        Select Case TempDBType

            Case 0, 1

                TempDBTable = GetItemsWithoutBarcodeAccess()

                TempMaxBarcodeString = GetMaxBarcodeDependOnBarcodeTypeAndDatabaseType()

                TempMaxBarcodeInt64 = ProcessingMaxBarcode(TempMaxBarcodeString)

                rrows = 0

                For Each RowBarcodeGoods As DataRow In TempDBTable.Rows

                    rrows = rrows + 1

                    chknum = 0

                    TempBarCode = String.Empty

Looper:
                    ' Each row takes the next number after the current maximum. For EAN 8 a check
                    ' value of 10 jumps back here, so that number is skipped. Example: 2000008
                    ' gives 10 and is skipped, and 2000009 becomes "20000097".
                    TempMaxBarcodeInt64 += 1

                    Select Case GlobalOpertype

                        Case 1

                            chknum = ChecksumEAN13(TempMaxBarcodeInt64)

                            TempBarCode = CStr(TempMaxBarcodeInt64) & CStr(chknum)


                        Case 2

                            chknum = ChecksumEAN8(TempMaxBarcodeInt64)

                            TempBarCode = CStr(TempMaxBarcodeInt64) & CStr(chknum)

                        Case 3

                            ' Weight barcodes get no check digit: the seven-digit number is
                            ' followed by the fixed "ww.wwwc" pattern, and chknum stays 0 so no
                            ' retry happens.
                            TempBarCode = CStr(TempMaxBarcodeInt64) & "ww.wwwc"


                    End Select

                    If chknum = 10 Then
                        GoTo Looper
                    End If


                    ' Column 0 of each row is the goods ID selected by
                    ' GetItemsWithoutBarcodeAccess.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET barcode1='" + TempBarCode + "' WHERE ID=" + CStr(RowBarcodeGoods(0)) + "")

                    ' Lets queued window messages run between updates, since the loop can be long.
                    Application.DoEvents()

                Next

                TempDBTable = Nothing

            Case 2

                TempDBTable = GetItemsWithoutBarcodeAccess()
                TempMaxBarcodeString = GetMaxBarcodeDependOnBarcodeTypeAndDatabaseType()
                TempMaxBarcodeInt64 = ProcessingMaxBarcode(TempMaxBarcodeString)

                rrows = 0

                For Each RowitemGoods As DataRow In TempDBTable.Rows

                    rrows = rrows + 1

                    chknum = 0

                    TempBarCode = String.Empty

Looper2:
                    ' Same numbering and check-digit retry as the first database branch.
                    TempMaxBarcodeInt64 += 1

                    Select Case GlobalOpertype

                        Case 1

                            chknum = ChecksumEAN13(TempMaxBarcodeInt64)

                            TempBarCode = CStr(TempMaxBarcodeInt64) & CStr(chknum)

                        Case 2

                            chknum = ChecksumEAN8(TempMaxBarcodeInt64)

                            TempBarCode = CStr(TempMaxBarcodeInt64) & CStr(chknum)

                        Case 3

                            TempBarCode = CStr(TempMaxBarcodeInt64) & "ww.wwwc"

                    End Select

                    If chknum = 10 Then
                        GoTo Looper2
                    End If

                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET barcode1='" + TempBarCode + "' WHERE ID=" + CStr(RowitemGoods(0)) + "")

                    Application.DoEvents()

                Next

                TempDBTable = Nothing

            Case Else
                MyBase.StopWorking()
                Me.StopWorking()
                ServerActiveState = ServerActiveState.IsOffline
                Exit Sub
        End Select


        ' rrows is the number of rows updated in this pass and is shown with the localised suffix.
        ServerActiveState = ServerActiveState.IsOnline

        ServerMessage = Now.ToString & "," & rrows.ToString & BarodesSTR
        Logger.RegisterMessage(Me, Rebuildtype & Now.ToString & "," & rrows.ToString & " Row(s) affected")
        myTimer.Start()


        System.GC.Collect()

    End Sub

    ''' <summary>
    ''' Turns the stored maximum into the base number to count up from; the caller adds 1 before
    ''' use. A string that is too short (including the empty result of an empty table) gives a
    ''' default base. For EAN 13 and EAN 8 the last character is dropped, so "2000000000022" yields
    ''' 200000000002. Weight values arrive as seven digits with no check digit, so they are parsed
    ''' whole.
    ''' </summary>
    Private Function ProcessingMaxBarcode(ByVal TempMaxBarcodeString As String) As Int64
        Dim TempMaxBarcodeInt64 As Int64 = 0

        If GlobalOpertype = 1 Then

            If Len(TempMaxBarcodeString) < 12 Or Len(TempMaxBarcodeString) = 1 Then
                ' With this default the first EAN 13 code is 200000000002 plus check digit 2, that
                ' is "2000000000022".
                TempMaxBarcodeInt64 = 200000000001
            Else
                TempMaxBarcodeString = Microsoft.VisualBasic.Left(TempMaxBarcodeString, Len(TempMaxBarcodeString) - 1)
                TempMaxBarcodeInt64 = CLng(TempMaxBarcodeString)
            End If
        ElseIf GlobalOpertype = 2 Then
            If Len(TempMaxBarcodeString) < 7 Or Len(TempMaxBarcodeString) = 1 Then
                TempMaxBarcodeInt64 = 2000001
            Else
                TempMaxBarcodeString = Microsoft.VisualBasic.Left(TempMaxBarcodeString, Len(TempMaxBarcodeString) - 1)
                TempMaxBarcodeInt64 = CLng(TempMaxBarcodeString)
            End If
        ElseIf GlobalOpertype = 3 Then
            If Len(TempMaxBarcodeString) < 7 Or Len(TempMaxBarcodeString) = 1 Then
                TempMaxBarcodeInt64 = 2800001
            Else
                TempMaxBarcodeInt64 = CLng(TempMaxBarcodeString)
            End If
        End If

        Return TempMaxBarcodeInt64

    End Function

    ''' <summary>
    ''' Returns the highest existing barcode of the chosen kind as text. EAN 13 and EAN 8 use
    ''' numeric maxima over barcodes starting with "20". Weight barcodes take the first seven
    ''' characters of barcodes starting with "28".
    ''' </summary>
    Private Function GetMaxBarcodeDependOnBarcodeTypeAndDatabaseType() As String
        Dim TempMaxBarcodeString As String = ""
        Dim MaxBarcodeValue As Integer = 0
        Dim TempNumInt As Integer = 0

        Select Case GlobalOpertype

            Case 1
                TempMaxBarcodeString = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END) AS MaxBarcode " & _
                                                                            " FROM goods WHERE Barcode1 LIKE '20%' and len(Barcode1)=13").ToString()
            Case 2

                TempMaxBarcodeString = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END) AS MaxBarcode " & _
                                                                            " FROM goods WHERE Barcode1 LIKE '20%' and len(Barcode1)<=8 ").ToString()

            Case Else

                For Each szarro As DataRow In GlobalData.WHPro.dbApp.ExecuteDataset("SELECT left(Barcode1,7) AS MaxBarcode " & _
                                                                                   " FROM goods WHERE Barcode1 LIKE '28%' and len(Barcode1)>=13").Tables(0).Rows


                    ' Prefixes that do not parse as integers are ignored. With no valid rows the
                    ' result is "0", which ProcessingMaxBarcode replaces with its default 2800001.
                    If Integer.TryParse(szarro(0), TempNumInt) Then
                        If TempNumInt > MaxBarcodeValue Then
                            MaxBarcodeValue = TempNumInt
                        End If
                    End If
                Next
                TempMaxBarcodeString = CStr(MaxBarcodeValue)
        End Select


        Return TempMaxBarcodeString

    End Function

    ''' <summary>
    ''' Builds the group filter clause. An ID list of three or more characters loses its first and
    ''' last character, so "(4,7)" becomes "4,7". Shorter values are used unchanged.
    ''' </summary>
    Private Sub FindGoodsGroups()

        Dim TempGoodsGroupsIDs As String = GoodsGroupsIDList

        If TempGoodsGroupsIDs.Length >= 3 Then
            TempGoodsGroupsIDs = TempGoodsGroupsIDs.Remove(0, 1)
            TempGoodsGroupsIDs = TempGoodsGroupsIDs.Remove(Len(TempGoodsGroupsIDs) - 1, 1)
        End If

        GlobalGoodsGroupsIDs = " and groupid in (" + TempGoodsGroupsIDs + ") "

    End Sub

    ''' <summary>
    ''' EAN 13 check digit. Callers pass an Int64, which becomes its decimal text. The digits are
    ''' reversed so the rightmost gets weight 3, and weights then alternate 3 and 1. Non-digit
    ''' characters are skipped without changing the weight. Example: "200000000002" gives 2×3 + 2×1
    ''' = 8, so the digit is 2.
    ''' </summary>
    Public Function ChecksumEAN13(ByVal barcode As String) As Integer

        Dim TempString As Integer = 0
        Dim TempValue As Char
        Dim TempInt As Integer

        Dim myArray() As Char

        TempInt = 3

        myArray = barcode.ToCharArray()
        Array.Reverse(myArray)
        barcode = New String(myArray)

        For Each TempValue In barcode

            If TempValue >= "0" And TempValue <= "9" Then

                TempString = TempString + Val(TempValue) * TempInt
                If TempInt = 3 Then
                    TempInt = 1
                Else
                    TempInt = 3
                End If

            End If
        Next

        ' The outer Mod 10 keeps the result in 0 to 9, so a sum ending in 0 gives 0.
        Return (10 - (TempString Mod 10)) Mod 10

    End Function

    ''' <summary>
    ''' EAN 8 check value, weighting from the rightmost digit with 3, then 1, then 3 and so on.
    ''' Example: 2000002 gives 2×3 + 2×3 = 12, so the value is 8. Every character must be a digit
    ''' for Convert.ToInt32.
    ''' </summary>
    Public Function ChecksumEAN8(ByVal barcode As String) As Integer

        Dim checksum As Integer
        Dim sum As Integer = 0
        Dim count As Integer = 1
        Dim pos As Integer = barcode.Length - 1

        While pos >= 0

            If (count Mod 2 = 1) Then
                sum += Convert.ToInt32(barcode.Substring(pos, 1)) * 3
            Else
                sum += Convert.ToInt32(barcode.Substring(pos, 1)) * 1
            End If
            count += 1
            pos -= 1
        End While

        ' With no final Mod 10, a sum ending in 0 returns 10; GenerateBarcodes treats 10 as a
        ' number to skip.
        checksum = 10 - (sum Mod 10)

        Return checksum


    End Function

    ''' <summary>
    ''' Selects goods whose Barcode1 is a single space, excluding ID 1, limited by the group filter
    ''' from FindGoodsGroups.
    ''' </summary>
    Private Function GetItemsWithoutBarcodeAccess() As DataTable

        Dim TempBarcodeGoodsDBTable As DataTable = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Barcode1 FROM goods WHERE Barcode1=' ' AND ID<>1 " + GlobalGoodsGroupsIDs + "").Tables(0)

        Return TempBarcodeGoodsDBTable

    End Function

    ''' <summary>
    ''' Starts the timer only when not already started, so a repeated call does nothing beyond the
    ''' base-class start.
    ''' </summary>
    Public Overrides Sub StartWorking()

        MyBase.StartWorking()

        Application.DoEvents()

        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        Try
            If Not Started Then
                Started = True

                GlobalData.WHProInit(True)

                ' Interval mode uses the configured minutes (for example, 5 × 60000 = 300000 ms).
                ' Other modes tick every second, so the scheduled-time checks can catch their
                ' exact second.
                If StartTypeSendData = StartTypes.InterVal Then
                    myTimer.Interval = SendDataInterval * 60000
                Else
                    myTimer.Interval = 1000
                End If

                ' Starts the first schedule window at start time, so a set time earlier than this
                ' start does not fire.
                LastTickTime = Date.Now
                myTimer.Enabled = True
                myTimer.Start()
                Application.DoEvents()
                Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.IsOnline

            End If

        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Acts only when Started is set, so the repeated calls from the tick handler and
    ''' GenerateBarcodes do their work once.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False

                myTimer.Stop()
                System.GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.IsOffline
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        System.GC.Collect()
    End Sub

    Public Overrides Function [ToString]() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
