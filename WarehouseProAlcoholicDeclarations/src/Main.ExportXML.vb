Imports System.IO
Imports System.Xml

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes the declaration chosen in CbDeclarationType (11: alcohol, 12: beer) for the quarter
    ''' in ComboPeriod / ComboYear into ExportFolder as Declaration11_3_2016.xml (windows-1251):
    ''' the company and its address from the registration row, its licences from the grid, and
    ''' for each outlet of ObjectsAlko the purchases (type 1) and sales (types 2, 16) of each
    ''' product code in decalitres (packing size in litres x quantity / 10), as ExportDekl counts
    ''' them.
    ''' </summary>
    Private Sub ExportXML()
        ' The quarter runs from dateFrom up to, but not including, dateTo. For example, quarter 4
        ' of 2016 covers 2016-10-01 to 2017-01-01. The year text must convert to Integer, or CInt
        ' throws.
        Dim kvartal As Integer = ComboPeriod.SelectedIndex + 1
        Dim god As Integer = CInt(ComboYear.SelectedItem)
        ' Index 1 gives form 12 and every other index gives form 11, so the journal index 2 also
        ' exports form 11.
        Dim nomForm As String = If(CbDeclarationType.SelectedIndex = 1, "12", "11")
        Dim dateFrom As New DateTime(god, (kvartal - 1) * 3 + 1, 1)
        Dim dateTo As DateTime = dateFrom.AddMonths(3)

        ' Product code -> (purchases, sales) per outlet object ID.
        Dim lines = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.ObjectID, o.OperType, o.Qtty, g.Catalog3 FROM Operations o INNER JOIN Goods g ON o.GoodID=g.ID WHERE o.OperType IN (1,2,16) AND o.Date>=? AND o.Date<?", dateFrom, dateTo).Tables(0)
        ' The outer key is ObjectID as a string. The SortedDictionary writes product codes in
        ' string order, so "500" comes before "510". Each value is {purchases, sales}.
        Dim turnover As New Dictionary(Of String, SortedDictionary(Of String, Double()))
        For Each r As DataRow In lines.Rows
            ' Padding to 180 characters lets the substrings below, which reach character 180, work
            ' on short or empty Catalog3 values.
            Dim cat As String = r("Catalog3").ToString.PadRight(180)
            ' Only goods whose alcohol flag (characters 136 to 150) trims to exactly "1" count.
            If cat.Substring(135, 15).Trim <> "1" Then Continue For
            Dim code As String = cat.Substring(165, 15).Trim
            ' This is an exact match on the trimmed code, while the print queries use LIKE '%500%'
            ' style containment.
            Dim beer As Boolean = (code = "500" Or code = "510" Or code = "520")
            ' A row is kept only when its beer status matches the chosen form.
            If beer <> (nomForm = "12") Then Continue For
            ' Val reads the leading number with '.' as the decimal point, so "0,5" or non-numeric
            ' text gives 0 and the row adds nothing.
            Dim litres As Double = Val(cat.Substring(150, 15).Trim)
            Dim key As String = r("ObjectID").ToString
            If Not turnover.ContainsKey(key) Then turnover(key) = New SortedDictionary(Of String, Double())
            If Not turnover(key).ContainsKey(code) Then turnover(key)(code) = New Double() {0, 0}
            ' Type 1 goes to index 0 and types 2 and 16 go to index 1. For example, 0.5 l × 20 /
            ' 10 = 1 decalitre.
            turnover(key)(code)(If(CInt(r("OperType")) = 1, 0, 1)) += litres * CDbl(r("Qtty")) / 10
        Next

        ' An existing file with the same name is overwritten.
        Dim fileName As String = Path.Combine(ExportFolder, "Declaration" & nomForm & "_" & kvartal & "_" & god & ".xml")
        Dim writer As New XmlTextWriter(fileName, System.Text.Encoding.GetEncoding(1251))
        ' Finally closes the file even when writing throws, but the partly written file stays on
        ' disk.
        Try
            writer.Formatting = Formatting.Indented
            writer.WriteStartDocument()
            ' AddElement writes attributes, so each call must come right after its
            ' WriteStartElement and before any child element is started.
            writer.WriteStartElement("Файл")
            AddElement("ДатаДок", Now.ToString("dd.MM.yyyy"), writer)
            AddElement("НаимПрог", "Utility Center " & Version, writer)

            writer.WriteStartElement("ФормаОтч")
            AddElement("НомФорм", nomForm, writer)
            AddElement("ПризПериодОтч", kvartal.ToString, writer)
            AddElement("ГодПериодОтч", god.ToString, writer)
            ' A first declaration writes an empty Первичная element. A correction instead writes
            ' Корректирующая carrying the correction number.
            If CheckFirstDecl.Checked Then
                createNode("Первичная", writer)
            Else
                writer.WriteStartElement("Корректирующая")
                AddElement("НомКорр", BoxCorrectionNumber.Text, writer)
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()

            writer.WriteStartElement("Документ")
            writer.WriteStartElement("Организация")
            writer.WriteStartElement("Реквизиты")
            AddElement("Наим", Company, writer)
            AddElement("ТелОрг", Phone, writer)
            AddElement("EmailОтпр", Email, writer)
            writer.WriteStartElement("АдрОрг")
            AddElement("КодСтраны", CodeCountry, writer)
            AddElement("Индекс", Indeks, writer)
            AddElement("КодРегион", CodeRegion, writer)
            AddElement("Район", Raion, writer)
            AddElement("Город", City, writer)
            AddElement("НаселПункт", NaselPunkt, writer)
            AddElement("Улица", Street, writer)
            AddElement("Дом", Nomer, writer)
            AddElement("Корпус", Korpus, writer)
            AddElement("Литера", Litera, writer)
            AddElement("Кварт", Kvart, writer)
            writer.WriteEndElement()
            writer.WriteStartElement("ЮЛ")
            AddElement("ИННЮЛ", INN, writer)
            AddElement("КППЮЛ", KPP, writer)
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteStartElement("ОтветЛицо")
            AddElement("Руководитель", MOL, writer)
            AddElement("Главбух", Accountant, writer)
            writer.WriteEndElement()
            writer.WriteStartElement("Деятельность")
            For Each lic As DataGridViewRow In DataGridLicenses.Rows
                ' The grid's blank entry row is skipped. Cells 0 and 1 are joined with a comma, as
                ' SerNumLicense is on printed page 3.
                If lic.IsNewRow Then Continue For
                writer.WriteStartElement("Лицензия")
                AddElement("СерНомЛиц", lic.Cells(0).Value & "," & lic.Cells(1).Value, writer)
                AddElement("ДатаНачЛиц", CStr(lic.Cells(2).Value), writer)
                AddElement("ДатаОконЛиц", CStr(lic.Cells(3).Value), writer)
                AddElement("ВидДеят", CStr(lic.Cells(4).Value), writer)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()

            ' Every outlet gets an element, even one with no turnover. A missing object name
            ' becomes an empty string.
            Dim outlets = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT oa.ObjectID, ob.Name, oa.Address, oa.KPP FROM ObjectsAlko oa LEFT JOIN Objects ob ON oa.ObjectID=ob.ID ORDER BY oa.ID").Tables(0)
            For Each o As DataRow In outlets.Rows
                writer.WriteStartElement("ОбъемОборота")
                AddElement("Наим", o("Name").ToString, writer)
                AddElement("КППЮЛ", o("KPP").ToString, writer)
                AddElement("Адрес", o("Address").ToString, writer)
                If turnover.ContainsKey(o("ObjectID").ToString) Then
                    For Each t In turnover(o("ObjectID").ToString)
                        writer.WriteStartElement("Оборот")
                        AddElement("П000000000003", t.Key, writer)
                        ' Values are rounded to 5 decimals and formatted with the invariant
                        ' culture, so the decimal separator is '.'. For example, 1.234567 becomes
                        ' "1.23457".
                        AddElement("Закупки", Math.Round(t.Value(0), 5).ToString(Globalization.CultureInfo.InvariantCulture), writer)
                        AddElement("Продажи", Math.Round(t.Value(1), 5).ToString(Globalization.CultureInfo.InvariantCulture), writer)
                        writer.WriteEndElement()
                    Next
                End If
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndDocument()
        Finally
            ' Close flushes the writer and releases the file.
            writer.Close()
        End Try
    End Sub
End Class
