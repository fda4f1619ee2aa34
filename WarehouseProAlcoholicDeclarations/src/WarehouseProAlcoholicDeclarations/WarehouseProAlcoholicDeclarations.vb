' Runs an alcohol declaration window as a host-managed server that needs an MS SQL database.
' StartWorking marks the server started, copies the bundled report templates into a Documents
' folder, rejects any other database type, and creates the ObjectsAlko table if it is missing. It
' then opens the Main form with the exchange folder and database type. Closing that form calls
' StopWorking, which disposes the form and resets the started state, so the window and the server
' share one lifetime.
Imports System.Data.OleDb
Imports JalreTia
Imports JalreTia.Managers
Imports JalreTia.GlobalData
Imports System.IO

Namespace WarehouseProAlcoholicDeclarations


    Public Class WarehouseProAlcoholicDeclarations
        Inherits DeviceServer

        ''' <summary>
        ''' Returned by ToString and used as the title of the database-type error box.
        ''' </summary>
        Public Const SERVER_TYPE_NAME As String = "Aлкогольные декларации"
        ''' <summary>
        ''' Replaced by a fresh form on each start and set to Nothing on stop, so it is only valid
        ''' between the two.
        ''' </summary>
        Private Main As New Main
        ''' <summary>
        ''' ds is reused for each query in StartWorking, and each result replaces the one before it.
        ''' </summary>
        Public ds, ds1 As New DataSet
        Public Rebuildtype As String = ""
        Public rrows As Integer = 0
        Private WithEvents myTimer As New System.Timers.Timer

#Region "Declarations"
        Private Shared defString As System.Text.Encoding
