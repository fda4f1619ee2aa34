' Installs and refreshes, on a SQL Server WarehousePro database, an AFTER DELETE trigger on
' Operations that writes deleted rows of the ticked operation types back as copies with the type
' raised by 200. Initialize builds a checkbox list of fifteen operation names in the UI language.
' CheckForOpertypesFromList turns the saved selection from OptionList into comma-separated type
' codes, and UpdateInstall splices those codes into the trigger text. UpdateInstall then adds the
' matching +200 rows to OperationType, writes a report template into the program's UsersReports
' folder and posts a status message. StartWorking and the timer decide when UpdateInstall runs,
' and the OperTypes field and the timer carry state from one run to the next.
Option Explicit On

Imports JalreTia
Imports System.Timers
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Telbebex.Data
Imports System.Linq

''' <summary>
''' A DeviceServer that needs a license and lists only the WHPro interface and the database file
''' type, both set in New.
''' </summary>
Public Class WarehouseProDeletedDocumentsTrace
	Inherits DeviceServer
	''' <summary>
	''' Returned by ToString and used as the title of the SQL-only warning. New passes Me.ToString
	''' as the key into GlobalTranslateManager, so changing this text also changes that key.
	''' </summary>
	Public Const SERVER_TYPE_NAME As String = "WarehousePro Deleted Documents Trace"
	Shared defString As Text.Encoding
	''' <summary>
	''' Reused for the two one-cell queries in UpdateInstall; each answer is read from
	''' Tables(0).Rows(0).Item(0).
	''' </summary>
	Dim DS As New Data.DataSet
	''' <summary>
	''' Comma-separated operation type codes such as "2,34". CheckForOpertypesFromList fills it, and
	''' UpdateInstall places it unquoted inside the trigger's IN lists, so it must hold only the
	''' numeric codes written there.
	''' </summary>
	Dim OperTypes As String = ""
	''' <summary>
	''' Declared WithEvents so that myTimer_Tick handles Elapsed. StartWorking sets the interval and
	''' starts it, and UpdateInstall stops it while a pass runs.
	''' </summary>
	Private WithEvents myTimer As New System.Timers.Timer

	''' <summary>
	''' The unsuffixed Msg fields take the variant for the current language: MsgString and
	''' MsgStringReportLocation in UpdateInstall, the other three in Initialize. If the culture
	''' matches none of bg, en, ru or ro, they keep their earlier value, which is empty at first.
	''' </summary>
	Dim MsgString as String = ""
	Dim MsgStringBG As String = "Успешна актуализация"
       Dim MsgStringEN As String = "Update was successful"
	Dim MsgStringRO As String = "Actualizare a avut succes"
       Dim MsgStringRU As String = "Обновление прошло успешно"
	Dim MsgStringReportLocation as String = ""
	Dim MsgStringReportLocationBG As String = "За справка: Справки->Мениджър справки->Документи"
	Dim MsgStringReportLocationEN As String = "Report: Reports->Manager reports->Documents"
       Dim MsgStringReportLocationRO As String = "Referință: Rapoarte->Manager informare->Documente"
	Dim MsgStringReportLocationRU As String = "Отчет: Отчеты->Менеджер отчетов->Документы"
	Dim MsgJustForSQLString As String = ""
	Dim MsgJustForSQLStringBG As String = "Проследяването на изтритите документи е възможно само за SQL сървър"
	Dim MsgJustForSQLStringEN As String = "Monitoring of deleted documents is only available for SQL Server"
	Dim MsgJustForSQLStringRO As String = "Urmărirea documentelor șterse este posibilă numai pentru SQL Server"
	Dim MsgJustForSQLStringRU As String = "Отслеживание удаленных документов возможно только на SQL сервере"

	Dim MsgAttentionString As String = ""
	Dim MsgAttentionStringBG As String = "Внимание!"
	Dim MsgAttentionStringEN As String = "Attention!"
	Dim MsgAttentionStringRO As String = "Atenție!"
	Dim MsgAttentionStringRU As String = "Внимание!"
	Dim MsgExistsTrigger As String = ""
	Dim MsgExistsTriggerBG As String = "В базата данни се съдържа приложение за проследяване на изтритите документи. Да обновя ли приложението с новите типове операции?"
	Dim MsgExistsTriggerEN As String = "The database contains the application to track deleted documents. Update new operations to track?"
	Dim MsgExistsTriggerRO As String = "Baza de date conține aplicația pentru a urmări documentele șterse. Actualizați noi operațiuni pentru a urmări?"
	Dim MsgExistsTriggerRU As String = "В базе данных содержится приложения для отслеживания удаленных документов. Обновить новые операции для отслеживания?"

	Dim MsgOperationIsNotChoose As String = ""
       Dim MsgOperationIsNotChooseBG As String = "Изберете поне една операция!"
       Dim MsgOperationIsNotChooseEN As String = "Please select at least one operation!"
       Dim MsgOperationIsNotChooseRO As String = "Vă rugăm să selectați cel puțin o operație"
       Dim MsgOperationIsNotChooseRu As String = "Выберите хотя бы одну операцию!"

	''' <summary>
	''' Sets the setting flags before calling Initialize, then sets the license and interface
	''' requirements, replaces the OptionList caption and initializes WarehousePro data. The
	''' send-data flags (start type, time, interval) and the option list are on; the get-data flags
	''' are off.
	''' </summary>
	Public Sub New()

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
		_GetDataInterval = False
		_GlobalExchangeFolder = False
		_HTTPAddress = True
		_GoodsGroupList = False
		_UserLogin = false
		_UserPassword = false
		_OnlyTimeToGetData = false
		_OnlyTimeToSendData = true
		_MIPrice = false
		_ServerObject = false
		_UsePricesWithVAT = false
		_ImageFolder = false
		_StartDate = false
		_EndDate = false
		_FileType = false
		_AlternativeUnload = False
		_StringOption0 = False
           _OptionList = True

		' Initialize reads the thread's UI culture, and it runs here, before SetCulture is called.
		Initialize()

		LicenseRequired = True
		SupportedInterfaces = New List(Of Interfaces)() From {
			Interfaces.WHPro
		}
		' For each language, the "OptionList" caption is removed and then added again, so the
		' settings field reads "Operations" in that language.
		GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Operations")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Операции")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Operațiuni")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Операции")

		SetCulture()
		GlobalData.WHProInit(True)
		' Holds the full assembly name, which includes the version.
		AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString

		FileTypes = New List(Of JalreTia.FileTypes) From {
			JalreTia.FileTypes.Database
		}

	End Sub

	''' <summary>
	''' Builds the checkbox list of operations and picks the language of three messages. The choice
	''' uses CurrentUICulture.Parent, so a specific culture such as "ru-RU" selects Russian, while a
	''' neutral culture such as "ru" has the invariant culture as its parent and gets no items. The
	''' captions must match exactly the strings that CheckForOpertypesFromList compares against;
	''' renaming one here alone makes that operation drop out without any error.
	''' </summary>
	Public Overrides Sub Initialize()
		Dim FillListView As New ListView

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
			MsgJustForSQLString = MsgJustForSQLStringBG
			MsgAttentionString = MsgAttentionStringBG
			MsgExistsTrigger = MsgExistsTriggerBG
			MsgOperationIsNotChoose = MsgOperationIsNotChooseBG
			' The fifteen captions come in the same order in all four languages, and each position
			' maps to one code: the first is 1, the second 2, the fourth 11, and the last 34.
			FillListView.Items.Add("Доставка")
			FillListView.Items.Add("Продажба")
			FillListView.Items.Add("Брак")
			FillListView.Items.Add("Изписване")
			FillListView.Items.Add("Заявка")
			FillListView.Items.Add("Оферта")
			FillListView.Items.Add("Проформа")
			FillListView.Items.Add("Даване на консигнация")
			FillListView.Items.Add("Отчитане на консигнация")
			FillListView.Items.Add("Връщане на консигнация")
			FillListView.Items.Add("Поръчка")
			FillListView.Items.Add("Дебитно известие")
			FillListView.Items.Add("Кредитно известие")
			FillListView.Items.Add("Поръчка - ресторант")
			FillListView.Items.Add("Рекламация")
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
			MsgJustForSQLString = MsgJustForSQLStringEN
			MsgAttentionString = MsgAttentionStringEN
			MsgExistsTrigger = MsgExistsTriggerEN
			MsgOperationIsNotChoose = MsgOperationIsNotChooseEN
			FillListView.Items.Add("Purchase")
			FillListView.Items.Add("Sale")
			FillListView.Items.Add("Waste")
			FillListView.Items.Add("Write-off")
			FillListView.Items.Add("Request")
			FillListView.Items.Add("Offer")
			FillListView.Items.Add("Proform Invoice")
			FillListView.Items.Add("Consign")
			FillListView.Items.Add("Sales on consignment")
			FillListView.Items.Add("Return consignment")
			FillListView.Items.Add("Order")
			FillListView.Items.Add("Debit Note")
			FillListView.Items.Add("Credit Note")
			FillListView.Items.Add("Order - restaurant")
			FillListView.Items.Add("Refund")
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
			MsgJustForSQLString = MsgJustForSQLStringRU
			MsgAttentionString = MsgAttentionStringRU
			MsgExistsTrigger = MsgExistsTriggerRU
			MsgOperationIsNotChoose = MsgOperationIsNotChooseRU
			FillListView.Items.Add("Приход")
               FillListView.Items.Add("Продажа")
			FillListView.Items.Add("Брак")
			FillListView.Items.Add("Списание")
			FillListView.Items.Add("Заказ поставщику")
			FillListView.Items.Add("Счёт на оплату")
			FillListView.Items.Add("Проформа")
			FillListView.Items.Add("Передать на реализацию")
			FillListView.Items.Add("Отчёт по реализации")
			FillListView.Items.Add("Возврат от реализации")
               FillListView.Items.Add("Клиентский заказ")
			FillListView.Items.Add("Дебетное извещение")
			FillListView.Items.Add("Документ возврата")
               FillListView.Items.Add("Заказ - ресторан")
			FillListView.Items.Add("Возврат покупателю")
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString= "ro" Then
			MsgJustForSQLString = MsgJustForSQLStringRO
			MsgAttentionString = MsgAttentionStringRO
			MsgExistsTrigger = MsgExistsTriggerRO
			MsgOperationIsNotChoose = MsgOperationIsNotChooseRO
			FillListView.Items.Add("Aprovizionare")
               FillListView.Items.Add("Vănzare")
			FillListView.Items.Add("Casat")
			FillListView.Items.Add("Consum intern")
			FillListView.Items.Add("Comandă")
			FillListView.Items.Add("Oferta")
			FillListView.Items.Add("Proforma")
			FillListView.Items.Add("Dare spre consignaţie")
			FillListView.Items.Add("Consignaţie înregistrată")
			FillListView.Items.Add("Retur de consignaţie")
			FillListView.Items.Add("Cerere de oferta")
			FillListView.Items.Add("Notă de debit")
			FillListView.Items.Add("Notă de credit")
               FillListView.Items.Add("Comenzi-restaurant")
			FillListView.Items.Add("Retur marfă")
           End If

		' Checkboxes let several operations be ticked. List view shows the captions in a compact,
		' scrolling block 200 pixels high.
		FillListView.CheckBoxes = True
		FillListView.MultiSelect = True
		FillListView.Scrollable = True
		FillListView.Height = 200
		FillListView.View = View.List

           ' Handed to GlobalData for the settings page. CheckForOpertypesFromList reads the
           ' selection back from OptionList by splitting it on ';'.
           GlobalData.ListViewOption = FillListView
	End Sub

	''' <summary>
	''' Runs on each Elapsed event. OnStart and OnStartTime run a pass on every tick; for
	''' OnStartTime the interval is SendDataInterval minutes, so the install repeats at that pace.
	''' ByTime matches the clock time on any day, and ByDateTime matches only one full date and
	''' time.
	''' </summary>
	Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
		Try
			Select Case StartTypeSendData
				Case StartTypes.OnStart
					UpdateInstall()
				Case StartTypes.OnStartTime
					UpdateInstall()
				Case StartTypes.ByTime
					' Both sides are formatted to whole seconds. With TimeToSendData at 18:30:00,
					' a tick at 18:30:00.2 gives "18:30:00" on both sides and starts a pass,
					' because the milliseconds are dropped.
					If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
						UpdateInstall()
					End If
				Case StartTypes.ByDateTime
					If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
						UpdateInstall()
					End If
			End Select
		Catch ex As Exception
			' Any exception in a pass is logged and stops the server, and the message appears in
			' ServerMessage. StopWorking acts only when Started is True; setting Started to False
			' here leaves the flag cleared in either case.
			Managers.Logger.RegisterMessage(Me, ex.Message)
			StopWorking()
			Started = False
			ServerMessage = "Error: " & vbNewLine & ex.Message
		End Try
	End Sub

	''' <summary>
	''' Translates the saved selection into type codes. Each part of OptionList is compared with the
	''' captions of all four languages, so a selection saved under one UI language still resolves
	''' under another. A match at index 0 replaces OperTypes, and each later match appends a comma
	''' and the code, so "Sale;Refund" gives "2,34". Parts that match no caption add nothing, and
	''' any exception is swallowed, which leaves OperTypes as it was.
	''' </summary>
	Private Sub CheckForOpertypesFromList()
		Try
			Dim Os As Object
			Dim str as String=OptionList
			' Splitting an empty OptionList gives one empty element, which matches no caption.
			Dim Ops() As String = str.Split(";"c)
			For iOp As Integer = 0 To Ops.Length - 1
				Os = Ops.GetValue(iOp)
				If Os = "Доставка" Then
					If iOp = 0 Then OperTypes = "1" Else OperTypes += ",1"
				ElseIf Os = "Purchase" Then
					If iOp = 0 Then OperTypes = "1" Else OperTypes += ",1"
				ElseIf Os = "Приход" Then
					If iOp = 0 Then OperTypes = "1" Else OperTypes += ",1"
				ElseIf Os = "Aprovizionare" Then
					If iOp = 0 Then OperTypes = "1" Else OperTypes += ",1"
				ElseIf Os = "Продажба" Then
					If iOp = 0 Then OperTypes = "2" Else OperTypes += ",2"
				ElseIf Os = "Sale" Then
					If iOp = 0 Then OperTypes = "2" Else OperTypes += ",2"
				ElseIf Os = "Продажа" Then
					If iOp = 0 Then OperTypes = "2" Else OperTypes += ",2"
				ElseIf Os = "Vănzare" Then
					If iOp = 0 Then OperTypes = "2" Else OperTypes += ",2"
				ElseIf Os = "Брак" Then
					If iOp = 0 Then OperTypes = "3" Else OperTypes += ",3"
				ElseIf Os = "Waste" Then
					If iOp = 0 Then OperTypes = "3" Else OperTypes += ",3"
				ElseIf Os = "Брак" Then
					If iOp = 0 Then OperTypes = "3" Else OperTypes += ",3"
				ElseIf Os = "Casat" Then
					If iOp = 0 Then OperTypes = "3" Else OperTypes += ",3"
				ElseIf Os = "Изписване" Then
					' The codes are the OperType values stored in Operations. They jump from 3 to
					' 11 and later skip 18 and 20 to 25, so each must be copied exactly when a
					' caption is added.
					If iOp = 0 Then OperTypes = "11" Else OperTypes += ",11"
				ElseIf Os = "Write-off" Then
					If iOp = 0 Then OperTypes = "11" Else OperTypes += ",11"
				ElseIf Os = "Списание" Then
					If iOp = 0 Then OperTypes = "11" Else OperTypes += ",11"
				ElseIf Os = "Consum intern" Then
					If iOp = 0 Then OperTypes = "11" Else OperTypes += ",11"
				ElseIf Os = "Заявка" Then
					If iOp = 0 Then OperTypes = "12" Else OperTypes += ",12"
				ElseIf Os = "Request" Then
					If iOp = 0 Then OperTypes = "12" Else OperTypes += ",12"
				ElseIf Os = "Заказ поставщику" Then
					If iOp = 0 Then OperTypes = "12" Else OperTypes += ",12"
				ElseIf Os = "Comandă" Then
					If iOp = 0 Then OperTypes = "12" Else OperTypes += ",12"
				ElseIf Os = "Оферта" Then
					If iOp = 0 Then OperTypes = "13" Else OperTypes += ",13"
				ElseIf Os = "Offer" Then
					If iOp = 0 Then OperTypes = "13" Else OperTypes += ",13"
				ElseIf Os = "Счёт на оплату" Then
					If iOp = 0 Then OperTypes = "13" Else OperTypes += ",13"
				ElseIf Os = "Oferta" Then
					If iOp = 0 Then OperTypes = "13" Else OperTypes += ",13"
				ElseIf Os = "Проформа" Then
					If iOp = 0 Then OperTypes = "14" Else OperTypes += ",14"
				ElseIf Os = "Proform Invoice" Then
					If iOp = 0 Then OperTypes = "14" Else OperTypes += ",14"
				ElseIf Os = "Проформа" Then
					If iOp = 0 Then OperTypes = "14" Else OperTypes += ",14"
				ElseIf Os = "Proforma" Then
					If iOp = 0 Then OperTypes = "14" Else OperTypes += ",14"
				ElseIf Os = "Даване на консигнация" Then
					If iOp = 0 Then OperTypes = "15" Else OperTypes += ",15"
				ElseIf Os = "Consign" Then
					If iOp = 0 Then OperTypes = "15" Else OperTypes += ",15"
				ElseIf Os = "Передать на реализацию" Then
					If iOp = 0 Then OperTypes = "15" Else OperTypes += ",15"
				ElseIf Os = "Dare spre consignaţie" Then
					If iOp = 0 Then OperTypes = "15" Else OperTypes += ",15"
				ElseIf Os = "Отчитане на консигнация" Then
					If iOp = 0 Then OperTypes = "16" Else OperTypes += ",16"
				ElseIf Os = "Sales on consignment" Then
					If iOp = 0 Then OperTypes = "16" Else OperTypes += ",16"
				ElseIf Os = "Отчёт по реализации" Then
					If iOp = 0 Then OperTypes = "16" Else OperTypes += ",16"
				ElseIf Os = "Consignaţie înregistrată" Then
					If iOp = 0 Then OperTypes = "16" Else OperTypes += ",16"
				ElseIf Os = "Връщане на консигнация" Then
					If iOp = 0 Then OperTypes = "17" Else OperTypes += ",17"
				ElseIf Os = "Return consignment" Then
					If iOp = 0 Then OperTypes = "17" Else OperTypes += ",17"
				ElseIf Os = "Возврат от реализации" Then
					If iOp = 0 Then OperTypes = "17" Else OperTypes += ",17"
				ElseIf Os = "Retur de consignaţie" Then
					If iOp = 0 Then OperTypes = "17" Else OperTypes += ",17"
				ElseIf Os = "Поръчка" Then
					If iOp = 0 Then OperTypes = "19" Else OperTypes += ",19"
				ElseIf Os = "Order" Then
					If iOp = 0 Then OperTypes = "19" Else OperTypes += ",19"
				ElseIf Os = "Клиентский заказ" Then
					If iOp = 0 Then OperTypes = "19" Else OperTypes += ",19"
				ElseIf Os = "Cerere de oferta" Then
					If iOp = 0 Then OperTypes = "19" Else OperTypes += ",19"
				ElseIf Os = "Дебитно известие" Then
					If iOp = 0 Then OperTypes = "26" Else OperTypes += ",26"
				ElseIf Os = "Debit Note" Then
					If iOp = 0 Then OperTypes = "26" Else OperTypes += ",26"
				ElseIf Os = "Дебетное извещение" Then
					If iOp = 0 Then OperTypes = "26" Else OperTypes += ",26"
				ElseIf Os = "Notă de debit" Then
					If iOp = 0 Then OperTypes = "26" Else OperTypes += ",26"
				ElseIf Os = "Кредитно известие" Then
					If iOp = 0 Then OperTypes = "27" Else OperTypes += ",27"
				ElseIf Os = "Credit Note" Then
					If iOp = 0 Then OperTypes = "27" Else OperTypes += ",27"
				ElseIf Os = "Документ возврата" Then
					If iOp = 0 Then OperTypes = "27" Else OperTypes += ",27"
				ElseIf Os = "Notă de credit" Then
					If iOp = 0 Then OperTypes = "27" Else OperTypes += ",27"
				ElseIf Os = "Поръчка - ресторант" Then
					If iOp = 0 Then OperTypes = "33" Else OperTypes += ",33"
				ElseIf Os = "Order - restaurant" Then
					If iOp = 0 Then OperTypes = "33" Else OperTypes += ",33"
				ElseIf Os = "Заказ - ресторан" Then
					If iOp = 0 Then OperTypes = "33" Else OperTypes += ",33"
				ElseIf Os = "Comenzi-restaurant" Then
					If iOp = 0 Then OperTypes = "33" Else OperTypes += ",33"
				ElseIf Os = "Рекламация" Then
					If iOp = 0 Then OperTypes = "34" Else OperTypes += ",34"
				ElseIf Os = "Refund" Then
					If iOp = 0 Then OperTypes = "34" Else OperTypes += ",34"
				ElseIf Os = "Возврат покупателю" Then
					If iOp = 0 Then OperTypes = "34" Else OperTypes += ",34"
				ElseIf Os = "Retur marfă" Then
					If iOp = 0 Then OperTypes = "34" Else OperTypes += ",34"
				End If
			Next
		Catch ex As Exception

		End Try
       End Sub

	''' <summary>
	''' Performs one install pass. It checks for SQL Server, resolves the chosen codes, creates or
	''' alters the trigger, adds the +200 operation types when needed, writes the report template
	''' and sets the status message. The timer thread calls it, and StartWorking calls it directly
	''' for OnStart.
	''' </summary>
	Private Sub UpdateInstall()
		' The timer is stopped while the install runs and restarted at the end or when no
		' operation is chosen. The early return for other database types does not restart it.
		myTimer.Stop()
		' Working marks the server as busy. Both normal exits set it back to Ready.
		ServerActiveState = ServerActiveState.Working

		' Only SQL Server gets the trigger, because the statements below use SQL Server syntax
		' (OBJECT_ID, GetDate, IDENTITY_INSERT).
		Select Case GlobalData.WHPro.dbApp.DatabaseType
			Case DatabaseType.SQL
			Case Else
				MsgBox(MsgJustForSQLString, MsgBoxStyle.Critical, SERVER_TYPE_NAME)
				' StopWorking sets Sleeping and logs "Stopped" only when the server had been
				' started.
				StopWorking()
				Return
		End Select

		CheckForOpertypesFromList()
		' Catches the case where nothing is ticked or no caption is recognized. Without this check
		' the trigger text would contain "in ()", which SQL Server rejects.
		If String.IsNullOrEmpty(OperTypes) Or OperTypes=" " Then
			MsgBox(MsgOperationIsNotChoose, MsgBoxStyle.Critical, MsgAttentionString)
			ServerActiveState = ServerActiveState.Ready
			myTimer.Start()
			Return
		End If

		Try
			' Checks whether an object named DeletedDocuments exists. The answer chooses between
			' CREATE and ALTER below, so a repeated pass replaces the trigger instead of failing
			' on a duplicate name.
			DS = GlobalData.WHPro.dbApp.ExecuteDataset("if OBJECT_ID('DeletedDocuments') IS NULL select 'Absent' else select 'Present'")

			Dim Al As String = " Create "
			' ExpDate is today plus five days, written as year-month-day without zero padding, so
			' month 3 and day 7 give "-3-7" at the end. The trigger copies rows only while
			' GetDate() is earlier than midnight of that day, and each later pass alters the
			' trigger and moves the limit forward again.
			Dim ExDate As Date = DateAdd(DateInterval.Day, 5, DateTime.Today)
			Dim ExpDate As String = (CType(ExDate.Year, String) & "-" & ExDate.Month & "-" & ExDate.Day)

			If DS.Tables(0).Rows(0).Item(0).ToString = "Present" Then
				Al = " Alter "
			End If
			' Each deleted row of a chosen type is written back to Operations with OperType+200 and Sign 0.
			' SrcDocID holds a version number: the highest existing SrcDocID for that +200
			' type and Acct, plus one, or 1 if there is none. For example, copies 1 and 2 for
			' acct 500 of a sale mean the next copy becomes type 202, SrcDocID 3, with "
			' Ver.3" appended to the note. Under SQL Server's default null concatenation, a
			' NULL Note gives the copy a NULL note.
			GlobalData.WHPro.dbApp.ExecuteNonQuery(" " & Al & " TRIGGER [DeletedDocuments] ON [Operations] " & _
				" AFTER DELETE  " & _
				"AS   " & _
				"IF EXISTS (SELECT * FROM DELETED where opertype in (" & OperTypes & ")) and GetDate()<'" & ExpDate & "'  " & _
				"BEGIN   " & _
				"INSERT INTO Operations (OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime)   " & _
				"select d.opertype+200, d.acct,D.GoodID,d.PartnerID,d.ObjectID,d.OperatorID,d.Qtty,0,d.PriceIn,d.PriceOut,d.VATIn,d.VATOut,d.Discount,d.CurrencyID,d.CurrencyRate,d.Date,d.Lot,d.LotID,   " & _
				"d.Note+' Ver.'+cast(isnull((select max(o.srcdocid)+1 from operations o where o.opertype=d.opertype+200 and o.acct=d.acct),1) as nvarchar),   " & _
				"isnull((select max(o.srcdocid)+1 from operations o where o.opertype=d.opertype+200 and o.acct=d.acct),1),d.UserID,getdate()  " & _
				"from deleted d   " & _
				"where d.opertype in (" & OperTypes & ")   " & _
				"END ")
		Catch ex As Exception
			' A failure to create the trigger is shown, but the pass goes on, and the operation
			' types and report template are still handled.
			MsgBox("Error:" & vbNewLine & ex.Message)
		End Try

		DS = Nothing
		' The row count of OperationType is taken as the sign that the +200 types already exist. A
		' table with 40 types has 80 after the insert, so the next pass skips it; a table that
		' already has more than 50 rows is never extended.
		DS = GlobalData.WHPro.dbApp.ExecuteDataset("select count(id) from OperationType")
		If DS.Tables(0).Rows(0).Item(0) > 50 Then
		Else
			' Every existing type is copied with ID+200, so a copied sale of type 202 has a name.
			' IDENTITY_INSERT ON is required to write explicit IDs, and constraints are turned off
			' for the insert and back on after it. Each language column gets a " - deleted" style
			' suffix, and BG picks its ending by ID.
			GlobalData.WHPro.dbApp.ExecuteNonQuery(" " & _
				"ALTER TABLE OperationType NOCHECK CONSTRAINT ALL   " & _
				" SET IDENTITY_INSERT OperationType ON   " & _
				" insert into OperationType ([ID],[BG],[EN],[DE],[RU],[TR],[SQ],[SR],[RO],[GR])   " & _
				" SELECT [ID]+200   " & _
				" ,case    " & _
				" when [ID] = 3 then [BG] + ' - анулиран'   " & _
				" when [ID] = 5 then [BG] + ' - анулирано'   " & _
				" when [ID] = 6 then [BG] + ' - анулирано'   " & _
				" when [ID] = 7 then [BG] + ' - анулиран'   " & _
				" when [ID] = 8 then [BG] + ' - анулиран'   " & _
				" when [ID] = 9 then [BG] + ' - анулиран'   " & _
				" when [ID] = 10 then [BG] + ' - анулиран'   " & _
				" when [ID] = 11 then [BG] + ' - анулирано'   " & _
				" when [ID] = 21 then [BG] + ' - анулиран'   " & _
				" when [ID] = 23 then [BG] + ' - анулиран'   " & _
				"    when [ID] = 24 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 25 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 26 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 27 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 30 then [BG] + ' - анулиран'   " & _
				"    when [ID] = 31 then [BG] + ' - анулиран'   " & _
				"    when [ID] = 32 then [BG] + ' - анулиран'   " & _
				"    when [ID] = 36 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 37 then [BG] + ' - анулирано'   " & _
				"    when [ID] = 38 then [BG] + ' - анулирано'   " & _
				"    else  [BG] + ' - анулиранa' end   " & _
				"    ,[EN] + ' - deleted'   " & _
				"    ,[DE] + ' - anulat'   " & _
				"    ,[RU] + ' - отменен'   " & _
				"    ,[TR] + ' - iptal edildi'   " & _
				"    ,[SQ] + ' - анулирана'   " & _
				"    ,[SR] + ' - otkazan'   " & _
				"    ,[RO] + ' - anulat'   " & _
				"    ,[GR] + ' - ακυρώθηκε'   " & _
				" FROM [OperationType]   " & _
				" SET IDENTITY_INSERT OperationType OFF   " & _
				" ALTER TABLE OperationType CHECK CONSTRAINT ALL   " & _
				"")
		End If

		' The report template goes into the UsersReports folder of whichever install folder
		' exists: the registry's (where WarehousePro.Init reads App.config), then 64-bit Program Files.
		Dim UsersReportsPath As String = ""
		' Registry.GetValue returns the supplied default "" when the key exists but the value is
		' missing.
		Dim WHProPath As String = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Telbebex\Warehouse Pro", "Install Path", ""))
		If File.Exists(WHProPath & "\Telbebex Warehouse.exe") Then
			UsersReportsPath = WHProPath & "\UsersReports\"
		ElseIf File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Telbebex Warehouse.exe") Then
			UsersReportsPath = "C:\Program Files\Telbebex\Warehouse Pro\UsersReports\"
		ElseIf File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Telbebex Warehouse.exe") Then
			UsersReportsPath = "C:\Program files (x86)\Telbebex\Warehouse Pro\UsersReports\"
           ElseIf UsersReportsPath = "" Then
               GoTo MessageTextLabel
		End If

		' The language is chosen from the UI culture parent, as in Initialize. Each branch writes
		' the same file name with the template for its language; File.WriteAllBytes replaces any
		' earlier copy. Under any other culture no template is written and the messages stay as
		' they were.
		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
			MsgString = MsgStringBG
			MsgStringReportLocation = MsgStringReportLocationBG
			Dim bytes As Byte() = My.Resources.template100_DeletedEditedDocumentsBG
			File.WriteAllBytes(UsersReportsPath & "template100_DeletedEditedDocuments.mur", bytes)
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
			MsgString = MsgStringEN
			MsgStringReportLocation = MsgStringReportLocationEN
			Dim bytes As Byte() = My.Resources.template100_DeletedEditedDocumentsEN
			File.WriteAllBytes(UsersReportsPath & "template100_DeletedEditedDocuments.mur", bytes)
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
			MsgString = MsgStringRU
			MsgStringReportLocation = MsgStringReportLocationRU
			Dim bytes As Byte() = My.Resources.template100_DeletedEditedDocumentsRU
			File.WriteAllBytes(UsersReportsPath & "template100_DeletedEditedDocuments.mur", bytes)
           End If

		If Thread.CurrentThread.CurrentUICulture.Parent.ToString= "ro" Then
			MsgString = MsgStringRO
			MsgStringReportLocation = MsgStringReportLocationRO
			Dim bytes As Byte() = My.Resources.template100_DeletedEditedDocumentsRO
			File.WriteAllBytes(UsersReportsPath & "template100_DeletedEditedDocuments.mur", bytes)
           End If

