''' <summary>
''' A selection dialog lets the user search a partner table and pick one partner. The caller fills
''' dtPartners and sets Language before the form loads. Load then translates the captions and binds
''' the grid to an empty copy of that table. Each keystroke in the search box refills the copy with
''' rows where any column contains the typed text, ignoring case. Enter, OK or a double-click stores
''' the selected row's ID in PartnerID and closes with DialogResult.OK. Cancel closes with
''' DialogResult.Cancel.
''' </summary>
Public Class Locator
    ''' <summary>
    ''' Full partner list supplied by the caller; it must be filled before Load, because Load copies
    ''' its columns from it.
    ''' </summary>
    Public dtPartners As New DataTable
    ''' <summary>
    ''' Same columns as dtPartners but only the rows that match the current search; the grid is
    ''' bound to this table.
    ''' </summary>
    Private dtFilteredPartners As New DataTable
    ''' <summary>
    ''' Only "BG", "EN", "RU" and "RO" change the captions; any other value keeps the English
    ''' defaults below.
    ''' </summary>
    Public Language As String
    ''' <summary>
    ''' Result read by the caller; it stays 0 unless a row is confirmed while selected.
    ''' </summary>
    Public PartnerID As Integer = 0

    ''' <summary>
    ''' Default captions, used as they are when Language matches no case in Translate.
    ''' </summary>
    Private StrOK As String = "OK"
    Private StrCancel As String = "Cancel"
    Private StrMain As String = "Partners"
    'Partners
    Private strCode As String = "Code"
    Private strCompany As String = "Company"
    Private strCompany2 As String = "Company2"
    Private strMOL As String = "Owner"
    Private strMOL2 As String = "Owner (print)"
    Private strCity As String = "City"
    Private strCity2 As String = "City (print)"
    Private strAddress As String = "Address"
    Private strAddress2 As String = "Address (print)"
    Private strPhone As String = "Phone"
    Private strPhone2 As String = "Phone (print)"
    Private strFax As String = "Fax"
    Private strEmail As String = "Email"
    Private strCardNumber As String = "Card Number"

    Private Sub Locator_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Translate()

        ' Columns are not generated from the table, so the grid shows only the named columns that
        ' Translate relabels, plus ID.
        dgPartners.AutoGenerateColumns = False
        dgPartners.ReadOnly = True

        ' Copy takes the schema and rows, and clearing the rows leaves an empty table whose
        ' columns match dtPartners, so ImportRow can later copy rows into it. The dialog opens
        ' with no results.
        dtFilteredPartners = dtPartners.Copy
        dtFilteredPartners.Rows.Clear()

        dgPartners.DataSource = dtFilteredPartners
    End Sub

    Private Sub Translate()
        Select Case Language
            Case "BG"
                StrOK = "OK"
                StrCancel = "Отказ"
                StrMain = "Локатор"
                strCode = "Код"
                strCompany = "Фирма"
                strCompany2 = "Фирма (печат)"
                strMOL = "Мол"
                strMOL2 = "МОЛ (печат)"
                strCity = "Град"
                strCity2 = "Град (печат)"
                strAddress = "Адрес"
                strAddress2 = "Адрес (печат)"
                strPhone = "Телефон"
                strPhone2 = "Телефон (печат)"
                strFax = "Факс"
                strEmail = "E-mail"
                strCardNumber = "Карта №"
            Case "EN"
                StrOK = "OK"
                StrCancel = "Cancel"
                StrMain = "Locator"
                strCode = "Code"
                strCompany = "Company"
                strCompany2 = "Company (print)"
                strMOL = "Owner"
                strMOL2 = "Owner (print)"
                strCity = "City"
                strCity2 = "City (print)"
                strAddress = "Address"
                strAddress2 = "Address (print)"
                strPhone = "Phone"
                strPhone2 = "Phone (print)"
                strFax = "Fax"
                strEmail = "E-mail"
                strCardNumber = "Card Number"
            Case "RU"
                StrOK = "OK"
                StrCancel = "Отмена"
                StrMain = "Локатор"
                strCode = "Код"
                strCompany = "Фирма"
                strCompany2 = "Фирма (печать)"
                strMOL = "Мат.Отв.Лицо"
                strMOL2 = "Мат.Отв.Лицо (печать)"
                strCity = "Город"
                strCity2 = "Город (печать)"
                strAddress = "Адрес"
                strAddress2 = "Адрес (печать)"
                strPhone = "Телефон"
                strPhone2 = "Телефон (печать)"
                strFax = "Факс"
                strEmail = "E-mail"
                strCardNumber = "Карточка №"
            Case "RO"
                StrOK = "OK"
                StrCancel = "Cancel"
                StrMain = "Locator"
                strCode = "Code"
                strCompany = "Company"
                strCompany2 = "Company (print)"
                strMOL = "Owner"
                strMOL2 = "Owner (print)"
                strCity = "City"
                strCity2 = "City (print)"
                strAddress = "Address"
                strAddress2 = "Address (print)"
                strPhone = "Phone"
                strPhone2 = "Phone (print)"
                strFax = "Fax"
                strEmail = "E-mail"
                strCardNumber = "Card Number"
        End Select

        Me.Text = StrMain

        ButtOK.Text = StrOK
        ButtCancel.Text = StrCancel
        ' Looking up a column by name returns Nothing if the grid has no such column, so setting
        ' HeaderText would throw.
        dgPartners.Columns("Code").HeaderText = strCode
        dgPartners.Columns("Company").HeaderText = strCompany
        dgPartners.Columns("Company2").HeaderText = strCompany2
        dgPartners.Columns("Mol").HeaderText = strMOL
        dgPartners.Columns("Mol2").HeaderText = strMOL2
        dgPartners.Columns("City").HeaderText = strCity
        dgPartners.Columns("City2").HeaderText = strCity2
        dgPartners.Columns("Address").HeaderText = strAddress
        dgPartners.Columns("Address2").HeaderText = strAddress2
        dgPartners.Columns("Phone").HeaderText = strPhone
        dgPartners.Columns("Phone2").HeaderText = strPhone2
        dgPartners.Columns("CardNumber").HeaderText = strCardNumber
    End Sub

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtLocator_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtLocator.KeyUp
        ' Clearing the box empties the result list rather than showing every partner.
        If txtLocator.Text.Length = 0 Then
            dtFilteredPartners.Rows.Clear()
            dgPartners.DataSource = dtFilteredPartners
        Else
            ' Key code 13 is Enter: it confirms the current selection instead of searching again.
            If e.KeyCode = 13 Then
                Call CloseWindowsReturnGoodID()
            Else
                dtFilteredPartners.Rows.Clear()
                Dim found As Boolean = False

                ' A row matches if any column's text contains the search text, compared in lower
                ' case. For example, "sof" matches a Company of "Microsoft" and also a Code such
                ' as "SOF01".
                For row As Integer = 0 To dtPartners.Rows.Count - 1
                    found = False
                    For column As Integer = 0 To dtPartners.Columns.Count - 1
                        If dtPartners.Rows(row)(column).ToString.ToLower.Contains(txtLocator.Text.ToLower) Then
                            found = True
                        End If
                    Next

                    If found = True Then
                        ' ImportRow copies the row with its values into the filtered table, so
                        ' dtPartners itself is never changed.
                        dtFilteredPartners.ImportRow(dtPartners.Rows(row))
                    End If
                Next
            End If

            ' The table is rebound after each rebuild so the grid reflects the cleared and
            ' refilled rows.
            dgPartners.DataSource = dtFilteredPartners
        End If
    End Sub

    Private Sub ButtOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtOK.Click
        Call CloseWindowsReturnGoodID()
    End Sub

    Private Sub CloseWindowsReturnGoodID()
        ' With no selected row, nothing happens: the form stays open and PartnerID keeps its
        ' previous value.
        If Me.dgPartners.SelectedRows.Count > 0 Then
            ' The hidden ID column of the first selected row becomes the result; its value must
            ' convert to Integer.
            PartnerID = CInt(dgPartners.SelectedRows(0).Cells("ID").Value)
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' A double-click selects through the same path as Enter and OK, so all three return the ID the
    ''' same way.
    ''' </summary>
    Private Sub dgPartners_CellContentDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgPartners.CellContentDoubleClick
        Call CloseWindowsReturnGoodID()
    End Sub
End Class
