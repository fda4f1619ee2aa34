' Fills two license grids on the form from the database and sets which license buttons can be
' used. ReadMyLicense reads note1 and note2 from registration rows whose code matches '999',
' splits each value on "@" and adds it as a six-column row. ReadPartnersLicenses turns each
' partner's "@"-joined bankvatname into a row, followed by company, id, bulstat, taxno and a day
' count. Both methods fill the form's ds field, and only ReadMyLicense sets it to Nothing
' afterwards.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub ReadMyLicense()
        DataGridLicenses.Rows.Clear()
        Dim tmpC1 As String = ""
        Dim tmpC2 As String = ""
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select note1,note2 from registration where code like '999'")
        ' Each row overwrites both strings, so if several rows match, only the last one is shown.
        For Each r As Object In ds.Tables(0).Rows
            tmpC1 = (r(0)).ToString
            tmpC2 = r(1).ToString

        Next
        ' A length above 1 skips empty values, and the value must split into at least six parts;
        ' for example "a@b@c@d@e@f" gives six cells.
        If Len(tmpC1) > 1 Then
            Dim arr As New ArrayList
            arr.AddRange(Split(tmpC1, "@"))
            DataGridLicenses.Rows.Add(arr.Item(0).ToString, arr.Item(1).ToString, arr.Item(2).ToString, arr.Item(3).ToString, arr.Item(4).ToString, arr.Item(5).ToString)

        End If
        If Len(tmpC2) > 1 Then
            Dim arr As New ArrayList
            arr.AddRange(Split(tmpC2, "@"))
            DataGridLicenses.Rows.Add(arr.Item(0).ToString, arr.Item(1).ToString, arr.Item(2).ToString, arr.Item(3).ToString, arr.Item(4).ToString, arr.Item(5).ToString)

        End If

        ' There are only two slots (note1 and note2), so Add is disabled once both rows exist.
        If DataGridLicenses.Rows.Count = 2 Then
            ButtAddLicense.Enabled = False
        End If

        If DataGridLicenses.Rows.Count = 1 Then
            ButtAddLicense.Enabled = True
            ButtDelLicense.Enabled = True
            ButtEditLicense.Enabled = True
        End If
        If DataGridLicenses.Rows.Count = 0 Then
            ButtDelLicense.Enabled = False
            ButtEditLicense.Enabled = False
            ButtAddLicense.Enabled = True
        End If
        ds = Nothing
    End Sub
    Private Sub ReadPartnersLicenses()

        DataGridLicensesSuppliers.Rows.Clear()
        Dim tmpC1 As String = ""
        Dim arr As New ArrayList
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select bankvatname,company,id,bulstat,taxno from partners where len(bankvatname)>1")
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
            tmpC1 = ds.Tables(0).Rows(i).Item(0).ToString
            arr.Clear()
            arr.AddRange(Split(tmpC1, "@"))
            ' validdays stays 0 when there is no seventh part or it is not an integer, because the
            ' conversion error is ignored.
            Dim validdays As Integer = 0
            Try
                validdays = CType(arr.Item(6), Integer)
            Catch ex As Exception

            End Try
            DataGridLicensesSuppliers.Rows.Add(arr.Item(0).ToString, arr.Item(1).ToString, arr.Item(2).ToString, arr.Item(3).ToString, arr.Item(4).ToString, arr.Item(5).ToString, ds.Tables(0).Rows(i).Item(1).ToString, ds.Tables(0).Rows(i).Item(2).ToString, ds.Tables(0).Rows(i).Item(3).ToString, ds.Tables(0).Rows(i).Item(4).ToString, validdays)
        Next
        If DataGridLicensesSuppliers.Rows.Count > 0 Then
            For i As Integer = 0 To DataGridLicensesSuppliers.Rows.Count - 1
                ' Column 8 holds the partner's bulstat, and its trailing spaces are removed after
                ' all rows are added.
                DataGridLicensesSuppliers.Rows.Item(i).Cells(8).Value = RTrim(DataGridLicensesSuppliers.Rows.Item(i).Cells(8).Value.ToString)
            Next
        Else
            ButtEditLicenseSupplier.Enabled = False
            ButtDelLicenseSupplier.Enabled = False
        End If
        ButtCancelSupplier.Visible = False
        ButtSaveSupplier.Visible = False
        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicensesSuppliers.ReadOnly = True
    End Sub
End Class
