' Runs as a timer-driven server that edits the note of each operation with opertype 2 or 16 dated
' from StartDate to EndDate. It either removes a chosen keyword from notes that contain it or,
' when AlternativeUnload is set, adds the keyword to notes that lack it. Initialize builds a table
' of titles and keywords and publishes a checkbox ListView of the titles, so the OptionList title
' can be mapped back to its keyword. StartWorking picks the schedule from StartTypeSendData.
' DeletedPeriod stops the timer while it counts and updates rows, and restarts it only when it
' succeeds.
Imports System.Reflection
Imports System.Timers
Imports System.Windows.Forms
Imports System.Text
Imports System.Data.OleDb
Imports JalreTia
Imports JalreTia.Managers
Imports System.Threading


Public Class WarehouseProDeleteExportedPeriod2
	Inherits DeviceServer
	''' <summary>
	''' ToString returns this name, and the constructor keys GlobalTranslateManager with
	''' Me.ToString, so the labels it registers are filed under this name.
	''' </summary>
	Public Const SERVER_TYPE_NAME As String = "WarehousePro Delete Exported Period"
	''' <summary>
	''' Shared by every instance and reassigned by each StartWorking from EncodingDictionary, keyed
	''' by ServerEncoding.
	''' </summary>
	Private Shared defString As Encoding
	Private OrderNumString As String = ""
	Private FromString As String = ""
	Private WithEvents myTimer As New System.Timers.Timer()
	''' <summary>
	''' Holds the previous tick time for the once-per-day and once-per-period checks. StartWorking
	''' resets it just before the timer starts.
	''' </summary>
	Private LastTickTime As Date = Date.Now
	''' <summary>
	''' These texts stay empty unless the UI culture's parent is bg, en, ru or ro.
	''' </summary>
	Private Culture As String = ""
	Private NoSupportServerMsg As String = ""
	Private Errormsg As String = ""
	Private NotCheckedCom As String = ""
	Private DeletedStr As String = ""
	Private TitleStr As String = ""
	''' <summary>
	''' Rows of dt and items of lw are added in the same order, so an item's Index is also the index
	''' of its dt row. DeletedPeriod relies on this to find the keyword.
	''' </summary>
	Private lw As New ListView()
	Private dt As New DataTable()
	Public Sub New()
		Me._FileType = False
		Me._AutoStart = True
		Me._BaudRate = False
		Me._Clients = True
		Me._DataBits = False
		Me._Enabled = True
		Me._Interface = False
		Me._Parity = False
		Me._Permission = True
		Me._PortNumber = False
		Me._RequestInterval = False
		Me._ServerId = True
		Me._ServerName = True
		Me._ServerType = True
		Me._Started = True
		Me._StopBit = False
		Me._SupportedInterfaces = False
		Me._ECRSerialNumber = False
		Me._Liter = True
		Me._Partner = True
		Me._Object = True
		Me._RecordId = False
		Me._DecimalPlaces = False
		Me._ServerEncoding = False
		Me._ServerObject = False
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
		Me._GlobalExchangeFolder = False
		Me._StringOption0 = False
		Me._SendDataInterval = True
		Me._GetDataInterval = False
		Me._StartTypeSendData = True
		Me._AlternativeUnload = True
		Me._StartTime = True
		Me._TimeToGetData = True
		Me._TimeToSendData = True
		Me._OnlyTimeToGetData = True
		Me._OnlyTimeToSendData = True
		Me._OptionList = True
		' Each key is removed before it is added, so Add sets this server's label even when an
		' earlier instance already registered the key.
		GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Communication")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Обмен")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Комуникация")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Comunicare")

		GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("AlternativeUnload")
		GlobalData.GlobalTranslateManager(Me.ToString).en.Add("AlternativeUnload", "Selecting a period")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("AlternativeUnload")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("AlternativeUnload", "Выбор периода")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("AlternativeUnload")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("AlternativeUnload", "Маркиране на период")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("AlternativeUnload")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("AlternativeUnload", "Selectarea unei perioade")

		GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StartTypeSendData")
		GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StartTypeSendData", "Deleting Data")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StartTypeSendData")
		GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StartTypeSendData", "Удаление данных")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StartTypeSendData")
		GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StartTypeSendData", "Изтриване на данни")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StartTypeSendData")
		GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StartTypeSendData", "Ștergerea datelor")

		' The parent of a specific culture such as bg-BG is bg. A UI culture that is already
		' neutral has the invariant culture as its parent and matches none of these checks.
		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
			Me.NotCheckedCom = "Не е избрана комуникация! Максимален брой символи в забележка: "
			Me.Culture = "BG"
			Me.Errormsg = "Възникнала е грешка, описание на грешката:"
			Me.TitleStr = "Внимание!"
			Me.DeletedStr = " ред(а)"
		End If
		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
			Me.NotCheckedCom = "Not selected communication! Max symbols in note: "
			Me.Culture = "EN"
			Me.Errormsg = "An error has occurred, a description of the error:"
			Me.TitleStr = "Attention!"
			Me.DeletedStr = " row(s)"
		End If
		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
			Me.NotCheckedCom = "Не выбран вид обмена! Mакс символы в записке: "
			Me.Culture = "RU"
			Me.Errormsg = "Произошла ошибка, описание ошибки:"
			Me.TitleStr = "Внимание!"
			Me.DeletedStr = " строк(а)"
		End If
		If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
			Me.NotCheckedCom = "Nu selectate de comunicare! Simboluri max în nota: "
			Me.Culture = "RO"
			Me.Errormsg = "A apărut o eroare, descriere eroare:"
			Me.TitleStr = "Atenție!"
			Me.DeletedStr = " rând(uri)"
		End If
		Me.DocumentTypes = New List(Of MIOperation)() From
		{
			MIOperation.Delivery,
			MIOperation.PriceList
		}
		' OLEDB is the only interface offered.
		Me.SupportedInterfaces = New List(Of Interfaces)() From {Interfaces.OLEDB}
		MyBase.SetCulture()

		GlobalData.WHProInit(True)
		Me.AssemblyVersion = Assembly.GetExecutingAssembly.GetName.ToString

		Me.FileTypes = New List(Of FileTypes) From
		{
			JalreTia.FileTypes.DBF
		}
	End Sub

	''' <summary>
	''' Rebuilds the keyword table on every call. The row order defines the index mapping used by
	''' DeletedPeriod.
	''' </summary>
	Public Overrides Sub Initialize()
		Me.dt = New DataTable
		Me.dt.Clear()
		Me.dt.Columns.Add("Title", GetType(System.String))
		Me.dt.Columns.Add("Keyword", GetType(System.String))
		' The keyword column is used verbatim as search text, including any trailing ';' or space.
		Me.dt.Rows.Add(New Object() {"Bella", "ProcessedBella ;"})
		Me.dt.Rows.Add(New Object() {"Carlsberg", "ProcessedCBG;"})
		Me.dt.Rows.Add(New Object() {"Coca-Cola", "ProcessedHellenic"})
		Me.dt.Rows.Add(New Object() {"Derby", "Invoiced "})
		Me.dt.Rows.Add(New Object() {"Devin", "ProcessedNAV"})
		Me.dt.Rows.Add(New Object() {"Getti", "ProcessedGetti;"})
		Me.dt.Rows.Add(New Object() {"Kamenitza", "ProcessedHermes"})
		Me.dt.Rows.Add(New Object() {"Nestle", "ProcessedDMS"})
		Me.dt.Rows.Add(New Object() {"Nielsen", "ProcessedNLS;"})
		Me.dt.Rows.Add(New Object() {"Zagorka", "ProcessedDisco;"})
		' Clearing the items first keeps a repeated Initialize from duplicating the titles.
		Me.lw.Items.Clear()
		Dim i As Int16
		For i = 0 To Me.dt.Rows.Count - 1
			Me.lw.Items.Add(Me.dt.Rows(i)(0))
		Next
		Me.lw.CheckBoxes = True
		Me.lw.MultiSelect = False
		Me.lw.Scrollable = True
		Me.lw.Height = 200
		Me.lw.View = View.List

		' Exposes the checkbox list through GlobalData. The selection made there is expected to
		' come back as OptionList.
		GlobalData.ListViewOption = Me.lw
	End Sub

	''' <summary>
	''' Elapsed of System.Timers.Timer is raised on a thread-pool thread. Any exception stops the
	''' timer and the server and sets the Error state.
	''' </summary>
	Private Sub myTimer_Tick(sender As Object, e As EventArgs) Handles myTimer.Elapsed
		Try
			Select Case Me.StartTypeSendData

				Case StartTypes.VariablePeriod ' Variable period
					Me.DeletedPeriod()
				Case StartTypes.OncePerDay
					' Every whole second since the previous tick is checked, so a tick that
					' arrives late does not skip the scheduled second.
					Dim cTime As Date = Date.Now
					Dim lastTime As Date = Me.LastTickTime
					Me.LastTickTime = cTime
					' Both the previous tick's date and the current date are combined with the
					' time of day, so a gap across midnight still counts. For a target of
					' 00:00:00, a previous tick at 23:59:59 and a current tick at 00:00:01, the
					' target lies on the current date.
					If SecondPassed(lastTime.Date.Add(Me.TimeToSendData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(Me.TimeToSendData.TimeOfDay), lastTime, cTime) Then

						Me.DeletedPeriod()
					End If
				Case StartTypes.OncePerPeriod
					Dim cTime As Date = Date.Now
					Dim lastTime As Date = Me.LastTickTime
					Me.LastTickTime = cTime
					' Here the whole TimeToSendData value, date included, is passed, so only the
					' one moment it names can match.
					If SecondPassed(Me.TimeToSendData, lastTime, cTime) Then
						Me.DeletedPeriod()
					End If

			End Select
			System.GC.Collect()
		Catch e1 As Exception
			Logger.RegisterMessage(Me, e1.Message)
			Me.ServerMessage = Errormsg + vbNewLine + e1.Message
			Me.myTimer.Stop()
			MyBase.StopWorking()
			Me.ServerActiveState = ServerActiveState.Error
		End Try
		System.GC.Collect()
	End Sub
	''' <summary>
	''' The timer is stopped first so that ticks cannot start a second run while the queries
	''' execute.
	''' </summary>
	Private Sub DeletedPeriod()
		Try
			Me.myTimer.Stop()
			Me.ServerActiveState = ServerActiveState.Send
			' The database type decides which UPDATE syntax is sent below.
			Dim result As Integer = GlobalData.WHPro.dbApp.DatabaseType
			Dim counter As Integer = 0
			Dim k As Integer = 0
			Dim dsData As New DataSet()
			Dim dsCount As New DataSet()
			Dim orderCount As String = ""

			Try
				' An empty OptionList means no keyword was chosen, and the else branch only
				' reports.
				If Not Me.OptionList = "" Then

					' Trimming turns "Title;" into "Title" so it can match an item's text. If no
					' item matches, the trimmed OptionList text itself is used as the keyword.
					Dim JobString As String = Me.OptionList.Trim(";"c)

					For Each item As ListViewItem In lw.Items
						If item.Text = JobString Then
							JobString = CStr(dt.Rows(item.Index)(1))
						End If
					Next
					' Doubling single quotes keeps the keyword inside the SQL string literals
					' built below.
					JobString = JobString.Replace("'", "''")
					' False removes the keyword from matching notes. True adds it to notes that do
					' not contain it.
					If Not CBool(Me.AlternativeUnload.ToString) Then
						' Dates are sent as yyyy-MM-dd text, and both ends of the range are
						' inclusive.
						dsCount = GlobalData.WHPro.dbApp.ExecuteDataset("select count(id) from operations where [note] like '%" + JobString.ToString + "%' and [date]>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and [date]<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
						' The count query yields a single row, so counter ends as that count. It
						' stays 0 when no row matches, and then no update is run.
						For Each dr As DataRow In dsCount.Tables(0).Rows()
							counter = CInt(dr(0))
						Next
						If counter > 0 Then

							' The reported number is the count taken before the update, not the
							' rows the update affected.
							Me.ServerMessage = counter.ToString + Me.DeletedStr
							Logger.RegisterMessage(Me, counter.ToString + " document(s)")
							If result.ToString = 0 Then
								' Cuts out the first occurrence only. Note "AB KEY CD" (length 9)
								' with keyword "KEY": instr gives 4, left(note,3) is "AB " and
								' right(note, 9-4-3+1=3) is " CD", giving "AB  CD".
								GlobalData.WHPro.dbApp.ExecuteNonQuery("update operations set [operations].[note] = left([operations].[note], instr([operations].[note],'" + JobString.ToString + "')-1) &  right([operations].[note],len([operations].[note]) - instr([operations].[note],'" + JobString.ToString + "') - len('" + JobString.ToString + "')+1 ) where [note] like '%" + JobString.ToString + "%' and date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
							Else
								' replace removes every occurrence of the keyword, not only the
								' first.
								GlobalData.WHPro.dbApp.ExecuteNonQuery("update operations set note= replace(note, '" + JobString.ToString + "','') where [note] like '%" + JobString.ToString + "%' and date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
							End If
						End If
					Else
						dsCount = GlobalData.WHPro.dbApp.ExecuteDataset("select count(id) from operations where [operations].[note] not like '%" + JobString.ToString + "%' and [date]>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and [date]<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
						For Each dr As DataRow In dsCount.Tables(0).Rows()
							counter = CInt(dr(0))
						Next
						If counter > 0 Then

							Me.ServerMessage = counter.ToString + Me.DeletedStr
							Logger.RegisterMessage(Me, counter.ToString + " document(s)")
							If result.ToString = 2 Then
								' Appends a space and the keyword, so note "X" becomes "X KEY".
								' The other branch prefixes it, giving "KEY X".
								GlobalData.WHPro.dbApp.ExecuteNonQuery("update operations set note= concat(note,' " + JobString.ToString + "') where [operations].[note] not like '%" + JobString.ToString + "%' and date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
							Else
								GlobalData.WHPro.dbApp.ExecuteNonQuery("update operations set [operations].[note]= '" + JobString.ToString + " '+ [operations].[note] where [operations].[note] not like '%" + JobString.ToString + "%' and date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
							End If
						End If
					End If
				Else

					' Without a selection, only the longest note length in the range is read and
					' shown alongside NotCheckedCom. No rows are changed, and the timer is still
					' restarted.
					dsData = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT max(len(note)) from operations where date>='" + Me.StartDate.ToString("yyyy-MM-dd") + "' and date<='" + Me.EndDate.ToString("yyyy-MM-dd") + "' and opertype in (2,16)")
					For Each dr As DataRow In dsData.Tables(0).Rows()
						orderCount = dr(0).ToString()

					Next

					MessageBox.Show(NotCheckedCom + orderCount, TitleStr, MessageBoxButtons.OK)
				End If
				Me.myTimer.Start()
				System.GC.Collect()
			Catch ex As Exception
				Logger.RegisterMessage(Me, ex)
				Me.ServerMessage = Errormsg + vbNewLine + ex.Message
				MyBase.StopWorking()
				StopWorking()
				Me.myTimer.Stop()
				System.GC.Collect()
				Return
			End Try
			' The state returns to None only after a run finished without an exception.
			Me.ServerActiveState = ServerActiveState.None
			System.GC.Collect()
		Catch ex As Exception
			Logger.RegisterMessage(Me, ex)
		End Try
	End Sub


	Public Overrides Sub StartWorking()
		Try
			' The base start runs first. The encoding is then read from EncodingDictionary using
			' ServerEncoding.
			MyBase.StartWorking()
			defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

			Try
				' The Started guard makes a second StartWorking call do nothing while the server
				' is already running.
				If Not Me.Started Then
					Me.Started = True
					GlobalData.WHProInit(True)
					Try

						Select Case Me.StartTypeSendData

							' Runs the work once at start, then stops the timer and the server.
							' Return skips the "Started" log entry and the reset to None.
							Case StartTypes.EventExport
								Me.DeletedPeriod()


								Me.myTimer.Stop()
								MyBase.StopWorking()
								StopWorking()
								Me.ServerActiveState = ServerActiveState.Error
								Return

							Case StartTypes.VariablePeriod ' Variable period

								' The interval is in milliseconds. When StartTypeSendData is
								' VariablePeriod, SendDataInterval is in minutes, so 5 gives
								' 300000. Otherwise it runs every 60000 ms.
								Me.myTimer.Interval = CInt(If(Me.StartTypeSendData = StartTypes.VariablePeriod, Me.SendDataInterval * 60000, 60000))
								Me.myTimer.Enabled = True
								Me.myTimer.Start()

							Case StartTypes.OncePerDay ' Every day

								' Polls every second. LastTickTime is reset here so the first tick
								' looks back only one second, not to the moment of construction.
								Me.myTimer.Interval = 1000
								Me.LastTickTime = Date.Now
								Me.myTimer.Enabled = True
								Me.myTimer.Start()

							Case StartTypes.OncePerPeriod ' Once per period

								Me.myTimer.Interval = 1000
								Me.LastTickTime = Date.Now
								Me.myTimer.Enabled = True
								Me.myTimer.Start()

						End Select
						Logger.RegisterMessage(Me, "Started")
						System.GC.Collect()

					Catch ex As Exception
						' Started is reset so that a later StartWorking can try again.
						Logger.RegisterMessage(Me, ex)
						Me.ServerMessage = "Error:" + vbNewLine + ex.Message
						Me.myTimer.Stop()
						MyBase.StopWorking()
						Me.ServerActiveState = ServerActiveState.Error
						Me.Started = False
						Return
					End Try
					Me.ServerActiveState = ServerActiveState.None
				End If

			Catch ex As Exception
				Logger.RegisterMessage(Me, ex)
				Me.ServerActiveState = ServerActiveState.Error
				StopWorking()
				Me.Started = False
			End Try

		Catch ex As Exception
			Logger.RegisterMessage(Me, ex)

		End Try
	End Sub


	''' <summary>
	''' The Started guard makes repeated calls harmless, as when DeletedPeriod's error path calls
	''' both the base and this override.
	''' </summary>
	Public Overrides Sub StopWorking()
		Try
			If Me.Started Then
				Me.Started = False
				Me.myTimer.Stop()
				System.GC.Collect()
				MyBase.StopWorking()
				Logger.RegisterMessage(Me, "Stopped")
				' The state is set to Error even on a normal stop.
				Me.ServerActiveState = ServerActiveState.Error
			End If

		Catch ex As Exception
			Logger.RegisterMessage(Me, ex)
		End Try
		System.GC.Collect()
	End Sub
	''' <summary>
	''' Returns the constant that the constructor uses as the key for translated labels.
	''' </summary>
	Public Overrides Function ToString() As String

		Return SERVER_TYPE_NAME
	End Function
End Class
