' A Windows Forms dialog that checks a SQL Server instance, then lists its user databases so one
' can be picked as the old database and a new name typed in. On load it sets the captions for the
' chosen language. It then opens separate connections to master, one after another, to turn on
' xp_cmdshell, read the free space on drive C, read the server's major version, and fill
' ComboBox1. A failed check shows a localized message and closes the form before the later steps
' run. Load reads Language, Server, Login, Password and DatabaseType, so the caller must set them
' before the form is shown.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System
Imports System.Windows.Forms


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These public fields are how the caller and the form exchange values; Load fills SrvVer and
    ''' freespace from the server.
    ''' </summary>
    Public DBcreated As Boolean
    Public DBImport As Boolean
    Public Language As String = ""
    Public DatabaseType As Integer = 0
    Public DatabaseVer As String = ""
    ''' <summary>
    ''' This holds the server's major version (9 to 12) after Load; any other version leaves the
    ''' earlier value, 0 unless the caller set one.
    ''' </summary>
    Public SrvVer As Integer = 0
    Public Login As String = ""
    Public Password As String = ""
    Public Server As String = ""
    Public OldDBName As String = ""
    Public NewDBName As String = ""
    ''' <summary>
    ''' This holds the free space on drive C in megabytes, as xp_fixeddrives reports it.
    ''' </summary>
    Public freespace As Integer = 0

    Private myConn As SqlConnection
    Private myCmd As SqlCommand
    Private myReader As SqlDataReader

    Private Property message1 As String

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form disposal run even if disposing the designer
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.OptimizeButton = New System.Windows.Forms.Button
        Me.OptimizeAll = New System.ComponentModel.BackgroundWorker
        Me.resultBar = New System.Windows.Forms.ProgressBar
        Me.resultlable = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(14, 28)
        Me.ComboBox1.MaxDropDownItems = 20
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(251, 21)
        Me.ComboBox1.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(14, 74)
        Me.TextBox1.MaxLength = 100
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(251, 20)
        Me.TextBox1.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Старая база:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 58)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Новая база:"
        '
        'OptimizeButton
        '
        Me.OptimizeButton.Location = New System.Drawing.Point(130, 129)
        Me.OptimizeButton.Name = "OptimizeButton"
        Me.OptimizeButton.Size = New System.Drawing.Size(135, 23)
        Me.OptimizeButton.TabIndex = 4
        Me.OptimizeButton.Text = "Оптимизация"
        Me.OptimizeButton.UseVisualStyleBackColor = True
        '
        'OptimizeAll
        '
        '
        'resultBar
        '
        Me.resultBar.Location = New System.Drawing.Point(15, 100)
        Me.resultBar.Name = "resultBar"
        Me.resultBar.Size = New System.Drawing.Size(250, 23)
        Me.resultBar.TabIndex = 5
        '
        'resultlable
        '
        Me.resultlable.AutoSize = True
        Me.resultlable.Location = New System.Drawing.Point(22, 134)
        Me.resultlable.Name = "resultlable"
        Me.resultlable.Size = New System.Drawing.Size(0, 13)
        Me.resultlable.TabIndex = 6
        '
        'DBsettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(281, 163)
        Me.Controls.Add(Me.resultlable)
        Me.Controls.Add(Me.resultBar)
        Me.Controls.Add(Me.OptimizeButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Name = "DBsettings"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Настройки"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' WithEvents is needed for the Handles clauses below; TextBox1 is Public so code outside the
    ''' form can read the typed database name.
    ''' </summary>
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OptimizeButton As System.Windows.Forms.Button
    Public WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents OptimizeAll As System.ComponentModel.BackgroundWorker
    Friend WithEvents resultBar As System.Windows.Forms.ProgressBar
    Friend WithEvents resultlable As System.Windows.Forms.Label

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Only letters and control keys such as Backspace reach the box; digits, spaces and
        ' punctuation are dropped, so a typed name like "Stock2024" ends up as "Stock".
        If Char.IsLetter(e.KeyChar) Or Char.IsControl(e.KeyChar) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub
    
    Private Sub DBsettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim message10 As String

        ' With cancellation turned off, calling CancelAsync on this worker throws
        ' InvalidOperationException; progress reports are allowed.
        OptimizeAll.WorkerSupportsCancellation = False
        OptimizeAll.WorkerReportsProgress = True

        ' A Language value matching none of these four blocks keeps the captions set in
        ' InitializeComponent.
        If Language = "bg" Then
            Label1.Text = "Стара база:"
            Label2.Text = "Нова база:"
            OptimizeButton.Text = "Оптимизация"
            Me.Text = "Настройки"
        End If
        If Language = "en" Then
            Label1.Text = "Old database:"
            Label2.Text = "New database:"
            OptimizeButton.Text = "Optimization"
            Me.Text = "Settings"
        End If
        If Language = "ru" Then
            Label1.Text = "Старая база:"
            Label2.Text = "Новая база:"
            OptimizeButton.Text = "Оптимизация"
            Me.Text = "Настройки"
        End If

        If Language = "ro" Then
            Label1.Text = "Bază veche:"
            Label2.Text = "Bază nouă:"
            OptimizeButton.Text = "Optimizare"
            Me.Text = "Setările"
        End If

        ' 'show advanced options' must be on before xp_cmdshell can be changed, so the order
        ' matters; RECONFIGURE applies each change. A login without the right to change server
        ' settings makes ExecuteNonQuery throw out of Load.
        Using myConn3 As New SqlConnection("Data Source=" & server & ";Initial Catalog=master;User ID=" & login & ";Password=" & password)
            Dim myCmd3 As SqlCommand = myConn3.CreateCommand
            myConn3.Open()
            myCmd3.CommandText = "sp_configure 'show advanced options', 1" & _
                                     vbCrLf & "RECONFIGURE"
            myCmd3.ExecuteNonQuery()

            myCmd3.CommandText = "sp_configure 'xp_cmdshell', 1" & _
                                 vbCrLf & "RECONFIGURE"
            myCmd3.ExecuteNonQuery()


            myConn3.Close()
        End Using


        ' Create connection, command, and reader objects.
        Using myConn2 As New SqlConnection("Data Source=" & server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & login & ";Password=" & password)
            Dim myCmd2 As SqlCommand = myConn2.CreateCommand
            ' xp_fixeddrives returns free space per drive in MB; only the row for drive C is kept, and
            ' the batch drops #in before it returns.
            myCmd2.CommandText = "create table #in (drv varchar(1),freespace int)" & _
                                 vbCrLf & "insert into #in" & _
                                 vbCrLf & "exec master..xp_fixeddrives" & _
                                 vbCrLf & "select freespace from #in where drv='C'" & _
                                 vbCrLf & "drop table #in"

            Dim myReader2 As SqlDataReader

            ' Open connection and read the free space.
            myConn2.Open()
            myReader2 = myCmd2.ExecuteReader()

            ' If several rows came back, the last one would win; with no row for C, freespace
            ' keeps its earlier value, 0 by default, and the check below fails.
            While myReader2.Read()
                freespace = myReader2.GetInt32(0)
            End While

            ' Close connections.
            myReader2.Close()
            myConn2.Close()
        End Using

        ' The threshold is in megabytes; for example, 8500 MB free on C gives 8500 < 10000, so the
        ' form shows the message and closes.
        If freespace < 10000 Then
            If Language = "bg" Then message10 = "Няма достатъчно свободно пространство за оптимизация. Изискват се поне 10GB свободно пространство на диск C !!!"
            If Language = "en" Then message10 = "Not enough free space for optimization. It requires at least 10GB of free space on drive C!!!"
            If Language = "ru" Then message10 = "Нет достаточного свободного места для оптимизации. Требуется минимум 10 GB свободного места на диске С!!!"
            If Language = "ro" Then message10 = "Puțin loc pentru optimizare. Este nevoie de minim 10 GB de spațiu liber pe disc-ul C!!!"

            MsgBox(message10)
            ' Closing the form inside Load does not stop this method, so Exit Sub is needed to
            ' skip the version check and database listing.
            Me.Close()
            Exit Sub
        End If

        ' Only DatabaseType 1 goes on to the version check; every other value gets the version
        ' message in the Else branch.
        If DatabaseType = 1 Then
            Using myConn4 As New SqlConnection("Data Source=" & server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & login & ";Password=" & password)
                Dim myCmd4 As SqlCommand = myConn4.CreateCommand
                ' PARSENAME(...,4) takes the first of the four dotted parts, so productversion
                ' "11.0.2100.60" gives 11. Only 9, 10, 11 and 12 set @version; any other major
                ' version leaves it NULL.
                myCmd4.CommandText = "declare @version as int" & _
                                    vbCrLf & "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 10" & _
                                    vbCrLf & "begin" & _
                                    vbCrLf & "set @version = 10" & _
                                    vbCrLf & "end" & _
                                    vbCrLf & "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 9" & _
                                    vbCrLf & "begin" & _
                                    vbCrLf & "set @version = 9" & _
                                    vbCrLf & "end" & _
                                    vbCrLf & "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 11" & _
                                    vbCrLf & "begin" & _
                                    vbCrLf & "set @version = 11" & _
                                    vbCrLf & "end" & _
                                    vbCrLf & "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 12" & _
                                    vbCrLf & "begin" & _
                                    vbCrLf & "set @version = 12" & _
                                    vbCrLf & "end" & _
                                    vbCrLf & "select cast(@version as int)"

                Dim myReader4 As SqlDataReader

                myConn4.Open()
                myReader4 = myCmd4.ExecuteReader()

                While myReader4.Read()
                    ' A NULL result is skipped, so SrvVer keeps its earlier value. For example,
                    ' version "13.0.x.x" leaves SrvVer at 0 and is rejected below.
                    If Not myReader4.IsDBNull(0) Then SrvVer = myReader4.GetInt32(0)
                End While

                myReader4.Close()
                myConn4.Close()
            End Using

            ' A server whose major version is 9 or higher passes this check; below that, the form
            ' closes here.
            If SrvVer < 9 Then
                If Language = "bg" Then message10 = "Оптимизацията работи само със сървъри от версия Microsoft SQL Server 2005 нагоре!!!"
                If Language = "en" Then message10 = "The optimization works only with servers from version Microsoft SQL Server 2005 upwards!!!"
                If Language = "ru" Then message10 = "Оптимизация работает только с серверами  Microsoft SQL Server 2005 и выше!"
                If Language = "ro" Then message10 = "Optimizarea funcționează doar cu servere-le  Microsoft SQL Server 2005 și mai noi versiuni!!!!"

                MsgBox(message10)
                Me.Close()
            Else
                ' Fill ComboBox with the DatabaseName available.
                Dim lnStr As String
                lnStr = ""

                Using myConn1 As New SqlConnection("Data Source=" & server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & login & ";Password=" & password & ";Packet Size=4096;")
                    Dim myCmd1 As SqlCommand = myConn1.CreateCommand
                    ' System databases, reporting databases and distribution are left out, and the
                    ' list is DropDownList, so only the user databases shown can be chosen.
                    myCmd1.CommandText = "SELECT name FROM dbo.sysdatabases where name not in ('distribution','ReportServer','ReportServerTempDB','tempdb','master','model','msdb')"

                    Dim myReader1 As SqlDataReader

                    myConn1.Open()
                    myReader1 = myCmd1.ExecuteReader()

                    ' BeginUpdate stops the combo from repainting after each Add until EndUpdate.
                    ComboBox1.BeginUpdate()
                    While myReader1.Read()

                        ComboBox1.Items.Add(myReader1.GetString(0))

                    End While
                    ComboBox1.EndUpdate()

                    ' Close connections.
                    myReader1.Close()
                    myConn1.Close()
                End Using
            End If
        Else
            ' This branch shows the same message as a server that is too old, then closes the
            ' form.
            If Language = "bg" Then message10 = "Оптимизацията работи само със сървъри от версия Microsoft SQL Server 2005 нагоре!!!"
            If Language = "en" Then message10 = "The optimization works only with servers from version Microsoft SQL Server 2005 upwards!!!"
            If Language = "ru" Then message10 = "Оптимизация работает только с серверами  Microsoft SQL Server 2005 и выше!"
            If Language = "ro" Then message10 = "Optimizarea funcționează doar cu servere-le  Microsoft SQL Server 2005 și mai noi versiuni!!!!"

            MsgBox(message10)
            Me.Close()
        End If

    End Sub

End Class
