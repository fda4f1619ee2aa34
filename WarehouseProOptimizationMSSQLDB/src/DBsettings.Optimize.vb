' Copies data from an existing database into a newly created one and then shrinks the new
' database's files, driven by a button on this settings form and run on the BackgroundWorker
' OptimizeAll. The click handler first checks the user's choices. It then reads the old database's
' version from its [system] table and starts the worker only when that version equals "3.07". The
' worker calls CreateOptimizedDB, importdata and flushsqllog in that order, and each reports
' percentages that ProgressChanged shows in a label and a bar. RunWorkerCompleted either
' re-enables the inputs after an error or closes the form, and all steps share class members such
' as Server, Login, Password, Language, OldDBName and NewDBName.
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole copy as one T-SQL batch on a connection whose Initial Catalog is newdata.
    ''' Unqualified catalog views therefore resolve in the new database, and old tables are reached
    ''' through three-part names built from oldname.
    ''' </summary>
    Public Function importdata(newdata As String, olddata As String)
        ' ReportProgress needs the worker's WorkerReportsProgress set to True, or it throws
        ' InvalidOperationException.
        OptimizeAll.ReportProgress(35)
        ' SQL runs only when DatabaseType is 1 and SrvVer is at least 9. Otherwise the function
        ' returns at once and touches neither database.
        If DatabaseType = 1 And SrvVer >= 9 Then
            Dim sqlimport, query As String
            sqlimport = "Data Source=" + Server + ";" + "Initial Catalog=" + newdata + ";" + "Persist Security Info=True" + ";" + "User ID=" + Login + ";" + "Password=" + Password + ";" + "Packet Size=4096;"
            Dim dataconnect As New SqlConnection(sqlimport)
            Dim datacmd As SqlCommand
            datacmd = dataconnect.CreateCommand

            ' Doubling ] keeps the name valid inside [ ] brackets, and doubling ' keeps it valid
            ' inside the quoted strings handed to exec. For example, my]db'x becomes my]]db''x,
            ' the string literal reads back as [my]]db'x], and that names my]db'x.
            Dim newname As String = Replace(Replace(newdata, "]", "]]"), "'", "''")
            Dim oldname As String = Replace(Replace(olddata, "]", "]]"), "'", "''")

            ' The cursor reads sys.tables of the new database, because the connection's Initial
            ' Catalog is newdata. Each table there is emptied and refilled from the table of the
            ' same name in the old database. The old table must have every column the new one
            ' lists. Constraint checks are off while the tables fill and on again once all are
            ' filled.
            query = "Declare @name as varchar(max)" + vbCrLf _
                    + "DECLARE DB_cursor CURSOR FOR" + vbCrLf _
                    + "select  name  from sys.tables" + vbCrLf _
                    + "OPEN DB_cursor" + vbCrLf _
                    + "FETCH NEXT FROM DB_cursor into @name" + vbCrLf _
                    + "WHILE @@FETCH_STATUS = 0 " + vbCrLf _
                    + "   if @@FETCH_STATUS = 0 " + vbCrLf _
                    + "   BEGIN" + vbCrLf _
                    + vbTab + "   declare @coll as varchar(max)" + vbCrLf _
                    + vbTab + "   set @coll = (SELECT '['+[name] +']'+','" + vbCrLf _
                    + vbTab + "   FROM syscolumns" + vbCrLf _
                    + "       WHERE id = (SELECT id FROM sysobjects WHERE type = 'U' AND [Name] = @name)" + vbCrLf _
                    + "       FOR XML PATH(''))" + vbCrLf _
                    + vbTab + "   set @coll = LEFT((select @coll),LEN((select @coll))-1)" + vbCrLf _
                    + vbTab + "  if (@name not in ('Network','System'))" + vbCrLf _
                    + vbTab + "  begin" + vbCrLf _
                    + vbTab + " exec('delete from [" + newname + "].[dbo].['+ @name + '] '); " + vbCrLf _
                    + "    exec('ALTER TABLE [" + newname + "].[dbo].['+ @name + '] NOCHECK CONSTRAINT ALL'); " + vbCrLf _
                    + "    exec('SET IDENTITY_INSERT [" + newname + "].[dbo].['+ @name + '] ON;' + " + vbCrLf _
                    + "    'insert into [" + newname + "].[dbo].['+@name+'] ('+@coll+') ' + " + vbCrLf _
                    + "    'select '+@coll +' from [" + oldname + "].[dbo].['+@name+']'); " + vbCrLf _
                    + vbTab + " end " + vbCrLf _
                    + "    if ( ('['+@name+']')='[System]')" + vbCrLf _
                    + "    Begin" + vbCrLf _
                    + vbTab + " exec('delete from [" + newname + "].[dbo].['+ @name + '] '); " + vbCrLf _
                    + "    exec('insert into [" + newname + "].[dbo].['+@name+'] ('+@coll+') ' + " + vbCrLf _
                    + "    'select '+@coll +' from [" + oldname + "].[dbo].['+@name+']'); " + vbCrLf _
                    + "    End" + vbCrLf _
                    + "    FETCH NEXT FROM DB_cursor into @name;" + vbCrLf _
                    + "    END" + vbCrLf _
                    + "CLOSE DB_cursor" + vbCrLf _
                    + "DEALLOCATE DB_cursor" + vbCrLf _
                    + "EXEC sp_MSforeachtable 'ALTER TABLE ? CHECK CONSTRAINT ALL'"

            ' The batch builds @coll for each table. FOR XML PATH('') joins '[a],' and '[b],' into
            ' '[a],[b],', and LEFT then drops the last character, giving '[a],[b]'. Network is
            ' skipped, and System is copied without IDENTITY_INSERT. Every other table sets
            ' IDENTITY_INSERT ON in the same exec string as its insert, so the setting is in force
            ' for that insert and old identity values are kept.
            OptimizeAll.ReportProgress(40)
            datacmd.CommandText = query
            ' CommandTimeout is in seconds, and 10,000,000 seconds is about 115 days, so a long
            ' copy does not time out on the client side.
            datacmd.CommandTimeout = 10000000
            ' Finally closes the connection even when ExecuteNonQuery throws. The exception still
            ' leaves importdata and DoWork and reaches RunWorkerCompleted as e.Error.
            Try
                dataconnect.Open()
                datacmd.ExecuteNonQuery()
            Finally
                dataconnect.Close()
            End Try
            ' Progress jumps from 40 to 80 in one step because the whole copy is a single blocking
            ' call.
            OptimizeAll.ReportProgress(80)
            Return DBImport
        Else
            Return Not DBImport
        End If
    End Function

    ''' <summary>
    ''' Sets the recovery model to SIMPLE, shrinks the file with id 2 toward a 1 MB target, then
    ''' sets the model back to FULL. Returns True after running and False when the server condition
    ''' fails.
    ''' </summary>
    Public Function flushsqllog(database As String)
        If DatabaseType = 1 And SrvVer >= 9 Then
            OptimizeAll.ReportProgress(85)
            ' Only ] is doubled because the name appears only inside brackets here, not inside a
            ' quoted string.
            Dim dbname As String = Replace(database, "]", "]]")
            Dim sqlquery As String = ""
            sqlquery = "ALTER DATABASE [" + dbname + "] SET RECOVERY SIMPLE;" + vbCrLf _
                + "DBCC SHRINKFILE (2, 1);" + vbCrLf _
                + "ALTER DATABASE [" + dbname + "] SET RECOVERY FULL;"
            ' Initial Catalog is the target database, so DBCC SHRINKFILE acts on that database's
            ' files.
            Dim sqlimport As String = "Data Source=" + Server + ";" + "Initial Catalog=" + database + ";" + "Persist Security Info=True" + ";" + "User ID=" + Login + ";" + "Password=" + Password + ";" + "Packet Size=4096;"
            Dim dataconnect As New SqlConnection(sqlimport)
            Dim datacmd As SqlCommand = dataconnect.CreateCommand
            OptimizeAll.ReportProgress(90)
            datacmd.CommandText = sqlquery
            datacmd.CommandTimeout = 10000000
            Try
                dataconnect.Open()
                datacmd.ExecuteNonQuery()
            Finally
                dataconnect.Close()
            End Try
            OptimizeAll.ReportProgress(100)
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: an old database is selected, a new name is typed, the two names
    ''' differ, and the old version can be read. Each failure shows a message in the current
    ''' Language and returns without starting the worker.
    ''' </summary>
    Private Sub OtimizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptimizeButton.Click
        Dim msgnewdb, msgolddb, msgold, errormsg, errortitle As String
        msgnewdb = ""
        msgolddb = ""
        msgold = ""
        errortitle = ""
        If Language = "bg" Then
            errortitle = "Грешка!"
        End If
        If Language = "en" Then
            errortitle = "Error!"
        End If
        If Language = "ru" Then
            errortitle = "Ошибка!"
        End If
        If Language = "ro" Then
            errortitle = "Eroare!"
        End If
        If ComboBox1.SelectedItem Is Nothing Then
            If Language = "bg" Then
                msgold = "Трябва да изберете стара база за да продължите с оптимизацията!!!!"
            End If
            If Language = "en" Then
                msgold = "You must choose an old database to continue with the optimization!!!!"
            End If
            If Language = "ru" Then
                msgold = "Вы должны выбрать старую базу данных, чтобы продолжить оптимизацию!!!"
            End If
            If Language = "ro" Then
                msgold = "Alegeți vechea bază de date pentru a continua optimizarea!!!"
            End If
            MsgBox(msgold, MsgBoxStyle.Critical, errortitle)
        Else
            ' Re-read here so OldDBName holds the current selection at the moment the worker
            ' starts, whether or not SelectedIndexChanged fired.
            OldDBName = ComboBox1.SelectedItem.ToString()

            If ((TextBox1.Text.ToString()) = "") Then
                If Language = "bg" Then
                    msgnewdb = "Трябва да напишете име на новата база за да продължите с оптимизацията!!!!"
                End If
                If Language = "en" Then
                    msgnewdb = "You should write the name of the new database to continue with the optimization!!!!"
                End If
                If Language = "ru" Then
                    msgnewdb = "Вы должны написать имя новой базы данных, чтобы продолжить оптимизацию!!!!"
                End If
                If Language = "ro" Then
                    msgnewdb = "Scrieți denumirea noii baze de date pentru a continua optimizarea!!!"
                End If
                MsgBox(msgnewdb, MsgBoxStyle.Critical, errortitle)
            Else
                If (TextBox1.Text.ToString() = OldDBName) Then
                    If Language = "bg" Then
                        msgolddb = "Не може да имате еднакви имена на базите!"
                    End If
                    If Language = "en" Then
                        msgolddb = "Choose different name for each database!"
                    End If
                    If Language = "ru" Then
                        msgolddb = "Выберите другое имя для базы данных!"
                    End If
                    If Language = "ro" Then
                        msgolddb = "Alegeți o denumire nouă pentru fiecare bază de date!"
                    End If
                    MsgBox(msgolddb, MsgBoxStyle.Critical, errortitle)

                Else
                    ' Reads the version from the old database's [system] table over a separate,
                    ' short-lived connection.
                    Dim oldquery As String = "select [version] from [system]"
                    Dim oldconnectdata As String = "Data Source=" + Server + ";" + "Initial Catalog=" + OldDBName + ";" + "Persist Security Info=True" + ";" + "User ID=" + Login + ";" + "Password=" + Password
                    Dim oldconnect As New SqlConnection(oldconnectdata)
                    Dim oldcmd As SqlCommand = oldconnect.CreateCommand
                    oldcmd.CommandText = oldquery
                    Dim oldreader As SqlDataReader = Nothing
                    Try
                        oldconnect.Open()
                        oldreader = oldcmd.ExecuteReader()
                        ' Each row overwrites DatabaseVer, so with several rows the last one read
                        ' wins. With no rows, DatabaseVer keeps whatever value it held before.
                        While oldreader.Read()
                            ' GetString needs a string column, or it throws InvalidCastException,
                            ' which the Catch below handles.
                            DatabaseVer = oldreader.GetString(0)
                        End While
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, errortitle)
                        ' Exit Sub inside Catch still runs Finally, so the reader and connection
                        ' are closed before the handler returns.
                        Exit Sub
                    Finally
                        If oldreader IsNot Nothing Then oldreader.Close()
                        oldconnect.Close()
                    End Try

                    ' Only the exact string "3.07" starts the worker.
                    If DatabaseVer = "3.07" Then
                        ' Disabling the inputs stops a second click from calling RunWorkerAsync
                        ' while the worker is busy, which would throw InvalidOperationException.
                        ' It also keeps the selections fixed during the run.
                        OptimizeButton.Enabled = False
                        ComboBox1.Enabled = False
                        TextBox1.Enabled = False
                        OptimizeAll.RunWorkerAsync()
                    Else
                        errormsg = ""
                        ' The title is reset and rebuilt here without the exclamation mark used in
                        ' the earlier messages.
                        errortitle = ""
                        If Language = "bg" Then
                            errormsg = "Поддържа се версия на базата данни 3.07.XXX!"
                        End If
                        If Language = "en" Then
                            errormsg = "Supported database version 3.07.XXX!"
                        End If
                        If Language = "ru" Then
                            errormsg = "Поддерживаемые версии базы данных 3.07.XXX!"
                        End If
                        If Language = "ro" Then
                            errormsg = "Versiunile suportate a bazelor de date 3.07.XXX!"
                        End If
                        If Language = "bg" Then
                            errortitle = "Грешка"
                        End If
                        If Language = "en" Then
                            errortitle = "Error"
                        End If
                        If Language = "ru" Then
                            errortitle = "Ошибка"
                        End If
                        If Language = "ro" Then
                            errortitle = "Eroare"
                        End If
                        MsgBox(errormsg, MsgBoxStyle.Critical, errortitle)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Keeps OldDBName in step with the combo box whenever the user changes the selection.
        OldDBName = ComboBox1.SelectedItem.ToString()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so it touches no controls. The three steps run in sequence,
    ''' and an exception in any of them skips the rest and surfaces in RunWorkerCompleted.
    ''' </summary>
    Private Sub OptimizeAll_DoWork(sender As Object, e As DoWorkEventArgs) Handles OptimizeAll.DoWork
        CreateOptimizedDB()
        importdata(NewDBName, OldDBName)
        flushsqllog(NewDBName)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Each reported value, from 35 to 100, must lie within the bar's
    ''' Minimum and Maximum, or setting Value throws.
    ''' </summary>
    Private Sub OptimizeAll_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles OptimizeAll.ProgressChanged
        resultlable.Text = e.ProgressPercentage.ToString() + "%"
        resultBar.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' This runs on the UI thread after DoWork ends, then closes the form unless DoWork failed.
    ''' </summary>
    Private Sub OptimizeAll_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles OptimizeAll.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            MsgBox(e.Error.Message, MsgBoxStyle.Critical)
            ' Re-enabling the inputs lets the user change the choices and start again after a
            ' failure.
            OptimizeButton.Enabled = True
            ComboBox1.Enabled = True
            TextBox1.Enabled = True
            Exit Sub
        End If
        Dim resultmsg As String = ""
        Dim resulttitle As String = ""
        If Language = "bg" Then
            resultmsg = "Създаването на оптимизирана база данни и прехвърлянето на данните от старата база завърши успешно"
        End If
        If Language = "en" Then
            resultmsg = "Creating optimized database and transfer data from the old database completed successfully"
        End If
        If Language = "ru" Then
            resultmsg = "Создание оптимизированной базы данных и передача данных из старой базы данных успешно завершена"
        End If
        If Language = "ro" Then
            resultmsg = "Crearea bazei de date optimizate și transmiterea datelor din vechea bază, a fost reușită"
        End If
        If Language = "bg" Then
            resulttitle = "Информация"
        End If
        If Language = "en" Then
            resulttitle = "Infromation"
        End If
        If Language = "ru" Then
            resulttitle = "Информация"
        End If
        If Language = "ro" Then
            resulttitle = "Informații"
        End If
        MsgBox(resultmsg, MsgBoxStyle.Information, resulttitle)
        ' MsgBox is modal, so the form closes only after the user dismisses the success message.
        Me.Close()
    End Sub
End Class
