' Prepares the alcohol declaration window when it opens and fills it with company data. The load
' handler reads an access level from configuration and checks goods and lots for bad data,
' covering the whole form with a warning panel when it finds any. It then relabels fields in the
' installed dictionary file, fills the printer and period lists, and builds a fixed table of
' product codes. ReadMyInfo runs after the lists are set up: it repeats the access lookup to set
' the title, loads the registration record into shared fields, binds the object list, and then
' calls the three license and object readers. The form-level ds and ds1 datasets are reused by
' both methods.
Imports System.Drawing.Printing
Imports System.IO

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The loop below overwrites Access for each row, so with ORDER BY ID DESC the value kept
        ' is the one from the row with the smallest ID. With no rows it stays 0, which counts as
        ' the level below 2.
        Dim Access As Integer = 0
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT [Value] FROM configuration " & _
                                                       " WHERE [Key]='configkey23' " & _
                                                       " AND UserId=-1 " & _
                                                       " ORDER BY ID DESC")
        Dim row As DataRow
        For Each row In ds.Tables(0).Rows
            Access = row.Item(0).ToString
        Next
        ds = Nothing
        Dim ds1, ds2 As DataSet
        ' Finds goods whose 15-character slice of Catalog3 at position 151 is non-blank but not
        ' numeric. This is the field the first warning message names.
        ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT LTRIM(RTRIM(SUBSTRING(Catalog3,151,15))) FROM Goods WHERE ID IN (SELECT ID FROM Goods WHERE ISNUMERIC(LTRIM(RTRIM(SUBSTRING(Catalog3,151,15))))=0) AND LTRIM(RTRIM(SUBSTRING(Catalog3,151,15)))<>'' ")
        ' Finds incoming operations (types 1 and 4) for goods whose Catalog3 slice at position 136
        ' equals 1 but whose lot Location starts with 15 blank characters. This check only leads
        ' to a warning when Access is 2 or more.
        ds2 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ltrim(rtrim(left(L.Location,15))) AS [CodeProducer] FROM Operations O, Goods G, Lots L, Partners P WHERE O.GoodID=G.ID AND L.ID=O.LotID AND O.PartnerID=P.ID AND rtrim(ltrim(SUBSTRING(g.Catalog3,136,15)))=1 AND ltrim(rtrim(left(L.Location,15)))='' and O.OperType IN (1,4)")

        ' The ds1 check wins: if both queries return rows, only the first message is shown. The
        ' warning panel docks over the whole form, and nothing here stops the rest of the load
        ' from running.
        If ds1.Tables(0).Rows.Count > 0 Or ds2.Tables(0).Rows.Count > 0 Then
            If ds1.Tables(0).Rows.Count > 0 Then
                LInfoError.Text = "Внимание! В базе есть товары (" + ds1.Tables(0).Rows.Count.ToString + ") с не корректно заполненым полем ""Расфасовка(л.)"". Поле содержит не числовое значение. Внесите исправления и перезапустите модуль для печати и экспорта декларации."
                PInfoError.Visible = True
                PInfoError.Dock = DockStyle.Fill
            ElseIf ds2.Tables(0).Rows.Count > 0 And Access >= 2 Then
                LInfoError.Text = "Внимание! В базе есть операции у которых для товара(" + ds2.Tables(0).Rows.Count.ToString + ") не заполнено поле ""Код производителя"" в партии. Внесите исправления и перезапустите модуль для печати и экспорта декларации."
                PInfoError.Visible = True
                PInfoError.Dock = DockStyle.Fill
            ElseIf ds1.Tables(0).Rows.Count > 0 And (ds2.Tables(0).Rows.Count > 0 And Access >= 2) Then
                LInfoError.Text = "Внимание! В базе есть товары (" + ds1.Tables(0).Rows.Count.ToString + ") с не корректно заполненым полем ""Расфасовка(л.)"". Поле содержит не числовое значение. Внесите исправления и перезапустите модуль для печати и экспорта декларации." + "В базе есть операции у которых для товара(" + ds2.Tables(0).Rows.Count.ToString + ") не заполнено поле ""Код производителя"" в партии. Внесите исправления и перезапустите модуль для печати и экспорта декларации."

                PInfoError.Visible = True
                PInfoError.Dock = DockStyle.Fill
            End If
        End If


        ' Runs before the lists are filled. If it changes the dictionary file, it shows LabelInfo
        ' and starts Timer1.
        CheckforDictionary()

        Dim printer As String = ""
        For Each printer In PrinterSettings.InstalledPrinters
            ComboPrinters.Items.Add(printer)
        Next

        ComboPeriod.SelectedIndex = 0
        ComboYear.SelectedIndex = 0

        CbDeclarationType.SelectedIndex = 0

        ' Builds an in-memory list of product codes and names. The columns have no declared type,
        ' so the numeric IDs are stored as text.
        dsAlkProd.Tables.Add()
        dsAlkProd.Tables(0).Columns.Add("ID")
        dsAlkProd.Tables(0).Columns.Add("Name")
        dsAlkProd.Tables(0).Rows.Add(200, "Водка")
        dsAlkProd.Tables(0).Rows.Add(211, "Ликероводочные изделия с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(212, "Ликероводочные изделия с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(229, "Коньяк и арманьяк, реализуемые в бутылках")
        dsAlkProd.Tables(0).Rows.Add(230, "Коньяки, реализуемые в бутылках")
        dsAlkProd.Tables(0).Rows.Add(231, "Коньяки обработанные, предназначенные для отгрузки с целью розлива на других предприятиях или промпереработки")
        dsAlkProd.Tables(0).Rows.Add(241, "Напитки коньячные, бренди с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(242, "Напитки коньячные, бренди с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(250, "Напитки винные с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(251, "Напитки винные с содержанием этилового спирта свыше 25%")
        dsAlkProd.Tables(0).Rows.Add(260, "Слабоалкогольная продукция")
        dsAlkProd.Tables(0).Rows.Add(270, "Другие спиртные напитки с содержанием этилового спирта до 25% включительно")
        dsAlkProd.Tables(0).Rows.Add(280, "Другие спиртные напитки с содержанием этилового спирта свыше 25%")

        dsAlkProd.Tables(0).Rows.Add(400, "Вина натуральные")
        dsAlkProd.Tables(0).Rows.Add(410, "Вина (за исключением натуральных, игристых и шампанских)")
        dsAlkProd.Tables(0).Rows.Add(420, "Вино плодовое, вино медовое не являющиеся натуральными.")
        dsAlkProd.Tables(0).Rows.Add(440, "Вина игристые")
        dsAlkProd.Tables(0).Rows.Add(450, "Вина шампанские")
        dsAlkProd.Tables(0).Rows.Add(420, "Вина плодовые")
        dsAlkProd.Tables(0).Rows.Add(460, "Другие вина (вермуты, плодово-виноградные вина, фруктово-виноградные вина и другое)")
        dsAlkProd.Tables(0).Rows.Add(500, "Пиво с содержанием объемной доли этилового спирта свыше 0,5 % и до 8,6% включительно")
        dsAlkProd.Tables(0).Rows.Add(510, "Пиво с содержанием объемной доли этилового спирта свыше 8,6 %")
        dsAlkProd.Tables(0).Rows.Add(520, "Напитки, изготавливаемые на основе пива")

        ' Must run after the period and declaration-type lists have a selection, because it
        ' finishes by calling the license and object readers.
        ReadMyInfo()

        ' The first installed printer is dropped from the list before a selection is made; with no
        ' printer left nothing is selected.
        If ComboPrinters.Items.Count > 0 Then
            ComboPrinters.Items.RemoveAt(0)
        End If
        If ComboPrinters.Items.Count > 0 Then ComboPrinters.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Looks for Dictionary.ru.xml under the 64-bit program folder first, then under the 32-bit
    ''' one. The first time the file is found, it copies it aside as Dictionary.ru_original.xml. A
    ''' failed copy is ignored and the routine carries on.
    ''' </summary>
    Public Sub CheckforDictionary()
        Dim path As String = ""
        Dim CheckVarOriginalDictionary As Boolean = False
        Dim editcount As Boolean = False
        If File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml") Then
            path = "C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml"
            If File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml") = True Then
                CheckVarOriginalDictionary = True
            Else
                Try
                    File.Copy("C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml", "C:\Program Files\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml")
                Catch ex As Exception

                End Try
            End If
        ElseIf File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml") Then
            path = "C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml"
            If File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml") Then
                CheckVarOriginalDictionary = True
            Else
                Try
                    File.Copy("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru.xml", "C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.ru_original.xml")
                Catch ex As Exception

                End Try
            End If
        Else
            ' When neither install location has the file, path is still empty here and the routine
            ' ends without touching anything.
            If path = "" Then
                Exit Sub
            End If
        End If


        Try
            ' Works line by line: any line that contains one of the listed values is replaced
            ' entirely by the new value. Leading indentation and any other markup on that line are
            ' lost. Lines that were already replaced no longer match, so later runs leave them
            ' alone.
            Dim allLines As String() = File.ReadAllLines(path)

            ' Iterate over the array.
            For i As Integer = 0 To allLines.Length - 1 Step 1
                If allLines(i).Contains("<value>Местоположение 1</value>") Then
                    allLines(i) = "<value>Код производителя</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Местоположение 2</value>") Then
                    allLines(i) = "<value>Товарно-тран. накладная</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Местоположение 3</value>") Then
                    allLines(i) = "<value>Таможенной декларация</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Местоположение 4</value>") Then
                    allLines(i) = "<value>Таможенной декларация(1)</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Mercator</value>") Then
                    allLines(i) = "<value>Алкоголь (1)</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Mr.Bricolage</value>") Then
                    allLines(i) = "<value>Расфасовка (л.)</value>"
                    editcount = True
                End If
                If allLines(i).Contains("<value>Praktiker</value>") Then
                    allLines(i) = "<value>Код продукции</value>"
                    editcount = True
                End If

            Next

            ' The file is written back on every run, even when no line changed. Read or write
            ' errors, such as missing rights under Program Files, are caught and dropped, so
            ' editcount then only reports whether lines matched in memory.
            Using sourceFile As New StreamWriter(path)
                For Each line As String In allLines
                    sourceFile.WriteLine(line)
                Next
            End Using
        Catch ex As Exception

        End Try

        If editcount = True Then
            LabelInfo.Visible = True
            Timer1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets the window title from the access level, using the same query and the same last-row-wins
    ''' rule as the load handler. It then loads the registration record, the object list and the
    ''' license data.
    ''' </summary>
    Public Sub ReadMyInfo()
        Dim Access As Int32 = 0
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT [Value] FROM configuration " & _
                                                       " WHERE [Key]='configkey23' " & _
                                                       " AND UserId=-1 " & _
                                                       " ORDER BY ID DESC")
        Dim row As DataRow
        For Each row In ds.Tables(0).Rows
            Access = row.Item(0).ToString
        Next
        If Access < 2 Then
            Me.Text = "Aлкогольная декларация для работы без партий"

        ElseIf Access >= 2 Then
            Me.Text = "Aлкогольная декларация для работы с партиями"
        End If

        ds = Nothing
        ' LIKE with no wildcard behaves as an equality test on code 999. The column order in this
        ' SELECT is what the numeric indexes below depend on: 6 is bulstat, 7 is taxno, 4 is
        ' phone, and so on.
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select company,mol,city,address,phone,email,bulstat,taxno from registration where code like '999'")
        Dim addr() As String
        Try
            Dim vmol As String = ""
            ' If there is no registration row, Rows(0) throws. The catch then disables the
            ' license, object and export panels and switches the button to add mode.
            INN = ds.Tables(0).Rows(0)(6).ToString
            LblCompany.Text = "Фирма: " + (ds.Tables(0).Rows(0)(0).ToString) + "(ИНН: " + INN + ")"
            KPP = ds.Tables(0).Rows(0)(7).ToString
            Email = ds.Tables(0).Rows(0)(5).ToString
            Phone = ds.Tables(0).Rows(0)(4).ToString
            Company = ds.Tables(0).Rows(0)(0).ToString
            vmol = ds.Tables(0).Rows(0)(1).ToString
            ' The mol column holds two names separated by "^": the first is the head and the
            ' second the accountant. A value with no "^" has no index 1, so the catch runs after
            ' MOL and LblMol have already been set.
            Dim molArray() As String = vmol.Split("^"c)
            MOL = molArray(0)
            LblMol.Text = "Руководитель: " + molArray(0)
            Accountant = molArray(1)
            City = ds.Tables(0).Rows(0)(2).ToString
            ' The address must split into at least ten "^"-separated parts, meaning at least nine
            ' carets, so that addr(0) to addr(9) exist. With fewer parts the catch runs, and the
            ' fields assigned before the failing index keep their new values.
            addr = Split(ds.Tables(0).Rows(0)(3).ToString, "^")
            City = ds.Tables(0).Rows(0)(2).ToString
            CodeCountry = addr(0)
            Indeks = addr(1)
            CodeRegion = addr(2)
            Raion = addr(3)
            NaselPunkt = addr(4)
            Street = addr(5)
            Nomer = addr(6)
            Korpus = addr(7)
            Kvart = addr(8)
            Litera = addr(9)
            PLicenseCompany.Enabled = True
            PLicencePartner.Enabled = True
            PObjects.Enabled = True
            PExportPrint.Enabled = True
            ' ds is cleared only on this success path. After a failure it still holds the
            ' registration query result.
            ds = Nothing
            ButtChangeAddress.Text = "Изменить"
        Catch ex As Exception
            PLicenseCompany.Enabled = False
            PLicencePartner.Enabled = False
            PObjects.Enabled = False
            PExportPrint.Enabled = False
            ButtChangeAddress.Text = "Добавить"
        End Try


        ' This assigns the form-level ds1, not the local one declared in the load handler.
        ' Selecting index 0 needs the Objects table to have at least one row.
        ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name, ID FROM Objects ORDER BY ID")
        cbSelectObject.DataSource = ds1.Tables(0)
        cbSelectObject.DisplayMember = "Name"
        cbSelectObject.ValueMember = "ID"
        cbSelectObject.SelectedIndex = 0

        ' Called last, once the company fields and the object list are in place.
        ReadMyLicense()
        ReadPartnersLicenses()
        ReadObjects()

    End Sub
End Class
