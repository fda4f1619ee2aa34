' Handles the company and outlet tabs of the main form. Registration is opened as a modal dialog
' in three modes: company details, a new outlet and an edited outlet. On OK the form reloads its
' data from the database through ReadMyInfo or ReadObjects. ReadObjects fills DataGridObjects with
' columns in a fixed order, and the edit and delete handlers read cells by that index. It also
' holds two small XmlTextWriter helpers, a blinking-label timer and the switch between declaration
' types.
Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports PlugIn
Imports System.Threading
Imports System.Security
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports JalreTia.GlobalData
Imports JalreTia.TabelData

Partial Public Class Main
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Writes an element with no attributes or content, for example &lt;Name/&gt; for "Name".
    ''' </summary>
    Private Sub createNode(ByVal FormatedString As String, ByVal writer As XmlTextWriter)
        writer.WriteStartElement(FormatedString)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' XmlTextWriter accepts an attribute only while a start element is still open, so call this
    ''' after WriteStartElement and before any child content.
    ''' </summary>
    Private Sub AddElement(ByVal Element As String, ByVal Value As String, ByVal writer As XmlTextWriter)
        writer.WriteStartAttribute(Element)
        writer.WriteValue(Value)
        writer.WriteEndAttribute()
    End Sub


    ''' <summary>
    ''' Fills the registration dialog with the company fields held on this form, so the user edits
    ''' the current values rather than retyping them.
    ''' </summary>
    Private Sub ButtChangeAddress_Click(sender As System.Object, e As System.EventArgs) Handles ButtChangeAddress.Click
        Dim MyRegister As New Registration

        MyRegister.BoxCompany.Text = Company
        MyRegister.BoxMol.Text = MOL
        MyRegister.BoxAccountant.Text = Accountant
        MyRegister.BoxINN.Text = INN
        MyRegister.BoxKPP.Text = KPP
        MyRegister.BoxEmail.Text = Email
        MyRegister.BoxPhone.Text = Phone

        MyRegister.BoxRaion.Text = Raion
        MyRegister.BoxGrad.Text = City
        MyRegister.BoxNasPunkt.Text = NaselPunkt

        MyRegister.BoxUlica.Text = Street
        MyRegister.BoxIndeks.Text = Indeks
        MyRegister.BoxDom.Text = Nomer
        MyRegister.BoxKorpus.Text = Korpus
        MyRegister.BoxKvartira.Text = Kvart
        MyRegister.BoxLitera.Text = Litera

        ' An empty CodeRegion is not passed on, so the dialog keeps its own RegionCode in that
        ' case.
        If Not CodeRegion = "" Then MyRegister.RegionCode = CodeRegion
        MyRegister.dbtype = DatabaseType
        MyRegister.ExportFolder = ExportFolder

        MyRegister.ShowDialog()
        If MyRegister.DialogResult = Windows.Forms.DialogResult.OK Then
            ' The company data is reloaded only on OK, so a cancelled dialog leaves the form
            ' unchanged.
            ReadMyInfo()
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog in "objectnew" mode with no fields filled, then reloads the grid only if
    ''' the user confirmed.
    ''' </summary>
    Private Sub ButtAddObject_Click(sender As System.Object, e As System.EventArgs) Handles ButtAddObject.Click
        Dim MyObject As New Registration
        MyObject.mode = "objectnew"
        MyObject.dbtype = DatabaseType
        MyObject.ExportFolder = ExportFolder

        MyObject.ShowDialog()
        If (MyObject.DialogResult = Windows.Forms.DialogResult.OK) Then    'При OK обновляем данные 
            ReadObjects()
        End If
    End Sub

    Private Sub ButtEditObject_Click(sender As System.Object, e As System.EventArgs) Handles ButtEditObject.Click
        Dim id As Integer
        Try
            ' Item(0) throws when no row is selected, and the conversion throws when the cell is
            ' not numeric. Both cases end here with a message.
            id = DataGridObjects.SelectedRows.Item(0).Cells(0).Value
        Catch ex As Exception
            MsgBox("Ни один объект не выбран", MsgBoxStyle.Critical, "Aлкогольные декларации")
            Exit Sub
        End Try

        Dim addr_arr As String()

        Dim MyObject As New Registration
        MyObject.mode = "ObjectEdit"
        MyObject.Objectid = DataGridObjects.SelectedRows.Item(0).Cells(0).Value
        MyObject.dbtype = DatabaseType

        MyObject.BoxObject.Text = DataGridObjects.SelectedRows.Item(0).Cells(2).Value.ToString
        MyObject.ObjectAddress = DataGridObjects.SelectedRows.Item(0).Cells(3).Value
        MyObject.BBoxKPP.Text = DataGridObjects.SelectedRows.Item(0).Cells(4).Value
        ' The stored address is a "^"-separated string. Parts 0 to 10 are read by position, so the
        ' string must hold at least eleven parts, or indexing throws.
        addr_arr = Split(DataGridObjects.SelectedRows.Item(0).Cells(3).Value, "^")
        ' CodeCountry is a field of this form, not of the dialog, so editing an outlet overwrites
        ' it.
        CodeCountry = addr_arr(0)
        MyObject.BoxGrad.Text = addr_arr(1)
        MyObject.BoxIndeks.Text = addr_arr(2)
        ' The stored number is shifted by one before it goes to the dialog: a stored "76" becomes
        ' RegionCode 77.
        MyObject.RegionCode = Convert.ToInt16(addr_arr(3)) + 1

        MyObject.BoxRaion.Text = addr_arr(4)
        MyObject.BoxNasPunkt.Text = addr_arr(5)
        MyObject.BoxUlica.Text = addr_arr(6)
        MyObject.BoxDom.Text = addr_arr(7)
        MyObject.BoxKorpus.Text = addr_arr(8)
        MyObject.BoxKvartira.Text = addr_arr(9)
        MyObject.BoxLitera.Text = addr_arr(10)
        MyObject.dbtype = DatabaseType
        MyObject.ExportFolder = ExportFolder

        MyObject.ShowDialog()
        If (MyObject.DialogResult = Windows.Forms.DialogResult.OK) Then    'При OK обновляем данные 
            ReadObjects()
        End If
    End Sub

    Private Sub ButtDeleteObject_Click(sender As System.Object, e As System.EventArgs) Handles ButtDeleteObject.Click
        Dim MsgAnswer As DialogResult
        Dim id As Integer
        Try
            id = DataGridObjects.SelectedRows.Item(0).Cells(0).Value
        Catch ex As Exception
            MsgBox("Ни один объект не выбран", MsgBoxStyle.Critical, "Aлкогольные декларации")
            Exit Sub
        End Try
        ' Uses cells 2 (name) and 4 (KPP) of the selected row, so the user sees which outlet will
        ' be deleted.
        MsgAnswer = MessageBox.Show(ChrW(&H200B) + "Желаете удалить следующий обьект: " + DataGridObjects.SelectedRows.Item(0).Cells(2).Value.ToString + " КПП: " + DataGridObjects.SelectedRows.Item(0).Cells(4).Value.ToString + " ?", "Внимание!", MessageBoxButtons.YesNo)
        If (MsgAnswer = Windows.Forms.DialogResult.Yes) Then
            ' Only after confirmation is the database row removed by the id read from cell 0.
            WHPro.dbApp.ExecuteNonQuery("delete ObjectsAlko where id=" & id.ToString & "")
            ' The grid row is removed in place instead of calling ReadObjects, so no second query
            ' is made.
            DataGridObjects.Rows.Remove(DataGridObjects.SelectedRows.Item(0))
        End If

    End Sub

    Private Sub ReadObjects()
        ' The column order is ID, Objectid, Name, Address, KPP, which matches cells 0 to 4 as read
        ' by the edit and delete handlers. The left join keeps outlets with no matching Objects
        ' row, and their Name comes back empty.
        ds = WHPro.dbApp.ExecuteDataset("select oa.ID,oa.Objectid,ob.Name,oa.Address,oa.KPP from ObjectsAlko oa left join Objects ob on oa.objectid=ob.id")
        DataGridObjects.Rows.Clear()
        For i = 0 To ds.Tables(0).Rows.Count - 1
            DataGridObjects.Rows.Add(ds.Tables(0).Rows(i).Item(0), ds.Tables(0).Rows(i).Item(1), ds.Tables(0).Rows(i).Item(2), ds.Tables(0).Rows(i).Item(3), ds.Tables(0).Rows(i).Item(4))
        Next
        DataGridObjects.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridObjects.ReadOnly = True
        ' The edit and delete buttons are enabled only when at least one row was loaded. Nothing
        ' here disables them again.
        If DataGridObjects.Rows.Count > 0 Then
            ButtDeleteObject.Enabled = True
            ButtEditObject.Enabled = True
            DataGridObjects.Select()
        End If

    End Sub


    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

    End Sub

    ''' <summary>
    ''' Each tick counts GlobalCounter down and swaps the label between white and red. Starting at
    ''' 6, the label blinks for six ticks and is then hidden.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        GlobalCounter -= 1

        If LabelInfo.ForeColor = Color.White Then
            LabelInfo.ForeColor = Color.Red
        Else
            LabelInfo.ForeColor = Color.White
        End If

        If GlobalCounter = 0 Then
            Timer1.Enabled = False
            LabelInfo.Visible = False
        End If
    End Sub


    Private Sub CbDeclarationType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles CbDeclarationType.SelectedIndexChanged
        ' Index 2 switches to a date-range report per outlet and goods group. It hides the year,
        ' period and correction controls, and forces printing on with XML export off and locked.
        If CbDeclarationType.SelectedIndex = 2 Then
            dtpDateStart.Visible = True
            dtpDateEnd.Visible = True
            lSelectObject.Visible = True
            cbSelectObject.Visible = True
            cbGroupGoods.Visible = True

            ComboYear.Visible = False
            ComboPeriod.Visible = False
            CheckFirstDecl.Visible = False
            CheckChange.Visible = False
            Label5.Visible = False
            BoxCorrectionNumber.Visible = False

            CheckPrint.Checked = True
            CheckPrint.Enabled = False
            CheckXMlExport.Checked = False
            CheckXMlExport.Enabled = False
        Else
            ' Any other index restores the period-based declaration: XML export is on, printing is
            ' off, and both can be changed.
            dtpDateStart.Visible = False
            dtpDateEnd.Visible = False
            lSelectObject.Visible = False
            cbSelectObject.Visible = False
            cbGroupGoods.Visible = False

            ComboYear.Visible = True
            ComboPeriod.Visible = True
            CheckFirstDecl.Visible = True
            CheckChange.Visible = True
            Label5.Visible = True
            BoxCorrectionNumber.Visible = True

            CheckPrint.Checked = False
            CheckPrint.Enabled = True
            CheckXMlExport.Checked = True
            CheckXMlExport.Enabled = True
        End If
    End Sub

    Private Sub LInfoError_Click(sender As System.Object, e As System.EventArgs) Handles LInfoError.Click
    End Sub


End Class
