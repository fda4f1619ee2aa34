' Calculates multi-level marketing bonuses from partner sales and charges them as payments in the
' WarehousePro database, running as a DeviceServer whose timer, start type and dates set when and
' for which period it runs. StartWorking either runs Start at once or arms the timer, whose tick
' calls Start. Start picks the payment-date filter and then either opens the Login form or calls
' AutoCharge. AutoCharge loads partners, spreads each partner's sales up the referral chain using
' percentages from My.Settings, writes a CSV, asks for confirmation, then inserts payments and log
' rows in one transaction. The period logged there is read back on the next run to refuse
' overlapping charges.
#Region " Using block "

Imports System.Text
Imports JalreTia
Imports JalreTia.Managers
Imports System.IO
Imports Telbebex.CommonLibrary
Imports Telbebex.Data

#End Region
Namespace WarehouseProMultilevelmarketing
Public Class WarehouseProMultilevelmarketing
    Inherits DeviceServer

#Region " Declarations block "

    ''' <summary>
    ''' Returned by ToString, so it is also the key for this server's translation entries and the
    ''' title of its message boxes.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Multi Level Marketing"
    ' Project Code: WarehouseProElectronicPointsMultiLvl
#Region " Variables block "

    Private Shared defString As Encoding

    ''' <summary>
    ''' Declared WithEvents so that myTimer_Tick can handle its Elapsed event through Handles.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer

    Private dt As New DataTable
    ''' <summary>
    ''' SQL fragment filtering payments by date, built in Start and spliced into the sales subquery
    ''' in AutoCharge and passed to the Login form.
    ''' </summary>
    Dim Dates As String = ""
    Private StrJustForSQL As String = ""
    ''' <summary>
    ''' Localized message texts, filled by Translate at the start of each run; they stay empty if
    ''' the UI culture matches none of its cases.
    ''' </summary>
    Private StrSuccessfull As String = ""
    Private StrError As String = ""
    Private StrAddedSum As String = ""
    Private StrForChoosenPeriodAllreadyHaveAddedBonuses As String = ""
    Private StrNoSumForAdding As String = ""
    Private StrRefferBy As String = ""
    ''' <summary>
    ''' Human-readable period shown in the ShowWarning dialog, built in Start alongside Dates.
    ''' </summary>
    Private strPeriod As String = ""

#End Region

#End Region

    ''' <summary>
    ''' The underscored flags and license settings are assigned before the translation entries and
    ''' culture are set up.
    ''' </summary>
    Sub New()
        ' Default Server Settings
        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StartTypeSendData = True
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = True
        _SendDataInterval = True
        _GetDataInterval = True
        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = False
        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = True
        _EndDate = True
        _FileType = False
        _AlternativeUnload = True
        _OptionList = False
        ExtendedLicenseRequired = True
        LicenseRequired = True

        ' Translate the name of the parameter
        ' translation bg
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("AlternativeUnload")
        ' Each language entry is removed and then added again, so the AlternativeUnload label is
        ' set afresh every time an instance is constructed.
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("AlternativeUnload", "Автоматично начисляване")
        ' translation en
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("AlternativeUnload", "Аutomatic charge")
        ' translation ro
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("AlternativeUnload", "Debitare automată")
        ' translation ru
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("AlternativeUnload", "Автоматическое начисление")


        'Server direction
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.SendData}

        ' Set server culture 
        SetCulture()

        ' Takes the full display name of the executing assembly, not only its version number.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.CSV}

    End Sub

#Region " Imports block "

#End Region

