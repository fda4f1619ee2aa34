' Shows partners in a Windows Forms screen with two trees. One tree holds partner groups and the
' other holds partners by who referred them. On load it builds the group tree from codes whose
' length gives their depth, loads the partner table with sales totals, indexes it by ID and fills
' the grid; picking a group then refilters the grid from that same in-memory table. The
' calculation button walks each partner's referral chain, credits percentage shares of sales into
' AddedSum, exports a CSV and writes payment rows in one transaction. The edit, new and settings
' buttons pass the shared table to another form and close this one.
Imports System.Text
Imports System.IO
Imports Telbebex.Data
Imports Telbebex.Data.Database
Imports JalreTia.GlobalData

Public Class Main

    ''' <summary>
    ''' Public fields for the caller to set before the form loads. Load reads Language, UserLevel,
    ''' GroupCode and AddEditID, and the edit forms receive the user and group values.
    ''' </summary>
    Public UserID As Integer
    Public UserLevel As Byte
    Public Language As String
    Public GroupID As Integer
    Public GroupCode As String
    ''' <summary>
    ''' Spliced verbatim into the SumSales subquery after "ppp.mode=-1" and also written into the
    ''' log message, so it must be empty or a valid continuation of that WHERE clause, such as an
    ''' AND condition.
    ''' </summary>
    Public Dates As String
    ''' <summary>
    ''' Stays False until Load has built the grid, so TreeView1_AfterSelect ignores any selection
    ''' events before then. The selections Load makes afterwards do refilter the grid.
    ''' </summary>
    Public Loaded As Boolean = False

    ''' <summary>
    ''' Shared partner table. Its columns come from LoadPartnersAndSums, the calculation changes
    ''' AddedSum and Tree, and CreateTreeWithLevels adds the Added column. The same object is handed
    ''' to the edit, settings and locator forms.
    ''' </summary>
    Dim dtPartners As New DataTable
    ''' <summary>
    ''' Maps the text of each partner ID (column 0) to its row. The values are the rows of
    ''' dtPartners themselves, so writing through a found row changes the shared table.
    ''' </summary>
    Dim IX_Partners As Dictionary(Of String, DataRow)
    ''' <summary>
    ''' When positive, Load moves the grid cursor to the partner with this ID.
    ''' </summary>
    Public AddEditID As Integer = 0

    '-----------------------
    Dim StrOK As String = "OK"
    ''' <summary>
    ''' English defaults. They are kept when Language matches none of the cases in Translate.
    ''' </summary>
    Dim StrCancel As String = "Cancel"
    Dim StrNew As String = "New"
    Dim StrEdit As String = "Edit"
    Dim StrDelete As String = "Delete"
    Dim strCode As String = "Code"
    Dim strCompany As String = "Company"
    Dim strMOL As String = "Mol"
    Dim strLocator As String = "Locator"
    Dim StrError As String = "Error:"
    Dim StrMain As String = "Partners"
    Dim StrFastSearch As String = "Fast search"
    Dim StrFilter As String = "Filter"
    Dim StrSettings As String = "Settings"
    Dim StrRefferBy As String = "Reffer by"
    Dim strgrpPartners As String = "Group partners"
    Dim strgrpDescriptionSystem As String = "Group partners"
    
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim dtGroupsPartners As New DataTable

        ' Turns on double buffering for the grid before it is filled.
        BufferMethod.DoubleBuffered(DataGridView1, True)
        Translate()
        TreeView1.Nodes.Clear()
        DataGridView1.Rows.Clear()
        ' Sorting by code puts each parent before its children. The loop depends on that order,
        ' because it attaches each node to the most recently added node one level up.
        dtGroupsPartners = WHPro.dbApp.ExecuteDataset("SELECT Name,Code FROM PartnersGroups order by code").Tables(0)
        Dim FirstRoot As New TreeNode()
        Dim SecondRoot As New TreeNode()
        Dim ThirdRoot As New TreeNode()
        Dim Root4 As New TreeNode()
        Dim Root5 As New TreeNode()

        If dtGroupsPartners.Rows.Count > 0 Then
            For i As Integer = 0 To dtGroupsPartners.Rows.Count - 1
                ' Codes of length 2 or 3 both become roots. Lengths 6, 9, 12 and 15 each nest one
                ' level deeper, and codes of any other length are not shown. Example: "001",
                ' "001002", "001002003" give a root, a child and a grandchild. A 6-character code
                ' that comes before any root is added to a TreeNode that is not in the view.
                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 2 Then
                    FirstRoot = TreeView1.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If

                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 3 Then
                    FirstRoot = TreeView1.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If

                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 6 Then
                    SecondRoot = FirstRoot.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If

                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 9 Then
                    ThirdRoot = SecondRoot.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If
                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 12 Then
                    Root4 = ThirdRoot.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If
                If Len(dtGroupsPartners.Rows(i).Item(1).ToString) = 15 Then
                    Root5 = Root4.Nodes.Add(dtGroupsPartners.Rows(i).Item(1).ToString, dtGroupsPartners.Rows(i).Item(0).ToString)
                End If
            Next
        End If

        ' Loads the partner table first, so the grid starts out listing every partner regardless
        ' of group.
        LoadPartnersAndSums()

        If dtPartners.Rows.Count > 0 Then
            For i As Integer = 0 To dtPartners.Rows.Count - 1
                Dim RefferBy As String = ""
                ' RefferByName holds "-1" when the partner has no referrer, and the grid then
                ' shows an empty cell.
                If dtPartners.Rows(i).Item("RefferByName") <> "-1" Then
                    RefferBy = dtPartners.Rows(i).Item("RefferByName")
                End If
                DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
            Next
        End If

        ' Built only after the table has been loaded, because LoadPartnersAndSums replaces the
        ' dtPartners object.
        IX_Partners = BuildIndex(dtPartners, 0)

        If AddEditID > 0 Then
            For i As Integer = 0 To DataGridView1.Rows.Count - 1
                ' The GoTo leaves the search at the first matching ID. Column 1 is chosen because
                ' column 0 holds the ID.
                If AddEditID = DataGridView1.Rows(i).Cells(0).Value Then
                    DataGridView1.CurrentCell = DataGridView1.Rows(i).Cells(1)
                    GoTo SelectionDone
                End If
            Next
        End If
