/*
 * Reads one invoice's header and its sale lines from the database, then appends them to the
 * exchange file as semicolon-terminated records. FillOperation must run before WriteDocument,
 * because WriteDocument only reads the header and lines that FillOperation stored. mainDocumentID
 * and mainOperationNumber must be set before FillOperation.
 */
using System;
using System.Data;
using System.IO;
using JalreTia;

namespace ImportExportEDIBORA
{
    /// <summary>
    /// One invoice of the ZALVIVIA exchange file: FillOperation loads it from documents and
    /// operations, WriteDocument appends its semicolon lines (INVOIC header, one LIN per good) to
    /// exchangeFile, between the caller's CONTRL and TRAILR lines.
    /// </summary>
    public class EDIDocument
    {
        public int mainOperationNumber;
        public MIOperation mainOperationType;
        public int mainDocumentID;
        public string XmlDatabaseFolder;
        public string FolderToWrite;
        public string exchangeFile;

        private readonly string docType;
        private DataRow header;
        private DataTable lines;

        public EDIDocument(string docType)
        {
            this.docType = docType;
        }

        public void FillOperation()
        {
            // Partners are reached through the operations sharing the document's Acct and
            // OperType. Rows[0] throws when the join finds nothing.
            header = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT documents.InvoiceNumber, documents.InvoiceDate, partners.Code, partners.Company, partners.Bulstat " +
                "FROM documents, operations, partners " +
                "WHERE documents.ID = ? AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType " +
                "AND partners.ID = operations.PartnerID", mainDocumentID).Tables[0].Rows[0];
            // Only sale rows (OperType 2) of the operation are taken. Ordering by operations.ID
            // makes the LIN numbers follow entry order.
            lines = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT goods.Code, goods.Name, goods.BarCode1, goods.Measure1, operations.Qtty, operations.PriceOut, operations.VATOut " +
                "FROM operations, goods WHERE operations.Acct = ? AND operations.OperType = 2 AND goods.ID = operations.GoodID " +
                "ORDER BY operations.ID", mainOperationNumber).Tables[0];
        }

        public void WriteDocument()
        {
            // Append mode creates the file if missing and keeps lines already written, so several
            // invoices can collect in one file.
            using (var writer = new StreamWriter(exchangeFile, true))
            {
                double total = 0;
                writer.WriteLine(string.Join(";", "INVOIC", header["InvoiceNumber"], Convert.ToDateTime(header["InvoiceDate"]).ToString("yyyyMMdd"),
                                             mainOperationNumber, header["Code"], header["Company"], header["Bulstat"]) + ";");
                // After the loop, line holds the number of LIN records written; MOA reuses it as
                // the count.
                int line = 0;
                foreach (DataRow row in lines.Rows)
                {
                    double qtty = Convert.ToDouble(row["Qtty"]);
                    double price = Convert.ToDouble(row["PriceOut"]);
                    // The total is quantity times price without VAT: 2 × 1.50 + 3 × 0.20 gives
                    // 3.60.
                    total += qtty * price;
                    // Invariant culture keeps a decimal point whatever the system locale. Quantity
                    // 2.5 prints as "2.5" and 3 as "3".
                    writer.WriteLine(string.Join(";", "LIN", ++line, row["Code"], row["BarCode1"], row["Name"], row["Measure1"],
                                                 qtty.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture),
                                                 price.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture),
                                                 Convert.ToDouble(row["VATOut"]).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)) + ";");
                }
                // With no lines this writes "MOA;0;0.00;".
                writer.WriteLine(string.Join(";", "MOA", line, total.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)) + ";");
            }
        }
    }
}