#Region " Methods"

    ''' <summary>
    ''' Runs on each timer tick. Restart reaches here once per interval and starts a run straight
    ''' away. AtTime and AtDateTime use the 500 ms interval set in StartWorking, so the second-level
    ''' comparison of the formatted times matches at least once while the target second passes.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Select Case StartTypeSendData
            Case StartTypes.TurningOff
                Me.Start()
            Case StartTypes.Restart
                Me.Start()
            Case StartTypes.AtTime
                If DateTime.Now.ToString("HH:mm:ss") = Me.TimeToSendData.ToString("HH:mm:ss") Then
                    Me.Start()
                End If
            Case StartTypes.AtDateTime
                ' The date is included in the comparison here, so unlike AtTime this fires on only
                ' one day.
                If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = Me.TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                    Me.Start()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Picks message texts by the parent UI culture name in upper case, for example "bg-BG" gives
    ''' "BG". StrSuccessfull embeds Now when Translate runs, so it shows the start time of the
    ''' current run. In StrForChoosenPeriodAllreadyHaveAddedBonuses, {0} and {1} receive the start
    ''' and end of the last charged period.
    ''' </summary>
    Private Sub Translate()
        Select Case System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString.ToUpper
            'bg
            Case "BG"
                StrError = "Възникнала е грешка.Описание на грешката: "
                StrSuccessfull = "Успешно начисление: " + Now.ToString()
                StrJustForSQL = "Модула работи само с бази данни тип MS SQL Server"
                StrAddedSum = "Начисление: {0}. Сума начисления:{2}"
                StrForChoosenPeriodAllreadyHaveAddedBonuses = "За избрания период има вече начисления." + vbCrLf + "Последен период на начисления: {0} - {1}"
                StrNoSumForAdding = "Няма суми за начисление"
                StrRefferBy = ",поканен от:{1}"
            Case "EN"
                StrError = "Error.Description of error: "
                StrSuccessfull = "Successfully accrual: " + Now.ToString()
                StrJustForSQL = "This module work only with database type MS SQL Server"
                StrAddedSum = "Accrual: {0}. Sum added: {2}"
                StrForChoosenPeriodAllreadyHaveAddedBonuses = "For the selected period has already accrued." + vbCrLf + "Last period of the charged: {0} - {1}"
                StrNoSumForAdding = "No amounts accrued"
                StrRefferBy = ",invited by: {1}"
            Case "RU"
                StrError = "Ошибка.Описание ошибки: "
                StrSuccessfull = "Успешно начисление: " + Now.ToString()
                StrJustForSQL = "Модуль работает только с базой данных MS SQL"
                StrAddedSum = "Начисление: {0}. Сумма начисления: {2}"
                StrForChoosenPeriodAllreadyHaveAddedBonuses = "Для выбранного периода уже есть начисления." + vbCrLf + "Последний период начислений: {0} - {1}"
                StrNoSumForAdding = "Нет суммы для начисления."
                StrRefferBy = ",приглашен: {1}"
                'ro
            Case "RO"
                StrError = "Eroare: "
                StrSuccessfull = "Cu succes de angajamente: " + Now.ToString()
                StrJustForSQL = "Acest lucru doar cu modul de tip baze de date MS SQL Server"
                StrAddedSum = "Angajamente: {0}. Suma percepută: {2} "
                StrForChoosenPeriodAllreadyHaveAddedBonuses = "Pentru perioada selectată a acumulat deja." + vbCrLf + "Ultima perioadă de acuzare: {0} - {1}"
                StrNoSumForAdding = "Nu sunt sumele acumulate."
                StrRefferBy = ",invitat de către: {1}"
        End Select
    End Sub

    ' Start server working
    Private Sub Start()
        ' The timer is stopped so ticks cannot start another run while this one is busy or waiting
        ' on a dialog. It is restarted before the method returns unless the start type is
        ' TurningOff or the server has been stopped.
        myTimer.Stop()
        ' Marked active before the database check, so a refused database still passes through
        ' StopWorking below.
        ServerActiveState = ServerActiveState.Activated

        Translate()
        ' Only MS SQL Server is accepted because AutoCharge's queries use T-SQL forms such as TOP,
        ' ISNULL, ISNUMERIC and CAST.
        Select Case GlobalData.WHPro.dbApp.DatabaseType
            Case DatabaseTypes.dtMSSQL
            Case Else
                MsgBox(StrJustForSQL, MsgBoxStyle.Critical, SERVER_TYPE_NAME)
                StopWorking()
                Exit Sub
        End Select
        ' A real range filters payments inclusively from StartDate to EndDate. Equal dates mean
        ' only today's payments, whatever StartDate holds.
        If Me.StartDate <> Me.EndDate Then
            Dates = " and ppp.date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and ppp.date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' "
            strPeriod = Me.StartDate.ToString("dd.MM.yyyy") + " - " + Me.EndDate.ToString("dd.MM.yyyy")
        Else
            Dates = " and ppp.date='" + DateTime.Now.ToString("yyyy-MM-dd") + "' "
            strPeriod = DateTime.Now.ToString("dd.MM.yyyy")
        End If

        Try
            ' Manual mode: the server is stopped and the Login form is shown without waiting for
            ' it, receiving the language and the date filter. Started is cleared here, so the
            ' check after the Try takes the stop branch and the timer is not restarted.
            If Not Me.AlternativeUnload Then
                Me.StopWorking()
                ServerActiveState = ServerActiveState.WaitingForFileExchange
                Dim f As New Login()
                f.Language = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString.ToUpper
                f.Dates = Dates
                f.Show()
            Else
                AutoCharge()
            End If

        Catch ex As Exception
            ServerMessage = StrError + vbCrLf + ex.Message + ", " + Now.ToString
            Logger.RegisterMessage(Me, StrError + vbCrLf + ex.Message + ", " + Now.ToString)
        End Try

        Dim StopWork As Boolean
        StopWork = False
        If StartTypeSendData = StartTypes.TurningOff Then
            StopWork = True
        End If

        ' TurningOff runs only once per StartWorking. Any other start type goes back to Sleeping
        ' and restarts the timer, unless a step above already stopped the server.
        If StopWork OrElse Not Me.Started Then
            Call Me.StopWorking()
        Else
            ServerActiveState = ServerActiveState.Sleeping
            myTimer.Start()
            GC.Collect()
        End If
    End Sub
    ''' <summary>
    ''' Does the automatic charge. It refuses a period that overlaps the last logged one, loads
    ''' partners with their sales, adds each partner's own bonus and the bonuses of up to LevelDepth
    ''' upline partners, exports a CSV, and writes to the database only after the ShowWarning dialog
    ''' returns OK.
    ''' </summary>
    Private Sub AutoCharge()
        Dim dt2 As New Data.DataTable
        ' Reads the most recent period log row written by this method in an earlier run. Its text
        ' has the form "Period: dd.MM.yyyy-dd.MM.yyyy", so removing the prefix and splitting on
        ' "-" gives the start and end dates.
        dt2 = GlobalData.WHPro.dbApp.ExecuteDataset("select top 1 message from ApplicationLog where MessageSource like 'Utility Center - Multi level marketing' and message like '%Period:%' order by UserRealtime desc").Tables(0)
        Dim needed_period() As String
        Dim Date1 As New DateTime(2000, 1, 1)
        Dim Date2 As New DateTime(2000, 1, 1)
        If dt2.Rows.Count > 0 Then
            needed_period = dt2.Rows(0).Item(0).ToString().Replace("Period: ", "").Split("-")
            Date1 = DateTime.ParseExact(needed_period(0).Trim(), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Date2 = DateTime.ParseExact(needed_period(1).Trim(), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)
            ' Charging is refused when the last charged period ends on or after the new StartDate.
            ' If the last period ended on day D, a run starting on D or earlier is stopped, while
            ' a run starting on D+1 goes ahead.
            If Date2 >= Me.StartDate Then
                MsgBox(String.Format(StrForChoosenPeriodAllreadyHaveAddedBonuses, Date1.ToString("dd.MM.yyyy"), Date2.ToString("dd.MM.yyyy")), MsgBoxStyle.Critical, SERVER_TYPE_NAME)
                Call StopWorking()
                Return
            End If
        End If
        Dim dt3 As New Data.DataTable
        ' One row per partner that is not deleted and not of type 1. RefferByID is the referrer's
        ' ID taken from BankVATName, or -1 when that field is blank. RefferByName is the
        ' referrer's company, or -1. SumSales totals qtty over payments with mode -1 and operation
        ' type 2 or 16 within the Dates filter. AddedSum and Tree start empty and are filled
        ' below. FirstLevel is BankAcct when numeric, else 0.
        dt3 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + _
                                                    "p.ID," + _
                                                    "p.Code," + _
                                                    "p.Company," + _
                                                    "p.Company2," + _
                                                    "p.MOL, " + _
                                                    "p.MOL2," + _
                                                    "p.City," + _
                                                    "p.City2," + _
                                                    "p.[Address]," + _
                                                    "p.Address2," + _
                                                    "p.Phone," + _
                                                    "p.Phone2," + _
                                                    "p.Fax," + _
                                                    "p.eMail," + _
                                                    "p.TaxNo," + _
                                                    "p.Bulstat," + _
                                                    "p.BankName," + _
                                                    "p.BankCode," + _
                                                    "p.BankAcct," + _
                                                    "p.BankVATName as Parent," + _
                                                    "p.BankVATCode," + _
                                                    "p.BankVATAcct," + _
                                                    "p.PriceGroup," + _
                                                    "p.Discount," + _
                                                    "p.[Type]," +
                                                    "p.IsVeryUsed," + _
                                                    "p.GroupID," + _
                                                    "p.CardNumber," + _
                                                    "p.Note1," + _
                                                    "p.Note2," + _
                                                    "p.PaymentDays," + _
                                                    "ISNULL(pg.code,0) as PGCode, " + _
                                                    "isnull((select pp.company from Partners pp where pp.id=p.bankvatname),-1) as RefferByName, " + _
                                                    "cast((case p.bankvatname when ' ' then -1 else p.bankvatname end) as float) as RefferByID, " + _
                                                    "ISNULL((select top 1 ID from partners where bankvatname not like ' ' and BankVatName=p.bankvatname),-1) as HaveChilds, " + _
                                                    "isnull((select sum(ppp.qtty) from payments ppp where ppp.partnerid=p.id and ppp.mode=-1 " + Me.Dates + " and ppp.opertype in (2,16)),0) as SumSales, " + _
                                                    "0.00 as AddedSum," + _
                                                    "'' as Tree," + _
                                                    "cast((case Isnumeric(p.BankAcct) when 0 then 0 else p.BankAcct end) as float) as FirstLevel " + _
                                                    " FROM Partners p left join partnersgroups pg on p.groupid=pg.id where p.[deleted]=0 and p.[type]<>1 order by p.Company").Tables(0)
        dt3.Columns.Add("CurrentPercent", GetType(Double))
        ' Maps each partner's ID (column 0) to its row so the referral chain can be walked without
        ' searching. The integer IDs used in lookups are converted to string keys.
        Dim dictFortunes As Dictionary(Of String, DataRow) = BuildIndex(dt3, 0)
        Dim percent As Double = 0
        Dim LevelDepth As Byte = My.Settings.LevelDepth
        Dim p_row As DataRow = Nothing
        Dim textarr() As String
        Dim iId As Byte
        Dim sum As Double = 0
        Dim totalSum As Double = 0
        Dim current_value As Integer = -1
        For i As Integer = 0 To dt3.Rows.Count - 1
            ' Partners with no referrer and a FirstLevel of 0 take no part in the calculation:
            ' they get no own bonus and pass nothing up.
            If dt3.Rows(i).Item("RefferbyID") = -1 And dt3.Rows(i).Item("FirstLevel") = 0 Then Continue For
            textarr = My.Settings.Field0.Split(";")
            ' The first ";"-separated item of Field0 is the partner's own bonus rate, converted to
            ' Double in the current culture. With SumSales 200 and Field0 "5", AddedSum grows by
            ' 200 × 5 / 100 = 10.
            percent = textarr(0)
            dt3.Rows(i).Item("AddedSum") = dt3.Rows(i).Item("AddedSum") + dt3.Rows(i).Item("SumSales") * (percent / 100)
            sum = dt3.Rows(i).Item("SumSales")
            current_value = dt3.Rows(i).Item("RefferbyID")
            ' Walks up the referral chain one level per pass. iId is reset to 0 after each
            ' partner, so it always equals j. Each pass credits the current referrer with the
            ' sales times that level's percent, then moves to that referrer's own referrer.
            For j As Integer = iId To LevelDepth - 1
                ' With SystemType 1, level k uses the first item of Field(k+1), and levels beyond
                ' 13 get 0. With any other SystemType, percent keeps the Field0 rate for every
                ' level.
                If My.Settings.SystemType = 1 Then
                    Select Case iId
                        Case 0
                            textarr = My.Settings.Field1.Split(";")
                            percent = textarr(0)
                        Case 1
                            textarr = My.Settings.Field2.Split(";")
                            percent = textarr(0)
                        Case 2
                            textarr = My.Settings.Field3.Split(";")
                            percent = textarr(0)
                        Case 3
                            textarr = My.Settings.Field4.Split(";")
                            percent = textarr(0)
                        Case 4
                            textarr = My.Settings.Field5.Split(";")
                            percent = textarr(0)
                        Case 5
                            textarr = My.Settings.Field6.Split(";")
                            percent = textarr(0)
                        Case 6
                            textarr = My.Settings.Field7.Split(";")
                            percent = textarr(0)
                        Case 7
                            textarr = My.Settings.Field8.Split(";")
                            percent = textarr(0)
                        Case 8
                            textarr = My.Settings.Field9.Split(";")
                            percent = textarr(0)
                        Case 9
                            textarr = My.Settings.Field10.Split(";")
                            percent = textarr(0)
                        Case 10
                            textarr = My.Settings.Field11.Split(";")
                            percent = textarr(0)
                        Case 11
                            textarr = My.Settings.Field12.Split(";")
                            percent = textarr(0)
                        Case 12
                            textarr = My.Settings.Field13.Split(";")
                            percent = textarr(0)
                        Case 13
                            textarr = My.Settings.Field14.Split(";")
                            percent = textarr(0)
                        Case Else
                            percent = 0
                    End Select
                End If
                ' This is overwritten at each level, so after the loop it holds the percent of the
                ' deepest level visited, whether or not a referrer was found there.
                dt3.Rows(i).Item("CurrentPercent") = percent
                ' The walk stops adding once a referrer is not found, for example at a top partner
                ' whose RefferByID is -1. current_value then stays the same, so the remaining
                ' passes find nothing either. With SumSales 200 and a level percent of 3, the
                ' referrer gains 6.
                If dictFortunes.TryGetValue(current_value, p_row) Then
                    p_row("AddedSum") = p_row("AddedSum") + sum * (percent / 100)
                    current_value = p_row("RefferbyID")
                    ' Tree builds the referral path as "Company\Referrer\Referrer's referrer" as
                    ' the levels are climbed.
                    If j = 0 Then
                        dt3.Rows(i).Item("Tree") = dt3.Rows(i).Item("Company") + "\" + p_row("Company")
                    Else
                        dt3.Rows(i).Item("Tree") = dt3.Rows(i).Item("Tree") + "\" + p_row("Company")
                    End If
                End If
                iId = iId + 1
            Next
            iId = 0
        Next
        Dim ReturnCopy As New DataTable
        If dt3.Rows.Count > 0 Then
            ReturnCopy = dt3.Copy
            Dim isRunAgain As Boolean = False
            ' Deletes the first column that is not in the kept set and then rescans from the
            ' start, because each RemoveAt shifts the later indices. Seven columns are left.
            Do
                isRunAgain = False
                For u As Integer = 0 To ReturnCopy.Columns.Count - 1
                    If ReturnCopy.Columns(u).ColumnName = "Company" Or ReturnCopy.Columns(u).ColumnName = "RefferByName" Or ReturnCopy.Columns(u).ColumnName = "Tree" Or ReturnCopy.Columns(u).ColumnName = "AddedSum" Or ReturnCopy.Columns(u).ColumnName = "SumSales" Or ReturnCopy.Columns(u).ColumnName = "CurrentPercent" Then
                        Continue For
                    ElseIf ReturnCopy.Columns(u).ColumnName = "FirstLevel" Then
                        Continue For
                    End If
                    ReturnCopy.Columns.RemoveAt(u)
                    isRunAgain = True
                    Exit For
                Next
            Loop While isRunAgain
            Try
                ' The export is named by today's date, so a second run on the same day overwrites
                ' the file. A write failure is only reported and does not stop the charge.
                Me.DataTable2CSV(ReturnCopy, JalreTia.GlobalData.AppWorkingFolder & "Bonuses_" + Now.ToString("dd.MM.yyyy") + ".csv")
            Catch ex As Exception
                Me.ServerMessage = "Error writing:" + vbCrLf + ex.Message
            End Try
        End If
        ' The user confirms the calculated table; any result other than OK cancels the charge with
        ' a fixed message that is not passed through Translate.
        Dim ShowWarningForm As New ShowWarning(System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString, strPeriod, dt3)
        If ShowWarningForm.ShowDialog <> DialogResult.OK Then
            Me.ServerMessage = "Операция начисления была отменена пользователем"
        Else
            Try
                ' All payment and log inserts share one transaction and are rolled back together
                ' if any of them fails.
                GlobalData.WHPro.dbApp.BeginTransaction()
                Dim addDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                Dim addDate2 As String = Now.ToString("yyyy-MM-dd")
                Dim logMessage As String
                logMessage = "Added sums: " + Dates
                For i As Integer = 0 To dt3.Rows.Count - 1
                    ' Only positive bonuses become payments, rounded to 2 decimals, dated today,
                    ' with operation type 36 and mode 1.
                    If dt3.Rows(i).Item("AddedSum") > 0 Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO Payments(Acct,OperType,PartnerID,Qtty,Mode,[Sign],Date,UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate) VALUES (0,36,?,?,1,1,?,1,1,?,2,'',?)",
                                                              dt3.Rows(i).Item("ID"), Math.Round(dt3.Rows(i).Item("AddedSum"), 2), addDate2, addDate, addDate2)
                    End If
                Next
                ' Writes the "Period: start-end" row that the next run reads back for the overlap
                ' check. It uses the same rule as Start: equal dates log today as both start and
                ' end.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog(Message,UserID,UserRealtime,MessageSource) VALUES (?,1,?,'Utility Center - Multi level marketing')",
                                                        "Period: " + If(Me.StartDate <> Me.EndDate, Me.StartDate, DateTime.Now).ToString("dd.MM.yyyy") + "-" + If(Me.StartDate <> Me.EndDate, Me.EndDate, DateTime.Now).ToString("dd.MM.yyyy"), addDate)
                Dim RefferByName As String
                For i As Integer = 0 To ReturnCopy.Rows.Count - 1
                    If ReturnCopy.Rows(i).Item("AddedSum") > 0 Then
                        RefferByName = ReturnCopy.Rows(i).Item("RefferByName").ToString()
                        ' A RefferByName of "-1" means the partner has no referrer, so the
                        ' referrer part of the message is left empty.
                        If RefferByName = "-1" Then RefferByName = "" Else RefferByName = String.Format(StrRefferBy, ReturnCopy.Rows(i).Item("Company"), RefferByName)
                        logMessage = String.Format(StrAddedSum, ReturnCopy.Rows(i).Item("Company"), RefferByName, ReturnCopy.Rows(i).Item("AddedSum"))
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog(Message,UserID,UserRealtime,MessageSource) VALUES (?,1,?,'Utility Center - Multi level marketing')",
                                                                logMessage, addDate)
                        ' Totalled only to choose between the success message and the no-amounts
                        ' message after the commit.
                        totalSum = totalSum + ReturnCopy.Rows(i).Item("AddedSum")
                    End If
                Next
                GlobalData.WHPro.dbApp.CommitTransaction()
                If totalSum > 0 Then
                    Me.ServerMessage = StrSuccessfull
                Else
                    Me.ServerMessage = StrNoSumForAdding
                End If
            Catch ex As Exception
                GlobalData.WHPro.dbApp.RollBackTransaction()
                Me.ServerMessage = StrError + vbCrLf + ex.Message
            End Try
        End If
        ShowWarningForm.Dispose()
    End Sub
    ''' <summary>
    ''' Builds a key-to-row lookup from one column. A duplicate key keeps the last row, because the
    ''' indexer overwrites the earlier entry instead of throwing.
    ''' </summary>
    Private Function BuildIndex(table As DataTable, keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        Dim tmpIndex As New Dictionary(Of String, DataRow)(table.Rows.Count)
        Dim tmpRow As DataRow
        For Each tmpRow In table.Rows
            tmpIndex(tmpRow(keyColumnIndex)) = tmpRow
        Next
        Return tmpIndex
    End Function
    ''' <summary>
    ''' Writes a header line of column names and then one line per row, joined by sepChar. Values
    ''' are written as their plain string form, and the file is UTF-8.
    ''' </summary>
    Private Sub DataTable2CSV(table As DataTable, filename As String, Optional sepChar As String = ",")
        Dim writer As StreamWriter = Nothing
        Try
            writer = New StreamWriter(filename, False, System.Text.Encoding.UTF8)
            ' first write a line with the columns name
            Dim sep As String = ""
            Dim builder As New StringBuilder
            For Each col As DataColumn In table.Columns
                builder.Append(sep).Append(col.ColumnName)
                sep = sepChar
            Next
            writer.WriteLine(builder.ToString())

            ' then write all the rows
            For Each row As DataRow In table.Rows
                sep = ""
                builder = New StringBuilder

                For Each col As DataColumn In table.Columns
                    builder.Append(sep).Append(row(col.ColumnName))
                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            Next
        Finally
            ' The Finally block closes the file even when a write fails; the exception still
            ' reaches the caller.
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub
    ' Start server daemon
    Public Overrides Sub StartWorking()
        ' The base class starts first; the local set-up then runs only if the server is not
        ' already started, so repeated calls do not add timers or runs.
        MyBase.StartWorking()
        Try
            If Not Me.Started Then
                GlobalData.WHProInit(True)
                Me.Started = True

                ' TurningOff runs the charge once, straight away, without the timer.
                If StartTypeSendData = StartTypes.TurningOff Then
                    myTimer.Stop()
                    Me.Start()
                    Me.ServerActiveState = ServerActiveState.WaitingForFileExchange
                Else
                    ' Restart waits SendDataInterval minutes; 15 gives 15 × 1000 × 60 = 900000 ms.
                    ' Other start types poll every 500 ms so the time checks in myTimer_Tick can
                    ' match.
                    myTimer.Interval = If(StartTypeSendData = StartTypes.Restart, SendDataInterval * 1000 * 60, 500)
                    myTimer.Enabled = True
                    myTimer.Start()
                    Logger.RegisterMessage(Me, "Started")
                    ServerActiveState = ServerActiveState.Sleeping
                End If
            End If
        Catch ex As Exception
            ' Any start-up failure is logged and the server is stopped again.
            Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try
        GC.Collect()
    End Sub

    ' Stop server daemon
    Public Overrides Sub StopWorking()
        Try
            ' Started is cleared before anything else, so later or nested calls, such as the one
            ' at the end of Start, do nothing.
            If Me.Started Then
                Me.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ' Get server name
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

#End Region


End Class
End Namespace