#End Region

        ''' <summary>
        ''' Sets the inherited option flags to True or False and fixes the interface, culture,
        ''' database setup and file types before any start.
        ''' </summary>
        Public Sub New()
            _AutoStart = True
            _Enabled = True
            _Interface = True
            _Prefix = True
            _ServerId = True
            _ServerName = True
            _ServerType = True
            _Started = True
            _StartTypeSendData = False
            _StartTypeGetData = False
            _TimeToGetData = False
            _TimeToSendData = False
            _SendDataInterval = False
            _GetDataInterval = False
            _GlobalExchangeFolder = True
            _HTTPAddress = True
            _GoodsGroupList = False
            _UserLogin = False
            _UserPassword = False
            _OnlyTimeToGetData = False
            _OnlyTimeToSendData = False
            LicenseRequired = True
            _MIPrice = False
            _ServerObject = False
            _UsePricesWithVAT = False
            _ImageFolder = False
            _StartDate = False
            _EndDate = False
            _FileType = False
            _AlternativeUnload = False
            _StringOption0 = False

            ' Only the window interface is offered.
            SupportedInterfaces = New List(Of Interfaces) From
        {
            Interfaces.Window
        }

            MyBase.SetCulture()
            WHProInit(True)
            ' Stores the full display name of this assembly, including name, version and culture,
            ' not only the version number.
            AssemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

            ' Only xml is listed as a supported file type.
            FileTypes = New List(Of FileTypes) From
        {
            JalreTia.FileTypes.xml
        }

        End Sub


        ''' <summary>
        ''' Copies each embedded report template into a Documents folder under the installation
        ''' directory, creating the folder when needed. A file that already exists is never
        ''' overwritten, so edited templates survive a restart.
        ''' </summary>
        Private Sub CheckForDocuments()

            Dim path As String = ""

            Try

                ' The Program Files location is checked first, and Program Files (x86) only when
                ' it is absent.
                If Directory.Exists("C:\Program Files\Telbebex\Utility Center\") Then
                    If Not Directory.Exists("C:\Program Files\Telbebex\Utility Center\Documents") Then
                        Directory.CreateDirectory("C:\Program Files\Telbebex\Utility Center\Documents")
                    End If
                    path = "C:\Program Files\Telbebex\Utility Center\Documents"

                ElseIf Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\") Then
                    If Not Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\Documents") Then
                        Directory.CreateDirectory("C:\Program files (x86)\Telbebex\Utility Center\Documents")
                    End If
                    path = "C:\Program files (x86)\Telbebex\Utility Center\Documents"

                Else

                    ' Neither location exists, so path is still empty and nothing is written.
                    If path = "" Then
                        Exit Sub
                    End If

                End If

                ' Each template is written only if missing. On an IO failure the files written
                ' before it stay, and the rest are skipped.
                If Not File.Exists(path & "\Declar11Page1.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar11Page1
                    File.WriteAllBytes(path & "\Declar11Page1.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar11Page11.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar11Page11
                    File.WriteAllBytes(path & "\Declar11Page11.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar11Page2.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar11Page2
                    File.WriteAllBytes(path & "\Declar11Page2.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar11Page3.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar11Page3
                    File.WriteAllBytes(path & "\Declar11Page3.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar12Page1.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar12Page1
                    File.WriteAllBytes(path & "\Declar12Page1.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar12Page11.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar12Page11
                    File.WriteAllBytes(path & "\Declar12Page11.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar12Page2.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar12Page2
                    File.WriteAllBytes(path & "\Declar12Page2.rpt", bytes)
                End If

                If Not File.Exists(path & "\Declar12Page3.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclar12Page3
                    File.WriteAllBytes(path & "\Declar12Page3.rpt", bytes)
                End If

                If Not File.Exists(path & "\DeclarJournal.rpt") Then
                    Dim bytes() As Byte = My.Resources.RptDeclarJournal
                    File.WriteAllBytes(path & "\DeclarJournal.rpt", bytes)
                End If

            Catch ex As Exception
                ' The error is reported through ServerMessage rather than thrown, so StartWorking
                ' continues after a failed copy.
                ServerMessage = "Отказан доступ к файловой системе" & vbNewLine & ex.Message
            End Try

        End Sub

#Region "StartWorking"
        ''' <summary>
        ''' Starts the server
        ''' </summary>
        Public Overrides Sub StartWorking()
            ' The base start runs before the Started check, so it runs even when the server is
            ' already started.
            MyBase.StartWorking()
            Try
                If Not Started Then
                    Started = True
                    ' Runs again here as well as in the constructor, so the database layer is set
                    ' up anew on each start.
                    WHProInit(True)

                    CheckForDocuments()

                    Logger.RegisterMessage(Me, "Started")

                    Dim tp As Integer = 0
                    ServerActiveState = ServerActiveState.Running
                    Dim dbt As Integer = 0
                    dbt = WHPro.dbApp.DatabaseType
                    ds = WHPro.dbApp.ExecuteDataset("SELECT [Value] FROM configuration  WHERE [Key]='configkey23'  AND UserId=-1  ORDER BY ID DESC")
                    For Each drr As DataRow In ds.Tables(0).Rows
                        tp = drr(0).ToString
                    Next
                    ds = Nothing

                    ' Only DatabaseType 1 is accepted. Any other value shows the error and stops
                    ' the server before any table is touched.
                    If dbt <> 1 Then
                        MsgBox("Для создания Алкогольной декларации обязательно использование базы данных MS SQL", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, SERVER_TYPE_NAME)
                        StopWorking()
                        Exit Sub
                    End If

                    Dim r As String = ""

                    ' On the first pass a missing table makes the count query throw, r stays empty
                    ' and the table is created. The next pass then returns a count such as "0",
                    ' which ends the loop. With an existing table the loop runs once.
                    Do
                        r = ""
                        Try
                            ds = WHPro.dbApp.ExecuteDataset("select count(id) from ObjectsAlko")
                            r = ds.Tables(0).Rows(0).Item(0).ToString
                        Catch ex As Exception
                            r = ""
                        End Try

                        If r = "" Then
                            If dbt = 0 Then
                                WHPro.dbApp.ExecuteNonQuery("CREATE TABLE [ObjectsAlko]([ID] AUTOINCREMENT CONSTRAINT ID PRIMARY KEY,ObjectID short ,Address Text(511),KPP text(255))")
                            End If
                            ' Because of the check above, dbt is always 1 here, so the SQL Server
                            ' form of the table is the one created.
                            If dbt = 1 Then
                                WHPro.dbApp.ExecuteNonQuery("CREATE TABLE [dbo].[ObjectsAlko]([ID] [int] IDENTITY(1,1) NOT NULL,[ObjectID] [int] NOT NULL,[Address] [nvarchar](511) NOT NULL,[KPP] [nvarchar](255) NOT NULL) ON [PRIMARY]")
                            End If


                        End If
                    Loop Until Not r = ""

                    ' A new form is built on each start because StopWorking disposes the previous
                    ' one.
                    Main = New Main
                    Main.ExportFolder = GlobalExchangeFolder
                    Main.DatabaseType = dbt


                    ' Closing the window stops the server, so the user ends the session by closing
                    ' the form.
                    AddHandler Main.FormClosed, AddressOf StopWorking


                    Main.Show()

                End If
            Catch ex As Exception
                ' StopWorking runs its cleanup here because Started is already True, and then
                ' Started is cleared again.
                Logger.RegisterMessage(Me, ex)
                StopWorking()
                Started = False
            End Try
            GC.Collect()
        End Sub

#End Region

#Region "StopWorking"
        ''' <summary>
        ''' Stops the server
        ''' </summary>
        Public Overrides Sub StopWorking()

            Try
                ' Runs only while Started is set, also after a start that failed part-way; a repeated
                ' call, such as the one from FormClosed after an explicit stop, does nothing.
                If Started Then
                    ' The form is disposed before the base stop and the state change, so the
                    ' window is gone by the time Stopped is logged.
                    If Main IsNot Nothing Then Main.Dispose()
                    Main = Nothing
                    Started = False
                    GC.Collect()
                    MyBase.StopWorking()
                    Logger.RegisterMessage(Me, "Stopped")
                    ServerActiveState = ServerActiveState.Stopped

                End If

            Catch ex As Exception
                Logger.RegisterMessage(Me, ex)
            End Try

            GC.Collect()

        End Sub
#End Region

#Region "ToString"
        ''' <summary>
        ''' Gives the host the same display name as SERVER_TYPE_NAME.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return SERVER_TYPE_NAME
        End Function
#End Region

    End Class
End Namespace