SelectionDone:
        Loaded = True
        ' Root nodes match GroupCode exactly. Otherwise ChildNodes
        ' searches each root's subtree for the exact code.
        If GroupCode <> "" Then
            For Each Node As TreeNode In TreeView1.Nodes
                If Node.Name = GroupCode Then
                    Node.Expand()
                    TreeView1.SelectedNode = Node
                    Exit For
                Else
                    ' ChildNodes does not stop this loop, so the remaining roots are still checked
                    ' after a subtree search.
                    ChildNodes(Node)
                End If
            Next

        End If

        ' Only users at level 3 or higher see the settings button.
        If UserLevel < 3 Then
            ButtSettings.Visible = False
        End If

        ' Loaded is already True here, so this selection, like the GroupCode match above, raises
        ' AfterSelect. The grid listing all partners is then replaced by that group's partners.
        If TreeView1.SelectedNode Is Nothing AndAlso TreeView1.Nodes.Count > 0 Then
            TreeView1.SelectedNode = TreeView1.Nodes(0)
        End If

        ' Builds the referral tree from the current values of the Added, RefferByID and FirstLevel
        ' columns.
        CreateTreeWithLevels()
    End Sub

    ''' <summary>
    ''' Partners that are not deleted and not of type 1, sorted by company. Derived columns: PGCode
    ''' is the group code, or 0 when there is no group. RefferByName is the referrer's company, or
    ''' -1. RefferByID is BankVATName as a float, or -1 when it is a single space. SumSales totals
    ''' payment qtty with mode -1, opertype 2 or 16, and the Dates filter. AddedSum starts at 0.00
    ''' and Tree starts empty. FirstLevel is BankAcct as a float, or 0 when BankAcct is not numeric.
    ''' </summary>
    Private Sub LoadPartnersAndSums()
        dtPartners = WHPro.dbApp.ExecuteDataset("SELECT p.ID,p.Code,p.Company,p.Company2,p.MOL, p.MOL2,p.City,p.City2,p.[Address],p.Address2,p.Phone,p.Phone2,p.Fax,p.eMail,p.TaxNo,p.Bulstat,p.BankName,p.BankCode,p.BankAcct,p.BankVATName as Parent,p.BankVATCode,p.BankVATAcct,p.PriceGroup,p.Discount,p.[Type],p.IsVeryUsed,p.GroupID,p.CardNumber,p.Note1,p.Note2,p.PaymentDays,ISNULL(pg.code,0) as PGCode, isnull((select pp.company from Partners pp where pp.id=p.bankvatname),-1) as RefferByName, cast((case p.bankvatname when ' ' then -1 else p.bankvatname end) as float) as RefferByID, ISNULL((select top 1 ID from partners where bankvatname not like ' ' and BankVatName=p.bankvatname),-1) as HaveChilds, isnull((select sum(ppp.qtty) from payments ppp where ppp.partnerid=p.id and ppp.mode=-1 " & Dates & " and ppp.opertype in (2,16)),0) as SumSales, 0.00 as AddedSum,'' as Tree,cast((case Isnumeric(p.BankAcct) when 0 then 0 else p.BankAcct end) as float) as FirstLevel FROM Partners p left join partnersgroups pg on p.groupid=pg.id where p.[deleted]=0 and p.[type]<>1 order by p.Company").Tables(0)
    End Sub

    ''' <summary>
    ''' Searches the subtree depth-first for a node named GroupCode, then expands and selects it.
    ''' Return only ends the current level, and callers ignore the value, so the search carries on
    ''' in the remaining siblings of each ancestor.
    ''' </summary>
    Private Function ChildNodes(ByVal Node As TreeNode)
        For Each aNode As TreeNode In Node.Nodes
            If GroupCode = aNode.Name Then
                aNode.Expand()
                TreeView1.SelectedNode = aNode
                Return 0
            Else
                ChildNodes(aNode)
            End If
        Next
        Return 0
    End Function

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        If Loaded = False Then
            Exit Sub
        End If
        ' Stored so that the new and edit forms receive the group the user last picked.
        GroupCode = e.Node.Name
        DataGridView1.Rows.Clear()

        If dtPartners.Rows.Count > 0 Then

            For i As Integer = 0 To dtPartners.Rows.Count - 1
                Dim RefferBy As String = ""
                If dtPartners.Rows(i).Item("RefferByName") <> "-1" Then
                    RefferBy = dtPartners.Rows(i).Item("RefferByName")
                End If

                ' The node named "-1" lists the partners that have no group.
                If dtPartners.Rows(i).Item("PGCode") = "0" And e.Node.Name = "-1" Then
                    DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                End If

                ' Each branch checks a code length the tree uses, and Left over the full length is
                ' the whole code, so a partner appears only under the node equal to its own group
                ' and not under parent groups. Example: PGCode "001002" shows under node "001002"
                ' but not under "001". A partner whose group code has length 2 never appears.
                If Len(dtPartners.Rows(i).Item("PGCode")) = 3 Then
                    If Microsoft.VisualBasic.Left(dtPartners.Rows(i).Item("PGCode"), 3) = e.Node.Name Then
                        DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                    End If
                End If

                If Len(dtPartners.Rows(i).Item("PGCode")) = 6 Then
                    If Microsoft.VisualBasic.Left(dtPartners.Rows(i).Item("PGCode"), 6) = e.Node.Name Then
                        DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                    End If
                End If

                If Len(dtPartners.Rows(i).Item("PGCode")) = 9 Then
                    If Microsoft.VisualBasic.Left(dtPartners.Rows(i).Item("PGCode"), 9) = e.Node.Name Then
                        DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                    End If
                End If

                If Len(dtPartners.Rows(i).Item("PGCode")) = 12 Then
                    If Microsoft.VisualBasic.Left(dtPartners.Rows(i).Item("PGCode"), 12) = e.Node.Name Then
                        DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                    End If
                End If

                If Len(dtPartners.Rows(i).Item("PGCode")) = 15 Then
                    If Microsoft.VisualBasic.Left(dtPartners.Rows(i).Item("PGCode"), 15) = e.Node.Name Then
                        DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), RefferBy)
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub DataGridView1_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        EditMode()
    End Sub

    Private Sub DataGridView1_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseDoubleClick
        EditMode()
    End Sub

    ''' <summary>
    ''' Looks up the selected row by the ID text in cell 0. On a hit it opens the edit form with the
    ''' shared table and the partner's ID, then closes this form. If the ID is not in the index,
    ''' nothing happens.
    ''' </summary>
    Private Sub EditMode()

        If DataGridView1.SelectedRows.Count = 0 Then
            Exit Sub
        End If

        Dim foundRow As DataRow = Nothing
        Dim key As String = CType(DataGridView1.SelectedRows(0).Cells(0).Value, String)
        If IX_Partners.TryGetValue(key, foundRow) Then
            Dim Editform As New EditPartners
            Editform.GroupID = GroupID
            Editform.GroupCode = GroupCode
            Editform.dtPartners = dtPartners
            Editform.Language = Language
            Editform.UserLevel = UserLevel
            Editform.UserID = UserID
            Editform.ID = foundRow(0)
            Editform.Show()
            Me.Close()
        End If

    End Sub

    Private Function BuildIndex(ByVal table As DataTable, ByVal keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        ' Starts with capacity for every row. Assigning through the indexer means a duplicate key
        ' keeps the later row instead of throwing.
        Dim result As New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each aRow As DataRow In table.Rows
            result(CType(aRow(keyColumnIndex), String)) = aRow
        Next
        Return result
    End Function

    Private Sub ButtEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEdit.Click
        If DataGridView1.SelectedRows.Count > 0 Then
            EditMode()
        End If
        
    End Sub

    ''' <summary>
    ''' ID 0 tells the edit form to create a new partner.
    ''' </summary>
    Private Sub ButtNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtNew.Click
        Dim Editform As New EditPartners
        
        Try
            ' Looks up the group ID by the selected node's code, with single quotes doubled inside
            ' the literal. Any exception, such as no node being selected, sets the group to -1.
            Dim groupid As Integer = CInt(WHPro.dbApp.ExecuteScalar("select id from partnersgroups where code like '" & Replace(TreeView1.SelectedNode.Name.ToString, "'", "''") & "'"))
            Editform.GroupID = groupid
        Catch ex As Exception
            Editform.GroupID = -1
        End Try
        Editform.GroupCode = GroupCode
        Editform.dtPartners = dtPartners
        Editform.ID = 0
        Editform.Language = Language
        Editform.UserLevel = UserLevel
        Editform.UserID = UserID
        Editform.Show()
        Me.Close()
    End Sub

