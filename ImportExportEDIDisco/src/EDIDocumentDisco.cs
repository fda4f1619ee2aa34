/*
 * Builds Disco XML files from Warehouse Pro data and turns received order files into Warehouse Pro
 * orders. For export, the caller sets dataRow (the invoice) and dataRows (its lines) and calls
 * FillOperation. FillOperation fills SendStock or SendSales depending on mainOperationType, and
 * WriteDocumentToXml serializes that same choice. Sales documents accumulate across FillOperation
 * calls until ClearOperation. For import, LoadXML fills ReceiveOrders and sets XmlFileName, which
 * CreateOperation needs for its notes and its file copy.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Xml.Serialization;
using JalreTia;
using JalreTia.Operations;

namespace ImportExportEDIDisco
{
    /// <summary>
    /// The Disco EDI document: a sales file (SendSales: one SalesDocument per invoice and its
    /// SalesDocumentLine items), a stock file (SendStock) and an orders file read from IN
    /// (ReceiveOrders: Order headers and their OrderLines), which CreateOperation turns into
    /// Warehouse Pro orders.
    /// </summary>
    public class EDIDocumentDisco
    {
        /// <summary>
        /// These hold column names that are put into the SQL text as given.
        /// </summary>
        public string GoodIDField;
        public string PartnerIDField;
        public MIOperation mainOperationType;
        public int mainOperationNumber;
        public int mainDocumentID;
        public string XmlDatabaseFolder;
        public string GoodsGroups;
        public string ServerObject;
        public string ServerMainObject;
        public DataRow dataRow;
        public DataRow[] dataRows;
        public string lastDate;
        public string mainDocType;
        public string XmlFileName;
        public bool alterNative;

        public _SendSales SendSales = new _SendSales();
        public _SendStock SendStock = new _SendStock();
        public _ReceiveOrders ReceiveOrders = new _ReceiveOrders();

        public EDIDocumentDisco() : this("") { }

        /// <summary>
        /// For a stock document the argument is the goods groups list as the server keeps it (one
        /// wrapping character at each end); otherwise it names the document type.
        /// </summary>
        public EDIDocumentDisco(string docType)
        {
            mainDocType = docType;
            // Both fields take the same argument. Which one is used depends on the operation type.
            GoodsGroups = docType;
        }

        /// <summary>
        /// Only the sales data is reset; SendStock and ReceiveOrders keep their contents.
        /// </summary>
        public void ClearOperation()
        {
            SendSales = new _SendSales();
            dataRow = null;
            dataRows = null;
        }

        public void FillOperation()
        {
            if (mainOperationType == MIOperation.InventoryRecord) FillStock();
            else FillSales();
        }

        private void FillSales()
        {
            var inv = CultureInfo.InvariantCulture;
            // The invoice number links the SalesDocument to each of its SalesDocumentLine entries.
            string invoice = dataRow["InvoiceNumber"].ToString();
            // When no partner matches, Convert.ToString of null gives an empty CustomerCode.
            SendSales.SalesDocument.Add(new _SalesDocument
            {
                DistributorCode = ServerObject,
                DocumentType = mainDocType,
                InvoiceNumber = invoice,
                InvoiceDate = Convert.ToDateTime(dataRow["InvoiceDate"]).ToString("yyyy-MM-dd"),
                CustomerCode = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT " + PartnerIDField + " FROM partners WHERE ID = ?", dataRow["PartnerID"]))
            });
            // lastDate comes from the row's Date column, not from InvoiceDate.
            lastDate = Convert.ToDateTime(dataRow["Date"]).ToString("yyyy-MM-dd");
            int line = 0;
            // dataRows must be set; line numbering restarts at 1 for each invoice.
            foreach (DataRow row in dataRows)
            {
                // The order fields and Promotion are fixed values, not read from the row.
                SendSales.SalesDocumentLine.Add(new _SalesDocumentLine
                {
                    InvoiceNumber = invoice,
                    LineNumber = (++line).ToString(),
                    DistributorItemCode = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT " + GoodIDField + " FROM goods WHERE ID = ?", row["GoodID"])),
                    DistributorQuantity = Convert.ToDouble(row["Quantity"]).ToString("0.###", inv),
                    Price = Convert.ToDouble(row["PriceOut"]).ToString("0.00", inv),
                    OrderNumber = "",
                    OrderLineNumber = " ",
                    Promotion = "0"
                });
            }
        }

        private void FillStock()
        {
            var inv = CultureInfo.InvariantCulture;
            // The outer character is dropped from each end, so "(3,5)" becomes "3,5". A value of
            // two characters or fewer gives the group list "0".
            string groups = GoodsGroups.Length > 2 ? GoodsGroups.Substring(1, GoodsGroups.Length - 2) : "0";
            // Quantities are summed per code over all stock of the object whose name equals
            // ServerObject. A null ServerObject matches an empty name.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT goods." + GoodIDField + " AS ItemCode, SUM(store.Qtty) AS Qtty FROM store, goods, objects " +
                "WHERE store.GoodID = goods.ID AND store.ObjectID = objects.ID AND objects.Name = ? " +
                "AND goods.GroupID IN (" + groups + ") GROUP BY goods." + GoodIDField, ServerObject ?? "");
            // SendStock is replaced on each call, and its date is the current day.
            SendStock = new _SendStock { DistributorCode = ServerMainObject, Date = DateTime.Now.ToString("yyyy-MM-dd") };
            foreach (DataRow row in ds.Tables[0].Rows)
                SendStock.StockLine.Add(new _StockLine { ItemCode = row["ItemCode"].ToString(), Quantity = Convert.ToDouble(row["Qtty"]).ToString("0.###", inv) });
        }

        public void WriteDocumentToXml(string fullPath)
        {
            // The object cast lets both branches share one type. The serializer is built from the
            // runtime type, so the XmlRoot of that class names the root.
            object doc = mainOperationType == MIOperation.InventoryRecord ? (object)SendStock : SendSales;
            // The file is overwritten, not appended.
            using (var writer = new StreamWriter(fullPath, false, System.Text.Encoding.UTF8))
                new XmlSerializer(doc.GetType()).Serialize(writer, doc);
            XmlFileName = fullPath;
        }

        public void LoadXML(string path)
        {
            // The loaded file replaces ReceiveOrders entirely.
            using (var reader = new StreamReader(path))
                ReceiveOrders = (_ReceiveOrders)new XmlSerializer(typeof(_ReceiveOrders)).Deserialize(reader);
            XmlFileName = path;
        }

        /// <summary>
        /// Creates one Warehouse Pro order per Order of the file, noted "&lt;file&gt;|&lt;order number&gt;"
        /// and kept as XmlDatabaseFolder\&lt;file&gt;.xml, which the sales export reads to match order
        /// lines. With alterNative the quantity is multiplied by the good's Ratio.
        /// </summary>
        public void CreateOperation()
        {
            string name = Path.GetFileNameWithoutExtension(XmlFileName);
            WarehousePro whPro = GlobalData.WHPro;
            foreach (_Order order in ReceiveOrders.Order)
            {
                string note = name + "|" + order.OrderNumber;
                // An order whose note already exists on an order operation (OperType 19) is
                // skipped, so loading the same file again adds nothing.
                if (whPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE OperType = 19 AND Note = ?", note) != null) continue;
                object partnerID = whPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE " + PartnerIDField + " = ?", order.CustomerCode);
                object objectID = whPro.dbApp.ExecuteScalar("SELECT ID FROM objects WHERE Name = ?", ServerObject ?? "");
                // A customer or object that is not found falls back to ID 1.
                whPro.partners.Find(partnerID == null ? 1 : Convert.ToInt32(partnerID));
                whPro.objects.Find(objectID == null ? 1 : Convert.ToInt32(objectID));
                var operation = new OrderOperation(whPro);
                operation.Init(whPro.partners.Partner, whPro.objects.Object);
                operation.baseOperation.DocNote = note;
                // Each order scans all lines and keeps those with its OrderNumber. A line whose
                // SKUCode matches no good is dropped.
                foreach (_OrderLines line in ReceiveOrders.OrderLines)
                {
                    if (line.OrderNumber != order.OrderNumber) continue;
                    object goodID = whPro.dbApp.ExecuteScalar("SELECT ID FROM goods WHERE " + GoodIDField + " = ?", line.SKUCode);
                    if (goodID == null) continue;
                    // The quantity is parsed with invariant culture. With alterNative and a Ratio
                    // of 12, quantity 2 becomes 24.
                    double qtty = Convert.ToDouble(line.Quantity, CultureInfo.InvariantCulture);
                    if (alterNative)
                        qtty *= Convert.ToDouble(whPro.dbApp.ExecuteScalar("SELECT Ratio FROM goods WHERE ID = ?", goodID));
                    operation.AddByID(Convert.ToInt32(goodID), qtty);
                }
                // The whole file is copied, with overwrite, after each order that saves.
                if (operation.Save() && !string.IsNullOrEmpty(XmlDatabaseFolder))
                    File.Copy(XmlFileName, Path.Combine(XmlDatabaseFolder, name + ".xml"), true);
            }
        }

        /// <summary>
        /// XmlElement on a list writes its items directly under the root, with no wrapping element.
        /// </summary>
        [XmlRoot("SendSales")]
        public class _SendSales
        {
            [XmlElement] public List<_SalesDocument> SalesDocument = new List<_SalesDocument>();
            [XmlElement] public List<_SalesDocumentLine> SalesDocumentLine = new List<_SalesDocumentLine>();
        }

        public class _SalesDocument
        {
            /// <summary>
            /// Each public field serializes as a child element, in declaration order.
            /// </summary>
            public string DistributorCode, DocumentType, InvoiceNumber, InvoiceDate, CustomerCode;
        }

        public class _SalesDocumentLine
        {
            public string InvoiceNumber, LineNumber, DistributorItemCode, DistributorQuantity, Price, OrderNumber, OrderLineNumber, Promotion;
        }

        [XmlRoot("SendStock")]
        public class _SendStock
        {
            public string DistributorCode, Date;
            [XmlElement] public List<_StockLine> StockLine = new List<_StockLine>();
        }

        public class _StockLine
        {
            public string ItemCode, Quantity;
        }

        [XmlRoot("ReceiveOrders")]
        public class _ReceiveOrders
        {
            [XmlElement] public List<_Order> Order = new List<_Order>();
            [XmlElement] public List<_OrderLines> OrderLines = new List<_OrderLines>();
        }

        public class _Order
        {
            public string OrderNumber, CustomerCode, OrderDate;
        }

        public class _OrderLines
        {
            public string OrderNumber, OrderLineNumber, SKUCode, Quantity, Promotion;
        }
    }
}
