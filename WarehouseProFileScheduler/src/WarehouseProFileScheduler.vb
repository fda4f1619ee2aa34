' Runs a scheduled file exchange. On a timer, or once for a manual start, it takes the files in
' the exchange folder that match the configured mask, optionally zips them, and either sends them
' by mail, FTP upload or WebDAV PUT, or downloads files from an FTP server. StartWorking sets the
' timer interval from the start type, myTimer_Tick decides whether a pass is due, and
' WorkWithFiles performs the pass, stopping the timer and restarting it around the work. Files
' that have been sent are moved into an ARCHIVE subfolder by BackupFile. WorkWithFiles,
' MakeArchive and the zip progress handler share filesList, ZipFile and zipIsWorking.
Option Strict Off
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Mail
Imports System.Windows.Forms
Imports JalreTia
Imports JalreTia.GlobalData
Imports JalreTia.Managers
Imports System.Timers
Imports Zip

''' <summary>
''' Relies on the device-server base for the Started flag, ServerActiveState, ServerMessage and
''' every settings property read here (exchange folder, credentials, addresses, start type and the
''' option fields).
''' </summary>
Public Class WarehouseProFileScheduler
    Inherits DeviceServer

    ''' <summary>
    ''' ToString returns this value, and the constructor uses it as the key into the translation
    ''' manager, so changing it moves the labels to another key.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro File Scheduler"
    ''' <summary>
    ''' Filled in StartWorking by looking up the ServerEncoding setting in the global encoding
    ''' dictionary and passing the result to Encoding.GetEncoding.
    ''' </summary>
    Private Shared defString As Encoding
    ''' <summary>
    ''' Declared WithEvents so that myTimer_Tick can attach to Elapsed through Handles. StartWorking
    ''' sets its interval and starts it, WorkWithFiles stops and restarts it around a pass, and
    ''' StopWorking stops it.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer()
    ''' <summary>
    ''' Holds the moment of the previous tick for the two exact-time modes. StartWorking resets it
    ''' so that the first comparison window opens at start rather than at construction.
    ''' </summary>
    Private LastTickTime As Date = Date.Now
    ''' <summary>
    ''' Set only when the UI culture's parent is bg, en, ru or ro. For any other culture this field,
    ''' Errormsg and StrNoPathToFileSystem stay empty strings.
    ''' </summary>
    Dim Culture As String = ""
    Dim Errormsg As String = ""
    Dim StrNoPathToFileSystem As String = ""
    ''' <summary>
    ''' Is True from the first save-progress event of a zip until its Saving_Completed event.
    ''' WaitForZip polls it.
    ''' </summary>
    Dim zipIsWorking As Boolean = False
    ''' <summary>
    ''' Holds the full paths of matching files collected at the start of each pass. zip_SaveProgress
    ''' and the archive branch of WorkWithFiles delete these files. Entries are only appended in
    ''' this class, so paths from earlier passes stay in the list.
    ''' </summary>
    Dim filesList As New List(Of String)

    ''' <summary>
    ''' Path of the zip that MakeArchive saved last. WorkWithFiles reads it to build the mask for
    ''' the send step. A call that finds nothing to zip leaves the previous value in place.
    ''' </summary>
    Dim ZipFile As String

    ''' <summary>
    ''' Sets which base settings apply to this server type, registers its option labels in four
    ''' languages, picks the status texts for the UI language and lists the transports it supports.
    ''' </summary>
    Sub New()
        MyBase.new()
        Dim lst As List(Of Interfaces)

        'enabled properties 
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
        _Liter = False
        _Partner = False
        _Object = False
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject1 = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = True
        _IPPort = True
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = True
        _SendDataInterval = False
        _GetDataInterval = True
        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False
        _HTTPAddress = True
        _HTTPPort = True
        _FTPServerAddress = True
        _FTPServerPort = True
        _UserLogin = True
        _UserPassword = True
        ' _FileType is assigned a second time here, so its final value is False and the True set
        ' above has no effect.
        _FileType = False
        _MailFrom = True
        _MailTo = True
        _StringOption0 = True
        _BoolOption0 = True
        _BoolOption1 = True
        _OptionList = True
        LicenseRequired = False
        WarehouseRequired = False

        ' ToString resolves to the override at the end of the class, so the labels are stored
        ' under the server type name. Each key is removed before it is added so that the new text
        ' replaces any entry already held for that key.
        GlobalTranslateManager(ToString).en.Remove("StringOption0")
        GlobalTranslateManager(ToString).en.Add("StringOption0", "File extensions")
        GlobalTranslateManager(ToString).ru.Remove("StringOption0")
        GlobalTranslateManager(ToString).ru.Add("StringOption0", "Расширениe файлов")
        GlobalTranslateManager(ToString).bg.Remove("StringOption0")
        GlobalTranslateManager(ToString).bg.Add("StringOption0", "Файлови разширения")
        GlobalTranslateManager(ToString).ro.Remove("StringOption0")
        GlobalTranslateManager(ToString).ro.Add("StringOption0", "Extensiile de fișiere")
        '----------------------------------------------------------------------------------
        GlobalTranslateManager(ToString).en.Remove("BoolOption0")
        GlobalTranslateManager(ToString).en.Add("BoolOption0", "Create аrchive")
        GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
        GlobalTranslateManager(ToString).ru.Add("BoolOption0", "Архивирование файлов")
        GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
        GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Архивиране на файловете")
        GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
        GlobalTranslateManager(ToString).ro.Add("BoolOption0", "Arhivarea fișierilor")
        '-----------------------------------------------------------------
        GlobalTranslateManager(ToString).bg.Remove("BoolOption1")
        GlobalTranslateManager(ToString).bg.Add("BoolOption1", "FTP сървър активен режим")
        GlobalTranslateManager(ToString).en.Remove("BoolOption1")
        GlobalTranslateManager(ToString).en.Add("BoolOption1", "FTP server active mode")
        GlobalTranslateManager(ToString).ru.Remove("BoolOption1")
        GlobalTranslateManager(ToString).ru.Add("BoolOption1", "FTP сервер активный режим")
        GlobalTranslateManager(ToString).ro.Remove("BoolOption1")
        GlobalTranslateManager(ToString).ro.Add("BoolOption1", "FTP server active mode")

        GlobalTranslateManager(ToString).en.Remove("OptionList")
        GlobalTranslateManager(ToString).en.Add("OptionList", "Action")
        GlobalTranslateManager(ToString).ru.Remove("OptionList")
        GlobalTranslateManager(ToString).ru.Add("OptionList", "Действие")
        GlobalTranslateManager(ToString).bg.Remove("OptionList")
        GlobalTranslateManager(ToString).bg.Add("OptionList", "Действие")
        GlobalTranslateManager(ToString).ro.Remove("OptionList")
        GlobalTranslateManager(ToString).ro.Add("OptionList", "Acțiune")

        ' Parent turns a specific culture such as bg-BG into bg. A neutral UI culture has the
        ' invariant culture as its parent, whose name is empty, so it matches none of these
        ' checks.
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            StrNoPathToFileSystem = "Няма достъп до файловата система"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"
            Errormsg = "An error has occurred, a description of the error:"
            StrNoPathToFileSystem = "No access to file system"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Culture = "RU"
            Errormsg = "Произошла ошибка, описание ошибки:"
            StrNoPathToFileSystem = "Нет доступа к файловой системе"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            StrNoPathToFileSystem = "Nu au acces la sistemul de fișiere"
        End If

        ' These four transports are the ones offered for this server type. WorkWithFiles branches
        ' on the selected [Interface] value.
        lst = New List(Of Interfaces)
        lst.Add(Interfaces.FTP)
        lst.Add(Interfaces.SMTP)
        lst.Add(Interfaces.NextCloud)
        lst.Add(Interfaces.DRDAV)
        SupportedInterfaces = lst
        ' Runs after SupportedInterfaces is set, and the assembly name string, version included,
        ' is recorded for the base class.
        MyBase.SetCulture()
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
    End Sub

    ''' <summary>
    ''' Builds the action picker shown in the settings UI. FTP offers Upload and Download, and every
    ''' other transport offers only Upload. It also gives OptionList a default when the setting is
    ''' empty.
    ''' </summary>
    Public Overrides Sub Initialize()
        Dim lvTmp As ListView
        lvTmp = New ListView
        If [Interface] = Interfaces.FTP Then
            lvTmp.Items.Add("Upload")
            lvTmp.Items.Add("Download")
        Else
            lvTmp.Items.Add("Upload")
        End If
        lvTmp.CheckBoxes = True
        lvTmp.MultiSelect = False
        lvTmp.Scrollable = True
        lvTmp.Height = 200
        lvTmp.View = View.List
        ' Item 0 is always present, because both branches add Upload first.
        lvTmp.Items(0).Selected = True
        GlobalData.ListViewOption = lvTmp
        ' The trailing semicolon matters, because WorkWithFiles compares OptionList with exactly
        ' "Upload;" or "Download;".
        If OptionList = "" Then
            OptionList = "Upload" + ";"
        End If
    End Sub

    ''' <summary>
    ''' For EVERYTIME the current time is compared with TimeToGetData to the second, every day. For
    ''' ONCE_A_DAY the date is compared as well, so the run happens only once. Both modes check
    ''' every whole second since the previous tick, so a tick that arrives late does not skip the
    ''' target second.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
        ' Any exception raised by a pass or by the time checks is logged and disables the server.
        ' This handler does not restart the timer itself; WorkWithFiles's Finally does that while
        ' Started is True.
        Try
            Select Case StartTypeGetData
                ' Every elapse runs a pass, so the gap between passes is the interval StartWorking
                ' set from GetDataInterval, plus the time the timer is stopped during the pass.
                Case StartTypes.CONTINUALY
                    WorkWithFiles()
                Case StartTypes.EveryDayAtExactTime
                    ' The current tick time is stored before the check, so the next tick's window
                    ' begins exactly where this one ends and no second is checked twice.
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' The target is built on both the previous tick's date and the current tick's
                    ' date, so a window that crosses midnight is still covered. For a target of
                    ' 00:00:00, a previous tick at 23:59:59.6 and a current tick at 00:00:00.4,
                    ' the first candidate falls on the earlier day, before the window, and the
                    ' second falls on the new day, inside it.
                    If SecondPassed(lastTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) OrElse SecondPassed(cTime.Date.Add(TimeToGetData.TimeOfDay), lastTime, cTime) Then
                        WorkWithFiles()
                    End If
                Case StartTypes.ONCE_A_DAY
                    Dim cTime As Date = Date.Now
                    Dim lastTime As Date = LastTickTime
                    LastTickTime = cTime
                    ' TimeToGetData is passed with its own date part, unlike the branch above,
                    ' which uses only its time of day.
                    If SecondPassed(TimeToGetData, lastTime, cTime) Then
                        WorkWithFiles()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = Errormsg + vbNewLine + ex.Message
            ServerActiveState = JalreTia.ServerActiveState.Disabled
        End Try
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Makes sure the ARCHIVE subfolder that BackupFile copies into exists. On failure it only sets
    ''' a status message, and the pass carries on.
    ''' </summary>
    Private Sub CheckFolders()
        Try
            If (Not System.IO.Directory.Exists(GlobalExchangeFolder + "\ARCHIVE")) Then
                System.IO.Directory.CreateDirectory(GlobalExchangeFolder + "\ARCHIVE")
            End If
        Catch ex As Exception
            ServerMessage = StrNoPathToFileSystem
        End Try
    End Sub

    ''' <summary>
    ''' Zips every file in the exchange folder that matches StringOption0, falling back to *.* as
    ''' WorkWithFiles does. Only the top level is searched, so ARCHIVE contents are not included.
    ''' The archive is written into the exchange folder itself.
    ''' </summary>
    Private Sub MakeArchive(ByVal folderToArchive As String, Optional ByVal Download As String = "")
        Dim fn As String = ""
        ' The Using block disposes the zip object before WaitForZip and the deletes below run. The
        ' progress handler added here sets zipIsWorking and deletes the files in filesList once
        ' saving completes.
        Using zip1 As ZipFile = New ZipFile()
            AddHandler zip1.SaveProgress, AddressOf zip_SaveProgress
            ' A mask of zero or one character, an empty setting included, falls back to *.*, so a
            ' single "*" also becomes *.*.
            For Each file As String In Directory.GetFiles(GlobalExchangeFolder, If(Len(StringOption0) > 1, StringOption0, "*.*"))
                fn = Path.GetFileName(file)
                Dim e As ZipEntry = zip1.AddFile(GlobalExchangeFolder + "\" + fn)
                ' Setting FileName to the bare name stores each entry at the root of the archive
                ' with no folder path.
                e.FileName = fn
            Next

            ' When no file matches, the method returns before naming or saving a zip, so ZipFile,
            ' WaitForZip and the delete or backup step are all left untouched.
            If zip1.Count > 0 Then
                zip1.CompressionLevel = Zlib.CompressionLevel.BestCompression
                zip1.Comment = "Telbebex File Scheduler"
                If Download = "" Then
                    ' The name is the action prefix, an underscore, and a timestamp in the form
                    ' yyyyMMdd_hhmmss. The zip is saved inside the exchange folder, so it can
                    ' match the mask on later scans.
                    ZipFile = GlobalExchangeFolder + "\" + "Upload" + "_" + DateTime.Now.ToString("yyyyMMdd_hhmmss") + ".zip"
                Else
                    ZipFile = GlobalExchangeFolder + "\" + "Download" + "_" + DateTime.Now.ToString("yyyyMMdd_hhmmss") + ".zip"

                End If

                zip1.Save(ZipFile)
            Else
                Return
            End If

        End Using

        ' Waits for the progress handler to report that saving is complete, or until WaitForZip
        ' gives up, before the zipped sources are touched.
        WaitForZip(folderToArchive)
        ' For an upload, every file that still matches is deleted except the new zip. The zip
        ' itself usually matches a mask such as *.*, which is why its name is compared.
        If Download = "" Then
            Dim f As String
            For Each f In Directory.GetFiles(GlobalExchangeFolder, If(Len(StringOption0) > 1, StringOption0, "*.*"))
                If Path.GetFileName(f) <> Path.GetFileName(ZipFile) Then File.Delete(f)
            Next
        Else
            ' For a download, the zip is moved into ARCHIVE instead, and the source files are not
            ' deleted by this step.
            BackupFile(ZipFile)
        End If

    End Sub

    ''' <summary>
    ''' Polls zipIsWorking every 10 ms. After 1000 polls, about 10 seconds, it logs a timeout and
    ''' returns anyway, so the caller goes on whether or not the zip finished.
    ''' </summary>
    Private Sub WaitForZip(ByVal folderToArchive As String)
        Dim i As Integer = 0
        While True
            System.Threading.Thread.Sleep(10)
            If zipIsWorking = False Then
                Exit While
            End If
            i = i + 1
            If i >= 1000 Then
                Logger.RegisterMessage(Me, New System.TimeoutException("Creating ZIP timeout!"))
                Exit While
            End If
        End While

    End Sub

    ''' <summary>
    ''' Receives each save-progress event of the zip. Only the Saving_Completed event does any work:
    ''' it clears zipIsWorking and deletes the files in filesList.
    ''' </summary>
    Private Sub zip_SaveProgress(ByVal sender As Object, ByVal e As SaveProgressEventArgs)
        zipIsWorking = True

        If (e.EventType <> ZipProgressEventType.Saving_Completed) Then
            Return
        Else
            Dim f As String
            zipIsWorking = False
            For Each f In filesList
                ' Any path containing the lowercase text "status" is kept. The test is
                ' case-sensitive and applies to the whole path, folders included.
                If f.Contains("status") Then
                Else
                    ' Each delete failure is ignored, so a locked file simply stays in place and
                    ' the remaining files are still tried.
                    Try
                        File.Delete(f)
                    Catch
                    End Try
                End If
            Next f
            Return
        End If
    End Sub

    ''' <summary>
    ''' Used to reject FTP listing names that would resolve outside the exchange folder.
    ''' </summary>
    Private Function IsInsideExchangeFolder(ByVal candidate As String) As Boolean
        ' GetFullPath resolves ".." segments, and the trailing separator makes the prefix test
        ' stop at a folder boundary. With a base of D:\Ex, the candidate D:\Ex\..\a.txt resolves
        ' to D:\a.txt and is rejected, and D:\Ex2\a.txt is rejected because it does not start with
        ' D:\Ex\.
        Dim baseFull As String = Path.GetFullPath(GlobalExchangeFolder + "\")
        Dim candidateFull As String = Path.GetFullPath(candidate)
        ' The comparison ignores case, in line with Windows file names.
        Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The FTP address with FTPServerPort after it when that is set.
    ''' </summary>
    Private Function FtpHost() As String
        Return FTPServerAddress + If(String.IsNullOrEmpty(FTPServerPort), "", ":" + FTPServerPort)
    End Function

    ''' <summary>
    ''' Moves a file into ARCHIVE by copying it with overwrite and then deleting the original, so an
    ''' older archived file with the same name is replaced. If the copy fails, the original stays
    ''' and only the status message records the error.
    ''' </summary>
    Private Sub BackupFile(ByVal f As String)
        Try
            Dim archivedFile As String = String.Empty 'имя архивируемого файла
            archivedFile = Path.GetFileName(f)
            Dim archiveFileName As String = String.Empty
            archiveFileName = GlobalExchangeFolder + "\ARCHIVE\" + archivedFile
            File.Copy(f, archiveFileName, True)
            File.Delete(f)
        Catch ex As Exception
            ServerMessage = StrNoPathToFileSystem + vbNewLine + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' One pass over the exchange folder. The timer is stopped first because System.Timers.Timer
    ''' raises Elapsed on pool threads and would otherwise start a second pass while a long transfer
    ''' is still running. The timer is restarted when the pass ends, also by an error or an early
    ''' return, unless the pass stopped the server.
    ''' </summary>
    Private Sub WorkWithFiles()
        Try
            ' Stopping the timer first keeps Elapsed from starting an overlapping pass. The
            ' Finally block restarts it.
            myTimer.Stop()
            ServerActiveState = ServerActiveState.Working
            Dim file As FileInfo
            Dim files() As FileInfo
            Dim folder As DirectoryInfo

            ' Runs before any scan so that ARCHIVE exists for the BackupFile calls at the end of
            ' each transport branch.
            CheckFolders()
            Dim strMask As String = ""
            ' This fallback must match the mask rule in MakeArchive, because the archive branch
            ' uses filesList from this scan to decide which files to delete.
            If Len(StringOption0) > 1 Then
                strMask = StringOption0
            Else
                strMask = "*.*"
            End If

            folder = New DirectoryInfo(GlobalExchangeFolder)
            ' Only the top level is scanned, so files already moved to ARCHIVE are never picked up
            ' again.
            files = folder.GetFiles(strMask, SearchOption.TopDirectoryOnly)
            For Each file In files
                filesList.Add(file.FullName)
            Next file

            ' The archive branch runs only for the Upload action, or when the action is empty or a
            ' single space. With Download selected, the files are never zipped before sending.
            If BoolOption0 And (OptionList = "Upload" + ";" Or OptionList = "" Or OptionList = " ") Then
                MakeArchive(GlobalExchangeFolder)
                Dim f As String
                For Each f In filesList
                    Try
                        System.IO.File.Delete(f)
                    Catch
                    End Try
                Next f
                ' After zipping, the mask becomes the zip's own file name, so the rescan below
                ' finds only the archive and that single file is sent.
                strMask = Path.GetFileName(ZipFile)
            End If

            folder = New DirectoryInfo(GlobalExchangeFolder)
            ' The names are collected after the optional archive step, so they reflect what is
            ' actually on disk now.
            files = folder.GetFiles(strMask)

            Dim fileNames As New List(Of String)
            For Each file In files
                fileNames.Add(file.FullName)
            Next file

            If [Interface] = Interfaces.SMTP Then
                ' The HTTP address and port settings serve as the mail server host and port for
                ' this transport.
                Dim mySmtpClient As New SmtpClient(HTTPAddress, HTTPPort)
                mySmtpClient.Credentials = New System.Net.NetworkCredential(UserLogin, UserPassword)
                ' The timeout is 20000 ms, that is 20 seconds, for the whole send.
                mySmtpClient.Timeout = 20000

                'send
                Dim myMail As New MailMessage()

                myMail.From = New MailAddress(MailFrom)
                myMail.To.Add(New MailAddress(MailTo))
                ' The subject ends with the send date in day.month.year form.
                myMail.Subject = "Send from file scheduler - " + Now.ToString("dd.MM.yyyy")
                ' Mono's SmtpClient fails on a message whose Body is null; an empty body sends the same files.
                myMail.Body = ""
                For Each f As String In fileNames
                    ' Every file is attached with a text/plain content type, whatever its real
                    ' format.
                    Dim attachment As New System.Net.Mail.Attachment(f, "text/plain")
                    myMail.Attachments.Add(attachment)
                Next
                mySmtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
                Try
                    ' A failed send is logged and shown, but the files are still moved to ARCHIVE
                    ' below, so they are not resent on the next pass.
                    mySmtpClient.Send(myMail)
                Catch ex As Exception
                    ServerMessage = Errormsg + vbNewLine + ex.Message
                    Logger.RegisterMessage(Me, ex)
                End Try
                ' Disposing the message also disposes its attachments, which releases their file
                ' handles. This must happen before BackupFile, which deletes the files.
                myMail.Dispose()

                For Each f As String In fileNames
                    BackupFile(f)
                Next f

            End If

            'ftp
            If [Interface] = Interfaces.FTP Then
                Try
                    ' The FTP upload runs for the Upload action, or when the action is empty or a
                    ' single space. The download below needs exactly "Download;".
                    If (OptionList = "Upload" + ";" Or OptionList = "" Or OptionList = " ") Then
                        For Each f As String In fileNames
                            'Запись в папку
                            Dim request As FtpWebRequest = DirectCast(WebRequest.Create("ftp://" + FtpHost() + "/" + Path.GetFileName(f)), FtpWebRequest)
                            request.Credentials = New NetworkCredential(UserLogin, UserPassword)
                            request.Method = WebRequestMethods.Ftp.UploadFile
                            ' BoolOption1 selects active mode. When it is off, passive mode is
                            ' used.
                            If BoolOption1 Then
                                request.UsePassive = False
                            Else
                                request.UsePassive = True
                            End If
                            request.Timeout = 30000
                            ' The whole file is read into memory and written in one call, so
                            ' memory use grows with file size.
                            Dim bytes As Byte() = System.IO.File.ReadAllBytes(f)
                            Dim requestStream As Stream = request.GetRequestStream()
                            requestStream.Write(bytes, 0, bytes.Length)
                            requestStream.Close()
                            requestStream.Dispose()
                            ServerMessage = "Upload file: " + f
                            ' A file is archived only after its upload stream is closed. An
                            ' exception on any file leaves that file and the ones after it in the
                            ' exchange folder for the next pass.
                            BackupFile(f)
                        Next f
                    End If

                    If (OptionList = "Download" + ";") Then
                        'Запрос списка файлов
                        Dim requestDirectoryInfo As FtpWebRequest = DirectCast(WebRequest.Create("ftp://" + FtpHost() + "/" + Path.GetFileName(strMask)), FtpWebRequest)
                        requestDirectoryInfo.Method = WebRequestMethods.Ftp.ListDirectory
                        requestDirectoryInfo.Credentials = New NetworkCredential(UserLogin, UserPassword)
                        Dim responseDirectoryInfo As FtpWebResponse = DirectCast(requestDirectoryInfo.GetResponse(), FtpWebResponse)
                        Dim responseStreamDirectoryInfo As Stream = responseDirectoryInfo.GetResponseStream()
                        Dim readerDirectoryInfo As StreamReader = New StreamReader(responseStreamDirectoryInfo)
                        Dim nameList As String = readerDirectoryInfo.ReadToEnd()
                        readerDirectoryInfo.Close()
                        responseDirectoryInfo.Close()

                        ' Splits on CRLF, which ends each line of the FTP listing, and drops empty
                        ' lines.
                        Dim arrFiles As String() = nameList.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                        For Each f As String In arrFiles

                            'Загрузка файла
                            Dim requestFile As FtpWebRequest = Nothing
                            Dim responseFile As FtpWebResponse = Nothing
                            Dim responseStreamFile As Stream = Nothing
                            ' Each name from the listing is joined to the exchange folder, and a
                            ' name whose resolved path leaves that folder is skipped without being
                            ' downloaded or deleted.
                            Dim localPath As String = GlobalExchangeFolder + "\" + f
                            If Not IsInsideExchangeFolder(localPath) Then
                                Continue For
                            End If
                            ' FileMode.Create truncates any local file of the same name before the
                            ' download starts.
                            Dim writer As FileStream = New FileStream(localPath, FileMode.Create)
                            Try
                                requestFile = DirectCast(FtpWebRequest.Create(New Uri("ftp://" + FtpHost() + "/" + f)), FtpWebRequest)
                                requestFile.Method = WebRequestMethods.Ftp.DownloadFile
                                requestFile.UseBinary = True
                                requestFile.Credentials = New NetworkCredential(UserLogin, UserPassword)

                                responseFile = DirectCast(requestFile.GetResponse(), FtpWebResponse)

                                responseStreamFile = responseFile.GetResponseStream()

                                Dim iSize As Long = responseFile.ContentLength
                                Dim iRead As Integer = 2048
                                Dim buffer(iRead - 1) As Byte

                                Dim numIn As Integer
                                ' The file is copied in 2048-byte blocks until Read returns 0,
                                ' which marks the end of the response stream.
                                numIn = responseStreamFile.Read(buffer, 0, iRead)

                                While numIn > 0
                                    writer.Write(buffer, 0, numIn)
                                    numIn = responseStreamFile.Read(buffer, 0, iRead)
                                End While

                                responseStreamFile.Close()
                                writer.Close()
                                responseFile.Close()
                            Catch
                                If responseStreamFile IsNot Nothing Then responseStreamFile.Close()
                                writer.Close()
                                If responseFile IsNot Nothing Then responseFile.Close()
                                IO.File.Delete(localPath)
                                Throw
                            End Try
                            ServerMessage = "Download file: " + f

                            'Удаление файла
                            requestFile = Nothing
                            ' The remote file is deleted only after its download has finished, so
                            ' a file is never removed from the server without a local copy.
                            requestFile = DirectCast(WebRequest.Create("ftp://" + FtpHost() + "/" + f), FtpWebRequest)
                            requestFile.Method = WebRequestMethods.Ftp.DeleteFile
                            requestFile.Credentials = New NetworkCredential(UserLogin, UserPassword)

                            responseFile = DirectCast(requestFile.GetResponse(), FtpWebResponse)
                            responseFile.Close()

                        Next
                        ' After every listed file is fetched, the folder is zipped under the
                        ' Download prefix and the zip is moved to ARCHIVE.
                        MakeArchive(GlobalExchangeFolder, "Download")
                    End If
                Catch ex As Exception
                    ServerMessage = Errormsg + vbNewLine + ex.Message
                End Try
            End If

            'YandexDisk
            If [Interface] = Interfaces.NextCloud Then
                Dim f As String
                For Each f In fileNames
                    Dim fileToSendName As String = f
                    ' The size on disk is taken before sending and compared afterwards with the
                    ' number of bytes streamed.
                    Dim fileToSendSize As Long = My.Computer.FileSystem.GetFileInfo(fileToSendName).Length

                    Dim localFile As FileStream


                    'формируем строку url

                    Dim serverName As String = "https://webdav.yandex.ru/"
                    Dim ServerPort As String = "443"

                    If ServerPort <> "" Then
                        Dim cUri As New System.Uri(serverName)
                        Dim cHost As String = cUri.Host
                        serverName = serverName.Replace(cHost, cHost & ":" & ServerPort)
                    End If

                    ' TrimEnd removes the trailing slash so that exactly one slash separates the
                    ' base from the file name.
                    Dim uploadUrl As String = serverName.TrimEnd("/") & "/" & System.IO.Path.GetFileName(fileToSendName)


                    Dim hwrequest As HttpWebRequest = CType(HttpWebRequest.Create(uploadUrl), HttpWebRequest)
                    hwrequest.Credentials = New System.Net.NetworkCredential(UserLogin, UserPassword)
                    hwrequest.Method = WebRequestMethods.Http.Put
                    hwrequest.Timeout = 100000000
                    hwrequest.ReadWriteTimeout = 100000000
                    hwrequest.ContentLength = fileToSendSize ' actual size on disk
                    ' Chunked sending is enabled together with ContentLength, and write buffering
                    ' is on, so the client decides how the body is framed.
                    hwrequest.SendChunked = True

                    ' The Translate: f header is sent with the PUT.
                    hwrequest.Headers.Add("Translate: f")

                    hwrequest.AllowWriteStreamBuffering = True
                    Dim requestStream As System.IO.Stream
                    requestStream = Nothing


                    Try
                        requestStream = hwrequest.GetRequestStream()
                    Catch ex As Exception
                        ' A connection failure is wrapped with explanatory text and thrown to the
                        ' outer catch, which logs it, so no further file is sent in this pass.
                        Throw New Exception("An error occurred while attempting to connect to the remote server.  The following error occurred while attempting to connect:" & ControlChars.CrLf & ControlChars.CrLf & ex.Message, ex)
                    End Try

                    localFile = New System.IO.FileStream(fileToSendName, IO.FileMode.Open, IO.FileAccess.Read)
                    Const bufferLength As Integer = 1024
                    Dim buffer(bufferLength - 1) As Byte
                    Dim readBytes As Integer = 0
                    Dim totalRead As Long = 0
                    ' Streams the file in 1024-byte blocks, and totalRead counts the bytes
                    ' actually written for the check below.
                    Do

                        'read file contents and place in buffer
                        readBytes = localFile.Read(buffer, 0, buffer.Length)

                        If readBytes > 0 Then
                            'accumulate total bytes read
                            totalRead += readBytes

                            'write bytes to request stream
                            requestStream.Write(buffer, 0, readBytes)
                        End If

                    Loop While readBytes > 0

                    requestStream.Close()
                    requestStream.Dispose()
                    requestStream = Nothing

                    localFile.Close()
                    localFile.Dispose()
                    localFile = Nothing

                    Dim response As HttpWebResponse
                    response = Nothing
                    Try
                        ' GetResponse throws for error statuses, which sends control to the catch
                        ' below.
                        response = CType(hwrequest.GetResponse(), System.Net.HttpWebResponse)

                        Dim respStatusCode As System.Net.HttpStatusCode = response.StatusCode

                        response.Close()
                        response = Nothing

                        ' Success requires every byte on disk to have been streamed and the server
                        ' to answer 201 Created. Any other outcome shows only Errormsg, but the
                        ' file is still moved to ARCHIVE below.
                        If totalRead = fileToSendSize _
                        AndAlso respStatusCode = HttpStatusCode.Created Then
                            ServerMessage = fileToSendName
                        Else
                            ServerMessage = Errormsg
                        End If
                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        Return
                    End Try
                    ' Runs only after a response was received, whatever its status.
                    BackupFile(fileToSendName)
                Next f
            End If


            'DRDav
            If [Interface] = Interfaces.DRDAV Then
                Dim f As String
                For Each f In fileNames
                    Dim fileToSendName As String = f
                    Dim fileToSendSize As Long = My.Computer.FileSystem.GetFileInfo(fileToSendName).Length

                    Dim localFile As FileStream


                    'формируем строку url

                    Dim serverName As String = "https://dav-pocket.appspot.com/docso/"
                    Dim ServerPort As String = "443"

                    If ServerPort <> "" Then
                        Dim cUri As New System.Uri(serverName)
                        Dim cHost As String = cUri.Host
                        serverName = serverName.Replace(cHost, cHost & ":" & ServerPort)
                    End If

                    Dim uploadUrl As String = serverName.TrimEnd("/") & "/" & System.IO.Path.GetFileName(fileToSendName)


                    Dim hwrequest As HttpWebRequest = CType(HttpWebRequest.Create(uploadUrl), HttpWebRequest)
                    hwrequest.Credentials = New System.Net.NetworkCredential(UserLogin, UserPassword)
                    hwrequest.Method = WebRequestMethods.Http.Put
                    hwrequest.Timeout = 100000000
                    hwrequest.ReadWriteTimeout = 100000000
                    hwrequest.ContentLength = fileToSendSize ' actual size on disk
                    hwrequest.SendChunked = True

                    hwrequest.Headers.Add("Translate: f")

                    hwrequest.AllowWriteStreamBuffering = True
                    Dim requestStream As System.IO.Stream
                    requestStream = Nothing


                    Try
                        requestStream = hwrequest.GetRequestStream()
                    Catch ex As Exception
                        ' A failure to open the request stream is rethrown unchanged to the outer
                        ' catch, which logs it.
                        Throw
                    End Try

                    localFile = New System.IO.FileStream(fileToSendName, IO.FileMode.Open, IO.FileAccess.Read)
                    Const bufferLength As Integer = 1024
                    Dim buffer(bufferLength - 1) As Byte
                    Dim readBytes As Integer = 0
                    Dim totalRead As Long = 0
                    Do

                        'read file contents and place in buffer
                        readBytes = localFile.Read(buffer, 0, buffer.Length)

                        If readBytes > 0 Then
                            'accumulate total bytes read
                            totalRead += readBytes

                            'write bytes to request stream
                            requestStream.Write(buffer, 0, readBytes)
                        End If

                    Loop While readBytes > 0

                    requestStream.Close()
                    requestStream.Dispose()
                    requestStream = Nothing

                    localFile.Close()
                    localFile.Dispose()
                    localFile = Nothing

                    Dim response As HttpWebResponse
                    response = Nothing
                    Try
                        response = CType(hwrequest.GetResponse(), System.Net.HttpWebResponse)

                        Dim respStatusCode As System.Net.HttpStatusCode = response.StatusCode

                        response.Close()
                        response = Nothing

                        If totalRead = fileToSendSize _
                        AndAlso respStatusCode = HttpStatusCode.Created Then
                            ServerMessage = fileToSendName
                        Else
                            ServerMessage = Errormsg
                        End If
                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        ' This transport differs from the one above: a failed response stops the
                        ' server. Because StopWorking clears Started, the Finally block does not
                        ' restart the timer.
                        StopWorking()
                        Return
                    End Try
                    BackupFile(fileToSendName)
                Next f
            End If

            'Box
            If [Interface] = Interfaces.CloudMail Then
                Dim f As String
                For Each f In fileNames
                    Dim fileToSendName As String = f
                    Dim fileToSendSize As Long = My.Computer.FileSystem.GetFileInfo(fileToSendName).Length

                    Dim localFile As FileStream


                    'формируем строку url

                    Dim serverName As String = "https://www.box.com/dav"
                    Dim ServerPort As String = "443"

                    If ServerPort <> "" Then
                        Dim cUri As New System.Uri(serverName)
                        Dim cHost As String = cUri.Host
                        serverName = serverName.Replace(cHost, cHost & ":" & ServerPort)
                    End If

                    Dim uploadUrl As String = serverName.TrimEnd("/") & "/" & System.IO.Path.GetFileName(fileToSendName)


                    Dim hwrequest As HttpWebRequest = CType(HttpWebRequest.Create(uploadUrl), HttpWebRequest)
                    hwrequest.Credentials = New System.Net.NetworkCredential(UserLogin, UserPassword)
                    hwrequest.Timeout = 100000000
                    hwrequest.ReadWriteTimeout = 100000000
                    hwrequest.Method = WebRequestMethods.Http.Put
                    hwrequest.ContentLength = fileToSendSize ' actual size on disk
                    hwrequest.SendChunked = True

                    hwrequest.Headers.Add("Translate: f")

                    hwrequest.AllowWriteStreamBuffering = True
                    Dim requestStream As System.IO.Stream
                    requestStream = Nothing


                    Try
                        requestStream = hwrequest.GetRequestStream()
                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        Throw
                    End Try

                    localFile = New System.IO.FileStream(fileToSendName, IO.FileMode.Open, IO.FileAccess.Read)
                    Const bufferLength As Integer = 1024
                    Dim buffer(bufferLength - 1) As Byte
                    Dim readBytes As Integer = 0
                    Dim totalRead As Long = 0
                    Do

                        'read file contents and place in buffer
                        readBytes = localFile.Read(buffer, 0, buffer.Length)

                        If readBytes > 0 Then
                            'accumulate total bytes read
                            totalRead += readBytes

                            'write bytes to request stream
                            requestStream.Write(buffer, 0, readBytes)
                        End If

                    Loop While readBytes > 0

                    requestStream.Close()
                    requestStream.Dispose()
                    requestStream = Nothing

                    localFile.Close()
                    localFile.Dispose()
                    localFile = Nothing

                    Dim response As HttpWebResponse
                    response = Nothing
                    Try
                        response = CType(hwrequest.GetResponse(), System.Net.HttpWebResponse)

                        Dim respStatusCode As System.Net.HttpStatusCode = response.StatusCode

                        response.Close()
                        response = Nothing

                        If totalRead = fileToSendSize _
                        AndAlso respStatusCode = HttpStatusCode.Created Then
                            ServerMessage = fileToSendName
                        Else
                            ServerMessage = Errormsg
                        End If
                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        Return
                    End Try
                    BackupFile(fileToSendName)
                Next f
            End If


            GC.Collect()
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
            ServerMessage = Errormsg & vbNewLine & ex.Message
            GC.Collect()
        Finally
            ' The timer is restarted only while the server is still started, so a pass that called
            ' StopWorking, or that ran after a stop, leaves it off. The state goes back to Enabled
            ' at the same time.
            If Started Then
                ServerActiveState = ServerActiveState.Enabled
                myTimer.Start()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Starts the server once. Calling it while Started is already True does nothing beyond the
    ''' base start and the encoding lookup.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' A ServerEncoding value that is not in the dictionary throws here, and only the
            ' outermost catch logs that.
            defString = System.Text.Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary.Item(MyBase.ServerEncoding))

            Try
                If Not MyBase.Started Then
                    ' Started is set before any pass runs so that WorkWithFiles's Finally block
                    ' sees the server as running.
                    MyBase.Started = True
                    Try
                        Select Case StartTypeGetData
                            Case StartTypes.MANUAL
                                ' A manual start runs one pass on the calling thread and then
                                ' stops. The pass's Finally block restarts the timer because
                                ' Started is True, so the explicit Stop right after it is needed.
                                WorkWithFiles()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                StopWorking()
                                ServerActiveState = ServerActiveState.Disabled
                                Exit Sub
                            Case StartTypes.CONTINUALY
                                If StartTypeGetData = StartTypes.CONTINUALY Then
                                    ' GetDataInterval is in minutes and the timer needs
                                    ' milliseconds, so 5 becomes 300000. A value of 0 or less
                                    ' makes the Interval setter throw, and the catch below
                                    ' disables the server.
                                    myTimer.Interval = GetDataInterval * 60000
                                Else
                                    myTimer.Interval = 60000
                                End If
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.EveryDayAtExactTime
                                ' The exact-time modes tick every second and let myTimer_Tick
                                ' compare the clock. LastTickTime is reset so that a target time
                                ' that passed before the start does not fire on the first tick.
                                myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.ONCE_A_DAY
                                myTimer.Interval = 1000
                                LastTickTime = Date.Now
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        Logger.RegisterMessage(Me, "Started")
                        GC.Collect()
                    Catch ex As Exception
                        Logger.RegisterMessage(Me, ex)
                        ServerMessage = Errormsg + vbNewLine + ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = ServerActiveState.Disabled
                        Started = False
                        Exit Sub
                    End Try

                    ServerActiveState = ServerActiveState.Enabled
                End If
            Catch ex As Exception
                Logger.RegisterMessage(Me, ex)
                ServerActiveState = ServerActiveState.Disabled
                StopWorking()
                Started = False
            End Try
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless the server is started, so repeated calls log Stopped only once.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If MyBase.Started Then
                ' Started is cleared first so that a pass already running does not restart the
                ' timer in its Finally block.
                MyBase.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Disabled
            End If

        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The constructor also uses this value as its translation key.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = SERVER_TYPE_NAME
    End Function

End Class