#Region "Translate"
    ''' <summary>
    ''' Chooses texts by the language code and then applies them to the controls. An unknown code
    ''' keeps the English defaults. Header indexes 1 to 4 follow the order used by Rows.Add (ID,
    ''' code, company, MOL, referrer), and column 0, the ID, gets no header text.
    ''' </summary>
    Private Sub Translate()

        Select Case Language
            Case "BG"
                StrOK = "OK"
                StrCancel = "Отказ"
                StrError = "Възникнала е грешка.Описание на грешката:"
                StrMain = "Партньори"
                StrNew = "Нов"
                StrEdit = "Редакция"
                StrDelete = "Изтриване"
                strCode = "Код"
                strCompany = "Фирма"
                strMOL = "Мол"
                StrFastSearch = "Бързо търсене"
                StrFilter = "Филтър"
                StrSettings = "Настройки"
                StrRefferBy = "Поканен от"
                strLocator = "Локатор"
                strgrpPartners = "Група партньори"
                strgrpDescriptionSystem = "Група мулти-левъл"
            Case "EN"
                StrOK = "OK"
                StrCancel = "Cancel"
                StrError = "Error.Description of error:"
                StrMain = "Partners"
                StrNew = "New"
                StrEdit = "Edit"
                StrDelete = "Delete"
                strCode = "Code"
                strCompany = "Company"
                strMOL = "Owner"
                StrFastSearch = "Fast search"
                StrFilter = "Filter"
                StrSettings = "Settings"
                StrRefferBy = "Invited by"
                strLocator = "Locator"
                strgrpPartners = "Group partners"
                strgrpDescriptionSystem = "Group multi-level"
            Case "RU"
                StrOK = "OK"
                StrCancel = "Отмена"
                StrError = "Ошибка.Описание ошибки:"
                StrMain = "Партнеры"
                StrNew = "Создать"
                StrEdit = "Редакция"
                StrDelete = "Удалить"
                strCode = "Код"
                strCompany = "Фирма"
                strMOL = "Мат.Отв.Лицо"
                StrFastSearch = "Быстрый поиск"
                StrFilter = "Фильтр"
                StrSettings = "Настройки"
                StrRefferBy = "Приглашен"
                strLocator = "Локатор"
                strgrpPartners = "Группа партнеров"
                strgrpDescriptionSystem = "Группа multi-level"
            Case "RO"
                StrOK = "OK"
                StrCancel = "Refuz"
                StrError = "Eroare:"
                StrMain = "Parteneri"
                StrNew = "Nou"
                StrEdit = "Redactare"
                StrDelete = "ștergere"
                strCode = "Cod"
                strCompany = "Firma"
                strMOL = "Pers. Aut."
                StrFastSearch = "Căutare rapidă"
                StrFilter = "Cu filtru"
                StrSettings = "Setări"
                StrRefferBy = "Invitat de către"
                strLocator = "Locator"
                strgrpPartners = "Group partners"
                strgrpDescriptionSystem = "Group multi-level"
        End Select
        Me.Text = StrMain
        ButtOK.Text = StrOK
        ButtCancel.Text = StrCancel
        ButtNew.Text = StrNew
        ButtEdit.Text = StrEdit
        ButtDelete.Text = StrDelete
        ButtSettings.Text = StrSettings
        btnLocator.Text = strLocator
        CheckFilter.Text = StrFilter
        lblFastSearch.Text = StrFastSearch
        DataGridView1.Columns(1).HeaderText = strCode
        DataGridView1.Columns(2).HeaderText = strCompany
        DataGridView1.Columns(3).HeaderText = strMOL
        DataGridView1.Columns(4).HeaderText = StrRefferBy
        grpPartners.Text = strgrpPartners
        grpPartnersInSystem.Text = strgrpDescriptionSystem
    End Sub

#End Region

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' For each partner, the partner's own share is SumSales times the first ";" term of Field0 as
    ''' a percent. It then walks up to LevelDepth referrers through IX_Partners and credits each of
    ''' them SumSales times that step's percent. When SystemType is 1, step n uses Field(n+1);
    ''' otherwise every step reuses the Field0 percent. AddedSum is not reset here, so totals add
    ''' onto any earlier run.
    ''' </summary>
    Private Sub ButtTempCalc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtTempCalc.Click
        Dim Percents As Double = 0
        Dim LevelDepth As Byte = My.Settings.LevelDepth
        Dim RefferBy As Integer = -1
        Dim Level As Byte = 0
        Dim SumAdd As Double
        Dim FoundRow As DataRow = Nothing
        Dim terms() As String

        For i As Integer = 0 To dtPartners.Rows.Count - 1
            terms = My.Settings.Field0.Split(";")
            Percents = terms(0)
            ' Worked example: Field0 "5", Field1 "3", Field2 "1", depth 2, SystemType 1. C has
            ' SumSales 1000 and was referred by B, who was referred by A. C gets 50, B gets 30 and
            ' A gets 10, and C's Tree becomes "C\B\A".
            dtPartners.Rows(i).Item("AddedSum") = dtPartners.Rows(i).Item("AddedSum") + (dtPartners.Rows(i).Item("SumSales") * (Percents / 100))
            SumAdd = dtPartners.Rows(i).Item("SumSales")
            ' RefferbyID is a float, so it is stored in an Integer here. The lookup below converts
            ' that Integer to the string key, so 42.0 finds ID "42".
            RefferBy = dtPartners.Rows(i).Item("RefferbyID")

            For k As Integer = Level To LevelDepth - 1
                If My.Settings.SystemType = 1 Then
                    ' Level moves in step with k and picks the settings field for this step. Steps
                    ' past 13 credit 0 percent.
                    Select Case Level
                        Case 0
                            terms = My.Settings.Field1.Split(";")
                            Percents = terms(0)
                        Case 1
                            terms = My.Settings.Field2.Split(";")
                            Percents = terms(0)
                        Case 2
                            terms = My.Settings.Field3.Split(";")
                            Percents = terms(0)
                        Case 3
                            terms = My.Settings.Field4.Split(";")
                            Percents = terms(0)
                        Case 4
                            terms = My.Settings.Field5.Split(";")
                            Percents = terms(0)
                        Case 5
                            terms = My.Settings.Field6.Split(";")
                            Percents = terms(0)
                        Case 6
                            terms = My.Settings.Field7.Split(";")
                            Percents = terms(0)
                        Case 7
                            terms = My.Settings.Field8.Split(";")
                            Percents = terms(0)
                        Case 8
                            terms = My.Settings.Field9.Split(";")
                            Percents = terms(0)
                        Case 9
                            terms = My.Settings.Field10.Split(";")
                            Percents = terms(0)
                        Case 10
                            terms = My.Settings.Field11.Split(";")
                            Percents = terms(0)
                        Case 11
                            terms = My.Settings.Field12.Split(";")
                            Percents = terms(0)
                        Case 12
                            terms = My.Settings.Field13.Split(";")
                            Percents = terms(0)
                        Case 13
                            terms = My.Settings.Field14.Split(";")
                            Percents = terms(0)
                        Case Else
                            Percents = 0
                    End Select
                End If
                ' A partner with no referrer gets only its own share and skips to the next
                ' partner. Level is still 0 at this point, so skipping the reset does no harm.
                If dtPartners.Rows(i).Item("RefferbyID") = -1 Then
                    GoTo last
                End If
                ' When the referrer is not in the index, RefferBy stays the same, so the remaining
                ' steps find nothing. An ancestor whose own RefferbyID is -1 ends the chain the
                ' same way.
                If IX_Partners.TryGetValue(RefferBy, FoundRow) = True Then
                    FoundRow("AddedSum") = FoundRow("AddedSum") + (SumAdd * (Percents / 100))
                    RefferBy = FoundRow("RefferbyID")
                    ' The first step starts the path from the partner's own company, and later
                    ' steps append each further ancestor.
                    If k = 0 Then
                        dtPartners.Rows(i).Item("Tree") = dtPartners.Rows(i).Item("Company") + "\" + FoundRow("Company")
                    Else
                        dtPartners.Rows(i).Item("Tree") = dtPartners.Rows(i).Item("Tree") + "\" + FoundRow("Company")
                    End If
                End If

                Level = Level + 1
            Next
            Level = 0

