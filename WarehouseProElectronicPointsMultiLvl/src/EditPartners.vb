''' <summary>
''' Edits one partner record or creates a new one, writes it to the Partners table and then reopens
''' the Main form. The caller sets dtPartners, ID (0 for a new partner), the user context fields and
''' Language before showing the form. Load first runs Translate to set captions and fill the combo
''' boxes, then looks the row up by ID and copies its columns into the controls. The referrer choice
''' flows from cbParent, the referral checkbox and the Locator dialog into RefferID, and Loaded
''' keeps the combo's change handler quiet until Load ends. Save runs from the Save button or from
''' Enter in most text boxes; it maps combo indexes back to stored codes and runs an INSERT or an
''' UPDATE depending on ID.
''' </summary>
Public Class EditPartners
    ''' <summary>
    ''' Feeds both the row lookup in Load and the list in cbParent. Its first column is the lookup
    ''' key, and it must have ID and Company columns for the combo binding.
    ''' </summary>
    Public dtPartners As DataTable
    ''' <summary>
    ''' 0 means a new partner: Load then finds no row, the Leave handlers copy first fields into
    ''' their second counterparts, and Save inserts. After an insert it holds the new identity
    ''' returned by the query.
    ''' </summary>
    Public ID As Int32 = 0
    Public UserID As Integer
    Public Language As String
    Public GroupID As Integer
    Public GroupCode As String
    Public UserLevel As Byte
    ''' <summary>
    ''' Referrer ID that Save writes to BankVATName; -1 means none. cbParent_SelectedValueChanged
    ''' sets it once Loaded is true, and the referral checkbox resets it. On edit it is refreshed
    ''' from cbParent just before the update.
    ''' </summary>
    Dim RefferID As Integer = -1
    ''' <summary>
    ''' Stays False until the end of Load, so binding cbParent and selecting the stored parent do
    ''' not run the SelectedValueChanged logic. CheckHaveReffer_CheckedChanged also lowers it
    ''' briefly.
    ''' </summary>
    Dim Loaded As Boolean = False
#Region "Translate"
    ''' <summary>
    ''' These English texts are the defaults. Translate replaces them only for BG, EN, RU and RO, so
    ''' any other Language value keeps them.
    ''' </summary>
    Dim StrMain As String = "Edit partner"
    Dim StrError As String = "Error"
    Dim StrSave As String = "Save"
    Dim StrCancel As String = "Cancel"
    Dim StrGeneralInformation As String = "General Information"
    Dim StrAdditonalInformation As String = "Additonal Information"
    Dim StrPrintInformation As String = "Print Information"
    Dim StrCode As String = "Code"
    Dim StrCompany As String = "Company"
    Dim StrContactName As String = "Contact Name"
    Dim StrCity As String = "City"
    Dim StrAddress As String = "Address"
    Dim StrPhone As String = "Phone"
    Dim StrFax As String = "Fax"
    Dim StrBulstat As String = "UIC"
    Dim StrTaxNo As String = "Vat Number"
    Dim StrState As String = "State"
    Dim StrEmail As String = "E-mail"
    Dim StrBankName As String = "Bank Name"
    Dim StrBIC As String = "BIC"
    Dim StrIBAN As String = "IBAN"
    Dim StrBankVatAccount As String = "Bank Vat Account"
    Dim StrPriceGroup As String = "Price Group"
    Dim StrDiscount As String = "Discount"
    Dim StrType As String = "Type"
    Dim StrCardNo As String = "Card No."
    Dim StrPayWithIn As String = "Pay within"
    Dim StrDays As String = "days"
    Dim StrPartnerIsUsed As String = "Enabled"
    Dim StrPartnerIsFrequentlyUsed As String = "Partner is frequently used, sort before others"
    Dim StrNotSpecified As String = "NotSpecified"
    Dim StrSupplier As String = "Supplier"
    Dim StrClient As String = "Client"
    Dim StrPriceRetail As String = "Retail price"
    Dim StrPriceWholeSale As String = "Wholesale price "
    Dim StrRefferBy As String = "Reffer by"
    Dim StrPriceGroup1 As String = "Price Group 1"
    Dim StrPriceGroup2 As String = "Price Group 2"
    Dim StrPriceGroup3 As String = "Price Group 3"
    Dim StrPriceGroup4 As String = "Price Group 4"
    Dim StrPriceGroup5 As String = "Price Group 5"
    Dim StrPriceGroup6 As String = "Price Group 6"
    Dim StrPriceGroup7 As String = "Price Group 7"
    Dim StrPriceGroup8 As String = "Price Group 8"
    Dim StrLastSalePrice As String = "Last sale price"
    Dim StrBirthday As String = "Birthday"
    Dim StrPleaseAddCompanyName As String = "Please enter company name!"
#End Region
    ''' <summary>
    ''' Captions for the locator button and the first-level checkbox, which Translate also sets per
    ''' language.
    ''' </summary>
    Dim strLocator As String = "Locator"
    Dim strFirstLevel As String = "First Level"
    Private Sub EditPartners_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Translate must run first. It clears and refills the three combo boxes, which resets
        ' their selection, so any index chosen before it would be lost.
        Translate()
        ' Keys are the first column's values as strings, and ID is converted to a string for
        ' TryGetValue. For example, ID 42 finds the row whose first column holds 42. A new partner
        ' with ID 0 normally finds nothing and takes the Else branch.
        Dim IndexList As Dictionary(Of String, DataRow) = BuildIndex(dtPartners, 0)
        Dim RowMol As DataRow = Nothing
        If IndexList.TryGetValue(ID, RowMol) Then
            BoxCode.Text = RowMol("Code").ToString()
            BoxCompany.Text = RowMol("Company").ToString()
            BoxCompany2.Text = RowMol("Company2").ToString()
            BoxMol.Text = RowMol("Mol").ToString()
            BoxMol2.Text = RowMol("Mol2").ToString()
            BoxCity.Text = RowMol("City").ToString()
            BoxCity2.Text = RowMol("City2").ToString()
            BoxAddress.Text = RowMol("Address").ToString()
            BoxAddress2.Text = RowMol("Address2").ToString()
            BoxPhone.Text = RowMol("Phone").ToString()
            BoxPhone2.Text = RowMol("Phone2").ToString()
            BoxFax.Text = RowMol("Fax").ToString()
            BoxBulstat.Text = RowMol("Bulstat").ToString()
            BoxVatNumber.Text = RowMol("Taxno").ToString
            BoxEmail.Text = RowMol("email").ToString()
            BoxBankName.Text = RowMol("BankName").ToString()
            BoxBic.Text = RowMol("BankCode").ToString()
            BoxIban.Text = RowMol("BankAcct").ToString()
            BoxBankVatAcct.Text = RowMol("BankVATAcct").ToString()
            BoxDiscount.Text = RowMol("Discount").ToString()
            BoxCardNumber.Text = RowMol("CardNumber").ToString()
            BoxUnpayedDays.Text = RowMol("PaymentDays").ToString()
            BoxOKPD.Text = RowMol("Note1").ToString()
            BoxOKPO.Text = RowMol("Note2").ToString()
            Try
                ' Any failure reading or comparing FirstLevel, such as a missing column, leaves
                ' the box unchecked. A value other than 1 leaves it as it was.
                If RowMol("FirstLevel") = 1 Then chkFirstLevel.Checked = True
            Catch ex As Exception
                chkFirstLevel.Checked = False
            End Try

            Try
                ' The birthday is kept in the BankVatCode column as "dd.MM.yyyy" text, written by
                ' Save. It is parsed in that exact format. Text that cannot be parsed, or a
                ' date outside the picker range of 1900-01-01 to 2020-12-31, falls back to 1
                ' January 2000.
                TimePickerBirthday.Value = DateTime.ParseExact(RowMol("BankVatCode").ToString(), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                TimePickerBirthday.Value = DateSerial(2000, 1, 1)
            End Try

            ' The stored text is compared with numeric cases, so "2" selects index 2 (Client). A
            ' code with no case leaves the selection empty, and Save then writes 1.
            Select Case RowMol("Type").ToString
                Case 0
                    cbType.SelectedIndex = 0
                Case 1
                    cbType.SelectedIndex = 1
                Case 2
                    cbType.SelectedIndex = 2
            End Select
            ' Stored codes 0 to 9 map to the same index. Code 11 maps to index 10, the last sale
            ' price entry, and Save maps index 10 back to 11. Code 10 has no case, so nothing is
            ' selected.
            Select Case RowMol("PriceGroup").ToString
                Case 0
                    cbPriceGroup.SelectedIndex = 0
                Case 1
                    cbPriceGroup.SelectedIndex = 1
                Case 2
                    cbPriceGroup.SelectedIndex = 2
                Case 3
                    cbPriceGroup.SelectedIndex = 3
                Case 4
                    cbPriceGroup.SelectedIndex = 4
                Case 5
                    cbPriceGroup.SelectedIndex = 5
                Case 6
                    cbPriceGroup.SelectedIndex = 6
                Case 7
                    cbPriceGroup.SelectedIndex = 7
                Case 8
                    cbPriceGroup.SelectedIndex = 8
                Case 9
                    cbPriceGroup.SelectedIndex = 9
                Case 11
                    cbPriceGroup.SelectedIndex = 10
            End Select
            ' IsVeryUsed 0 selects "Enabled" (index 0) and -1 selects the frequently-used entry
            ' (index 1). Save writes the reverse mapping.
            Select Case RowMol("IsVeryUsed").ToString
                Case 0
                    cbState.SelectedIndex = 0
                Case -1
                    cbState.SelectedIndex = 1
            End Select
        Else
            ' Defaults for a new partner are frequently used, type Client and the retail price
            ' group. The referrer combo stays disabled until the referral checkbox is ticked.
            cbState.SelectedIndex = 1
            cbType.SelectedIndex = 2
            cbPriceGroup.SelectedIndex = 1
            cbParent.Enabled = False
            cbParent.Text = ""
        End If
        ' Binding happens while Loaded is still False, so the selection the binding makes does not
        ' reach cbParent_SelectedValueChanged.
        cbParent.DataSource = dtPartners
        cbParent.ValueMember = "ID"
        cbParent.DisplayMember = "Company"
        Try
            ' For a new partner RowMol is Nothing, and for a row whose Parent is null the
            ' conversion fails. Both throw into the Catch, which clears the selection and enables
            ' the referral checkbox. Whenever CInt succeeds, the IsNumeric test is true.
            If IsNumeric(CInt(RowMol("Parent"))) Then
                cbParent.SelectedValue = CInt(RowMol("Parent"))
            End If
            cbParent.Enabled = False
            ' With a stored parent the combo shows it but is locked, and only level-3 users may
            ' change the referral through the checkbox.
            If UserLevel = 3 Then CheckHaveReffer.Enabled = True Else CheckHaveReffer.Enabled = False
        Catch ex As Exception
            cbParent.SelectedIndex = -1
            CheckHaveReffer.Enabled = True
        End Try
        ' From here on, changes to cbParent update RefferID and the Save button.
        Loaded = True
        ' Puts the caret at the start of the code box without selecting its text.
        BoxCode.Select(0, 0)
    End Sub
    Private Sub Translate()
        ' Only the four codes below are handled and the match is case-sensitive, so "bg" keeps the
        ' English defaults.
        Select Case Language
            Case "BG"
                StrMain = "Партньори"
                StrSave = "Запис"
                StrCancel = "Отказ"
                StrError = "Възникнала е грешка.Описание на грешката:"
                StrGeneralInformation = "Основни данни"
                StrAdditonalInformation = "Допълнителни данни"
                StrPrintInformation = "Данни за печат"
                StrCode = "Код"
                StrCompany = "Фирма"
                StrContactName = "МОЛ"
                StrCity = "Град"
                StrAddress = "Адрес"
                StrPhone = "Телефон"
                StrFax = "Факс"
                StrBulstat = "Булстат"
                StrTaxNo = "ДДС номер"
                StrState = "Състояние"
                StrEmail = "Ел. поща (E-mail)"
                StrBankName = "Банка име"
                StrBIC = "BIC"
                StrIBAN = "IBAN"
                StrBankVatAccount = "Банкова ДДС сметка"
                StrPriceGroup = "Ценова група"
                StrDiscount = "Отстъпка"
                StrType = "Тип"
                StrCardNo = "Карта "
                StrPayWithIn = "Разплащане до"
                StrDays = "дни"
                StrPartnerIsUsed = "Партньорът се използва"
                StrPartnerIsFrequentlyUsed = "Партньорът се използва често,подрежда се преди другите"
                StrNotSpecified = "Универсален"
                StrSupplier = "Доставчик"
                StrClient = "Клиент"
                StrPriceRetail = "Цена на дребно"
                StrPriceWholeSale = "Цена на едро"
                StrPriceGroup1 = "Ценова група 1"
                StrPriceGroup2 = "Ценова група 2"
                StrPriceGroup3 = "Ценова група 3"
                StrPriceGroup4 = "Ценова група 4"
                StrPriceGroup5 = "Ценова група 5"
                StrPriceGroup6 = "Ценова група 6"
                StrPriceGroup7 = "Ценова група 7"
                StrPriceGroup8 = "Ценова група 8"
                StrLastSalePrice = "Последна продажна цена"
                StrBirthday = "Рожденна дата"
                StrPleaseAddCompanyName = "Моля, въведете име на фирмата!"
                StrRefferBy = "Поканен от"
                strLocator = "Локатор"
                strFirstLevel = "Първо ниво"
            Case "EN"
                StrMain = "Partners"
                StrSave = "Save"
                StrCancel = "Cancel"
                StrError = "Error. Description of error:"
                StrGeneralInformation = "General Information"
                StrAdditonalInformation = "Additonal Information"
                StrPrintInformation = "Print Information"
                StrCode = "Code"
                StrCompany = "Company"
                StrContactName = "Contact Name"
                StrCity = "City"
                StrAddress = "Address"
                StrPhone = "Phone"
                StrFax = "Fax"
                StrBulstat = "UIC"
                StrTaxNo = "Vat Number"
                StrState = "State"
                StrEmail = "E-mail"
                StrBankName = "Bank Name"
                StrBIC = "BIC"
                StrIBAN = "IBAN"
                StrBankVatAccount = "Bank Vat Account"
                StrPriceGroup = "Price Group"
                StrDiscount = "Discount"
                StrType = "Type"
                StrCardNo = "Card No."
                StrPayWithIn = "Pay within"
                StrDays = "days"
                StrPartnerIsUsed = "Enabled"
                StrPartnerIsFrequentlyUsed = "Partner is frequently used, sort before others"
                StrNotSpecified = "NotSpecified"
                StrSupplier = "Supplier"
                StrClient = "Client"
                StrPriceRetail = "Retail price"
                StrPriceWholeSale = "Wholesale price "
                StrPriceGroup1 = "Price Group 1"
                StrPriceGroup2 = "Price Group 2"
                StrPriceGroup3 = "Price Group 3"
                StrPriceGroup4 = "Price Group 4"
                StrPriceGroup5 = "Price Group 5"
                StrPriceGroup6 = "Price Group 6"
                StrPriceGroup7 = "Price Group 7"
                StrPriceGroup8 = "Price Group 8"
                StrLastSalePrice = "Last sale price"
                StrBirthday = "Birthday"
                StrPleaseAddCompanyName = "Please enter company name!"
                StrRefferBy = "Invited by"
                strLocator = "Locator"
                strFirstLevel = "First level"
            Case "RU"
                StrMain = "Партнеры"
                StrSave = "Запись"
                StrCancel = "Отмена"
                StrError = "Ошибка.Описание ошибки:"
                StrGeneralInformation = "Основная информация"
                StrAdditonalInformation = "Дополнительные сведения"
                StrPrintInformation = "Данные для печати"
                StrCode = "Код"
                StrCompany = "Фирма"
                StrContactName = "Мат.Отв.Лицо"
                StrCity = "Город"
                StrAddress = "Адрес"
                StrPhone = "Телефон"
                StrFax = "Факс"
                StrBulstat = "ИНН"
                StrTaxNo = "КПП"
                StrState = "Состояние"
                StrEmail = "E-mail"
                StrBankName = "Название банка"
                StrBIC = "БИК"
                StrIBAN = "Расчётный счёт"
                StrBankVatAccount = "Корреспондентский счёт"
                StrPriceGroup = "Ценовая группа"
                StrDiscount = "Скидка (%)"
                StrType = "Тип"
                StrCardNo = "Карточка №"
                StrPayWithIn = "Оплата в течение"
                StrDays = "дней"
                StrPartnerIsUsed = "Партнер доступен"
                StrPartnerIsFrequentlyUsed = "Партнер используется часто, выводится на первом месте"
                StrNotSpecified = "Универсальный"
                StrSupplier = "Поставщик"
                StrClient = "Клиент"
                StrPriceRetail = "Розничная цена"
                StrPriceWholeSale = "Оптовая цена"
                StrPriceGroup1 = "Ценовая группа 1"
                StrPriceGroup2 = "Ценовая группа 2"
                StrPriceGroup3 = "Ценовая группа 3"
                StrPriceGroup4 = "Ценовая группа 4"
                StrPriceGroup5 = "Ценовая группа 5"
                StrPriceGroup6 = "Ценовая группа 6"
                StrPriceGroup7 = "Ценовая группа 7"
                StrPriceGroup8 = "Ценовая группа 8"
                StrLastSalePrice = "Последняя продажная цена"
                StrBirthday = "День Рождения"
                StrPleaseAddCompanyName = "Введите,пожалуйста, фирму партнера!"
                StrRefferBy = "Приглашен"
                ' The OKPD and OKPO labels and boxes are made visible only for Russian; other
                ' languages leave them as the designer set them.
                lblOKPD.Visible = True
                lblOKPO.Visible = True
                BoxOKPD.Visible = True
                BoxOKPO.Visible = True
                strLocator = "Локатор"
                strFirstLevel = "Первый уровень"
            Case "RO"
                StrMain = "Redactarea partenerului"
                StrSave = "Inregistrare"
                StrCancel = "Refuz"
                StrError = "Eroare:"
                StrGeneralInformation = "De bază"
                StrAdditonalInformation = "Aditională"
                StrPrintInformation = "Date de tipărit"
                StrCode = "Cod"
                StrCompany = "Firmă"
                StrContactName = "Pers.Aut."
                StrCity = "Judet:"
                StrAddress = "Adresă"
                StrPhone = "Telefon"
                StrFax = "Capital Social"
                StrBulstat = "Nr. de inmatriculare"
                StrTaxNo = "Cod fiscal"
                StrState = "Stare"
                StrEmail = "Posta el. (E-mail)"
                StrBankName = "Banka"
                StrBIC = "BIC:"
                StrIBAN = "IBAN:"
                StrBankVatAccount = "Cont bancar:"
                StrPriceGroup = "Grup de preturi"
                StrDiscount = "Reducere"
                StrType = "Tip"
                StrCardNo = "Nr. card"
                StrPayWithIn = "Decontara"
                StrDays = "zile"
                StrPartnerIsUsed = "Partenerul se foloseşte"
                StrPartnerIsFrequentlyUsed = "Partenerul este utilizat frecvent "
                StrNotSpecified = "Universal"
                StrSupplier = "Furnizor"
                StrClient = "Client"
                StrPriceRetail = "Pret su amănuntul"
                StrPriceWholeSale = "Pret su ridicată"
                StrPriceGroup1 = "Grup de preturi 1"
                StrPriceGroup2 = "Grup de preturi 2"
                StrPriceGroup3 = "Grup de preturi 3"
                StrPriceGroup4 = "Grup de preturi 4"
                StrPriceGroup5 = "Grup de preturi 5"
                StrPriceGroup6 = "Grup de preturi 6"
                StrPriceGroup7 = "Grup de preturi 7"
                StrPriceGroup8 = "Grup de preturi 8"
                StrLastSalePrice = "Utimul pret de achiz."
                StrBirthday = "Zi de naștere"
                StrPleaseAddCompanyName = "Vă rugăm să introduceti denumirea firmei!"
                StrRefferBy = "Invitat de către"
                strLocator = "Locator"
                strFirstLevel = "First level"
        End Select
        Me.Text = StrMain
        ButtSave.Text = StrSave
        ButtCancel.Text = StrCancel
        TabPage1.Text = StrGeneralInformation
        TabPage2.Text = StrAdditonalInformation
        TabPage3.Text = StrPrintInformation
        lblCode.Text = StrCode
        lblCompany.Text = StrCompany
        lblCompany2.Text = StrCompany
        lblMol.Text = StrContactName
        lblMol2.Text = StrContactName
        lblCity.Text = StrCity
        lblCity2.Text = StrCity
        lblAddress.Text = StrAddress
        lblAddress2.Text = StrAddress
        lblPhone.Text = StrPhone
        lblPhone2.Text = StrPhone
        lblFax.Text = StrFax
        lblBulstat.Text = StrBulstat
        lblVatNumber.Text = StrTaxNo
        lblState.Text = StrState
        lblEmail.Text = StrEmail
        lblBankName.Text = StrBankName
        lblBIC.Text = StrBIC
        lblIBAN.Text = StrIBAN
        lblBankVatAcct.Text = StrBankVatAccount
        lblPriceGroup.Text = StrPriceGroup
        lblDiscount.Text = StrDiscount
        lblType.Text = StrType
        lblCardNumber.Text = StrCardNo
        lblPayUpTo.Text = StrPayWithIn
        lblDays.Text = StrDays
        lblBirthDay.Text = StrBirthday
        CheckHaveReffer.Text = StrRefferBy
        btnLocator.Text = strLocator
        chkFirstLevel.Text = strFirstLevel
        ' Item order fixes the indexes that Load selects and Save reads. cbState: 0 enabled, 1
        ' frequently used. cbType: 0 not specified, 1 supplier, 2 client. cbPriceGroup: 0
        ' wholesale, 1 retail, 2 to 9 groups 1 to 8, 10 last sale price. Reordering items here
        ' means changing the Select Case blocks in both Load and Save.
        cbState.Items.Clear()
        cbState.Items.Add(StrPartnerIsUsed)
        cbState.Items.Add(StrPartnerIsFrequentlyUsed)
        cbType.Items.Clear()
        cbType.Items.Add(StrNotSpecified)
        cbType.Items.Add(StrSupplier)
        cbType.Items.Add(StrClient)
        cbPriceGroup.Items.Clear()
        cbPriceGroup.Items.Add(StrPriceWholeSale)
        cbPriceGroup.Items.Add(StrPriceRetail)
        cbPriceGroup.Items.Add(StrPriceGroup1)
        cbPriceGroup.Items.Add(StrPriceGroup2)
        cbPriceGroup.Items.Add(StrPriceGroup3)
        cbPriceGroup.Items.Add(StrPriceGroup4)
        cbPriceGroup.Items.Add(StrPriceGroup5)
        cbPriceGroup.Items.Add(StrPriceGroup6)
        cbPriceGroup.Items.Add(StrPriceGroup7)
        cbPriceGroup.Items.Add(StrPriceGroup8)
        cbPriceGroup.Items.Add(StrLastSalePrice)
    End Sub
    Private Function BuildIndex(ByVal table As DataTable, ByVal keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        ' Pre-sized to the row count. Assigning through the indexer means a repeated key keeps the
        ' last row instead of throwing as Add would.
        Dim index As New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each row As DataRow In table.Rows
            ' The cell value is converted implicitly to a String key.
            index(row(keyColumnIndex)) = row
        Next
        Return index
    End Function

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        ' Cancel writes nothing and reopens Main with the session context. AddEditID is set to ID
        ' and then overwritten with 0, so Main always receives 0 from this path.
        Dim F2 As New Main
        F2.UserID = UserID
        F2.AddEditID = ID
        F2.Language = Language
        F2.UserLevel = UserLevel
        F2.AddEditID = 0
        F2.GroupID = GroupID
        F2.GroupCode = GroupCode
        F2.Show()
        Me.Close()
    End Sub
    ''' <summary>
    ''' The button and the Enter-key handlers share the single Save routine, so its checks apply to
    ''' both.
    ''' </summary>
    Private Sub ButtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSave.Click
        Save()
    End Sub
    Private Sub BoxCompany_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

    End Sub
    Private Sub BoxMol_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If ID = 0 Then BoxMol2.Text = BoxMol.Text
    End Sub
    Private Sub BoxCity_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If ID = 0 Then BoxCity2.Text = BoxCity.Text
    End Sub
    Private Sub BoxAddress_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If ID = 0 Then BoxAddress2.Text = BoxAddress.Text
    End Sub
    Private Sub BoxDiscount_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Asc(e.KeyChar) = 8 Then Exit Sub
        If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
            e.Handled = True
        End If
    End Sub
    Private Sub BoxUnpayedDays_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Asc(e.KeyChar) = 8 Then Exit Sub
        If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Enter (character 13) in any of these boxes saves, the same as clicking Save.
    ''' </summary>
    Private Sub BoxCode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxCode.KeyPress, BoxCompany.KeyPress, BoxFax.KeyPress, BoxMol.KeyPress, BoxBulstat.KeyPress, BoxVatNumber.KeyPress, BoxPhone.KeyPress, BoxAddress.KeyPress, BoxCity.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Save()
        End If
    End Sub
    Private Sub Save()
        ' Save is disabled while the partner is chosen as its own referrer, and this check stops
        ' the Enter-key path from getting around that.
        If Not ButtSave.Enabled Then Exit Sub
        ' Only an empty company name or a single space is rejected. The message box has an empty
        ' title and nothing is written.
        If BoxCompany.Text = "" Or BoxCompany.Text = " " Then MsgBox(StrPleaseAddCompanyName, MsgBoxStyle.Exclamation, "") : Exit Sub
        ' Each of these stays at 1 when its combo has no selection.
        Dim VisibleBox As Int32 = 1
        Dim StateBox As Int32 = 1
        Dim PGroup As Int32 = 1
        Select Case cbType.SelectedIndex
            Case 0
                VisibleBox = 0
            Case 1
                VisibleBox = 1
            Case 2
                VisibleBox = 2
        End Select
        ' Index 10 maps to code 11, matching the Case 11 in Load.
        Select Case cbPriceGroup.SelectedIndex
            Case 0
                PGroup = 0
            Case 1
                PGroup = 1
            Case 2
                PGroup = 2
            Case 3
                PGroup = 3
            Case 4
                PGroup = 4
            Case 5
                PGroup = 5
            Case 6
                PGroup = 6
            Case 7
                PGroup = 7
            Case 8
                PGroup = 8
            Case 9
                PGroup = 9
            Case 10
                PGroup = 11
        End Select
        ' Index 1 is stored as -1, the value Load maps back to the frequently-used entry.
        Select Case cbState.SelectedIndex
            Case 0
                StateBox = 0
            Case 1
                StateBox = -1
        End Select
        If ID = 0 Then

            ' Parameters are positional, so the array order must match the ? placeholders;
            ' UserRealTime comes from Getdate() and takes no array entry. The first-level checkbox
            ' goes to BankAcct as "1" or "0" (CInt(True) is -1 and Math.Abs makes it 1). RefferID
            ' goes to BankVATName, and the birthday text goes to BankVATCode, which Load parses
            ' back. SELECT SCOPE_IDENTITY() returns the new row's identity, which replaces ID.
            ID = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO Partners (Code,Company,Company2,MOL,MOL2,City,City2,[Address],Address2,Phone,Phone2,Fax  ,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays) Values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,Getdate(),?,?,?,?,?); SELECT SCOPE_IDENTITY()", _
                New Object() {BoxCode.Text, _
            BoxCompany.Text, _
            BoxCompany2.Text, _
            BoxMol.Text, _
            BoxMol2.Text, _
            "" + BoxCity.Text, _
            BoxCity2.Text, _
            BoxAddress.Text, _
            BoxAddress2.Text, _
            "" + BoxPhone.Text, _
            BoxPhone2.Text, _
            BoxFax.Text, _
            BoxEmail.Text, _
            "" + BoxVatNumber.Text, _
            BoxBulstat.Text, _
            BoxBankName.Text, _
            BoxBic.Text, _
            "" + Math.Abs(CInt(chkFirstLevel.Checked)).ToString, _
            RefferID, _
            TimePickerBirthday.Value.ToString("dd.MM.yyyy"), _
            BoxBankVatAcct.Text, _
            PGroup, _
            BoxDiscount.Text, _
            VisibleBox, _
            StateBox, _
            UserID, _
            GroupID, _
            0, _
            BoxCardNumber.Text, _
            BoxOKPO.Text, _
            BoxOKPD.Text, _
            BoxUnpayedDays.Text})
        Else
            ' On edit, RefferID is taken from the combo only when it has a selection; otherwise
            ' the value left by the handlers, or -1, is kept. Because Loaded is False during Load,
            ' this is how a stored parent is written back unchanged.
            If cbParent.SelectedIndex <> -1 Then
                RefferID = cbParent.SelectedValue
            End If
            ' Same column mapping and positional order as the insert, except that GroupID and
            ' UserRealTime are not updated. Deleted is forced to 0, and the last array entry fills
            ' the WHERE ID.
            JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("Update Partners set Code=?,Company=?,Company2=?,MOL=?,MOL2=?,City=?,City2=?,[Address]=?,Address2=?,Phone=?,Phone2=?,Fax=?  ,eMail=?,TaxNo=?,Bulstat=?,BankName=?,BankCode=?,BankAcct=?,BankVATName=?,BankVATCode=?,BankVATAcct=?,PriceGroup=?,Discount=?,[Type]=?,IsVeryUsed=?,UserID=?,Deleted=?,CardNumber=?,Note1=?,Note2=?,PaymentDays=? where ID=?", _
                                                                      New Object() {BoxCode.Text, _
                                                                  BoxCompany.Text, _
                                                                  BoxCompany2.Text, _
                                                                  BoxMol.Text, _
                                                                  BoxMol2.Text, _
                                                                  "" + BoxCity.Text, _
                                                                  BoxCity2.Text, _
                                                                  BoxAddress.Text, _
                                                                  BoxAddress2.Text, _
                                                                  "" + BoxPhone.Text, _
                                                                  BoxPhone2.Text, _
                                                                  BoxFax.Text, _
                                                                  BoxEmail.Text, _
                                                                  "" + BoxVatNumber.Text, _
                                                                  BoxBulstat.Text, _
                                                                  BoxBankName.Text, _
                                                                  BoxBic.Text, _
                                                                  "" + Math.Abs(CInt(chkFirstLevel.Checked)).ToString, _
                                                                  RefferID, _
                                                                  TimePickerBirthday.Value.ToString("dd.MM.yyyy"), _
                                                                  BoxBankVatAcct.Text, _
                                                                  PGroup, _
                                                                  BoxDiscount.Text, _
                                                                  VisibleBox, _
                                                                  StateBox, _
                                                                  UserID, _
                                                                  0, _
                                                                  BoxCardNumber.Text, _
                                                                  BoxOKPO.Text, _
                                                                  BoxOKPD.Text, _
                                                                  BoxUnpayedDays.Text, _
                                                                  ID})
        End If
        ' After either branch Main is reopened with AddEditID set to the saved partner's ID, which
        ' is the new identity after an insert.
        Dim F2 As New Main
        F2.UserID = UserID
        F2.AddEditID = ID
        F2.Language = Language
        F2.GroupID = GroupID
        F2.GroupCode = GroupCode
        F2.UserLevel = UserLevel
        F2.Show()
        Me.Close()
    End Sub


    ''' <summary>
    ''' Enter in the additional-information boxes also saves.
    ''' </summary>
    Private Sub BoxEmail_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxEmail.KeyPress, BoxCardNumber.KeyPress, BoxBankVatAcct.KeyPress, BoxBankName.KeyPress, BoxBic.KeyPress, BoxIban.KeyPress, BoxDiscount.KeyPress, BoxUnpayedDays.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Save()
        End If
    End Sub
    ''' <summary>
    ''' Enter in the second-line fields and the OKPD and OKPO boxes also saves.
    ''' </summary>
    Private Sub BoxCompany2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxCompany2.KeyPress, BoxMol2.KeyPress, BoxAddress2.KeyPress, BoxCity2.KeyPress, BoxPhone2.KeyPress, BoxOKPD.KeyPress, BoxOKPO.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Save()
        End If
    End Sub
    ''' <summary>
    ''' For a new partner only, leaving the first field copies its text into its second counterpart.
    ''' Existing partners keep the two values separate.
    ''' </summary>
    Private Sub BoxCompany_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxCompany.Leave
        If ID = 0 Then BoxCompany2.Text = BoxCompany.Text
    End Sub
    Private Sub BoxMol_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxMol.Leave
        If ID = 0 Then BoxMol2.Text = BoxMol.Text
    End Sub
    Private Sub BoxCity_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxCity.Leave
        If ID = 0 Then BoxCity2.Text = BoxCity.Text
    End Sub
    Private Sub BoxAddress_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxAddress.Leave
        If ID = 0 Then BoxAddress2.Text = BoxAddress.Text
    End Sub
    Private Sub BoxPhone_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxPhone.Leave
        If ID = 0 Then BoxPhone2.Text = BoxPhone.Text
    End Sub

    ''' <summary>
    ''' Double-clicking the state label toggles cbParent without CheckHaveReffer. For users of
    ''' level 3 and above, this enables picking a referrer even when the checkbox is disabled.
    ''' </summary>
    Private Sub lblState_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblState.MouseDoubleClick
        If UserLevel < 3 Then Exit Sub
        ' Each double-click flips the enabled state. It does not change the selection or RefferID.
        If Not cbParent.Enabled Then
            cbParent.Enabled = True
        Else
            cbParent.Enabled = False
        End If
    End Sub
    Private Sub cbParent_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbParent.SelectedValueChanged
        ' Ignored during Load, so the initial binding and the stored parent do not change RefferID
        ' or the Save button.
        If Loaded Then
            ' Picking the partner being edited as its own referrer disables Save and clears
            ' RefferID; any other choice re-enables Save. For example, editing ID 15 and picking
            ' the row with ID 15 disables Save.
            If cbParent.SelectedValue = ID Then
                ButtSave.Enabled = False
                RefferID = -1
            Else
                ButtSave.Enabled = True
                RefferID = cbParent.SelectedValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unticking clears RefferID back to -1, so an insert records no referrer. It also clears the
    ''' combo's selection, so on edit no referrer is read at save time.
    ''' </summary>
    Private Sub CheckHaveReffer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckHaveReffer.CheckedChanged
        ' Ticking only unlocks the combo and the locator; RefferID changes when a partner is then
        ' selected.
        If CheckHaveReffer.Checked Then
            cbParent.Enabled = True
            btnLocator.Enabled = True
        Else
            cbParent.Enabled = False
            btnLocator.Enabled = False
            ' Loaded is lowered while the selection is cleared, so the change handler does not run
            ' on an empty selection, where SelectedValue is Nothing. The previous value is
            ' restored afterwards, and Save is re-enabled explicitly in case a self-selection had
            ' disabled it.
            Dim wasLoaded As Boolean = Loaded
            Loaded = False
            cbParent.SelectedIndex = -1
            Loaded = wasLoaded
            RefferID = -1
            ButtSave.Enabled = True
        End If
    End Sub

    Private Sub btnLocator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocator.Click
        ' Locator gets the same partner table, so the ID it returns is one that cbParent's
        ' ValueMember can match.
        Dim f As New Locator
        f.Language = Language
        f.dtPartners = dtPartners

        If f.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim parentID As Integer = f.PartnerID

            ' Setting SelectedValue raises SelectedValueChanged when the value changes, which
            ' updates RefferID and the Save button.
            cbParent.SelectedValue = parentID

        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is released here.
        f.Dispose()
    End Sub
End Class
