' Runs a device server that finds partners whose card numbers start with a fixed prefix in the
' local database, checks them against the club system and sends their sales operations to it.
' StartWorking opens the database link and then either runs one pass at once (manual start) or
' arms a timer whose Elapsed handler decides from the start type whether to run a pass. Each pass
' stops the timer and passes the shared dtPartners table first to SyncPartnersWithClubSystem and
' then to SendPartnersSalesToClubSystem. It reports progress through ServerMessage and restarts
' the timer unless the start type is manual. A failed sync or send, or an exception in the timer
' handler, stops the server through StopWorking.
Imports System.Text
Imports JalreTia

Namespace ImportExportTelbebexClub
    Public Class ImportExportTelbebexClub : Inherits DeviceServer

        Public Const SERVER_TYPE_NAME As String = "Import/Export Telbebex Club"
        Private Shared defString As Encoding
        ''' <summary>
        ''' WithEvents lets myTimer_Tick handle Elapsed. StartWorking sets the interval and starts
        ''' the timer, and ImportExportData stops it while a pass runs.
        ''' </summary>
        Private WithEvents myTimer As New Timers.Timer
        Private Procedure As String
        ''' <summary>
        ''' Refilled from the database on every pass, then replaced by the table that the sync
        ''' object returns.
        ''' </summary>
        Private dtPartners As DataTable
        ''' <summary>
        ''' Message templates start in English and are overwritten by Translate. The plural ones
        ''' take the count through String.Format's {0}.
        ''' </summary>
        Private strFoundPartnersFromTelbebexClub As String = "Found {0} cards from Telbebex Club"
        Private strFoundPartnerFromTelbebexClub As String = "Found {0} card from Telbebex Club"
        Private strNoTelbebexClubCardsFound As String = "No TelbebexClub cards found"
        Private strErrorOccuredWhileSyncPartners As String = "Error occurred while synchronize cards with Telbebex Club. Description of error:"
        Private strErrorOccuredWhileSendOperations As String = "Error occurred while sending operations to Telbebex Club. Description of error:"
        Private strNoNewDataToSendToTelbebexClub As String = "No new data to export to TelbebexClub"
        Private strSentXOperationsToTelbebexClub As String = "Sent {0} operations to TelbebexClub"
        Private strSentXOperationToTelbebexClub As String = "Sent {0} operation to TelbebexClub"
        ''' <summary>
        ''' Sets the base-class flags for this server type. The send-data start type, time and
        ''' interval are switched on, and their get-data counterparts are switched off.
        ''' </summary>
        Public Sub New()
            MyBase.New()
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

            _HTTPAddress = False
            _GoodsGroupList = False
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
            _FileType = False

            _AlternativeUnload = False

            ' WebService is the only interface offered, and XML is the only file type.
            SupportedInterfaces = New List(Of Interfaces) From {Interfaces.WebService}

            SetCulture()
            AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.XML}
        End Sub

        ''' <summary>
        ''' Chooses the language from the parent of the current UI culture, so "ro-RO" gives "ro".
        ''' Any other culture keeps the current text. The singular texts have a literal 1, so their
        ''' format argument has no effect. It runs at the start of every pass, so a culture change
        ''' applies from the next pass on.
        ''' </summary>
        Private Sub Translate()

            Dim strTranslation As String = Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString.ToLower
            If strTranslation = "bg" Then
                strFoundPartnersFromTelbebexClub = "Намерени {0} карти от Telbebex Club"
                strFoundPartnerFromTelbebexClub = "Намерена 1 карта от Telbebex Club"
                strNoTelbebexClubCardsFound = "Няма намерени карти от TelbebexClub"
                strErrorOccuredWhileSyncPartners = "Настъпила  е грешка по време на синхронизацията на партньорите с TelbebexClub. Описание на грешката:"
                strNoNewDataToSendToTelbebexClub = "Няма нови данни за експорт към TelbebexClub"
                strSentXOperationsToTelbebexClub = "Изпратени {0} операции към TelbebexClub"
                strSentXOperationToTelbebexClub = "Изпратена 1 операция към TelbebexClub"
            ElseIf strTranslation = "en" Then
                strFoundPartnersFromTelbebexClub = "Found {0} cards from Telbebex Club"
                strFoundPartnerFromTelbebexClub = "Found 1 card from Telbebex Club"
                strNoTelbebexClubCardsFound = "No TelbebexClub cards found"
                strErrorOccuredWhileSyncPartners = "Error occurred while synchronize cards with Telbebex Club. Description of error:"
                strNoNewDataToSendToTelbebexClub = "No new data to export to TelbebexClub"
                strSentXOperationsToTelbebexClub = "Sent {0} operations to TelbebexClub"
                strSentXOperationToTelbebexClub = "Sent 1 operation to TelbebexClub"
            ElseIf strTranslation = "ru" Then
                strFoundPartnersFromTelbebexClub = "Найдено карт {0} в Telbebex Club"
                strFoundPartnerFromTelbebexClub = "Найдена 1 карта Telbebex Club"
                strNoTelbebexClubCardsFound = "Карт не найдено в Telbebex Club"
                strErrorOccuredWhileSyncPartners = "Ошибка синхронизации партнеров с TelbebexClub. Описание ошибки:"
                strNoNewDataToSendToTelbebexClub = "Нет новых данных для экспорта в TelbebexClub"
                strSentXOperationsToTelbebexClub = "Отправлены {0} операций в TelbebexClub"
                strSentXOperationToTelbebexClub = "Отправлена 1 операция в TelbebexClub"
            ElseIf strTranslation = "ro" Then
                strFoundPartnersFromTelbebexClub = "S-au gasit {0} carduri Telbebex Club"
                strFoundPartnerFromTelbebexClub = "S-a gasit 1 card Telbebex Club"
                strNoTelbebexClubCardsFound = "Nu au fost gasite carduri Telbebex Club"
                strErrorOccuredWhileSyncPartners = "Eroare la sincronizarea cardurilor cu Telbebex Club. Descrierea erorii:"
                strNoNewDataToSendToTelbebexClub = "Nu sunt date noi de exportat in Telbebex Club"
                strSentXOperationsToTelbebexClub = "S-au trimis {0} operatiuni catre Telbebex Club"
                strSentXOperationToTelbebexClub = "S-a trimis 1 operatiune catre Telbebex Club"
            End If
        End Sub

        ''' <summary>
        ''' Runs on each Elapsed event. Any exception from a pass is logged, shown and stops the
        ''' server.
        ''' </summary>
        Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
            Try
                ' Manual and interval modes run a pass on every tick. The timed modes compare
                ' formatted strings down to the second, and the 500 ms interval makes sure each
                ' wall-clock second gets at least one tick. With TimeToSendData at 14:30:00,
                ' SendDataAtTime runs on any day at that second, while SendDataAtDateTime also
                ' needs the date to match.
                Select Case StartTypeSendData
                    Case StartTypes.OnlyManually
                        ImportExportData()
                    Case StartTypes.SendDataEvery
                        ImportExportData()
                    Case StartTypes.SendDataAtTime
                        If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                            ImportExportData()
                        End If
                    Case StartTypes.SendDataAtDateTime
                        If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                            ImportExportData()
                        End If
                End Select
            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
                ServerMessage = strErrorOccuredWhileSendOperations & vbNewLine & ex.Message
                StopWorking()
            End Try
        End Sub

        Private Sub ImportExportData()
            Translate()
            ' Stopping the timer first means no further Elapsed events are raised while the
            ' database and club calls run.
            myTimer.Stop()
            ServerActiveState = ServerActiveState.SendDataInit
            ' Aliases the columns to the names that the sync and send classes receive in the
            ' table.
            dtPartners = GlobalData.WHPro.dbApp.ExecuteDataset("Select ID,Company2 as NameFamily,email,cardNumber,city,address2 as address from Partners where cardnumber like '968001%'").Tables(0)
            If dtPartners.Rows.Count > 0 Then
                ' The Boolean column is added before the table is handed to the sync object, so
                ' every existing row starts out False.
                Dim dcFoundInSystem As New DataColumn
                dcFoundInSystem.DataType = GetType(Boolean)
                dcFoundInSystem.ColumnName = "FoundInSystem"
                dcFoundInSystem.DefaultValue = False
                dtPartners.Columns.Add(dcFoundInSystem)

                Dim syncPartnersWithClubSystem As New SyncPartnersWithClubSystem(dtPartners)
                ' If the sync fails, the pass ends after stopping the server, and Exit Sub also
                ' skips the timer restart further down.
                If syncPartnersWithClubSystem.CheckPartnersForAvailibilityInSystem = True Then
                    dtPartners = syncPartnersWithClubSystem.GetdtPartners
                Else
                    ServerMessage = strErrorOccuredWhileSyncPartners & vbNewLine & syncPartnersWithClubSystem.StrErrorMessage
                    StopWorking()
                    Exit Sub
                End If

                ' Sales are sent only when the sync counted at least one partner. With 3 partners
                ' the plural text reads "Found 3 cards", and with 1 the singular text is used.
                If syncPartnersWithClubSystem.CountPartnersInSystem > 0 Then
                    If syncPartnersWithClubSystem.CountPartnersInSystem > 1 Then
                        ServerMessage = String.Format(strFoundPartnersFromTelbebexClub, CStr(syncPartnersWithClubSystem.CountPartnersInSystem))
                    Else
                        ServerMessage = String.Format(strFoundPartnerFromTelbebexClub, CStr(syncPartnersWithClubSystem.CountPartnersInSystem))
                    End If

                    Dim sendPartnersSalesToClubSystem As New SendPartnersSalesToClubSystem(dtPartners)
                    ' When InitTable fails, the error is shown but the server is not stopped, and
                    ' the pass falls through to restarting the timer.
                    If sendPartnersSalesToClubSystem.InitTable = True Then
                        If sendPartnersSalesToClubSystem.SendPartnerSalesToClub = True Then
                            ' Exactly one operation uses the singular text. Zero falls to the
                            ' plural template, for example "Sent 0 operations".
                            If sendPartnersSalesToClubSystem.OperationsSentToTelbebexClub = 1 Then
                                ServerMessage = String.Format(strSentXOperationToTelbebexClub, CStr(sendPartnersSalesToClubSystem.OperationsSentToTelbebexClub))
                            Else
                                ServerMessage = String.Format(strSentXOperationsToTelbebexClub, CStr(sendPartnersSalesToClubSystem.OperationsSentToTelbebexClub))
                            End If

                        Else
                            ServerMessage = strErrorOccuredWhileSendOperations & vbNewLine & sendPartnersSalesToClubSystem.strErrorMessage
                            StopWorking()
                            Exit Sub
                        End If
                    Else
                        ServerMessage = strErrorOccuredWhileSendOperations & vbNewLine & sendPartnersSalesToClubSystem.strErrorMessage
                    End If
                End If
            Else
                ServerMessage = strNoTelbebexClubCardsFound
            End If

            ' In manual mode the pass returns without restarting the timer, and StartWorking then
            ' stops the server.
            Dim blnExit As Boolean = False
            If StartTypeSendData = StartTypes.OnlyManually Then blnExit = True
            If blnExit = True Then Exit Sub
            ServerActiveState = ServerActiveState.Listen
            myTimer.Start()
            GC.Collect()
        End Sub

        ''' <summary>
        ''' Resolves the output encoding through GlobalData.EncodingDictionary before the guarded
        ''' start.
        ''' </summary>
        Public Overrides Sub StartWorking()
            MyBase.StartWorking()
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
            Try
                ' The Started flag makes repeated calls do nothing while the server is running.
                If Started = False Then
                    GlobalData.WHProInit(True)
                    Started = True

                    ' A manual start runs one pass synchronously, stops the server and marks it
                    ' discontinued instead of arming the timer.
                    If StartTypeSendData = StartTypes.OnlyManually Then
                        myTimer.Stop()
                        ImportExportData()
                        StopWorking()
                        ServerActiveState = ServerActiveState.ServerIsDescontinued
                        Exit Sub
                    End If

                    ' In interval mode SendDataInterval is in minutes, so 5 gives 300000 ms. All
                    ' other start types poll every 500 ms.
                    myTimer.Interval = If(StartTypeSendData = StartTypes.SendDataEvery, SendDataInterval * 60000, 500)
                    myTimer.Enabled = True
                    myTimer.Start()

                    Managers.Logger.RegisterMessage(Me, "Started")
                    ServerActiveState = ServerActiveState.Listen
                End If
            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
                StopWorking()
            End Try
            GC.Collect()
        End Sub

        ''' <summary>
        ''' Clearing Started first makes later calls do nothing until StartWorking runs again.
        ''' Exceptions are only logged and are not rethrown.
        ''' </summary>
        Public Overrides Sub StopWorking()
            Try
                If Started = True Then
                    Started = False
                    myTimer.Stop()
                    GC.Collect()
                    MyBase.StopWorking()

                    Managers.Logger.RegisterMessage(Me, "Stopped")
                End If
            Catch ex As Exception
                Managers.Logger.RegisterMessage(Me, ex)
            End Try
            GC.Collect()
        End Sub

        ''' <summary>
        ''' Returns the fixed display name of this server type.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return SERVER_TYPE_NAME
        End Function

    End Class
End Namespace
