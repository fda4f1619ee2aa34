''' <summary>
''' Lets a user choose how the points system is configured, how many levels it has and what
''' percentage of sales each level earns, and stores the choices in the application's My.Settings.
''' On load the captions are translated, and then the stored level depth, system type and per-level
''' percentages are copied into the combo box, radio buttons and grid. The Loaded flag stays False
''' until loading ends, so control events raised while the form fills itself are ignored. Saving
''' writes the grid back to the FieldN settings, persists them and restarts the application;
''' cancelling reopens the main form with the same user context.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Set by the opening form before Show and read in Translate; it is passed on to Main on
    ''' cancel.
    ''' </summary>
    Public Language As String
    Public dtPartners As DataTable
    Public UserID As Integer
    Public UserLevel As Byte
    ''' <summary>
    ''' Guards cbLevels_SelectedIndexChanged, because LoadAndSetFromSettings assigns SelectedIndex
    ''' and would otherwise trigger a grid rebuild with zero percentages.
    ''' </summary>
    Private Loaded As Boolean = False

    ''' <summary>
    ''' These English captions are the defaults. A Language value that matches no Case keeps them,
    ''' so the percent header then reads "Perc. from sales" rather than the EN text "% from sales".
    ''' </summary>
    Dim StrApplicationWillbeRestarted As String = "Application will be restarted to take new settings"
    Dim StrSystemType As String = "System type"
    Dim StrDepthOfField As String = "Depth of field"
    Dim StrRadioElectronicPointsAcumulate As String = "Electronic Points Acumulate"
    Dim StrLevel As String = "Level"
    Dim StrPercFromSales As String = "Perc. from sales"
    Dim StrSave As String = "Save"
    Dim StrCancel As String = "Cancel"

    Private Sub Settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Translate runs before the grid is filled because it sets the headers of columns 0 and 1,
        ' which must already exist from the designer.
        Translate()
        LoadAndSetFromSettings()
        Loaded = True
    End Sub

    Private Sub Translate()

        'Form Settings

        Select Case Language
            Case "BG"
                StrApplicationWillbeRestarted = "Приложението ще се рестартира за да се приложат новите настройки"
                StrSystemType = "Тип система"
                StrDepthOfField = "Нива на системата"
                StrRadioElectronicPointsAcumulate = "Натрупване на електронни точки"
                StrLevel = "Ниво"
                StrPercFromSales = "% от продажби"
                StrSave = "Запис"
                StrCancel = "Отказ"

            Case "EN"
                StrApplicationWillbeRestarted = "Application will be restarted to take new settings"
                StrSystemType = "System type"
                StrDepthOfField = "Depth of field"
                StrRadioElectronicPointsAcumulate = "Electronic Points Acumulate"
                StrLevel = "Level"
                StrPercFromSales = "% from sales"
                StrSave = "Save"
                StrCancel = "Cancel"

            Case "RU"
                StrApplicationWillbeRestarted = "Программа должна быть перезапущена, чтобы сделанные настройки имели эффект!"
                StrSystemType = "Тип системы"
                StrDepthOfField = "Уровни системы"
                StrRadioElectronicPointsAcumulate = "Накапливание электронных точек"
                StrLevel = "Уровень"
                StrPercFromSales = "% продаж"
                StrSave = "Сохранить"
                StrCancel = "Отмена"

            Case "RO"
                StrApplicationWillbeRestarted = "Cererea va fi repornit în scopul de a aplica noile setări"
                StrSystemType = "Tip sistem"
                StrDepthOfField = "Profunzime a sistemului"
                StrRadioElectronicPointsAcumulate = "Acumularea de produse electronice"
                StrLevel = "Nivel"
                StrPercFromSales = "Procent din vânzări"
                StrSave = "Inregistrare"
                StrCancel = "Refuz"

        End Select

        GroupBox1.Text = StrSystemType
        RadioPoints.Text = StrRadioElectronicPointsAcumulate
        lblDepthOfVield.Text = StrDepthOfField

        TabControl1.TabPages(0).Text = StrRadioElectronicPointsAcumulate


        DGVELPoints.Columns(0).HeaderText = StrLevel
        DGVELPoints.Columns(1).HeaderText = StrPercFromSales

    End Sub

    Private Sub LoadAndSetFromSettings()

        ' The combo index and the depth are the same number: index 3 means levels 0 to 3, which is
        ' four grid rows.
        cbLevels.SelectedIndex = My.Settings.LevelDepth

        Select Case My.Settings.SystemType
            Case 1
                RadioPoints.Checked = True
                ' The grid is cleared so that reloading never appends rows after existing ones.
                DGVELPoints.Rows.Clear()
                Dim arr As String()
                ' The loop bound is inclusive, and only cases 0 to 14 exist, so at most 15 rows
                ' appear; a depth above 14 adds nothing past level 14.
                For i As Integer = 0 To My.Settings.LevelDepth
                    Select Case i
                        Case 0
                            ' Each FieldN string is "percent;x;y" and only the part before the
                            ' first semicolon is shown. For example, "2.5;0;0" shows 2.5 in the
                            ' percent column next to the level number.
                            arr = My.Settings.Field0.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 1
                            arr = My.Settings.Field1.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 2
                            arr = My.Settings.Field2.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 3
                            arr = My.Settings.Field3.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 4
                            arr = My.Settings.Field4.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 5
                            arr = My.Settings.Field5.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 6
                            arr = My.Settings.Field6.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 7
                            arr = My.Settings.Field7.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 8
                            arr = My.Settings.Field8.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 9
                            arr = My.Settings.Field9.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 10
                            arr = My.Settings.Field10.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 11
                            arr = My.Settings.Field11.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 12
                            arr = My.Settings.Field12.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 13
                            arr = My.Settings.Field13.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                        Case 14
                            arr = My.Settings.Field14.Split(";"c)
                            DGVELPoints.Rows.Add(i, arr(0))
                     End Select
                Next
                'SystemType1
            Case 2
                ' For system types 2 and 3 the grid is left empty and only the radio is checked.
                ' Its CheckedChanged handler then switches the enabled tab page.
                RadioDiscount.Checked = True
                'SystemType2
            Case 3
                RadioUnknown.Checked = True
                'SystemType3
        End Select
    End Sub

    Private Sub cbLevels_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLevels.SelectedIndexChanged
        ' During loading the grid is built from stored values, and resetting it here would replace
        ' them with zeros.
        If Not Loaded Then Exit Sub

        DGVELPoints.Rows.Clear()
        ' Choosing a new depth discards any edited percentages: index 2 yields rows 0, 1 and 2,
        ' each with "0".
        For i As Integer = 0 To cbLevels.SelectedIndex
            DGVELPoints.Rows.Add(i, "0")
        Next

    End Sub

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        ' A fresh Main form receives the same user, level and language, and AddEditID 0, before
        ' this form closes, so nothing set here is saved.
        Dim FormMain As New Main
        FormMain.UserID = UserID
        FormMain.UserLevel = UserLevel
        FormMain.Language = Language
        FormMain.AddEditID = 0
        FormMain.Show()
        Me.Close()
    End Sub

    Private Sub ButtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSave.Click
        ' CByte rejects -1, so a level must be selected in cbLevels before saving.
        My.Settings.LevelDepth = CByte(cbLevels.SelectedIndex)

        ' The radios are mutually exclusive, so exactly one branch normally runs and sets
        ' SystemType.
        If RadioPoints.Checked = True Then SaveSettingsSystem1()
        If RadioDiscount.Checked = True Then SaveSettingsSystem2()
        If RadioUnknown.Checked = True Then SaveSettingsSystem3()

        ' Save persists all values changed above, and the restart then makes the rest of the
        ' program read them fresh.
        My.Settings.Save()
        MsgBox(StrApplicationWillbeRestarted, MsgBoxStyle.Information)
        System.Windows.Forms.Application.Restart()
    End Sub


    Private Sub SaveSettingsSystem1()
        My.Settings.SystemType = 1

        ' Only as many FieldN entries are written as there are grid rows. With depth 2, Field0 to
        ' Field2 are overwritten, and Field3 and above keep whatever they held before.
        For i As Integer = 0 To DGVELPoints.Rows.Count - 1
            Select Case i
                Case 0
                    ' The cell text gets two fixed ";0" parts appended, so a grid value of 5 is
                    ' stored as "5;0;0". This is the layout that LoadAndSetFromSettings splits on
                    ' ";".
                    My.Settings.Field0 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 1
                    My.Settings.Field1 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 2
                    My.Settings.Field2 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 3
                    My.Settings.Field3 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 4
                    My.Settings.Field4 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 5
                    My.Settings.Field5 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 6
                    My.Settings.Field6 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 7
                    My.Settings.Field7 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 8
                    My.Settings.Field8 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 9
                    My.Settings.Field9 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 10
                    My.Settings.Field10 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 11
                    My.Settings.Field11 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 12
                    My.Settings.Field12 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 13
                    My.Settings.Field13 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
                Case 14
                    My.Settings.Field14 = DGVELPoints.Rows(i).Cells(1).Value.ToString & ";0;0"
             End Select
        Next

    End Sub

    Private Sub SaveSettingsSystem2()
        ' Only the type is recorded; the level percentages are left unchanged.
        My.Settings.SystemType = 2
    End Sub

    Private Sub SaveSettingsSystem3()
        My.Settings.SystemType = 3
    End Sub

    Private Sub RadioPoints_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioPoints.CheckedChanged
        ' CheckedChanged fires for the radio losing its check as well, so only the newly checked
        ' radio proceeds; for RadioPoints nothing further happens.
        If RadioPoints.Checked = False Then Exit Sub

    End Sub

    Private Sub RadioDiscount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioDiscount.CheckedChanged
        If RadioDiscount.Checked = False Then Exit Sub

        ' Only page 1 stays enabled and is brought to the front, so page 0's percentages and page
        ' 2 cannot be edited under this type.
        TabControl1.TabPages(0).Enabled = False
        TabControl1.TabPages(1).Enabled = True
        TabControl1.SelectedTab = TabControl1.TabPages(1)
        TabControl1.TabPages(2).Enabled = False

    End Sub

    Private Sub RadioUnknown_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioUnknown.CheckedChanged
        If RadioUnknown.Checked = False Then Exit Sub

        ' Mirrors the discount case, leaving page 2 as the only enabled and selected page.
        TabControl1.TabPages(0).Enabled = False
        TabControl1.TabPages(1).Enabled = False
        TabControl1.TabPages(2).Enabled = True
        TabControl1.SelectedTab = TabControl1.TabPages(2)

    End Sub

    Private Sub DGVELPoints_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles DGVELPoints.KeyPress
        ' Digits and "." pass through; every other character except Backspace is swallowed by
        ' setting Handled.
        If Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "."c Then
            e.Handled = False
        Else
            If e.KeyChar <> ChrW(Keys.Back) Then
                e.Handled = True
            Else
                e.Handled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' While a percent cell is edited, keys go to the editing text box, so the same filter is
    ''' attached to it.
    ''' </summary>
    Private Sub DGVELPoints_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles DGVELPoints.EditingControlShowing
        ' The editing control can be reused between cells, so the handler is removed first to
        ' avoid attaching it twice. It is added back only when the cell being edited is in the
        ' percent column.
        RemoveHandler e.Control.KeyPress, AddressOf DGVELPoints_KeyPress
        If DGVELPoints.CurrentCell.ColumnIndex = 1 Then
            AddHandler e.Control.KeyPress, AddressOf DGVELPoints_KeyPress
        End If
    End Sub

End Class