MessageTextLabel:
		' The status combines the success text with where to find the report.
		ServerMessage = MsgString & vbNewLine & MsgStringReportLocation
		ServerActiveState = ServerActiveState.Ready
		' Restarting the timer lets OnStartTime passes repeat and keeps the ByTime and ByDateTime
		' checks running on each tick.
		myTimer.Start()
		GC.Collect()
	End Sub

	''' <summary>
	''' Start working
	''' </summary>
	Public Overrides Sub StartWorking()
		' MyBase.StartWorking runs on every call; the rest runs only while the server is not yet
		' Started.
		MyBase.StartWorking()
		Try
			If Not Started Then
                   GlobalData.WHProInit(True)
                   Started = True
				' OnStartTime ticks every SendDataInterval minutes, so 15 gives 900000 ms. Every
				' other start type ticks every 500 ms, so the time checks in myTimer_Tick can hit
				' the target second.
				myTimer.Interval = If(StartTypeSendData = StartTypes.OnStartTime, SendDataInterval * 60000, 500)
				myTimer.Enabled = True
				myTimer.Start()
				Managers.Logger.RegisterMessage(Me, "Started")
                   ServerActiveState = ServerActiveState.Ready
				Select Case StartTypeSendData
					' OnStart runs a single pass here and then stops the server. UpdateInstall
					' restarts the timer at its end, which is why it is stopped again afterwards,
					' before any second tick can start another pass.
					Case StartTypes.OnStart
						myTimer.Stop()
						UpdateInstall()
						myTimer.Stop()
						StopWorking()
                           ServerActiveState = ServerActiveState.Sleeping
						Return
                   End Select
			End If
		Catch ex As Exception
			' Errors during start are logged and the server is stopped. StopWorking does nothing
			' if Started was never set.
			Managers.Logger.RegisterMessage(Me, ex)
               StopWorking()
           End Try
           GC.Collect()
	End Sub

	''' <summary>
	''' Stop working
	''' </summary>
	Public Overrides Sub StopWorking()
           Try
               If Started Then
                   Started = False
				myTimer.Stop()
				GC.Collect()
                   MyBase.StopWorking()
                   Managers.Logger.RegisterMessage(Me, "Stopped")
                   ServerActiveState = ServerActiveState.Sleeping
               End If
           Catch ex As Exception
               Managers.Logger.RegisterMessage(Me, ex)
           End Try
           GC.Collect()
       End Sub

	Public Overrides Function ToString() As String
		Return SERVER_TYPE_NAME
	End Function
End Class
