' Stages documents read from exchange files in memory, one DataTable per document named after its
' account number, then turns each document that has a matching payment table into a warehouse
' operation and saves it. Callers add a table per document with AddDatatableTodsOperations or
' AddDatatableTodsPayments before adding its rows. They then run CheckForPayments_on_dsOperations
' so SaveOperations can see HavePayment, and only afterwards BackupFiles, which moves the files
' queued by successful saves into the archive folder. Errors are not thrown to the caller but
' written to the inherited ServerMessage. GetDocumentsCount reports how many documents were saved.
Imports System.IO
Imports JalreTia.GlobalData
Imports JalreTia.Operations
Imports JalreTia


Public Class FileProceed
    Inherits JalreTia.DeviceServer

    '** Declare datasets and datatables **
    Dim dsOperations As New DataSet         ' Dataset for all operations - 1 or more Datatables with 1 or more DataRows
    Dim dsPayments As New DataSet           ' Dataset for all payments - 1 or more Datatables with 1 or more DataRows
    Dim dtOperations As New DataTable       ' Datatable - template for all operations' Datatables - 1 datatable for each file
    Dim dtPayments As New DataTable         ' Datatable - template for all payments' Datatables - 1 datatable for each file
    ''' <summary>
    ''' Counts only documents that passed validation and were saved by SaveOperations.
    ''' </summary>
    Private DocumentsCount As Int16 = 0       ' Imported documents count 
    ''' <summary>
    ''' Paths of the sale and payment files of saved documents, queued for BackupFiles; the same
    ''' path can appear more than once until RemoveDups runs.
    ''' </summary>
    Private ListBackupFiles As New List(Of String)
    '** Declare datasets and datatables **
    Private DocumentTypeNew As MIOperation
    '** Translated messages to be displayed and sended to Analyzers.
    Public StrNoDocumentsForImport As String = String.Empty
    Public StrImported As String = String.Empty
    Public StrDocuments As String = String.Empty
    Public StrError As String = String.Empty
    Public StrNoAccessToFileSystem As String = String.Empty
    ''' <summary>
    ''' Root of the local exchange folder; BackupFile appends ARCHIVE\IN or NOT_IMPORTED to it.
    ''' </summary>
    Private GlobalExchangeFolderLocal As String = String.Empty
    ''' <summary>
    ''' When False, AddDataToOperationsTable divides each incoming price by one plus the good's VAT
    ''' rate before storing it.
    ''' </summary>
    Private PricesWithVat As Boolean = False


    ''' <summary>
    ''' Builds the column schemas that every per-document table is copied from, so documents can be
    ''' added only after construction; the column order here fixes the order of values in the
    ''' Rows.Add calls below.
    ''' </summary>
    Public Sub New(ByVal DocumentType As MIOperation, ByVal GlobalExchangeLocal As String, ByVal PricesWithVat As Boolean)
        ' Declare columns in  dtOperations - template for all operations
        dtOperations.Columns.Add("Acct", GetType(String))
        dtOperations.Columns.Add("Opertype", GetType(Integer))
        dtOperations.Columns.Add("ObjectID", GetType(Integer))
        dtOperations.Columns.Add("PartnerID", GetType(Integer))
        dtOperations.Columns.Add("UserID", GetType(Integer))
        dtOperations.Columns.Add("GoodID", GetType(Integer))
        dtOperations.Columns.Add("Qtty", GetType(Double))
        dtOperations.Columns.Add("PriceOut", GetType(Double))
        dtOperations.Columns.Add("UserRealtime", GetType(DateTime))

        dtOperations.Columns.Add("HavePayment", GetType(Boolean))
        dtOperations.Columns.Add("SaleFile", GetType(String))
        dtOperations.Columns.Add("PaymentFile", GetType(String))
        dtOperations.Columns.Add("Note", GetType(String))

        ' Declare columns in  dtPayments - template for all payments
        dtPayments.Columns.Add("Acct", GetType(String))
        dtPayments.Columns.Add("OpertType", GetType(Integer))
        dtPayments.Columns.Add("Type", GetType(Integer))
        dtPayments.Columns.Add("Sum", GetType(Double))
        dtPayments.Columns.Add("PaymentFile", GetType(String))

        DocumentTypeNew = DocumentType
        GlobalExchangeFolderLocal = GlobalExchangeLocal
        Me.PricesWithVat = PricesWithVat
    End Sub

    Public Sub SetTranslation(ByVal StrNoDocumentsForImport As String, ByVal StrImported As String, _
                              ByVal StrDocuments As String, ByVal StrError As String, ByVal StrNoAccessToFileSystem As String)
        Me.StrNoDocumentsForImport = StrNoDocumentsForImport
        Me.StrImported = StrImported
        Me.StrDocuments = StrDocuments
        Me.StrError = StrError
        Me.StrNoAccessToFileSystem = StrNoAccessToFileSystem
    End Sub

    ''' <summary>
    ''' Copies the empty operations template and names the copy after Acct, so later rows and
    ''' payment matching find the document by that name; adding the same Acct twice makes the
    ''' DataSet throw a DuplicateNameException.
    ''' </summary>
    Public Function AddDatatableTodsOperations(ByVal Acct As String) As Boolean
        ' Add Datable template to dataset for all operations
        Dim Datatable As DataTable
        Datatable = dtOperations.Copy
        Datatable.TableName = Acct
        dsOperations.Tables.Add(Datatable)
        Return True
    End Function

    Public Function AddDataToOperationsTable(ByVal Acct As String, ByVal Opertype As String, ByVal ObjectID As String,
                                    ByVal PartnerID As String, ByVal UserID As String, ByVal GoodID As String, ByVal Qtty As String,
                                    ByVal PriceOut As String, ByVal UserRealTime As String, ByVal HavePayment As Boolean,
                                    ByVal SaleFile As String, ByVal PaymentFile As String, ByVal Note As String) As Boolean

        ' Add new row to the datatable
        If Me.PricesWithVat = False Then
            ' Example: a price of 12 for a good whose rate is returned as 0.2 is stored as 12 /
            ' 1.2 = 10. The formula assumes a fractional rate, and the result is written back into
            ' the string parameter as text.
            PriceOut = CDbl(PriceOut) / (1 + ImportExportAndroid.ImportExportAndroid.ReturnVatValueByGoodID(CInt(GoodID)))
        End If
        ' Acct must already name a table added by AddDatatableTodsOperations, otherwise the lookup
        ' yields Nothing. The DataTable converts the string arguments to the column types.
        ' HavePayment starts False and PaymentFile empty until CheckForPayments_on_dsOperations
        ' fills them, and UserRealTime must be parseable by Date.Parse.
        dsOperations.Tables(Acct).Rows.Add(Acct, Opertype, ObjectID,
                                   PartnerID, UserID, GoodID, Qtty, PriceOut, Date.Parse(UserRealTime), False, SaleFile,
                                    "", Note)

        Return True
    End Function

    ''' <summary>
    ''' Works like AddDatatableTodsOperations but for the payments dataset; a payment table must
    ''' carry the same Acct name as its operations table for the two to be matched.
    ''' </summary>
    Public Function AddDatatableTodsPayments(ByVal Acct As String) As Boolean
        ' Add Datable template to dataset for all OperationsPayments
        Dim Datatable As DataTable
        Datatable = dtPayments.Copy
        Datatable.TableName = Acct
        dsPayments.Tables.Add(Datatable)
        Return True
    End Function

    Public Function AddDataToPaymentsTable(ByVal Acct As String, ByVal Opertype As String, ByVal Type As String, ByVal Sum As String, ByVal PaymentFile As String) As Boolean

        ' Add new row to the datatable
        dsPayments.Tables(Acct).Rows.Add(Acct, Opertype, Type, Sum, PaymentFile)

        Return True
    End Function

    ''' <summary>
    ''' Matches operations and payment tables by table name and marks only the first row of each
    ''' matched operations table, since SaveOperations reads the header fields from row 0. Every
    ''' matched payment table must hold at least one row, because its row 0 supplies PaymentFile;
    ''' operations tables without a match keep HavePayment False and are later skipped.
    ''' </summary>
    Public Function CheckForPayments_on_dsOperations() As Boolean
        ' Procedure for check which operations have payment
        ' Loop trough Operations - one Datatable for each document
        If dsOperations.Tables.Count > 0 Then
            For i = 0 To dsOperations.Tables.Count - 1
                ' Loop trough Payments - one Datatable for each document
                For j = 0 To dsPayments.Tables.Count - 1
                    ' We have match - Operation with Payment (Tables with equal name)
                    If dsOperations.Tables(i).TableName = dsPayments.Tables(j).TableName Then
                        ' Set to True where have payment - HavePayment, and remember payment file name - PaymentFile
                        dsOperations.Tables(i).Rows(0)("HavePayment") = True
                        dsOperations.Tables(i).Rows(0)("PaymentFile") = dsPayments.Tables(j).Rows(0)("PaymentFile")
                    End If
                Next
            Next
        End If
        Return True
    End Function

    Public Function SaveOperations() As Boolean

        Dim Operation As Object = New Object
        Dim partners As Telbebex.Nomenclatures.Partners
        Dim objects As Telbebex.Nomenclatures.Objects

        Dim SaleFile As String
        Dim PaymentFile As String

        ' Loop trough Operations - one Datatable for each document
        For i = 0 To dsOperations.Tables.Count - 1

            'If HavePayment field is with Value = True then 
            ' create new Operation
            If (dsOperations.Tables(i).Rows(0)("HavePayment") = True) Then
                ' Reached only for documents flagged by CheckForPayments_on_dsOperations; the
                ' others are skipped and their files stay in place. With 9999, the first row's
                ' Opertype selects the operation class, for example 2 gives a SaleOperation, while
                ' an unknown code records an error in ServerMessage and moves on to the next
                ' document.
                If DocumentTypeNew = 9999 Then
                    Select Case CInt(dsOperations.Tables(i).Rows(0)("Opertype"))
                        Case 1
                            Operation = New JalreTia.Operations.DeliveryOperation(JalreTia.GlobalData.WHPro)
                        Case 2
                            Operation = New JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro)
                        Case 3
                            Operation = New JalreTia.Operations.WasteOperation(JalreTia.GlobalData.WHPro)
                        Case 11
                            Operation = New JalreTia.Operations.WriteOffOperation(JalreTia.GlobalData.WHPro)
                        Case 19
                            Operation = New JalreTia.Operations.OrderOperation(JalreTia.GlobalData.WHPro)
                        Case 34
                            Operation = New JalreTia.Operations.RefundOperation(JalreTia.GlobalData.WHPro)
                        Case Else
                            ServerMessage = StrError & dsOperations.Tables(i).Rows(0)("Opertype").ToString & vbCrLf & dsOperations.Tables(i).Rows(0)("SaleFile").ToString
                            Continue For
                    End Select
                Else
                    ' With a fixed document type, every document becomes the same operation class,
                    ' whatever its own Opertype column holds.
                    If DocumentTypeNew = 3 Then 'Waste 
                        Operation = New JalreTia.Operations.WasteOperation(JalreTia.GlobalData.WHPro)
                    End If
                    If DocumentTypeNew = 11 Then 'WriteOff 
                        Operation = New JalreTia.Operations.WriteOffOperation(JalreTia.GlobalData.WHPro)
                    End If
                    If DocumentTypeNew = 19 Then 'Order 
                        Operation = New JalreTia.Operations.OrderOperation(JalreTia.GlobalData.WHPro)
                    End If
                    If DocumentTypeNew = 2 Then 'Sale 
                        Operation = New JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro)
                    End If
                    If DocumentTypeNew = 1 Then 'Delivery 
                        Operation = New JalreTia.Operations.DeliveryOperation(JalreTia.GlobalData.WHPro)
                    End If
                    If DocumentTypeNew = 34 Then 'Refund 
                        Operation = New JalreTia.Operations.RefundOperation(JalreTia.GlobalData.WHPro)
                    End If
                End If

                partners = New Telbebex.Nomenclatures.Partners(WHPro.dbApp, WHPro.dbApp, WHPro.config)
                objects = New Telbebex.Nomenclatures.Objects(WHPro.dbApp, WHPro.dbApp, WHPro.config)

                ' Object, partner and user IDs come from the first row; when one is not found, the
                ' record with ID 1 is selected instead, and Init and FillOperator below use
                ' whatever record is currently selected.
                If WHPro.objects.Find(dsOperations.Tables(i).Rows(0)("ObjectID")) <> Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK Then
                    WHPro.objects.Find(1)
                End If
                If WHPro.partners.Find(dsOperations.Tables(i).Rows(0)("PartnerID")) <> Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK Then
                    WHPro.partners.Find(1)
                End If
                If WHPro.users.Find(dsOperations.Tables(i).Rows(0)("UserID")) <> Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK Then
                    WHPro.users.Find(1)
                End If

                ' Operation is declared as Object, so these calls are late-bound and resolved at
                ' run time on the chosen operation class.
                Operation.Init(WHPro.partners.Partner, WHPro.objects.Object)
                ' Apostrophes are stripped from the stored date text before it is parsed.
                Operation.DocDate = Date.Parse(Replace((dsOperations.Tables(i).Rows(0)("UserRealTime").ToString), "'", ""))
                Operation.baseOperation.FillOperator(WHPro.users.User.ID)
                Operation.Note = dsOperations.Tables(i).Rows(0)("Note").ToString

                SaleFile = dsOperations.Tables(i).Rows(0)("SaleFile")
                PaymentFile = dsOperations.Tables(i).Rows(0)("PaymentFile")
                ' Every row of the document becomes one line of the operation, with the price
                ' already adjusted for VAT when PricesWithVat is False.
                For j = 0 To dsOperations.Tables(i).Rows.Count - 1
                    Operation.AddByID(dsOperations.Tables(i).Rows(j)("GoodID"), dsOperations.Tables(i).Rows(j)("Qtty"), dsOperations.Tables(i).Rows(j)("PriceOut"))
                Next

                ' Add payments to Operation
                If Operation.baseOperation.Options.HasPayment = True Then
                    ' Payments are attached only when the operation type supports them; every row
                    ' of the payment table with the same name is added as a payment by type and
                    ' sum.
                    For k = 0 To dsPayments.Tables.Count - 1
                        If dsOperations.Tables(i).TableName = dsPayments.Tables(k).TableName Then
                            ' Have payment for operation
                            For p = 0 To dsPayments.Tables(k).Rows.Count - 1
                                Operation.Payment(dsPayments.Tables(k).Rows(p)("Type"), dsPayments.Tables(k).Rows(p)("Sum"))
                            Next
                        End If
                    Next
                End If
                ' An invalid document is left unsaved and its files are not queued, so they remain
                ' in the exchange folder; ServerMessage is overwritten, so only the latest error
                ' is kept.
                If Operation.baseOperation.Validate = False Then
                    ServerMessage = StrError & Operation.baseOperation.InvalidData.Message.ToString & vbCrLf & SaleFile & vbCrLf & PaymentFile
                Else
                    ' After saving, both files are queued for archiving and the operation is
                    ' cleared before the next document.
                    Operation.Save()
                    DocumentsCount = DocumentsCount + 1
                    ListBackupFiles.Add(SaleFile)
                    ListBackupFiles.Add(PaymentFile)
                    Operation.Clear()
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Deduplicates the queue first, so a file listed by several documents is moved once rather
    ''' than copied again after the first move has deleted it.
    ''' </summary>
    Public Function BackupFiles() As Boolean
        If ListBackupFiles.Count > 0 Then
            ListBackupFiles = RemoveDups(ListBackupFiles)
            For Each f In ListBackupFiles
                BackupFile(f)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves a file by copying it into the archive or not-imported folder, overwriting any file of
    ''' the same name, and then deleting the source. If the copy fails, the delete is not reached
    ''' and the source is kept, and the error text goes to ServerMessage instead of being thrown.
    ''' </summary>
    Private Sub BackupFile(ByVal f As String, Optional ByVal NotImported As Boolean = False)
        Try
            Dim FileName As String = String.Empty
            FileName = Path.GetFileName(f)

            Dim FileNameDestination As String = String.Empty
            If NotImported = False Then
                FileNameDestination = GlobalExchangeFolderLocal & "\ARCHIVE\IN\" & FileName
            Else
                FileNameDestination = GlobalExchangeFolderLocal & "\NOT_IMPORTED\" & FileName
            End If
            File.Copy(f, FileNameDestination, True)
            File.Delete(f)
        Catch ex As Exception
            ServerMessage = StrNoAccessToFileSystem & vbCrLf & ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Sorts Source in place and removes adjacent equal entries, returning the same list object.
    ''' Walking backward keeps the indices of unvisited items stable after RemoveAt. Example: b, a,
    ''' b sorts to a, b, b; at i = 2 the item equals its predecessor and is removed, leaving a, b.
    ''' </summary>
    Private Function RemoveDups(ByVal Source As List(Of String), Optional ByVal MatchCase As Boolean = False) As List(Of String)
        ' sort the list, so that duplicates
        ' stand next to each other
        Source.Sort()
        For i As Integer = Source.Count - 1 To 1 Step -1
            ' compare current item with the one before it
            If Source(i) = Source(i - 1) Then Source.RemoveAt(i)
        Next

        Return Source
    End Function
    ''' <summary>
    ''' Widens the Int16 counter of documents saved by SaveOperations.
    ''' </summary>
    Public Function GetDocumentsCount() As Integer
        Return CInt(DocumentsCount)
    End Function
End Class
