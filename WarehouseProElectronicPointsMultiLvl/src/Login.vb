Imports JalreTia.GlobalData

''' <summary>
''' Opened by the plug-in when automatic charge is off: the Warehouse Pro user signs in and Main
''' opens for that user with the language and the period condition (Dates) the plug-in set.
''' </summary>
Public Class Login
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read by Login_Load to choose the label language and copied to Main by SignIn, so it must be
    ''' set before the form is shown.
    ''' </summary>
    Public Language As String
    ''' <summary>
    ''' Passed unchanged to Main, which appends it inside its sales query, so it must be empty or a
    ''' complete condition starting with AND.
    ''' </summary>
    Public Dates As String

    ''' <summary>
    ''' DropDownList allows only listed names, and SignIn matches on the displayed name text rather
    ''' than on the ID.
    ''' </summary>
    Friend WithEvents CbUser As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Friend WithEvents BoxPassword As New TextBox With {.UseSystemPasswordChar = True, .Width = 200}
    Friend WithEvents ButtOK As New Button With {.Text = "OK"}
    Friend WithEvents ButtCancel As New Button With {.Text = "Cancel"}
    Private LblUser As New Label With {.Text = "User", .AutoSize = True}
    Private LblPassword As New Label With {.Text = "Password", .AutoSize = True}
    Private StrWrong As String = "Wrong user or password"

    Public Sub New()
        Text = "Multi level marketing"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Two columns pair each label with its field, and the two buttons share the last row.
        Dim table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        table.Controls.AddRange(New Control() {LblUser, CbUser, LblPassword, BoxPassword, ButtOK, ButtCancel})
        Controls.Add(table)
        AcceptButton = ButtOK
        CancelButton = ButtCancel
    End Sub

    Private Sub Login_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any other language keeps the English defaults, and the OK button is never translated.
        Select Case Language
            Case "BG"
                LblUser.Text = "Потребител" : LblPassword.Text = "Парола" : ButtCancel.Text = "Отказ" : StrWrong = "Грешен потребител или парола"
            Case "RU"
                LblUser.Text = "Пользователь" : LblPassword.Text = "Пароль" : ButtCancel.Text = "Отмена" : StrWrong = "Неверный пользователь или пароль"
            Case "RO"
                LblUser.Text = "Utilizator" : LblPassword.Text = "Parola" : ButtCancel.Text = "Anulare" : StrWrong = "Utilizator sau parola gresita"
        End Select
        ' Only users not marked deleted are listed, ordered by name.
        CbUser.DataSource = WHPro.dbApp.ExecuteDataset("SELECT ID, Name FROM Users WHERE Deleted=0 ORDER BY Name").Tables(0)
        CbUser.DisplayMember = "Name"
        CbUser.ValueMember = "ID"
    End Sub

    ''' <summary>
    ''' Checks the user and password against Users and returns the Main form for that user, or
    ''' Nothing when they do not match.
    ''' </summary>
    Friend Function SignIn() As Main
        ' The ? placeholders take the selected name and the typed password in order. If several
        ' rows match, the first row decides the ID and the level.
        Dim dt As DataTable = WHPro.dbApp.ExecuteDataset("SELECT ID, UserLevel FROM Users WHERE Name=? AND Password=? AND Deleted=0", CbUser.Text, BoxPassword.Text).Tables(0)
        If dt.Rows.Count = 0 Then Return Nothing
        Dim f As New Main
        f.UserID = CInt(dt.Rows(0)("ID"))
        ' Main hides its Settings button when this level is below 3.
        f.UserLevel = CByte(dt.Rows(0)("UserLevel"))
        f.Language = Language
        f.Dates = Dates
        Return f
    End Function

    Private Sub ButtOK_Click(sender As Object, e As EventArgs) Handles ButtOK.Click
        Dim f As Main = SignIn()
        ' On a failed match the dialog stays open so that the user can try again.
        If f Is Nothing Then
            MsgBox(StrWrong, MsgBoxStyle.Critical, Text)
            Exit Sub
        End If
        f.Show()
        Close()
    End Sub

    Private Sub ButtCancel_Click(sender As Object, e As EventArgs) Handles ButtCancel.Click
        Close()
    End Sub
End Class
