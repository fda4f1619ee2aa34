/*
 * Moves warehouse records between the database and exchange files in XML, CSV or dBase form, in
 * both directions. WhObject.Initialize picks a SQL query for the chosen MITables kind,
 * CreateDataTable runs it over a date range, and Export hands the table to a nested ExImStruct,
 * which turns rows into typed item lists by reflection and writes them out. Import has ExImStruct
 * load a file into the shared static DataTableLoad and replay its rows as partners, objects,
 * operations or production records. The static fields (folders, dates, docList,
 * alternativeCondition, DataTableLoad) are shared by both classes, so Initialize must run before
 * CreateDataTable, and CreateDataTable before Export. Inside ExImStruct, a type name starting with
 * one underscore marks a nested structure and two underscores mark a list; this rule drives both
 * XML writing and XML parsing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Schema;
using ImportExportMirotra.CSVHelper;
using Telbebex.Common;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using MITables = JalreTia.MITables;
using GoodPriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup;
using PartnerType = Telbebex.Common.CommonModule.PartnerType;
using TObject = Telbebex.Common.CommonModule.TObject;
using TPartner = Telbebex.Common.CommonModule.TPartner;
using TPaymentType = Telbebex.Common.CommonModule.TPaymentType;

namespace WarehouseDataExchange
{
    internal partial class WhObject
    {
        /// <summary>
        /// Export target folder. WriteToXML and WriteToCSV combine it with the object type name and
        /// extension, for example Goods.xml. WriteToDBF passes the folder itself to DBFParser.Save.
        /// </summary>
        public static string FolderToWrite = string.Empty;
        /// <summary>
        /// Import source folder. LoadXML, LoadCSV and LoadDBF look here for a file named after the
        /// object type, and return without loading anything when that file is missing.
        /// </summary>
        public static string FolderToWatch = string.Empty;
        /// <summary>
        /// Shared database and nomenclature handle, taken from GlobalData.WHPro when the type is
        /// first used. The static helpers SaveRecipe, NextReceipt and NextSimpleReceipt depend on
        /// it.
        /// </summary>
        public static WarehousePro whpro = GlobalData.WHPro;

        /// <summary>
        /// Appended verbatim to the OperationsItems query. It is read inside Initialize, so it has
        /// to be set before that call, and it must carry its own leading space and WHERE keyword.
        /// </summary>
        public string SQLGeneralCondition = string.Empty;
        /// <summary>
        /// Result of CreateDataTable. ExportCSV and ExportDBF remove key columns from this same
        /// instance, so after an export in those formats the table no longer has them.
        /// </summary>
        public DataTable DataTable;
        public string SQLString;

        /// <summary>
        /// Chooses the writer in Export and the reader in Import. Any value other than Xml, Csv or
        /// Dbase throws ArgumentOutOfRangeException in both dispatchers.
        /// </summary>
        public FileTypes fileType = JalreTia.FileTypes.Xml;

        /// <summary>
        /// Static table shared by every instance and by ExImStruct. CreateDataTable sets it on
        /// export, and LoadXML, LoadCSV and LoadDBF set it on import. Assign, BuildDatatable and
        /// the Load* replay methods read it, so the most recent load or query always wins.
        /// </summary>
        public static DataTable DataTableLoad;
        private MITables ObjectType;
        /// <summary>
        /// The date range is kept static so that FillStruct in the nested class can run its own
        /// header query over the same range that CreateDataTable used.
        /// </summary>
        private static DateTime startDate;
        private static DateTime endDate;

        /// <summary>
        /// Comma-separated list of operation type numbers, spliced directly into the IN (...)
        /// clauses of the queries. It must hold at least one number, because several queries place
        /// it first in the list, before a comma.
        /// </summary>
        private static string docList;
        /// <summary>
        /// ExImStruct kept between ImportXML calls. Its item lists are created only once, so they
        /// keep their contents from one import to the next.
        /// </summary>
        private ExImStruct file;

        /// <summary>
        /// Extra WHERE text for operation queries. Initialize builds it, and FillStruct appends the
        /// same text to its XML header query, so both queries filter the same rows.
        /// </summary>
        public static string alternativeCondition = "";
        /// <summary>
        /// Must be set before Initialize. It selects the unfiltered Goods query and the note filter
        /// for Operations, and in Export it turns on tagging of the exported operations.
        /// </summary>
        public bool alternative = false;
        /// <summary>
        /// IDs of the operations exported in this run. Export collects them before writing and
        /// prepends the processed tag to their notes afterwards.
        /// </summary>
        public List<string> operationsToMark;

        public WhObject()
        {
        }

        /// <summary>
        /// Only builds SQLString for the chosen object type; nothing runs until CreateDataTable.
        /// For VATGroups, Users, Currencies and any kind not listed, SQLString stays as the bare
        /// "SELECT " set below.
        /// </summary>
        public void Initialize(MITables objectType, string DocList)
        {
            docList = DocList;
            ObjectType = objectType;
            SQLString = "SELECT ";

            // Two-letter upper-case culture code, used as a column name of OperationType so that
            // the operation description comes in that language. The configured Culture property is
            // used, or the thread culture when it is not set. For example, "en-US" becomes "EN".
            string Culture = GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper();

            switch (ObjectType)
            {
                case MITables.Goods:
                    // Goods joined to their VAT group and goods group. ABS lets a negative GroupID
                    // still match its group row. Only goods used by operations of the docList
                    // types, or of the fixed extra types, between the two ? dates are included.
                    SQLString = "SELECT x.ID,x.Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,x.Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,NormalQtty,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted,a.Name AS VAT_Name, a.Code AS VAT_Code, a.VATValue AS VAT_Value, b.Code AS Group_Code, b.Name AS Group_Name FROM Goods x, GoodsGroups b, VatGroups a WHERE x.TaxGroup = a.ID AND ABS(x.GroupID) = b.ID  AND x.ID IN (SELECT DISTINCT GoodID FROM Operations WHERE Operations.OperType IN (" + docList + ",5,6,20,21,22,23,24,25) AND Operations.Date BETWEEN ? AND ?)";
                    // In alternative mode every good is exported, with no operation or date
                    // filter, so this query has no ? placeholders.
                    if (alternative)
                    {
                        SQLString = "SELECT x.ID,x.Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,x.Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,NormalQtty,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted,a.Name AS VAT_Name, a.Code AS VAT_Code, a.VATValue AS VAT_Value, b.Code AS Group_Code, b.Name AS Group_Name FROM Goods x, GoodsGroups b, VatGroups a WHERE x.TaxGroup = a.ID AND ABS(x.GroupID) = b.ID";
                    }
                    break;
                case MITables.Partners:
                    // Only partners referenced by operations of the docList types within the date
                    // range, each joined to its partner group through ABS(GroupID).
                    SQLString = "SELECT x.ID,x.Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays, a.Code AS Group_Code, a.Name As Group_Name FROM Partners x, PartnersGroups a WHERE ABS(x.GroupID) = a.ID AND x.ID IN (SELECT DISTINCT PartnerID FROM Operations WHERE Operations.OperType IN (" + docList + ") AND Operations.Date BETWEEN ? AND ?)";
                    break;
                case MITables.Objects:
                    // Objects used by operations of the docList types or the same fixed extra
                    // types as for Goods, each joined to its object group.
                    SQLString = "SELECT x.ID, x.Code, x.Name, Name2, IsVeryUsed, GroupID, Deleted, PriceGroup, a.Code AS Group_Code, a.Name AS Group_Name FROM Objects x, ObjectsGroups a WHERE ABS(x.GroupID) = a.ID AND x.ID IN (SELECT DISTINCT ObjectID FROM Operations WHERE Operations.OperType IN (" + docList + ",5,6,20,21,22,23,24,25) AND Operations.Date BETWEEN ? AND ?)";
                    break;
                case MITables.Operations:

                    // Export prepends 'ProcessedWDE;' to the notes of operations it sends in
                    // alternative mode. This filter therefore makes each later alternative run
                    // skip rows that were already exported.
                    if (alternative)
                    {
                        alternativeCondition = " AND x.Note NOT LIKE '%ProcessedWDE%' ";
                    }
                    else
                    {
                        alternativeCondition = "";
                    }

                    // UNION of two halves with four ? placeholders, matching the four dates passed
                    // by CreateDataTable. The first half covers the docList types other than 7.
                    // The second covers type 7 and takes PartnerID and Partner_Code from the
                    // object of the type-8 operation that has the same Acct. VAT is multiplied by
                    // Qtty to give line totals; for example, 2.4 per unit times 5 gives 12.
                    SQLString = "SELECT DISTINCT x.ID,x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, " +
                               "(SELECT " + Culture + " FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription " +
                               "FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType IN (" + docList + ") AND x.OperType <> 7 AND x.Date BETWEEN ? AND ? " + alternativeCondition +
                               " UNION " +
                               "SELECT DISTINCT x.ID,x.OperType,x.Acct,(SELECT TOP 1 ObjectID FROM Operations WHERE Operations.Acct = x.Acct AND OperType = 8) AS PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, (SELECT TOP 1 Code FROM Objects, Operations WHERE Operations.Acct = x.Acct AND OperType = 8 AND ObjectID = Objects.ID) AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, " +
                               "(SELECT " + Culture + " FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription " +
                               "FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType = 7 AND x.Date BETWEEN ? AND ?" + alternativeCondition;
                    break;
                case MITables.OperationsItems:
                    // Has no date placeholders. SQLGeneralCondition alone limits the rows, so an
                    // empty condition selects every operation line.
                    SQLString = "SELECT x.GoodID,Qtty,Sign,x.PriceIn,PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID " +
                                "FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID" + SQLGeneralCondition;
                    break;
                // VATGroups, Users and Currencies get no query here.
                case MITables.VATGroups:

                    break;
                case MITables.Users:

                    break;
                case MITables.Currencies:

                    break;
                case MITables.Documents:
                    // Invoices are filtered by InvoiceDate. The ExtInvDate and ExtInvNumb aliases
                    // match no _Invoice field, so FormatData leaves those fields null, and they
                    // are skipped in XML output.
                    SQLString = "SELECT ID,Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate AS ExtInvDate,ExternalInvoiceNumber AS ExtInvNumb,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM Documents x WHERE x.InvoiceDate BETWEEN ? AND ?";
                    break;
                case MITables.Payments:
                    // Only payments with Mode = 1 in the date range are exported.
                    SQLString = "SELECT ID,Acct,OperType,PartnerID,Qtty,Mode,Sign,Payments.Date,UserID,ObjectID,UserRealTime,[Type],TransactionNumber,EndDate FROM Payments WHERE Mode = 1 AND Payments.Date BETWEEN ? AND ?";
                    break;
                case MITables.Productions:
                    // Production lines of the docList types plus the fixed types 6, 20, 22 and 25,
                    // ordered by OperType and then Acct.
                    SQLString = "SELECT DISTINCT x.ID,x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, " +
                                "(SELECT " + Culture + " FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription " +
                                "FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType IN (" + docList + ",6,20,22,25) AND x.Date BETWEEN ? AND ? ORDER BY x.OperType, x.Acct";
                    
                    break;
            }
        }

        /// <summary>
        /// The dates are stored statically for FillStruct before the query runs.
        /// </summary>
        public void CreateDataTable(DateTime StartDate, DateTime EndDate)
        {
            startDate = StartDate;
            endDate = EndDate;

            // The dates are passed twice so that every one of the four ? placeholders in the
            // Operations UNION is filled; only the first result table is kept.
            DataTable = whpro.dbApp.ExecuteDataset(SQLString, StartDate, EndDate, StartDate, EndDate).Tables[0];
            // DataTableLoad points to the same instance, so column removal during export also
            // changes it.
            DataTableLoad = DataTable;
        }

        /// <summary>
        /// Collects the IDs to tag first, writes the file, and only then tags the notes, so a write
        /// that throws leaves the database unchanged.
        /// </summary>
        public void Export()
        {
            if (alternative)
            {
                if (ObjectType == MITables.Operations)
                {
                    // Checked on DataTableLoad, which CreateDataTable set to this same table.
                    if (DataTableLoad.Columns.Contains("Acct") && DataTableLoad.Columns.Contains("OperType"))
                    {
                        operationsToMark = new List<string>();
                        // Runs before the writers because ExportCSV and ExportDBF remove the ID
                        // column. Duplicate IDs are skipped, so each operation is tagged once.
                        foreach (DataRow row in DataTable.Rows)
                        {
                            var tempString = string.Format("{0}", row["ID"]);
                            if (!operationsToMark.Contains(tempString))
                                operationsToMark.Add(tempString);
                        }
                    }
                }
            }
            switch (fileType)
            {
                case FileTypes.Xml:
                    ExportXML();
                    break;
                case FileTypes.Csv:
                    ExportCSV();
                    break;
                case FileTypes.Dbase:
                    ExportDBF();
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            // Tagging happens only after the write has succeeded.
            if (alternative)
            {
                if (operationsToMark != null)
                {
                    // IDs start from "0" and are sent in batches. Index 0 flushes at once, because
                    // 0 % 100 == 0, and later flushes come at indexes 100, 200 and so on. For 250
                    // IDs the batches are 1, 100 and 100, and the last 49 go out in the final
                    // UPDATE. An empty list runs one UPDATE with IN (0).
                    string IDs = "0";
                    for (int i = 0; i < operationsToMark.Count; i++)
                    {
                        IDs = IDs + "," + operationsToMark[i];
                        if (i % 100 == 0)
                        {
                            // Prepends the marker that alternativeCondition searches for, so these
                            // rows are left out of the next alternative export.
                            string ExSQL = "UPDATE operations SET operations.Note = 'ProcessedWDE;' + operations.Note WHERE operations.Id IN (" + IDs + ")";
                            whpro.dbApp.ExecuteNonQuery(ExSQL);
                            IDs = "0";
                        }
                    }

                    string SQL = "UPDATE operations SET operations.Note = 'ProcessedWDE;' + operations.Note WHERE operations.Id IN (" + IDs + ")";
                    whpro.dbApp.ExecuteNonQuery(SQL);
                }
            }
            
        }

        /// <summary>
        /// FillStruct must run before the columns are removed, because the item Fill methods need
        /// ID, GroupID and TaxGroup to look up codes. eis keeps a reference to this DataTable, so
        /// the removals show up in the written file, which then carries codes instead of internal
        /// keys.
        /// </summary>
        private void ExportDBF()
        {
            ExImStruct eis = new ExImStruct(fileType, ObjectType);
            eis.FillStruct(DataTable);

            if (DataTable.Columns.Contains("ID")) DataTable.Columns.Remove("ID");
            if (DataTable.Columns.Contains("GroupID")) DataTable.Columns.Remove("GroupID");
            if (DataTable.Columns.Contains("TaxGroup")) DataTable.Columns.Remove("TaxGroup");
            if (DataTable.Columns.Contains("GoodID")) DataTable.Columns.Remove("GoodID");
            if (DataTable.Columns.Contains("PartnerID")) DataTable.Columns.Remove("PartnerID");
            if (DataTable.Columns.Contains("ObjectID")) DataTable.Columns.Remove("ObjectID");
            if (DataTable.Columns.Contains("OperatorID")) DataTable.Columns.Remove("OperatorID");
            if (DataTable.Columns.Contains("UserID")) DataTable.Columns.Remove("UserID");
            if (DataTable.Columns.Contains("CurrencyID")) DataTable.Columns.Remove("CurrencyID");
            if (DataTable.Columns.Contains("Lot")) DataTable.Columns.Remove("Lot");
            if (DataTable.Columns.Contains("LotID")) DataTable.Columns.Remove("LotID");
            if (DataTable.Columns.Contains("SrcDocID")) DataTable.Columns.Remove("SrcDocID");
            if (DataTable.Columns.Contains("Sign")) DataTable.Columns.Remove("Sign");

            eis.Write();
        }

        /// <summary>
        /// Same steps as ExportDBF: build the items while the key columns still exist, remove the
        /// internal key and flag columns, then write the reduced table as CSV.
        /// </summary>
        private void ExportCSV()
        {
            ExImStruct eis = new ExImStruct(fileType, ObjectType);
            eis.FillStruct(DataTable);
            if (DataTable.Columns.Contains("ID")) DataTable.Columns.Remove("ID");
            if (DataTable.Columns.Contains("GroupID")) DataTable.Columns.Remove("GroupID");
            if (DataTable.Columns.Contains("TaxGroup")) DataTable.Columns.Remove("TaxGroup");
            if (DataTable.Columns.Contains("GoodID")) DataTable.Columns.Remove("GoodID");
            if (DataTable.Columns.Contains("PartnerID")) DataTable.Columns.Remove("PartnerID");
            if (DataTable.Columns.Contains("ObjectID")) DataTable.Columns.Remove("ObjectID");
            if (DataTable.Columns.Contains("OperatorID")) DataTable.Columns.Remove("OperatorID");
            if (DataTable.Columns.Contains("UserID")) DataTable.Columns.Remove("UserID");
            if (DataTable.Columns.Contains("CurrencyID")) DataTable.Columns.Remove("CurrencyID");
            if (DataTable.Columns.Contains("Lot")) DataTable.Columns.Remove("Lot");
            if (DataTable.Columns.Contains("LotID")) DataTable.Columns.Remove("LotID");
            if (DataTable.Columns.Contains("SrcDocID")) DataTable.Columns.Remove("SrcDocID");
            if (DataTable.Columns.Contains("Sign")) DataTable.Columns.Remove("Sign");


            eis.Write();
        }

        /// <summary>
        /// XML output is built from the item fields marked ExportValue rather than from table
        /// columns, so no columns are removed here.
        /// </summary>
        private void ExportXML()
        {
            ExImStruct eis = new ExImStruct(fileType, ObjectType);
            eis.FillStruct(DataTable);
            eis.Write();
        }

        public void Import()
        {
            switch (fileType)
            {
                case FileTypes.Xml:
                    ImportXML();
                    break;
                case FileTypes.Csv:
                    ImportCSV();
                    break;
                case FileTypes.Dbase:
                    ImportDBF();
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// After Load fills DataTableLoad, the shortened column names found in dBase files are
        /// renamed back to the full names used by the queries and item fields, before the rows are
        /// replayed.
        /// </summary>
        private void ImportDBF()
        {
            var eis = new ExImStruct(fileType, ObjectType);
            eis.Load();

            Assign("DESCRIPTIO", "Description");
            Assign("INVOICENUM", "InvoiceNumber");
            Assign("INVOICEDAT", "InvoiceDate");
            Assign("DOCUMENTTY", "DocumentType");
            Assign("EXTINVDATE", "ExternalInvoiceDate");
            Assign("EXTINVNUM", "ExternalInvoiceNumber");
            Assign("PAYMENTTYP", "PaymentType");
            Assign("CURRENCYRA", "CurrencyRate");
            Assign("USERREALTI", "UserRealTime");
            Assign("PARTNER_CO", "Partner_Code");
            Assign("OBJECT_COD", "Object_Code");
            Assign("OPERATOR_C", "Operator_Code");
            Assign("OPERATOR_N", "Operator_Name");
            Assign("OPERTYPEDE", "OperTypeDescription");
            Assign("BANKVATNAM", "BankVATName");
            Assign("BANKVATCOD", "BankVATCode");
            Assign("BANKVATACC", "BankVATAcct");
            Assign("PAYMENTDAY", "PaymentDays");
            Assign("TRANSACTIO", "TransactionNumber");

            eis.ProcessDataTable();
        }

        /// <summary>
        /// Renames the column in place on the shared DataTableLoad, and does nothing when the
        /// source name is not present.
        /// </summary>
        private void Assign(string Source, string Dest)
        {
            if (DataTableLoad.Columns.Contains(Source))
            {
                DataTableLoad.Columns[Source].ColumnName = Dest;
            }
        }

        private void ImportCSV()
        {
            ExImStruct eis = new ExImStruct(fileType, ObjectType);
            eis.Load();
            eis.ProcessDataTable();
        }

        /// <summary>
        /// Reuses one ExImStruct across imports, updating its file type, object type and whpro. Its
        /// lists are created only when null, so items parsed in earlier calls stay in them.
        /// </summary>
        private void ImportXML()
        {
            if (file == null)
            {
                file = new ExImStruct(fileType, ObjectType);
            }
            else
            {
                file.filetype = fileType;
                file.objectType = ObjectType;
                ExImStruct.whpro = JalreTia.GlobalData.WHPro;
            }
            file.Load();
            file.ProcessDataTable();
        }

        /// <summary>
        /// Inserts one operations row for each recipeTable row, all sharing Acct = nextReceipt.
        /// Partner, object, currency and rate are fixed at 1, and both prices and all VAT values
        /// are 0. The date is today, and the operator and user are the active user.
        /// </summary>
        private static void SaveRecipe(DataTable recipeTable, int nextReceipt)
        {
            int note = nextReceipt;
            double Price = 0;
            double PriceIn = 0;


            string Columns = "INSERT INTO operations (" +
                                "OperType, " +
                                "Acct, " +
                                "GoodID, " +
                                "PartnerID, " +
                                "ObjectID, " +
                                "OperatorID, " +
                                "Qtty, " +
                                "Sign, " +
                                "PriceIn, " +
                                "PriceOut, " +
                                "VATIn, " +
                                "VATOut, " +
                                "Discount, " +
                                "CurrencyID, " +
                                "CurrencyRate, " +
                                "[Date], " +
                                "Lot, " +
                                "LotID, " +
                                "[Note], " +
                                "SrcDocID, " +
                                "UserID, " +
                                "UserRealTime) ";

            string valuesClause = " ";

            foreach (DataRow row in recipeTable.Rows)
            {
                // OperType comes from the row, which LoadProductions has already remapped. Qtty is
                // formatted with the invariant culture so the SQL always gets a dot as the decimal
                // separator, and quotes in Note are doubled.
                valuesClause = "VALUES (" +
                    row["OperType"] + ", " +
                    note + ", " +
                    row["GoodID"] + ", " +
                    "1, " +
                    "1, " +
                    whpro.config.ActiveUserID + ", " +
                    Convert.ToDouble(row["Qtty"]).ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " +
                    "0, " +
                    Price + ", " +
                    PriceIn + ", " +
                    "0, " +
                    "0, " +
                    "0, " +
                    "1, " +
                    "1, " +
                    "'" + DateTime.Now.ToString("yyyy-MM-dd") + "', " +
                    "' ', " +
                    "1, " +                        
                    "'" + row["Note"].ToString().Replace("'", "''") + "', " +
                    "0, " +
                    whpro.config.ActiveUserID + ", " +
                    "'" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "')";

 
                whpro.dbApp.ExecuteNonQuery(Columns + valuesClause);
            }
        }
                        
        /// <summary>
        /// Next account number for OperType 23, taken as MAX(Acct)+1. When the scalar's text does
        /// not parse as an integer, numbering starts at 1. The delete before the insert leaves
        /// exactly one nextacct row for the value; for example, a maximum of 41 registers "RCI42"
        /// and returns 42.
        /// </summary>
        private static int NextReceipt()
        {
            int NewOperationAccount = 0;

            string SQL = "SELECT MAX(Acct)+1 FROM operations WHERE OperType = " + 23.ToString();
            if (!Int32.TryParse(whpro.dbApp.ExecuteScalar(SQL).ToString(), out NewOperationAccount)) NewOperationAccount = 1;
            
            string OnlyText = "RCI";

            SQL = "DELETE FROM nextacct WHERE NextAcct = '" + OnlyText + NewOperationAccount.ToString() + "'";
            whpro.dbApp.ExecuteNonQuery(SQL);

            SQL = "INSERT INTO nextacct (NextAcct) VALUES ('" + OnlyText + NewOperationAccount.ToString() + "')";
            whpro.dbApp.ExecuteNonQuery(SQL);

            return NewOperationAccount;
        }

        /// <summary>
        /// Same numbering as NextReceipt, but for OperType 21 and registered with the "RI" prefix;
        /// for example, a maximum of 9 gives "RI10" and returns 10.
        /// </summary>
        private static int NextSimpleReceipt()
        {
            int NewOperationAccount = 0;

            string SQL = "SELECT MAX(Acct)+1 FROM operations WHERE OperType = " + 21.ToString();
            if (!Int32.TryParse(whpro.dbApp.ExecuteScalar(SQL).ToString(), out NewOperationAccount)) NewOperationAccount = 1;

            string OnlyText = "RI";

            SQL = "DELETE FROM nextacct WHERE NextAcct = '" + OnlyText + NewOperationAccount.ToString() + "'";
            whpro.dbApp.ExecuteNonQuery(SQL);

            SQL = "INSERT INTO nextacct (NextAcct) VALUES ('" + OnlyText + NewOperationAccount.ToString() + "')";
            whpro.dbApp.ExecuteNonQuery(SQL);

            return NewOperationAccount;
        }

        internal partial class ExImStruct
        {
            /// <summary>
            /// These field names must equal objectType.ToString(), or "Invoices" for Documents,
            /// because FillObjStruct, WriteToXML, ParseNode and FillDataTable all find them by name
            /// through reflection.
            /// </summary>
            public __Goods Goods;
            public __Partners Partners;
            public __Objects Objects;
            public __Operations Operations;
            public __Invoices Invoices;
            public __Payments Payments;
            public __Productions Productions;

            /// <summary>
            /// Rows to be turned into items or written. FillStruct sets it, either to the caller's
            /// table or to a header query for XML Operations and Productions.
            /// </summary>
            private DataTable DataTable;

            public FileTypes filetype = JalreTia.FileTypes.Xml;

            /// <summary>
            /// Open only while WriteToXML runs; WriteObjToXML writes through it recursively.
            /// </summary>
            private XmlWriter xmlWriter;
            public MITables objectType;

            /// <summary>
            /// Static and reassigned by every constructor, so all instances share the handle of the
            /// most recent one.
            /// </summary>
            public static WarehousePro whpro;

            #region classes

            /// <summary>
            /// The two leading underscores are what IsMyTypeList checks. When the name is trimmed
            /// of underscores it also becomes the XML element name, so __Goods is written as
            /// &lt;Goods&gt;.
            /// </summary>
            public class __Goods : List<_Good>
            {
            }

            public class __Partners : List<_Partner>
            {
            }

            public class __Objects : List<_Object>
            {
            }

            public class __Operations : List<_Operation>
            {
            }

            public class __Invoices : List<_Invoice>
            {
            }

            public class __Payments : List<_Payment>
            {
            }

            public class __Productions : List<_Production>
            {
            }

            /// <summary>
            /// Called once all fields of an item have been set from a row, to look up derived
            /// values such as codes and names.
            /// </summary>
            private interface IItem
            {
                void Fill();
            }

            /// <summary>
            /// Fields in category ExportValue are written to XML, while General fields and fields
            /// without a category are only used internally. The trimmed type name "Good" becomes
            /// the element for each item.
            /// </summary>
            public class _Good : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string Code;
                [Category("ExportValue")]
                public string BarCode1;
                [Category("ExportValue")]
                public string BarCode2;
                [Category("ExportValue")]
                public string BarCode3;
                [Category("ExportValue")]
                public string Catalog1;
                [Category("ExportValue")]
                public string Catalog2;
                [Category("ExportValue")]
                public string Catalog3;
                [Category("ExportValue")]
                public string Name;
                [Category("ExportValue")]
                public string Name2;
                [Category("ExportValue")]
                public string Measure1;
                [Category("ExportValue")]
                public string Measure2;
                [Category("ExportValue")]
                public string Ratio;
                [Category("ExportValue")]
                public string PriceIn;
                [Category("ExportValue")]
                public string PriceOut1;
                [Category("ExportValue")]
                public string PriceOut2;
                [Category("ExportValue")]
                public string PriceOut3;
                [Category("ExportValue")]
                public string PriceOut4;
                [Category("ExportValue")]
                public string PriceOut5;
                [Category("ExportValue")]
                public string PriceOut6;
                [Category("ExportValue")]
                public string PriceOut7;
                [Category("ExportValue")]
                public string PriceOut8;
                [Category("ExportValue")]
                public string PriceOut9;
                [Category("ExportValue")]
                public string PriceOut10;
                [Category("ExportValue")]
                public string MinQtty;
                [Category("ExportValue")]
                public string NormalQtty;
                [Category("ExportValue")]
                public string Description;
                [Category("ExportValue")]
                public string Type;
                [Category("ExportValue")]
                public string IsRecipe;
                [Category("ExportValue")]
                public string IsVeryUsed;
                [Category("ExportValue")]
                public string Deleted;
                [Category("ExportValue")]
                public _VAT VAT;
                [Category("ExportValue")]
                public _Group Group;
                [Category("ExportValue")]
                public __StoreQuantities StoreQuantities;
                [Category("General")]
                public string GroupID;
                [Category("General")]
                public string TaxGroup;

                /// <summary>
                /// The nested objects are created up front because Fill, ParseNode and
                /// WriteObjToXML write into or read from them without null checks.
                /// </summary>
                public _Good()
                {
                    VAT = new _VAT();
                    Group = new _Group("GoodsGroups");
                    StoreQuantities = new __StoreQuantities();
                }

                /// <summary>
                /// TaxGroup, GroupID and ID must hold numeric text. A bad value throws out of
                /// FillObjStruct, because Fill runs outside the try block that wraps each column.
                /// </summary>
                public void Fill()
                {
                    VAT.SetValue(TaxGroup);
                    Group.SetValue(GroupID);
                    StoreQuantities.SetValue(ID);
                }
            }

            /// <summary>
            /// Deleted is General here, so partners are exported without it.
            /// </summary>
            public class _Partner : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string Code;
                [Category("ExportValue")]
                public string Company;
                [Category("ExportValue")]
                public string Company2;
                [Category("ExportValue")]
                public string MOL;
                [Category("ExportValue")]
                public string MOL2;
                [Category("ExportValue")]
                public string City;
                [Category("ExportValue")]
                public string City2;
                [Category("ExportValue")]
                public string Address;
                [Category("ExportValue")]
                public string Address2;
                [Category("ExportValue")]
                public string Phone;
                [Category("ExportValue")]
                public string Phone2;
                [Category("ExportValue")]
                public string Fax;
                [Category("ExportValue")]
                public string eMail;
                [Category("ExportValue")]
                public string TaxNo;
                [Category("ExportValue")]
                public string Bulstat;
                [Category("ExportValue")]
                public string BankName;
                [Category("ExportValue")]
                public string BankCode;
                [Category("ExportValue")]
                public string BankAcct;
                [Category("ExportValue")]
                public string BankVATName;
                [Category("ExportValue")]
                public string BankVATCode;
                [Category("ExportValue")]
                public string BankVATAcct;
                [Category("ExportValue")]
                public string PriceGroup;
                [Category("ExportValue")]
                public string Discount;
                [Category("ExportValue")]
                public string Type;
                [Category("ExportValue")]
                public string IsVeryUsed;
                [Category("ExportValue")]
                public string UserID;
                [Category("ExportValue")]
                public string UserRealTime;
                [Category("General")]
                public string Deleted;
                [Category("ExportValue")]
                public string CardNumber;
                [Category("ExportValue")]
                public string Note1;
                [Category("ExportValue")]
                public string Note2;
                [Category("ExportValue")]
                public string PaymentDays;
                [Category("ExportValue")]
                public _Group Group;
                [Category("General")]
                public string GroupID;

                public _Partner()
                {
                    Group = new _Group("PartnersGroups");
                }

                /// <summary>
                /// Only the group needs a lookup; all other partner fields come straight from the
                /// row.
                /// </summary>
                public void Fill()
                {
                    Group.SetValue(GroupID);
                }
            }

            /// <summary>
            /// Object (store) record. The group code and name are filled from GroupID by Fill.
            /// </summary>
            public class _Object : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string Code;
                [Category("ExportValue")]
                public string Name;
                [Category("ExportValue")]
                public string Name2;
                [Category("ExportValue")]
                public string IsVeryUsed;
                [Category("General")]
                public string GroupID;
                [Category("General")]
                public string Deleted;
                [Category("ExportValue")]
                public string PriceGroup;
                [Category("ExportValue")]
                public _Group Group;

                public _Object()
                {
                    Group = new _Group("ObjectsGroups");
                }

                public void Fill()
                {
                    Group.SetValue(GroupID);
                }
            }

            /// <summary>
            /// One element per document. OperationItems holds its lines, which Fill loads by
            /// OperType and Acct.
            /// </summary>
            public class _Operation : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string OperType;
                [Category("ExportValue")]
                public string OperTypeDescription;
                [Category("ExportValue")]
                public string Acct;
                [Category("General")]
                public string PartnerID;
                [Category("ExportValue")]
                public string Partner_Code;
                [Category("General")]
                public string ObjectID;
                [Category("ExportValue")]
                public string Object_Code;
                [Category("General")]
                public string OperatorID;
                [Category("ExportValue")]
                public string Operator_Code;
                [Category("ExportValue")]
                public string Operator_Name;
                [Category("ExportValue")]
                public string Date;
                [Category("ExportValue")]
                public string Note;
                [Category("General")]
                public string UserID;
                [Category("ExportValue")]
                public string User_Code;
                [Category("ExportValue")]
                public string User_Name;
                [Category("ExportValue")]
                public string UserRealTime;
                [Category("ExportValue")]
                public string VATIncluded;
                [Category("ExportValue")]
                public __OperationItems OperationItems;

                public _Operation()
                {
                    OperationItems = new __OperationItems();
                }

                /// <summary>
                /// Codes and names are looked up again from the IDs instead of taken from the row.
                /// For OperType "7", PartnerID points into Objects, which matches the type-8 object
                /// that the export UNION put in that position. Trim on Date, UserRealTime and Note
                /// throws if those fields were left null.
                /// </summary>
                public void Fill()
                {
                    OperType = OperType.Trim();
                    OperTypeDescription = GetDataByID(OperType, GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper(), "OperationType");

                    Date = Date.Trim();
                    Partner_Code = GetDataByID(PartnerID, "Code", OperType == "7" ? "Objects" : "Partners");
                    Object_Code = GetDataByID(ObjectID, "Code", "Objects");
                    Operator_Code = GetDataByID(OperatorID, "Code", "Users");
                    Operator_Name = GetDataByID(OperatorID, "Name", "Users");
                    // Copies the configured VAT-in-price setting onto every exported document.
                    VATIncluded = whpro.config.VATPrice.ToString();

                    User_Code = GetDataByID(UserID, "Code", "Users");
                    User_Name = GetDataByID(UserID, "Name", "Users");                 
                   
                    UserRealTime = UserRealTime.Trim();
                    Note = Note.Trim();

                    // Every line of the same OperType and Acct belongs to this document. Both
                    // values are spliced unquoted, so they must be numeric.
                    string SQL =
                        "SELECT x.GoodID,Qtty,Sign,x.PriceIn,PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " +
                        OperType + " AND x.Acct = " + Acct;
                    DataTable dataTable = whpro.dbApp.ExecuteDataset(SQL).Tables[0];

                    OperationItems = (__OperationItems) FillObjStructItem(OperationItems, dataTable);
                }

                /// <summary>
                /// Gets the element type from the list's indexer property "Item", creates one item
                /// per row, sets the fields whose names match columns, runs Fill and adds the item.
                /// A column that fails to map is logged and skipped, and DoEvents keeps the UI
                /// responsive during long runs.
                /// </summary>
                private object FillObjStructItem(object listObject, DataTable dataTable)
                {
                    Type _baseObject = listObject.GetType().GetProperty("Item").PropertyType;
                    Type[] args = {};
                    ConstructorInfo cInfo = _baseObject.GetConstructor(args);

                    foreach (DataRow row in dataTable.Rows)
                    {
                        Application.DoEvents();
                        object obj = cInfo.Invoke(null);
                        foreach (DataColumn col in dataTable.Columns)
                        {
                            Application.DoEvents();
                            try
                            {
                                // Good_Code is skipped here and filled by _OperationItem.Fill from
                                // GoodID instead.
                                if (!col.ColumnName.Contains("_"))
                                {
                                    FormatData(col, obj, row);
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.RegisterMessage(this, ex.Message);
                            }
                        }
                        ((IItem) obj).Fill();
                        ((IList) listObject).Add(obj);

                    }

                    return listObject;
                }
            }

            public class __OperationItems : List<_OperationItem>
            {
            }

            /// <summary>
            /// One document line. Only the ExportValue fields appear in XML; the IDs, sign,
            /// currency and lot stay internal.
            /// </summary>
            public class _OperationItem : IItem
            {
                [Category("General")]
                public string GoodID;
                [Category("ExportValue")]
                public string Good_Code;
                [Category("ExportValue")]
                public string Qtty;
                [Category("General")]
                public string Sign;
                [Category("ExportValue")]
                public string PriceIn;
                [Category("ExportValue")]
                public string PriceOut;
                [Category("ExportValue")]
                public string VATIn;
                [Category("ExportValue")]
                public string VATOut;
                [Category("ExportValue")]
                public string Discount;
                [Category("General")]
                public string CurrencyID;
                [Category("General")]
                public string CurrencyRate;
                [Category("General")]
                public string Lot;
                [Category("General")]
                public string LotID;

                public void Fill()
                {
                    // GoodID must be numeric text; the code is read from Goods by that ID.
                    Good_Code = whpro.dbApp.ExecuteScalar("SELECT Code FROM Goods WHERE ID = ?", Convert.ToInt32(GoodID)).ToString();
                }
            }

            public class _Invoice : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string Acct;
                [Category("ExportValue")]
                public string InvoiceNumber;
                [Category("ExportValue")]
                public string OperType;
                [Category("ExportValue")]
                public string InvoiceDate;
                [Category("General")]
                public string DocumentType;
                [Category("ExportValue")]
                public string ExternalInvoiceDate;
                [Category("ExportValue")]
                public string ExternalInvoiceNumber;
                [Category("ExportValue")]
                public string PaymentType;
                [Category("ExportValue")]
                public string PaymentDescription;
                [Category("ExportValue")]
                public string Recipient;
                [Category("ExportValue")]
                public string EGN;
                [Category("ExportValue")]
                public string Provider;
                [Category("ExportValue")]
                public string TaxDate;
                [Category("ExportValue")]
                public string Reason;
                [Category("ExportValue")]
                public string Description;
                [Category("ExportValue")]
                public string Place;

                /// <summary>
                /// Adds the readable payment type name next to its ID.
                /// </summary>
                public void Fill()
                {
                    PaymentDescription = GetDataByID(PaymentType, "Name", "PaymentTypes");
                }
            }

            /// <summary>
            /// Payment record. Qtty is internal, and its value is exported as Sum, which
            /// LoadOperations later reads together with Type.
            /// </summary>
            public class _Payment : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string Acct;
                [Category("ExportValue")]
                public string OperType;
                [Category("General")]
                public string PartnerID;
                [Category("General")]
                public string Qtty;

                [Category("General")]
                public string Mode;
                [Category("General")]
                public string Sign;
                [Category("ExportValue")]
                public string Date;
                [Category("General")]
                public string UserID;
                [Category("General")]
                public string ObjectID;
                [Category("ExportValue")]
                public string UserRealTime;
                [Category("ExportValue")]
                public string Type;
                [Category("ExportValue")]
                public string Description;
                [Category("ExportValue")]
                public string TransactionNumber;
                [Category("ExportValue")]
                public string EndDate;
                [Category("ExportValue")]
                public string Sum;

                public void Fill()
                {
                    Description = GetDataByID(Type, "Name", "PaymentTypes");
                    // Copies Qtty into Sum so the amount is written under the exported name.
                    Sum = Qtty;
                }
            }

            /// <summary>
            /// Nested group reference. It is not an IItem, and only Code and Name are exported; ID
            /// and the table name have no category and are not written.
            /// </summary>
            public class _Group
            {
                [Category("ExportValue")]
                public string Code;
                [Category("ExportValue")]
                public string Name;
                public int ID;
                private string GroupTableName;

                public _Group(string groupTableName)
                {
                    GroupTableName = groupTableName;
                }

                /// <summary>
                /// The sign is dropped, matching the ABS joins in the queries: "-3" becomes ID 3.
                /// Name and Code each need their own query on the given group table.
                /// </summary>
                public void SetValue(string value)
                {
                    ID = Math.Abs(Convert.ToInt32(value));
                    Name = whpro.dbApp.ExecuteScalar("SELECT Name FROM " + GroupTableName + " WHERE ID = " + ID).ToString();
                    Code = whpro.dbApp.ExecuteScalar("SELECT Code FROM " + GroupTableName + " WHERE ID = " + ID).ToString();
                }

                /// <summary>
                /// Returns the cached ID when one is set, -1 when there is neither name nor code,
                /// and otherwise the ID of the group whose Name matches. The scalar is cast
                /// straight to int.
                /// </summary>
                public int GetValue()
                {
                    if (ID != 0) return ID;

                    if (string.IsNullOrEmpty(Name) && string.IsNullOrEmpty(Code))
                    {
                        return -1;
                    }

                    return (int)whpro.dbApp.ExecuteScalar("SELECT ID FROM " + GroupTableName + " WHERE Name = '" + (Name ?? string.Empty).Replace("'", "''") +
                                                          "'");
                }
            }

            public class __StoreQuantities : List<_StoreQuantity>
            {
                /// <summary>
                /// Adds one entry for each store object that holds the good, each filled by its own
                /// query. A good found in no store leaves the list empty.
                /// </summary>
                public void SetValue(string ID)
                {
                    DataSet dataSet = whpro.dbApp.ExecuteDataset(
                        "SELECT DISTINCT Store.ObjectID FROM Store WHERE Store.GoodID = " + ID);

                    if (dataSet.Tables[0].Rows.Count > 0)
                    {
                        foreach (DataRow row in dataSet.Tables[0].Rows)
                        {
                            _StoreQuantity item = new _StoreQuantity();
                            item.SetValue(row["ObjectID"].ToString(), ID);
                            Add(item);
                        }
                    }
                }
            }

            /// <summary>
            /// Quantity of one good in one store, written as the store's code and the amount.
            /// </summary>
            public class _StoreQuantity : IItem
            {
                [Category("ExportValue")]
                public string StoreCode;
                [Category("ExportValue")]
                public string ItemQuantity;

                /// <summary>
                /// Takes only the first matching row and formats the quantity to three decimals, so
                /// 12.5 becomes "12.500". When there is no row, both fields stay null.
                /// </summary>
                public void SetValue(string StoreID, string GoodID)
                {
                    DataSet dataSet =
                        whpro.dbApp.ExecuteDataset(
                            "SELECT TOP 1 Objects.Code, Store.Qtty FROM Objects, Store WHERE Objects.ID = Store.ObjectID AND Store.GoodID = " +
                            GoodID + " AND ObjectID = " + StoreID);

                    if (dataSet.Tables[0].Rows.Count > 0)
                    {
                        StoreCode = dataSet.Tables[0].Rows[0]["Code"].ToString();
                        ItemQuantity = Convert.ToDecimal(dataSet.Tables[0].Rows[0]["Qtty"]).ToString("0.000");
                    }
                }

                public void Fill()
                {
                }
            }

            public class _VAT
            {
                [Category("ExportValue")]
                public string Code;
                [Category("ExportValue")]
                public string Name;
                [Category("ExportValue")]
                public string Value;
                public int ID;

                /// <summary>
                /// The ID is taken without sign and looked up in the VAT nomenclature. When it is
                /// not found, Code, Name and Value stay null. Value is given two decimals, so 20
                /// becomes "20.00".
                /// </summary>
                public void SetValue(string value)
                {
                    ID = Math.Abs(Convert.ToInt32(value));

                    if (whpro.vatgroups.Find(ID) != INomenclature.SearchResultsType.FoundByID) return;

                    Code = whpro.vatgroups.VATGroup.Code;
                    Name = whpro.vatgroups.VATGroup.Name;
                    Value = whpro.vatgroups.VATGroup.VATValue.ToString("0.00");
                }

                /// <summary>
                /// Returns the cached ID, or 1 when there is neither name nor value. Otherwise it
                /// tries a lookup by name and falls back to the VAT group whose VATValue equals
                /// Value parsed as a double.
                /// </summary>
                public int GetValue()
                {
                    if (ID != 0) return ID;

                    if (string.IsNullOrEmpty(Name) && string.IsNullOrEmpty(Value))
                    {
                        return 1;
                    }

                    if (whpro.vatgroups.Find(Name) == INomenclature.SearchResultsType.FoundByID) return whpro.vatgroups.VATGroup.ID;

                    return (int)whpro.dbApp.ExecuteScalar("SELECT ID FROM VATGroups WHERE VATValue = ?", Convert.ToDouble(Value));
                }
            }

            /// <summary>
            /// Production document. Fill loads its lines into the General lists Products and
            /// Materials. On import, ParseNode fills the ExportValue lists, whose names match the
            /// XML elements.
            /// </summary>
            public class _Production : IItem
            {
                [Category("General")]
                public string ID;
                [Category("ExportValue")]
                public string OperType;
                [Category("ExportValue")]
                public string OperTypeDescription;
                [Category("ExportValue")]
                public string Acct;
                [Category("General")]
                public string PartnerID;
                [Category("General")]
                public string Partner_Code;
                [Category("General")]
                public string ObjectID;
                [Category("ExportValue")]
                public string Object_Code;
                [Category("General")]
                public string OperatorID;
                [Category("ExportValue")]
                public string Operator_Code;
                [Category("ExportValue")]
                public string Operator_Name;
                [Category("ExportValue")]
                public string Date;
                [Category("ExportValue")]
                public string Note;
                [Category("General")]
                public string SrcDocID;
                [Category("General")]
                public string UserID;
                [Category("General")]
                public string User_Code;
                [Category("ExportValue")]
                public string User_Name;
                [Category("ExportValue")]
                public string UserRealTime;
                [Category("General")]
                public string VATIncluded;
                [Category("ExportValue")]
                public __ProductionProductItems ProductionProductItems;
                [Category("General")]
                public __ProductionProductItems Products;
                [Category("ExportValue")]
                public __ProductionRawMaterialItems ProductionRawMaterialItems;
                [Category("General")]
                public __ProductionRawMaterialItems Materials;

                public _Production()
                {
                    ProductionProductItems = new __ProductionProductItems();
                    Products = new __ProductionProductItems();
                    ProductionRawMaterialItems = new __ProductionRawMaterialItems();
                    Materials = new __ProductionRawMaterialItems();
                }

                /// <summary>
                /// Product lines are read with the document's own OperType. Raw materials are read
                /// with the paired type chosen below, and both use the same Acct.
                /// </summary>
                public void Fill()
                {
                    OperType = OperType.Trim();
                    OperTypeDescription = GetDataByID(OperType, GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper(), "OperationType");

                    Date = Date.Trim();
                    Partner_Code = GetDataByID(PartnerID, "Code", "Partners");
                    Object_Code = GetDataByID(ObjectID, "Code", "Objects");
                    Operator_Code = GetDataByID(OperatorID, "Code", "Users");
                    Operator_Name = GetDataByID(OperatorID, "Name", "Users");
                    VATIncluded = whpro.config.VATPrice.ToString();
                    
                    User_Code = GetDataByID(UserID, "Code", "Users");
                    User_Name = GetDataByID(UserID, "Name", "Users");

                    UserRealTime = UserRealTime.Trim();
                    Note = Note.Trim();

                    // PriceIn and the VAT total get the aliases Price and VAT so they match the
                    // field names of the production item classes.
                    string SQL =
                        "SELECT x.GoodID,Qtty,Sign,x.PriceIn AS Price,PriceOut,x.VATIn*Qtty AS VAT,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " +
                        OperType + " AND x.Acct = " + Acct;
                    DataTable dataTable = whpro.dbApp.ExecuteDataset(SQL).Tables[0];

                    Products = (__ProductionProductItems) FillObjStructItem(Products, dataTable);

                    string ProdType = "0";
                    // Paired raw-material type: 6 gives 5, 21 gives 20, 23 gives 22 and 25 gives
                    // 24. Any other type keeps "0". For example, OperType "23" with Acct 42 reads
                    // its materials from type 22, Acct 42.
                    switch (OperType)
                    {
                        case "6":
                            ProdType = "5";
                            break;
                        case "21":
                            ProdType = "20";
                            break;
                        case "23":
                            ProdType = "22";
                            break;
                        case "25":
                            ProdType = "24";
                            break;
                    }

                    SQL =
                        "SELECT x.GoodID,Qtty,Sign,x.PriceIn AS Price ,PriceOut,x.VATIn*Qtty AS VAT,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " +
                        ProdType + " AND x.Acct = " + Acct;
                    dataTable = whpro.dbApp.ExecuteDataset(SQL).Tables[0];

                    Materials = (__ProductionRawMaterialItems) FillObjStructItem(Materials, dataTable);
                }

                /// <summary>
                /// Unlike the operation version, this one does not skip columns containing "_", so
                /// Good_Code is set directly from the query.
                /// </summary>
                private object FillObjStructItem(object listObject, DataTable dataTable)
                {
                    Type _baseObject = listObject.GetType().GetProperty("Item").PropertyType;
                    Type[] args = {};
                    ConstructorInfo cInfo = _baseObject.GetConstructor(args);

                    foreach (DataRow row in dataTable.Rows)
                    {
                        Application.DoEvents();
                        object obj = cInfo.Invoke(null);
                        foreach (DataColumn col in dataTable.Columns)
                        {
                            Application.DoEvents();
                            try
                            {
                                FormatData(col, obj, row);
                            }
                            catch (Exception ex)
                            {
                                Logger.RegisterMessage(this, ex.Message);
                            }
                        }
                        ((IItem) obj).Fill();
                        ((IList) listObject).Add(obj);
                    }

                    return listObject;
                }
            }

            public class __ProductionProductItems : List<_ProductionProductItem>
            {
            }

            /// <summary>
            /// Product line. OperType defaults to "23", and LoadXML changes it to "21" for type-21
            /// productions.
            /// </summary>
            public class _ProductionProductItem : IItem
            {
                [Category("ExportValue")]
                public string Good_Code;
                [Category("ExportValue")]
                public string Qtty;
                [Category("ExportValue")]
                public string Price;
                [Category("ExportValue")]
                public string VAT;
                [Category("General")]
                public string OperType;

                public void Fill()
                {
                }

                public _ProductionProductItem()
                {
                    OperType = 23.ToString();
                }
            }

            public class __ProductionRawMaterialItems : List<_ProductionRawMaterialItem>
            {
            }

            /// <summary>
            /// Raw-material line. OperType defaults to "22", and LoadXML changes it to "20" for
            /// type-21 productions.
            /// </summary>
            public class _ProductionRawMaterialItem : IItem
            {
                [Category("ExportValue")]
                public string Good_Code;
                [Category("ExportValue")]
                public string Qtty;
                [Category("General")]
                public string Price;
                [Category("General")]
                public string VAT;
                [Category("General")]
                public string OperType;

                public void Fill()
                {
                }

                public _ProductionRawMaterialItem()
                {
                    OperType = 22.ToString();
                }
            }

            #endregion

            /// <summary>
            /// Stores the file and object kind, and refreshes the shared static whpro.
            /// </summary>
            public ExImStruct(FileTypes FileTypes, MITables ObjectType)
            {
                filetype = FileTypes;
                objectType = ObjectType;
                whpro = JalreTia.GlobalData.WHPro;
            }

            #region FillStruct

            /// <summary>
            /// For XML Operations and Productions, the given table is replaced by a header query
            /// that returns one row per document, since Fill loads the lines itself. It uses the
            /// static dates, docList and alternativeCondition set by WhObject. In every other case
            /// the caller's table is used as it is.
            /// </summary>
            public void FillStruct(DataTable dataTable)
            {
                DataTable = dataTable;

                if (filetype == FileTypes.Xml && objectType == MITables.Operations)
                {
                    String SQL =
                        "SELECT DISTINCT x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,Note,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name " +
                        "FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType IN (" + docList + ") AND x.OperType <> 7 AND x.Date BETWEEN ? AND ?" + alternativeCondition +
                        " UNION " +
                        "SELECT DISTINCT x.OperType,x.Acct,(SELECT TOP 1 ObjectID FROM Operations WHERE Operations.Acct = x.Acct AND OperType = 8) AS PartnerID,ObjectID,OperatorID,Date,Note,x.UserID,Date AS UserRealTime, (SELECT TOP 1 Code FROM Objects, Operations WHERE Operations.Acct = x.Acct AND OperType = 8 AND ObjectID = Objects.ID) AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name " +
                        "FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType = 7 AND x.Date BETWEEN ? AND ?" + alternativeCondition;

                    // This UNION has four ? placeholders, so it is given the date range twice.
                    this.DataTable = whpro.dbApp.ExecuteDataset(SQL, startDate, endDate, startDate, endDate).Tables[0];
                }

                if (filetype == FileTypes.Xml && objectType == MITables.Productions)
                {
                    // This query has two placeholders, so only one start and end pair is passed.
                    DataTable = whpro.dbApp.ExecuteDataset(
                        "SELECT DISTINCT x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name " +
                        "FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType IN (" +
                        docList + ") AND x.Date BETWEEN ? AND ?",
                        startDate, endDate).Tables[0];
                }

                // Documents are held in the Invoices field, because no field is named Documents.
                FillObjStruct(objectType == MITables.Documents ? "Invoices" : objectType.ToString());
            }

            #endregion

            #region Build Datatable

            /// <summary>
            /// Adds integer key columns that an imported file lacks. LoadProductions writes
            /// row["GoodID"] and FormatDataLoad fills these columns, so both need them. If no load
            /// has set DataTableLoad yet, the first Columns access throws.
            /// </summary>
            public void BuildDatatable()
            {
                if (!DataTableLoad.Columns.Contains("GroupID"))
                    DataTableLoad.Columns.Add("GroupID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("TaxGroup"))
                    DataTableLoad.Columns.Add("TaxGroup", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("GoodID"))
                    DataTableLoad.Columns.Add("GoodID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("PartnerID"))
                    DataTableLoad.Columns.Add("PartnerID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("ObjectID"))
                    DataTableLoad.Columns.Add("ObjectID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("OperatorID"))
                    DataTableLoad.Columns.Add("OperatorID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("UserID"))
                    DataTableLoad.Columns.Add("UserID", typeof (Int32));
                if (!DataTableLoad.Columns.Contains("CurrencyID"))
                    DataTableLoad.Columns.Add("CurrencyID", typeof (Int32));
            }

            #endregion

            #region FillObjStruct

            /// <summary>
            /// listObject arrives as the field name. A new list replaces whatever the field held,
            /// one item is built per DataTable row, and the list is stored back into the field by
            /// reflection. A failed field or constructor lookup is rethrown to the caller.
            /// </summary>
            private void FillObjStruct(object listObject)
            {
                Type _baseType;
                string strObjName = listObject.ToString();
                Type[] args = {};
                ConstructorInfo cInfo;

                try
                {
                    _baseType = GetType().GetField(strObjName).FieldType;
                    cInfo = _baseType.GetConstructor(args);
                    listObject = cInfo.Invoke(null);

                    _baseType = listObject.GetType().GetProperty("Item").PropertyType;
                    cInfo = _baseType.GetConstructor(args);

                    foreach (DataRow row in DataTable.Rows)
                    {
                        Application.DoEvents();
                        object obj = cInfo.Invoke(null);
                        foreach (DataColumn col in DataTable.Columns)
                        {
                            Application.DoEvents();
                            try
                            {
                                if (!col.ColumnName.Contains("_")) // all properties that contains '_' must be skipped
                                {
                                    FormatData(col, obj, row);
                                }
                            }
                            catch (System.Exception ex)
                            {
                                Logger.RegisterMessage(this, ex.Message);
                            }
                        }
                        ((IItem) obj).Fill();
                        ((IList) listObject).Add(obj);

                    }

                    GetType().GetField(strObjName).SetValue(this, listObject);
                }
                catch
                {
                    throw;
                }
            }

            /// <summary>
            /// Doubles become six-decimal text in the current culture's format, so 3.5 becomes
            /// "3.500000", and dates become "yyyy-MM-dd HH:mm:ss". Everything else is trimmed text.
            /// A column with no matching field, or a DBNull in a typed column, throws and is
            /// swallowed, and that field is left unset.
            /// </summary>
            private static void FormatData(DataColumn column, object obj, DataRow row)
            {
                try
                {
                    if (column.DataType == typeof (double))
                        obj.GetType().GetField(column.ColumnName).SetValue(obj,
                                                                           ((double) row[column.ColumnName]).ToString(
                                                                               "0.000000"));
                    else if (column.DataType == typeof (DateTime))
                        obj.GetType().GetField(column.ColumnName).SetValue(obj,
                                                                           ((System.DateTime) row[column.ColumnName])
                                                                               .ToString("yyyy-MM-dd HH:mm:ss"));
                    else
                        obj.GetType().GetField(column.ColumnName).SetValue(obj, row[column.ColumnName].ToString().Trim());
                }
                catch
                {
                }
            }

            /// <summary>
            /// ID is spliced unquoted, so it must be numeric. A null or empty ID produces an
            /// invalid query.
            /// </summary>
            private static string GetDataByID(string ID, string Field, string Table)
            {
                return
                    whpro.dbApp.ExecuteScalar("SELECT " + Field + " FROM " + Table + " WHERE ID = " + ID).
                        ToString();
            }

            #endregion

            #region Write Data

            public void Write()
            {
                switch (filetype)
                {
                    case FileTypes.Xml:
                        WriteToXML();
                        break;
                    case FileTypes.Csv:
                        WriteToCSV();
                        break;
                    case FileTypes.Dbase:
                        WriteToDBF();
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }

            /// <summary>
            /// Writes to &lt;objectType&gt;.xml, so Documents goes to Documents.xml although the
            /// items come from the Invoices field. GetMember returns that field's FieldInfo, which
            /// WriteObjToXML walks recursively.
            /// </summary>
            public void WriteToXML()
            {
                XmlWriterSettings xmlSettings = new XmlWriterSettings();
                xmlSettings.Encoding = Encoding.UTF8;
                xmlSettings.Indent = true;
                xmlSettings.IndentChars = "\t";
                string sourcePath = Path.Combine(FolderToWrite, objectType + ".xml");

                xmlWriter = XmlWriter.Create(sourcePath, xmlSettings);
                WriteObjToXML(GetType().GetMember(objectType == MITables.Documents ? "Invoices" : objectType.ToString()).GetValue(0), this);
                xmlWriter.Flush();
                xmlWriter.Close();
            }

            /// <summary>
            /// Path.Combine with an empty second part yields FolderToWrite itself. The table is
            /// given the object type's name before it is passed to the parser.
            /// </summary>
            public void WriteToDBF()
            {
                string sourcePath = Path.Combine(FolderToWrite, "");
                DataTable.TableName = objectType.ToString();

                DBFParser.Save(DataTable, sourcePath);
            }

            /// <summary>
            /// Writes the table as it stands after the export removed its columns, to
            /// &lt;objectType&gt;.csv.
            /// </summary>
            public void WriteToCSV()
            {
                string sourcePath = Path.Combine(FolderToWrite, objectType + ".csv");

                using (CsvWriter writer = new CsvWriter())
                {
                    writer.WriteCsv(DataTable, sourcePath);
                }
            }

            /// <summary>
            /// baseObject is either the FieldInfo of a parent field or a list item itself, and the
            /// failed cast tells the two apart. For example, Goods is written as
            /// &lt;Goods&gt;&lt;Good&gt;&lt;Code&gt;…&lt;/Code&gt;&lt;VAT&gt;&lt;Code&gt;…&lt;/Code&gt;&lt;/VAT&gt;…&lt;/Good&gt;&lt;/Goods&gt;.
            /// Structures recurse over their fields, and leaves are written only when their
            /// category is ExportValue.
            /// </summary>
            private void WriteObjToXML(object baseObject, object parentObject)
            {
                Type _baseType;
                try
                {
                    _baseType = ((FieldInfo) baseObject).FieldType;
                }
                catch (Exception)
                {
                    _baseType = baseObject.GetType();
                }

                object obj;
                if (IsMyType(_baseType))
                {
                    try
                    {
                        if (IsMyTypeList(_baseType))
                        {
                            try
                            {
                                baseObject =
                                    parentObject.GetType().GetField(((FieldInfo) baseObject).Name).GetValue(
                                        parentObject);
                                // An empty list returns before its start tag is written, so no
                                // empty wrapper element appears.
                                if (((IList) baseObject).Count < 1) return;
                            }
                            catch (Exception)
                            {
                            }

                            xmlWriter.WriteStartElement(_baseType.Name.Trim('_'));
                            foreach (object item in (IList) baseObject)
                            {
                                obj = item;
                                Application.DoEvents();
                                WriteObjToXML(obj, baseObject);
                            }
                            xmlWriter.WriteEndElement();
                        }
                        else
                        {
                            // Element names come from the type, not the field: a _VAT field is
                            // written as <VAT>.
                            xmlWriter.WriteStartElement(_baseType.Name.Trim('_'));
                            try
                            {
                                baseObject =
                                    parentObject.GetType().GetField(((FieldInfo) baseObject).Name).GetValue(
                                        parentObject);
                            }
                            catch (Exception)
                            {
                            }

                            // Recurses over every public field. Leaves without the ExportValue
                            // category are filtered out at the next level down.
                            foreach (FieldInfo item in _baseType.GetFields())
                            {
                                obj = item;
                                Application.DoEvents();
                                WriteObjToXML(obj, baseObject);
                            }
                            xmlWriter.WriteEndElement();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
                else
                {
                    try
                    {
                        System.Attribute attr = System.Attribute.GetCustomAttribute(((FieldInfo) baseObject),
                                                                                    typeof (CategoryAttribute));

                        if (attr != null && ((CategoryAttribute) attr).Category == "ExportValue")
                        {
                            String member = ((FieldInfo) baseObject).Name;
                            // A null value throws here and is logged, so that element is left out.
                            String elementValue = ((FieldInfo) baseObject).GetValue(parentObject).ToString();
                            xmlWriter.WriteElementString(member, elementValue.Trim()); // writing element values in XML file
                            xmlWriter.Flush();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
            }

            #endregion

            #region Load

            /// <summary>
            /// An unrecognised file type loads nothing, but BuildDatatable still runs on the
            /// existing DataTableLoad.
            /// </summary>
            public void Load()
            {
                switch (filetype)
                {
                    case FileTypes.Xml:
                        LoadXML();
                        break;
                    case FileTypes.Csv:
                        LoadCSV();
                        break;
                    case FileTypes.Dbase:
                        LoadDBF();
                        break;
                }

                BuildDatatable();
            }

            #endregion

            #region ProcessDataTable

            /// <summary>
            /// Replays loaded rows for each supported kind. Payments and any other kind do nothing
            /// here, and payment data is used only inside LoadOperations.
            /// </summary>
            public void ProcessDataTable()
            {
                switch (objectType)
                {
                    case MITables.Goods:
                        LoadGoods();
                        break;
                    case MITables.Partners:
                        LoadPartners();
                        break;
                    case MITables.Objects:
                        LoadObjects();
                        break;
                    case MITables.Operations:
                        LoadOperations();
                        break;
                    case MITables.Payments:
                        break;
                    case MITables.Productions:
                        LoadProductions();
                        break;
                }
            }

            /// <summary>
            /// An existing partner (found by Code) is updated only from non-empty columns;
            /// otherwise a new one is added, with " " for blank text and fixed defaults. Upper-case
            /// names still find mixed-case columns, because DataTable column lookup falls back to a
            /// case-insensitive match. A column that is absent throws.
            /// </summary>
            private void LoadPartners()
            {
                DataTable dataTable = DataTableLoad;

                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    Application.DoEvents();

                    DataRow row = dataTable.Rows[i];
                    TPartner item = new TPartner();

                    int id = 0;

                    // GetValue returns "0" when no partner has the code, which sends the row to
                    // the add branch.
                    if (int.TryParse(GetValue("ID", "Code", "'" + row["Code"].ToString().Replace("'", "''") + "'", "partners").ToString(), out id) && id != 0)
                    {
                        whpro.partners.Find(id);
                        item = whpro.partners.Partner;

                        if (!string.IsNullOrEmpty(row["CODE"].ToString())) item.Code = row["CODE"].ToString();
                        if (!string.IsNullOrEmpty(row["COMPANY"].ToString())) item.Company = row["COMPANY"].ToString();
                        if (!string.IsNullOrEmpty(row["BULSTAT"].ToString())) item.Bulstat = row["BULSTAT"].ToString();
                        if (!string.IsNullOrEmpty(row["ADDRESS"].ToString())) item.Address = row["ADDRESS"].ToString();
                        if (!string.IsNullOrEmpty(row["PHONE"].ToString())) item.Phone = row["PHONE"].ToString();
                        if (!string.IsNullOrEmpty(row["FAX"].ToString())) item.Fax = row["FAX"].ToString();
                        if (!string.IsNullOrEmpty(row["EMAIL"].ToString())) item.email = row["EMAIL"].ToString();
                        if (!string.IsNullOrEmpty(row["TAXNO"].ToString())) item.TaxNo = row["TAXNO"].ToString();
                        if (!string.IsNullOrEmpty(row["MOL"].ToString())) item.MOL = row["MOL"].ToString();
                        if (!string.IsNullOrEmpty(row["CITY"].ToString())) item.City = row["CITY"].ToString();
                        if (!string.IsNullOrEmpty(row["ADDRESS2"].ToString()))
                            item.DisplayAddress = row["ADDRESS2"].ToString();
                        if (!string.IsNullOrEmpty(row["COMPANY2"].ToString()))
                            item.DisplayCompany = row["COMPANY2"].ToString();
                        if (!string.IsNullOrEmpty(row["CITY2"].ToString())) item.DisplayCity = row["CITY2"].ToString();
                        if (!string.IsNullOrEmpty(row["PHONE2"].ToString())) item.DisplayPhone = row["PHONE2"].ToString();
                        if (!string.IsNullOrEmpty(row["MOL2"].ToString())) item.DisplayMOL = row["MOL2"].ToString();
                        if (!string.IsNullOrEmpty(row["PRICEGROUP"].ToString()))
                            item.PriceGroup = (GoodPriceGroup) Convert.ToInt32(row["PRICEGROUP"]);
                        if (!string.IsNullOrEmpty(row["DISCOUNT"].ToString()))
                            item.Discount = Convert.ToDouble(row["DISCOUNT"]);
                        if (!string.IsNullOrEmpty(row["BANKACCT"].ToString())) item.BankAcct = row["BANKACCT"].ToString();
                        if (!string.IsNullOrEmpty(row["BANKCODE"].ToString())) item.BankCode = row["BANKCODE"].ToString();
                        if (!string.IsNullOrEmpty(row["BANKNAME"].ToString())) item.BankName = row["BANKNAME"].ToString();
                        if (!string.IsNullOrEmpty(row["BANKVATACCT"].ToString()))
                            item.BankVATAcct = row["BANKVATACCT"].ToString();
                        if (!string.IsNullOrEmpty(row["TYPE"].ToString())) item.Type = (PartnerType) Convert.ToInt32(row["TYPE"]);
                        if (!string.IsNullOrEmpty(row["NOTE1"].ToString())) item.Note1 = row["NOTE1"].ToString();
                        if (!string.IsNullOrEmpty(row["NOTE2"].ToString())) item.Note2 = row["NOTE2"].ToString();

                        if (!string.IsNullOrEmpty(row["ISVERYUSED"].ToString()))
                            item.IsVeryUsed = row["ISVERYUSED"].ToString() == "1";
                        if (!string.IsNullOrEmpty(row["DELETED"].ToString())) item.Disabled = row["DELETED"].ToString() == "1";

                        if (!string.IsNullOrEmpty(row["CARDNUMBER"].ToString()))
                            item.CardNumber = row["CARDNUMBER"].ToString();

                        if (!string.IsNullOrEmpty(row["PAYMENTDAYS"].ToString()))
                            item.PaymentDays = Convert.ToInt32(row["PAYMENTDAYS"]);

                        // The edited item is assigned back before Edit, which saves whichever
                        // Partner is current.
                        GlobalData.WHPro.partners.Partner = item;

                        if (!GlobalData.WHPro.partners.Edit())
                        {
                            // error
                        }
                    }
                    else
                    {
                        // A blank field becomes a single space rather than an empty string, for
                        // every text field of a new partner.
                        if (!string.IsNullOrEmpty(row["CODE"].ToString())) item.Code = row["CODE"].ToString();
                        else
                        {
                            item.Code = " ";
                        }
                        if (!string.IsNullOrEmpty(row["COMPANY"].ToString())) item.Company = row["COMPANY"].ToString();
                        else
                        {
                            item.Company = " ";
                        }
                        if (!string.IsNullOrEmpty(row["BULSTAT"].ToString())) item.Bulstat = row["BULSTAT"].ToString();
                        else
                        {
                            item.Bulstat = " ";
                        }
                        if (!string.IsNullOrEmpty(row["ADDRESS"].ToString())) item.Address = row["ADDRESS"].ToString();
                        else
                        {
                            item.Address = " ";
                        }
                        if (!string.IsNullOrEmpty(row["PHONE"].ToString())) item.Phone = row["PHONE"].ToString();
                        else
                        {
                            item.Phone = " ";
                        }
                        if (!string.IsNullOrEmpty(row["FAX"].ToString())) item.Fax = row["FAX"].ToString();
                        else
                        {
                            item.Fax = " ";
                        }
                        if (!string.IsNullOrEmpty(row["EMAIL"].ToString())) item.email = row["EMAIL"].ToString();
                        else
                        {
                            item.email = " ";
                        }
                        if (!string.IsNullOrEmpty(row["TAXNO"].ToString())) item.TaxNo = row["TAXNO"].ToString();
                        else
                        {
                            item.TaxNo = " ";
                        }
                        if (!string.IsNullOrEmpty(row["MOL"].ToString())) item.MOL = row["MOL"].ToString();
                        else
                        {
                            item.MOL = " ";
                        }
                        if (!string.IsNullOrEmpty(row["CITY"].ToString())) item.City = row["CITY"].ToString();
                        else
                        {
                            item.City = " ";
                        }
                        if (!string.IsNullOrEmpty(row["ADDRESS2"].ToString()))
                            item.DisplayAddress = row["ADDRESS2"].ToString();
                        else
                        {
                            item.DisplayAddress = " ";
                        }
                        if (!string.IsNullOrEmpty(row["COMPANY2"].ToString()))
                            item.DisplayCompany = row["COMPANY2"].ToString();
                        else
                        {
                            item.DisplayCompany = " ";
                        }
                        if (!string.IsNullOrEmpty(row["CITY2"].ToString())) item.DisplayCity = row["CITY2"].ToString();
                        else
                        {
                            item.DisplayCity = " ";
                        }
                        if (!string.IsNullOrEmpty(row["PHONE2"].ToString())) item.DisplayPhone = row["PHONE2"].ToString();
                        else
                        {
                            item.DisplayPhone = " ";
                        }
                        if (!string.IsNullOrEmpty(row["MOL2"].ToString())) item.DisplayMOL = row["MOL2"].ToString();
                        else
                        {
                            item.DisplayMOL = " ";
                        }
                        // Both branches set -1, so an imported partner gets group -1 whatever
                        // GROUP_CODE holds.
                        if (!string.IsNullOrEmpty(row["GROUP_CODE"].ToString())) item.GroupID = -1;
                        else
                        {
                            item.GroupID = -1;
                        }
                        // Defaults for a new partner: price group __1, discount 0, type Client,
                        // often-used true, not disabled and 0 payment days.
                        if (!string.IsNullOrEmpty(row["PRICEGROUP"].ToString()))
                            item.PriceGroup = (GoodPriceGroup) Convert.ToInt32(row["PRICEGROUP"]);
                        else
                            item.PriceGroup = GoodPriceGroup.__1;
                        if (!string.IsNullOrEmpty(row["DISCOUNT"].ToString()))
                            item.Discount = Convert.ToDouble(row["DISCOUNT"]);
                        else
                            item.Discount = 0;
                        if (!string.IsNullOrEmpty(row["BANKACCT"].ToString())) item.BankAcct = row["BANKACCT"].ToString();
                        else
                        {
                            item.BankAcct = " ";
                        }
                        if (!string.IsNullOrEmpty(row["BANKCODE"].ToString())) item.BankCode = row["BANKCODE"].ToString();
                        else
                        {
                            item.BankCode = " ";
                        }
                        if (!string.IsNullOrEmpty(row["BANKNAME"].ToString())) item.BankName = row["BANKNAME"].ToString();
                        else
                        {
                            item.BankName = " ";
                        }
                        if (!string.IsNullOrEmpty(row["BANKVATACCT"].ToString()))
                            item.BankVATAcct = row["BANKVATACCT"].ToString();
                        else
                        {
                            item.BankVATAcct = " ";
                        }
                        if (!string.IsNullOrEmpty(row["TYPE"].ToString())) item.Type = (PartnerType) Convert.ToInt32(row["TYPE"]);
                        else
                            item.Type = PartnerType.Client;
                        if (!string.IsNullOrEmpty(row["NOTE1"].ToString())) item.Note1 = row["NOTE1"].ToString();
                        else
                        {
                            item.Note1 = " ";
                        }
                        if (!string.IsNullOrEmpty(row["NOTE2"].ToString())) item.Note2 = row["NOTE2"].ToString();
                        else
                        {
                            item.Note2 = " ";
                        }
                        if (!string.IsNullOrEmpty(row["ISVERYUSED"].ToString()))
                            item.IsVeryUsed = row["ISVERYUSED"].ToString() == "1";
                        else
                            item.IsVeryUsed = true;
                        if (!string.IsNullOrEmpty(row["DELETED"].ToString())) item.Disabled = row["DELETED"].ToString() == "1";
                        else
                            item.Disabled = false;
                        if (!string.IsNullOrEmpty(row["CARDNUMBER"].ToString()))
                            item.CardNumber = row["CARDNUMBER"].ToString();
                        else
                        {
                            item.CardNumber = " ";
                        }
                        if (!string.IsNullOrEmpty(row["PAYMENTDAYS"].ToString()))
                            item.PaymentDays = Convert.ToInt32(row["PAYMENTDAYS"]);
                        else
                            item.PaymentDays = 0;

                        GlobalData.WHPro.partners.Partner = item;

                        if (!GlobalData.WHPro.partners.Add())
                        {
                            // error
                        }
                    }
                }
            }

            /// <summary>
            /// Same update-or-add pattern as LoadPartners, applied to objects: matched by Code,
            /// updated from non-empty columns, or added with " " blanks, group -1, price group __1,
            /// often-used true and not disabled.
            /// </summary>
            private void LoadObjects()
            {
                DataTable dataTable = DataTableLoad;

                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    Application.DoEvents();

                    DataRow row = dataTable.Rows[i];
                    TObject item = new TObject();

                    int id = 0;

                    if (int.TryParse(GetValue("ID", "Code", "'" + row["Code"].ToString().Replace("'", "''") + "'", "objects").ToString(), out id) && id != 0)
                    {
                        whpro.objects.Find(id);
                        item = whpro.objects.Object;

                        if (!string.IsNullOrEmpty(row["CODE"].ToString())) item.Code = row["CODE"].ToString();
                        if (!string.IsNullOrEmpty(row["NAME"].ToString())) item.Name = row["NAME"].ToString();
                        if (!string.IsNullOrEmpty(row["NAME2"].ToString())) item.DisplayName = row["NAME2"].ToString();
                        if (!string.IsNullOrEmpty(row["PRICEGROUP"].ToString()))
                            item.PriceGroup = (GoodPriceGroup) Convert.ToInt32(row["PRICEGROUP"]);
                        if (!string.IsNullOrEmpty(row["ISVERYUSED"].ToString()))
                            item.IsVeryUsed = row["ISVERYUSED"].ToString() == "1";
                        if (!string.IsNullOrEmpty(row["DELETED"].ToString())) item.Disabled = row["DELETED"].ToString() == "1";

                        GlobalData.WHPro.objects.Object = item;

                        if (!GlobalData.WHPro.objects.Edit())
                        {
                            // error
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(row["CODE"].ToString())) item.Code = row["CODE"].ToString();
                        else
                        {
                            item.Code = " ";
                        }
                        if (!string.IsNullOrEmpty(row["NAME"].ToString())) item.Name = row["NAME"].ToString();
                        else
                        {
                            item.Name = " ";
                        }
                        if (!string.IsNullOrEmpty(row["NAME2"].ToString())) item.DisplayName = row["NAME2"].ToString();
                        else
                        {
                            item.DisplayName = " ";
                        }
                        if (!string.IsNullOrEmpty(row["GROUP_CODE"].ToString())) item.GroupID = -1;
                        else
                        {
                            item.GroupID = -1;
                        }
                        if (!string.IsNullOrEmpty(row["PRICEGROUP"].ToString()))
                            item.PriceGroup = (GoodPriceGroup) Convert.ToInt32(row["PRICEGROUP"]);
                        else
                            item.PriceGroup = GoodPriceGroup.__1;
                        if (!string.IsNullOrEmpty(row["ISVERYUSED"].ToString()))
                            item.IsVeryUsed = row["ISVERYUSED"].ToString() == "1";
                        else
                            item.IsVeryUsed = true;
                        if (!string.IsNullOrEmpty(row["DELETED"].ToString())) item.Disabled = row["DELETED"].ToString() == "1";
                        else
                            item.Disabled = false;

                        GlobalData.WHPro.objects.Object = item;

                        if (!GlobalData.WHPro.objects.Add())
                        {
                            // error
                        }
                    }
                }
            }

            /// <summary>
            /// Rows are copied, sorted by OperType and Acct, and filtered. Each run of consecutive
            /// rows with the same pair becomes one document, built line by line and saved when the
            /// pair changes or the rows end. Sales also receive the matching imported payments
            /// before they are saved.
            /// </summary>
            private void LoadOperations()
            {
                Application.DoEvents();
                WarehouseProOperation Document = null;

                // The filter requires Acct > 0, so the first row never matches oldAcct = 0 and
                // always starts a document.
                MIOperation oldOperType = MIOperation.MaterialsPurchase;
                int oldAcct = 0;

                DataTable dataTable = DataTableLoad.Copy();
                dataTable.DefaultView.Sort = "OperType, Acct";

                // Configured culture with "en" as the default, shortened to two upper-case
                // letters, for example "EN". It names the OperationType column used in notes.
                string Culture = GlobalData.GetApplicationProperty("Culture", "en").ToUpper().Substring(0, 2);

                // Drops rows with a non-positive Acct or OperType or an empty Good_Code. ToTable
                // then materialises the sorted, filtered view.
                dataTable.DefaultView.RowFilter = "Convert(Acct, System.Int32) > 0 AND " +
                                                  "Convert(OperType, System.Int32) > 0 And " +
                                                  "Len(Good_Code) > 0";
                dataTable = dataTable.DefaultView.ToTable();

                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    Application.DoEvents();

                    DataRow row = dataTable.Rows[i];

                    MIOperation operType = (MIOperation) Convert.ToInt32(row["OperType"].ToString());
                    int acct = Convert.ToInt32(row["Acct"].ToString());

                    // Selects the partner by Partner_Code. When the lookup does not report
                    // FoundByID, the partner with ID 1 is selected instead.
                    if (whpro.partners.Find(Convert.ToInt32(
                        GetValue("ID", "Code", "'" + row["Partner_Code"].ToString().Replace("'", "''") + "'", "partners"))) !=
                        INomenclature.SearchResultsType.FoundByID)
                        whpro.partners.Find(1);

                    // The same code is also looked up among objects, because transfer rows carry
                    // an object code in Partner_Code. Object 1 is the fallback.
                    if (whpro.objects.Find(Convert.ToInt32(
                        GetValue("ID", "Code", "'" + row["Partner_Code"].ToString().Replace("'", "''") + "'", "objects"))) !=
                        INomenclature.SearchResultsType.FoundByID)
                        whpro.objects.Find(1);

                    // Taken before the Object_Code lookup below selects another current object; it
                    // is used as the transfer's counterpart.
                    TObject partner = whpro.objects.Object;

                    if (
                        whpro.objects.Find(Convert.ToInt32(
                            GetValue("ID", "Code", "'" + row["Object_Code"].ToString().Replace("'", "''") + "'", "objects"))) !=
                        INomenclature.SearchResultsType.FoundByID)
                        whpro.objects.Find(1);

                    // A good code that matches nothing gives "0", which parses as 0; a value that
                    // fails to parse falls back to 1.
                    int good = 1;
                    if (!int.TryParse(GetValue("ID", "Code", "'" + row["Good_Code"].ToString().Replace("'", "''") + "'", "goods").ToString(), out good))
                        good = 1;

                    // Both start from PriceOut. price is then replaced for each type below, while
                    // unitPrice keeps PriceOut.
                    double price = Convert.ToDouble(row["PriceOut"].ToString());
                    double unitPrice = Convert.ToDouble(row["PriceOut"].ToString());

                    double quantity = Convert.ToDouble(row["Qtty"].ToString());
                    double discount = Convert.ToDouble(row["Discount"].ToString());

                    // A new (OperType, Acct) pair closes the previous document before the current
                    // row is handled.
                    if (oldAcct != acct || oldOperType != operType)
                    {
                        if (Document != null)
                        {
                            
                            // Payments with the same Acct and OperType text as the closing sale
                            // are added to it. The Payments list is filled only by an XML import.
                            if (oldOperType == MIOperation.Sale)
                            {                                
                                if (Payments != null)
                                {
                                    List<_Payment> items = Payments.FindAll(item => (item.Acct == oldAcct.ToString() && item.OperType == ((int) oldOperType).ToString()));

                                    foreach (_Payment item in items)
                                    {                                        
                                        
                                        ((WarehouseProOperation) ((SaleOperation) Document)).Payment((TPaymentType) (byte) Convert.ToInt32(item.Type), Convert.ToDouble(item.Sum));
                                    }
                                }                                
                            }
                            

                            
                            // Clear and setting Document to null mean that later rows of a skipped
                            // document find no Document and are ignored.
                            Document.Save();
                            Document.Clear();
                            Document = null;

                        }

                        // Updated before the existence check, so the remaining rows of an existing
                        // document are still treated as the same group.
                        oldAcct = acct;
                        oldOperType = operType;

                        //проверка дали операция със съответния номер и поредност съществува                        
                        if (OperationExist((int) operType, acct))
                        {
                            continue;
                        }

                        // Documents are created for MaterialsReceipt, Sale, Losses, Inventory,
                        // Transfer, AssemblySale and Order. Other listed types leave Document
                        // null, so their rows are skipped, and any value not listed throws.
                        switch (operType)
                        {
                            case MIOperation.MaterialsPurchase:
                                price = Convert.ToDouble(row["PriceOut"]);
                                break;
                            case MIOperation.MaterialsReceipt:
                                price = Convert.ToDouble(row["PriceIn"]);
                                Document = new DeliveryOperation(whpro);
                                ((DeliveryOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.Sale:
                                price = Convert.ToDouble(row["PriceOut"]);
                                Document = new SaleOperation(whpro);
                                ((SaleOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.Losses:
                                price = Convert.ToDouble(row["PriceOut"]);
                                Document = new WasteOperation(whpro);
                                ((WasteOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.Inventory:
                                price = Convert.ToDouble(row["PriceOut"]);
                                Document = new RevisionOperation(whpro);
                                ((RevisionOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.StoreInitialization:
                                break;
                            case MIOperation.MaterialsReceipt_Processing:
                                break;
                            case MIOperation.Transfer:
                                Document = new TransferOperation(whpro);
                                ((TransferOperation) Document).Init(partner, whpro.objects.Object);
                                break;
                            case MIOperation.AssemblyMaterials:
                                break;
                            case MIOperation.Production:
                                break;
                            case MIOperation.AssemblySale:
                                Document = new WriteOffOperation(whpro);
                                ((WriteOffOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.Received:
                                break;
                            case MIOperation.Given:
                                break;
                            case MIOperation.Cash:
                                break;
                            case MIOperation.СreditCard:
                                break;
                            case MIOperation.BankTransfer:
                                break;
                            case MIOperation.Voucher:
                                break;
                            case MIOperation.Investment:
                                break;
                            case MIOperation.Order:
                                Document = new OrderOperation(whpro);
                                ((OrderOperation) Document).Init(whpro.partners.Partner, whpro.objects.Object);
                                break;
                            case MIOperation.ConsumtionExpenditure_Processing:
                                break;
                            case MIOperation.ReceiptInitial:
                                break;
                            case MIOperation.RecieptInitialMaterials:
                                break;
                            case MIOperation.ProductionInitial:
                                break;
                            case MIOperation.RecieptFinalMaterials:
                                break;
                            case MIOperation.ProductionFinal:
                                break;
                            case MIOperation.LossesFinalMaterials:
                                break;
                            case MIOperation.LossesFinalProduction:
                                break;

                            case MIOperation.Monetary:
                                break;
                            case MIOperation.Bonus:
                                break;
                            case MIOperation.DebtIn:
                                break;
                            case MIOperation.DebtOut:
                                break;
                            case MIOperation.SaleWithSecondDocument:
                                break;
                            case MIOperation.BillInitialization:
                                break;
                            case MIOperation.Return:
                                break;


                            case MIOperation.ReverseFlow:
                                break;
                            case MIOperation.Arrival:
                                break;
                            case MIOperation.ReverseFlow2:
                                break;
                            case MIOperation.Negative_Inventory:
                                break;
                            case MIOperation.Positive_Inventory:
                                break;
                            case MIOperation.Discount:
                                break;
                            case MIOperation.Markup:
                                break;
                            case MIOperation.Accrual:
                                break;
                            case MIOperation.Set_Rate:
                                break;
                            case MIOperation.Return_From_Sales:
                                break;
                            case MIOperation.Consumtion_In:
                                break;
                            case MIOperation.Consumtion_Out:
                                break;

                            default:
                                throw new ArgumentOutOfRangeException();
                        }

                        // Sets the date, the operator (found by name) and a note built from the
                        // localized type name, a two-digit type and a ten-digit account, followed
                        // by the source note. For example, type 2 and account 15 give "<name>
                        // 020000000015; <note>". OperationExist searches for this tag.
                        if (Document != null)
                        {
                            Document.DocDate = DateTime.Parse(row["Date"].ToString());
                            Document.baseOperation.OperatorID =
                                Convert.ToInt32(GetValue("ID", "Name", "'" + row["Operator_Name"].ToString().Replace("'", "''") + "'", "Users"));
                            string noteType = GetValue(Culture, "ID", ((int) operType).ToString(),
                                                       "OperationType").ToString();

                            noteType = noteType + " " + ((int) operType).ToString("00") + acct.ToString("0000000000") +
                                       "; " + row["Note"];
                            // The note is cut to its first 250 characters.
                            if (noteType.Length > 250) noteType = noteType.Substring(0, 250);
                            Document.Note = noteType;


                            // Price is grossed up by the discount: 90 with a 10% discount gives 90
                            // / (1 - 0.10) = 100. With a zero unitPrice that grossed price is
                            // passed as the price; otherwise unitPrice is passed, with the grossed
                            // price as an extra argument.
                            if (unitPrice == 0)
                                Document.AddByID(good, quantity, price/(1 - (discount/100)), discount);
                            else
                                Document.AddByID(good, quantity, unitPrice, discount, (price/(1 - (discount/100))));
                        }
                    }
                    else
                    {
                        // Follow-on line of the open document. The date, operator and note are set
                        // again on every line, so the values of the last line win.
                        if (Document != null)
                        {
                            price = Convert.ToDouble(row["PriceOut"]);
                            switch (operType)
                            {
                                case MIOperation.MaterialsPurchase:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.MaterialsReceipt:
                                    price = Convert.ToDouble(row["PriceIn"]);
                                    break;
                                case MIOperation.Sale:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.Losses:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.Inventory:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.StoreInitialization:
                                    break;
                                case MIOperation.MaterialsReceipt_Processing:
                                    break;
                                case MIOperation.Transfer:
                                    break;
                                case MIOperation.AssemblyMaterials:
                                    break;
                                case MIOperation.Production:
                                    break;
                                case MIOperation.AssemblySale:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.Received:
                                    break;
                                case MIOperation.Given:
                                    break;
                                case MIOperation.Cash:
                                    break;
                                case MIOperation.СreditCard:
                                    break;
                                case MIOperation.BankTransfer:
                                    break;
                                case MIOperation.Voucher:
                                    break;
                                case MIOperation.Investment:
                                    break;
                                case MIOperation.Order:
                                    price = Convert.ToDouble(row["PriceOut"]);
                                    break;
                                case MIOperation.ConsumtionExpenditure_Processing:
                                    break;
                                case MIOperation.ReceiptInitial:
                                    break;
                                case MIOperation.RecieptInitialMaterials:
                                    break;
                                case MIOperation.ProductionInitial:
                                    break;
                                case MIOperation.RecieptFinalMaterials:
                                    break;
                                case MIOperation.ProductionFinal:
                                    break;
                                case MIOperation.LossesFinalMaterials:
                                    break;
                                case MIOperation.LossesFinalProduction:
                                    break;

                                case MIOperation.Monetary:
                                    break;
                                case MIOperation.Bonus:
                                    break;
                                case MIOperation.DebtIn:
                                    break;
                                case MIOperation.DebtOut:
                                    break;
                                case MIOperation.SaleWithSecondDocument:
                                    break;
                                case MIOperation.BillInitialization:
                                    break;
                                case MIOperation.Return:
                                    break;

                                case MIOperation.ReverseFlow:
                                    break;
                                case MIOperation.Arrival:
                                    break;
                                case MIOperation.ReverseFlow2:
                                    break;
                                case MIOperation.Negative_Inventory:
                                    break;
                                case MIOperation.Positive_Inventory:
                                    break;
                                case MIOperation.Discount:
                                    break;
                                case MIOperation.Markup:
                                    break;
                                case MIOperation.Accrual:
                                    break;
                                case MIOperation.Set_Rate:
                                    break;
                                case MIOperation.Return_From_Sales:
                                    break;
                                case MIOperation.Consumtion_In:
                                    break;
                                case MIOperation.Consumtion_Out:
                                    break;

                                default:
                                    throw new ArgumentOutOfRangeException();
                            }


                            Document.DocDate = DateTime.Parse(row["Date"].ToString());
                            Document.baseOperation.OperatorID =
                                Convert.ToInt32(GetValue("ID", "Name", "'" + row["Operator_Name"].ToString().Replace("'", "''") + "'", "Users"));
                            string noteType = GetValue(Culture, "ID", ((int) operType).ToString(),
                                                       "OperationType").ToString();

                            noteType = noteType + " " + ((int) operType).ToString("00") + acct.ToString("0000000000") +
                                       "; " + row["Note"];
                            if (noteType.Length > 250) noteType = noteType.Substring(0, 250);
                            Document.Note = noteType;

                            if (unitPrice == 0)
                                Document.AddByID(good, quantity, price/(1 - (discount/100)), discount);
                            else
                                Document.AddByID(good, quantity, unitPrice, discount, (price/(1 - (discount/100))));
                        }
                    }

                    // After the last row, the open document is closed with the same payment and
                    // save steps as at a group change.
                    if (i == dataTable.Rows.Count - 1)
                    {
                        if (Document != null)
                        {
                            if (oldOperType == MIOperation.Sale)
                            {                                
                                if (Payments != null)
                                {
                                    List<_Payment> items = Payments.FindAll(item => (item.Acct == oldAcct.ToString() && item.OperType == ((int) oldOperType).ToString()));

                                    foreach (_Payment item in items)
                                    {                                        
                                        
                                        ((WarehouseProOperation) ((SaleOperation) Document)).Payment((TPaymentType) (byte) Convert.ToInt32(item.Type), Convert.ToDouble(item.Sum));
                                    }

                                }                                
                            }
                            
                            Document.Save();
                            Document.Clear();
                            Document = null;
                        }
                    }
                }
            }

            /// <summary>
            /// Rows are sorted by Acct, OperType and Note (descending), and rows with a zero Qtty
            /// are filtered out. Rows of the current (Acct, Note) group are collected in tempTable,
            /// which has the same schema, and each group is written through SaveRecipe under its
            /// own receipt number. Document only records whether the group is being collected and
            /// is never saved.
            /// </summary>
            private void LoadProductions()
            {
                Application.DoEvents();

                WarehouseProOperation Document = null;

                int oldAcct = 0;
                string oldNote = "";

                DataTable dataTable = DataTableLoad.Copy();
                dataTable.DefaultView.Sort = "Acct, OperType, Note DESC";
                
                dataTable.DefaultView.RowFilter = "Convert(Acct, System.Int32) > 0 AND " +
                                                  "Convert(OperType, System.Int32) > 0 And " +
                                                  "Len(Good_Code) > 0 AND " +
                                                  "Convert(Qtty, System.Double) <> 0";
                dataTable = dataTable.DefaultView.ToTable();
                DataTable tempTable = dataTable.Copy();                
                tempTable.Clear();

                string Note = "";
                

                int NewReceipt = 0;

                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    Application.DoEvents();

                    DataRow row = dataTable.Rows[i];

                    MIOperation operType = (MIOperation) Convert.ToInt32(row["OperType"].ToString());
                    int acct = Convert.ToInt32(row["Acct"].ToString());

                    // The current partner and object are reset to 1 on every row.
                    whpro.partners.Find(1);
                    whpro.objects.Find(1);

                    int good = 1;
                    double quantity = 0;

                    // Rows whose Qtty is not numeric are skipped before any group state changes.
                    if (!double.TryParse(row["Qtty"].ToString(), out quantity)) continue;

                    // A row without a note keeps the last note seen, and if that is still empty,
                    // the previous group's note, so that blank notes do not split a group.
                    if (!string.IsNullOrEmpty(row["Note"].ToString())) Note = row["Note"].ToString();
                    if (string.IsNullOrEmpty(Note)) Note = oldNote;
                    if (!int.TryParse(GetValue("ID", "Code", "'" + row["Good_Code"].ToString().Replace("'", "''") + "'", "goods").ToString(), out good) || good == 0) good = 1;

                    // GoodID exists because BuildDatatable added it. A good code that is unknown,
                    // or resolves to 0, is stored as 1.
                    row["GoodID"] = good;
                    row["Note"] = Note.Length > 0 ? Note : " ";

                    // Only the OperType stored in the row is rewritten, and SaveRecipe inserts
                    // that number. The local operType keeps the original value for the checks
                    // below.
                    switch (operType)
                    {
                        case MIOperation.MaterialsProduction:
                            row["OperType"] = 20;
                            break;
                        case MIOperation.GoodsProduction:
                            row["OperType"] = 21;
                            break;
                        case MIOperation.RecieptInitialMaterials:
                            row["OperType"] = 22;                            
                            break;
                        case MIOperation.GoodsReceipt:
                            row["OperType"] = 23;
                            break;
                    }

                    // A change of Acct or note closes the previous group: its rows are inserted
                    // under the receipt number it was given, and the collector is emptied.
                    if (oldAcct != acct || oldNote != Note)
                    {
                        if (Document != null)
                        {
                            Document = null;

                            SaveRecipe(tempTable, NewReceipt);
                            NewReceipt = 0;

                            tempTable.Clear();
                            Note = row["Note"].ToString();
                        }

                        oldAcct = acct;
                        oldNote = Note;

                        //проверка дали операция със съответния номер и поредност съществува               
                        if (OperationExist((int)operType, acct))
                        {
                            if (operType == MIOperation.GoodsReceipt) whpro.dbApp.ExecuteNonQuery("DELETE FROM Operations WHERE OperType IN (22,23) AND Acct = " + acct.ToString()); 
                            if (operType == MIOperation.GoodsProduction) whpro.dbApp.ExecuteNonQuery("DELETE FROM Operations WHERE OperType IN (20,21) AND Acct = " + acct.ToString());
                        }

                        // Only these four types mark a group for collection. For any other type
                        // Document stays null and its rows are not collected.
                        switch (operType)
                        {
                            case MIOperation.MaterialsProduction:
                                Document = new WasteOperation(whpro);
                                break;
                            case MIOperation.GoodsProduction:
                                Document = new WasteOperation(whpro);
                                break;
                            case MIOperation.RecieptInitialMaterials:
                                Document = new WasteOperation(whpro);
                                break;
                            case MIOperation.GoodsReceipt:
                                Document = new WasteOperation(whpro);
                                break;
                        }

                        if (Document != null)
                        {
                            tempTable.Rows.Add(row.ItemArray);
                        }
                    }
                    else
                    {
                        if (Document != null)
                        {
                            tempTable.Rows.Add(row.ItemArray);
                        }
                    }

                    // A receipt number is taken on the group's first GoodsProduction or
                    // GoodsReceipt row, and that row's type decides the numbering for the whole
                    // group. Earlier groups are already inserted by then, so MAX(Acct)+1 moves
                    // past them.
                    if (operType == MIOperation.GoodsProduction && NewReceipt == 0) NewReceipt = NextSimpleReceipt();
                    if (operType == MIOperation.GoodsReceipt && NewReceipt == 0) NewReceipt = NextReceipt();

                    // After the last row, the open group is written in the same way.
                    if (i == dataTable.Rows.Count - 1)
                    {
                        if (Document != null)
                        {
                            SaveRecipe(tempTable, NewReceipt);
                            NewReceipt = 0;

                            tempTable.Clear();
                            Document = null;
                            Note = " ";
                        }
                    }
                }

                // Every good used by an OperType 21 operation is flagged as a recipe, including
                // goods that this import did not touch.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET IsRecipe = -1 WHERE goods.ID IN (SELECT GoodID FROM operations WHERE OperType = 21)");
            }

            #endregion

            #region LoadDBF

            public void LoadDBF()
            {
                string sourcePath = Path.Combine(FolderToWatch, objectType + ".dbf");

                if (!File.Exists(sourcePath))
                {
                    return;
                }

                // DataTableLoad is replaced only when the file exists.
                DataTableLoad = DBFParser.Load(sourcePath);
            }

            #endregion

            #region LoadXML

            /// <summary>
            /// Makes sure every list exists, parses the XML into them, corrects the line types of
            /// type-21 productions, and flattens the result into DataTableLoad. Any exception is
            /// logged rather than thrown, so ProcessDataTable still runs on whatever DataTableLoad
            /// holds.
            /// </summary>
            public void LoadXML()
            {
                if (Goods == null) Goods = new __Goods();
                if (Partners == null) Partners = new __Partners();
                if (Objects == null) Objects = new __Objects();
                if (Operations == null) Operations = new __Operations();
                if (Invoices == null) Invoices = new __Invoices();
                if (Payments == null) Payments = new __Payments();
                if (Productions == null) Productions = new __Productions();

                string sourcePath = Path.Combine(FolderToWatch, objectType + ".xml");

                if (!File.Exists(sourcePath))
                {
                    return;
                }

                XmlDocument document = new XmlDocument();
                // With no resolver, document.Load does not fetch external DTDs or entities.
                document.XmlResolver = null;

                try
                {
                    document.Load(sourcePath);
                    ParseNode(this, document);

                    // In XML the item classes carry their default types 23 and 22. For type-21
                    // productions these become 21 and 20, the values SaveRecipe will insert.
                    if (objectType == MITables.Productions)
                    {
                        foreach (_Production ProductionItem in Productions)
                        {
                            if (ProductionItem.OperType == "21")
                            {
                                foreach (_ProductionProductItem Item in ProductionItem.ProductionProductItems)                                
                                {
                                    Item.OperType = "21";
                                }

                                foreach (_ProductionRawMaterialItem Item in ProductionItem.ProductionRawMaterialItems)                                
                                {
                                    Item.OperType = "20";
                                }
                            }
                        }
                    }
                    

                    // Fills only columns already present in DataTableLoad, so its schema must come
                    // from an earlier query or load of the same kind.
                    FillDataTable();
                }
                catch (Exception ex)
                {
                    JalreTia.Managers.Logger.RegisterMessage(this, ex);
                }
                document = null;
            }

            /// <summary>
            /// Each child element is matched to the field of the same name on baseObject. For
            /// example, &lt;Goods&gt; fills the Goods list, each child element becomes a new _Good,
            /// and &lt;Code&gt;A1&lt;/Code&gt; sets Code. An element with no matching field is
            /// logged, and its siblings are still parsed.
            /// </summary>
            private void ParseNode(object baseObject, XmlNode xmlNode)
            {
                foreach (XmlNode childNode in xmlNode.ChildNodes)
                {
                    try
                    {
                        // Skips the XML declaration node, whose name is "xml".
                        if (childNode.Name == "xml")
                        {
                            continue;
                        }

                        Type _baseType = baseObject.GetType().GetField(childNode.Name).FieldType;

                        if (IsMyType(_baseType))
                        {
                            try
                            {
                                // In a list, every child element becomes an item whatever its
                                // name, and is parsed into recursively.
                                if (IsMyTypeList(_baseType))
                                {
                                    Type _baseObjectType = _baseType.GetProperty("Item").PropertyType;
                                    Type[] args = {};
                                    ConstructorInfo cInfo = _baseObjectType.GetConstructor(args);

                                    foreach (XmlNode grandchildNode in childNode.ChildNodes)
                                    {
                                        object NewObject = cInfo.Invoke(null);
                                        // The item is added first and then read back by index, so
                                        // parsing fills the instance that sits in the list.
                                        int NewObjectIndex =
                                            ((IList) baseObject.GetType().GetField(childNode.Name).GetValue(baseObject)).
                                                Add(NewObject);
                                        object obj =
                                            ((IList) baseObject.GetType().GetField(childNode.Name).GetValue(baseObject))[
                                                NewObjectIndex];

                                        ParseNode(obj, grandchildNode);
                                    }
                                }
                                else
                                {
                                    // Nested objects already exist from the constructors, so
                                    // parsing writes into them.
                                    ParseNode(baseObject.GetType().GetField(childNode.Name).GetValue(baseObject),
                                              childNode);
                                }
                            }
                            catch (Exception ex)
                            {
                                JalreTia.Managers.Logger.RegisterMessage(this, ex);
                            }
                        }
                        else
                        {
                            try
                            {
                                // Leaf values are stored as the element's text.
                                baseObject.GetType().GetField(childNode.Name).SetValue(baseObject, childNode.InnerText);
                            }
                            catch (Exception ex)
                            {
                                JalreTia.Managers.Logger.RegisterMessage(this, ex);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        JalreTia.Managers.Logger.RegisterMessage(this, ex);
                    }
                }
            }

            /// <summary>
            /// Existing rows are cleared and flattening starts from one blank row. The list field
            /// is looked up by objectType's own name.
            /// </summary>
            private void FillDataTable()
            {
                DataTableLoad.Clear();
                DataRow row = DataTableLoad.NewRow();
                FormatDataLoad(GetType().GetField(objectType.ToString()), this, row, "");
            }

            /// <summary>
            /// Flattens items into rows. A leaf sets the column named prefix plus field name, so a
            /// VAT field gives VAT_Code. After each list item, the row is added unless it equals
            /// the last row, and a copy becomes the next working row. Values therefore carry over:
            /// an operation with two lines gives two rows that share the header columns.
            /// </summary>
            private DataRow FormatDataLoad(FieldInfo field, object obj, DataRow row, string fieldNamePrefix)
            {
                try
                {
                    string fieldName = "";
                    object fieldValue = null;
                    try
                    {
                        if (IsMyType(field.FieldType))
                        {
                            if (IsMyTypeList(field.FieldType))
                            {
                                object objList = field.GetValue(obj);

                                foreach (var i in (IList) objList)
                                {
                                    foreach (FieldInfo f in i.GetType().GetFields())
                                    {
                                        // Items in a list use no prefix, so a line's Good_Code
                                        // maps straight to the Good_Code column.
                                        row = FormatDataLoad(f, i, row, "");
                                    }
                                    try
                                    {
                                        if (DataTableLoad.Rows.Count > 0)
                                        {
                                            DataRow tempRow = DataTableLoad.NewRow();
                                            bool queueRow = false;
                                            tempRow.ItemArray = DataTableLoad.Rows[DataTableLoad.Rows.Count - 1].ItemArray;

                                            for (int k = 0; k < row.ItemArray.Length; k++)
                                            {
                                                // Compares the working row with the last added row
                                                // column by column. An outer list adding the same
                                                // values again, after its nested list has already
                                                // added them, is left out.
                                                if (row.ItemArray[k] != null && row.ItemArray[k].ToString() != tempRow.ItemArray[k].ToString()) queueRow = true;
                                            }

                                            if (queueRow) DataTableLoad.Rows.Add(row);
                                        }
                                        else
                                        {
                                            DataTableLoad.Rows.Add(row);
                                        }
                                        
                                        DataRow newRow = DataTableLoad.NewRow();
                                        newRow.ItemArray = row.ItemArray;
                                        row = newRow;
                                        
                                    }
                                    catch (Exception ex)
                                    {

                                    }

                                }
                            }
                            else
                            {
                                object objList = field.GetValue(obj);

                                foreach (FieldInfo f in objList.GetType().GetFields())
                                {
                                    // A nested object prefixes its fields with its own field name
                                    // only, so prefixes do not build up across levels.
                                    row = FormatDataLoad(f, objList, row, field.Name + "_");
                                }
                            }
                        }
                        else
                        {
                            fieldName = fieldNamePrefix + field.Name;
                            fieldValue = field.GetValue(obj);
                        }
                    }
                    catch (Exception ex)
                    {
                    }

                    // Only fields with a value and a column of the same name are written. Each
                    // value is converted to the column's type, and a failed conversion is logged,
                    // leaving that column as it was.
                    if (fieldValue != null && !string.IsNullOrEmpty(fieldName) &&
                        DataTableLoad.Columns.Contains(fieldName))
                    {
                        DataColumn column = DataTableLoad.Columns[fieldName];

                        if (column.DataType == typeof(double))
                            row[column.ColumnName] = Convert.ToDouble(fieldValue);
                        else if (column.DataType == typeof(DateTime))
                            row[column.ColumnName] = DateTime.Parse(fieldValue.ToString());
                        else if (column.DataType == typeof (Int32))
                            row[column.ColumnName] = Convert.ToInt32(fieldValue);
                        else
                            row[column.ColumnName] = fieldValue.ToString();
                    }

                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(null, ex.Message);
                }
                return row;
            }

            /// <summary>
            /// A name starting with "_" marks one of this class's nested structure or list types.
            /// </summary>
            private bool IsMyType(Type type)
            {
                if (type.Name.Substring(0, 1) == "_") return true;
                else return false;
            }

            /// <summary>
            /// Two leading underscores mark the list types, such as __Goods and __OperationItems.
            /// </summary>
            private bool IsMyTypeList(Type type)
            {
                if (type.Name.Substring(0, 2) == "__") return true;
                else return false;
            }

            #endregion

            #region LoadCSV

            public void LoadCSV()
            {
                string sourcePath = Path.Combine(FolderToWatch, objectType + ".csv");

                if (!File.Exists(sourcePath))
                {
                    return;
                }

                // The first CSV line is read as the column names.
                using (CsvReader reader = new CsvReader(sourcePath))
                {
                    reader.HasHeaderRow = true;
                    DataTableLoad = reader.ReadIntoDataTable();
                }
            }

            #endregion

            /// <summary>
            /// Builds SELECT TOP 1 Field FROM Table WHERE IDField = IDValue, with IDValue spliced
            /// as given, so callers quote and escape text themselves. For example, ("ID", "Code",
            /// "'A1'", "goods") asks for the ID of good A1. A null scalar becomes "0".
            /// </summary>
            private object GetValue(string Field, string IDField, string IDValue, string Table)
            {
                object value = whpro.dbApp.ExecuteScalar("SELECT TOP 1 " + Field + " FROM " + Table + " WHERE " + IDField + " = " + IDValue);
                return value ?? "0";
            }

            //проверка дали операция със съответния номер и поредност съществува
            private bool OperationExist(int operType, int acct)
            {
                // Searches notes for the tag that LoadOperations writes, made of a two-digit type
                // and a ten-digit account: type 2 with account 15 searches for '%020000000015%'.
                DataTable temp = whpro.dbApp.ExecuteDataset("SELECT ID FROM operations WHERE Note LIKE '%" + operType.ToString("00") + acct.ToString("0000000000") + "%'").Tables[0];
                return temp.Rows.Count > 0;
            }

        }
    }
}
