''' <summary>
''' The company's details (Registration row with code 999) or one outlet (a row of ObjectsAlko),
''' edited by Main: ButtChangeAddress opens it for the company, ButtAddObject / ButtEditObject
''' with mode "objectnew" / "ObjectEdit". OK saves the row and returns DialogResult.OK.
''' </summary>
Public Class Registration
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each name in a multi-name As New declaration gets its own new TextBox, so every field here
    ''' is a separate control.
    ''' </summary>
    Friend BoxCompany, BoxMol, BoxAccountant, BoxINN, BoxKPP, BoxEmail, BoxPhone As New TextBox
    Friend BoxRaion, BoxGrad, BoxNasPunkt, BoxUlica, BoxIndeks, BoxDom, BoxKorpus, BoxKvartira, BoxLitera As New TextBox
    ''' <summary>
    ''' BBoxKPP holds the outlet's KPP and appears only in the outlet layout, while BoxKPP holds the
    ''' company's KPP.
    ''' </summary>
    Friend BoxObject, BBoxKPP As New TextBox
    Friend WithEvents ButtOK As New Button
    Friend WithEvents ButtCancel As New Button
    Private BoxRegion As New NumericUpDown

    Public dbtype As Integer
    Public ExportFolder As String
    ''' <summary>"" for the company, "objectnew" or "ObjectEdit" for an outlet.</summary>
    Public mode As String = ""
    ''' <summary>The ObjectsAlko ID of the outlet edited.</summary>
    Public Objectid As Integer
    Public ObjectAddress As String = ""
    Public CodeCountry As String = "643"

    ''' <summary>
    ''' The setter clamps to 0–99 before assigning, so setting 150 stores 99 and setting -5 stores
    ''' 0, instead of the NumericUpDown rejecting an out-of-range value.
    ''' </summary>
    Public Property RegionCode As Integer
        Get
            Return CInt(BoxRegion.Value)
        End Get
        Set(value As Integer)
            BoxRegion.Value = Math.Max(0, Math.Min(99, value))
        End Set
    End Property

    ''' <summary>
    ''' Only form settings are made here; the fields are laid out in Load, so a caller can set mode
    ''' before ShowDialog and Load picks the layout from it.
    ''' </summary>
    Public Sub New()
        Text = "Aлкогольные декларации"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        BoxRegion.Maximum = 99
        ButtOK.Text = "OK"
        ButtCancel.Text = "Отмена"
        ' Enter clicks OK and Escape clicks Cancel.
        AcceptButton = ButtOK
        CancelButton = ButtCancel
    End Sub

    Private Sub Registration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' mode is compared case-insensitively, so "ObjectEdit" matches "objectedit". Any other
        ' value, including "", gives the company layout.
        Dim isObject As Boolean = (LCase(mode) = "objectnew" Or LCase(mode) = "objectedit")
        ' With two columns, each label and its control fill one row, because controls flow left to
        ' right and then down.
        Dim table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        Dim fields As New List(Of KeyValuePair(Of String, Control))
        If isObject Then
            fields.Add(New KeyValuePair(Of String, Control)("Объект", BoxObject))
            fields.Add(New KeyValuePair(Of String, Control)("КПП", BBoxKPP))
        Else
            fields.Add(New KeyValuePair(Of String, Control)("Организация", BoxCompany))
            fields.Add(New KeyValuePair(Of String, Control)("Руководитель", BoxMol))
            fields.Add(New KeyValuePair(Of String, Control)("Главный бухгалтер", BoxAccountant))
            fields.Add(New KeyValuePair(Of String, Control)("ИНН", BoxINN))
            fields.Add(New KeyValuePair(Of String, Control)("КПП", BoxKPP))
            fields.Add(New KeyValuePair(Of String, Control)("E-mail", BoxEmail))
            fields.Add(New KeyValuePair(Of String, Control)("Телефон", BoxPhone))
        End If
        fields.Add(New KeyValuePair(Of String, Control)("Код региона", BoxRegion))
        fields.Add(New KeyValuePair(Of String, Control)("Район", BoxRaion))
        fields.Add(New KeyValuePair(Of String, Control)("Город", BoxGrad))
        fields.Add(New KeyValuePair(Of String, Control)("Населенный пункт", BoxNasPunkt))
        fields.Add(New KeyValuePair(Of String, Control)("Улица", BoxUlica))
        fields.Add(New KeyValuePair(Of String, Control)("Индекс", BoxIndeks))
        fields.Add(New KeyValuePair(Of String, Control)("Дом", BoxDom))
        fields.Add(New KeyValuePair(Of String, Control)("Корпус", BoxKorpus))
        fields.Add(New KeyValuePair(Of String, Control)("Квартира", BoxKvartira))
        fields.Add(New KeyValuePair(Of String, Control)("Литера", BoxLitera))
        For Each f In fields
            f.Value.Width = 260
            table.Controls.Add(New Label With {.Text = f.Key, .AutoSize = True, .Anchor = AnchorStyles.Left})
            table.Controls.Add(f.Value)
        Next
        ' Added last, the buttons share the final row, with OK on the left.
        table.Controls.Add(ButtOK)
        table.Controls.Add(ButtCancel)
        Controls.Add(table)
    End Sub

    Private Sub ButtOK_Click(sender As Object, e As EventArgs) Handles ButtOK.Click
        ' If saving throws, the message is shown and DialogResult stays unset, so the dialog stays
        ' open for correction.
        Try
            SaveData()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Aлкогольные декларации")
            Exit Sub
        End Try
        DialogResult = DialogResult.OK
    End Sub

    Private Sub ButtCancel_Click(sender As Object, e As EventArgs) Handles ButtCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Writes the company row or the outlet row in the "^"-separated address layouts that
    ''' Main.ReadMyInfo (10 parts, the city in its own column) and Main.ButtEditObject_Click
    ''' (11 parts, the city second) read back.
    ''' </summary>
    Private Sub SaveData()
        Dim db = JalreTia.GlobalData.WHPro.dbApp
        ' This is the same case-insensitive mode test that Load uses, so the saved layout matches
        ' the fields shown.
        If LCase(mode) = "objectnew" Or LCase(mode) = "objectedit" Then
            ' The trimmed outlet name is looked up in Objects. No match throws, and ButtOK_Click
            ' reports it.
            Dim found As Object = db.ExecuteScalar("SELECT ID FROM Objects WHERE Name=?", BoxObject.Text.Trim)
            If found Is Nothing OrElse IsDBNull(found) Then Throw New ApplicationException("Объект не найден: " & BoxObject.Text)
            ' The 11 parts are country, city, index, region, district, locality, street, house,
            ' building, flat and letter. Region 7 with empty text boxes gives "643^^^7^^^^^^^".
            Dim address As String = String.Join("^", CodeCountry, BoxGrad.Text, BoxIndeks.Text, RegionCode.ToString, BoxRaion.Text, BoxNasPunkt.Text,
                                                BoxUlica.Text, BoxDom.Text, BoxKorpus.Text, BoxKvartira.Text, BoxLitera.Text)
            If LCase(mode) = "objectnew" Then
                ' A new outlet gets a fresh row, while an edit rewrites the row whose ID is
                ' Objectid.
                db.ExecuteNonQuery("INSERT INTO ObjectsAlko (ObjectID, Address, KPP) VALUES (?,?,?)", CInt(found), address, BBoxKPP.Text)
            Else
                db.ExecuteNonQuery("UPDATE ObjectsAlko SET ObjectID=?, Address=?, KPP=? WHERE ID=?", CInt(found), address, BBoxKPP.Text, Objectid)
            End If
        Else
            ' This company layout has 10 parts and leaves out the city, which is saved in its own
            ' City column.
            Dim address As String = String.Join("^", CodeCountry, BoxIndeks.Text, RegionCode.ToString, BoxRaion.Text, BoxNasPunkt.Text,
                                                BoxUlica.Text, BoxDom.Text, BoxKorpus.Text, BoxKvartira.Text, BoxLitera.Text)
            ' The head and the chief accountant share one column, split by "^".
            Dim mol As String = BoxMol.Text & "^" & BoxAccountant.Text
            ' The company row is found by Code '999'. It is inserted if absent and updated
            ' otherwise, so this path adds a second row only if none exists yet.
            If CInt(db.ExecuteScalar("SELECT COUNT(*) FROM Registration WHERE Code='999'")) = 0 Then
                ' INN is written to Bulstat and KPP to TaxNo. Note1 and Note2 start empty on
                ' insert.
                db.ExecuteNonQuery("INSERT INTO Registration (Code, Company, MOL, City, Address, Phone, eMail, Bulstat, TaxNo, Note1, Note2) VALUES ('999',?,?,?,?,?,?,?,?,'','')",
                                   BoxCompany.Text, mol, BoxGrad.Text, address, BoxPhone.Text, BoxEmail.Text, BoxINN.Text, BoxKPP.Text)
            Else
                db.ExecuteNonQuery("UPDATE Registration SET Company=?, MOL=?, City=?, Address=?, Phone=?, eMail=?, Bulstat=?, TaxNo=? WHERE Code='999'",
                                   BoxCompany.Text, mol, BoxGrad.Text, address, BoxPhone.Text, BoxEmail.Text, BoxINN.Text, BoxKPP.Text)
            End If
        End If
    End Sub
End Class
