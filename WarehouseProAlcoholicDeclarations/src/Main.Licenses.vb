' Windows Forms logic of the main form for the OK export action, the organisation's own licences,
' supplier licences and the declaration-type checkboxes. Own licences are edited in
' DataGridLicenses, checked as day.month.year dates, joined with "@" and written to note1/note2 of
' the registration row whose code is 999. Supplier licences are picked through ComboPartners and
' added as grid rows keyed by the partner id in column 7. Each supplier row is saved as one
' "@"-joined string in that partner's bankvatname. Add and Edit make a grid editable and show
' Save/Cancel, while WorkWithPartner records whether the supplier grid is in "add" or "edit" mode
' so Cancel knows what to undo.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "INITIALIZE"

#End Region

    ''' <summary>
    ''' Scans the first table of dsAlkProd row by row, comparing column 0 with Code, and returns
    ''' column 1 of the first match. It returns "" when no row matches or the table is empty. The
    ''' return type is undeclared, so the result is an Object.
    ''' </summary>
    Private Function CheckAlkCode(ByVal Code As Integer)
        For count As Integer = 0 To dsAlkProd.Tables(0).Rows.Count - 1
            If Code = dsAlkProd.Tables(0).Rows(count).Item(0) Then
                Return dsAlkProd.Tables(0).Rows(count).Item(1)
            End If
        Next
        Return ""

    End Function

    Private Sub ButtOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtOK.Click
        ' DoEvents lets pending window messages, such as repaints, run before the export work
        ' starts.
        System.Windows.Forms.Application.DoEvents()
        ' When both boxes are checked, the declaration runs first, and a failure there exits
        ' before ExportXML is reached. When neither box is checked, nothing happens.
        If CheckXMlExport.Checked = True And CheckPrint.Checked = True Then
            Try
                ExportDekl()
            Catch ex As Exception
                MsgBox("Заполните данные организации и убедитесь, что в базе есть данные за указанный период.", MsgBoxStyle.Information, "Aлкогольная декларация")
                Exit Sub
            End Try
            ExportXML()
        ElseIf CheckPrint.Checked = True Then
            Try
                ExportDekl()
            Catch ex As Exception
                MsgBox("Заполните данные организации и убедитесь, что в базе есть данные за указанный период.", MsgBoxStyle.Information, "Aлкогольная декларация")
                Exit Sub
            End Try
        ElseIf CheckXMlExport.Checked = True Then
            ExportXML()
        End If
    End Sub

#Region "Licensies"
    ''' <summary>
    ''' Appends an empty row and enters edit mode. Add, Delete and Edit stay disabled until Save or
    ''' Cancel, so only one edit session can be open at a time.
    ''' </summary>
    Private Sub ButtAddLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddLicense.Click
        DataGridLicenses.Enabled = True
        DataGridLicenses.Rows.Add()
        ButtAddLicense.Enabled = False
        ButtDelLicense.Enabled = False
        ButtEditLicense.Enabled = False

        ButtSave.Visible = True
        ButtCancel.Visible = True

        ' CellSelect with ReadOnly off allows typing into cells. Save and Cancel restore
        ' FullRowSelect, which ButtDelLicense_Click relies on because it reads SelectedRows(0).
        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicenses.ReadOnly = False
    End Sub
    ''' <summary>
    ''' Same edit mode as Add, but without appending a row.
    ''' </summary>
    Private Sub ButtEditLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEditLicense.Click
        DataGridLicenses.Enabled = True
        ButtAddLicense.Enabled = False
        ButtDelLicense.Enabled = False
        ButtEditLicense.Enabled = False

        ButtSave.Visible = True
        ButtCancel.Visible = True

        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicenses.ReadOnly = False
    End Sub
    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        ' Add is enabled only while the grid has fewer than two rows, so at most two licences can
        ' be entered. With 1 row Add is enabled; with 2 rows it is disabled.
        If DataGridLicenses.Rows.Count < 2 Then
            ButtAddLicense.Enabled = True
        Else
            ButtAddLicense.Enabled = False
        End If
        If DataGridLicenses.Rows.Count > 0 Then
            ButtDelLicense.Enabled = True
            ButtEditLicense.Enabled = True
        End If

        ButtSave.Visible = False
        ButtCancel.Visible = False

        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicenses.ReadOnly = True

        ' Cancel only resets the buttons and grid mode itself; the grid is then handed to
        ' ReadMyLicense.
        ReadMyLicense()
    End Sub
    Private Sub ButtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSave.Click
        SaveLicences()
    End Sub
    ''' <summary>
    ''' Works in two passes: first every row's dates are validated, then the strings are built. Any
    ''' invalid date exits before the database is touched.
    ''' </summary>
    Private Sub SaveLicences()
        Dim LicencesFirstDekl As String = ""
        Dim LicencesAllDekl As String = ""
        Try
            If DataGridLicenses.Rows.Count > 0 Then
                For StartRowIndex As Integer = 0 To DataGridLicenses.Rows.Count - 1
                    Dim strDT1 As String
                    Dim strDT2 As String
                    ' An empty cell has a Nothing Value, so ToString throws; the outer Catch turns
                    ' that into the "fill in all fields" message.
                    strDT1 = DataGridLicenses.Rows(StartRowIndex).Cells(2).Value.ToString
                    strDT2 = DataGridLicenses.Rows(StartRowIndex).Cells(3).Value.ToString
                    Dim dataStartLicenses As DateTime
                    Try
                        ' de-DE parsing expects day first with dots as separators. The parsed
                        ' value is discarded; the call only proves the text is a valid date.
                        dataStartLicenses = Date.Parse(strDT1, New System.Globalization.CultureInfo("de-DE", False))
                    Catch ex As Exception
                        MsgBox("В поле 'Дата' введены недействительные данные: " & strDT1 & vbCrLf & "Формат: дд.мм.гггг")
                        Exit Sub
                    End Try
                    Try
                        dataStartLicenses = Date.Parse(strDT2, New System.Globalization.CultureInfo("de-DE", False))
                    Catch ex As Exception
                        MsgBox("В поле 'Дата' введены недействительные данные: " & strDT2 & vbCrLf & "Формат: дд.мм.гггг")
                        Exit Sub
                    End Try
                Next
                ' CountLic counts the cells already appended in the current row, so "@" is placed
                ' only between values. FirstLic counts rows, and 0 means the first row.
                Dim CountLic As Integer = 0
                Dim FirstLic As String = 0
                For MainRowIndex As Integer = 0 To DataGridLicenses.Rows.Count - 1
                    For ColIndex As Integer = 0 To DataGridLicenses.Columns.Count - 1
                        ' Row 0 goes to LicencesFirstDekl and every later row to LicencesAllDekl.
                        ' Because CountLic resets per row, each later row restarts
                        ' LicencesAllDekl. With the two-row limit this leaves the second row
                        ' there. Example: a first row A, B, C, D gives "A@B@C@D".
                        If FirstLic = 0 Then
                            If CountLic = 0 Then
                                LicencesFirstDekl = DataGridLicenses.Rows(MainRowIndex).Cells(ColIndex).Value.ToString
                            Else
                                LicencesFirstDekl = LicencesFirstDekl & "@" & DataGridLicenses.Rows(MainRowIndex).Cells(ColIndex).Value.ToString
                            End If
                            CountLic = CountLic + 1
                        Else
                            If CountLic = 0 Then
                                LicencesAllDekl = DataGridLicenses.Rows(MainRowIndex).Cells(ColIndex).Value.ToString
                            Else
                                LicencesAllDekl = LicencesAllDekl & "@" & DataGridLicenses.Rows(MainRowIndex).Cells(ColIndex).Value.ToString
                            End If
                            CountLic = CountLic + 1
                        End If
                    Next
                    FirstLic = FirstLic + 1
                    CountLic = 0
                Next
                ' Single quotes are doubled to keep them inside the SQL literals, and both strings
                ' are written in one update. When the grid is empty this is skipped, so deleting
                ' the last row leaves the stored values unchanged.
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("update registration set note1='" & LicencesFirstDekl.ToString.Replace("'", "''") & "',note2='" & LicencesAllDekl.ToString.Replace("'", "''") & "' where code like '999'")
            End If
            ' Same button rules as in ButtCancel_Click, applied once the save has succeeded.
            If DataGridLicenses.Rows.Count < 2 Then
                ButtAddLicense.Enabled = True
            Else
                ButtAddLicense.Enabled = False
            End If
            If DataGridLicenses.Rows.Count > 0 Then
                ButtDelLicense.Enabled = True
                ButtEditLicense.Enabled = True
            End If

            ButtSave.Visible = False
            ButtCancel.Visible = False
            ButtOK.Focus()
            DataGridLicenses.Select()
            DataGridLicenses.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            DataGridLicenses.ReadOnly = True
        Catch ex As Exception
            MsgBox("Заполните все данные в полях по лицензиям организации.", MsgBoxStyle.Information, "Aлкогольная декларация")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' With no selected row, SelectedRows(0) throws and the "no licence selected" message is shown.
    ''' A confirmed removal is saved at once through SaveLicences.
    ''' </summary>
    Private Sub ButtDelLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDelLicense.Click
        Try
            Dim d As DialogResult
            d = MessageBox.Show(ChrW(&H200B) & "Желаете удалить следующую лицензию: серия:" & DataGridLicenses.SelectedRows(0).Cells(0).Value.ToString & " номер:" & DataGridLicenses.SelectedRows(0).Cells(1).Value.ToString & " ?", "Внимание!", MessageBoxButtons.YesNo)
            If d = DialogResult.Yes Then
                DataGridLicenses.Rows.Remove(DataGridLicenses.SelectedRows(0))
                SaveLicences()
            End If
        Catch ex As Exception
            MsgBox("Не выбрана лицензия", MsgBoxStyle.Information, "Aлкогольная декларация")
            Exit Sub
        End Try
    End Sub

