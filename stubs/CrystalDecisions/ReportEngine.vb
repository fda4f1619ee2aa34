' Stand-in for the CrystalDecisions report engine (CrystalDecisions.CrystalReports.Engine,
' CrystalDecisions.Shared, CrystalDecisions.Windows.Forms), with only the members the parts call.
' A print job writes the report's data as text where a printed page would go: one file per job in
' the folder named by the environment variable UC_PRINT_FOLDER, else <current folder>/Printed.

Namespace CrystalDecisions.Shared

    ''' <summary>The printer a report goes to.</summary>
    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>A report layout loaded from an .rpt file and filled from a table.</summary>
    Public Class ReportDocument
        Inherits System.ComponentModel.Component
        Private _path As String = ""
        Private _data As DataTable
        Public ReadOnly Property PrintOptions As New CrystalDecisions.Shared.PrintOptions

        Public Sub Load(ByVal filename As String)
            ' The real engine refuses a layout file that is not there.
            If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Load report failed.", filename)
            _path = filename
        End Sub

        Public Sub SetDataSource(ByVal dataSet As Object)
            If TypeOf dataSet Is DataSet Then
                _data = CType(dataSet, DataSet).Tables(0)
            Else
                _data = CType(dataSet, DataTable)
            End If
        End Sub

        ' The parts write Windows paths; the file name is what follows the last separator of either kind.
        Private ReadOnly Property LocalPath As String
            Get
                Return _path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            End Get
        End Property

        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            If _path = "" Then Throw New InvalidOperationException("No report loaded.")
            Dim folder As String = Environment.GetEnvironmentVariable("UC_PRINT_FOLDER")
            If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(Environment.CurrentDirectory, "Printed")
            IO.Directory.CreateDirectory(folder)
            Dim page As New Text.StringBuilder
            page.AppendLine("Report: " & IO.Path.GetFileName(LocalPath))
            page.AppendLine("Printer: " & PrintOptions.PrinterName)
            page.AppendLine("Copies: " & nCopies)
            If _data IsNot Nothing Then
                Dim names As New List(Of String)
                For Each c As DataColumn In _data.Columns
                    names.Add(c.ColumnName)
                Next
                page.AppendLine(String.Join(vbTab, names))
                For Each r As DataRow In _data.Rows
                    page.AppendLine(String.Join(vbTab, Array.ConvertAll(r.ItemArray, Function(v) Convert.ToString(v))))
                Next
            End If
            Dim name As String = IO.Path.GetFileNameWithoutExtension(LocalPath) & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".txt"
            IO.File.WriteAllText(IO.Path.Combine(folder, name), page.ToString())
        End Sub

        ' Ends the print job: the real engine frees the job it holds for a loaded report.
        Public Sub Close()
            _path = ""
            _data = Nothing
        End Sub
    End Class

End Namespace

Namespace CrystalDecisions.Windows.Forms

    ''' <summary>The viewer control; the parts only hand it the report.</summary>
    Public Class CrystalReportViewer
        Inherits System.ComponentModel.Component
        Public Property ReportSource As Object
    End Class

End Namespace
