<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ButtSave As System.Windows.Forms.Button
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents PInfoError As System.Windows.Forms.Panel
    Friend WithEvents LInfoError As System.Windows.Forms.Label
    Friend WithEvents Serial As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Number As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DateFrom As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DateTo As System.Windows.Forms.DataGridViewTextBoxColumn
    ''' <summary>
    ''' The brackets are needed because Type is a Visual Basic keyword.
    ''' </summary>
    Friend WithEvents [Type] As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents License As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Supplyer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SupplierID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents INNN As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents KPPP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Producer As System.Windows.Forms.DataGridViewCheckBoxColumn
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so a long handler freezes the form while
    ''' it runs.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    Private Version As String = CStr(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major)
    ''' <summary>
    ''' Each DataSet is a separate empty instance created with the form, so filling one leaves the
    ''' others unchanged.
    ''' </summary>
    Private ds1 As New DataSet
    Private ds As New DataSet
    Private dsAlkProd As New DataSet
    ''' <summary>
    ''' Unlike the string fields below, this starts as Nothing rather than "", so code reading it
    ''' must allow for an unset folder.
    ''' </summary>
    Public ExportFolder As String
    Private WorkWithPartner As String = ""
    Private WorkWithObject As String = ""
    Public Company As String = ""
    Public MOL As String = ""
    Public Accountant As String = ""
    Public Email As String = ""
    Public KPP As String = ""
    Public INN As String = ""
    Public Phone As String = ""
    ''' <summary>
    ''' Left unassigned here, so it reads 0 until something sets it.
    ''' </summary>
    Public DatabaseType As Integer
    ''' <summary>
    ''' Starts at 0, and quarterEnd starts at "", so code reading them must cope with no year or date
    ''' having been set yet.
    ''' </summary>
    Public godina As Integer = 0
    Public quarterEnd As String = ""
    Public PreviousDate As String = ""
    Public PreviuosPurchPeriod As String = ""
    Public PreviuosPurchPeriod1 As String = ""
    Public GlobalCounter As Integer = 15
    Public CodeCountry As String = "643"
    Public PostCode As String = "" 'Почтовый индекс
    Public CodeRegion As String = "" 'Код региона
    Public Raion As String = "" 'Район (в случае, если населенный пункт является городом)
    Public City As String = "" 'Город в составе административно-территориальной единицы, на которую разделена территория Российской Федерации
    Public NaselPunkt As String = "" 'Населенный пункт в составе административно-территориальной единицы, на которую разделена территория Российской Федерации
    Public Street As String = "" 'Улица, проспект, шоссе и т.п.
    Public Indeks As String = ""
    Public Nomer As String = ""
    Public Korpus As String = ""
    Public Litera As String = ""
    Public Kvart As String = ""

    ''' <summary>
    ''' InitializeComponent must run before any other code touches the controls. The WithEvents
    ''' fields are Nothing until it creates them, and their handlers are attached on that
    ''' assignment.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the container throws, so the form's
        ' handle and child controls are still released.
        Try
            ' When disposing is False the call comes from finalization, and managed components
            ' must not be touched then. components stays Nothing if the designer placed nothing
            ' that needs a container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
