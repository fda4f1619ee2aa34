Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports JalreTia
Imports Xunit

''' <summary>
''' 035: starting the server opens the declarations form; the company and an outlet are entered
''' through the Registration dialog, and OK with "XML export" writes the quarter's declaration.
''' </summary>
<Collection("Host")>
Public Class AlcoholicDeclarationTests
    ''' <summary>
    ''' The helpers look members up with these flags, so they reach private and Friend controls and
    ''' handlers of the forms, instance members only.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Tries a property first, then a field; with neither, GetField returns Nothing and the call
    ''' throws NullReferenceException. MultiLevelMarketingTests reuses this and Invoke.
    ''' </summary>
    Friend Shared Function Member(o As Object, name As String) As Object
        Dim p As PropertyInfo = o.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(o)
        Return o.GetType().GetField(name, Flags).GetValue(o)
    End Function

    Friend Shared Sub SetMember(o As Object, name As String, value As Object)
        Dim p As PropertyInfo = o.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then p.SetValue(o, value) Else o.GetType().GetField(name, Flags).SetValue(o, value)
    End Sub

    ''' <summary>
    ''' GetMethod matches by name alone, so a name with several overloads throws
    ''' AmbiguousMatchException; for a Sub the result is Nothing.
    ''' </summary>
    Friend Shared Function Invoke(o As Object, name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, Flags).Invoke(o, args)
    End Function

    ''' <summary>Catalog3 as the declaration reads it: alcohol flag at 136, litres at 151, product code at 166.</summary>
    Private Shared Function Catalog3(litres As String, code As String) As String
        ' 135 spaces put the flag at character 136 and each field is padded to 15: Catalog3("0.5",
        ' "200") is 180 characters with "0.5" at 151 and "200" at 166. PadRight never cuts, so a
        ' longer value would shift the later fields.
        Return Space(135) & "1".PadRight(15) & litres.PadRight(15) & code.PadRight(15)
    End Function

    ''' <summary>
    ''' Fills text boxes by their field names and runs the OK handler directly, so no modal dialog
    ''' waits for a user; the assertion shows the handler accepted the input.
    ''' </summary>
    Private Shared Sub ClickOK(dialog As Form, fields As Dictionary(Of String, String))
        For Each f In fields
            CType(Member(dialog, f.Key), TextBox).Text = f.Value
        Next
        Invoke(dialog, "ButtOK_Click", dialog, EventArgs.Empty)
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
    End Sub

    ''' <summary>
    ''' Goods and operations of the third quarter of 2016 in a new outlet; the server started with
    ''' its form open, the company and the outlet entered through the Registration dialog.
    ''' </summary>
    Private Shared Function Arrange(folder As String, tag As String, ByRef server As DeviceServer) As Form
        GlobalData.WHProInit(False)
        Dim db = GlobalData.WHPro.dbApp
        ' Clears rows earlier runs left in these tables before the test adds its own.
        db.ExecuteNonQuery("DELETE FROM Registration WHERE Code='999'")
        db.ExecuteNonQuery("DELETE FROM ObjectsAlko")
        ' The object code is unique to the run; its name is the same text later typed into the
        ' outlet dialog's BoxObject.
        db.ExecuteNonQuery("INSERT INTO Objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES (?,?,?,1,0,1,0)", "AL" & tag, "Shop " & tag, "Shop " & tag)
        Dim objectId As Integer = CInt(db.ExecuteScalar("SELECT ID FROM Objects WHERE Code=?", "AL" & tag))
        Dim goods As New Dictionary(Of String, Integer)
        For Each g In {New String() {"V", "0.5", "200"}, New String() {"W", "0.75", "400"}, New String() {"B", "0.5", "500"}}
            db.ExecuteNonQuery("INSERT INTO Goods (Code, Name, Name2, Catalog3, Deleted) VALUES (?,?,?,?,0)", g(0) & tag, g(0) & tag, g(0) & tag, Catalog3(g(1), g(2)))
            goods(g(0)) = CInt(db.ExecuteScalar("SELECT ID FROM Goods WHERE Code=?", g(0) & tag))
        Next
        ' Third quarter of 2016: 20 bottles of vodka bought, 6 sold, 4 bottles of wine sold, beer
        ' (form 12) sold; a sale in October is outside the quarter.
        For Each op In {New Object() {1, "V", 20, "2016-07-05"}, New Object() {2, "V", 6, "2016-08-10"}, New Object() {16, "W", 4, "2016-09-30"},
                        New Object() {2, "B", 10, "2016-08-10"}, New Object() {2, "V", 100, "2016-10-01"}}
            ' Each op gives OperType, goods letter, quantity and date; account, partner and sign
            ' are fixed at 1 and every operation is booked to the new object.
            db.ExecuteNonQuery("INSERT INTO Operations (OperType, Acct, GoodID, PartnerID, ObjectID, Qtty, Sign, Date, Note) VALUES (?,1,?,1,?,?,1,?,'')",
                               op(0), goods(CStr(op(1))), objectId, op(2), DateTime.Parse(CStr(op(3))))
        Next

        ' The exchange folder given here is where the XML export is expected as
        ' Declaration11_3_2016.xml.
        server = HostFixture.NewServer("Alko", "Aлкогольные декларации", Sub(s) s.GlobalExchangeFolder = folder)
        server.StartWorking()
        Dim main As Form = CType(Member(server, "Main"), Form)
        Assert.True(server.Started)
        Assert.True(main.Visible)

        ' ButtChangeAddress: the company's details.
        Dim reg As Form = CType(Activator.CreateInstance(main.GetType().Assembly.GetType("WarehouseProAlcoholicDeclarations.Registration")), Form)
        ' Created without setting mode, the Registration dialog takes the company's details, whose
        ' name and INN the XML test reads back.
        ClickOK(reg, New Dictionary(Of String, String) From {{"BoxCompany", "Vina " & tag}, {"BoxMol", "Ivanov"}, {"BoxAccountant", "Petrova"},
                {"BoxINN", "7701234567"}, {"BoxKPP", "770101001"}, {"BoxGrad", "Moskva"}, {"BoxIndeks", "101000"}, {"BoxUlica", "Lenina"}, {"BoxDom", "1"}})
        ' GetMethod without flags finds only public members, so ReadMyInfo is public; it reloads
        ' the company data the dialog saved, and Company shows that it did.
        main.GetType().GetMethod("ReadMyInfo").Invoke(main, Nothing)
        Assert.Equal("Vina " & tag, Member(main, "Company"))

        ' ButtAddObject: the outlet.
        Dim outlet As Form = CType(Activator.CreateInstance(reg.GetType()), Form)
        ' Setting mode to "objectnew" before OK makes the same dialog save an outlet; its BBoxKPP
        ' is the КППЮЛ the XML test expects on ОбъемОборота.
        SetMember(outlet, "mode", "objectnew")
        ClickOK(outlet, New Dictionary(Of String, String) From {{"BoxObject", "Shop " & tag}, {"BBoxKPP", "770102002"}, {"BoxGrad", "Moskva"}, {"BoxUlica", "Tverskaya"}})
        Invoke(main, "ReadObjects")
        Assert.Equal(1, CType(Member(main, "DataGridObjects"), DataGridView).Rows.Count)
        ' Index 2 of both lists picks 2016 and the third quarter, as the expected file name
        ' Declaration11_3_2016 shows.
        CType(Member(main, "ComboYear"), ComboBox).SelectedIndex = 2
        CType(Member(main, "ComboPeriod"), ComboBox).SelectedIndex = 2
        CType(Member(main, "CheckFirstDecl"), CheckBox).Checked = True
        Return main
    End Function

    ''' <summary>
    ''' StopWorking runs only when Arrange got as far as creating the server; Goods and Objects rows
    ''' stay, their codes carrying the run's tag.
    ''' </summary>
    Private Shared Sub CleanUp(server As DeviceServer)
        Dim db = GlobalData.WHPro.dbApp
        If server IsNot Nothing Then server.StopWorking()
        ' Must come before the ObjectsAlko delete, whose rows pick out the operations of this
        ' run's outlet.
        db.ExecuteNonQuery("DELETE FROM Operations WHERE ObjectID IN (SELECT ObjectID FROM ObjectsAlko)")
        db.ExecuteNonQuery("DELETE FROM ObjectsAlko")
        db.ExecuteNonQuery("DELETE FROM Registration WHERE Code='999'")
    End Sub

    <Fact>
    Public Sub Declaration_StartOpensTheFormAndExportsTheQuarterOfEachOutlet()
        ' Eight hex characters of a new GUID keep codes, names and the folder distinct between
        ' runs.
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "uc035_" & tag)
        Directory.CreateDirectory(folder)
        Dim server As DeviceServer = Nothing
        Try
            Dim main As Form = Arrange(folder, tag, server)

            ' ButtOK with "XML export": form 11, third quarter of 2016.
            CType(Member(main, "CheckPrint"), CheckBox).Checked = False
            CType(Member(main, "CheckXMlExport"), CheckBox).Checked = True
            Invoke(main, "ButtOK_Click", main, EventArgs.Empty)

            Dim file As String = Path.Combine(folder, "Declaration11_3_2016.xml")
            ' The export is read as Windows code page 1251 so the Cyrillic element and attribute
            ' names compare equal.
            Dim doc As XDocument = XDocument.Parse(IO.File.ReadAllText(file, Encoding.GetEncoding(1251)))
            Assert.Equal("11", doc.Root.Element("ФормаОтч").Attribute("НомФорм").Value)
            Assert.NotNull(doc.Root.Element("ФормаОтч").Element("Первичная"))
            Dim org As XElement = doc.Root.Element("Документ").Element("Организация")
            Assert.Equal("Vina " & tag, org.Element("Реквизиты").Attribute("Наим").Value)
            Assert.Equal("7701234567", org.Element("Реквизиты").Element("ЮЛ").Attribute("ИННЮЛ").Value)
            Dim shop As XElement = doc.Root.Element("Документ").Element("ОбъемОборота")
            Assert.Equal("770102002", shop.Attribute("КППЮЛ").Value)
            Dim rows = shop.Elements("Оборот").Select(Function(x) x.Attribute("П000000000003").Value & ":" & x.Attribute("Закупки").Value & ":" & x.Attribute("Продажи").Value).ToList()
            ' Decalitres: 20 x 0.5 / 10 bought and 6 x 0.5 / 10 sold of 200; 4 x 0.75 / 10 of 400; no beer.
            Assert.Equal(New List(Of String) From {"200:1:0.3", "400:0:0.3"}, rows)
        Finally
            ' Runs whether or not an assertion failed, so a failing run leaves no outlet or
            ' operations behind for the next one.
            CleanUp(server)
        End Try
    End Sub

    <Fact>
    Public Sub Print_Form11_PrintsThePagesWithTheQuartersTurnoverPerProductCode()
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "uc035_" & tag)
        Directory.CreateDirectory(folder)
        Dim server As DeviceServer = Nothing
        Try
            ' The layouts are those the build put in bin/Documents, the tests' current folder.
            Dim main As Form = Arrange(folder, tag, server)
            ' The printed pages are expected as Declar11Page*.txt files in the folder this
            ' variable names.
            Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", folder)

            ' ButtOK with "Print" runs ExportDekl; called directly, as ButtOK's error box would wait for a click.
            CType(Member(main, "CheckXMlExport"), CheckBox).Checked = False
            CType(Member(main, "CheckPrint"), CheckBox).Checked = True
            Invoke(main, "ExportDekl")

            Dim printed As String() = Directory.GetFiles(folder, "Declar11Page*.txt")
            Assert.Equal(4, printed.Length)
            Dim page2 As String() = File.ReadAllLines(printed.Single(Function(f) Path.GetFileName(f).StartsWith("Declar11Page2_")))
            ' Product code: name, decalitres bought and sold (20 and 6 x 0.5 of vodka, 4 x 0.75 of wine); no beer.
            Dim rows = page2.Skip(4).Select(Function(l) l.Split(ControlChars.Tab)).Select(Function(c) c(6).Trim() & ":" & c(5) & ":" & c(7) & ":" & c(8)).ToList()
            ' The first four lines of page 2 are headings; tab columns 6, 5, 7 and 8 hold product
            ' code, name, bought and sold, giving the same 1 and 0.3 decalitres as the XML.
            Assert.Equal(New List(Of String) From {"200:Водка:1:0.3", "400:Вина натуральные:0:0.3"}, rows)
        Finally
            ' Cleared so later tests in the same process do not print into this run's folder.
            Environment.SetEnvironmentVariable("UC_PRINT_FOLDER", Nothing)
            CleanUp(server)
        End Try
    End Sub
End Class
