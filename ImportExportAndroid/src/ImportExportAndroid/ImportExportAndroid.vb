Imports JalreTia
Imports JalreTia.Managers
Imports System.IO
Imports System.Net

Namespace ImportExportAndroid
    ''' <summary>
    ''' Runs one exchange cycle against an FTP server. Stock tables are exported to semicolon CSV
    ''' files in GlobalExchangeFolder and uploaded. Remote CSV files that match a mask are
    ''' downloaded and then deleted on the server. The downloaded sale and payment files are fed to
    ''' FileProceed. A timer, or a single run at start, drives the cycle.
    ''' </summary>
    Public Class ImportExportAndroid
        Inherits JalreTia.DeviceServer
        ''' <summary>
        ''' ToString returns this value, and the constructor uses Me.ToString as the key into
        ''' GlobalTranslateManager, so changing it moves every translation entry registered below.
        ''' </summary>
        Public Const SERVER_TYPE_NAME As String = "Import/Export Android"

        Private Shared defString As System.Text.Encoding
        ''' <summary>
        ''' Its Elapsed event is handled by myTimer_Tick. StartWorking sets the interval:
        ''' SendDataInterval minutes in Interval mode, otherwise 500 ms so the time-of-day checks in
        ''' the tick sample every second.
        ''' </summary>
        Private WithEvents myTimer As New Timers.Timer
        ''' <summary>
        ''' Holds the "dd/MM/yyyy HH:mm:ss" stamp of the last scheduled run. With 500 ms ticks the
        ''' target second is seen twice, and this stamp lets only the first tick run the cycle.
        ''' </summary>
        Private lastSpecificRun As String = String.Empty
        ''' <summary>
        ''' These six texts are filled by Translate during StartWorking and stay empty when the UI
        ''' culture's parent is not bg, en, ru or ro.
        ''' </summary>
        Private StrNoDocumentsForImport As String = String.Empty
        Private StrImported As String = String.Empty
        Private StrDocuments As String = String.Empty
        Private StrError As String = String.Empty
        Private StrUploadNomenclature As String = String.Empty
        Private StrNoAccessToFileSystem As String = String.Empty


        Sub New()

            _AutoStart = True
            _Enabled = True
            _Interface = True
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
            _GetDataInterval = True
            _GlobalExchangeFolder = True
            _HTTPAddress = False
            _GoodsGroupList = False
            _UserLogin = True
            _UserPassword = True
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
            _FTPServerAddress = True
            _FTPServerPort = True
            _SupportedInterfaces = True
            _DocumentType = True
            _BoolOption0 = True
            _BoolOption1 = True
            ' Each key is removed before it is added, so that building the server again replaces
            ' the text instead of adding the same key a second time.
            GlobalTranslateManager(Me.ToString).bg.Remove("Auto")
            GlobalTranslateManager(Me.ToString).bg.Add("Auto", "Автоматично (според FastPos)")
            GlobalTranslateManager(Me.ToString).en.Remove("Auto")
            GlobalTranslateManager(Me.ToString).en.Add("Auto", "Auto (FastPos)")
            GlobalTranslateManager(Me.ToString).ru.Remove("Auto")
            GlobalTranslateManager(Me.ToString).ru.Add("Auto", "Auto (FastPos)")
            GlobalTranslateManager(Me.ToString).ro.Remove("Auto")
            GlobalTranslateManager(Me.ToString).ro.Add("Auto", "Auto (FastPos)")

            ' BoolOption0 widens the Users export in ExportFiles from UserLevel=0 to any UserLevel
            ' above -1, plus user ID 1 in both cases.
            GlobalTranslateManager(Me.ToString).bg.Remove("BoolOption0")
            GlobalTranslateManager(Me.ToString).bg.Add("BoolOption0", "Пълен експорт на номенклатура")
            GlobalTranslateManager(Me.ToString).en.Remove("BoolOption0")
            GlobalTranslateManager(Me.ToString).en.Add("BoolOption0", "Full nomenclature export")
            GlobalTranslateManager(Me.ToString).ru.Remove("BoolOption0")
            GlobalTranslateManager(Me.ToString).ru.Add("BoolOption0", "Полный экспорт номенклатуры")
            GlobalTranslateManager(Me.ToString).ro.Remove("BoolOption0")
            GlobalTranslateManager(Me.ToString).ro.Add("BoolOption0", "Nomenclatura completa export")

            ' BoolOption1 sets UsePassive to False on the upload requests only; the list, download
            ' and delete requests keep the FtpWebRequest default.
            GlobalTranslateManager(Me.ToString).bg.Remove("BoolOption1")
            GlobalTranslateManager(Me.ToString).bg.Add("BoolOption1", "FTP сървър активен режим")
            GlobalTranslateManager(Me.ToString).en.Remove("BoolOption1")
            GlobalTranslateManager(Me.ToString).en.Add("BoolOption1", "FTP server active mode")
            GlobalTranslateManager(Me.ToString).ru.Remove("BoolOption1")
            GlobalTranslateManager(Me.ToString).ru.Add("BoolOption1", "FTP сервер активный режим")
            GlobalTranslateManager(Me.ToString).ro.Remove("BoolOption1")
            GlobalTranslateManager(Me.ToString).ro.Add("BoolOption1", "FTP server active mode")

            ' DocumentType, chosen from this list, is handed to FileProceed in ImportOperations.
            Me.DocumentTypes = New List(Of MIOperation) From {MIOperation.Sale, MIOperation.Delivery, MIOperation.Get, MIOperation.Barter, MIOperation.RM_Refusal}
            Me.SupportedInterfaces = New List(Of Interfaces) From {Interfaces.Faceless}

            SetCulture()
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName.ToString
            Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.CSV}
            ' One start type, labelled "Exchange", schedules export, FTP transfer and import
            ' together.
            GlobalTranslateManager(Me.ToString).bg.Remove("StartTypeSendData")
            GlobalTranslateManager(Me.ToString).bg.Add("StartTypeSendData", "Обмен")
            GlobalTranslateManager(Me.ToString).en.Remove("StartTypeSendData")
            GlobalTranslateManager(Me.ToString).en.Add("StartTypeSendData", "Exchange")
            GlobalTranslateManager(Me.ToString).ru.Remove("StartTypeSendData")
            GlobalTranslateManager(Me.ToString).ru.Add("StartTypeSendData", "Обмен")
            GlobalTranslateManager(Me.ToString).ro.Remove("StartTypeSendData")
            GlobalTranslateManager(Me.ToString).ro.Add("StartTypeSendData", "Schimbare")

        End Sub

        ''' <summary>
        ''' Every mode runs the same three steps in this order. UploadDownloadFiles sends the CSV
        ''' files that ExportFiles has just written, and ImportOperations reads the files that
        ''' UploadDownloadFiles has just downloaded.
        ''' </summary>
        Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
            Select Case StartTypeSendData
                Case StartTypes.Automatic
                    ExportFiles()
                    UploadDownloadFiles()
                    ImportOperations()
                Case StartTypes.Interval
                    ExportFiles()
                    UploadDownloadFiles()
                    ImportOperations()
                Case StartTypes.OnSpecificTime
                    Dim tickTime As Date = Date.Now
                    ' Compares only the time of day, so the cycle repeats daily. With
                    ' TimeToSendData 14:30:00, ticks at 14:30:00.2 and 14:30:00.7 both match. The
                    ' first sets the stamp "<date> 14:30:00" and the second is skipped. The next
                    ' day's date makes the stamp differ again.
                    If tickTime.ToString("HH:mm:ss") = Me.TimeToSendData.ToString("HH:mm:ss") AndAlso tickTime.ToString("dd/MM/yyyy HH:mm:ss") <> lastSpecificRun Then
                        lastSpecificRun = tickTime.ToString("dd/MM/yyyy HH:mm:ss")
                        ExportFiles()
                        UploadDownloadFiles()
                        ImportOperations()
                    End If
                Case StartTypes.OnSpecifiedDateAndTime
                    Dim tickTime As Date = Date.Now
                    ' The whole date and time must match, so this mode runs at most once, in that
                    ' exact second.
                    If tickTime.ToString("dd/MM/yyyy HH:mm:ss") = Me.TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") AndAlso tickTime.ToString("dd/MM/yyyy HH:mm:ss") <> lastSpecificRun Then
                        lastSpecificRun = tickTime.ToString("dd/MM/yyyy HH:mm:ss")
                        ExportFiles()
                        UploadDownloadFiles()
                        ImportOperations()
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Stops the timer and marks the server as Processing while it writes the Items,
        ''' ItemGroups, Locations, Partners and Users files. One Try covers all five queries, so a
        ''' failure skips every file after it and leaves those files as the earlier run wrote them.
        ''' </summary>
        Private Sub ExportFiles()
            myTimer.Stop()
            ServerActiveState = JalreTia.ServerActiveState.Processing
            ' With VATPrice set, VatType1 is 0 and PriceOut equals PriceOut2. Otherwise VatType1
            ' is 1 and VAT is added: PriceOut2 10 with VatValue 20 gives 10 + 1*10*0.2 = 12.
            Dim bvat As Boolean = GlobalData.WHPro.config.VATPrice
            Dim VatType2, VatType1 As Integer
            If bvat Then
                VatType2 = 1
                VatType1 = 0
            Else
                VatType2 = 0
                VatType1 = 1
            End If
            Try

                Dim dt, dt1, dt2, dt3 As New DataTable
                ' Goods without a VAT group get a NULL VatValue from the LEFT JOIN. The whole
                ' PriceOut expression is then NULL, even when VatType1 is 0, because 0 times NULL
                ' is still NULL in SQL.
                dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Goods.ID, Goods.Code, Goods.Name, Name2, Barcode1, Barcode2, Barcode3, PriceOut2+" & VatType1 & " *PriceOut2*(v.VatValue/100) AS PriceOut, GroupID FROM Goods Left Join VatGroups v on goods.TaxGroup=v.ID WHERE IsVeryUsed<>0 AND Deleted=0 ORDER BY Goods.Name").Tables(0)
                For i = 0 To dt.Rows.Count - 1
                    ' Rounds to two decimals with Math.Round's default midpoint-to-even rule, for
                    ' example 13.188 to 13.19. NULL prices from the join are left empty.
                    If Not IsDBNull(dt.Rows(i)("PriceOut")) Then dt.Rows(i)("PriceOut") = Math.Round(CDbl(dt.Rows(i)("PriceOut")), 2)
                Next
                ' The names passed here must match the five file names that UploadDownloadFiles
                ' uploads.
                WriteCsv(dt, "Items")
                dt1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name FROM GoodsGroups ORDER BY Code").Tables(0)
                WriteCsv(dt1, "ItemGroups")
                dt2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, Name2 FROM Objects WHERE IsVeryUsed<>0 AND Deleted=0 ORDER BY IsVeryUsed, Code").Tables(0)
                WriteCsv(dt2, "Locations")
                dt3 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Company, Company2, PriceGroup, Discount, CardNumber FROM Partners WHERE IsVeryUsed<>0 AND Deleted=0 ORDER BY IsVeryUsed, Company").Tables(0)


                WriteCsv(dt3, "Partners")
                Dim dtu As New DataTable
                ' With BoolOption0 every user with UserLevel 0 or above is exported; without it
                ' only level 0. User ID 1 is always included, and deleted users are excluded in
                ' both cases.
                If BoolOption0 Then
                    dtu = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, Name2, Password, UserLevel, CardNumber FROM Users WHERE Deleted=0 AND ((ID=1) OR (UserLevel>-1)) ORDER BY IsVeryUsed, Name").Tables(0)
                Else
                    dtu = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, Name2, Password, UserLevel, CardNumber FROM Users WHERE Deleted=0 AND ((ID=1) OR (UserLevel=0)) ORDER BY IsVeryUsed, Name").Tables(0)
                End If

                WriteCsv(dtu, "Users")
            Catch ex As System.Exception
                Me.ServerMessage = Me.StrError & ex.Message & ", " & Now.ToString
                Logger.RegisterMessage(Me, "Error: " & ex.Message & "," & Now.ToString)
            End Try

            ' In Automatic mode the method returns without restoring Active or restarting the
            ' timer. StartWorking stops the server and sets Finished after the single run.
            Dim flag = False
            If Me.StartTypeSendData = StartTypes.Automatic Then
                flag = True
            End If
            If flag Then Exit Sub
            ServerActiveState = JalreTia.ServerActiveState.Active
            ' Restarting here, before the caller goes on to upload and import, means ticks resume
            ' while those two steps are still running.
            myTimer.Start()
            GC.Collect()
        End Sub
        ''' <summary>
        ''' Writes a header line of column names, then one line per row. Fields are separated by ';'
        ''' and lines end with CRLF, and the file is UTF-8 through StreamWriter. Values are written
        ''' unquoted with ToString, so numbers follow the current culture (12.5 becomes "12,5" under
        ''' bg) and DBNull becomes an empty field.
        ''' </summary>
        Private Sub WriteCsv(ByVal dt As DataTable, ByVal File As String)

            Try
                ' The file is overwritten on each run because append is False.
                Dim exportFile As String = GlobalExchangeFolder & "\" & File & ".csv"

                Dim sw As New StreamWriter(exportFile, False, System.Text.Encoding.UTF8)
                Dim iColCount As Integer
                iColCount = 0
                For Each col As DataColumn In dt.Columns
                    ' iColCount only keeps the separator off the first field: columns ID and Code
                    ' give "ID;Code".
                    If iColCount = 0 Then
                        sw.Write(col.ColumnName)
                    Else
                        sw.Write(";" & col.ColumnName)
                    End If
                    iColCount = iColCount + 1
                Next
                iColCount = 0
                sw.Write(vbCrLf)
                For Each rw As DataRow In dt.Rows
                    For Each col As DataColumn In dt.Columns
                        If iColCount = 0 Then
                            sw.Write(rw(col).ToString)
                        Else
                            sw.Write(";" & rw(col).ToString)
                        End If
                        iColCount = iColCount + 1
                    Next
                    iColCount = 0
                    sw.Write(vbCrLf)
                Next
                sw.Close()
            Catch ex As Exception
                Me.ServerMessage = Me.StrError & ex.Message & ", " & Now.ToString
                Logger.RegisterMessage(Me, "Error: " & ex.Message & "," & Now.ToString)
            End Try
        End Sub
        ''' <summary>
        ''' Has no Try of its own, so any FTP or file error, such as a CSV missing after a failed
        ''' export, propagates to the caller. ImportOperations then does not run in that cycle.
        ''' </summary>
        Private Sub UploadDownloadFiles()
            Dim uploadFile As String = String.Empty
            Me.ServerMessage = Me.StrUploadNomenclature
            ' The index picks the five export files in a fixed order, and each one goes to the
            ' server root under its plain file name.
            For i As Integer = 1 To 5
                Select Case i
                    Case 1
                        uploadFile = GlobalExchangeFolder & "\Items.csv"
                    Case 2
                        uploadFile = GlobalExchangeFolder & "\ItemGroups.csv"
                    Case 3
                        uploadFile = GlobalExchangeFolder & "\Locations.csv"
                    Case 4
                        uploadFile = GlobalExchangeFolder & "\Partners.csv"
                    Case 5
                        uploadFile = GlobalExchangeFolder & "\Users.csv"
                End Select
                Dim uploadRequest As FtpWebRequest = CType(WebRequest.Create("ftp://" & Me.FTPServerAddress & "/" & Path.GetFileName(uploadFile)), FtpWebRequest)
                uploadRequest.Credentials = New NetworkCredential(Me.UserLogin, Me.UserPassword)
                uploadRequest.Method = WebRequestMethods.Ftp.UploadFile
                If BoolOption1 Then
                    uploadRequest.UsePassive = False
                Else
                    uploadRequest.UsePassive = True
                End If
                ' 100000 ms, so each upload request waits up to 100 seconds.
                uploadRequest.Timeout = 100000
                ' The whole file is read into memory and written to the request stream in one
                ' call.
                Dim bytes As Byte() = System.IO.File.ReadAllBytes(uploadFile)
                Dim requestStream As Stream = uploadRequest.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
                requestStream.Close()
                requestStream.Dispose()
            Next

            Dim result As String = ""
            Dim size As Long = 0
            Dim totalRead As Integer = 0

            ' Asks the server for a name list filtered by the mask: an underscore, then exactly
            ' seven characters, then ".csv", for example "A01_S000123.csv". Whether the mask is
            ' applied depends on the FTP server. Path.GetFileName leaves the mask unchanged
            ' because it contains no separator.
            Dim mRequest As FtpWebRequest = CType(WebRequest.Create("ftp://" & Me.FTPServerAddress & "/" & Path.GetFileName("*_???????.csv")), FtpWebRequest)

            mRequest.Method = WebRequestMethods.Ftp.ListDirectory
            mRequest.Credentials = New NetworkCredential(Me.UserLogin, Me.UserPassword)
            Dim mResponse As FtpWebResponse = CType(mRequest.GetResponse(), FtpWebResponse)
            Dim mResponseStream As Stream = mResponse.GetResponseStream()
            Dim mResponseStreamReader As New StreamReader(mResponseStream)
            result = mResponseStreamReader.ReadToEnd()
            mResponseStreamReader.Close()
            mResponse.Close()

            ' The listing is split on CRLF, and empty entries are dropped.
            Dim flist() As String = result.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each str As String In flist
                ' Skips "." and "..", and any entry that carries a path part: "sub/A_S000123.csv"
                ' differs from its file name, so only plain names are written into the exchange
                ' folder.
                If Path.GetFileName(str) <> str OrElse str = "." OrElse str = ".." Then Continue For
                ' setting the target file path and name
                Dim ftpWC As FtpWebRequest = Nothing
                Dim mStream As Stream = Nothing
                ' The local file is created, or truncated if it exists, before the request is
                ' made, so a failed download leaves a partial file that the Catch below deletes.
                Dim fsDownLoad As New FileStream(GlobalExchangeFolder & "\" & str, FileMode.Create)
                mResponse = Nothing
                Try
                    ' creating FtpWebRequest instance
                    ftpWC = CType(WebRequest.Create(New Uri("ftp://" & Me.FTPServerAddress & "/" & str)), _
                        FtpWebRequest)
                    ftpWC.Method = WebRequestMethods.Ftp.DownloadFile
                    ftpWC.UseBinary = True
                    ' setting FTP server username and password
                    ftpWC.Credentials = New NetworkCredential(Me.UserLogin, Me.UserPassword)

                    ' getting FTP web response which holds the response stream
                    mResponse = CType(ftpWC.GetResponse(), FtpWebResponse)
                    ' retrieving streaming object
                    mStream = mResponse.GetResponseStream()
                    ' setting buffer size
                    Dim bufferSize As Integer = 2048
                    ' creating buffer (byte array)
                    Dim buffer As Byte() = New Byte(bufferSize - 1) {}
                    ' retrieving file size
                    size = mResponse.ContentLength
                    ' retrieving file data to buffer of streaming object
                    Dim readCount As Integer = mStream.Read(buffer, 0, bufferSize)
                    ' writing buffer content to stream, and looping to download file
                    Do While readCount > 0
                        ' Copies the response in 2048-byte chunks until Read returns 0.
                        fsDownLoad.Write(buffer, 0, readCount)
                        readCount = mStream.Read(buffer, 0, bufferSize)
                    Loop
                    mStream.Close()
                    fsDownLoad.Close()
                    mResponse.Close()
                Catch
                    If mStream IsNot Nothing Then mStream.Close()
                    fsDownLoad.Close()
                    If mResponse IsNot Nothing Then mResponse.Close()
                    File.Delete(GlobalExchangeFolder & "\" & str)
                    Throw
                End Try
                ftpWC = Nothing
                ' The remote file is deleted only after the local copy is complete. If the delete
                ' fails, the next cycle downloads the file again and overwrites the local copy.
                ftpWC = CType(WebRequest.Create("ftp://" & Me.FTPServerAddress & "/" & str), _
                    FtpWebRequest)

                ftpWC.Method = WebRequestMethods.Ftp.DeleteFile


                ' setting FTP server username and password
                ftpWC.Credentials = New NetworkCredential(Me.UserLogin, Me.UserPassword)
                Dim mResponseDel As FtpWebResponse = CType(ftpWC.GetResponse(), FtpWebResponse)
                mResponseDel.Close()
            Next
        End Sub

        ''' <summary>
        ''' Groups local "&lt;prefix&gt;_S??????.csv" operation files and
        ''' "&lt;prefix&gt;_P??????.csv" payment files by the text before the first underscore. It
        ''' feeds every line to one FileProceed, then matches payments, saves, backs up the files
        ''' and reports a count. The method has no Try, so a malformed line throws out of it before
        ''' anything is saved.
        ''' </summary>
        Private Sub ImportOperations()
            Dim ProcessedFilesCount As Integer = 0
            Dim InFiles As String
            Dim DocList As New List(Of String)
            Dim FileList As New List(Of String)

            Dim dsDocList, dsPayList As String()
            ' For "A01_S000123.csv", splitting the file name on '_' gives the prefix "A01".
            dsDocList = IO.Directory.GetFiles(GlobalExchangeFolder, "*_S??????.csv", SearchOption.TopDirectoryOnly)
            Dim SplittedStr() As String
            Dim RemovedDups As New List(Of String)
            If dsDocList.Length > 0 Then
                For Each fileName As String In dsDocList
                    SplittedStr = Path.GetFileName(fileName).Split("_"c)
                    RemovedDups.Add(Replace(Replace(SplittedStr(0), GlobalExchangeFolder, ""), "\", ""))
                Next
            End If
            ' A prefix with several S files appears several times, so it is reduced to one entry
            ' per prefix before the files are read.
            RemovedDups = RemoveDups(RemovedDups)

            Dim fp As FileProceed = New FileProceed(Me.DocumentType, GlobalExchangeFolder, GlobalData.WHPro.config.VATPrice)
            fp.SetTranslation(Me.StrNoDocumentsForImport, Me.StrImported, Me.StrDocuments, Me.StrError, StrNoAccessToFileSystem)

            For Each doc In RemovedDups

                dsDocList = IO.Directory.GetFiles(GlobalExchangeFolder, doc & "_S??????.csv", SearchOption.TopDirectoryOnly)
                dsPayList = IO.Directory.GetFiles(GlobalExchangeFolder, doc & "_P??????.csv", SearchOption.TopDirectoryOnly)
                InFiles = String.Empty
                For Each fileName As String In dsDocList
                    Dim FileLines As String() = File.ReadAllLines(fileName)
                    If FileLines.Length > 0 Then

                        ' The first field of a file's first line, joined to the prefix (for
                        ' example "A01_15"), is registered once as a key with
                        ' AddDatatableTodsOperations before that file's lines are added.
                        Dim tVal As String = FileLines(0)
                        Dim SplittedVal As String() = tVal.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                        fp.AddDatatableTodsOperations(doc & "_" & SplittedVal(0))

                        For Each line As String In FileLines
                            Dim r As String = line
                            ' Splitting with None keeps empty fields in place, so the field
                            ' positions are fixed. A line with fewer than nine fields throws when
                            ' sp(8) is read.
                            Dim sp As String() = r.Split(New String() {";"}, StringSplitOptions.None)
                            Dim CheckStr As String = " "
                            ' Field 13 is optional. It is cut to at most 253 characters, and a
                            ' single space is passed when the line has 13 or fewer fields.
                            If sp.Length > 13 Then CheckStr = Left(sp(13), 253)

                            ' Apostrophes are stripped from field 8. Each line's own first field,
                            ' joined to the prefix, is its key, so lines need not share the first
                            ' line's key.
                            fp.AddDataToOperationsTable(doc & "_" & sp(0), sp(1), sp(2), sp(3), sp(4), sp(5), sp(6), sp(7), Replace(sp(8), "'", ""), False, fileName, String.Empty, CheckStr)
                        Next
                    End If
                Next
                For Each fileName As String In dsPayList
                    Dim FileLines As String() = File.ReadAllLines(fileName)
                    If FileLines.Length > 0 Then
                        Dim tVal As String = FileLines(0)
                        Dim SplittedVal As String() = tVal.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                        fp.AddDatatableTodsPayments(doc & "_" & SplittedVal(0))

                        For Each line As String In FileLines
                            Dim r As String = line
                            ' Here empty fields are dropped, so sp(0) to sp(3) are the first four
                            ' non-empty fields. "7;;100;2" gives only three values, and reading
                            ' sp(3) then throws.
                            Dim sp As String() = r.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                            fp.AddDataToPaymentsTable(doc & "_" & sp(0), sp(1), sp(2), sp(3), fileName)
                        Next
                    End If
                Next
            Next
            ' Runs only after both file lists for every prefix have been loaded, in this order:
            ' payment check, save, then backup.
            fp.CheckForPayments_on_dsOperations()
            fp.SaveOperations()
            fp.BackupFiles()


            ' Builds, for example, "Imported " & 3 & " document(s)".
            If fp.GetDocumentsCount() > 0 Then
                Me.ServerMessage = Me.StrImported & fp.GetDocumentsCount & Me.StrDocuments
            Else
                ServerMessage = Me.StrNoDocumentsForImport
            End If
        End Sub

        ''' <summary>
        ''' Looks the goods record up by ID and returns the VATValue of the record that Find
        ''' selected, or 0 when the search result is anything other than OK.
        ''' </summary>
        Public Shared Function ReturnVatValueByGoodID(ByVal GoodID As Integer) As Double
            If GlobalData.WHPro.goods.Find(CLng(GoodID)) = Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK Then
                Return GlobalData.WHPro.goods.Good.VATValue
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Sorts the list in place and returns the same instance. Walking downward from the end
        ''' lets RemoveAt drop an item without shifting the items still to be compared:
        ''' ["B","A","B"] sorts to ["A","B","B"], and index 2 equals index 1, leaving ["A","B"].
        ''' </summary>
        Private Function RemoveDups(ByVal Source As List(Of String), Optional ByVal MatchCase As Boolean = False) As List(Of String)
            Source.Sort()
            For i = Source.Count - 1 To 1 Step -1
                If Source(i) = Source(i - 1) Then Source.RemoveAt(i)
            Next
            Return Source
        End Function


        ''' <summary>
        ''' Creates IN, OUT, ARCHIVE with its IN and OUT subfolders, and NOT_IMPORTED under the
        ''' exchange folder. A failure only sets the server message, and start-up continues.
        ''' </summary>
        Private Sub CheckFolders()
            Try
                If Not Directory.Exists(GlobalExchangeFolder & "\IN") Then Directory.CreateDirectory(GlobalExchangeFolder & "\IN")
                If Not Directory.Exists(GlobalExchangeFolder & "\OUT") Then Directory.CreateDirectory(GlobalExchangeFolder & "\OUT")
                If Not Directory.Exists(GlobalExchangeFolder & "\ARCHIVE") Then Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE")
                If Not Directory.Exists(GlobalExchangeFolder & "\ARCHIVE\IN") Then Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE\IN")
                If Not Directory.Exists(GlobalExchangeFolder & "\ARCHIVE\OUT") Then Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE\OUT")
                If Not Directory.Exists(GlobalExchangeFolder & "\NOT_IMPORTED") Then Directory.CreateDirectory(GlobalExchangeFolder & "\NOT_IMPORTED")
            Catch ex As Exception
                Me.ServerMessage = Me.StrNoAccessToFileSystem & vbNewLine & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Chooses texts by the parent of the UI culture: "bg-BG" has parent "bg". A neutral
        ''' culture such as "bg" has the invariant culture as its parent, so none of the four checks
        ''' match and every text stays empty.
        ''' </summary>
        Private Sub Translate()
            Dim flag = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg"
            If flag Then
                StrImported = "Импортиран(и) "
                StrDocuments = " документ(а)"
                StrNoDocumentsForImport = "Няма налични документи за импорт"
                StrError = "Възникнала е грешка: "
                StrUploadNomenclature = "Изпращане на номенклатура..."
                StrNoAccessToFileSystem = "Отказан достъп до файловата система"
            End If
            flag = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en"
            If flag Then
                StrImported = "Imported "
                StrDocuments = " document(s)"
                StrNoDocumentsForImport = "There are no documents available for import "
                StrError = "Error: "
                StrUploadNomenclature = "Uploading nomenclature..."
                StrNoAccessToFileSystem = "Denied access to the file system"
            End If
            flag = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru"
            If flag Then
                StrImported = "Импортирован(ы) "
                StrDocuments = " документ(а)"
                StrNoDocumentsForImport = "Не найдены документы для импорта"
                StrError = "Ошибка: "
                StrUploadNomenclature = "Отправка номенклатуры..."
                StrNoAccessToFileSystem = "Отказан доступ к файловой системе"
            End If
            flag = System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro"
            If flag Then
                StrImported = "Importate "
                StrDocuments = " document(e)"
                StrNoDocumentsForImport = "Nu există documente disponibile pentru import"
                StrError = "Eroare: "
                StrUploadNomenclature = "Nomenclatura încărcarea..."
                StrNoAccessToFileSystem = "Refuzat accesul la sistemul de fișiere"
            End If

        End Sub

        ''' <summary>
        ''' Runs only when not already started. Data initialisation comes before any query, and
        ''' Translate runs before CheckFolders so a folder error is reported in the chosen language.
        ''' Any exception is logged and the server is stopped; Started is already True at that
        ''' point, so StopWorking goes through.
        ''' </summary>
        Public Overrides Sub StartWorking()
            MyBase.StartWorking()
            Try
                If Not Started Then
                    GlobalData.WHProInit(True)
                    Started = True
                    Translate()
                    CheckFolders()

                    ' Automatic mode performs one full cycle right away, without the timer, then
                    ' stops. Finished is assigned after StopWorking, so it is the state left
                    ' behind.
                    If StartTypeSendData = StartTypes.Automatic Then
                        myTimer.Stop()
                        ExportFiles()
                        UploadDownloadFiles()
                        ImportOperations()
                        Me.StopWorking()
                        Me.ServerActiveState = JalreTia.ServerActiveState.Finished
                        Return
                    Else
                        ' Interval mode converts minutes to milliseconds: 5 gives 300000. The
                        ' scheduled modes poll every 500 ms so the per-second comparisons in the
                        ' tick cannot miss the target second.
                        myTimer.Interval = If(StartTypeSendData = StartTypes.Interval, (SendDataInterval * 60000), 500)
                        myTimer.Enabled = True
                        myTimer.Start()
                        Logger.RegisterMessage(Me, "Started")
                        ServerActiveState = JalreTia.ServerActiveState.Active
                    End If
                End If
            Catch ex As Exception
                Logger.RegisterMessage(Me, ex)
                Me.StopWorking()
            End Try

            GC.Collect()
        End Sub

        ''' <summary>
        ''' Guarded by Started, so a second call does nothing. The timer is stopped before the base
        ''' class is told to stop.
        ''' </summary>
        Public Overrides Sub StopWorking()
            Try
                If Started Then
                    Started = False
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


        ''' <summary>
        ''' Returns the fixed server name, which is also the key used for this server's
        ''' translations.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ImportExportAndroid.SERVER_TYPE_NAME
        End Function
    End Class
End Namespace
