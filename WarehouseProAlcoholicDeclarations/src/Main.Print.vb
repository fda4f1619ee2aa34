' Prints quarterly alcohol declarations, or a movement journal, from the warehouse database
' straight to a chosen printer through Crystal Reports. ExportDekl turns the year and quarter
' combo boxes into SQL date fragments and reads one configuration value into copia. Depending on
' CbDeclarationType it then prints a header page, a per-outlet page, a per-lot movement page and a
' delivery page, or a single journal report. Each page follows the same cycle: run a query into
' ds1, fill report-only columns from CheckAlkCode and the supplier license grid, load an .rpt file
' from the Documents folder, bind it and print it. Pages print in sequence, so a failure partway
' through leaves the earlier pages already printed.
Imports System.Data.OleDb
Imports JalreTia
Imports WarehouseProAlcoholicDeclarations.LanguageSupport
Imports DeviceServer
Imports Telbebex.Data
Imports Microsoft.Win32
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.Compatibility


Imports System.IO.Ports


Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Export Declaration to excel"


    ''' <summary>
    ''' Runs the whole print job for the current form settings. Nothing is printed unless CheckPrint
    ''' is ticked. godina, the SQL fragments and ds1 are not declared in this method, so their
    ''' values outlive the call.
    ''' </summary>
    Private Sub ExportDekl()

        ' SelectedIndex is zero-based, so the quarter on the header page is one more: index 2
        ' gives quarter 3. With no selection (-1) the quarter becomes 0 and none of the four
        ' period blocks below runs, so the fragments keep whatever values they held before.
        Dim quarter As Integer = ComboPeriod.SelectedIndex + 1

        ' Index 0 to 8 maps to 2014 to 2022, that is godina = 2014 + index. Any other index leaves
        ' godina at the value it already held, while quarterEnd below still takes the item text.
        Select Case ComboYear.SelectedIndex

            Case 0
                godina = 2014
            Case 1
                godina = 2015
            Case 2
                godina = 2016
            Case 3
                godina = 2017
            Case 4
                godina = 2018
            Case 5
                godina = 2019
            Case 6
                godina = 2020
            Case 7
                godina = 2021
            Case 8
                godina = 2022

        End Select

        ' The four blocks set three SQL fragments and the quarter end for the chosen period.
        ' PreviousDate bounds the opening balance, PreviuosPurchPeriod and PreviuosPurchPeriod1
        ' give the first day of the quarter, and quarterEnd gives its last day. For example, index 1
        ' with 2016 gives an opening balance up to '2016-03-31' and movements from '2016-04-01' to
        ' '2016-06-30'.
        If ComboPeriod.SelectedIndex = 0 Then

            ' The first quarter bounds the opening balance by year, so it takes every operation
            ' dated in an earlier year. The other quarters bound it by the last day of the
            ' previous quarter with no lower bound, so earlier years are included there too.
            PreviousDate = " and YEAR(o.Date)<" + godina.ToString() + " "
            PreviuosPurchPeriod = " and o.Date>='" + godina.ToString() + "-01-01' "

            ' Holds the same lower bound as PreviuosPurchPeriod but on alias oo, for the
            ' subqueries that collect the lots moved within the quarter.
            PreviuosPurchPeriod1 = " and oo.Date>='" + godina.ToString() + "-01-01' "
            ' quarterEnd is built from the ComboYear item text, not from godina, so each item must
            ' read as the year that its index maps to.
            quarterEnd = ComboYear.SelectedItem + "-03-31"
        End If
        If ComboPeriod.SelectedIndex = 1 Then

            PreviousDate = " and o.Date<= '" + godina.ToString() + "-03-31'"
            PreviuosPurchPeriod = " and o.Date>='" + godina.ToString() + "-04-01' "

            PreviuosPurchPeriod1 = " and oo.Date>='" + godina.ToString() + "-04-01' "

            quarterEnd = ComboYear.SelectedItem + "-06-30"

        End If
        If ComboPeriod.SelectedIndex = 2 Then

            PreviousDate = " and o.Date<= '" + godina.ToString() + "-06-30'"

            PreviuosPurchPeriod = " and o.Date>='" + godina.ToString() + "-07-01' "

            PreviuosPurchPeriod1 = " and oo.Date>='" + godina.ToString() + "-07-01' "

            quarterEnd = ComboYear.SelectedItem + "-09-30"

        End If
        ' Index 3 closes the year: the opening balance runs to 30 September and the quarter runs
        ' to 31 December.
        If ComboPeriod.SelectedIndex = 3 Then
            PreviousDate = "  and o.Date<= '" + godina.ToString() + "-09-30'"

            PreviuosPurchPeriod = " and o.Date>='" + godina.ToString() + "-10-01' "

            PreviuosPurchPeriod1 = " and oo.Date>='" + godina.ToString() + "-10-01' "

            quarterEnd = ComboYear.SelectedItem + "-12-31"
        End If
        Dim rs As DataRow
        ' These first instances are replaced before each page is printed, and every page creates
        ' its own report and viewer.
        Dim crpt As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim oReportViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
        ' s1 and s11 become the two flags and s2 the correction number written into the header
        ' page's Type column. They are set again for each declaration type below.
        Dim s1 As String = "0"
        Dim s11 As String = "0"
        Dim s2 As String = BoxCorrectionNumber.Text
        Dim copia As Integer = 0
        ' Reads one configuration value for UserId -1. The loop keeps the value of the last row it
        ' visits, and because of ID DESC that is the row with the lowest ID. With no rows copia
        ' stays 0, so the copia < 2 branches are taken. A non-numeric value makes the implicit
        ' Integer conversion throw.
        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT [Value] FROM configuration " & _
        " WHERE [Key]='configkey23' " & _
        " AND UserId=-1 " & _
        " ORDER BY ID DESC")
        For Each rs In ds.Tables(0).Rows
            copia = rs(0).ToString
        Next
        ds = Nothing
        ' j receives each product code as an Integer before it is passed to CheckAlkCode, on every
        ' page.
        Dim j As Integer
        Dim reportPath As String
        ' Everything below runs only with CheckPrint ticked. Otherwise the method only sets the
        ' period variables and reads copia.
        If CheckPrint.Checked = True Then

            ' Index 0 prints the Declar11 set, index 1 the Declar12 set, and any other index
            ' prints the journal. The two declaration sets share their query shapes and differ in
            ' the product-code filter. Declar11 drops codes containing 500, 510 or 520 at Catalog3
            ' positions 166 to 180, and Declar12 keeps only those codes.
            If CbDeclarationType.SelectedIndex = 0 Then
                ' Builds the header row from the Registration row whose code is '999'; LIKE with
                ' no wildcard matches the exact text. Kvartal, God and Type are placeholders
                ' filled below, so the query must return at least one row, or Rows(0) throws.
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select company as Company,Mol as Mol,City as City,Phone as Phone,eMail as Email,0 as Kvartal,0 as God,bulstat as INN,Taxno as KPP,'' as Type,Address as Address from Registration where code like '999' ")
                ' The path is built on the process working directory, not on the executable's
                ' folder, so the Documents folder must sit under the directory the program was
                ' started in.
                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page1.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                s1 = "0"
                s11 = "0"
                s2 = BoxCorrectionNumber.Text

                ' A first declaration sets s1 to 1 and s11 to 0, and a corrective one swaps them.
                ' The text of BoxCorrectionNumber goes into s2 either way.
                If CheckFirstDecl.Checked = True Then
                    s1 = "1"
                    s11 = "0"
                    s2 = BoxCorrectionNumber.Text
                Else
                    s1 = "0"
                    s11 = "1"
                    s2 = BoxCorrectionNumber.Text
                End If
                ' Columns 5, 6 and 9 are Kvartal, God and Type in the select list. Writing them by
                ' position ties this code to that column order.
                ds1.Tables(0).Rows(0)(5) = quarter
                ds1.Tables(0).Rows(0)(6) = godina
                ' Type joins the heading text and the three values with ' ^ '. For a first
                ' declaration with correction text 0, it ends in '^ 1 ^ 0 ^ 0'.
                ds1.Tables(0).Rows(0)(9) = "об объеме розничной продажи алкогольной (за исключением пива и пивных напитков) и спиртосодержащей продукции ^ " + s1.ToString() + " ^ " + s11.ToString + " ^ " + s2.ToString + ""


                ' Load, bind and print is the cycle every page repeats. The viewer gets the report
                ' as its source but is not shown here. PrintToPrinter sends one collated copy, and
                ' start and end page 0 print all pages. Close and Dispose release the report
                ' before crpt is replaced for the next page.
                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                ' The printer is the entry selected in ComboPrinters, and every page of the run
                ' uses the same setting.
                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()

                ds1 = Nothing


                ' The cross join repeats the company INN, KPP and two license notes for every
                ' ObjectsAlko row. Page 11 therefore gets one line per row of that table, each
                ' with its own KPP and address.
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select r.bulstat as INN,r.Taxno as KPP,r.note1 as License1,r.note2 as License2,oa.KPP as KPPObject,oa.Address as AddressKPP from Registration r cross join ObjectsAlko oa where r.code like '999' ")
                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page11.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()

                ds1 = Nothing


                ' Page 2 has two query variants chosen by copia, and both need DatabaseType 1.
                ' With any other DatabaseType, neither page 2 nor page 3 of this set is printed.
                ' The copia < 2 variant finds the partner by matching the first seven characters
                ' of G.BarCode2 against CardNumber, and it skips operations whose Note starts with
                ' 'Б'.
                If DatabaseType = 1 And copia < 2 Then

                    ' Each row is one product code, lot, object and partner. Movements in the
                    ' quarter are summed per operation type as qtty times the number at Catalog3
                    ' positions 151 to 165, divided by 10; type 2 with qtty 20 and 0.5 there adds
                    ' 1 to Sales. Type 11 is listed in the BrakIzpisvane, Return and
                    ' ReturnProducer sums alike. PrevQtty comes from the old subquery as the
                    ' signed sum before the period, rounded to 4 places. The second half of the
                    ' union adds lots that have an opening balance but no movement in the quarter,
                    ' with PrevQtty rounded to 2 places and all movements at zero.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select ISNULL(p.Company2,'') as [Partner],ISNULL(p.Bulstat,'') as [INN],ISNULL(p.TaxNo,'') as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                         "left join (select p.CardNumber AS pcard, o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                         "where LEFT(O.Note,1)<>'Б' AND rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                         " GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID, p.CardNumber, ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid AND  old.pcard=p.CardNumber) " + _
                         "where LEFT(O.Note,1)<>'Б' AND o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd + "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                        " GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15),l.Location,o.LotID,ob.ID,ob.Name,o.ObjectID,old.PrevQtty,old.lotid,old.objectid,old.pcard union all " + _
                         "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                         "where LEFT(O.Note,1)<>'Б' AND rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + " " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                         " and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where LEFT(OO.Note,1)<>'Б' AND oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod1 + " and YEAR(oo.Date) =  " + godina.ToString + " AND oo.Date <= '" + quarterEnd + "' and (SUBSTRING(gg.Catalog3, 166,15) not like '%500%' and SUBSTRING(gg.Catalog3, 166,15) not like '%510%' and SUBSTRING(gg.Catalog3, 166,15) not like '%520%')) " + _
                         "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo order by SUBSTRING(g.Catalog3,166,15)")

                    ' Page 2 is printed only after every row's product name has been resolved in
                    ' the loop below.
                    reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page2.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    Try
                        ' Column 6 is ProductionCode. Assigning its trimmed text to the Integer j
                        ' converts it implicitly, so a non-numeric code throws, and CStr on a null
                        ' code throws too. Column 5, ProductionName, gets what CheckAlkCode
                        ' returns for that number.
                        For n = 0 To ds1.Tables(0).Rows.Count - 1
                            j = Trim(CStr(ds1.Tables(0).Rows(n).Item(6)))
                            ds1.Tables(0).Rows(n).Item(5) = CheckAlkCode(j)
                        Next
                    Catch ex As Exception
                        ' Exit Sub skips every page still to come, while the header and page 11
                        ' have already been printed.
                        MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", MsgBoxStyle.Critical, "Aлкогольные декларации")
                        Exit Sub
                    End Try

                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()

                    ds1 = Nothing


                ElseIf DatabaseType = 1 And copia >= 2 Then
                    ' Same shape as the copia < 2 query, except that the partner comes from the
                    ' trimmed first 15 characters of the lot's Location matched against partner
                    ' Code. The partner fields are not wrapped in ISNULL, and no Note filter is
                    ' applied.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                            "left join (select p.CardNumber AS pcard, o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                            "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                            " GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID, p.CardNumber, ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid AND old.pcard=p.CardNumber) " + _
                            "where o.opertype in (1,2,16,3,4,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd + "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                            " GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15), l.Location, o.LotID, ob.ID, ob.Name, o.ObjectID, old.PrevQtty, old.lotid, old.objectid, old.pcard union all " + _
                            "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                            "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + " " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                            " and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,16,3,11,4,34,39,4) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod1 + " and YEAR(oo.Date) =  " + godina.ToString + " AND oo.Date <= '" + quarterEnd + "' and (SUBSTRING(gg.Catalog3, 166,15) not like '%500%' and SUBSTRING(gg.Catalog3, 166,15) not like '%510%' and SUBSTRING(gg.Catalog3, 166,15) not like '%520%')) " + _
                            "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo order by SUBSTRING(g.Catalog3,166,15)")

                    reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page2.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    ' Same code conversion and the same failure handling as the other page-2
                    ' branch.
                    Try
                        For n = 0 To ds1.Tables(0).Rows.Count - 1
                            j = Trim(CStr(ds1.Tables(0).Rows(n).Item(6)))

                            ds1.Tables(0).Rows(n).Item(5) = CheckAlkCode(j)
                        Next
                    Catch ex As Exception
                        MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", MsgBoxStyle.Critical, "Aлкогольная декларация")
                        Exit Sub
                    End Try
                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()
                    ds1 = Nothing
                End If


                ' Page 3 uses the same two variants. It lists only operations of type 1 in the
                ' quarter, with p as the operation's own partner and pp as the partner found
                ' through the barcode. Grouping by date and note keeps separate documents on
                ' separate lines.
                If DatabaseType = 1 And copia < 2 Then

                    ' datata takes the Note text before the first '/'. SUBSTRING from position 0
                    ' with length CHARINDEX stops one short of the slash, and a Note with no slash
                    ' gives '', which falls back to o.Date in style 104 (dd.mm.yyyy). For
                    ' '12.01.2016/123/456', datata is '12.01.2016', TTN is '123' and Tamoj is
                    ' '456'. TTN's length is taken from the length of the part after the second
                    ' slash. Qtty sums qtty times the number at Catalog3 positions 162 to 166,
                    ' divided by 10.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],ISNULL(pp.company2,'') as [PartnerProducer],ISNULL(pp.Bulstat,'') as [PartnerProducerINN],ISNULL(pp.TaxNo,'') as [PartnerProducerKPP],ISNULL(p.Company2,'') as [PartnerSupplier],ISNULL(p.Bulstat,'') as [PartnerSupplierINN],ISNULL(p.TaxNo,'') as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],(CASE WHEN convert(varchar, SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)),104)=''  THEN convert(varchar, O.Date, 104) ELSE SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)) END) AS datata,SUBSTRING(O.Note, CHARINDEX('/',O.Note)+1, LEN(SUBSTRING(O.Note,CHARINDEX('/',O.Note,CHARINDEX('/',O.Note, CHARINDEX('/', O.Note)+1))+1,CHARINDEX('/',O.Note)))) AS TTN,CASE WHEN CHARINDEX('/',O.Note, 12)='' THEN '' ELSE SUBSTRING(O.Note,CHARINDEX('/',O.Note,CHARINDEX('/',O.Note, CHARINDEX('/', O.Note)+1))+1,CHARINDEX('/', O.Note)) END AS Tamoj, SUM(o.qtty*CAST(LTRIM(RTRIM(SUBSTRING(g.Catalog3, 162, 5))) AS FLOAT)/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on SUBSTRING(G.BarCode2, 1, 7) = pp.CardNumber ) " + _
                  " where LEFT(O.Note,1)<>'Б' AND o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd.ToString + "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                  " GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,o.note,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")

                    reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page3.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    ' Column 18 is PartnerID and column 1 is ProductionCode. Both conversions run
                    ' outside a Try, so each row needs a numeric code and a non-null partner.
                    ' ProductionName is resolved the same way as on page 2.
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        Dim p13 As Integer = CInt(ds1.Tables(0).Rows(n).Item(18))
                        j = Trim(CStr(ds1.Tables(0).Rows(n).Item(1)))

                        ds1.Tables(0).Rows(n).Item(0) = CheckAlkCode(j)
                        ' Each grid row whose column 7 equals the partner ID fills the license
                        ' columns. Cells 0 and 1, joined by a comma, go to SerNumLicense ('AB' and
                        ' '123' give 'AB,123'); cell 2 goes to DateLicenseFrom, cell 3 to
                        ' DateLicenseExpired and cell 5 to FromWho. Later matches overwrite
                        ' earlier ones, so the last matching row wins. With no match, the query's
                        ' '' placeholders remain.
                        For c = 0 To DataGridLicensesSuppliers.RowCount - 1

                            If p13 = DataGridLicensesSuppliers.Rows(c).Cells(7).Value Then

                                ds1.Tables(0).Rows(n).Item(8) = DataGridLicensesSuppliers.Rows(c).Cells(0).Value + "," + DataGridLicensesSuppliers.Rows(c).Cells(1).Value
                                ds1.Tables(0).Rows(n).Item(9) = DataGridLicensesSuppliers.Rows(c).Cells(2).Value
                                ds1.Tables(0).Rows(n).Item(10) = DataGridLicensesSuppliers.Rows(c).Cells(3).Value
                                ds1.Tables(0).Rows(n).Item(11) = DataGridLicensesSuppliers.Rows(c).Cells(5).Value

                            End If

                        Next
                    Next

                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()

                    ds1 = Nothing

                ElseIf DatabaseType = 1 And copia >= 2 Then

                    ' In this variant datata is always o.Date in style 104. TTN is Location
                    ' positions 16 to 30 and Tamoj is positions 31 to 60, both trimmed, and pp is
                    ' found by the Location code. Qtty uses the Catalog3 slice at 136 to 150.
                    ' o.note is not in the GROUP BY, so operations that share date, Location,
                    ' product code, partners and object form one row.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP],p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,30))) as Tamoj, sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code ) " + _
                                 " where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd.ToString + "' and (SUBSTRING(g.Catalog3, 166,15) not like '%500%' and SUBSTRING(g.Catalog3, 166,15) not like '%510%' and SUBSTRING(g.Catalog3, 166,15) not like '%520%') " + _
                                 " GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")

                    reportPath = System.Environment.CurrentDirectory + "\Documents\Declar11Page3.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    ' Completes each row the same way as the other page-3 branch: ProductionName
                    ' from CheckAlkCode, then the license fields looked up by PartnerID.
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        Dim p13 As Integer = CInt(ds1.Tables(0).Rows(n).Item(18))
                        j = Trim(CStr(ds1.Tables(0).Rows(n).Item(1)))
                        ds1.Tables(0).Rows(n).Item(0) = CheckAlkCode(j)
                        For c = 0 To DataGridLicensesSuppliers.RowCount - 1
                            If p13 = DataGridLicensesSuppliers.Rows(c).Cells(7).Value Then

                                ds1.Tables(0).Rows(n).Item(8) = DataGridLicensesSuppliers.Rows(c).Cells(0).Value + "," + DataGridLicensesSuppliers.Rows(c).Cells(1).Value
                                ds1.Tables(0).Rows(n).Item(9) = DataGridLicensesSuppliers.Rows(c).Cells(2).Value
                                ds1.Tables(0).Rows(n).Item(10) = DataGridLicensesSuppliers.Rows(c).Cells(3).Value
                                ds1.Tables(0).Rows(n).Item(11) = DataGridLicensesSuppliers.Rows(c).Cells(5).Value

                            End If
                        Next

                    Next
                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()
                    ds1 = Nothing
                End If


            ElseIf CbDeclarationType.SelectedIndex = 1 Then

                ' The Declar12 set repeats the Declar11 steps with its own report files and
                ' heading text. Its header query is identical to the Declar11 one.
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select company as Company,Mol as Mol,City as City,Phone as Phone,eMail as Email,0 as Kvartal,0 as God,bulstat as INN,Taxno as KPP,'' as Type,Address as Address from Registration where code like '999' ")
                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar12Page1.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer
                s1 = "0"
                s11 = "0"
                s2 = BoxCorrectionNumber.Text

                If CheckFirstDecl.Checked = True Then
                    s1 = "1"
                    s11 = "0"
                    s2 = BoxCorrectionNumber.Text
                Else
                    s1 = "0"
                    s11 = "1"
                    s2 = BoxCorrectionNumber.Text
                End If
                ds1.Tables(0).Rows(0)(5) = quarter
                ds1.Tables(0).Rows(0)(6) = godina
                ' Only the heading text differs from the Declar11 header. The flags and the
                ' correction number follow the same ' ^ ' layout.
                ds1.Tables(0).Rows(0)(9) = "об объеме розничной продажи пива и пивных напитков ^ " + s1.ToString() + " ^ " + s11.ToString + " ^ " + s2.ToString + ""


                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()


                ds1 = Nothing


                ' Same page-11 query as the Declar11 set, printed with the Declar12Page11 layout.
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select r.bulstat as INN,r.Taxno as KPP,r.note1 as License1,r.note2 as License2,oa.KPP as KPPObject,oa.Address as AddressKPP from Registration r cross join ObjectsAlko oa where r.code like '999' ")
                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar12Page11.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()

                ds1 = Nothing

                ' Unlike the Declar11 set, these branches only fill ds1. The load and print for
                ' page 2 come once, after both branches.
                If DatabaseType = 1 And copia < 2 Then


                    ' Same query as the Declar11 copia < 2 page 2, except that the code test is
                    ' turned into a match. Only codes containing 500, 510 or 520 at Catalog3
                    ' positions 166 to 180 count, and this holds in the quarter sums, the opening
                    ' balance and the exclusion subquery alike.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select ISNULL(p.Company2,'') as [Partner],ISNULL(p.Bulstat,'') as [INN],ISNULL(p.TaxNo,'') as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                          "left join (SELECT p.CardNumber AS pcard, o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                          "where LEFT(O.Note,1)<>'Б' AND rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID, p.CardNumber, ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid AND old.pcard=p.CardNumber) " + _
                          "where LEFT(O.Note,1)<>'Б' AND o.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd + "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15), l.Location, o.LotID, ob.ID, ob.Name, o.ObjectID, old.PrevQtty, old.lotid, old.objectid, old.pcard union all " + _
                          "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on SUBSTRING(G.BarCode2, 1, 7)=P.CardNumber " + _
                          "where LEFT(O.Note,1)<>'Б' AND rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + " " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where LEFT(OO.Note,1)<>'Б' AND oo.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod1 + "  and YEAR(oo.Date) =  " + godina.ToString + " AND oo.Date <= '" + quarterEnd + "' and (SUBSTRING(gg.Catalog3, 166,15) like '%500%' or SUBSTRING(gg.Catalog3, 166,15) like '%510%' or SUBSTRING(gg.Catalog3, 166,15) like '%520%')) " + _
                          "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo order by SUBSTRING(g.Catalog3,166,15)")

                ElseIf DatabaseType = 1 And copia >= 2 Then

                    ' Uses the Location-based partner lookup without the Note filter, as in the
                    ' Declar11 copia >= 2 branch, combined with the Declar12 code filter.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],ISNULL(old.PrevQtty,0) as [PrevQtty],o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],sum((case o.OperType when 1 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BuyFromProducer],sum((case o.OperType when 2 then 1 when 16 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Sales],sum((case o.OperType when 3 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [BrakIzpisvane],sum((case o.OperType when 4 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Revision],sum((case o.OperType when 34 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [Return],sum((case o.OperType when 39 then 1 when 11 then 1 else 0 end)*cast(rtrim(ltrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty/10) as [ReturnProducer],o.ObjectID as [ObjectID],ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                          "left join (select p.CardNumber AS pcard, o.objectid as objectid,o.lotid as lotid,SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),4)) as [PrevQtty] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                          "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID, p.CardNumber, ob.ID,ob.Name,o.ObjectID ) old on (o.lotid=old.lotid and o.ObjectID=old.objectid AND old.pcard=p.CardNumber) " + _
                          "where o.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd + "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " GROUP by p.Company2,p.Bulstat,p.TaxNo,SUBSTRING(g.Catalog3,166,15), l.Location, o.LotID, ob.ID, ob.Name, o.ObjectID, old.PrevQtty, old.lotid,old.objectid, old.pcard union all " + _
                          "select p.Company2 as [Partner],p.Bulstat as [INN],p.TaxNo as [KPP],(round(sum(cast(ltrim(rtrim(SUBSTRING(g.Catalog3,151,15))) as float)*o.qtty*o.sign/10),2)) as [PrevQtty] ,o.lotid as lotid,'' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],0 as [BuyFromProducer],0 as [sales],0 as [brakIzpisvane],0 as [Revision],0 as [Return],0 as [ReturnProducer],o.objectid as objectid,ob.name,0 as [Ostatyk] from operations o left join goods g on o.goodid=g.id left join objects ob on o.ObjectID=ob.id left join lots l on o.lotid=l.id left join partners p on ltrim(rtrim(left(L.Location,15)))=p.Code " + _
                          "where rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + " " + PreviousDate + " and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                          " and o.LotID not in (select oo.lotid from Operations oo left join goods gg on oo.goodid=gg.id where oo.opertype in (1,2,4,16,3,11,34,39) and rtrim(ltrim(SUBSTRING(gg.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod1 + "  and YEAR(oo.Date) =  " + godina.ToString + " AND oo.Date <= '" + quarterEnd + "' and (SUBSTRING(gg.Catalog3, 166,15) like '%500%' or SUBSTRING(gg.Catalog3, 166,15) like '%510%' or SUBSTRING(gg.Catalog3, 166,15) like '%520%')) " + _
                          "GROUP by SUBSTRING(g.Catalog3,166,15),o.LotID,ob.ID,ob.Name,o.ObjectID,p.Company2,p.Bulstat,p.TaxNo order by SUBSTRING(g.Catalog3,166,15)")

                End If

                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar12Page2.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer


                ' This one Try covers both beer queries. When DatabaseType is not 1, ds1 is still
                ' Nothing here, and pages 2 and 3 are not printed.
                If ds1 Is Nothing Then Exit Sub
                ' A failure here ends the method before page 3, after the header and page 11 have
                ' been printed.
                Try
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        j = Trim(CStr(ds1.Tables(0).Rows(n).Item(6)))
                        ds1.Tables(0).Rows(n).Item(5) = CheckAlkCode(j)
                    Next
                Catch ex As Exception
                    MsgBox("Товар, определенный в базе как алкоголь, не правильно заполнен!", MsgBoxStyle.Critical, "Aлкогольные декларации")
                    Exit Sub
                End Try
                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()

                ds1 = Nothing


                ' Uses the same DatabaseType and copia test as page 2. Reaching this line means
                ' page 2 found ds1 filled, so ds1 is filled again here.
                If DatabaseType = 1 And copia < 2 Then


                    ' Lists deliveries for the Declar12 codes, parsing date, TTN and Tamoj from
                    ' the Note exactly as the Declar11 copia < 2 page 3 does.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],ISNULL(pp.company2,'') as [PartnerProducer],ISNULL(pp.Bulstat,'') as [PartnerProducerINN],ISNULL(pp.TaxNo,'') as [PartnerProducerKPP],p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],(CASE WHEN convert(varchar, SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)),104)='' THEN convert(varchar, O.Date, 104) ELSE SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)) END) AS datata,SUBSTRING(O.Note, CHARINDEX('/',O.Note)+1, LEN(SUBSTRING(O.Note,CHARINDEX('/',O.Note,CHARINDEX('/',O.Note, CHARINDEX('/', O.Note)+1))+1,CHARINDEX('/',O.Note)))) AS TTN,CASE WHEN CHARINDEX('/',O.Note, 12)='' THEN '' ELSE SUBSTRING(O.Note,CHARINDEX('/',O.Note,CHARINDEX('/',O.Note, CHARINDEX('/', O.Note)+1))+1,CHARINDEX('/', O.Note)) END AS Tamoj, SUM(o.qtty*CAST(LTRIM(RTRIM(SUBSTRING(g.Catalog3, 162, 5))) AS FLOAT)/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on SUBSTRING(G.BarCode2, 1, 7) = pp.CardNumber ) " + _
                    "WHERE LEFT(O.Note,1)<>'Б' AND o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd.ToString + "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                    "GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date, o.note,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")

                ElseIf DatabaseType = 1 And copia >= 2 Then

                    ' Location-based variant of the delivery list, with the Declar12 code filter.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("select '' as [ProductionName],SUBSTRING(g.Catalog3, 166,15) as [ProductionCode],pp.company2 as [PartnerProducer],pp.Bulstat as [PartnerProducerINN],pp.TaxNo as [PartnerProducerKPP],p.Company2 as [PartnerSupplier],p.Bulstat as [PartnerSupplierINN],p.TaxNo as [PartnerSupplierKPP],'' as [SerNumLicense],'' as [DateLicenseFrom],'' as [DateLicenseExpired], '' as [FromWho],convert(nvarchar,o.date,104) as datata,ltrim(rtrim(substring(L.Location,16,15))) as TTN,ltrim(rtrim(substring(L.Location,31,30))) as Tamoj, sum(cast(rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) as float)*o.qtty/10) as [Qtty],o.ObjectID as [ObjectID],ob.name as [Object],o.partnerid as [PartnerID],ISNULL(right(p.BankVATName,1),0) as [Producer/Importer] from (((((operations o left join goods g on o.goodid=g.id) left join partners p on o.partnerid=p.id) left join objects ob on o.ObjectID=ob.id) left join lots l on o.lotid=l.id) left join partners pp on ltrim(rtrim(left(L.Location,15)))=pp.Code ) " + _
                  " where o.opertype=1 and rtrim(ltrim(SUBSTRING(g.Catalog3,136,15))) like '1' " + PreviuosPurchPeriod + " and YEAR(o.Date) =  " + godina.ToString + " AND o.Date <= '" + quarterEnd.ToString + "' and (SUBSTRING(g.Catalog3, 166,15) like '%500%' or SUBSTRING(g.Catalog3, 166,15) like '%510%' or SUBSTRING(g.Catalog3, 166,15) like '%520%') " + _
                  " GROUP by l.location,SUBSTRING(g.Catalog3,166,15),p.Company2,p.Bulstat,p.TaxNo,pp.Company2,pp.Bulstat,pp.TaxNo,o.date,ob.ID,ob.Name,o.ObjectID,o.PartnerID,p.BankVATName order by o.date")

                End If

                reportPath = System.Environment.CurrentDirectory + "\Documents\Declar12Page3.rpt"
                crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                ' Same completion loop as the Declar11 page 3: ProductionName comes from
                ' CheckAlkCode, and the license fields come from the supplier grid, matched by
                ' PartnerID.
                For n = 0 To ds1.Tables(0).Rows.Count - 1
                    Dim p13 As Integer = CInt(ds1.Tables(0).Rows(n).Item(18))
                    j = Trim(CStr(ds1.Tables(0).Rows(n).Item(1)))
                    ds1.Tables(0).Rows(n).Item(0) = CheckAlkCode(j)

                    For c = 0 To DataGridLicensesSuppliers.RowCount - 1
                        If p13 = DataGridLicensesSuppliers.Rows(c).Cells(7).Value Then

                            ds1.Tables(0).Rows(n).Item(8) = DataGridLicensesSuppliers.Rows(c).Cells(0).Value + "," + DataGridLicensesSuppliers.Rows(c).Cells(1).Value
                            ds1.Tables(0).Rows(n).Item(9) = DataGridLicensesSuppliers.Rows(c).Cells(2).Value
                            ds1.Tables(0).Rows(n).Item(10) = DataGridLicensesSuppliers.Rows(c).Cells(3).Value
                            ds1.Tables(0).Rows(n).Item(11) = DataGridLicensesSuppliers.Rows(c).Cells(5).Value

                        End If
                    Next
                Next

                crpt.Load(reportPath)
                crpt.SetDataSource(ds1.Tables(0))
                oReportViewer.ReportSource = crpt

                crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                crpt.PrintToPrinter(1, True, 0, 0)
                crpt.Close()
                crpt.Dispose()

                ds1 = Nothing

            Else
                ' The journal ignores the quarter fields and copia. It uses the two date pickers
                ' and the selected object, and their texts go into the SQL unchanged, so the
                ' picker format must be one the server reads as a date. With cbGroupGoods
                ' unticked, every single operation is listed.
                If cbGroupGoods.Checked = False Then

                    ' Gives one row per operation of type 1, 2, 3, 8 or 11 for the object, ordered
                    ' by O.ID. Type 1 rows fill the Del columns and the other types fill the Sale
                    ' columns, each with the number at Catalog3 positions 162 to 166. Only goods
                    ' with text at positions 178 to 180 appear. The comma joins act as inner
                    ' joins, so an operation without a matching partner, good, object or operation
                    ' type is left out.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT '" + dtpDateStart.Text + "' StartDate, '" + dtpDateEnd.Text + "' EndDate, Ob.Name ObName, CASE WHEN O.OperType=1 THEN '' END NClassDel, SUBSTRING(G.Catalog3, 178, 3) CodeClass, P.Company2 PName, P.Bulstat PINN, CASE WHEN convert(varchar, SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)),104)='' THEN convert(varchar, O.Date, 104) ELSE SUBSTRING(O.Note,0,CHARINDEX('/',O.Note)) END DateTTN, SUBSTRING(O.Note,CHARINDEX('/',O.Note)+1,LEN(O.Note)) NumberTTN, ISNULL(CASE WHEN O.OperType=1 THEN CAST(LTRIM(RTRIM(SUBSTRING(G.Catalog3, 162, 5))) AS FLOAT) END,0) TaraDel, CASE WHEN O.OperType=1 THEN O.Qtty ELSE ' ' END QttyDel, OT.RU OTName, CASE WHEN O.OperType IN (2,3,8,11) THEN '' END NClassSale, ISNULL(CASE WHEN O.OperType IN (2,3,8,11) THEN CAST(LTRIM(RTRIM(SUBSTRING(G.Catalog3, 162, 5))) AS FLOAT) END,0) TaraSale, CASE WHEN O.OperType IN (2,3,8,11) THEN O.Qtty END QttySale, ' (' + G.Name2 + ')' GName2 FROM Operations O, Goods G, Partners P, Objects Ob, OperationType OT WHERE LEFT(O.Note,1)<>'Б' AND O.GoodID=G.ID AND O.PartnerID=P.ID AND O.OperType=OT.ID AND O.OperType IN (1,2,3,8,11) AND O.ObjectID=Ob.ID AND O.Date >= '" + dtpDateStart.Text + "' AND O.Date <= '" + dtpDateEnd.Text + "' AND Ob.ID = '" + cbSelectObject.SelectedValue.ToString + "' AND SUBSTRING(G.Catalog3, 178, 3)<>'' ORDER BY O.ID")

                    ' Both journal variants print the same DeclarJournal layout, so the grouped
                    ' query must keep the ungrouped column order.
                    reportPath = System.Environment.CurrentDirectory + "\Documents\DeclarJournal.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    ' Column 4 is CodeClass. Its value passes through CheckAlkCode into both
                    ' NClassDel (3) and NClassSale (12) on every row, whatever the operation type.
                    ' There is no Try here, so each CodeClass must convert to Integer.
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        j = Trim(CStr(ds1.Tables(0).Rows(n).Item(4)))
                        ds1.Tables(0).Rows(n).Item(3) = CheckAlkCode(j)
                        ds1.Tables(0).Rows(n).Item(12) = CheckAlkCode(j)
                    Next
                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()
                    ds1 = Nothing
                Else
                    ' In the grouped journal, type 1 operations still appear one per row with
                    ' empty Sale columns, and UNION ALL adds one line per good and operation type
                    ' among 2, 3, 5, 8 and 11. QGR sums their quantity per good and type over the
                    ' dates and object. ROUND with a non-zero third argument truncates, so 7.9
                    ' becomes 7, and HAVING drops totals that truncate to 0 or below.
                    ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT '" + dtpDateStart.Text + "' StartDate, '" + dtpDateEnd.Text + "' EndDate, Ob.Name ObName, CASE WHEN O.OperType=1 THEN '' END NClassDel, SUBSTRING(G.Catalog3, 178, 3) CodeClass, P.Company2 PName, P.Bulstat PINN, CASE WHEN convert(varchar, SUBSTRING(O.Note,0,CHARINDEX('/',o.Note)),104)='' THEN convert(varchar, O.Date, 104) ELSE SUBSTRING(O.Note,0,CHARINDEX('/',O.Note)) END DateTTN, SUBSTRING(O.Note,CHARINDEX('/',O.Note)+1,LEN(O.Note)) NumberTTN, ISNULL(CASE WHEN O.OperType=1 THEN CAST(LTRIM(RTRIM(SUBSTRING(G.Catalog3, 162, 5))) AS FLOAT) END,0) TaraDel, CASE WHEN O.OperType=1 THEN O.Qtty ELSE ' ' END QttyDel, OT.RU OTName, '' NClassSale, '' TaraSale, '' QttySale, ' (' + G.Name2 + ')' GName2 FROM Operations O, Goods G, Partners P, Objects Ob, OperationType OT WHERE LEFT(O.Note,1)<>'Б' AND O.GoodID=G.ID AND O.PartnerID=P.ID AND O.OperType=OT.ID AND O.OperType=1 AND O.ObjectID=Ob.ID AND O.Date >= '" + dtpDateStart.Text + "' AND O.Date <= '" + dtpDateEnd.Text + "' AND SUBSTRING(G.Catalog3, 178, 3)<>'' AND O.ObjectID = '" + cbSelectObject.SelectedValue.ToString + "' UNION ALL SELECT '', '', '', '', SUBSTRING(G.Catalog3, 178, 3) CodeClass, '', '', '', '', '', '', QGR.NOP OTName, '' NClassSale, CAST(LTRIM(RTRIM(SUBSTRING(G.Catalog3, 162, 5))) AS FLOAT) TaraSale, ROUND(QGR.OQ,0,1) QttySale, ' (' + G.Name2 + ')' GName2 FROM Operations O LEFT JOIN Goods G ON G.ID = O.GoodID LEFT JOIN (SELECT SUM(O.Qtty) OQ, O.OperType, O.GoodID GID, OT.RU NOP FROM Operations O LEFT JOIN OperationType OT ON OT.ID = O.OperType LEFT JOIN Goods G ON G.ID = O.GoodID WHERE O.OperType IN (2, 3, 5, 8, 11) AND SUBSTRING(G.Catalog3, 178, 3)<>'' AND O.Date >= '" + dtpDateStart.Text + "' AND O.Date <= '" + dtpDateEnd.Text + "' AND O.ObjectID = '" + cbSelectObject.SelectedValue.ToString + "' GROUP BY O.OperType, O.GoodID, OT.RU) AS QGR ON QGR.GID = O.GoodID WHERE LEFT(O.Note,1)<>'Б' AND O.OperType IN (2, 3, 5, 8, 11) AND SUBSTRING(G.Catalog3, 178, 3)<>'' AND O.Date >= '" + dtpDateStart.Text + "' AND O.Date <= '" + dtpDateEnd.Text + "' AND O.ObjectID = '" + cbSelectObject.SelectedValue.ToString + "' GROUP BY QGR.OQ, QGR.GID, QGR.NOP, LTRIM(RTRIM(SUBSTRING(G.Catalog3, 162, 5))), SUBSTRING(G.Catalog3, 178, 3), G.Name2 HAVING ROUND(QGR.OQ, 0, 1) > 0")

                    reportPath = System.Environment.CurrentDirectory + "\Documents\DeclarJournal.rpt"
                    crpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    oReportViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer

                    ' Same CheckAlkCode fill as the ungrouped journal. The union rows also carry
                    ' CodeClass, so they get names too.
                    For n = 0 To ds1.Tables(0).Rows.Count - 1
                        j = Trim(CStr(ds1.Tables(0).Rows(n).Item(4)))
                        ds1.Tables(0).Rows(n).Item(3) = CheckAlkCode(j)
                        ds1.Tables(0).Rows(n).Item(12) = CheckAlkCode(j)
                    Next
                    crpt.Load(reportPath)
                    crpt.SetDataSource(ds1.Tables(0))
                    oReportViewer.ReportSource = crpt

                    crpt.PrintOptions.PrinterName = CStr(ComboPrinters.SelectedItem)
                    crpt.PrintToPrinter(1, True, 0, 0)
                    crpt.Close()
                    crpt.Dispose()
                    ds1 = Nothing
                End If
            End If

        End If

    End Sub


#End Region


End Class
