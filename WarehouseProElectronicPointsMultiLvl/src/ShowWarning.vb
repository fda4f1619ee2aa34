''' <summary>
''' A confirmation dialog that shows, as a referral tree, the partners who will get an advance
''' payment, and closes itself with OK when a countdown runs out. The constructor stores the
''' language, period and partner table. On load, Translate sets captions and messages, and
''' CreateTreeWithLevels builds the tree from the table. Timer1 ticks count down in the footer, and
''' the pause button stops and restarts the timer. Continue, Cancel or expiry set DialogResult for
''' the caller.
''' </summary>
Public Class ShowWarning

    ''' <summary>
    ''' Count is both the number shown in the footer and the tick counter that Timer1_Tick checks
    ''' before closing the form.
    ''' </summary>
    Private Count As Integer = 60
    Private msgThisWindowWillBeClosedAfter As String = "This window will be closed after {0} seconds"
    Private msgWillBeAddedAdvancePaymentOnThisPartners As String = "Will be added advance payment on this partners"
    Dim isPaused As Boolean = False
    Private Language As String = String.Empty
    Private dtPartners As New DataTable
    ''' <summary>
    ''' strPeriod is set in the constructor before Load runs, so Translate can append it to the
    ''' title message.
    ''' </summary>
    Private strPeriod As String = String.Empty
    Dim strSales As String = " sum sales"
    Dim strAddedSum As String = " sum added"

    Private Sub ShowWarning_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Translate must run before the labels are filled because it replaces the message fields
        ' they read; for a Language outside the four cases, the English field initializers stay
        ' and the period is not appended.
        Translate()
        lblTitle.Text = msgWillBeAddedAdvancePaymentOnThisPartners
        lblFooter.Text = String.Format(msgThisWindowWillBeClosedAfter, Count)
        CreateTreeWithLevels()
    End Sub

    Public Sub New(ByVal Language As String, ByVal Period As String, ByVal dt As DataTable)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Language = Language
        ' Only the reference is stored, so the "Added" column that CreateTreeWithLevels adds also
        ' appears on the caller's table.
        dtPartners = dt
        strPeriod = Period
    End Sub

    Private Sub Translate()
        Select Case Language
            Case "bg"
                Me.Text = "Потвърждение"
                btnContinue.Text = "Продължение"
                btnCancel.Text = "Отказ"
                msgWillBeAddedAdvancePaymentOnThisPartners = "Ще бъде добавено авансово плащане на следните партньори за: " & strPeriod
                msgThisWindowWillBeClosedAfter = "Този прозорец ще се затвори след {0} секунди"
                strSales = " сума продажби"
                strAddedSum = " добавена сума"

            Case "en"
                Me.Text = "Confirmation"
                btnContinue.Text = "Continue"
                btnCancel.Text = "Cancel"
                msgWillBeAddedAdvancePaymentOnThisPartners = "Will be added advance payment on this partners for: " & strPeriod
                msgThisWindowWillBeClosedAfter = "This window will be closed after {0} seconds"
                strSales = " sum sales"
                strAddedSum = " sum added"

            Case "ru"
                Me.Text = "Подтверждение"
                btnContinue.Text = "Продoлжение"
                btnCancel.Text = "Отмена"
                msgWillBeAddedAdvancePaymentOnThisPartners = "Будет добавлена предоплата для следующих партнеров для: " & strPeriod
                msgThisWindowWillBeClosedAfter = "Окно закроется через {0} секунд"
                strSales = " сумма продажи"
                strAddedSum = " добавленн. сумма"


            Case "ro"
                Me.Text = "Confirmare"
                btnContinue.Text = "Continuare"
                btnCancel.Text = "Anula"
                msgWillBeAddedAdvancePaymentOnThisPartners = "Acesta va fi adăugat la plata în avans a următorii parteneri " & strPeriod
                msgThisWindowWillBeClosedAfter = "Fereastra se va închide în {0} secunde"
                strSales = " sum sales"
                strAddedSum = " sum added"

        End Select
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The check comes before the decrement, so starting at 60 the footer reads 59 after the
        ' first tick and the form closes on the tick after it reads 0.
        If Count = 0 Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        End If
        Count = Count - 1
        lblFooter.Text = String.Format(msgThisWindowWillBeClosedAfter, Count)
    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        ' Continue gives the same OK result as letting the countdown expire; only Cancel returns
        ' Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnPausePlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPausePlay.Click
        If isPaused = False Then
            ' Stopping Timer1 freezes Count, so the countdown resumes from the same value when
            ' play is pressed.
            Timer1.Enabled = False
            isPaused = True
            btnPausePlay.BackgroundImage = My.Resources.Start_icon
        Else
            Timer1.Enabled = True
            isPaused = False
            btnPausePlay.BackgroundImage = My.Resources.Pause_Pressed_icon
        End If
    End Sub

    ''' <summary>
    ''' Roots are rows with RefferByID -1 and FirstLevel 1, and each node's Name is the row ID; the
    ''' other rows are attached in repeated passes because a child can come before its parent in the
    ''' table. Example: C refers to B and B refers to root A; in pass 1 C finds no B node but B
    ''' attaches, in pass 2 C attaches, and pass 3 places nothing and ends.
    ''' </summary>
    Private Sub CreateTreeWithLevels()

        Dim iStep As Integer
        Dim DataRowLast1 As DataRow
        Dim bResult As Boolean = False

        Dim filterCoulumn1 As New DataColumn
        With filterCoulumn1
            .ColumnName = "Added"
            .DataType = GetType(System.Boolean)
            .DefaultValue = False
        End With
        ' The False default marks every row as not yet placed; each row is set True once it gets a
        ' node.
        dtPartners.Columns.Add(filterCoulumn1)

        For i = 0 To dtPartners.Rows.Count - 1
            If dtPartners.Rows(i)("RefferByID") = -1 And dtPartners.Rows(i)("FirstLevel") = 1 Then
                ' With Company "Acme", SumSales 100 and AddedSum 5 in English, the node text is
                ' "Acme (100 sum sales) (5 sum added)".
                TreeView2.Nodes.Add(dtPartners.Rows(i)("ID"), dtPartners.Rows(i)("Company") + " (" + CStr(dtPartners.Rows(i)("SumSales")) + "" + strSales + ") (" + CStr(dtPartners.Rows(i)("AddedSum")) + strAddedSum + ")")
                dtPartners.Rows(i)("Added") = True
            End If
        Next

        DataRowLast1 = Nothing

        iStep = 0
        Do
            bResult = False
            For i = 0 To dtPartners.Rows.Count - 1
                If dtPartners.Rows(i)("Added") = False And Len(dtPartners.Rows(i)("RefferByID")) > 1 Then
                    DataRowLast1 = dtPartners.Rows(i)
                    CallRecursive(TreeView2, DataRowLast1)
                    ' CallRecursive sets Added only when it finds the parent node, so this tells
                    ' whether the pass made progress.
                    If DataRowLast1("Added") = True Then bResult = True
                End If
            Next

            iStep += 1

            ' bResult tells whether this pass placed a row, so another pass runs only then; 20
            ' passes is the cap either way.
            If iStep = 20 Then
                Exit Do
            ElseIf bResult = True Then
                Continue Do
            Else
                Exit Do
            End If

        Loop

    End Sub

    Private Sub FindRecursive(ByVal n As TreeNode, ByVal row As DataRow)
        For Each sub_node As TreeNode In n.Nodes
            ' The node Name is compared with RefferByID; non-matching nodes are searched
            ' depth-first, and the loop keeps going over siblings after a match.
            If sub_node.Name = row("RefferByID") Then
                sub_node.Nodes.Add(CStr(row("ID")), row("Company") + " (" + CStr(row("SumSales")) + strSales + ") (" + CStr(row("AddedSum")) + strAddedSum + ")")
                row("Added") = True
            Else
                FindRecursive(sub_node, row)
            End If
        Next
    End Sub

    ''' <summary>
    ''' CallRecursive searches the top-level nodes and passes each one that doesn't match to
    ''' FindRecursive; if no node matches, the row stays unplaced for the next pass.
    ''' </summary>
    Private Sub CallRecursive(ByVal aTreeView As TreeView, ByVal row As DataRow)
        Dim n As TreeNode
        For Each n In aTreeView.Nodes
            If n.Name = row("RefferByID") Then
                n.Nodes.Add(CStr(row("ID")), row("Company") + " (" + CStr(row("SumSales")) + strSales + ") (" + CStr(row("AddedSum")) + strAddedSum + ")")
                row("Added") = True
            Else
                FindRecursive(n, row)
            End If
        Next
    End Sub

End Class
