Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle29 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle32 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle31 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle30 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle33 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle34 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.CheckPrint = New System.Windows.Forms.CheckBox
        Me.ComboPeriod = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.CheckXMlExport = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.ComboYear = New System.Windows.Forms.ComboBox
        Me.DataGridLicenses = New System.Windows.Forms.DataGridView
        Me.Serial = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Number = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DateFrom = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DateTo = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Type = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.License = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dtpDateEnd = New System.Windows.Forms.DateTimePicker
        Me.dtpDateStart = New System.Windows.Forms.DateTimePicker
        Me.Label1 = New System.Windows.Forms.Label
        Me.CbDeclarationType = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.ComboPrinters = New System.Windows.Forms.ComboBox
        Me.cbSelectObject = New System.Windows.Forms.ComboBox
        Me.ComboPartners = New System.Windows.Forms.ComboBox
        Me.ButtCancelSupplier = New System.Windows.Forms.Button
        Me.ButtSaveSupplier = New System.Windows.Forms.Button
        Me.ButtDelLicenseSupplier = New System.Windows.Forms.Button
        Me.ButtEditLicenseSupplier = New System.Windows.Forms.Button
        Me.ButtAddLicenseSupplier = New System.Windows.Forms.Button
        Me.DataGridLicensesSuppliers = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Supplyer = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SupplierID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.INNN = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.KPPP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Producer = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.ButtChangeAddress = New System.Windows.Forms.Button
        Me.LblCompany = New System.Windows.Forms.Label
        Me.LblMol = New System.Windows.Forms.Label
        Me.cbGroupGoods = New System.Windows.Forms.CheckBox
        Me.lSelectObject = New System.Windows.Forms.Label
        Me.BoxCorrectionNumber = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.CheckChange = New System.Windows.Forms.CheckBox
        Me.CheckFirstDecl = New System.Windows.Forms.CheckBox
        Me.DataGridObjects = New System.Windows.Forms.DataGridView
        Me.Id = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ObjectiD = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.NName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Address = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.KPPPP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.PCompany = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label6 = New System.Windows.Forms.Label
        Me.PLicenseCompany = New System.Windows.Forms.Panel
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.Label8 = New System.Windows.Forms.Label
        Me.ButtAddLicense = New System.Windows.Forms.Button
        Me.ButtEditLicense = New System.Windows.Forms.Button
        Me.ButtDelLicense = New System.Windows.Forms.Button
        Me.ButtSave = New System.Windows.Forms.Button
        Me.ButtCancel = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Label7 = New System.Windows.Forms.Label
        Me.PLicencePartner = New System.Windows.Forms.Panel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.ButtAddSupplierToTable = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.Label10 = New System.Windows.Forms.Label
        Me.PObjects = New System.Windows.Forms.Panel
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.LabelInfo = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.ButtAddObject = New System.Windows.Forms.Button
        Me.ButtEditObject = New System.Windows.Forms.Button
        Me.ButtDeleteObject = New System.Windows.Forms.Button
        Me.Panel7 = New System.Windows.Forms.Panel
        Me.Label12 = New System.Windows.Forms.Label
        Me.PExportPrint = New System.Windows.Forms.Panel
        Me.PInfoError = New System.Windows.Forms.Panel
        Me.LInfoError = New System.Windows.Forms.Label
        Me.ButtOK = New System.Windows.Forms.Button
        Me.Panel9 = New System.Windows.Forms.Panel
        Me.Label15 = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DataGridLicenses, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridLicensesSuppliers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridObjects, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PCompany.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PLicenseCompany.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.PLicencePartner.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.PObjects.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.PExportPrint.SuspendLayout()
        Me.PInfoError.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.SuspendLayout()
        '
        'CheckPrint
        '
        Me.CheckPrint.AutoSize = True
        Me.CheckPrint.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckPrint.ForeColor = System.Drawing.SystemColors.Window
        Me.CheckPrint.Location = New System.Drawing.Point(686, 7)
        Me.CheckPrint.Name = "CheckPrint"
        Me.CheckPrint.Size = New System.Drawing.Size(67, 17)
        Me.CheckPrint.TabIndex = 2
        Me.CheckPrint.Text = "Печать"
        Me.CheckPrint.UseVisualStyleBackColor = True
        '
        'ComboPeriod
        '
        Me.ComboPeriod.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPeriod.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPeriod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPeriod.FormattingEnabled = True
        Me.ComboPeriod.Items.AddRange(New Object() {"I квартал", "II квартал", "III квартал", "IV квартал"})
        Me.ComboPeriod.Location = New System.Drawing.Point(121, 28)
        Me.ComboPeriod.Name = "ComboPeriod"
        Me.ComboPeriod.Size = New System.Drawing.Size(104, 21)
        Me.ComboPeriod.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.Window
        Me.Label2.Location = New System.Drawing.Point(40, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Период:"
        '
        'CheckXMlExport
        '
        Me.CheckXMlExport.AutoSize = True
        Me.CheckXMlExport.Checked = True
        Me.CheckXMlExport.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckXMlExport.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckXMlExport.ForeColor = System.Drawing.SystemColors.Window
        Me.CheckXMlExport.Location = New System.Drawing.Point(574, 7)
        Me.CheckXMlExport.Name = "CheckXMlExport"
        Me.CheckXMlExport.Size = New System.Drawing.Size(101, 17)
        Me.CheckXMlExport.TabIndex = 8
        Me.CheckXMlExport.Text = "Экспорт XML"
        Me.CheckXMlExport.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.Window
        Me.Label4.Location = New System.Drawing.Point(231, 33)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(33, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Год:"
        '
        'ComboYear
        '
        Me.ComboYear.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboYear.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboYear.FormattingEnabled = True
        Me.ComboYear.Items.AddRange(New Object() {"2014", "2015", "2016", "2017", "2018", "2019", "2020", "2021", "2022"})
        Me.ComboYear.Location = New System.Drawing.Point(262, 28)
        Me.ComboYear.Name = "ComboYear"
        Me.ComboYear.Size = New System.Drawing.Size(75, 21)
        Me.ComboYear.TabIndex = 10
        '
        'DataGridLicenses
        '
        Me.DataGridLicenses.AllowUserToAddRows = False
        Me.DataGridLicenses.AllowUserToDeleteRows = False
        Me.DataGridLicenses.AllowUserToResizeRows = False
        Me.DataGridLicenses.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridLicenses.BackgroundColor = System.Drawing.Color.Gainsboro
        Me.DataGridLicenses.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridLicenses.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle15
        Me.DataGridLicenses.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridLicenses.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Serial, Me.Number, Me.DateFrom, Me.DateTo, Me.Type, Me.License})
        DataGridViewCellStyle29.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle29.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle29.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle29.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle29.SelectionBackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle29.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle29.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridLicenses.DefaultCellStyle = DataGridViewCellStyle29
        Me.DataGridLicenses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridLicenses.Location = New System.Drawing.Point(38, 26)
        Me.DataGridLicenses.Margin = New System.Windows.Forms.Padding(0)
        Me.DataGridLicenses.Name = "DataGridLicenses"
        Me.DataGridLicenses.ReadOnly = True
        Me.DataGridLicenses.RowHeadersVisible = False
        Me.DataGridLicenses.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridLicenses.Size = New System.Drawing.Size(720, 65)
        Me.DataGridLicenses.TabIndex = 12
        '
        'Serial
        '
        DataGridViewCellStyle32.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Serial.DefaultCellStyle = DataGridViewCellStyle32
        Me.Serial.FillWeight = 78.0!
        Me.Serial.HeaderText = "Серия"
        Me.Serial.MaxInputLength = 50
        Me.Serial.MinimumWidth = 78
        Me.Serial.Name = "Serial"
        Me.Serial.ReadOnly = True
        '
        'Number
        '
        DataGridViewCellStyle31.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Number.DefaultCellStyle = DataGridViewCellStyle31
        Me.Number.FillWeight = 79.0!
        Me.Number.HeaderText = "Номер"
        Me.Number.MaxInputLength = 50
        Me.Number.MinimumWidth = 79
        Me.Number.Name = "Number"
        Me.Number.ReadOnly = True
        '
        'DateFrom
        '
        Me.DateFrom.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle30.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle30.Format = "d"
        DataGridViewCellStyle30.NullValue = Nothing
        Me.DateFrom.DefaultCellStyle = DataGridViewCellStyle30
        Me.DateFrom.FillWeight = 80.0!
        Me.DateFrom.HeaderText = "С даты"
        Me.DateFrom.MaxInputLength = 10
        Me.DateFrom.MinimumWidth = 80
        Me.DateFrom.Name = "DateFrom"
        Me.DateFrom.ReadOnly = True
        Me.DateFrom.Width = 80
        '
        'DateTo
        '
        Me.DateTo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle33.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle33.Format = "d"
        DataGridViewCellStyle33.NullValue = Nothing
        Me.DateTo.DefaultCellStyle = DataGridViewCellStyle33
        Me.DateTo.FillWeight = 80.0!
        Me.DateTo.HeaderText = "До даты"
        Me.DateTo.MaxInputLength = 10
        Me.DateTo.MinimumWidth = 80
        Me.DateTo.Name = "DateTo"
        Me.DateTo.ReadOnly = True
        Me.DateTo.Width = 80
        '
        'Type
        '
        Me.Type.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle34.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Type.DefaultCellStyle = DataGridViewCellStyle34
        Me.Type.DropDownWidth = 25
        Me.Type.FillWeight = 30.0!
        Me.Type.HeaderText = "Тип"
        Me.Type.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11"})
        Me.Type.MaxDropDownItems = 11
        Me.Type.MinimumWidth = 30
        Me.Type.Name = "Type"
        Me.Type.ReadOnly = True
        Me.Type.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Type.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Type.Width = 45
        '
        'License
        '
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.License.DefaultCellStyle = DataGridViewCellStyle16
        Me.License.FillWeight = 90.0!
        Me.License.HeaderText = "Кем выдана"
        Me.License.MaxInputLength = 90
        Me.License.MinimumWidth = 90
        Me.License.Name = "License"
        Me.License.ReadOnly = True
        '
        'dtpDateEnd
        '
        Me.dtpDateEnd.CustomFormat = "yyyy-MM-dd"
        Me.dtpDateEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpDateEnd.Location = New System.Drawing.Point(233, 29)
        Me.dtpDateEnd.MaxDate = New Date(2100, 12, 31, 0, 0, 0, 0)
        Me.dtpDateEnd.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.dtpDateEnd.Name = "dtpDateEnd"
        Me.dtpDateEnd.Size = New System.Drawing.Size(104, 20)
        Me.dtpDateEnd.TabIndex = 29
        Me.dtpDateEnd.Value = New Date(2015, 1, 6, 11, 15, 4, 0)
        '
        'dtpDateStart
        '
        Me.dtpDateStart.CustomFormat = "yyyy-MM-dd"
        Me.dtpDateStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpDateStart.Location = New System.Drawing.Point(121, 29)
        Me.dtpDateStart.MaxDate = New Date(2100, 12, 31, 0, 0, 0, 0)
        Me.dtpDateStart.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.dtpDateStart.Name = "dtpDateStart"
        Me.dtpDateStart.Size = New System.Drawing.Size(104, 20)
        Me.dtpDateStart.TabIndex = 28
        Me.dtpDateStart.Value = New Date(2015, 1, 6, 11, 15, 4, 0)
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.Window
        Me.Label1.Location = New System.Drawing.Point(40, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Декларация:"
        '
        'CbDeclarationType
        '
        Me.CbDeclarationType.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CbDeclarationType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CbDeclarationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbDeclarationType.FormattingEnabled = True
        Me.CbDeclarationType.Items.AddRange(New Object() {"№ 11. Объем розничной продажи алкогольной и спиртосодержащей продукции", "№ 12. Объем розничной продажи пива и пивных напитков, сидра, пуаре и медовухи", "Журнал учета объема розничной продажи алкогольной продукции"})
        Me.CbDeclarationType.Location = New System.Drawing.Point(121, 4)
        Me.CbDeclarationType.Name = "CbDeclarationType"
        Me.CbDeclarationType.Size = New System.Drawing.Size(445, 21)
        Me.CbDeclarationType.TabIndex = 22
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.Window
        Me.Label3.Location = New System.Drawing.Point(40, 55)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Принтер:"
        '
        'ComboPrinters
        '
        Me.ComboPrinters.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPrinters.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPrinters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPrinters.FormattingEnabled = True
        Me.ComboPrinters.Items.AddRange(New Object() {"Коми"})
        Me.ComboPrinters.Location = New System.Drawing.Point(121, 51)
        Me.ComboPrinters.Name = "ComboPrinters"
        Me.ComboPrinters.Size = New System.Drawing.Size(217, 21)
        Me.ComboPrinters.TabIndex = 8
        '
        'cbSelectObject
        '
        Me.cbSelectObject.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSelectObject.FormattingEnabled = True
        Me.cbSelectObject.Location = New System.Drawing.Point(405, 51)
        Me.cbSelectObject.Name = "cbSelectObject"
        Me.cbSelectObject.Size = New System.Drawing.Size(161, 21)
        Me.cbSelectObject.TabIndex = 24
        '
        'ComboPartners
        '
        Me.ComboPartners.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboPartners.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboPartners.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.ComboPartners.FormattingEnabled = True
        Me.ComboPartners.Items.AddRange(New Object() {"I квартал", "I-II квартал", "I-II-III квартал", "I-II-III-IV квартал"})
        Me.ComboPartners.Location = New System.Drawing.Point(333, 1)
        Me.ComboPartners.Name = "ComboPartners"
        Me.ComboPartners.Size = New System.Drawing.Size(359, 24)
        Me.ComboPartners.TabIndex = 20
        Me.ComboPartners.Visible = False
        '
        'ButtCancelSupplier
        '
        Me.ButtCancelSupplier.Location = New System.Drawing.Point(264, -1)
        Me.ButtCancelSupplier.Name = "ButtCancelSupplier"
        Me.ButtCancelSupplier.Size = New System.Drawing.Size(69, 28)
        Me.ButtCancelSupplier.TabIndex = 18
        Me.ButtCancelSupplier.Text = "Отказ"
        Me.ButtCancelSupplier.UseVisualStyleBackColor = True
        Me.ButtCancelSupplier.Visible = False
        '
        'ButtSaveSupplier
        '
        Me.ButtSaveSupplier.Location = New System.Drawing.Point(197, -1)
        Me.ButtSaveSupplier.Name = "ButtSaveSupplier"
        Me.ButtSaveSupplier.Size = New System.Drawing.Size(69, 28)
        Me.ButtSaveSupplier.TabIndex = 17
        Me.ButtSaveSupplier.Text = "Запись"
        Me.ButtSaveSupplier.UseVisualStyleBackColor = True
        Me.ButtSaveSupplier.Visible = False
        '
        'ButtDelLicenseSupplier
        '
        Me.ButtDelLicenseSupplier.Location = New System.Drawing.Point(130, -1)
        Me.ButtDelLicenseSupplier.Name = "ButtDelLicenseSupplier"
        Me.ButtDelLicenseSupplier.Size = New System.Drawing.Size(69, 28)
        Me.ButtDelLicenseSupplier.TabIndex = 16
        Me.ButtDelLicenseSupplier.Text = "Удалить"
        Me.ButtDelLicenseSupplier.UseVisualStyleBackColor = True
        '
        'ButtEditLicenseSupplier
        '
        Me.ButtEditLicenseSupplier.Location = New System.Drawing.Point(63, -1)
        Me.ButtEditLicenseSupplier.Name = "ButtEditLicenseSupplier"
        Me.ButtEditLicenseSupplier.Size = New System.Drawing.Size(69, 28)
        Me.ButtEditLicenseSupplier.TabIndex = 15
        Me.ButtEditLicenseSupplier.Text = "Изменить"
        Me.ButtEditLicenseSupplier.UseVisualStyleBackColor = True
        '
        'ButtAddLicenseSupplier
        '
        Me.ButtAddLicenseSupplier.Location = New System.Drawing.Point(-1, -1)
        Me.ButtAddLicenseSupplier.Name = "ButtAddLicenseSupplier"
        Me.ButtAddLicenseSupplier.Size = New System.Drawing.Size(69, 28)
        Me.ButtAddLicenseSupplier.TabIndex = 14
        Me.ButtAddLicenseSupplier.Text = "Добавить"
        Me.ButtAddLicenseSupplier.UseVisualStyleBackColor = True
        '
        'DataGridLicensesSuppliers
        '
        Me.DataGridLicensesSuppliers.AllowUserToAddRows = False
        Me.DataGridLicensesSuppliers.AllowUserToDeleteRows = False
        Me.DataGridLicensesSuppliers.AllowUserToResizeRows = False
        Me.DataGridLicensesSuppliers.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridLicensesSuppliers.BackgroundColor = System.Drawing.Color.Gainsboro
        Me.DataGridLicensesSuppliers.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridLicensesSuppliers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle17
        Me.DataGridLicensesSuppliers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridLicensesSuppliers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5, Me.DataGridViewTextBoxColumn6, Me.Supplyer, Me.SupplierID, Me.INNN, Me.KPPP, Me.Producer})
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle18.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle18.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle18.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle18.SelectionBackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle18.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle18.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridLicensesSuppliers.DefaultCellStyle = DataGridViewCellStyle18
        Me.DataGridLicensesSuppliers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridLicensesSuppliers.Location = New System.Drawing.Point(38, 26)
        Me.DataGridLicensesSuppliers.Margin = New System.Windows.Forms.Padding(0)
        Me.DataGridLicensesSuppliers.Name = "DataGridLicensesSuppliers"
        Me.DataGridLicensesSuppliers.ReadOnly = True
        Me.DataGridLicensesSuppliers.RowHeadersVisible = False
        Me.DataGridLicensesSuppliers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataGridLicensesSuppliers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridLicensesSuppliers.Size = New System.Drawing.Size(720, 107)
        Me.DataGridLicensesSuppliers.TabIndex = 12
        '
        'DataGridViewTextBoxColumn1
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewTextBoxColumn1.FillWeight = 40.0!
        Me.DataGridViewTextBoxColumn1.HeaderText = "Серия"
        Me.DataGridViewTextBoxColumn1.MaxInputLength = 50
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 40
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewTextBoxColumn2.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Номер"
        Me.DataGridViewTextBoxColumn2.MaxInputLength = 50
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.Format = "d"
        DataGridViewCellStyle4.NullValue = Nothing
        Me.DataGridViewTextBoxColumn3.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewTextBoxColumn3.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn3.HeaderText = "С даты"
        Me.DataGridViewTextBoxColumn3.MaxInputLength = 10
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        Me.DataGridViewTextBoxColumn3.Width = 75
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.Format = "d"
        DataGridViewCellStyle5.NullValue = Nothing
        Me.DataGridViewTextBoxColumn4.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewTextBoxColumn4.FillWeight = 60.0!
        Me.DataGridViewTextBoxColumn4.HeaderText = "До даты"
        Me.DataGridViewTextBoxColumn4.MaxInputLength = 10
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 60
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        Me.DataGridViewTextBoxColumn4.Width = 75
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn5.DefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridViewTextBoxColumn5.DropDownWidth = 25
        Me.DataGridViewTextBoxColumn5.FillWeight = 30.0!
        Me.DataGridViewTextBoxColumn5.HeaderText = "Тип"
        Me.DataGridViewTextBoxColumn5.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11"})
        Me.DataGridViewTextBoxColumn5.MaxDropDownItems = 11
        Me.DataGridViewTextBoxColumn5.MinimumWidth = 30
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewTextBoxColumn5.Width = 45
        '
        'DataGridViewTextBoxColumn6
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn6.DefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridViewTextBoxColumn6.FillWeight = 105.0!
        Me.DataGridViewTextBoxColumn6.HeaderText = "Кем выдана"
        Me.DataGridViewTextBoxColumn6.MaxInputLength = 100
        Me.DataGridViewTextBoxColumn6.MinimumWidth = 105
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        '
        'Supplyer
        '
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Supplyer.DefaultCellStyle = DataGridViewCellStyle8
        Me.Supplyer.FillWeight = 170.0!
        Me.Supplyer.HeaderText = "Поставщик"
        Me.Supplyer.MaxInputLength = 150
        Me.Supplyer.MinimumWidth = 170
        Me.Supplyer.Name = "Supplyer"
        Me.Supplyer.ReadOnly = True
        '
        'SupplierID
        '
        Me.SupplierID.FillWeight = 20.0!
        Me.SupplierID.HeaderText = "SupplierID"
        Me.SupplierID.MaxInputLength = 100
        Me.SupplierID.MinimumWidth = 20
        Me.SupplierID.Name = "SupplierID"
        Me.SupplierID.ReadOnly = True
        Me.SupplierID.Visible = False
        '
        'INNN
        '
        Me.INNN.HeaderText = "ИНН"
        Me.INNN.MaxInputLength = 50
        Me.INNN.MinimumWidth = 100
        Me.INNN.Name = "INNN"
        Me.INNN.ReadOnly = True
        Me.INNN.Visible = False
        '
        'KPPP
        '
        Me.KPPP.HeaderText = "КПП"
        Me.KPPP.MaxInputLength = 50
        Me.KPPP.MinimumWidth = 100
        Me.KPPP.Name = "KPPP"
        Me.KPPP.ReadOnly = True
        Me.KPPP.Visible = False
        '
        'Producer
        '
        Me.Producer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Producer.FalseValue = "0"
        Me.Producer.FillWeight = 75.0!
        Me.Producer.HeaderText = "Производитель"
        Me.Producer.IndeterminateValue = "0"
        Me.Producer.MinimumWidth = 75
        Me.Producer.Name = "Producer"
        Me.Producer.ReadOnly = True
        Me.Producer.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Producer.TrueValue = "1"
        Me.Producer.Width = 95
        '
        'ButtChangeAddress
        '
        Me.ButtChangeAddress.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtChangeAddress.Location = New System.Drawing.Point(645, 0)
        Me.ButtChangeAddress.Name = "ButtChangeAddress"
        Me.ButtChangeAddress.Size = New System.Drawing.Size(113, 35)
        Me.ButtChangeAddress.TabIndex = 23
        Me.ButtChangeAddress.Text = "Изменить"
        Me.ButtChangeAddress.UseVisualStyleBackColor = True
        '
        'LblCompany
        '
        Me.LblCompany.AutoSize = True
        Me.LblCompany.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LblCompany.ForeColor = System.Drawing.SystemColors.Window
        Me.LblCompany.Location = New System.Drawing.Point(40, 0)
        Me.LblCompany.Name = "LblCompany"
        Me.LblCompany.Size = New System.Drawing.Size(156, 16)
        Me.LblCompany.TabIndex = 2
        Me.LblCompany.Text = "Фирма: Не заполнено"
        '
        'LblMol
        '
        Me.LblMol.AutoSize = True
        Me.LblMol.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LblMol.ForeColor = System.Drawing.SystemColors.Window
        Me.LblMol.Location = New System.Drawing.Point(40, 17)
        Me.LblMol.Name = "LblMol"
        Me.LblMol.Size = New System.Drawing.Size(206, 16)
        Me.LblMol.TabIndex = 0
        Me.LblMol.Text = "Руководитель: Не заполнено"
        '
        'cbGroupGoods
        '
        Me.cbGroupGoods.AutoSize = True
        Me.cbGroupGoods.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.cbGroupGoods.ForeColor = System.Drawing.SystemColors.Window
        Me.cbGroupGoods.Location = New System.Drawing.Point(344, 32)
        Me.cbGroupGoods.Name = "cbGroupGoods"
        Me.cbGroupGoods.Size = New System.Drawing.Size(153, 17)
        Me.cbGroupGoods.TabIndex = 25
        Me.cbGroupGoods.Text = "Группировка товаров"
        Me.cbGroupGoods.UseVisualStyleBackColor = True
        Me.cbGroupGoods.Visible = False
        '
        'lSelectObject
        '
        Me.lSelectObject.AutoSize = True
        Me.lSelectObject.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.lSelectObject.ForeColor = System.Drawing.SystemColors.Window
        Me.lSelectObject.Location = New System.Drawing.Point(344, 55)
        Me.lSelectObject.Name = "lSelectObject"
        Me.lSelectObject.Size = New System.Drawing.Size(55, 13)
        Me.lSelectObject.TabIndex = 26
        Me.lSelectObject.Text = "Объект:"
        Me.lSelectObject.Visible = False
        '
        'BoxCorrectionNumber
        '
        Me.BoxCorrectionNumber.Location = New System.Drawing.Point(371, 52)
        Me.BoxCorrectionNumber.MaxLength = 15
        Me.BoxCorrectionNumber.Name = "BoxCorrectionNumber"
        Me.BoxCorrectionNumber.Size = New System.Drawing.Size(195, 20)
        Me.BoxCorrectionNumber.TabIndex = 3
        Me.BoxCorrectionNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.Window
        Me.Label5.Location = New System.Drawing.Point(344, 53)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(21, 14)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "№"
        '
        'CheckChange
        '
        Me.CheckChange.AutoSize = True
        Me.CheckChange.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckChange.ForeColor = System.Drawing.SystemColors.Window
        Me.CheckChange.Location = New System.Drawing.Point(437, 32)
        Me.CheckChange.Name = "CheckChange"
        Me.CheckChange.Size = New System.Drawing.Size(129, 17)
        Me.CheckChange.TabIndex = 1
        Me.CheckChange.Text = "Корректирующая"
        Me.CheckChange.UseVisualStyleBackColor = True
        '
        'CheckFirstDecl
        '
        Me.CheckFirstDecl.AutoSize = True
        Me.CheckFirstDecl.Checked = True
        Me.CheckFirstDecl.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckFirstDecl.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.CheckFirstDecl.ForeColor = System.Drawing.SystemColors.Window
        Me.CheckFirstDecl.Location = New System.Drawing.Point(344, 32)
        Me.CheckFirstDecl.Name = "CheckFirstDecl"
        Me.CheckFirstDecl.Size = New System.Drawing.Size(90, 17)
        Me.CheckFirstDecl.TabIndex = 0
        Me.CheckFirstDecl.Text = "Первичная"
        Me.CheckFirstDecl.UseVisualStyleBackColor = True
        '
        'DataGridObjects
        '
        Me.DataGridObjects.AllowUserToAddRows = False
        Me.DataGridObjects.AllowUserToDeleteRows = False
        Me.DataGridObjects.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridObjects.BackgroundColor = System.Drawing.Color.Gainsboro
        Me.DataGridObjects.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridObjects.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.DataGridObjects.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridObjects.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Id, Me.ObjectiD, Me.NName, Me.Address, Me.KPPPP})
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridObjects.DefaultCellStyle = DataGridViewCellStyle10
        Me.DataGridObjects.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridObjects.Location = New System.Drawing.Point(38, 26)
        Me.DataGridObjects.Margin = New System.Windows.Forms.Padding(0)
        Me.DataGridObjects.Name = "DataGridObjects"
        Me.DataGridObjects.ReadOnly = True
        Me.DataGridObjects.RowHeadersVisible = False
        Me.DataGridObjects.Size = New System.Drawing.Size(720, 65)
        Me.DataGridObjects.TabIndex = 0
        '
        'Id
        '
        Me.Id.HeaderText = "IID"
        Me.Id.MaxInputLength = 15
        Me.Id.Name = "Id"
        Me.Id.ReadOnly = True
        Me.Id.Visible = False
        '
        'ObjectiD
        '
        Me.ObjectiD.HeaderText = "ОбектID"
        Me.ObjectiD.Name = "ObjectiD"
        Me.ObjectiD.ReadOnly = True
        Me.ObjectiD.Visible = False
        '
        'NName
        '
        Me.NName.FillWeight = 350.0!
        Me.NName.HeaderText = "Наименование"
        Me.NName.MaxInputLength = 254
        Me.NName.MinimumWidth = 350
        Me.NName.Name = "NName"
        Me.NName.ReadOnly = True
        '
        'Address
        '
        Me.Address.HeaderText = "Адрес"
        Me.Address.MaxInputLength = 512
        Me.Address.Name = "Address"
        Me.Address.ReadOnly = True
        Me.Address.Visible = False
        '
        'KPPPP
        '
        Me.KPPPP.HeaderText = "КПП"
        Me.KPPPP.MaxInputLength = 9
        Me.KPPPP.MinimumWidth = 100
        Me.KPPPP.Name = "KPPPP"
        Me.KPPPP.ReadOnly = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'PCompany
        '
        Me.PCompany.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PCompany.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PCompany.Controls.Add(Me.LblCompany)
        Me.PCompany.Controls.Add(Me.LblMol)
        Me.PCompany.Controls.Add(Me.ButtChangeAddress)
        Me.PCompany.Controls.Add(Me.Panel1)
        Me.PCompany.Dock = System.Windows.Forms.DockStyle.Top
        Me.PCompany.Location = New System.Drawing.Point(0, 0)
        Me.PCompany.Name = "PCompany"
        Me.PCompany.Size = New System.Drawing.Size(760, 37)
        Me.PCompany.TabIndex = 28
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(38, 35)
        Me.Panel1.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Verdana", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.Window
        Me.Label6.Location = New System.Drawing.Point(6, 4)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(28, 29)
        Me.Label6.TabIndex = 29
        Me.Label6.Text = "1"
        '
        'PLicenseCompany
        '
        Me.PLicenseCompany.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PLicenseCompany.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PLicenseCompany.Controls.Add(Me.DataGridLicenses)
        Me.PLicenseCompany.Controls.Add(Me.Panel6)
        Me.PLicenseCompany.Controls.Add(Me.Panel3)
        Me.PLicenseCompany.Dock = System.Windows.Forms.DockStyle.Top
        Me.PLicenseCompany.Enabled = False
        Me.PLicenseCompany.Location = New System.Drawing.Point(0, 37)
        Me.PLicenseCompany.Name = "PLicenseCompany"
        Me.PLicenseCompany.Size = New System.Drawing.Size(760, 93)
        Me.PLicenseCompany.TabIndex = 29
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Label8)
        Me.Panel6.Controls.Add(Me.ButtAddLicense)
        Me.Panel6.Controls.Add(Me.ButtEditLicense)
        Me.Panel6.Controls.Add(Me.ButtDelLicense)
        Me.Panel6.Controls.Add(Me.ButtSave)
        Me.Panel6.Controls.Add(Me.ButtCancel)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel6.Location = New System.Drawing.Point(38, 0)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(720, 26)
        Me.Panel6.TabIndex = 33
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label8.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.Window
        Me.Label8.Location = New System.Drawing.Point(555, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Label8.Size = New System.Drawing.Size(165, 21)
        Me.Label8.TabIndex = 36
        Me.Label8.Text = "Лицензии организации"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ButtAddLicense
        '
        Me.ButtAddLicense.Location = New System.Drawing.Point(-1, -1)
        Me.ButtAddLicense.Name = "ButtAddLicense"
        Me.ButtAddLicense.Size = New System.Drawing.Size(69, 28)
        Me.ButtAddLicense.TabIndex = 31
        Me.ButtAddLicense.Text = "Добавить"
        Me.ButtAddLicense.UseVisualStyleBackColor = True
        '
        'ButtEditLicense
        '
        Me.ButtEditLicense.Location = New System.Drawing.Point(66, -1)
        Me.ButtEditLicense.Name = "ButtEditLicense"
        Me.ButtEditLicense.Size = New System.Drawing.Size(69, 28)
        Me.ButtEditLicense.TabIndex = 32
        Me.ButtEditLicense.Text = "Изменить"
        Me.ButtEditLicense.UseVisualStyleBackColor = True
        '
        'ButtDelLicense
        '
        Me.ButtDelLicense.Location = New System.Drawing.Point(133, -1)
        Me.ButtDelLicense.Name = "ButtDelLicense"
        Me.ButtDelLicense.Size = New System.Drawing.Size(69, 28)
        Me.ButtDelLicense.TabIndex = 33
        Me.ButtDelLicense.Text = "Удалить"
        Me.ButtDelLicense.UseVisualStyleBackColor = True
        '
        'ButtSave
        '
        Me.ButtSave.Location = New System.Drawing.Point(200, -1)
        Me.ButtSave.Name = "ButtSave"
        Me.ButtSave.Size = New System.Drawing.Size(69, 28)
        Me.ButtSave.TabIndex = 34
        Me.ButtSave.Text = "Запись"
        Me.ButtSave.UseVisualStyleBackColor = True
        Me.ButtSave.Visible = False
        '
        'ButtCancel
        '
        Me.ButtCancel.Location = New System.Drawing.Point(267, -1)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(69, 28)
        Me.ButtCancel.TabIndex = 35
        Me.ButtCancel.Text = "Отказ"
        Me.ButtCancel.UseVisualStyleBackColor = True
        Me.ButtCancel.Visible = False
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel3.Controls.Add(Me.Label7)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(38, 91)
        Me.Panel3.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Verdana", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.Window
        Me.Label7.Location = New System.Drawing.Point(6, 4)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(28, 29)
        Me.Label7.TabIndex = 29
        Me.Label7.Text = "2"
        '
        'PLicencePartner
        '
        Me.PLicencePartner.AllowDrop = True
        Me.PLicencePartner.AutoScroll = True
        Me.PLicencePartner.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PLicencePartner.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PLicencePartner.Controls.Add(Me.DataGridLicensesSuppliers)
        Me.PLicencePartner.Controls.Add(Me.Panel2)
        Me.PLicencePartner.Controls.Add(Me.Panel5)
        Me.PLicencePartner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PLicencePartner.Enabled = False
        Me.PLicencePartner.Location = New System.Drawing.Point(0, 130)
        Me.PLicencePartner.Name = "PLicencePartner"
        Me.PLicencePartner.Size = New System.Drawing.Size(760, 135)
        Me.PLicencePartner.TabIndex = 30
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.ButtAddLicenseSupplier)
        Me.Panel2.Controls.Add(Me.ButtAddSupplierToTable)
        Me.Panel2.Controls.Add(Me.ButtEditLicenseSupplier)
        Me.Panel2.Controls.Add(Me.ButtDelLicenseSupplier)
        Me.Panel2.Controls.Add(Me.ButtSaveSupplier)
        Me.Panel2.Controls.Add(Me.ButtCancelSupplier)
        Me.Panel2.Controls.Add(Me.ComboPartners)
        Me.Panel2.Controls.Add(Me.Label9)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(38, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(720, 26)
        Me.Panel2.TabIndex = 31
        '
        'ButtAddSupplierToTable
        '
        Me.ButtAddSupplierToTable.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.ButtAddSupplierToTable.Image = My.Resources.Resources.Down
        Me.ButtAddSupplierToTable.Location = New System.Drawing.Point(692, -1)
        Me.ButtAddSupplierToTable.Margin = New System.Windows.Forms.Padding(0)
        Me.ButtAddSupplierToTable.Name = "ButtAddSupplierToTable"
        Me.ButtAddSupplierToTable.Size = New System.Drawing.Size(28, 28)
        Me.ButtAddSupplierToTable.TabIndex = 21
        Me.ButtAddSupplierToTable.UseVisualStyleBackColor = True
        Me.ButtAddSupplierToTable.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label9.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.Window
        Me.Label9.Location = New System.Drawing.Point(434, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Label9.Size = New System.Drawing.Size(286, 21)
        Me.Label9.TabIndex = 30
        Me.Label9.Text = "Лицензии поставщиков\производителей"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Panel5
        '
        Me.Panel5.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel5.Controls.Add(Me.Label10)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(38, 133)
        Me.Panel5.TabIndex = 1
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Verdana", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.Window
        Me.Label10.Location = New System.Drawing.Point(6, 4)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(28, 29)
        Me.Label10.TabIndex = 29
        Me.Label10.Text = "3"
        '
        'PObjects
        '
        Me.PObjects.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PObjects.Controls.Add(Me.DataGridObjects)
        Me.PObjects.Controls.Add(Me.Panel4)
        Me.PObjects.Controls.Add(Me.Panel7)
        Me.PObjects.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PObjects.Enabled = False
        Me.PObjects.Location = New System.Drawing.Point(0, 265)
        Me.PObjects.Name = "PObjects"
        Me.PObjects.Size = New System.Drawing.Size(760, 93)
        Me.PObjects.TabIndex = 31
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.LabelInfo)
        Me.Panel4.Controls.Add(Me.Label11)
        Me.Panel4.Controls.Add(Me.ButtAddObject)
        Me.Panel4.Controls.Add(Me.ButtEditObject)
        Me.Panel4.Controls.Add(Me.ButtDeleteObject)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(38, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(720, 26)
        Me.Panel4.TabIndex = 32
        '
        'LabelInfo
        '
        Me.LabelInfo.AutoSize = True
        Me.LabelInfo.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LabelInfo.ForeColor = System.Drawing.SystemColors.Window
        Me.LabelInfo.Location = New System.Drawing.Point(223, 7)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(492, 16)
        Me.LabelInfo.TabIndex = 29
        Me.LabelInfo.Text = "Перезапустите Telbebex Склад Pro для применения настроек!"
        Me.LabelInfo.Visible = False
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label11.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.Window
        Me.Label11.Location = New System.Drawing.Point(608, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Label11.Size = New System.Drawing.Size(112, 21)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "Подразделения"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ButtAddObject
        '
        Me.ButtAddObject.Location = New System.Drawing.Point(-1, -1)
        Me.ButtAddObject.Name = "ButtAddObject"
        Me.ButtAddObject.Size = New System.Drawing.Size(69, 28)
        Me.ButtAddObject.TabIndex = 27
        Me.ButtAddObject.Text = "Добавить"
        Me.ButtAddObject.UseVisualStyleBackColor = True
        '
        'ButtEditObject
        '
        Me.ButtEditObject.Location = New System.Drawing.Point(66, -1)
        Me.ButtEditObject.Name = "ButtEditObject"
        Me.ButtEditObject.Size = New System.Drawing.Size(69, 28)
        Me.ButtEditObject.TabIndex = 28
        Me.ButtEditObject.Text = "Изменить"
        Me.ButtEditObject.UseVisualStyleBackColor = True
        '
        'ButtDeleteObject
        '
        Me.ButtDeleteObject.Location = New System.Drawing.Point(133, -1)
        Me.ButtDeleteObject.Name = "ButtDeleteObject"
        Me.ButtDeleteObject.Size = New System.Drawing.Size(69, 28)
        Me.ButtDeleteObject.TabIndex = 30
        Me.ButtDeleteObject.Text = "Удалить"
        Me.ButtDeleteObject.UseVisualStyleBackColor = True
        '
        'Panel7
        '
        Me.Panel7.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel7.Controls.Add(Me.Label12)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel7.Location = New System.Drawing.Point(0, 0)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(38, 91)
        Me.Panel7.TabIndex = 1
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Verdana", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label12.ForeColor = System.Drawing.SystemColors.Window
        Me.Label12.Location = New System.Drawing.Point(6, 4)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(28, 29)
        Me.Label12.TabIndex = 29
        Me.Label12.Text = "4"
        '
        'PExportPrint
        '
        Me.PExportPrint.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PExportPrint.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PExportPrint.Controls.Add(Me.PInfoError)
        Me.PExportPrint.Controls.Add(Me.ButtOK)
        Me.PExportPrint.Controls.Add(Me.lSelectObject)
        Me.PExportPrint.Controls.Add(Me.dtpDateEnd)
        Me.PExportPrint.Controls.Add(Me.cbGroupGoods)
        Me.PExportPrint.Controls.Add(Me.Panel9)
        Me.PExportPrint.Controls.Add(Me.cbSelectObject)
        Me.PExportPrint.Controls.Add(Me.BoxCorrectionNumber)
        Me.PExportPrint.Controls.Add(Me.dtpDateStart)
        Me.PExportPrint.Controls.Add(Me.Label5)
        Me.PExportPrint.Controls.Add(Me.CbDeclarationType)
        Me.PExportPrint.Controls.Add(Me.CheckChange)
        Me.PExportPrint.Controls.Add(Me.Label3)
        Me.PExportPrint.Controls.Add(Me.CheckFirstDecl)
        Me.PExportPrint.Controls.Add(Me.Label1)
        Me.PExportPrint.Controls.Add(Me.ComboPrinters)
        Me.PExportPrint.Controls.Add(Me.ComboPeriod)
        Me.PExportPrint.Controls.Add(Me.CheckPrint)
        Me.PExportPrint.Controls.Add(Me.Label2)
        Me.PExportPrint.Controls.Add(Me.ComboYear)
        Me.PExportPrint.Controls.Add(Me.Label4)
        Me.PExportPrint.Controls.Add(Me.CheckXMlExport)
        Me.PExportPrint.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PExportPrint.Enabled = False
        Me.PExportPrint.Location = New System.Drawing.Point(0, 358)
        Me.PExportPrint.Name = "PExportPrint"
        Me.PExportPrint.Size = New System.Drawing.Size(760, 79)
        Me.PExportPrint.TabIndex = 32
        '
        'PInfoError
        '
        Me.PInfoError.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PInfoError.Controls.Add(Me.LInfoError)
        Me.PInfoError.Location = New System.Drawing.Point(747, 4)
        Me.PInfoError.Name = "PInfoError"
        Me.PInfoError.Size = New System.Drawing.Size(10, 68)
        Me.PInfoError.TabIndex = 30
        Me.PInfoError.Visible = False
        '
        'LInfoError
        '
        Me.LInfoError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LInfoError.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LInfoError.ForeColor = System.Drawing.Color.DarkRed
        Me.LInfoError.Location = New System.Drawing.Point(0, 0)
        Me.LInfoError.Name = "LInfoError"
        Me.LInfoError.Size = New System.Drawing.Size(10, 68)
        Me.LInfoError.TabIndex = 0
        Me.LInfoError.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ButtOK
        '
        Me.ButtOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtOK.Location = New System.Drawing.Point(572, 27)
        Me.ButtOK.Name = "ButtOK"
        Me.ButtOK.Size = New System.Drawing.Size(186, 46)
        Me.ButtOK.TabIndex = 3
        Me.ButtOK.Text = "Выполнить"
        Me.ButtOK.UseVisualStyleBackColor = True
        '
        'Panel9
        '
        Me.Panel9.BackColor = System.Drawing.Color.SteelBlue
        Me.Panel9.Controls.Add(Me.Label15)
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel9.Location = New System.Drawing.Point(0, 0)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(38, 77)
        Me.Panel9.TabIndex = 1
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Verdana", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label15.ForeColor = System.Drawing.SystemColors.Window
        Me.Label15.Location = New System.Drawing.Point(6, 4)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(28, 29)
        Me.Label15.TabIndex = 29
        Me.Label15.Text = "5"
        '
        'Timer1
        '
        Me.Timer1.Interval = 300
        '
        'Main
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(760, 437)
        Me.Controls.Add(Me.PLicencePartner)
        Me.Controls.Add(Me.PObjects)
        Me.Controls.Add(Me.PExportPrint)
        Me.Controls.Add(Me.PLicenseCompany)
        Me.Controls.Add(Me.PCompany)
        Me.MinimumSize = New System.Drawing.Size(776, 476)
        Me.Name = "Main"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Алкогольная декларация 2.1"
        CType(Me.DataGridLicenses, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridLicensesSuppliers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridObjects, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PCompany.ResumeLayout(False)
        Me.PCompany.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PLicenseCompany.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.PLicencePartner.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.PObjects.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.PExportPrint.ResumeLayout(False)
        Me.PExportPrint.PerformLayout()
        Me.PInfoError.ResumeLayout(False)
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