last:
        Next


        If dtPartners.Rows.Count > 0 Then
            Dim TempDt As New DataTable
            TempDt = dtPartners.Copy
            Dim done As Boolean = False
' Removing a column shifts the indexes of the columns after it, so after each removal the scan
' restarts from column 0. The result keeps only Company, RefferByName, Tree, AddedSum and
' SumSales.
do1:        done = False
            For i As Integer = 0 To TempDt.Columns.Count - 1
                If TempDt.Columns(i).ColumnName <> "Company" And TempDt.Columns(i).ColumnName <> "RefferByName" And TempDt.Columns(i).ColumnName <> "Tree" And TempDt.Columns(i).ColumnName <> "AddedSum" And TempDt.Columns(i).ColumnName <> "SumSales" Then
                    TempDt.Columns.RemoveAt(i)
                    done = True
                End If
                If done = True Then
                    GoTo do1
                End If
            Next

            ' Export failures are ignored, so the database writes below still run.
            Try
                DataTable2CSV(TempDt, "c:\Partners.csv", ",")
            Catch ex As Exception

            End Try
        End If

        Me.Text = StrMain
        MsgBox("Ready")

        ' Rebuilds the referral tree before the sums are written.
        CreateTreeWithLevels()

        ' Writes one payment row for each partner with a positive AddedSum, rounded to 2 decimals,
        ' plus one log entry. Any exception rolls all of them back. The ? placeholders are filled
        ' in argument order.
        Try
            WHPro.dbApp.BeginTransaction()

            Dim pattern As String = "yyyy-MM-dd HH:mm:ss"
            Dim DateString As String = DateTime.Now.ToString(pattern)
            Dim ShortDateString As String = DateTime.Now.ToString("yyyy-MM-dd")
            Dim Message As String = "Added sums: " & Dates

            For i As Integer = 0 To dtPartners.Rows.Count - 1
                If dtPartners.Rows(i).Item("AddedSum") > 0 Then
                    WHPro.dbApp.ExecuteNonQuery("INSERT INTO Payments(Acct,OperType,PartnerID,Qtty,Mode,[Sign],Date,UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate) VALUES (0,36,?,?,1,1,?,?,1,?,2,'',?)", dtPartners.Rows(i).Item("ID"), Math.Round(dtPartners.Rows(i).Item("AddedSum"), 2), ShortDateString, UserID, DateString, ShortDateString)
                End If
            Next

            WHPro.dbApp.ExecuteNonQuery("INSERT INTO ApplicationLog(Message,UserID,UserRealtime,MessageSource) VALUES (?,?,?,'Utility Center - Multi level marketing')", Message, UserID, DateString)
            WHPro.dbApp.CommitTransaction()
        Catch ex As Exception
            WHPro.dbApp.RollBackTransaction()
            MsgBox("Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds TreeView2. The roots are partners with no referrer and FirstLevel 1, and each node
    ''' is named by its partner ID. Every later pass places the not-yet-added partners under the
    ''' node named by their referrer's ID.
    ''' </summary>
    Private Sub CreateTreeWithLevels()

        Dim HaveChild As Boolean = False

        Dim column1 As DataColumn = New DataColumn()
        With column1
            .ColumnName = "Added"
            .DataType = GetType(Boolean)
            .DefaultValue = False
        End With
        ' On a rebuild the Added column already exists, so it is cleared instead of added again.
        If dtPartners.Columns.Contains("Added") Then
            For Each r As DataRow In dtPartners.Rows
                r("Added") = False
            Next
        Else
            dtPartners.Columns.Add(column1)
        End If
        TreeView2.Nodes.Clear()

        Dim row1 As DataRow

        For i As Integer = 0 To dtPartners.Rows.Count - 1
            If dtPartners.Rows(i).Item("RefferByID") = -1 And dtPartners.Rows(i).Item("FirstLevel") = 1 Then
                TreeView2.Nodes.Add(CType(dtPartners.Rows(i).Item("ID"), String), CType(dtPartners.Rows(i).Item("Company"), String))
                dtPartners.Rows(i).Item("Added") = True
            End If
        Next

        row1 = Nothing
        Dim cnt As Integer = 0
        ' A partner whose referrer is not yet in the tree waits for a later pass. Example: A is a
        ' root, B was referred by A, C was referred by B, and C sorts before B. Pass 1 adds B and
        ' pass 2 adds C. Passes repeat while a pass adds at least one row, up to 20 passes.
        Do
            HaveChild = False
            For i As Integer = 0 To dtPartners.Rows.Count - 1
                If dtPartners.Rows(i).Item("Added") = False And Len(dtPartners.Rows(i).Item("RefferByID")) > 1 Then
                    row1 = dtPartners.Rows(i)
                    CallRecursive(TreeView2, row1)
                    If row1("Added") = True Then HaveChild = True
                End If
            Next
            cnt = cnt + 1
            If cnt = 20 Then
                Exit Do
            Else
                If HaveChild = True Then
                    ' The label sits just before Loop, so this only starts the next pass.
                    GoTo do1
                Else
                    Exit Do
                End If
            End If
do1:
        Loop
    End Sub

    ''' <summary>
    ''' Searches the subtree depth-first for a node whose name equals the row's referrer ID. It adds
    ''' the row under every such node it finds, without stopping at the first.
    ''' </summary>
    Private Sub FindRecursive(ByVal n As TreeNode, ByVal row As DataRow)
        For Each aNode As TreeNode In n.Nodes
            If aNode.Name = row![RefferByID] Then
                aNode.Nodes.Add(CType(row![ID], String), CType(row![Company], String))
                row![Added] = True
            Else
                FindRecursive(aNode, row)
                'Continue searching recursively
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks each root of the tree and searches below the roots that do not match. The row is
    ''' marked Added whenever it is placed.
    ''' </summary>
    Private Sub CallRecursive(ByVal aTreeView As TreeView, ByVal row As DataRow)
        For Each n As TreeNode In aTreeView.Nodes
            If n.Name = row![RefferByID] Then
                n.Nodes.Add(CType(row![ID], String), CType(row![Company], String))
                row![Added] = True
            Else
                FindRecursive(n, row)
            End If
        Next
    End Sub

    Private Function AddChildNodes(ByVal Node As TreeNode, ByVal TempDt As DataTable, ByVal TempDict As Dictionary(Of String, DataRow))
        Dim FoundRow As DataRow = Nothing
        For Each aNode As TreeNode In Node.Nodes
            If TempDict.TryGetValue(aNode.Name, FoundRow) = True Then
                If FoundRow![Added] = False Then
                    aNode.Nodes.Add(CType(FoundRow![ID], String), CType(FoundRow![Company], String))
                    FoundRow![Added] = True
                Else
                    AddChildNodes(aNode, TempDt, TempDict)
                End If
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Writes a header line of column names and then one line per row, joined with sepChar. Values
    ''' are written as-is with no quoting, and an existing file is overwritten as UTF-8.
    ''' </summary>
    Private Sub DataTable2CSV(ByVal table As DataTable, ByVal filename As String, ByVal sepChar As String)
        Dim writer As StreamWriter = Nothing
        Try
            writer = New StreamWriter(filename, False, System.Text.Encoding.UTF8)

            ' first write a line with the columns name
            Dim sep As String = ""
            Dim builder As New StringBuilder
            For Each col As DataColumn In table.Columns
                builder.Append(sep).Append(col.ColumnName)
                sep = sepChar
            Next
            writer.WriteLine(builder.ToString())

            ' then write all the rows
            For Each row As DataRow In table.Rows
                sep = ""
                builder = New StringBuilder

                For Each col As DataColumn In table.Columns
                    builder.Append(sep).Append(row(col.ColumnName))
                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            Next
        Finally
            ' Closes the file even when a write throws, and the exception still reaches the
            ' caller.
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Passes the shared table to the settings form and then closes this form.
    ''' </summary>
    Private Sub ButtSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSettings.Click
        Dim myform As New Settings()
        myform.dtPartners = dtPartners
        myform.Language = Language
        myform.UserLevel = UserLevel
        myform.UserID = UserID
        myform.Show()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the cursor to the first grid row whose trimmed code, company or MOL contains the typed
    ''' text, ignoring case. Empty text matches the first row, because every string contains the
    ''' empty string.
    ''' </summary>
    Private Sub BoxFastSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BoxFastSearch.TextChanged
        Dim field1 As String = ""
        Dim field2 As String = ""
        Dim field3 As String = ""

        For i As Integer = 0 To DataGridView1.Rows.Count - 1
            field1 = CStr(DataGridView1.Rows(i).Cells(1).Value)
            field2 = CStr(DataGridView1.Rows(i).Cells(2).Value)
            field3 = CStr(DataGridView1.Rows(i).Cells(3).Value)

            If field1.Trim.ToLower.Contains(BoxFastSearch.Text.ToLower) Then
                DataGridView1.CurrentCell = DataGridView1.Item(1, i)
                Exit Sub
            End If

            If field2.Trim.ToLower.Contains(BoxFastSearch.Text.ToLower) Then
                DataGridView1.CurrentCell = DataGridView1.Item(1, i)
                Exit Sub
            End If

            If field3.Trim.ToLower.Contains(BoxFastSearch.Text.ToLower) Then
                DataGridView1.CurrentCell = DataGridView1.Item(1, i)
                Exit Sub
            End If

        Next
    End Sub

    Private Sub btnLocator_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLocator.Click
        Using form As New Locator()
            form.Language = Language
            form.dtPartners = dtPartners
            If form.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim PartnerID As Integer = form.PartnerID
                If PartnerID > 0 Then
                    ' Refills the grid with all partners, whatever the selected group, and leaves
                    ' the referrer column empty, so the located partner is always listed.
                    DataGridView1.Rows.Clear()

                    If dtPartners.Rows.Count > 0 Then
                        For i As Integer = 0 To dtPartners.Rows.Count - 1
                            DataGridView1.Rows.Add(dtPartners.Rows(i).Item("ID"), dtPartners.Rows(i).Item("Code"), dtPartners.Rows(i).Item("Company"), dtPartners.Rows(i).Item("Mol"), "")
                        Next
                    End If

                    For i As Integer = 0 To DataGridView1.Rows.Count - 1
                        ' Depends on the first grid column being named "ID".
                        If DataGridView1.Rows(i).Cells("ID").Value = PartnerID Then
                            DataGridView1.CurrentCell = DataGridView1.Rows(i).Cells(2)
                            Exit Sub
                        End If
                    Next
                End If

            End If
        End Using
    End Sub

    ''' <summary>
    ''' Referral-tree nodes are named by partner ID. The cursor moves only if that partner is in the
    ''' grid's current group listing.
    ''' </summary>
    Private Sub TreeView2_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView2.AfterSelect
        Dim MyTreeNode As TreeNode = e.Node

        For i As Integer = 0 To DataGridView1.Rows.Count - 1
            If DataGridView1.Rows(i).Cells("ID").Value = MyTreeNode.Name Then
                DataGridView1.CurrentCell = DataGridView1.Rows(i).Cells(2)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected member of Control, so it is set through reflection to reduce
    ''' flicker while the grid repaints.
    ''' </summary>
    Public NotInheritable Class BufferMethod
        Public Shared Sub DoubleBuffered(ByVal dgView As DataGridView, ByVal Setting As Boolean)
            Dim dgvType As Type = dgView.[GetType]()
            Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            pi.SetValue(dgView, Setting, Nothing)
        End Sub
    End Class
End Class
