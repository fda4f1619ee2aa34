/*
 * Builds purchase exports from the operations database and delivers them to a remote endpoint.
 * SendDataToERP calls SelectOperations, which walks every object and, for operation types 2, 27
 * and 34, collects rows whose goods belong to the configured groups and whose Note lacks the
 * ProcessedGetti marker. It fills the shared Purchases tree, keeps per-object counters in
 * application properties and then stamps the exported rows. WriteToXML serializes Purchases, and
 * the optional checksum, through the recursive reflection writer into timestamped files. Those
 * files are pushed over SFTP or the HTTP service and then moved to the sent folder.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Collections;
using System.Reflection;
using System.Xml;

using JalreTia;

using JalreTia.Managers;

using SharpSsh;

using Telbebex.Data;
using Telbebex.Nomenclatures;
using Telbebex.Common.CommonModule;
using System.Data;

namespace gettiExport
{
    public partial class gettiExport
    {
        #region Send data to ERP

        /// <summary>
        /// Runs from the send timer tick. If SelectOperations throws, the Ready state below is
        /// skipped and the exception reaches the tick handler's catch, which stops the server.
        /// </summary>
        private void SendDataToERP()
        {
            // Necessary operations....
            SelectOperations();
            // Set current status
            ServerActiveState = ServerActiveState.Ready;
        }
        private void SelectOperations()
        {
            // Strips the first and last character of the stored group list, so "(3,5,7)" becomes
            // "3,5,7" for the IN clauses below. A stored list shorter than two characters makes
            // Substring throw.
            string goodsGroupsIdList = base.GoodsGroupsIDList.Substring(1, base.GoodsGroupsIDList.Length - 2);
            string partnersGroupsIDList = base.PartnersGroupsIDList.Substring(1, base.PartnersGroupsIDList.Length - 2);
            // Objects are handled one by one in descending ID order. Each object gets its own
            // Purchases tree, its own output files and its own property keys suffixed with the
            // object ID.
            DataSet dsObjects = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM Objects ORDER BY ID DESC");
            // Holds the per-object purchase counter that is read back from and written to the
            // "gettiPurchases" + ID property.
            int processed = 0;
            foreach (DataRow rowObject in dsObjects.Tables[0].Rows)
            {
                // The three operation types are processed in this order. Types 27 and 34 get
                // negated prices further down.
                int[] operTypes = new int[] { 2, 27, 34 };
                // A new tree is created per object and shared by all three types, so one
                // PurchaseList file per object holds purchases of every type. Its _Retailer
                // constructor runs a registration query each time.
                Purchases = new _Purchases();
                // Starts at "0" so the IN list of the marking UPDATE is never empty. Each exported
                // Acct is appended as ",<Acct>", and the list keeps growing across the three types
                // of the same object.
                string acctGtin = "0";
                for (int i = 0; i < operTypes.Length; i++)
                {
                    // за базата данни MS Access, проверете колоната goods:IDField:- идентификационното поле стойността на полето не трябва да е NULL (празна)
                    DataSet operationItems =
                        GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT [OperType], [Acct], partners." + this.PartnerIDField +
                        " AS GettiId, CONVERT(varchar(19), operations.[UserRealTime], 20) AS UserRealTime, [Date], Objects.Code AS EndpointId, Users.CardNumber AS EmployeeId " +
                        "FROM operations, partners, objects, users " +
                        "WHERE objects.ID = " + rowObject["ID"].ToString() +
                        " AND operations.OperatorID = Users.ID AND operations.PartnerID = Partners.ID AND operations.ObjectID = Objects.ID "+
                        " AND [GoodID] IN (SELECT goods.[ID] FROM goods WHERE goods.[GroupID] IN (" + goodsGroupsIdList + ")) " +
                        " AND [OperType] IN (" + operTypes[i].ToString() + ")" +
                        " AND Len(partners." + this.PartnerIDField + ") > 0 AND partners." + this.PartnerIDField + " NOT IN ('', ' ')" +
                        " AND [Note] NOT LIKE '%ProcessedGetti%'" +
                        " ORDER BY UserRealTime Asc"
                        );

                    // With no rows for this type, the totals and the marking UPDATE for this type
                    // are both skipped.
                    if (operationItems.Tables[0].Rows.Count < 1)
                        continue;

                    for (int j = 0; j < operationItems.Tables[0].Rows.Count; j++)
                    {
                        DataRow operationItem = operationItems.Tables[0].Rows[j];
                        // Rows arrive ordered by UserRealTime ascending, so the first row sets
                        // both From and To and each later row moves To forward. The range is set
                        // before the filters below, so skipped rows still widen it. Because the
                        // tree is shared, the first row of a later type sets From again.
                        if (j != 0)
                            Purchases.TimeStamp.PurchaseDataTo = Convert.ToDateTime(operationItem["UserRealTime"]).ToString("yyyy-MM-ddTHH:mm:ss");
                        else
                        {
                            Purchases.TimeStamp.PurchaseDataFrom = Convert.ToDateTime(operationItem["UserRealTime"]).ToString("yyyy-MM-ddTHH:mm:ss");
                            Purchases.TimeStamp.PurchaseDataTo = Convert.ToDateTime(operationItem["UserRealTime"]).ToString("yyyy-MM-ddTHH:mm:ss");
                        }
                        // One purchase is created per distinct query row, that is per combination
                        // of type, Acct, partner ID, time, date, object code and card number.
                        _Purchase purchase = new _Purchase();
                        purchase.ExternalId = operationItem["Acct"].ToString();
                        purchase.GettiId = operationItem["GettiId"].ToString();
                        #region Skip if gettiId does not contain 700665

                        // A row whose partner ID lacks this substring is dropped. Its Acct is not
                        // appended to acctGtin, so it stays unmarked and is selected again on the
                        // next run.
                        if (!purchase.GettiId.Contains("700665"))
                            continue;
                        #endregion

                        // Partner IDs shorter than 12 characters are also dropped without being
                        // marked.
                        if (purchase.GettiId.Length < 12)
                            continue;
                        purchase.EndpointId = operationItem["EndpointId"].ToString();
                        purchase.PurchaseTimeStamp = Convert.ToDateTime(operationItem["UserRealTime"]).ToString("yyyy-MM-ddTHH:mm:ss");
                        // SalePointId and EmployeeId both start from the operator's CardNumber.
                        purchase.SalePointId = operationItem["EmployeeId"].ToString();
                        purchase.EmployeeId = operationItem["EmployeeId"].ToString();

                        #region Set EmployeeId ::= EmployeeId or SalePointId
                        // A null, empty or one-character card number falls back to the object
                        // code. EmployeeId keeps the short value, and WriteObjToXML later leaves
                        // that element out.
                        if (string.IsNullOrEmpty(purchase.SalePointId) || (purchase.SalePointId.Length < 2))
                        {
                            purchase.SalePointId = purchase.EndpointId;
                        }
                        #endregion -------------------------------------------

                        #region - Add  item -
                        // Loads every line of the document with this type and Acct, with no object
                        // or goods-group filter. A document that passed the group check through
                        // one good therefore exports all of its lines. Acct is inserted unquoted.
                        DataSet invoiceItems = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT [ID], GoodID, Qtty AS Qty, operations.PriceOut AS Price, [UserRealTime] FROM operations WHERE [OperType] = " + operTypes[i] + " AND Acct = " + operationItem["Acct"]);
                        foreach (DataRow invoiceItem in invoiceItems.Tables[0].Rows)
                        {
                            _Item item = new _Item();
                            Nomenclature good = GlobalData.WHPro.goods;
                            // Find is called on the shared nomenclature object, and Good is then
                            // read from that same GlobalData.WHPro.goods instance.
                            good.Find(Convert.ToInt32(invoiceItem["GoodID"]));
                            TGood gd = GlobalData.WHPro.goods.Good;
                            // Resolved through the cached goods ID-field table, which yields "0"
                            // when the good has no row there.
                            item.ExternalId = GetGoodIDFieldvalue(gd.ID);
                            // For types 27 and 34 the price is forced negative whatever its stored
                            // sign: 12.5 and -12.5 both become "-12.500". Type 2 prices are forced
                            // positive. Formatting uses the current culture, and the parse in the
                            // total calculation uses the same culture.
                            if (operTypes[i] == 27 || operTypes[i] == 34)
                            {
                                item.Price = (Math.Abs(Convert.ToDouble(invoiceItem["Price"])) * -1).ToString("0.000");
                            }
                            else
                            {
                                item.Price = Math.Abs(Convert.ToDouble(invoiceItem["Price"])).ToString("0.000");
                            }
                            item.Name = gd.DisplayName;

                            // Quantity is always written as an absolute value with three decimals,
                            // so -2 becomes "2.000".
                            item.Quantity.Qty = Math.Abs(Convert.ToDouble(invoiceItem["Qty"])).ToString("0.000");

                            item.ExternalCategoryCode = GlobalData.WHPro.groups.GetGroupName(gd.GroupID);
                            string mu = gd.Measure1;
                            // Unit mapping goes by lowercase substring, and the first match wins.
                            // "Кг" becomes KGM, and any unit that matches none of the checks
                            // becomes PCE.
                            if (mu.ToLower().Contains("бр"))
                                mu = "PCE";
                            else if (mu.ToLower().Contains("кг"))
                                mu = "KGM";
                            else if (mu.ToLower().Contains("л."))
                                mu = "LTR";
                            else if (mu.ToLower().Contains("каш"))
                                mu = "PK";
                            else if (mu.ToLower().Contains("м."))
                                mu = "MTR";
                            else if (mu.ToLower().Contains("м2"))
                                mu = "MTK";
                            else if (mu.ToLower().Contains("м3"))
                                mu = "MTQ";
                            else
                                mu = "PCE";
                            item.Quantity.UnitOfMeasure = mu;

                            purchase.Items.Add(item);
                        }
                        // The Acct is appended only after the purchase passed both partner-ID
                        // filters, so only exported documents get marked.
                        acctGtin = acctGtin + "," + operationItem["Acct"].ToString();
                        #endregion
                        //Заредете покупки с данните от покупките
                        Purchases.Purchases.Add(purchase);
                    }

                    // Runs after each type, and each run covers all purchases gathered so far for
                    // this object, including those from earlier types.
                    if (Purchases.Purchases.Count > 0)
                    {
                        double total = 0;
                        // Total sums |price × qty| over every item, so negative lines add too. An
                        // item with price "-2.500" and quantity "4.000" adds 10.
                        Purchases.Purchases.ForEach(item => item.Items.ForEach(item0 => total += Math.Abs(Convert.ToDouble(item0.Price) * Convert.ToDouble(item0.Quantity.Qty))));
                        Purchases.Total = total.ToString("0.000");
                        // Reads the stored counter (default "0") and adds the current list count,
                        // which also includes purchases gathered under earlier types of this
                        // object.
                        processed = Convert.ToInt32(GlobalData.GetApplicationProperty("gettiPurchases" + rowObject["ID"].ToString(), "0"));
                        processed += Purchases.Purchases.Count;
                        GlobalData.UpdateProperty("gettiPurchases" + rowObject["ID"].ToString(), processed.ToString());
                        // Endpoint, retailer and date are taken from the first purchase and kept
                        // in properties for the checksum built after the type loop.
                        GlobalData.UpdateProperty("gettiEndpointId" + rowObject["ID"].ToString(), Purchases.Purchases[0].EndpointId);
                        GlobalData.UpdateProperty("gettiRetailerId" + rowObject["ID"].ToString(), Purchases.Retailer.RetailerId);
                        GlobalData.UpdateProperty("gettiDate" + rowObject["ID"].ToString(), DateTime.Parse(Purchases.Purchases[0].PurchaseTimeStamp).ToString("yyyy-MM-dd"));
                    }
                    // Prefixes Note with "ProcessedGetti " so the NOT LIKE filter skips these rows
                    // next time. MSSQL uses CONCAT. The other branch concatenates with + and cuts
                    // the result to 250 characters. With nothing exported, the IN list is just
                    // "0".
                    if (GlobalData.WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MSSQL)
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = CONCAT('ProcessedGetti ', operations.Note) WHERE operations.OperType = " + operTypes[i].ToString() + " AND operations.Acct IN (" + acctGtin + ")");
                    else
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = Left('ProcessedGetti ' + [Note], 250) WHERE operations.OperType = " + operTypes[i].ToString() + " AND operations.Acct IN (" + acctGtin + ")");
                }

                // With the control-file option on, a checksum is built from the accumulated
                // counter. A zero counter leaves checksum null, and WriteToXML then writes no
                // checksum file.
                if (BoolOption0)
                {
                    processed = Convert.ToInt32(GlobalData.GetApplicationProperty("gettiPurchases" + rowObject["ID"].ToString(), "0"));
                    if (processed == 0)
                    {
                        checksum = null;
                    }
                    else
                    {
                        checksum = new _checksum();
                        checksum.RetailerId = GlobalData.GetApplicationProperty("gettiRetailerId" + rowObject["ID"].ToString(), "");
                        checksum.EndpointId = GlobalData.GetApplicationProperty("gettiEndpointId" + rowObject["ID"].ToString(), "");
                        // The date falls back to today when no purchase date was stored for this
                        // object.
                        checksum.Date = GlobalData.GetApplicationProperty("gettiDate" + rowObject["ID"].ToString(), DateTime.Now.ToString("yyyy-MM-dd"));
                        checksum.TotalPurchasesCount = processed.ToString();
                        // The counter is reset as soon as it is copied, so the next checksum
                        // counts only purchases exported after this one.
                        GlobalData.UpdateProperty("gettiPurchases" + rowObject["ID"].ToString(), "0");
                    }
                }

                // Create and save the document
                WriteToXML(GlobalExchangeFolder);
                // NOTE: required to run WriteToXML before sending FTP or HTTP

                // Send via FTP
                if ((Interface == JalreTia.Interfaces.FTP) && (CheckSFTP()))
                {
                    // Uploads every .xml in folderToWrite, not just the file written for this
                    // object, so checksum files and leftovers from earlier failed sends go out as
                    // well.
                    try
                    {
                        // Get all of the xml files
                        string[] files = Directory.GetFiles(folderToWrite, "*.xml");
                        // Send the xml files
                        sshCp.Put(files);
                        // Move all sent files to the folder with the sent files
                        foreach (string file in files)
                        {
                            // Keeps the WinForms message loop running during the per-file moves.
                            Application.DoEvents();
                            try
                            {
                                // A failed move, for example when the sent folder already has that
                                // name, is ignored. The Exists/Delete step then removes the file
                                // anyway, so each uploaded file leaves the exchange folder either
                                // way.
                                System.IO.File.Move(file, Path.Combine(sentFilesFolder, Path.GetFileName(file)));
                            }
                            catch (Exception ex) { }
                            if (System.IO.File.Exists(file))
                                System.IO.File.Delete(file);
                        }
                    }
                    // Failed to send files
                    catch (Exception ex)
                    {
                        // If Put throws, nothing is moved or deleted, so the files stay and are
                        // retried on a later run.
                        Logger.RegisterMessage(this, ex.Message + "\r\n" + folderToWrite);
                    }
                }
                // Send via HTTP
                else if (Interface == JalreTia.Interfaces.HTTP)
                {
                    // A new service client is created per object, with any trailing slash removed
                    // from the configured address.
                    var fscWS = new WSIntegratorService(HTTPAddress.TrimEnd('/'));

                    try
                    {
                        // Get all of the xml files
                        string[] files = Directory.GetFiles(folderToWrite, "PurchaseList*.xml");
                        // Each PurchaseList file is sent with StringOption0 as the code. It is
                        // then moved or deleted whatever text comes back, and only an exception
                        // stops the loop and leaves the remaining files.
                        foreach (string file in files)
                        {
                            string result = "";
                            Application.DoEvents();
                            if (file.Contains("PurchaseList"))
                                result = fscWS.sendFile(StringOption0, System.IO.File.ReadAllBytes(file));
                            try
                            {
                                System.IO.File.Move(file, Path.Combine(sentFilesFolder, Path.GetFileName(file)));
                            }
                            catch (Exception ex) { }
                            // Move all sent files to the folder with the sent files
                            if (System.IO.File.Exists(file))
                                System.IO.File.Delete(file);
                            // ServerMessage is overwritten per file, so only the last service
                            // reply is kept.
                            ServerMessage = result;
                        }

                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex.Message + "\r\n" + folderToWrite);
                    }

                    // Checksum files are sent in their own try, so a failure on the purchase files
                    // does not block them. They go through sendControlFile instead of sendFile.
                    try
                    {
                        // Get all of the xml files
                        string[] files = Directory.GetFiles(folderToWrite, "checksum*.xml");
                        foreach (string file in files)
                        {
                            string result = "";
                            Application.DoEvents();
                            result = fscWS.sendControlFile(StringOption0, System.IO.File.ReadAllBytes(file));
                            try
                            {
                                System.IO.File.Move(file, Path.Combine(sentFilesFolder, Path.GetFileName(file)));
                            }
                            catch (Exception ex) { }
                            // Move all sent files to the folder with the sent files
                            if (System.IO.File.Exists(file))
                                System.IO.File.Delete(file);
                            ServerMessage = result;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the partner's Code. If no partner has this ID, Rows[0] throws
        /// IndexOutOfRangeException.
        /// </summary>
        private string GetCustomerCode(string ID)
        {
            DataSet partners = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code FROM partners WHERE ID = " + ID, "partners");
            return partners.Tables[0].Rows[0]["Code"].ToString();
        }
        private string GetGoodCode(string ID)
        {
            DataSet goods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code FROM goods WHERE ID = " + ID, "goods");
            return goods.Tables[0].Rows[0]["Code"].ToString();
        }

        /// <summary>
        /// Returns the operation quantity divided by the good's Ratio, rounded to 2 decimals: Qtty
        /// 10 with Ratio 4 gives 2.5. A zero Ratio filters the row out, and the second query then
        /// returns the raw rounded quantity.
        /// </summary>
        private string GetGoodQtty(string ID)
        {
            DataSet goods = GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT Round(a.Qtty/b.Ratio,2) AS Quantity FROM goods b, operations a WHERE b.Ratio<>0 AND a.GoodID = b.ID AND a.ID = " + ID, "operations");
            if (goods.Tables[0].Rows.Count < 1)
                goods = GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID, "operations");
            return goods.Tables[0].Rows[0]["Quantity"].ToString();
        }

        /// <summary>
        /// Reads the configured goods ID column for one good. It returns "" when there is no row or
        /// the value is DBNull, and the cast throws if the column is not a string.
        /// </summary>
        private string GetIDFieldValue(long goodID)
        {
            string idField = "";
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + this.GoodsIDField + " FROM goods WHERE goods.ID =" + goodID, "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0][GoodsIDField.ToString()].GetType() == typeof(DBNull)) { return ""; }
                idField = (string)ds.Tables[0].Rows[0][GoodsIDField.ToString()];
            }
            return idField;
        }
        #endregion Send data to ERP
        #region Get data from ERP

        /// <summary>
        /// Only sets the state, so the get timer's ticks finish immediately.
        /// </summary>
        private void GetDataFromERP()
        {
            // Set current status
            ServerActiveState = ServerActiveState.Ready;
        }

        /// <summary>
        /// Unboxes Ratio straight to double, which throws unless the column arrives as a double. A
        /// missing good throws on Rows[0].
        /// </summary>
        private double GoodRatio(int goodID)
        {
            DataSet goods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Ratio FROM goods WHERE ID = " + goodID, "goods");
            return ((double)goods.Tables[0].Rows[0]["Ratio"]);
        }
        /// <summary>
        /// Looks for a type-19 operation whose Note equals the id exactly. Quotes are doubled for
        /// the SQL literal, and null is treated as "".
        /// </summary>
        private bool OrderExist(string id)
        {
            DataSet order = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = '" + (id ?? "").Replace("'", "''") + "'", "operations");
            return order.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Returns the first good whose code matches, 0 when that ID is DBNull, and 1 when no good
        /// matches.
        /// </summary>
        private int GetGoodID(string skuLinkId) {
            int goodID = 1;
            string strqry = "SELECT TOP 1 goods.ID as ID " +
                            "FROM goods " +
                            "WHERE code ='" + (skuLinkId ?? "").Replace("'", "''") + "'"; 
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(strqry, "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) { return 0; }
                goodID = Convert.ToInt32( ds.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }
        #endregion Get data from ERP

        #region XML Methods
        /// <summary>
        /// Този рекурсивен метод:
        /// 1) обхожда цялата йерархия на всички класове. ПРЕМИНАВА ПРЕЗ ВСИЧКИ ПОЛЕТА НА КЛАСОВЕТЕ. ПОРЕДЕН ПО РЕД.
        /// 1.5) Когато текущото поле не е от собствен тип, добавя името и стойността му като елемент към XML файла.
        /// 2) Рекурисивно извикване WriteObjToXML(...) за зависимите полета на тези елементи.
        /// </summary>
        /// <param name="baseObject">Поле или обект от някое от типове _Purchases, _Purchase, __PurchasesList, _checksum и т.н.</param>
        /// <param name="parentObject">Родителския обект.</param>
        private void WriteObjToXML(Object baseObject, Object parentObject)
        {
            // Runs on every node of the recursion so the UI stays responsive during long exports.
            Application.DoEvents();
            Type objType;
            // baseObject is either a FieldInfo, as in the top-level call and field recursion, or a
            // plain instance, as for list items. The cast fails for instances, and the catch then
            // uses the runtime type.
            try
            {
                objType = ((FieldInfo)baseObject).FieldType; //the TYPE of the FIELD
            }
            catch (Exception ex)
            {
                objType = baseObject.GetType(); //the type of the instance
            }

            // Types whose names start with "_" are treated as containers. Everything else, such as
            // string, goes to the leaf branch below.
            if (IsMyType(objType))  // Проверете дали е моето собствено отворено поле (а не дори от стандартен тип като System.String)
            {
                try
                {
                    // Ако това е списък, обработваме го по различен начин
                    if (IsMyTypeList(objType))
                    {
                        // Опитваме се да получим списъка чрез разсейка.
                        try { baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject); }
                        catch (Exception ex) { }

                        // For a field, the lookup above replaced baseObject with the list stored
                        // in the parent. For an instance, that lookup throws and is ignored. Each
                        // item is then recursed with the list as its parent.
                        foreach (Object item in ((System.Collections.IList)baseObject))
                        {
                            Application.DoEvents();
                            WriteObjToXML(item, baseObject);
                        }
                    }
                    else
                    {
                        // Опитваме се да изтрием "_" от името. Който по принцип е символ, указващ custom полета.
                        string firsString = objType.Name.Trim(new char[] { '_' });
                        // The element name is the type name with underscores trimmed, so
                        // _Purchases becomes <Purchases> and _Item becomes <Item>. Only the
                        // checksum root gets an extra attribute.
                        if (firsString == "Purchases")
                        {
                            xmlWriter.WriteStartElement(firsString);
                        }
                        else if (firsString == "checksum")
                        {
                            xmlWriter.WriteStartElement(firsString);
                            // Writes the xmlns:xsi namespace declaration on <checksum>.
                            xmlWriter.WriteAttributeString("xmlns", "xsi", null, "http://www.w3.org/2001/XMLSchema-instance");
                        }
                        else
                            xmlWriter.WriteStartElement(firsString);
                        // Опитваме се да получим обекта чрез разсейка
                        try { baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject); }
                        catch (Exception ex) { }

                        // One child is written per public field, in the order GetFields returns
                        // them. The parent passed down is the resolved instance, not the
                        // FieldInfo.
                        foreach (FieldInfo field in objType.GetFields())
                        {
                            //Опитайте се да получите полята на правилния записник чрез дискриминация
                            Application.DoEvents();
                            WriteObjToXML(field, baseObject);
                        }
                        // Closes the element opened above only after all of its fields have been
                        // written.
                        xmlWriter.WriteEndElement();
                    }
                }
                catch (Exception ex)
                {
                    // An exception is logged and the rest of this subtree is skipped.
                    JalreTia.Managers.Logger.RegisterMessage(this, ex);
                }
            }
            // Else for primitive types ...
            else
            {
                try
                {
                    #region special case for checksum - we need to skip empty EmployeeId

                    // In the leaf branch baseObject has to be a FieldInfo. A null field value
                    // makes ToString throw, and the catch logs it and writes no element.
                    String Name = ((FieldInfo)baseObject).Name;
                    String strValue = ((FieldInfo)baseObject).GetValue(parentObject).ToString();
                    // Applies to any field named EmployeeId, which here exists only on _Purchase.
                    // Values that are empty or one character long produce no element.
                    if ((Name == "EmployeeId") && ((String.IsNullOrEmpty(strValue)) || (strValue.Length < 2)))
                        return;

                    #endregion

                    // The value is trimmed, and the writer is flushed after every leaf.
                    xmlWriter.WriteElementString(Name, strValue.Trim());
                    xmlWriter.Flush();
                }
                catch (Exception ex)
                {
                    JalreTia.Managers.Logger.RegisterMessage(this, ex);
                }
            }
        }

        /// <summary>
        /// Този метод котошва xml-документ от класове.
        /// </summary>
        /// <param name="FolderToWrite">Папката на целевия документ</param>
        public void WriteToXML(string FolderToWrite)
        {
            // No PurchaseList file is written when nothing was gathered, but a checksum file can
            // still follow.
            if (Purchases.Purchases.Count > 0)
            {
                #region Прочетете класа с данни и задействайте WriteObjToXML, за да създадете xml елементи
                // Настройки за четене на текста на документа...
                XmlWriterSettings writerSettings = new System.Xml.XmlWriterSettings();
                writerSettings.Encoding = System.Text.Encoding.UTF8;
                writerSettings.Indent = true;
                writerSettings.IndentChars = "\t";
                // От там пишем за прехвърляне...!
                string nfilePath = Path.Combine(FolderToWrite, "PurchaseList" + DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml");
                // The shared xmlWriter field is what WriteObjToXML writes to, so it has to be
                // assigned before the recursion starts. File names carry a timestamp to the
                // second.
                xmlWriter = XmlWriter.Create(nfilePath, writerSettings);
                // Първи параметър: MemberInfo, вторият: обект
                this.WriteObjToXML(this.GetType().GetMember("Purchases").GetValue(0), this);

                xmlWriter.Flush();
                // Close releases the file so the send code can upload and move it.
                xmlWriter.Close();
                #endregion
            }


            // Written only with the control-file option on and a checksum built by
            // SelectOperations.
            if ((BoolOption0) && (checksum != null))
                WriteCheckSumFile(FolderToWrite);
        }
        /// <summary>
        /// Този метод котошва xml-документ от класове.
        /// </summary>
        /// <param name="FolderToWrite">Папката на целевия документ</param>
        public void WriteCheckSumFile(string FolderToWrite)
        {
            #region Прочетете класа с данни и задействайте WriteObjToXML, за да създадете xml елементи
            // Настройки за четене на текста на документа...
            XmlWriterSettings writerSettings = new System.Xml.XmlWriterSettings();
            writerSettings.Encoding = System.Text.Encoding.UTF8;
            writerSettings.Indent = true;
            writerSettings.IndentChars = "\t";
            // От там пишем за прехвърляне...!
            string nfilePath = Path.Combine(FolderToWrite, "checksum" + DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml");
            // Reuses the shared xmlWriter field with a separate checksum_ file.
            xmlWriter = XmlWriter.Create(nfilePath, writerSettings);
            // Първи параметър: MemberInfo, вторият: обект
            this.WriteObjToXML(this.GetType().GetMember("checksum").GetValue(0), this);

            xmlWriter.Flush();
            xmlWriter.Close();
            #endregion
        }
        /// <summary>
        /// Returns the configured ID-field value for a goods ID, trimmed, or "0" when the good is
        /// not in the table.
        /// </summary>
        private string GetGoodIDFieldvalue(int id)
        {
            string rs = "0";

            // The whole goods ID-field table is loaded into the static dsIDField once and reused
            // while it stays non-null. Later changes to goods or to GoodsIDField are not seen
            // until it is cleared.
            if (dsIDField == null)
                dsIDField = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField + " AS ItemID, ID FROM goods", "goods");
            if (dsIDField.Tables[0].Rows.Count > 0)
            {
                // DataTable.Select with a filter such as "ID = 42". An empty result returns "0"
                // without trimming.
                DataRow[] foundRows = dsIDField.Tables[0].Select("ID = " + id);
                if (foundRows.Length == 0)
                {
                    return rs;
                }
                else
                {
                    rs = foundRows[0]["ItemID"].ToString();
                }
            }
            return rs.Trim();
        }
        /// <summary>
        /// A leading underscore marks the nested data classes that get their own element.
        /// </summary>
        private bool IsMyType(Type type)
        {
            if (type.Name.Substring(0, 1) == "_")
                return true;
            else
                return false;
        }

        /// <summary>
        /// A double underscore marks the list classes. Those also pass IsMyType, which is checked
        /// first.
        /// </summary>
        private bool IsMyTypeList(Type type)
        {
            if (type.Name.Substring(0, 2) == "__")
                return true;
            else
                return false;
        }

        #endregion XML Methods

        #region Static Methods

        /// <summary>
        /// Returns the UTF-8 bytes of the Base64 text, not the raw bytes: "ab" becomes the bytes
        /// 0x61 0x62, then "YWI=", then those 4 ASCII bytes.
        /// </summary>
        public static byte[] EncodeTo64(string toEncode)
        {
            byte[] toEncodeAsBytes = System.Text.Encoding.UTF8.GetBytes(toEncode);
            string returnValue = System.Convert.ToBase64String(toEncodeAsBytes);
            return System.Text.Encoding.UTF8.GetBytes(returnValue);
        }

        #endregion Static Methods
    }
}