#End Region

#Region "Licensies Supplier"
    ''' <summary>
    ''' Fills the combo with partners whose id is above 1 and that are not deleted, sorted by
    ''' company, using id as the value. The grid only becomes editable after ButtAddSupplierToTable
    ''' adds a row.
    ''' </summary>
    Private Sub ButtAddLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddLicenseSupplier.Click
        ComboPartners.Visible = True
        ' ds is form-level state and is replaced here with the partner list.
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select company,id from partners where id>1 AND Deleted=0 order by company ")
        ComboPartners.DataSource = ds.Tables(0)
        ComboPartners.DisplayMember = "company"
        ComboPartners.ValueMember = "id"

        ButtAddSupplierToTable.Visible = True
        ButtAddLicenseSupplier.Enabled = False
        ButtEditLicenseSupplier.Enabled = False
        ButtDelLicenseSupplier.Enabled = False
        ButtSaveSupplier.Visible = True
        ButtCancelSupplier.Visible = True
        ButtAddLicenseSupplier.Visible = True
    End Sub
    Private Sub ButtEditLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEditLicenseSupplier.Click
        ' Marks edit mode so ButtCancelSupplier_Click rebuilds the grid instead of removing a row.
        WorkWithPartner = "edit"
        ButtSaveSupplier.Visible = True
        ButtCancelSupplier.Visible = True

        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicensesSuppliers.ReadOnly = False
    End Sub
    ''' <summary>
    ''' Clears the partner's stored licence in the database before removing the grid row, so the
    ''' deletion takes effect without pressing Save. A non-numeric id in cell 7 makes CLng throw,
    ''' which is caught below.
    ''' </summary>
    Private Sub ButtDelLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDelLicenseSupplier.Click
        Try
            Dim d As DialogResult
            d = MessageBox.Show(ChrW(&H200B) & "Желаете удалить следующую лицензию: серия:" & DataGridLicensesSuppliers.SelectedRows(0).Cells(0).Value.ToString & " номер:" & DataGridLicensesSuppliers.SelectedRows(0).Cells(1).Value.ToString & " ?", "Внимание!", MessageBoxButtons.YesNo)
            If d = DialogResult.Yes Then
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Partners SET BankVATName='' WHERE ID=" & CLng(DataGridLicensesSuppliers.SelectedRows(0).Cells(7).Value.ToString) & "")
                DataGridLicensesSuppliers.Rows.Remove(DataGridLicensesSuppliers.SelectedRows(0))
            End If
        Catch ex As Exception
            MsgBox("Не выбрана лицензия", MsgBoxStyle.Information, "Aлкогольная декларация")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Each row is validated and written on its own. A bad row exits the loop with the rows before
    ''' it already saved and edit mode still open.
    ''' </summary>
    Private Sub ButtSaveSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSaveSupplier.Click
        Dim licences As String = ""
        For StartRowIndex As Integer = 0 To DataGridLicensesSuppliers.Rows.Count - 1
            Dim strDT1 As String
            Dim strDT2 As String
            strDT1 = DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(2).Value.ToString
            strDT2 = DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(3).Value.ToString
            ' A value of 1 in cell 10 skips both date checks. Rows added through
            ' ButtAddSupplierToTable start with "0", so their dates are checked.
            If DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(10).Value = 1 Then
            Else
                Dim dataStartLicenses As DateTime
                Try
                    dataStartLicenses = Date.Parse(strDT1, New System.Globalization.CultureInfo("de-DE", False))
                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & strDT1 & vbCrLf & "Формат: дд.MM.гггг")
                    Exit Sub
                End Try
                Try
                    dataStartLicenses = Date.Parse(strDT2, New System.Globalization.CultureInfo("de-DE", False))
                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & strDT2 & vbCrLf & "Формат: дд.MM.гггг")
                    Exit Sub
                End Try
            End If
            ' In VB, a string compared with Nothing equals it when empty, so an empty Type cell is
            ' rejected here. A Nothing cell makes ToString throw, and that is not caught.
            If DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(4).Value.ToString = Nothing Then
                MsgBox("Не указан вид деятельности в поле Тип")
                Exit Sub
            Else
                ' Stores columns 0–5 and column 10 joined by "@"; columns 6–9 are not stored.
                ' Example: series S, number 1, dates D1 and D2, type T, column 5 X and flag 0 give
                ' "S@1@D1@D2@T@X@0".
                licences = DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(0).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(1).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(2).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(3).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(4).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(5).Value.ToString & "@" & DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(10).Value.ToString
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("update partners set bankvatname='" & licences.ToString.Replace("'", "''") & "' where id=" & CLng(DataGridLicensesSuppliers.Rows(StartRowIndex).Cells(7).Value.ToString) & "")
            End If
        Next
        ' Leaves add/edit mode and rebuilds the grid through ReadPartnersLicenses after all rows
        ' are written.
        WorkWithPartner = ""
        ReadPartnersLicenses()
        ComboPartners.Visible = False
        ButtAddSupplierToTable.Visible = False
        ButtSaveSupplier.Visible = False
        ButtCancelSupplier.Visible = False
        ButtAddLicenseSupplier.Enabled = True
        If DataGridLicensesSuppliers.Rows.Count > 0 Then
            ButtDelLicenseSupplier.Enabled = True
            ButtEditLicenseSupplier.Enabled = True
        End If
    End Sub
    Private Sub ButtCancelSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancelSupplier.Click
        ' In add mode the row added by ButtAddSupplierToTable is the last row, so removing the
        ' last row discards it.
        If WorkWithPartner = "add" Then
            If DataGridLicensesSuppliers.Rows.Count > 0 Then
                DataGridLicensesSuppliers.Rows.Remove(DataGridLicensesSuppliers.Rows(DataGridLicensesSuppliers.Rows.Count - 1))
            End If
        End If
        ' Edit mode hands the grid to ReadPartnersLicenses, so typed changes are not kept in the
        ' grid.
        If WorkWithPartner = "edit" Then
            ReadPartnersLicenses()
        End If
        WorkWithPartner = ""
        ComboPartners.Visible = False
        ButtAddSupplierToTable.Visible = False

        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicensesSuppliers.ReadOnly = True
        ButtAddLicenseSupplier.Enabled = True

        If DataGridLicensesSuppliers.Rows.Count > 0 Then
            ButtDelLicenseSupplier.Enabled = True
            ButtEditLicenseSupplier.Enabled = True
        End If

        ButtSaveSupplier.Visible = False
        ButtCancelSupplier.Visible = False

    End Sub
    ''' <summary>
    ''' Rejects a partner whose id already appears in column 7 of any row. If the combo is empty,
    ''' SelectedValue is Nothing and ToString throws, which leads to the "no partners" message.
    ''' </summary>
    Private Sub ButtAddSupplierToTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddSupplierToTable.Click
        Try
            For count As Integer = 0 To DataGridLicensesSuppliers.Rows.Count - 1
                If ComboPartners.SelectedValue = DataGridLicensesSuppliers.Rows(count).Cells(7).Value Then
                    MsgBox("У выбранного партнера уже введена лицензия!", MsgBoxStyle.Information, "Внимание")
                    Exit Sub
                End If
            Next
            ' Adds 11 cells: columns 0–5 are left blank for the user, 6 holds the company name, 7
            ' the id used when saving, and 10 is "0" so the dates get validated.
            DataGridLicensesSuppliers.Rows.Add("", "", "", "", "", "", ComboPartners.Text.ToString, ComboPartners.SelectedValue.ToString, "", "", "0")
            DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.CellSelect
            DataGridLicensesSuppliers.ReadOnly = False
            WorkWithPartner = "add"
        Catch ex As Exception
            MsgBox("Отсутствуют партнеры в базе или указанный партнер не найден. Создайте партнера в Telbebex Склад Pro.", MsgBoxStyle.Information, "Aлкогольные декларации")
            Exit Sub
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Keeps CheckFirstDecl and CheckChange mutually exclusive, and allows a correction number only
    ''' for a change declaration. Setting the other box fires its handler, and the chain stops
    ''' because assigning an unchanged Checked raises no event.
    ''' </summary>
    Private Sub CheckFirstDecl_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckFirstDecl.CheckedChanged
        If CheckFirstDecl.Checked = True Then
            CheckChange.Checked = False
            BoxCorrectionNumber.Enabled = False
            BoxCorrectionNumber.Text = ""
        Else
            CheckChange.Checked = True
            BoxCorrectionNumber.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Trace: the user checks CheckChange, which unchecks CheckFirstDecl. Its handler then sets
    ''' CheckChange to True, which is already its value, so no further event fires and
    ''' BoxCorrectionNumber ends enabled.
    ''' </summary>
    Private Sub CheckChange_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckChange.CheckedChanged
        If CheckChange.Checked = True Then
            CheckFirstDecl.Checked = False
            BoxCorrectionNumber.Enabled = True
        Else
            CheckFirstDecl.Checked = True
            BoxCorrectionNumber.Enabled = False
        End If
    End Sub

End Class
