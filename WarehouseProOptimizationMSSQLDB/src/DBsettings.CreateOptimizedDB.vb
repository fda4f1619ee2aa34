Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the database named in TextBox1 on Server using Login and Password. SrvVer chooses
    ''' the script set: 10, 11 or 12 use the first branch, 9 the second.
    ''' </summary>
    Function CreateOptimizedDB()
        ' Server versions 10, 11 and 12. Besides the shared tables, this branch sets
        ' COMPATIBILITY_LEVEL, enables full-text when installed, sets HONOR_BROKER_PRIORITY and
        ' turns on vardecimal storage.
        If SrvVer = 10 Or SrvVer = 11 Or SrvVer = 12 Then 'Sql server ver 2008 / 2012/ 2014
            ' Path starts empty so CreateDB still has a value if the registry query returns no
            ' row.
            Dim Path As String
            Path = ""

            ' The catalog is master because both the registry read and CREATE DATABASE run there,
            ' and the target database does not exist yet.
            Dim SrvConnectionMaster As New SqlClient.SqlConnection("Data Source=" + Server + ";Initial Catalog=master;Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            ' The command is tied to SrvConnectionMaster while that connection is still closed; a
            ' SqlCommand can be built on a closed connection and run once it is opened. The same
            ' connection object later builds commandcreate and SrvCommandSettings, so all three
            ' run against the master catalog named in this connection string. Server, Login and
            ' Password are read at this point, so changing them afterwards has no effect on this
            ' call.
            Dim PathCommand As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' xp_instance_regread reads the instance's SQLDataRoot value from the registry. The
            ' query appends \Data\ so the result ends in a backslash and file names can be added
            ' directly. The login must be allowed to run that procedure in master.
            PathCommand.CommandText = "DECLARE @retvalue int, @data_dir varchar(500) EXECUTE @retvalue = master.dbo.xp_instance_regread 'HKEY_LOCAL_MACHINE', 'SOFTWARE\Microsoft\MSSQLServer\Setup','SQLDataRoot', @param = @data_dir OUTPUT Select @data_dir+'\Data\'"
            ' Open sits outside the Try on purpose. If it throws, because the server is
            ' unreachable or the login is refused, nothing is open yet and there is nothing for
            ' the Finally to close. The exception leaves the function before dbName is read,
            ' NewDBName is set or any progress is reported.
            SrvConnectionMaster.Open()
            ' The Try has no Catch, so a failure while reading the path is not handled here. The
            ' Finally closes the connection and the exception goes on to the caller. Nothing has
            ' been created on the server at this stage, so a failure here leaves the server
            ' unchanged.
            Try
                ' ExecuteReader runs the whole batch and gives back its result set. The DECLARE
                ' and EXECUTE parts only fill @data_dir, and the final Select produces the one
                ' column read below. If the login may not run xp_instance_regread, the error
                ' surfaces here as a SqlException and the Finally closes the connection.
                Dim PathReader As SqlClient.SqlDataReader = PathCommand.ExecuteReader
                ' The query yields at most one row. If none comes back, Path stays empty and the file
                ' names in CreateDB carry no directory.
                Do While PathReader.Read
                    ' If the registry value is absent, @data_dir+'\Data\' is NULL under the
                    ' CONCAT_NULL_YIELDS_NULL ON that SqlClient sessions use, and GetString throws on
                    ' a NULL column.
                    Path = PathReader.GetString(0)
                Loop
                ' The reader is closed before the connection so SrvConnectionMaster can be reopened
                ' for CreateDB.
                PathReader.Close()
            Finally
                ' Closing the connection here also ends any use of PathReader. If GetString threw
                ' before PathReader.Close ran, the reader is still left unusable once this line
                ' runs. After this the connection is closed until commandcreate reopens it.
                ' Between those points the function only builds strings in memory and makes no
                ' server calls.
                SrvConnectionMaster.Close()
            End Try

            ' The name is used exactly as typed; no trimming is done.
            Dim dbName As String = TextBox1.Text.ToString
            ' The name is pasted into [..] identifiers and N'..' literals throughout the scripts.
            ' A ] would end a bracketed name and a ' would end a literal, so these characters, and
            ' ;, are refused before anything reaches the server.
            If dbName.IndexOfAny(New Char() {"]"c, "'"c, ";"c}) >= 0 Then
                ' The check runs after the path query, so a rejected name still costs one round
                ' trip to the server. It runs before NewDBName is set and before any progress is
                ' reported, so both keep their earlier values. For example, Shop's fails on the
                ' apostrophe and Main;Store fails on the semicolon. Spaces, dots and an opening
                ' bracket pass. They stay inside the brackets and literals and go unchanged into
                ' the connection string built for asp_reindex. In that connection string a
                ' semicolon would start a new keyword, which is another place where refusing it
                ' matters.
                Throw New ArgumentException("The database name contains characters that are not allowed.")
            End If
            ' NewDBName is set before any server work, so it holds the name even if a later step
            ' throws.
            NewDBName = dbName
            ' This function reports progress 5, 10, 20, 25 and 30, and never reports beyond 30.
            OptimizeAll.ReportProgress(5)

            ' Creates the database with a primary .mdf, one .ndf per filegroup, and a log. These
            ' filegroup names are the targets of every ON [..] clause in the later scripts, so
            ' renaming one here means renaming it there as well.
            Dim CreateDB As String = "USE [master]" & vbCrLf & "/****** Object:  Database [" & dbName & "]    Script Date: 09/03/2012 21:45:29 ******/" & vbCrLf &
            "CREATE DATABASE [" & dbName & "] ON  PRIMARY " & vbCrLf &
            "( NAME = N'" & dbName & "', FILENAME = N'" + Path + dbName + "_new" & ".mdf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Cashbook] " & vbCrLf &
            "( NAME = N'" & dbName & "_cashbook', FILENAME = N'" + Path + dbName + "_cashbook" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Documents] " & vbCrLf &
            "( NAME = N'" & dbName & "_documents', FILENAME = N'" + Path + dbName + "_documents" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Ecrreceipts] " & vbCrLf &
            "( NAME = N'" & dbName & "_Ecrreceipts', FILENAME = N'" + Path + dbName + "_Ecrreceipts" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Goods] " & vbCrLf &
            "( NAME = N'" & dbName & "_Goods', FILENAME = N'" + Path + dbName + "_Goods" & ".ndf' , SIZE = 20480KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Indexes] " & vbCrLf &
            "( NAME = N'" & dbName & "_Indexes', FILENAME = N'" + Path + dbName + "_Indexes" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Operations] " & vbCrLf &
            "( NAME = N'" & dbName & "_operations', FILENAME = N'" + Path + dbName + "_operations" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Payments] " & vbCrLf &
            "( NAME = N'" & dbName & "_payments', FILENAME = N'" + Path + dbName + "_payments" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Store] " & vbCrLf &
            "( NAME = N'" & dbName & "_Store', FILENAME = N'" + Path + dbName + "_Store" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB )" & vbCrLf &
            " LOG ON " & vbCrLf &
            "( NAME = N'" & dbName & "_log', FILENAME = N'" + Path + dbName + "_log" & ".LDF' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 10%)"

            ' The ANSI_NULLS, ANSI_PADDING, ANSI_WARNINGS, CONCAT_NULL_YIELDS_NULL and
            ' QUOTED_IDENTIFIER OFF values are only database defaults. SqlClient connections turn
            ' these on for each session, which overrides them.
            Dim CreateDB_Options As String = "ALTER DATABASE [" & dbName & "] SET COMPATIBILITY_LEVEL = 100" & vbCrLf &
            "IF (1 = FULLTEXTSERVICEPROPERTY('IsFullTextInstalled'))" & vbCrLf &
            "begin" & vbCrLf &
            "EXEC [" & dbName & "].[dbo].[sp_fulltext_database] @action = 'enable'" & vbCrLf &
            "end" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_NULL_DEFAULT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_NULLS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_PADDING OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_WARNINGS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ARITHABORT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_CLOSE OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_CREATE_STATISTICS ON" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_SHRINK OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_UPDATE_STATISTICS ON" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CURSOR_CLOSE_ON_COMMIT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CURSOR_DEFAULT  GLOBAL" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET NUMERIC_ROUNDABORT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET QUOTED_IDENTIFIER OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET RECURSIVE_TRIGGERS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DISABLE_BROKER" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_UPDATE_STATISTICS_ASYNC OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DATE_CORRELATION_OPTIMIZATION OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET TRUSTWORTHY OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET HONOR_BROKER_PRIORITY OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ALLOW_SNAPSHOT_ISOLATION OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET PARAMETERIZATION SIMPLE" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET READ_COMMITTED_SNAPSHOT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET READ_WRITE" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET RECOVERY FULL" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET MULTI_USER" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET PAGE_VERIFY TORN_PAGE_DETECTION" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DB_CHAINING OFF" & vbCrLf &
            "EXEC sys.sp_db_vardecimal_storage_format N'" & dbName & "', N'ON'" & vbCrLf &
            "USE [" & dbName & "]" & vbCrLf &
            "/****** Object:  Table [dbo].[VATGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[VATGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[VATValue] [float] NULL," & vbCrLf &
            " CONSTRAINT [PK_VATGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_VATGroups] ON [dbo].[VATGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[UsersSecurity]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[UsersSecurity](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[ControlName] [nvarchar](100) NULL," & vbCrLf &
            "	[State] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_UsersSecurity] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_UsersSecurity] ON [dbo].[UsersSecurity] " & vbCrLf &
            "(" & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[ControlName] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[UsersGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[UsersGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_UsersGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_UsersGroups] ON [dbo].[UsersGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Users]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Users](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Password] [nvarchar](50) NULL," & vbCrLf &
            "	[UserLevel] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            "	[CardNumber] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Users] ON [dbo].[Users] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Transformations]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Transformations](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[RootOperType] [int] NOT NULL," & vbCrLf &
            "	[RootAcct] [int] NOT NULL," & vbCrLf &
            "	[FromOperType] [int] NOT NULL," & vbCrLf &
            "	[FromAcct] [int] NOT NULL," & vbCrLf &
            "	[ToOperType] [int] NOT NULL," & vbCrLf &
            "	[ToAcct] [int] NOT NULL," & vbCrLf &
            "	[UserID] [int] NOT NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Transformations] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Transformations] ON [dbo].[Transformations] " & vbCrLf &
            "(" & vbCrLf &
            "	[RootOperType] ASC," & vbCrLf &
            "	[RootAcct] ASC," & vbCrLf &
            "	[FromOperType] ASC," & vbCrLf &
            "	[FromAcct] ASC," & vbCrLf &
            "	[ToOperType] ASC," & vbCrLf &
            "	[ToAcct] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[System]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[System](" & vbCrLf &
            "	[Version] [nvarchar](20) NOT NULL," & vbCrLf &
            "	[ProductID] [smallint] NULL," & vbCrLf &
            "	[LastBackup] [smalldatetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_System] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[Version] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Store]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Store](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[GoodID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Price] [float] NULL," & vbCrLf &
            "	[Lot] [nvarchar](250) NULL," & vbCrLf &
            "	[LotID] [int] NULL," & vbCrLf &
            "	[LotOrder] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Store] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Store]" & vbCrLf &
            ") ON [Store]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_Goodid] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[GoodID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_Lot] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[Lot] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_LotID] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[LotID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_ObjectID] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[ObjectID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "/****** Object:  Table [dbo].[Registration]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Registration](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Company] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL] [nvarchar](255) NULL," & vbCrLf &
            "	[City] [nvarchar](255) NULL," & vbCrLf &
            "	[Address] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone] [nvarchar](255) NULL," & vbCrLf &
            "	[Fax] [nvarchar](255) NULL," & vbCrLf &
            "	[eMail] [nvarchar](255) NULL," & vbCrLf &
            "	[TaxNo] [nvarchar](255) NULL," & vbCrLf &
            "	[Bulstat] [nvarchar](255) NULL," & vbCrLf &
            "	[BankName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[IsDefault] [int] NULL," & vbCrLf &
            "	[Note1] [nvarchar](255) NULL," & vbCrLf &
            "	[Note2] [nvarchar](255) NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Registration] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Registration] ON [dbo].[Registration] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Company] ASC," & vbCrLf &
            "	[MOL] ASC," & vbCrLf &
            "	[TaxNo] ASC," & vbCrLf &
            "	[Bulstat] ASC," & vbCrLf &
            "	[BankCode] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[PriceRules]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PriceRules](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Formula] [nvarchar](1000) NULL," & vbCrLf &
            "	[Enabled] [int] NULL," & vbCrLf &
            "	[Priority] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_PriceRules] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[PaymentTypes]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PaymentTypes](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[PaymentMethod] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_PaymentTypes] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_PaymentTypes] ON [dbo].[PaymentTypes] " & vbCrLf &
            "(" & vbCrLf &
            "	[PaymentMethod] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Payments]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Payments](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Acct] [int] NULL," & vbCrLf &
            "	[OperType] [int] NULL," & vbCrLf &
            "	[PartnerID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Mode] [int] NULL," & vbCrLf &
            "	[Sign] [int] NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[Type] [int] NULL," & vbCrLf &
            "	[TransactionNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[EndDate] [smalldatetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Payments] PRIMARY KEY CLUSTERED" & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Payments]" & vbCrLf &
            ") ON [Payments]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Combined] ON [dbo].[Payments]   " & vbCrLf &
            "(  " & vbCrLf &
            "	[OperType] ASC,  " & vbCrLf &
            "	[PartnerID] ASC,  " & vbCrLf &
            "	[ObjectID] ASC  " & vbCrLf &
            ")  " & vbCrLf &
            "INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]  " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Date] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[Date] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_EndDate] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[EndDate] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Objectid_UserID_Mode] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[ObjectID] ASC," & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[Mode] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Opertype] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_PartnerID] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[PartnerID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[PartnersGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PartnersGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_PartnersGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf

            ' This piece opens with the index on PartnersGroups, a table created at the end of
            ' CreateDB_Options, so it cannot run before that piece.
            Dim newDB2 As String = "CREATE NONCLUSTERED INDEX [IX_PartnersGroups] ON [dbo].[PartnersGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Partners]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Partners](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Company] [nvarchar](255) NULL," & vbCrLf &
            "	[Company2] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL2] [nvarchar](255) NULL," & vbCrLf &
            "	[City] [nvarchar](255) NULL," & vbCrLf &
            "	[City2] [nvarchar](255) NULL," & vbCrLf &
            "	[Address] [nvarchar](255) NULL," & vbCrLf &
            "	[Address2] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone2] [nvarchar](255) NULL," & vbCrLf &
            "	[Fax] [nvarchar](255) NULL," & vbCrLf &
            "	[eMail] [nvarchar](255) NULL," & vbCrLf &
            "	[TaxNo] [nvarchar](255) NULL," & vbCrLf &
            "	[Bulstat] [nvarchar](255) NULL," & vbCrLf &
            "	[BankName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[PriceGroup] [int] NULL," & vbCrLf &
            "	[Discount] [float] NULL," & vbCrLf &
            "	[Type] [smallint] NULL," & vbCrLf &
            "	[IsVeryUsed] [smallint] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            "	[CardNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[Note1] [nvarchar](255) NULL," & vbCrLf &
            "	[Note2] [nvarchar](255) NULL," & vbCrLf &
            "	[PaymentDays] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Partners] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Partners] ON [dbo].[Partners] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[MOL] ASC," & vbCrLf &
            "	[TaxNo] ASC," & vbCrLf &
            "	[Bulstat] ASC," & vbCrLf &
            "	[BankCode] ASC," & vbCrLf &
            "	[BankVATCode] ASC," & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Partners_Company] ON [dbo].[Partners] " & vbCrLf &
            "(" & vbCrLf &
            "	[Company] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[OperationType]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[OperationType](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[BG] [nvarchar](255) NULL," & vbCrLf &
            "	[EN] [nvarchar](255) NULL," & vbCrLf &
            "	[DE] [nvarchar](255) NULL," & vbCrLf &
            "	[RU] [nvarchar](255) NULL," & vbCrLf &
            "	[TR] [nvarchar](255) NULL," & vbCrLf &
            "	[SQ] [nvarchar](255) NULL," & vbCrLf &
            "	[SR] [nvarchar](255) NULL," & vbCrLf &
            "	[RO] [nvarchar](255) NULL," & vbCrLf &
            "	[GR] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_OperationType] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Operations]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Operations](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[OperType] [int] NULL," & vbCrLf &
            "	[Acct] [int] NULL," & vbCrLf &
            "	[GoodID] [int] NULL," & vbCrLf &
            "	[PartnerID] [int] NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[OperatorID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Sign] [int] NULL," & vbCrLf &
            "	[PriceIn] [float] NULL," & vbCrLf &
            "	[PriceOut] [float] NULL," & vbCrLf &
            "	[VATIn] [float] NULL," & vbCrLf &
            "	[VATOut] [float] NULL," & vbCrLf &
            "	[Discount] [float] NULL," & vbCrLf &
            "	[CurrencyID] [int] NULL," & vbCrLf &
            "	[CurrencyRate] [float] NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[Lot] [nvarchar](50) NULL," & vbCrLf &
            "	[LotID] [int] NULL," & vbCrLf &
            "	[Note] [nvarchar](255) NULL," & vbCrLf &
            "	[SrcDocID] [int] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Operations] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Operations]" & vbCrLf &
            ") ON [Operations]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Date] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[Date] ASC" & vbCrLf &
            ") INCLUDE ( [GoodID],[ObjectID],[Qtty],[Sign]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Lot] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[Lot] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_LotID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[LotID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_OperatorID_SrcDocID_UserID_CurrencyID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperatorID] ASC," & vbCrLf &
            "	[CurrencyID] ASC," & vbCrLf &
            "	[SrcDocID] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Opertype] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Get_Next_Acct] ON [dbo].[Operations]  " & vbCrLf &
            "( " & vbCrLf &
            "	[ObjectID] ASC, " & vbCrLf &
            "	[OperType] ASC " & vbCrLf &
            ") " & vbCrLf &
            "INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Partner_Price_Get] ON [dbo].[Operations]   " & vbCrLf &
            "(  " & vbCrLf &
            "	[Date] DESC,  " & vbCrLf &
            "	[ID] DESC,  " & vbCrLf &
            "	[GoodID] ASC,  " & vbCrLf &
            "	[PartnerID] ASC,  " & vbCrLf &
            "	[OperType] ASC  " & vbCrLf &
            ")  " & vbCrLf &
            "INCLUDE ( [PriceOut]) WITH (SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [Indexes]  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat1] ON [dbo].[Operations]([OperType], [PartnerID], [GoodID], [Date], [ID])  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat2] ON [dbo].[Operations]([PartnerID], [GoodID])  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat3] ON [dbo].[Operations]([Date], [GoodID], [PartnerID])  " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_Goodid] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[GoodID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_ObjectID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[ObjectID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_PartnerID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[PartnerID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_LastSalePrice] ON [dbo].[Operations]" & vbCrLf &
            "([GoodID],[PartnerID],[OperType]) INCLUDE([ID], [PriceOut], [Date]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON)  ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[ObjectsGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[ObjectsGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_ObjectsGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ObjectsGroups] ON [dbo].[ObjectsGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Objects]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf

            ' This piece starts mid-definition: the SET lines for Objects close newDB2, and this
            ' piece opens with its CREATE TABLE.
            Dim newDB3 As String = "CREATE TABLE [dbo].[Objects](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[PriceGroup] [int] NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Objects] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Objects] ON [dbo].[Objects] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[NextAcct]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[NextAcct](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[NextAcct] [nvarchar](50) NOT NULL," & vbCrLf &
            " CONSTRAINT [PK_NextAcct] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[NextAcct] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Network]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Network](" & vbCrLf &
            "	[Num] [int] NOT NULL," & vbCrLf &
            "	[Counter] [int] NOT NULL," & vbCrLf &
            " CONSTRAINT [PK_Network] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[Num] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Lots]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Lots](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[SerialNo] [nvarchar](255) NULL," & vbCrLf &
            "	[EndDate] [smalldatetime] NULL," & vbCrLf &
            "	[ProductionDate] [smalldatetime] NULL," & vbCrLf &
            "	[Location] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_Lots] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Lots] ON [dbo].[Lots] " & vbCrLf &
            "(" & vbCrLf &
            "	[SerialNo] ASC," & vbCrLf &
            "	[EndDate] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[InternalLog]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[InternalLog](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Message] [nvarchar](3000) NULL," & vbCrLf &
            " CONSTRAINT [PK_InternalLog] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[GoodsGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[GoodsGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_GoodsGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_GoodsGroups] ON [dbo].[GoodsGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Goods]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Goods](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode1] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode2] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode3] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog1] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog2] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog3] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[Measure1] [nvarchar](255) NULL," & vbCrLf &
            "	[Measure2] [nvarchar](255) NULL," & vbCrLf &
            "	[Ratio] [float] NULL," & vbCrLf &
            "	[PriceIn] [float] NULL," & vbCrLf &
            "	[PriceOut1] [float] NULL," & vbCrLf &
            "	[PriceOut2] [float] NULL," & vbCrLf &
            "	[PriceOut3] [float] NULL," & vbCrLf &
            "	[PriceOut4] [float] NULL," & vbCrLf &
            "	[PriceOut5] [float] NULL," & vbCrLf &
            "	[PriceOut6] [float] NULL," & vbCrLf &
            "	[PriceOut7] [float] NULL," & vbCrLf &
            "	[PriceOut8] [float] NULL," & vbCrLf &
            "	[PriceOut9] [float] NULL," & vbCrLf &
            "	[PriceOut10] [float] NULL," & vbCrLf &
            "	[MinQtty] [float] NULL," & vbCrLf &
            "	[NormalQtty] [float] NULL," & vbCrLf &
            "	[Description] [nvarchar](255) NULL," & vbCrLf &
            "	[Type] [int] NULL," & vbCrLf &
            "	[IsRecipe] [int] NULL," & vbCrLf &
            "	[TaxGroup] [int] NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Goods] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Goods]" & vbCrLf &
            ") ON [Goods]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode1] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode1] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode2] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode2] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode3] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode3] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog1] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog1] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog2] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog2] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog3] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog3] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Code] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Name] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Name] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Name2_GroupID] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Name2] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[ECRReceipts]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf

            ' The last two indexes in this piece belong to Operations and Goods, not to the tables
            ' around them. They need both tables to exist already from newDB2 and newDB3.
            Dim newDB4 As String = "CREATE TABLE [dbo].[ECRReceipts](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[OperType] [int] NOT NULL," & vbCrLf &
            "	[Acct] [int] NOT NULL," & vbCrLf &
            "	[ReceiptID] [int] NOT NULL," & vbCrLf &
            "	[ReceiptDate] [datetime] NULL," & vbCrLf &
            "	[ReceiptType] [int] NOT NULL," & vbCrLf &
            "	[ECRID] [nvarchar](255) NULL," & vbCrLf &
            "	[Description] [nvarchar](255) NULL," & vbCrLf &
            "	[Total] [float] NULL," & vbCrLf &
            "	[UserID] [int] NOT NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_ECRReceipts] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Ecrreceipts]" & vbCrLf &
            ") ON [Ecrreceipts]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_acct] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[Acct] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ECRID] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[ECRID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_Opertype] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptID] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[ReceiptID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptType] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[ReceiptType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_UserID] ON [dbo].[ECRReceipts] " & vbCrLf &
            "(" & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Documents]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Documents](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Acct] [int] NULL," & vbCrLf &
            "	[InvoiceNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[OperType] [smallint] NULL," & vbCrLf &
            "	[InvoiceDate] [smalldatetime] NULL," & vbCrLf &
            "	[DocumentType] [smallint] NULL," & vbCrLf &
            "	[ExternalInvoiceDate] [smalldatetime] NULL," & vbCrLf &
            "	[ExternalInvoiceNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[PaymentType] [smallint] NULL," & vbCrLf &
            "	[Recipient] [nvarchar](255) NULL," & vbCrLf &
            "	[EGN] [nvarchar](50) NULL," & vbCrLf &
            "	[Provider] [nvarchar](255) NULL," & vbCrLf &
            "	[TaxDate] [smalldatetime] NULL," & vbCrLf &
            "	[Reason] [nvarchar](255) NULL," & vbCrLf &
            "	[Description] [nvarchar](255) NULL," & vbCrLf &
            "	[Place] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_Documents] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Documents]" & vbCrLf &
            ") ON [Documents]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Documents_Acct] ON [dbo].[Documents] " & vbCrLf &
            "(" & vbCrLf &
            "	[Acct] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceDate] ON [dbo].[Documents] " & vbCrLf &
            "(" & vbCrLf &
            "	[InvoiceDate] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceNumber] ON [dbo].[Documents] " & vbCrLf &
            "(" & vbCrLf &
            "	[InvoiceNumber] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Documents_Opertype] ON [dbo].[Documents] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Documents_Recepient] ON [dbo].[Documents] " & vbCrLf &
            "(" & vbCrLf &
            "	[Recipient] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[CurrenciesHistory]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[CurrenciesHistory](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[CurrencyID] [int] NULL," & vbCrLf &
            "	[ExchangeRate] [float] NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_CurrenciesHistory] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_CurrenciesHistory] ON [dbo].[CurrenciesHistory] " & vbCrLf &
            "(" & vbCrLf &
            "	[CurrencyID] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Currencies]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Currencies](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Currency] [nvarchar](3) NULL," & vbCrLf &
            "	[Description] [nvarchar](255) NULL," & vbCrLf &
            "	[ExchangeRate] [float] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Currencies] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Configuration]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Configuration](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Key] [nvarchar](50) NULL," & vbCrLf &
            "	[Value] [nvarchar](50) NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Configuration] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Configuration] ON [dbo].[Configuration] " & vbCrLf &
            "(" & vbCrLf &
            "	[Key] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[CashBook]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[CashBook](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[Desc] [nvarchar](255) NULL," & vbCrLf &
            "	[OperType] [int] NULL," & vbCrLf &
            "	[Sign] [int] NULL," & vbCrLf &
            "	[Profit] [float] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealtime] [datetime] NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_CashBook] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Cashbook]" & vbCrLf &
            ") ON [Cashbook]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_CashBook] ON [dbo].[CashBook] " & vbCrLf &
            "(" & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[ObjectID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_CashBook_Date] ON [dbo].[CashBook]" & vbCrLf &
            "(" & vbCrLf &
            "[Date] Asc" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_CashBook_Opertype] ON [dbo].[CashBook]" & vbCrLf &
            "(" & vbCrLf &
            "[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[ApplicationLog]    Script Date: 09/03/2012 21:45:44 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[ApplicationLog](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Message] [nvarchar](255) NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealtime] [datetime] NULL," & vbCrLf &
            "	[MessageSource] [nvarchar](50) NULL," & vbCrLf &
            " CONSTRAINT [PK_ApplicationLog] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ApplicationLog] ON [dbo].[ApplicationLog] " & vbCrLf &
            "(" & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [ÌDX_Goods_FIX_LIght_printing2] ON [dbo].[Operations]" & vbCrLf &
            "(" & vbCrLf &
            "[Acct] ASC,[OperType] ASC,[ID] ASC,[GoodID] ASC,[PartnerID] ASC,[PriceOut] ASC,[Discount] ASC,[VATOut] ASC" & vbCrLf &
            ")" & vbCrLf &
            "INCLUDE ([Qtty]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [ÌDX_Goods_FIX_LIght_printing1] ON [dbo].[Goods]" & vbCrLf &
            "(" & vbCrLf &
            "[ID] ASC,[TaxGroup] ASC" & vbCrLf &
            ")" & vbCrLf &
            "INCLUDE ([Code],[Name],[Name2],[PriceOut1],[PriceOut2],[PriceOut3],[PriceOut4],[PriceOut5],[PriceOut6],[PriceOut7],[PriceOut8],[PriceOut9],[PriceOut10],[Description],[GroupID]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [Indexes]"

            ' asp_reindex rebuilds every index of each table that has at least one index at or
            ' above @fragpercent average fragmentation. Example: with 30, a table whose only
            ' fragmented index is at 35% still has all of its indexes rebuilt.
            Dim ReindexProcedure As String = "CREATE PROCEDURE [dbo].[asp_reindex] @database SYSNAME, @fragpercent INT" & vbCrLf &
                "AS" & vbCrLf &
                "DECLARE @cmd NVARCHAR(max)," & vbCrLf &
                "@table SYSNAME," & vbCrLf &
                "@schema SYSNAME" & vbCrLf &
                "DECLARE curtable CURSOR FOR" & vbCrLf &
                "SELECT DISTINCT OBJECT_SCHEMA_NAME(object_id, database_id) SchemaName," & vbCrLf &
                "OBJECT_NAME(object_id,database_id) TableName" & vbCrLf &
                "FROM sys.dm_db_index_physical_stats (DB_ID(@database),NULL,NULL,NULL,'SAMPLED')" & vbCrLf &
                "WHERE avg_fragmentation_in_percent >= @fragpercent" & vbCrLf &
                "FOR READ ONLY" & vbCrLf &
                "OPEN curtable" & vbCrLf &
                "FETCH curtable INTO @schema, @table" & vbCrLf &
                "WHILE @@FETCH_STATUS = 0" & vbCrLf &
                "BEGIN" & vbCrLf &
                "SET @cmd = 'ALTER INDEX ALL ON ' + @database + '.' + @schema + '.' + @table" & vbCrLf &
                "+ ' REBUILD WITH (ONLINE = ON)'" & vbCrLf &
                "BEGIN TRY" & vbCrLf &
                "EXEC sp_executesql @cmd" & vbCrLf &
                "END TRY" & vbCrLf &
                "BEGIN CATCH" & vbCrLf &
                "BEGIN" & vbCrLf &
                "SET @cmd = 'ALTER INDEX ALL ON ' + @database + '.' + @schema + '.'" & vbCrLf &
                "+ @table + ' REBUILD WITH (ONLINE = OFF)'" & vbCrLf &
                "EXEC sp_executesql @cmd" & vbCrLf &
                "END" & vbCrLf &
                "END CATCH" & vbCrLf &
                "FETCH curtable INTO @schema, @table" & vbCrLf &
                "END" & vbCrLf &
                "CLOSE curtable" & vbCrLf &
                "DEALLOCATE curtable"

            ' Progress 10 marks the end of string building. Nothing has been sent to the server
            ' since the path query.
            OptimizeAll.ReportProgress(10)

            ' CreateDB runs on its own from master. CommandTimeout is in seconds: 10,000,000 s is
            ' about 115.7 days, so the client does not time out while the files are allocated.
            Dim commandcreate As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' The CreateDB batch holds only USE [master] and CREATE DATABASE. It is sent on its
            ' own so the database exists before any script names it. Path and dbName are already
            ' baked into the text. For example, with dbName Shop the primary file becomes Path
            ' followed by Shop_new.mdf, and the Goods filegroup becomes Path followed by
            ' Shop_Goods.ndf. If the database or any of these files already exists, the server
            ' rejects the statement and nothing is created.
            commandcreate.CommandText = CreateDB
            ' CommandTimeout must be set before ExecuteNonQuery for it to apply. The value fits
            ' easily in the Int32 the property takes. It is the same value the two later commands
            ' use.
            commandcreate.CommandTimeout = 10000000

            ' The same master connection object is reopened for each step and closed after it.
            SrvConnectionMaster.Open()
            ' There is no Catch here either. A SqlException from CREATE DATABASE, for example
            ' because the name is already taken, the directory is not writable or the disk is too
            ' small, passes through after the Finally closes the connection. The function then
            ' stops before progress 20, and the later batches never run.
            Try
                ' The number ExecuteNonQuery returns is not used; success is judged only by the
                ' absence of an exception. When this returns, the data files, the filegroups named
                ' in every later ON clause and the log file all exist at their first sizes. That
                ' is roughly 1.8 GB in total, which is why a long timeout is set.
                commandcreate.ExecuteNonQuery()
            Finally
                ' The connection is closed, not disposed, so the same object can be opened again
                ' for SrvCommandSettings. If CREATE DATABASE succeeded but a later step fails, the
                ' new database stays on the server. NewDBName already holds its name, but nothing
                ' in this function removes it.
                SrvConnectionMaster.Close()
            End Try
            ' Progress 20 is reported only after the database and its files exist.
            OptimizeAll.ReportProgress(20)

            ' This second command is kept apart from CreateDB because its batch contains USE
            ' [dbName], and a batch that names a database which does not exist yet fails when it
            ' is compiled. Only after CreateDB has finished does that name resolve.
            Dim SrvCommandSettings As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' The four strings form one batch and must be joined in exactly this order, because
            ' they are cut mid-script. newDB2 opens with the index on PartnersGroups, a table made
            ' at the end of CreateDB_Options. newDB3 opens with the CREATE TABLE whose SET lines
            ' close newDB2. newDB4 ends with indexes on Operations and Goods, which the earlier
            ' pieces create.
            SrvCommandSettings.CommandText = CreateDB_Options + newDB2 + newDB3 + newDB4
            ' This batch is much larger than CreateDB. It sets about thirty database options and
            ' then creates every table and index in the database, so the long timeout matters more
            ' here. On the client side, the limit is the only bound on how long the batch may run.
            SrvCommandSettings.CommandTimeout = 10000000
            ' The connection opens with master as its catalog again. The USE [dbName] inside the
            ' batch moves the session into the new database, so each CREATE TABLE and CREATE INDEX
            ' after it lands in the new database and not in master. The ALTER DATABASE statements
            ' before the USE name the database explicitly, so they work from master.
            SrvConnectionMaster.Open()
            ' No transaction wraps the batch. If the server stops partway, for example on a
            ' duplicate object name, the options and the tables created before that point stay in
            ' the new database. The exception then reaches the caller, and progress 25 and the
            ' asp_reindex step are skipped.
            Try
                ' The batch runs as one request. The SET ANSI_NULLS ON and SET QUOTED_IDENTIFIER
                ' ON lines before each table govern the statements that follow in this session.
                ' The ALTER DATABASE ... OFF options only change the defaults stored for the
                ' database. The last statements build indexes on Operations and Goods, so by the
                ' time this call returns, every table the scripts define exists with its indexes.
                SrvCommandSettings.ExecuteNonQuery()
            Finally
                ' After this Close, SrvConnectionMaster is not used again in this branch. The
                ' asp_reindex step uses its own connection to the new database.
                SrvConnectionMaster.Close()
            End Try
            ' Progress 25 is reported after the options and all tables and indexes exist.
            OptimizeAll.ReportProgress(25)

            ' A separate connection with Initial Catalog set to the new database is used so
            ' asp_reindex is created there rather than in master.
            Dim SrvConnectionNEWDB As New SqlClient.SqlConnection("Data Source=" + Server + ";Initial Catalog=" + dbName + ";Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            ' The Initial Catalog is the freshly created database. Opening this connection only
            ' works because CreateDB has already run, and it is the reason the name check refuses
            ' ; before this string is built. With dbName Shop, the connection string reads Initial
            ' Catalog=Shop, and the procedure is created as Shop.dbo.asp_reindex.
            Dim SrvCommandcreateReindex1 As SqlClient.SqlCommand = SrvConnectionNEWDB.CreateCommand
            ' A CREATE PROCEDURE body runs to the end of its batch. Any text appended to
            ' ReindexProcedure would therefore become part of asp_reindex rather than run next.
            ' When the procedure is later called with @database = 'Shop' and @fragpercent = 30, it
            ' builds a command such as ALTER INDEX ALL ON Shop.dbo.Goods REBUILD WITH (ONLINE =
            ' ON) for each listed table. If that command fails, the CATCH block runs the same
            ' rebuild with ONLINE = OFF.
            SrvCommandcreateReindex1.CommandText = ReindexProcedure
            ' Creating the procedure only stores its text and should finish quickly. The timeout
            ' is kept equal to the other commands rather than tuned for this step.
            SrvCommandcreateReindex1.CommandTimeout = 10000000
            ' Open is outside the Try, as with the master connection. If the new database cannot
            ' be opened, for example because this login cannot use it, the exception leaves the
            ' function at this point. The tables created above stay in place, and no procedure is
            ' created.
            SrvConnectionNEWDB.Open()
            ' The Try/Finally only guarantees that SrvConnectionNEWDB is closed. An error from
            ' CREATE PROCEDURE, for example because asp_reindex already exists in this database,
            ' still reaches the caller, and progress 30 and DBcreated = True are skipped.
            Try
                ' This call only creates asp_reindex in the new database. Nothing in this function
                ' executes the procedure, so no index is rebuilt here. The procedure reads
                ' sys.dm_db_index_physical_stats in SAMPLED mode whenever it is called later.
                SrvCommandcreateReindex1.ExecuteNonQuery()
            Finally
                ' SrvConnectionNEWDB is used for this one command and closed here. After this
                ' point the function holds no open connection in either branch.
                SrvConnectionNEWDB.Close()
            End Try
            ' Progress 30 is reported after asp_reindex exists in the new database.
            OptimizeAll.ReportProgress(30)

            ' DBcreated becomes True only after all three commands succeed. Any exception along
            ' the way propagates to the caller and leaves DBcreated as it was.
            DBcreated = True
            ' The function has no As clause, so it returns Object, and here that is DBcreated,
            ' which was just set to True. Progress and DBcreated change only in this order: 5, 10,
            ' 20, 25, 30, then True. A caller that sees True can rely on the database, its
            ' options, tables, indexes and asp_reindex all being in place.
            Return DBcreated

        ElseIf SrvVer = 9 Then 'Sql server ver 2005
            ' Server version 9. This branch has the same three steps and tables as the one above.
            ' Its options script leaves out COMPATIBILITY_LEVEL, the full-text step,
            ' HONOR_BROKER_PRIORITY and vardecimal storage, and it creates the Operations indexes
            ' in a different order.
            Dim Path As String
            ' This branch declares its own Path, connection, commands and strings. Each Dim is
            ' scoped to its If block, so the two branches share no locals even though the names
            ' are the same. Path must again start empty: if the registry query returns no row,
            ' Path stays empty and the file names in CreateDB carry no directory.
            Path = ""

            ' This is the same connection string as the other branch. The catalog is master
            ' because the database does not exist yet, and this one object is opened and closed
            ' three times: for the path query, for CreateDB and for the options and tables batch.
            Dim SrvConnectionMaster As New SqlClient.SqlConnection("Data Source=" + Server + ";Initial Catalog=master;Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            ' The command is created while the connection is still closed; it runs only after the
            ' Open below.
            Dim PathCommand As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' Same registry read as the other branch; the result ends in \Data\ so file names can
            ' be appended directly.
            PathCommand.CommandText = "DECLARE @retvalue int, @data_dir varchar(500) EXECUTE @retvalue = master.dbo.xp_instance_regread 'HKEY_LOCAL_MACHINE', 'SOFTWARE\Microsoft\MSSQLServer\Setup','SQLDataRoot', @param = @data_dir OUTPUT Select @data_dir+'\Data\'"
            ' If Open fails, the exception leaves the function before the Try. Nothing needs
            ' closing, and no name or progress has been recorded yet.
            SrvConnectionMaster.Open()
            ' The Try has no Catch. Any error in the registry read is passed to the caller after
            ' the Finally closes the connection, and the server is left unchanged.
            Try
                ' The batch only fills @data_dir and then selects it with \Data\ appended. The
                ' reader therefore sees one varchar column, which GetString can read as a String.
                Dim PathReader As SqlClient.SqlDataReader = PathCommand.ExecuteReader
                ' At most one row comes back. Without a row, Path stays empty.
                Do While PathReader.Read
                    ' Path receives column 0 of the row read. When @data_dir is NULL the column is
                    ' NULL, and GetString throws; the Finally then closes the connection and the
                    ' exception reaches the caller. A value of 40 characters becomes a
                    ' 46-character Path, because \Data\ adds 6.
                    Path = PathReader.GetString(0)
                Loop
                ' The reader is closed before the connection so it can be reopened for CreateDB.
                PathReader.Close()
            Finally
                ' Closing the connection also ends any use of the reader left open by an
                ' exception. Until commandcreate reopens the connection, the function makes no
                ' server calls.
                SrvConnectionMaster.Close()
            End Try

            ' Text is already a String, so ToString returns the same value. The name is read after
            ' the path query has finished and is not trimmed. A name typed with trailing spaces
            ' therefore goes into the brackets, the literals and the file names with those spaces.
            Dim dbName As String = TextBox1.Text.ToString
            ' Same character check as the other branch, since the name reaches the same bracketed
            ' identifiers and quoted literals. An empty name passes.
            If dbName.IndexOfAny(New Char() {"]"c, "'"c, ";"c}) >= 0 Then
                ' The exception is thrown before NewDBName is set and before any progress is
                ' reported. This branch never reports 5: its progress runs 10, 20, 25, 30. For
                ' example, a name such as Main]Store is refused here, because the ] would close
                ' the bracketed identifier early in every script.
                Throw New ArgumentException("The database name contains characters that are not allowed.")
            End If
            ' Set before any server work, so the name is kept even if a later step throws.
            NewDBName = dbName
            ' Same files, sizes and filegroups as the other branch: about 1.8 GB at creation (8 ×
            ' 200 MB + 20 MB of data, 200 MB of log).
            Dim CreateDB As String = "USE [master]" & vbCrLf & "/****** Object:  Database [" & dbName & "]    Script Date: 09/03/2012 21:45:29 ******/" & vbCrLf &
            "CREATE DATABASE [" & dbName & "] ON  PRIMARY " & vbCrLf &
            "( NAME = N'" & dbName & "', FILENAME = N'" + Path + dbName + "_new" & ".mdf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Cashbook] " & vbCrLf &
            "( NAME = N'" & dbName & "_cashbook', FILENAME = N'" + Path + dbName + "_cashbook" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Documents] " & vbCrLf &
            "( NAME = N'" & dbName & "_documents', FILENAME = N'" + Path + dbName + "_documents" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Ecrreceipts] " & vbCrLf &
            "( NAME = N'" & dbName & "_Ecrreceipts', FILENAME = N'" + Path + dbName + "_Ecrreceipts" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Goods] " & vbCrLf &
            "( NAME = N'" & dbName & "_Goods', FILENAME = N'" + Path + dbName + "_Goods" & ".ndf' , SIZE = 20480KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Indexes] " & vbCrLf &
            "( NAME = N'" & dbName & "_Indexes', FILENAME = N'" + Path + dbName + "_Indexes" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Operations] " & vbCrLf &
            "( NAME = N'" & dbName & "_operations', FILENAME = N'" + Path + dbName + "_operations" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Payments] " & vbCrLf &
            "( NAME = N'" & dbName & "_payments', FILENAME = N'" + Path + dbName + "_payments" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), " & vbCrLf &
            " FILEGROUP [Store] " & vbCrLf &
            "( NAME = N'" & dbName & "_Store', FILENAME = N'" + Path + dbName + "_Store" & ".ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB )" & vbCrLf &
            " LOG ON " & vbCrLf &
            "( NAME = N'" & dbName & "_log', FILENAME = N'" + Path + dbName + "_log" & ".LDF' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 10%)"

            ' HONOR_BROKER_PRIORITY is absent because SQL Server 2005 does not accept that option.
            ' Compatibility level is not set here.
            Dim CreateDB_Options As String = "ALTER DATABASE [" & dbName & "] SET ANSI_NULL_DEFAULT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_NULLS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_PADDING OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ANSI_WARNINGS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ARITHABORT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_CLOSE OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_CREATE_STATISTICS ON" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_SHRINK OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_UPDATE_STATISTICS ON" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CURSOR_CLOSE_ON_COMMIT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CURSOR_DEFAULT  GLOBAL" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET NUMERIC_ROUNDABORT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET QUOTED_IDENTIFIER OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET RECURSIVE_TRIGGERS OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DISABLE_BROKER" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET AUTO_UPDATE_STATISTICS_ASYNC OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DATE_CORRELATION_OPTIMIZATION OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET TRUSTWORTHY OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET ALLOW_SNAPSHOT_ISOLATION OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET PARAMETERIZATION SIMPLE" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET READ_COMMITTED_SNAPSHOT OFF" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET READ_WRITE" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET RECOVERY FULL" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET MULTI_USER" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET PAGE_VERIFY TORN_PAGE_DETECTION" & vbCrLf &
            "ALTER DATABASE [" & dbName & "] SET DB_CHAINING OFF" & vbCrLf &
            "USE [" & dbName & "]" & vbCrLf &
            "/****** Object:  Table [dbo].[VATGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[VATGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[VATValue] [float] NULL," & vbCrLf &
            " CONSTRAINT [PK_VATGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_VATGroups] ON [dbo].[VATGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[UsersSecurity]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[UsersSecurity](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[ControlName] [nvarchar](100) NULL," & vbCrLf &
            "	[State] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_UsersSecurity] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_UsersSecurity] ON [dbo].[UsersSecurity] " & vbCrLf &
            "(" & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[ControlName] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[UsersGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[UsersGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_UsersGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_UsersGroups] ON [dbo].[UsersGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Users]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Users](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Password] [nvarchar](50) NULL," & vbCrLf &
            "	[UserLevel] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            "	[CardNumber] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Users] ON [dbo].[Users] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Transformations]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Transformations](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[RootOperType] [int] NOT NULL," & vbCrLf &
            "	[RootAcct] [int] NOT NULL," & vbCrLf &
            "	[FromOperType] [int] NOT NULL," & vbCrLf &
            "	[FromAcct] [int] NOT NULL," & vbCrLf &
            "	[ToOperType] [int] NOT NULL," & vbCrLf &
            "	[ToAcct] [int] NOT NULL," & vbCrLf &
            "	[UserID] [int] NOT NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Transformations] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Transformations] ON [dbo].[Transformations] " & vbCrLf &
            "(" & vbCrLf &
            "	[RootOperType] ASC," & vbCrLf &
            "	[RootAcct] ASC," & vbCrLf &
            "	[FromOperType] ASC," & vbCrLf &
            "	[FromAcct] ASC," & vbCrLf &
            "	[ToOperType] ASC," & vbCrLf &
            "	[ToAcct] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[System]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[System](" & vbCrLf &
            "	[Version] [nvarchar](20) NOT NULL," & vbCrLf &
            "	[ProductID] [smallint] NULL," & vbCrLf &
            "	[LastBackup] [smalldatetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_System] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[Version] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Store]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Store](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[GoodID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Price] [float] NULL," & vbCrLf &
            "	[Lot] [nvarchar](250) NULL," & vbCrLf &
            "	[LotID] [int] NULL," & vbCrLf &
            "	[LotOrder] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Store] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Store]" & vbCrLf &
            ") ON [Store]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_Goodid] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[GoodID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_Lot] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[Lot] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_LotID] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[LotID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Store_ObjectID] ON [dbo].[Store]  " & vbCrLf &
            "( " & vbCrLf &
            "	[ObjectID] ASC " & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "/****** Object:  Table [dbo].[Registration]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Registration](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Company] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL] [nvarchar](255) NULL," & vbCrLf &
            "	[City] [nvarchar](255) NULL," & vbCrLf &
            "	[Address] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone] [nvarchar](255) NULL," & vbCrLf &
            "	[Fax] [nvarchar](255) NULL," & vbCrLf &
            "	[eMail] [nvarchar](255) NULL," & vbCrLf &
            "	[TaxNo] [nvarchar](255) NULL," & vbCrLf &
            "	[Bulstat] [nvarchar](255) NULL," & vbCrLf &
            "	[BankName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[IsDefault] [int] NULL," & vbCrLf &
            "	[Note1] [nvarchar](255) NULL," & vbCrLf &
            "	[Note2] [nvarchar](255) NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Registration] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Registration] ON [dbo].[Registration] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Company] ASC," & vbCrLf &
            "	[MOL] ASC," & vbCrLf &
            "	[TaxNo] ASC," & vbCrLf &
            "	[Bulstat] ASC," & vbCrLf &
            "	[BankCode] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[PriceRules]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PriceRules](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Formula] [nvarchar](1000) NULL," & vbCrLf &
            "	[Enabled] [int] NULL," & vbCrLf &
            "	[Priority] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_PriceRules] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[PaymentTypes]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PaymentTypes](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[PaymentMethod] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_PaymentTypes] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_PaymentTypes] ON [dbo].[PaymentTypes] " & vbCrLf &
            "(" & vbCrLf &
            "	[PaymentMethod] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Payments]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Payments](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Acct] [int] NULL," & vbCrLf &
            "	[OperType] [int] NULL," & vbCrLf &
            "	[PartnerID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Mode] [int] NULL," & vbCrLf &
            "	[Sign] [int] NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[Type] [int] NULL," & vbCrLf &
            "	[TransactionNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[EndDate] [smalldatetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Payments] PRIMARY KEY CLUSTERED" & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Payments]" & vbCrLf &
            ") ON [Payments]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Combined] ON [dbo].[Payments]   " & vbCrLf &
            "(  " & vbCrLf &
            "	[OperType] ASC,  " & vbCrLf &
            "	[PartnerID] ASC,  " & vbCrLf &
            "	[ObjectID] ASC  " & vbCrLf &
            ")  " & vbCrLf &
            "INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]  " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Date] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[Date] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_EndDate] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[EndDate] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Objectid_UserID_Mode] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[ObjectID] ASC," & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[Mode] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_Opertype] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Payments_PartnerID] ON [dbo].[Payments] " & vbCrLf &
            "(" & vbCrLf &
            "	[PartnerID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[PartnersGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[PartnersGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_PartnersGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf

            ' Joined after CreateDB_Options at 1947. It opens with the index on PartnersGroups
            ' created at the end of that piece.
            Dim newDB2 As String = "CREATE NONCLUSTERED INDEX [IX_PartnersGroups] ON [dbo].[PartnersGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Partners]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Partners](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Company] [nvarchar](255) NULL," & vbCrLf &
            "	[Company2] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL] [nvarchar](255) NULL," & vbCrLf &
            "	[MOL2] [nvarchar](255) NULL," & vbCrLf &
            "	[City] [nvarchar](255) NULL," & vbCrLf &
            "	[City2] [nvarchar](255) NULL," & vbCrLf &
            "	[Address] [nvarchar](255) NULL," & vbCrLf &
            "	[Address2] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone] [nvarchar](255) NULL," & vbCrLf &
            "	[Phone2] [nvarchar](255) NULL," & vbCrLf &
            "	[Fax] [nvarchar](255) NULL," & vbCrLf &
            "	[eMail] [nvarchar](255) NULL," & vbCrLf &
            "	[TaxNo] [nvarchar](255) NULL," & vbCrLf &
            "	[Bulstat] [nvarchar](255) NULL," & vbCrLf &
            "	[BankName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATName] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATCode] [nvarchar](255) NULL," & vbCrLf &
            "	[BankVATAcct] [nvarchar](255) NULL," & vbCrLf &
            "	[PriceGroup] [int] NULL," & vbCrLf &
            "	[Discount] [float] NULL," & vbCrLf &
            "	[Type] [smallint] NULL," & vbCrLf &
            "	[IsVeryUsed] [smallint] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            "	[CardNumber] [nvarchar](255) NULL," & vbCrLf &
            "	[Note1] [nvarchar](255) NULL," & vbCrLf &
            "	[Note2] [nvarchar](255) NULL," & vbCrLf &
            "	[PaymentDays] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Partners] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Partners] ON [dbo].[Partners] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[MOL] ASC," & vbCrLf &
            "	[TaxNo] ASC," & vbCrLf &
            "	[Bulstat] ASC," & vbCrLf &
            "	[BankCode] ASC," & vbCrLf &
            "	[BankVATCode] ASC," & vbCrLf &
            "	[UserID] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Partners_Company] ON [dbo].[Partners] " & vbCrLf &
            "(" & vbCrLf &
            "	[Company] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[OperationType]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[OperationType](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[BG] [nvarchar](255) NULL," & vbCrLf &
            "	[EN] [nvarchar](255) NULL," & vbCrLf &
            "	[DE] [nvarchar](255) NULL," & vbCrLf &
            "	[RU] [nvarchar](255) NULL," & vbCrLf &
            "	[TR] [nvarchar](255) NULL," & vbCrLf &
            "	[SQ] [nvarchar](255) NULL," & vbCrLf &
            "	[SR] [nvarchar](255) NULL," & vbCrLf &
            "	[RO] [nvarchar](255) NULL," & vbCrLf &
            "	[GR] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_OperationType] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Operations]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Operations](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[OperType] [int] NULL," & vbCrLf &
            "	[Acct] [int] NULL," & vbCrLf &
            "	[GoodID] [int] NULL," & vbCrLf &
            "	[PartnerID] [int] NULL," & vbCrLf &
            "	[ObjectID] [int] NULL," & vbCrLf &
            "	[OperatorID] [int] NULL," & vbCrLf &
            "	[Qtty] [float] NULL," & vbCrLf &
            "	[Sign] [int] NULL," & vbCrLf &
            "	[PriceIn] [float] NULL," & vbCrLf &
            "	[PriceOut] [float] NULL," & vbCrLf &
            "	[VATIn] [float] NULL," & vbCrLf &
            "	[VATOut] [float] NULL," & vbCrLf &
            "	[Discount] [float] NULL," & vbCrLf &
            "	[CurrencyID] [int] NULL," & vbCrLf &
            "	[CurrencyRate] [float] NULL," & vbCrLf &
            "	[Date] [smalldatetime] NULL," & vbCrLf &
            "	[Lot] [nvarchar](50) NULL," & vbCrLf &
            "	[LotID] [int] NULL," & vbCrLf &
            "	[Note] [nvarchar](255) NULL," & vbCrLf &
            "	[SrcDocID] [int] NULL," & vbCrLf &
            "	[UserID] [int] NULL," & vbCrLf &
            "	[UserRealTime] [datetime] NULL," & vbCrLf &
            " CONSTRAINT [PK_Operations] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Operations]" & vbCrLf &
            ") ON [Operations]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Date] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[Date] ASC" & vbCrLf &
            ") INCLUDE ( [GoodID],[ObjectID],[Qtty],[Sign]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Lot] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[Lot] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_LotID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[LotID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_OperatorID_SrcDocID_UserID_CurrencyID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperatorID] ASC," & vbCrLf &
            "	[CurrencyID] ASC," & vbCrLf &
            "	[SrcDocID] ASC," & vbCrLf &
            "	[UserID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Opertype] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[OperType] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Get_Next_Acct] ON [dbo].[Operations]  " & vbCrLf &
            "( " & vbCrLf &
            "	[ObjectID] ASC, " & vbCrLf &
            "	[OperType] ASC " & vbCrLf &
            ") " & vbCrLf &
            "INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] " & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_Goodid] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[GoodID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_ObjectID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[ObjectID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Opetaiotns_PartnerID] ON [dbo].[Operations] " & vbCrLf &
            "(" & vbCrLf &
            "	[PartnerID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_LastSalePrice] ON [dbo].[Operations]" & vbCrLf &
            "([GoodID],[PartnerID],[OperType]) INCLUDE([ID], [PriceOut], [Date]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON)  ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Operations_Partner_Price_Get] ON [dbo].[Operations]   " & vbCrLf &
            "(  " & vbCrLf &
            "	[Date] DESC,  " & vbCrLf &
            "	[ID] DESC,  " & vbCrLf &
            "	[GoodID] ASC,  " & vbCrLf &
            "	[PartnerID] ASC,  " & vbCrLf &
            "	[OperType] ASC  " & vbCrLf &
            ")  " & vbCrLf &
            "INCLUDE ( [PriceOut]) WITH (SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [Indexes]  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat1] ON [dbo].[Operations]([OperType], [PartnerID], [GoodID], [Date], [ID])  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat2] ON [dbo].[Operations]([PartnerID], [GoodID])  " & vbCrLf &
            "CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat3] ON [dbo].[Operations]([Date], [GoodID], [PartnerID])  " & vbCrLf &
            "/****** Object:  Table [dbo].[ObjectsGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[ObjectsGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_ObjectsGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_ObjectsGroups] ON [dbo].[ObjectsGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Objects]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf

            ' Continues the Objects definition whose SET lines close newDB2.
            Dim newDB3 As String = "CREATE TABLE [dbo].[Objects](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[PriceGroup] [int] NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Objects] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Objects] ON [dbo].[Objects] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC," & vbCrLf &
            "	[Name] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[NextAcct]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[NextAcct](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[NextAcct] [nvarchar](50) NOT NULL," & vbCrLf &
            " CONSTRAINT [PK_NextAcct] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[NextAcct] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Network]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Network](" & vbCrLf &
            "	[Num] [int] NOT NULL," & vbCrLf &
            "	[Counter] [int] NOT NULL," & vbCrLf &
            " CONSTRAINT [PK_Network] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[Num] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[Lots]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Lots](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[SerialNo] [nvarchar](255) NULL," & vbCrLf &
            "	[EndDate] [smalldatetime] NULL," & vbCrLf &
            "	[ProductionDate] [smalldatetime] NULL," & vbCrLf &
            "	[Location] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_Lots] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Lots] ON [dbo].[Lots] " & vbCrLf &
            "(" & vbCrLf &
            "	[SerialNo] ASC," & vbCrLf &
            "	[EndDate] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[InternalLog]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[InternalLog](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Message] [nvarchar](3000) NULL," & vbCrLf &
            " CONSTRAINT [PK_InternalLog] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "/****** Object:  Table [dbo].[GoodsGroups]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[GoodsGroups](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            " CONSTRAINT [PK_GoodsGroups] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_GoodsGroups] ON [dbo].[GoodsGroups] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[Goods]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf &
            "CREATE TABLE [dbo].[Goods](" & vbCrLf &
            "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
            "	[Code] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode1] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode2] [nvarchar](255) NULL," & vbCrLf &
            "	[BarCode3] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog1] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog2] [nvarchar](255) NULL," & vbCrLf &
            "	[Catalog3] [nvarchar](255) NULL," & vbCrLf &
            "	[Name] [nvarchar](255) NULL," & vbCrLf &
            "	[Name2] [nvarchar](255) NULL," & vbCrLf &
            "	[Measure1] [nvarchar](255) NULL," & vbCrLf &
            "	[Measure2] [nvarchar](255) NULL," & vbCrLf &
            "	[Ratio] [float] NULL," & vbCrLf &
            "	[PriceIn] [float] NULL," & vbCrLf &
            "	[PriceOut1] [float] NULL," & vbCrLf &
            "	[PriceOut2] [float] NULL," & vbCrLf &
            "	[PriceOut3] [float] NULL," & vbCrLf &
            "	[PriceOut4] [float] NULL," & vbCrLf &
            "	[PriceOut5] [float] NULL," & vbCrLf &
            "	[PriceOut6] [float] NULL," & vbCrLf &
            "	[PriceOut7] [float] NULL," & vbCrLf &
            "	[PriceOut8] [float] NULL," & vbCrLf &
            "	[PriceOut9] [float] NULL," & vbCrLf &
            "	[PriceOut10] [float] NULL," & vbCrLf &
            "	[MinQtty] [float] NULL," & vbCrLf &
            "	[NormalQtty] [float] NULL," & vbCrLf &
            "	[Description] [nvarchar](255) NULL," & vbCrLf &
            "	[Type] [int] NULL," & vbCrLf &
            "	[IsRecipe] [int] NULL," & vbCrLf &
            "	[TaxGroup] [int] NULL," & vbCrLf &
            "	[IsVeryUsed] [int] NULL," & vbCrLf &
            "	[GroupID] [int] NULL," & vbCrLf &
            "	[Deleted] [int] NULL," & vbCrLf &
            " CONSTRAINT [PK_Goods] PRIMARY KEY CLUSTERED " & vbCrLf &
            "(" & vbCrLf &
            "	[ID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Goods]" & vbCrLf &
            ") ON [Goods]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode1] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode1] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode2] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode2] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Barcode3] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[BarCode3] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog1] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog1] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog2] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog2] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Catalog3] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Catalog3] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Code] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Code] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Name] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Name] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "CREATE NONCLUSTERED INDEX [IX_Goods_Name2_GroupID] ON [dbo].[Goods] " & vbCrLf &
            "(" & vbCrLf &
            "	[Name2] ASC," & vbCrLf &
            "	[GroupID] ASC" & vbCrLf &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
            "/****** Object:  Table [dbo].[ECRReceipts]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
            "SET ANSI_NULLS ON" & vbCrLf &
            "SET QUOTED_IDENTIFIER ON" & vbCrLf

            ' Ends with indexes on Operations and Goods, which the two earlier pieces create, so
            ' it must be joined last.
            Dim newDB4 As String = "CREATE TABLE [dbo].[ECRReceipts](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[OperType] [int] NOT NULL," & vbCrLf &
                "	[Acct] [int] NOT NULL," & vbCrLf &
                "	[ReceiptID] [int] NOT NULL," & vbCrLf &
                "	[ReceiptDate] [datetime] NULL," & vbCrLf &
                "	[ReceiptType] [int] NOT NULL," & vbCrLf &
                "	[ECRID] [nvarchar](255) NULL," & vbCrLf &
                "	[Description] [nvarchar](255) NULL," & vbCrLf &
                "	[Total] [float] NULL," & vbCrLf &
                "	[UserID] [int] NOT NULL," & vbCrLf &
                "	[UserRealTime] [datetime] NULL," & vbCrLf &
                " CONSTRAINT [PK_ECRReceipts] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Ecrreceipts]" & vbCrLf &
                ") ON [Ecrreceipts]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_acct] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[Acct] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ECRID] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[ECRID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_Opertype] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[OperType] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptID] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[ReceiptID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptType] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[ReceiptType] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ECRReceipts_UserID] ON [dbo].[ECRReceipts] " & vbCrLf &
                "(" & vbCrLf &
                "	[UserID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "/****** Object:  Table [dbo].[Documents]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[Documents](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[Acct] [int] NULL," & vbCrLf &
                "	[InvoiceNumber] [nvarchar](255) NULL," & vbCrLf &
                "	[OperType] [smallint] NULL," & vbCrLf &
                "	[InvoiceDate] [smalldatetime] NULL," & vbCrLf &
                "	[DocumentType] [smallint] NULL," & vbCrLf &
                "	[ExternalInvoiceDate] [smalldatetime] NULL," & vbCrLf &
                "	[ExternalInvoiceNumber] [nvarchar](255) NULL," & vbCrLf &
                "	[PaymentType] [smallint] NULL," & vbCrLf &
                "	[Recipient] [nvarchar](255) NULL," & vbCrLf &
                "	[EGN] [nvarchar](50) NULL," & vbCrLf &
                "	[Provider] [nvarchar](255) NULL," & vbCrLf &
                "	[TaxDate] [smalldatetime] NULL," & vbCrLf &
                "	[Reason] [nvarchar](255) NULL," & vbCrLf &
                "	[Description] [nvarchar](255) NULL," & vbCrLf &
                "	[Place] [nvarchar](255) NULL," & vbCrLf &
                " CONSTRAINT [PK_Documents] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Documents]" & vbCrLf &
                ") ON [Documents]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Documents_Acct] ON [dbo].[Documents] " & vbCrLf &
                "(" & vbCrLf &
                "	[Acct] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceDate] ON [dbo].[Documents] " & vbCrLf &
                "(" & vbCrLf &
                "	[InvoiceDate] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceNumber] ON [dbo].[Documents] " & vbCrLf &
                "(" & vbCrLf &
                "	[InvoiceNumber] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Documents_Opertype] ON [dbo].[Documents] " & vbCrLf &
                "(" & vbCrLf &
                "	[OperType] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Documents_Recepient] ON [dbo].[Documents] " & vbCrLf &
                "(" & vbCrLf &
                "	[Recipient] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "/****** Object:  Table [dbo].[CurrenciesHistory]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[CurrenciesHistory](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[CurrencyID] [int] NULL," & vbCrLf &
                "	[ExchangeRate] [float] NULL," & vbCrLf &
                "	[Date] [smalldatetime] NULL," & vbCrLf &
                "	[UserID] [int] NULL," & vbCrLf &
                " CONSTRAINT [PK_CurrenciesHistory] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
                ") ON [PRIMARY]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_CurrenciesHistory] ON [dbo].[CurrenciesHistory] " & vbCrLf &
                "(" & vbCrLf &
                "	[CurrencyID] ASC," & vbCrLf &
                "	[UserID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "/****** Object:  Table [dbo].[Currencies]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[Currencies](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[Currency] [nvarchar](3) NULL," & vbCrLf &
                "	[Description] [nvarchar](255) NULL," & vbCrLf &
                "	[ExchangeRate] [float] NULL," & vbCrLf &
                "	[Deleted] [int] NULL," & vbCrLf &
                " CONSTRAINT [PK_Currencies] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
                ") ON [PRIMARY]" & vbCrLf &
                "/****** Object:  Table [dbo].[Configuration]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[Configuration](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[Key] [nvarchar](50) NULL," & vbCrLf &
                "	[Value] [nvarchar](50) NULL," & vbCrLf &
                "	[UserID] [int] NULL," & vbCrLf &
                " CONSTRAINT [PK_Configuration] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
                ") ON [PRIMARY]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_Configuration] ON [dbo].[Configuration] " & vbCrLf &
                "(" & vbCrLf &
                "	[Key] ASC," & vbCrLf &
                "	[UserID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "/****** Object:  Table [dbo].[CashBook]    Script Date: 09/03/2012 21:45:39 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[CashBook](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[Date] [smalldatetime] NULL," & vbCrLf &
                "	[Desc] [nvarchar](255) NULL," & vbCrLf &
                "	[OperType] [int] NULL," & vbCrLf &
                "	[Sign] [int] NULL," & vbCrLf &
                "	[Profit] [float] NULL," & vbCrLf &
                "	[UserID] [int] NULL," & vbCrLf &
                "	[UserRealtime] [datetime] NULL," & vbCrLf &
                "	[ObjectID] [int] NULL," & vbCrLf &
                " CONSTRAINT [PK_CashBook] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Cashbook]" & vbCrLf &
                ") ON [Cashbook]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_CashBook] ON [dbo].[CashBook] " & vbCrLf &
                "(" & vbCrLf &
                "	[UserID] ASC," & vbCrLf &
                "	[ObjectID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_CashBook_Date] ON [dbo].[CashBook]" & vbCrLf &
                "(" & vbCrLf &
                "[Date] Asc" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_CashBook_Opertype] ON [dbo].[CashBook]" & vbCrLf &
                "(" & vbCrLf &
                "[OperType] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "/****** Object:  Table [dbo].[ApplicationLog]    Script Date: 09/03/2012 21:45:44 ******/" & vbCrLf &
                "SET ANSI_NULLS ON" & vbCrLf &
                "SET QUOTED_IDENTIFIER ON" & vbCrLf &
                "CREATE TABLE [dbo].[ApplicationLog](" & vbCrLf &
                "	[ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf &
                "	[Message] [nvarchar](255) NULL," & vbCrLf &
                "	[UserID] [int] NULL," & vbCrLf &
                "	[UserRealtime] [datetime] NULL," & vbCrLf &
                "	[MessageSource] [nvarchar](50) NULL," & vbCrLf &
                " CONSTRAINT [PK_ApplicationLog] PRIMARY KEY CLUSTERED " & vbCrLf &
                "(" & vbCrLf &
                "	[ID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & vbCrLf &
                ") ON [PRIMARY]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [IX_ApplicationLog] ON [dbo].[ApplicationLog] " & vbCrLf &
                "(" & vbCrLf &
                "	[UserID] ASC" & vbCrLf &
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [ÌDX_Goods_FIX_LIght_printing2] ON [dbo].[Operations]" & vbCrLf &
                "(" & vbCrLf &
                "[Acct] ASC,[OperType] ASC,[ID] ASC,[GoodID] ASC,[PartnerID] ASC,[PriceOut] ASC,[Discount] ASC,[VATOut] ASC" & vbCrLf &
                ")" & vbCrLf &
                "INCLUDE ([Qtty]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [Indexes]" & vbCrLf &
                "CREATE NONCLUSTERED INDEX [ÌDX_Goods_FIX_LIght_printing1] ON [dbo].[Goods]" & vbCrLf &
                "(" & vbCrLf &
                "[ID] ASC,[TaxGroup] ASC" & vbCrLf &
                ")" & vbCrLf &
                "INCLUDE ([Code],[Name],[Name2],[PriceOut1],[PriceOut2],[PriceOut3],[PriceOut4],[PriceOut5],[PriceOut6],[PriceOut7],[PriceOut8],[PriceOut9],[PriceOut10],[Description],[GroupID]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [Indexes]"

            ' Same asp_reindex text as the other branch. It runs as its own batch because CREATE
            ' PROCEDURE must start a batch.
            Dim ReindexProcedure As String = "CREATE PROCEDURE [dbo].[asp_reindex] @database SYSNAME, @fragpercent INT" & vbCrLf &
                "AS" & vbCrLf &
                "DECLARE @cmd NVARCHAR(max)," & vbCrLf &
                "@table SYSNAME," & vbCrLf &
                "@schema SYSNAME" & vbCrLf &
                "DECLARE curtable CURSOR FOR" & vbCrLf &
                "SELECT DISTINCT OBJECT_SCHEMA_NAME(object_id, database_id) SchemaName," & vbCrLf &
                "OBJECT_NAME(object_id,database_id) TableName" & vbCrLf &
                "FROM sys.dm_db_index_physical_stats (DB_ID(@database),NULL,NULL,NULL,'SAMPLED')" & vbCrLf &
                "WHERE avg_fragmentation_in_percent >= @fragpercent" & vbCrLf &
                "FOR READ ONLY" & vbCrLf &
                "OPEN curtable" & vbCrLf &
                "FETCH curtable INTO @schema, @table" & vbCrLf &
                "WHILE @@FETCH_STATUS = 0" & vbCrLf &
                "BEGIN" & vbCrLf &
                "SET @cmd = 'ALTER INDEX ALL ON ' + @database + '.' + @schema + '.' + @table" & vbCrLf &
                "+ ' REBUILD WITH (ONLINE = ON)'" & vbCrLf &
                "BEGIN TRY" & vbCrLf &
                "EXEC sp_executesql @cmd" & vbCrLf &
                "END TRY" & vbCrLf &
                "BEGIN CATCH" & vbCrLf &
                "BEGIN" & vbCrLf &
                "SET @cmd = 'ALTER INDEX ALL ON ' + @database + '.' + @schema + '.'" & vbCrLf &
                "+ @table + ' REBUILD WITH (ONLINE = OFF)'" & vbCrLf &
                "EXEC sp_executesql @cmd" & vbCrLf &
                "END" & vbCrLf &
                "END CATCH" & vbCrLf &
                "FETCH curtable INTO @schema, @table" & vbCrLf &
                "END" & vbCrLf &
                "CLOSE curtable" & vbCrLf &
                "DEALLOCATE curtable"

            ' Progress 10 marks the end of string building.
            OptimizeAll.ReportProgress(10)

            ' commandcreate is bound to SrvConnectionMaster, which is closed at this point; it
            ' runs once the connection is reopened two lines below. Its text is the same USE
            ' [master] plus CREATE DATABASE batch as in the other branch, with this branch's Path
            ' and dbName baked in.
            Dim commandcreate As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' CREATE DATABASE runs alone, so the filegroups it defines exist before the options
            ' batch sends any ON [Goods], ON [Indexes] or similar clause. If the name or one of
            ' the file names is already in use, the server rejects this statement and nothing is
            ' created.
            commandcreate.CommandText = CreateDB
            ' Timeout is in seconds: 10,000,000 s is about 115.7 days.
            commandcreate.CommandTimeout = 10000000
            ' As elsewhere, Open is outside the Try. A failure to connect leaves nothing open and
            ' skips every later step, and NewDBName still holds the name set just above.
            SrvConnectionMaster.Open()
            ' There is no Catch here, so any SqlException goes on to the caller. The Finally
            ' closes the connection first, and the code after End Try does not run.
            Try
                ' The row count that ExecuteNonQuery returns is discarded. Success here means the
                ' files exist at their first sizes. Their growth settings apply from then on:
                ' 20480 KB for the data files and 10% for the log.
                commandcreate.ExecuteNonQuery()
            Finally
                ' The connection is closed but kept, so it can be opened again for
                ' SrvCommandSettings. A database created here stays on the server even if a later
                ' step fails.
                SrvConnectionMaster.Close()
            End Try
            ' Progress 20 follows progress 10 directly in this branch, because there is no 5. The
            ' step from 20 to 25 covers the longest server work, the options and all tables and
            ' indexes.
            OptimizeAll.ReportProgress(20)

            ' Runs after CreateDB because USE of the new database cannot compile until the
            ' database exists.
            Dim SrvCommandSettings As SqlClient.SqlCommand = SrvConnectionMaster.CreateCommand
            ' The pieces must be joined in this order; each one continues the script where the
            ' previous one stopped.
            SrvCommandSettings.CommandText = CreateDB_Options + newDB2 + newDB3 + newDB4
            ' The timeout covers the whole joined batch. In this branch that batch sets the
            ' database options without COMPATIBILITY_LEVEL, so the new database keeps whatever
            ' level the server gives a new database.
            SrvCommandSettings.CommandTimeout = 10000000
            ' The session starts in master. The ALTER DATABASE lines name the target database
            ' explicitly, and the USE [dbName] partway through the batch sends the following
            ' CREATE statements into the new database.
            SrvConnectionMaster.Open()
            ' No transaction wraps the batch. If it stops partway, the options and tables already
            ' created stay in the new database, and the exception reaches the caller after the
            ' Finally.
            Try
                ' This runs every table and index definition for this branch as one request. The
                ' indexes on Operations and Goods at the end of newDB4 depend on the tables
                ' created earlier in the same request.
                SrvCommandSettings.ExecuteNonQuery()
            Finally
                ' SrvConnectionMaster is not used after this line. The remaining step uses a
                ' separate connection opened directly on the new database.
                SrvConnectionMaster.Close()
            End Try
            ' Progress 25 means the options, tables, indexes and statistics from all four pieces
            ' are in place. Only the asp_reindex procedure remains to be created.
            OptimizeAll.ReportProgress(25)

            ' Initial Catalog is the new database so asp_reindex is created there rather than in
            ' master.
            Dim SrvConnectionNEWDB As New SqlClient.SqlConnection("Data Source=" + Server + ";Initial Catalog=" + dbName + ";Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            ' This command is bound to the connection whose Initial Catalog is dbName. The ; check
            ' above keeps the name from splitting this connection string into extra keywords.
            Dim SrvCommandcreateReindex1 As SqlClient.SqlCommand = SrvConnectionNEWDB.CreateCommand
            ' ReindexProcedure is sent alone, because the procedure body runs to the end of its
            ' batch. Anything joined onto this text would end up inside asp_reindex.
            SrvCommandcreateReindex1.CommandText = ReindexProcedure
            ' The timeout matches the other steps. Storing a procedure definition does no data
            ' work, so this step should not come near the limit.
            SrvCommandcreateReindex1.CommandTimeout = 10000000
            ' If the new database cannot be opened under this login, the exception leaves the
            ' function here. The tables from the previous step stay in place, and no procedure is
            ' created.
            SrvConnectionNEWDB.Open()
            ' The Finally only ensures the connection is closed. An error such as an existing
            ' asp_reindex still reaches the caller, and progress 30 and DBcreated = True are
            ' skipped.
            Try
                ' This creates asp_reindex but does not run it. When it is later called with a
                ' fragmentation threshold, for example 30, it rebuilds all indexes of each table
                ' that has at least one index at or above that percentage.
                SrvCommandcreateReindex1.ExecuteNonQuery()
            Finally
                ' After this Close the function holds no open connection.
                SrvConnectionNEWDB.Close()
            End Try
            ' Progress 30 is the last value this function reports. It comes after asp_reindex
            ' exists, just before DBcreated is set.
            OptimizeAll.ReportProgress(30)

            ' Set only after all three commands succeed. An exception leaves DBcreated unchanged.
            DBcreated = True
            ' The return value is DBcreated, typed as Object because the function has no As
            ' clause. When SrvVer is neither 9 nor 10, 11 or 12, neither branch runs. The function
            ' then ends without touching the server, NewDBName, DBcreated or progress, and returns
            ' Nothing.
            Return DBcreated

        Else

        End If

    End Function


End Class
