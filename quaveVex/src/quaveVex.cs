/*
 * Converts web shop orders, read from the in-memory catalog lists of products, options, totals and
 * statuses, into warehouse sale or order documents through the WHPro data layer. SaveOrder picks a
 * sale or an order by DocumentType and calls GetPartner to find or create the customer by e-mail.
 * That call leaves the partner selected in WHPro.partners, which Init then reads, so it must come
 * first. SaveOrder then skips orders already imported, by matching the note prefix, and adds a
 * line for each ordered product and each chargeable total before saving. GetGoodID, GetPartner and
 * the existence checks build SQL text by concatenation, passing each value through SqlText.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Security;
using System.Windows.Forms;
using System.Security;
using JalreTia;
using JalreTia.Operations;
using Telbebex.Common.CommonModule;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using Telbebex.Operations;
using Telbebex.Setup;
using System.Text.RegularExpressions;

namespace quaveVex
{
    /// <summary>
    /// WarehousePro data exchange class
    /// </summary>
    public partial class quaveVex : DeviceServer
    {
        /// <summary>
        /// Initializes WHPro operation for data transffer
        /// </summary>
        /// <param name="order">Order from the site</param>
        /// <returns>True if operation is correctly transfered</returns>
        public bool SaveOrder(Order order)
        {
            // Both branches run the same steps; they differ in operation class, existence check
            // and how total lines are added.
            if (DocumentType == MIOperation.moSale)
            {

                // Must run before Init below, because Init takes WHPro.partners.Partner as it was
                // left selected here.
                GetPartner(order);

                // A non-zero result from finding ServerObject makes object 1 the selected object
                // instead, and Init takes whichever object is selected.
                if(WHPro.objects.Find(ServerObject) != 0) { WHPro.objects.Find(1); }
                // For order 57 this gives "Document57;". The trailing semicolon keeps the LIKE
                // prefix check from matching "Document570;".
                var documentId = "Document" + order.order_id + ";";

                if (SaleExist(documentId))
                    return true;

                operation = new SaleOperation(WHPro);
                ((SaleOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                // The note starts with the same prefix that SaleExist searches for, followed by
                // the status name. Find returns null when no status matches, and reading name then
                // throws.
                operation.baseOperation.DocNote = "Document" + order.order_id + ";" + catalog.order_statuses.Find(n => n.order_status_id == order.order_status_id).name;
                // Fixed at 1, so each line's price is the catalog price unchanged.
                double currencyValue = 1;
                
                List<Order_Product> list = catalog.order_products.FindAll(m => m.order_id == order.order_id);
                foreach (Order_Product item in list)
                {
                    // The shop's product_id is used directly as the warehouse good ID.
                    int index = item.product_id;
                    WHPro.goods.Find(index);
                    double price = (double) (item.price * currencyValue);
                    double quantity = item.quantity;
                    string option1 = "";
                    string option2 = "";
                    string option3 = "";
                    
                    // Options are read only if at least one of the Option1 to Option3 settings is
                    // non-empty. Each setting decides whether its dash-separated part of the
                    // option value is taken.
                    if (!string.IsNullOrEmpty(Option1) || !string.IsNullOrEmpty(Option2) || !string.IsNullOrEmpty(Option3))
                    {
                        // Only the first option row for this order product is used.
                        var option = catalog.order_options.Find(m => m.order_product_id == item.order_product_id);

                        // With value "Red-XL-Cotton" the three parts are "Red", "XL" and "Cotton".
                        // With "Red-XL" the third index throws and option3 stays empty. A null
                        // option throws in every block and leaves all three empty.
                        try
                        {
                            if (!string.IsNullOrEmpty(Option1))
                                option1 = option.value.Split('-')[0];
                        }
                        catch(Exception ex) { }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option2))
                                option2 = option.value.Split('-')[1];
                        }
                        catch (Exception ex) { }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option3))
                                option3 = option.value.Split('-')[2];
                        }
                        catch (Exception ex) { }
                    }
                    // In inventory mode a line needs a first option, so an empty one becomes "NA".
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.mwInventory && string.IsNullOrEmpty(option1)) option1 = "NA";
                    // If the good ID cannot be added, the line is booked on good 1 with the same
                    // quantity, price and options.
                    if (!operation.AddByID(index, quantity, price, option1, option2, option3))
                        operation.AddByID(1, quantity, price, option1, option2, option3);
                }

                // Totals become extra lines: tax, total and sub_total are skipped, and shipping is
                // added only when BoolOption4 is true. Any other code, such as a discount, is
                // added as a line whose good is found or created from the code text.
                List<Order_Total> order_totals = catalog.order_totals.FindAll(m => m.order_id == order.order_id);
                foreach(Order_Total order_total in order_totals)
                {
                    Order_Total total = order_total;
                    switch (total.code)
                    {
                        case "tax":
                        case "total":
                        case "sub_total":
                            continue;
                        case "shipping":
                            if (BoolOption4 == false)
                                continue;
                            break;
                    }
                    // GetGoodID may create a new good and, in inventory mode, a delivery, which
                    // changes the selected partner and object. The operation already took its
                    // partner and object at Init.
                    var index = GetGoodID(total.code);
                    if (WHPro.goods.Find(index) != 0) WHPro.goods.Find(1);
                    // The total's value is the price of a single unit, so a shipping total of 5.00
                    // adds one line of 1 × 5.00.
                    double price = total.value;
                    double quantity = 1;
                    var option1 = "";
                    var option2 = "";
                    var option3 = "";

                    // Total lines in a sale always carry "NA" as first option in inventory mode,
                    // because they have no shop options.
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.mwInventory) option1 = "NA";
                    operation.AddByID(index, quantity, price, option1, option2, option3);
                }
                // On failure the column named in InvalidData is shown in a message box, then
                // control falls through to return false.
                if (operation.Save())
                {
                    return true;
                }

                else
                {
                    if(operation.InvalidData != null) MessageBox.Show(operation.InvalidData.Value.ColumnName);
                }

            }

            else
            {
                // Same flow as the sale branch, but with an order operation and OrderExist.
                GetPartner(order);
                
                if (WHPro.objects.Find(ServerObject) != 0) { WHPro.objects.Find(1); }
                var documentId = "Document" + order.order_id + ";";
                
                if (OrderExist(documentId))
                    return true;

                // The shared operation field is replaced for each call, so only the last built
                // operation is kept.
                operation = new OrderOperation(WHPro);
                ((OrderOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                operation.baseOperation.DocNote = "Document" + order.order_id + ";" + catalog.order_statuses.Find(n => n.order_status_id == order.order_status_id).name;
                double currencyValue = 1;
                
                List<Order_Product> list = catalog.order_products.FindAll(m => m.order_id == order.order_id);
                foreach (Order_Product item in list)
                {
                    int index = item.product_id;
                    WHPro.goods.Find(index);
                    double price = (double)(item.price * currencyValue);
                    double quantity = item.quantity;
                    string option1 = "";
                    string option2 = "";
                    string option3 = "";
                    
                    if (!string.IsNullOrEmpty(Option1) || !string.IsNullOrEmpty(Option2) || !string.IsNullOrEmpty(Option3))
                    {
                        var option = catalog.order_options.Find(m => m.order_product_id == item.order_product_id);

                        try
                        {
                            if (!string.IsNullOrEmpty(Option1))
                                option1 =  option.value.Split('-')[0];
                        }
                        catch (Exception ex) { }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option2))
                                option2 = option.value.Split('-')[1];
                        }
                        catch (Exception ex) { }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option3))
                                option3 = option.value.Split('-')[2];
                        }
                        catch (Exception ex) { }
                    }
                    // Same "NA" rule as for sales, so order lines in inventory mode also carry a
                    // first option.
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.mwInventory && string.IsNullOrEmpty(option1)) option1 = "NA";
                    if (!operation.AddByID(index, quantity, price, option1, option2, option3))
                        operation.AddByID(1, quantity, price, option1, option2, option3);
                }
                
                List<Order_Total> order_totals = catalog.order_totals.FindAll(m => m.order_id == order.order_id);
                foreach (Order_Total order_total in order_totals)
                {
                    Order_Total total = order_total;
                    switch (total.code)
                    {
                        case "tax":
                        case "total":
                        case "sub_total":
                            continue;
                        case "shipping":
                            if (BoolOption4 == false)
                                continue;
                            break;
                    }
                    var index = GetGoodID(total.code);
                    if (WHPro.goods.Find(index) != 0) WHPro.goods.Find(1);
                    double price = total.value;
                    double quantity = 1;
                    // Unlike sales, order total lines are added without option arguments.
                    operation.AddByID(index, quantity, price);
                }
                if (operation.Save())
                {
                    return true;
                }

                else
                {
                    if(operation.InvalidData != null)
                    MessageBox.Show(operation.InvalidData.Value.ColumnName);
                }
            }
            // Reached only when Save returned false in either branch.
            return false;
        }
        /// <summary>
        /// Gets partner ID from order
        /// </summary>
        /// <param name="order">Order from the site</param>
        private void GetPartner(Order order)
        {
            // Finds the customer by e-mail and either creates a new partner or updates the found
            // one. Either way the result is left in WHPro.partners.Partner for SaveOrder.
            TPartner partner = new TPartner();
            // This TOP 1 query runs for every database type. On MySQL its result is then replaced
            // by the LIMIT 1 form below.
            object partnerId = WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = '" + SqlText(order.email) + "'");
            if (WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySQL)
                partnerId = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = '" + SqlText(order.email) + "' LIMIT 1");
            // A missing e-mail gives ID 0, which is then passed to Find.
            int eMailExists = partnerId == null ? 0 : Convert.ToInt32(partnerId);
            // A non-zero result from Find leads to creating a new partner from the order's payment
            // and shipping fields. Otherwise the selected partner is updated.
            if (WHPro.partners.Find(eMailExists) != 0)
            {
                // With partner codes up to 41 this gives "42". On an empty table the scalar is
                // DBNull, whose text is empty, so the next line sets "1".
                partner.Code = WHPro.dbApp.ExecuteScalar("SELECT Max(Code)+1 FROM partners").ToString();
                if (String.IsNullOrEmpty(partner.Code)) partner.Code = "1";
                partner.Company = order.payment_company;
                partner.Bulstat = order.payment_tax_id;
                partner.Address = order.payment_address1;
                partner.Phone = order.telephone;
                partner.Fax = order.fax;
                partner.email = order.email;
                partner.TaxNo = order.payment_tax_id;
                partner.MOL = order.payment_firstname + " " + order.payment_lastname;
                // Company is assigned again from the shipping company, falling back to the payer's
                // first and last name. This replaces the payment company set above.
                partner.Company = order.shipping_company;
                if(string.IsNullOrEmpty(partner.Company)) partner.Company = order.payment_firstname + " " + order.payment_lastname;
                partner.City = order.payment_city;
                partner.Search = partner.Company;
                partner.DisplayAddress = order.shipping_address1;
                partner.DisplayCompany = order.shipping_company;
                if (String.IsNullOrEmpty(partner.DisplayCompany)) partner.DisplayCompany = order.payment_firstname + " " + order.payment_lastname;
                partner.DisplayCity = order.shipping_city;
                partner.DisplayPhone = order.telephone;
                partner.DisplayMOL = order.shipping_firstname + " " + order.shipping_lastname;
                partner.GroupID = GetPartnerGroup();
                partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.MainPriceGroup;
                partner.Discount = 0;
                // Bank fields and CardNumber get a single space rather than an empty string.
                partner.BankAcct = " ";
                partner.BankCode = " ";
                partner.BankName = " ";
                partner.BankVATAcct = " ";
                partner.Type = Telbebex.Common.CommonModule.PartnerType.ptCorporateClient;
                // New partners store shipping and payment method names in Note1 and Note2.
                partner.Note1 = order.shipping_method;
                partner.Note2 = order.payment_method;
                partner.IsVeryUsed = true;
                partner.Disabled = false;
                partner.CardNumber = " ";
                WHPro.partners.Partner = partner;
                // The result of Add is not acted on; SaveOrder continues with whatever partner is
                // selected.
                if (!WHPro.partners.Add())
                {
                }
            }

            else
            {
                // Each order field overwrites the stored one only when non-empty, so blank shop
                // fields keep existing data.
                partner = WHPro.partners.Partner;
                if (!String.IsNullOrEmpty(order.payment_company)) 
                    partner.Company = order.payment_company;
                if (!String.IsNullOrEmpty(order.payment_address1))     
                    partner.Address = order.payment_address1;
                if (!String.IsNullOrEmpty(order.telephone))    
                    partner.Phone = order.telephone;
                if (!String.IsNullOrEmpty(order.fax))    
                    partner.Fax = order.fax;
                if (!String.IsNullOrEmpty(order.email))    
                    partner.email = order.email;
                if (!String.IsNullOrEmpty(order.payment_tax_id))    
                    partner.TaxNo = order.payment_tax_id;
                if (!String.IsNullOrEmpty(order.payment_firstname + " " + order.payment_lastname)) 
                    partner.MOL = order.payment_firstname + " " + order.payment_lastname;
                if (!String.IsNullOrEmpty(order.payment_company))       
                    partner.Company = order.payment_company;
                if (!String.IsNullOrEmpty(order.payment_city))        
                    partner.City = order.payment_city;
                // Existing partners get payment and shipping codes in Note1 and Note2, whereas new
                // ones get method names.
                if (!String.IsNullOrEmpty(order.payment_code))        
                    partner.Note1 = order.payment_code;
                if (!String.IsNullOrEmpty(order.shipping_code))        
                    partner.Note2 = order.shipping_code;
                if (!String.IsNullOrEmpty(order.shipping_address1))        
                    partner.DisplayAddress = order.shipping_address1;
                if (!String.IsNullOrEmpty(order.shipping_company))        
                    partner.DisplayCompany = order.shipping_company;
                if (!String.IsNullOrEmpty(order.shipping_city))        
                    partner.DisplayCity = order.shipping_city;
                if (!String.IsNullOrEmpty(order.telephone))        
                    partner.DisplayPhone = order.telephone;
                if (!String.IsNullOrEmpty(order.shipping_firstname + " " + order.shipping_lastname))
                    partner.DisplayMOL = order.shipping_firstname + " " + order.shipping_lastname;
                WHPro.partners.Partner = partner;
                // As with Add, a failed Edit is not acted on.
                if (!WHPro.partners.Edit())
                {
                }
            }
        }
        /// <summary>
        /// Checks whether the documents already exists
        /// </summary>
        /// <param name="id">Document unique identificator</param>
        /// <returns>True if document exists</returns>
        private bool OrderExist(String id)
        {
            // Matches any operation of this OperType whose note starts with the given prefix. The
            // prefix is the "Document{id};" text that SaveOrder writes at the start of DocNote.
            var query = "SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + SqlText(id) + "%'";
            DataSet ds = WHPro.dbApp.ExecuteDataset(query, "operations");
            // Any matching row counts as existing; zero rows means the order has not been
            // imported.
            return ds.Tables[0].Rows.Count > 0;
        }
        /// <summary>
        /// Checks whether the documents already exists
        /// </summary>
        /// <param name="id">Document unique identificator</param>
        /// <returns>True if document exists</returns>
        private bool SaleExist(String id)
        {
            // Same prefix check as OrderExist, but with the OperType value used for sales.
            var query = "SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + SqlText(id) + "%'";
            DataSet ds = WHPro.dbApp.ExecuteDataset(query, "operations");
            return ds.Tables[0].Rows.Count > 0;
        }
        /// <summary>
        /// Searches good by provided barcode or good code and creates it when it is missing
        /// </summary>
        /// <param name="parameter">barcode or good code</param>
        /// <returns>Good ID</returns>
        private int GetGoodID(string parameter)
        {
            // Returns good 1 when the match has a null ID.
            int returnValue = 1;
            string value = SqlText(parameter);
            // Code, Barcode1 and Barcode2 must match exactly, but Barcode3 matches when it
            // contains the value anywhere. Only the first row's ID is used when several goods
            // match.
            using (DataSet ds = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Code = '" + value + "' OR Barcode1 ='" + value + "' OR  Barcode2 ='" + value + "' OR Barcode3 LIKE '%" + value + "%' ", "goods"))
            {
                if (ds.Tables[0].Rows.Count > 0)
                {
                    if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull))
                        return 1;
                    returnValue = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
                }
                else
                {
                    // With no match, a standard good is created whose name, code and display name
                    // are the raw parameter. It has zero prices, "pcs" measures and ratio 1.
                    TGood good = new TGood();
                    good.Name = parameter;
                    good.Code = parameter;
                    good.DisplayName = parameter;
                    good.GroupID = -1;
                    good.IsRecipe = false;
                    good.IsVeryUsed = false;
                    good.Measure1 = "pcs";
                    good.Measure2 = "pcs";
                    good.MinQtty = 0;
                    good.NominalQtty = 0;
                    good.PriceIn = 0;
                    good.PriceOut = 0;
                    good.PriceOut1 = 0;
                    good.PriceOut2 = 0;
                    good.PriceOut3 = 0;
                    good.PriceOut4 = 0;
                    good.PriceOut5 = 0;
                    good.PriceOut6 = 0;
                    good.PriceOut7 = 0;
                    good.PriceOut8 = 0;
                    good.PriceOut9 = 0;
                    good.PriceOut10 = 0;
                    good.Ratio = 1;
                    good.BarCode1 = " ";
                    good.BarCode2 = " ";
                    good.BarCode3 = " ";
                    good.Catalog1 = " ";
                    good.Catalog2 = " ";
                    good.Catalog3 = " ";
                    good.Type = Telbebex.Common.CommonModule.GoodType.gtStandard;
                    good.VATGroupID = 1;
                    JalreTia.GlobalData.WHPro.goods.Good = good;
                    JalreTia.GlobalData.WHPro.goods.Add();
                    // Reads the ID of the good just added from WHPro.goods.Good.
                    returnValue = WHPro.goods.Good.ID;
                    // In inventory mode the new good gets a delivery of 1000000 units at price 0
                    // with option "NA". The delivery uses partner 1 and the server object, or
                    // object 1, which leaves those selected afterwards.
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.mwInventory)
                    {
                        DeliveryOperation delivery = new DeliveryOperation(WHPro);
                        WHPro.partners.Find(1);
                        if (WHPro.objects.Find(ServerObject) != 0) { WHPro.objects.Find(1); }
                        delivery.Init(WHPro.partners.Partner, WHPro.objects.Object);
                        delivery.AddByID(returnValue, 1000000, 0, "NA", "", "");
                        delivery.Save();
                        // Clear runs after Save, whatever Save returned.
                        delivery.Clear();
                    }
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Gets partners ID
        /// </summary>
        /// <param name="parameter">Search parameter</param>
        /// <returns>Partner ID</returns>
        private long GetPartnerID(string parameter)
        {
            // Returns 1 when no partner has the code or its ID is null. The int is widened to the
            // long return type.
            int returnValue = 1;
            using (DataSet ds = WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + SqlText(parameter) + "'", "partners"))
            {
                if (ds.Tables[0].Rows.Count > 0)
                {
                    if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull))
                        return 1;
                    returnValue = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Gets objects ID
        /// </summary>
        /// <param name="parameter">Search parameter</param>
        /// <returns>Object ID</returns>
        private long GetObjectID(string parameter)
        {
            // Same lookup as GetPartnerID on the objects table, with 1 as the default.
            int returnValue = 1;
            using (DataSet ds = WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + SqlText(parameter) + "'", "objects"))
            {
                if (ds.Tables[0].Rows.Count > 0)
                {
                    if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull))
                        return 1;
                    returnValue = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Adds queries to main query string
        /// </summary>
        /// <param name="mainString">String to add</param>
        /// <param name="stringToAdd">String with adding param</param>
        /// <returns>Query string</returns>
        private string AddQuery(string mainString, string stringToAdd)
        {
            // Joins SELECT statements with UNION. With mainString empty or null and "A" to add,
            // the result is "A"; with "A" and "B" it is "A UNION B".
            if (String.IsNullOrEmpty(mainString))
            {
                mainString = stringToAdd;
            }
            else
            {
                mainString += " UNION " + stringToAdd;
            }
            return mainString;
        }
        /// <summary>
        /// Translates string
        /// </summary>
        /// <param name="stringToLocalize">Input string</param>
        /// <returns>Translated sting</returns>
        private string LocaleString(string stringToLocalize)
        {
            // Passes the text to the global TranslateManager and returns its result.
            return JalreTia.GlobalData.TranslateManager.Localize(stringToLocalize);
        }
        /// <summary>
        /// Returns type
        /// </summary>
        /// <returns>Type of the class</returns>
        public override String ToString()
        {
            // Returns the SERVER_TYPE_NAME constant instead of the default type name.
            return SERVER_TYPE_NAME;
        }

        private static string Escape(string text)
        {
            // SecurityElement.Escape replaces the XML special characters <, >, &, " and ' with
            // entity references.
            string escapedText = System.Security.SecurityElement.Escape(text);
            return escapedText;
        }
        public static string RemoveAccents(string inputString)
        {
            // Maps listed accented lowercase letters to plain ASCII, one regex per target letter,
            // applied in the order below. Uppercase accented letters are not listed and pass
            // through unchanged.
            string withAccent = inputString;
            Regex regex1 = new Regex(@"[á|à|ä|â]",
               RegexOptions.Compiled);
            Regex regex2 = new Regex(@"[é|è|ë|ê|ě]",
               RegexOptions.Compiled);
            Regex regex3 = new Regex(@"[í|ì|ï|î]",
               RegexOptions.Compiled);
            Regex regex4 = new Regex(@"[ó|ò|ö|ô]",
               RegexOptions.Compiled);
            Regex regex5 = new Regex(@"[ú|ù|ü|û|ů]",
               RegexOptions.Compiled);
            Regex regex6 = new Regex(@"[š]",
              RegexOptions.Compiled);
            Regex regex7 = new Regex(@"[č]",
               RegexOptions.Compiled);
            Regex regex8 = new Regex(@"[ř]",
               RegexOptions.Compiled);
            Regex regex9 = new Regex(@"[ž]",
              RegexOptions.Compiled);
            Regex regex10 = new Regex(@"[ý]",
              RegexOptions.Compiled);
            Regex regex11 = new Regex(@"[ť]",
              RegexOptions.Compiled);
            Regex regex12 = new Regex(@"[ď]",
              RegexOptions.Compiled);
            Regex regex13 = new Regex(@"[ñ|ň]",
              RegexOptions.Compiled);


            // For example "déjà vu" becomes "deja vu" and "žluťoučký" becomes "zlutoucky".
            withAccent = regex1.Replace(withAccent, "a");
            withAccent = regex2.Replace(withAccent, "e");
            withAccent = regex3.Replace(withAccent, "i");
            withAccent = regex4.Replace(withAccent, "o");
            withAccent = regex5.Replace(withAccent, "u");
            withAccent = regex6.Replace(withAccent, "s");
            withAccent = regex7.Replace(withAccent, "c");
            withAccent = regex8.Replace(withAccent, "r");
            withAccent = regex9.Replace(withAccent, "z");
            withAccent = regex10.Replace(withAccent, "y");
            withAccent = regex11.Replace(withAccent, "t");
            withAccent = regex12.Replace(withAccent, "d");
            withAccent = regex13.Replace(withAccent, "n");
            return withAccent;
        }
        /// <summary>
        /// Prepares a value for use inside a quoted SQL string
        /// </summary>
        /// <param name="value">Input value</param>
        /// <returns>Value with quotes escaped</returns>
        private string SqlText(string value)
        {
            // Null becomes an empty string, so a null value compares against ''.
            if (value == null)
                return "";
            // Doubling quotes keeps the value inside the quoted literal: O'Brien becomes O''Brien.
            value = value.Replace("'", "''");
            // On MySQL backslashes are doubled as well, so a\b becomes a\\b. Quotes are doubled
            // first, so the added quotes are not affected by this step.
            if (WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySQL)
                value = value.Replace("\\", "\\\\");
            return value;
        }
    }
}
