/*
 * Imports shop orders into the warehouse database and answers the shop for each one it books. The
 * XML returned by the shop is mapped onto the nested _Order types by ParseNode, which matches
 * element names to field names through reflection. GetOrdersData then passes each order to
 * SaveOrder. SaveOrder upserts the customer, selects partner and warehouse object, and skips notes
 * already booked. It then builds a sale or a client order from the item lines and the shipping,
 * coupon, voucher and cod lines. These steps share the nomenclatures' current Partner, Object and
 * Good, which each Find call moves, and the operation field.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Collections;
using JalreTia;
using Telbebex.Common;
using Telbebex.Nomenclatures;
using Managers = JalreTia.Managers;
using TPartner = Telbebex.Common.CommonModule.TPartner;
using TGood = Telbebex.Common.CommonModule.TGood;
using GoodPriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup;
using PartnerType = Telbebex.Common.CommonModule.PartnerType;
using GoodType = Telbebex.Common.CommonModule.GoodType;

namespace Warehouse.ObviZaDataExchange
{
    public partial class ObviZa
    {
        /// <summary>
        /// StartWorking replaces this value with StringOption0, trimmed and upper-cased.
        /// </summary>
        static string defaultCurrency = "BGN";

        /// <summary>
        /// The double underscore makes IsMyTypeList treat a field of this type as a list. Each
        /// child element of the list node becomes one new _Order, built through the type of the
        /// list's indexer.
        /// </summary>
        public class __Orders : List<_Order>
        {

        }

        /// <summary>
        /// Field names must equal the XML element names exactly, because ParseNode finds fields
        /// with GetField(node.Name). Every value stays as raw text and is converted only where
        /// SaveOrder uses it.
        /// </summary>
        public class _Order
        {
            public string OrderTimestamp;
            public string OrderID;
            public string OrderCustomerInstructions;
            public string OrderCustomerEmail;
            public string OrderIPAddress;
            public string OrderCheckoutModuleName;
            public string OrderCustomerLanguageCheckoutModuleName;
            public string OrderShippingModuleName;
            public string OrderCustomerLanguageShippingModuleName;
            public string OrderShippingMethodName;
            public string OrderCustomerLanguageShippingMethodName;
            public string OrderShippingTrackingNo;
            public string OrderShippingNotes;
            public string OrderPaymentModuleName;
            public string OrderCustomerLanguagePaymentModuleName;
            public string OrderPaymentModuleIntegration;
            public string OrderPaymentNotes;
            public string OrderPaymentTransactionNo;
            public string OrderBillingFirstName;
            public string OrderBillingLastName;
            public string OrderBillingCompany;
            public string OrderBillingPhone;
            public string OrderBillingFax;
            public string OrderBillingAddress1;
            public string OrderBillingAddress2;
            public string OrderBillingCity;
            public string OrderBillingState;
            public string OrderBillingStateCode;
            public string OrderBillingCountry;
            public string OrderBillingCountryCode2;
            public string OrderBillingZip;
            public string OrderShipToBillingAddress;
            public string OrderShippingFirstName;
            public string OrderShippingLastName;
            public string OrderShippingCompany;
            public string OrderShippingPhone;
            public string OrderShippingFax;
            public string OrderShippingAddress1;
            public string OrderShippingAddress2;
            public string OrderShippingCity;
            public string OrderShippingState;
            public string OrderShippingStateCode;
            public string OrderShippingCountry;
            public string OrderShippingCountryCode2;
            public string OrderShippingZip;
            public string OrderTotal;
            public string OrderCurrencyCode;
            public string OrderTotalPayAmount;
            public string OrderTotalPayCurrencyCode;

            /// <summary>
            /// ParseNode adds to this existing list and never assigns it, so the constructor must
            /// create it.
            /// </summary>
            public _Order.__OrderItems OrderItems;

            public class __OrderItems : List<_OrderItem>
            { }
            /// <summary>
            /// The constructor creates the option list for the same reason the order creates its
            /// lists: ParseNode calls Add on the current value.
            /// </summary>
            public class _OrderItem
            {
                public string OrderItemProductCode;
                public string OrderItemProductName;
                public string OrderItemCustomerLanguageProductName;
                public string OrderItemQty;
                public string OrderItemDiscount;
                public string OrderItemCustomerCurrencyDiscount;
                public string OrderItemPrice;
                public string OrderItemCustomerCurrencyPrice;
                public string OrderItemTotal;
                public string OrderItemCustomerCurrencyTotal;

                public __OrderItemLocalOptions OrderItemLocalOptions;

                public _OrderItem()
                {
                    OrderItemLocalOptions = new __OrderItemLocalOptions();
                }

                public class __OrderItemLocalOptions : List<_OrderItemLocalOption>
                { }
                /// <summary>
                /// SaveOrder reads OrderItemLocalOptionName from the option whose group name equals
                /// Option1, Option2 or Option3.
                /// </summary>
                public class _OrderItemLocalOption
                {
                    public string OrderItemLocalOptionPriceModValue;
                    public string OrderItemLocalOptionPrice;
                    public string OrderItemLocalOptionCustomerCurrencyPrice;
                    public string OrderItemLocalOptionGroupName;
                    public string OrderItemCustomerLanguageLocalOptionGroupName;
                    public string OrderItemLocalOptionName;
                    public string OrderItemCustomerLanguageLocalOptionName;
                    public string OrderItemLocalOptionUserText;
                }
            }

            /// <summary>
            /// Only lines whose type is shipping, coupon, voucher or cod become document lines;
            /// SaveOrder skips every other type.
            /// </summary>
            public _Order.__OrderTotalLines OrderTotalLines;
            public class __OrderTotalLines : List<_OrderTotalLine>
            { }
            public class _OrderTotalLine
            {
                public string OrderTotalLineType;
                public string OrderTotalLineName;
                public string OrderTotalLineCustomerLanguageName;
                public string OrderTotalLineAmount;
                public string OrderTotalLineCustomerCurrencyAmount;

            }


            /// <summary>
            /// Both lists exist before parsing, so an order with no items or totals ends with empty
            /// lists, not null ones.
            /// </summary>
            public _Order()
            {
                OrderItems = new __OrderItems();
                OrderTotalLines = new __OrderTotalLines();
            }
        }


        /// <summary>
        /// StartWorking copies these three values from the server settings.
        /// </summary>
        static bool boolOption0 = false;
        static string objectsGroupsList = "";
        static string objectsGroupsIDList = "";


        /// <summary>
        /// An order is answered only when SaveOrder returns true. A duplicate or a failed save
        /// leaves that order's shop status and the stored number as they were. The stored number is
        /// the ID of the last order saved in this pass, and GetDataFromERP sends it as
        /// afterOrderId.
        /// </summary>
        private void GetOrdersData()
        {
            foreach (_Order order in Orders)
            {
                if (!SaveOrder(order))
                    continue;

                // GetDataFromERP has already trimmed any trailing '/' from HTTPAddress, so this
                // path is not doubled.
                Uri address = new Uri(HTTPAddress + "/modules/extra/vendors/api.php");
                using (System.Net.WebClient client = new System.Net.WebClient())
                {
                    System.Collections.Specialized.NameValueCollection values = new System.Collections.Specialized.NameValueCollection();
                    values["action"] = "updateorder";
                    values["username"] = UserLogin;
                    values["secret"] = UserPassword;
                    values["version"] = "1.0";
                    values["orderId"] = order.OrderID;
                    values["orderStatus"] = "5";

                    client.UploadValues(address, "POST", values);
                    // The number is stored only after UploadValues returns. A failing request
                    // throws out of this loop, and the tick handler's catch stops the server.
                    GlobalData.UpdateProperty("ObvizaLastOrderNumber", order.OrderID);
                }
            }
        }

        public void SaveCustomer(_Order order)
        {
            // Customers are matched by e-mail only. An order without an e-mail matches no one and
            // makes a new partner.
            object id = WHPro.config.DatabaseType == TDBAccessType.MySql ? null : WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = ?", new object[] { order.OrderCustomerEmail ?? "" });
            if (WHPro.config.DatabaseType == TDBAccessType.MySql)
            {
                id = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = ? LIMIT 1", new object[] { order.OrderCustomerEmail ?? "" });
            }
            // ID 0 is used when no row matches or the e-mail is empty. Unless Find reports Found
            // for it, a new partner is added.
            int partnerID = id == null || string.IsNullOrEmpty(order.OrderCustomerEmail) ? 0 : Convert.ToInt32(id);

            if (((Nomenclature)WHPro.partners).Find(partnerID) != INomenclature.SearchResultsType.Found)
            {
                TPartner p = new TPartner();
                // A single space fills each field that has no source value in the order.
                p.Code = " ";
                // An empty shipping company falls back to the shipping names joined by a space,
                // for example "A" and "B" give "A B". Search copies the same text.
                p.Company = string.IsNullOrEmpty(order.OrderShippingCompany) ? order.OrderShippingFirstName + " " + order.OrderShippingLastName : order.OrderShippingCompany;
                p.Bulstat = " ";
                p.Address = order.OrderShippingAddress1;
                p.Phone = order.OrderShippingPhone;
                p.Fax = order.OrderShippingFax;
                p.email = order.OrderCustomerEmail;
                p.TaxNo = " ";
                p.MOL = order.OrderShippingFirstName + " " + order.OrderShippingLastName;
                p.City = order.OrderShippingCity;
                p.Search = p.Company;
                // Display fields take the billing address, company and phone, but DisplayMOL uses
                // the shipping names.
                p.DisplayAddress = order.OrderBillingAddress1;
                p.DisplayCompany = string.IsNullOrEmpty(order.OrderBillingCompany) ? order.OrderBillingFirstName + " " + order.OrderBillingLastName : order.OrderBillingCompany;
                p.DisplayCity = order.OrderBillingCity;
                p.DisplayPhone = order.OrderBillingPhone;
                p.DisplayMOL = order.OrderShippingFirstName + " " + order.OrderShippingLastName;
                // New partners go into the shop's partner group, created on demand by
                // GetObviZaPartnerGroup.
                p.GroupID = GetObviZaPartnerGroup();
                p.PriceGroup = GoodPriceGroup.First;
                p.Discount = 0;
                p.BankAcct = " ";
                p.BankCode = " ";
                p.BankName = " ";
                p.BankVATAcct = " ";
                p.Type = PartnerType.Customer;
                p.Note1 = order.OrderCustomerInstructions;
                p.Note2 = " ";
                p.IsVeryUsed = true;
                p.Disabled = false;
                p.CardNumber = " ";
                WHPro.partners.Partner = p;
                bool add = ((Nomenclature)WHPro.partners).Add();
            }
            else
            {
                // The edit works on WHPro.partners.Partner as it stands after Find. It overwrites
                // contact, address and note fields from this order but leaves code, group, bank
                // and discount fields alone.
                TPartner p = WHPro.partners.Partner;
                p.Company = string.IsNullOrEmpty(order.OrderShippingCompany) ? order.OrderShippingFirstName + " " + order.OrderShippingLastName : order.OrderShippingCompany;
                p.Address = order.OrderShippingAddress1;
                p.Phone = order.OrderShippingPhone;
                p.Fax = order.OrderShippingFax;
                p.email = order.OrderCustomerEmail;
                p.MOL = order.OrderShippingFirstName + " " + order.OrderShippingLastName;
                p.City = order.OrderShippingCity;
                p.Search = p.Company;
                p.DisplayAddress = order.OrderBillingAddress1;
                p.DisplayCompany = string.IsNullOrEmpty(order.OrderBillingCompany) ? order.OrderBillingFirstName + " " + order.OrderBillingLastName : order.OrderBillingCompany;
                p.DisplayCity = order.OrderBillingCity;
                p.DisplayPhone = order.OrderBillingPhone;
                p.DisplayMOL = order.OrderShippingFirstName + " " + order.OrderShippingLastName;
                p.PriceGroup = GoodPriceGroup.First;
                p.Note1 = order.OrderCustomerInstructions;
                WHPro.partners.Partner = p;
                bool add = WHPro.partners.Edit();
            }
        }

        /// <summary>
        /// Returns true only when the document is saved. A note already booked, or a failed save,
        /// returns false, and GetOrdersData then skips the shop update. Anything other than Sale is
        /// booked as a client order.
        /// </summary>
        public bool SaveOrder(_Order order)
        {
            SaveCustomer(order);

            if (DocumentType == MIOperation.Sale)
            {
                #region Sale 
                // GetPartner must run before Init, because Init takes the current partner and
                // object.
                GetPartner(order);

                // When the configured ServerObject is not found, object 1 is selected instead.
                if (((Nomenclature)WHPro.objects).Find(ServerObject) != INomenclature.SearchResultsType.Found)
                    ((Nomenclature)WHPro.objects).Find(1);//Основен склад

                // The note key ends with ';' because the existence check matches it as a LIKE
                // prefix. Without it, order 12 would match a booked "Document123;".
                string s = "Document" + order.OrderID + ";";
                if (SaleExist(s))
                    return false;

                // Init runs before the line loops. GetGoodID may then move the current partner and
                // object in Demo mode without changing this document.
                operation = new JalreTia.Operations.SaleOperation(WHPro);
                ((JalreTia.Operations.SaleOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                operation.baseOperation.DocNote = "Document" + order.OrderID + ";";

                // Texts are parsed with the invariant culture, so "12.50" reads as 12.5 whatever
                // the machine culture. Non-numeric text throws.
                double tform = Convert.ToDouble(order.OrderTotalPayAmount, System.Globalization.CultureInfo.InvariantCulture);

                foreach (_Order._OrderItem row in order.OrderItems)
                {
                    // Only the part before the first '-' is looked up, so "ABC-RED-XL" searches
                    // for "ABC". An unmatched code is booked as good 1.
                    int id = GetGoodID(row.OrderItemProductCode.Split('-')[0]);
                    ((Nomenclature)WHPro.goods).Find(id);
                    double price = Convert.ToDouble(row.OrderItemPrice, System.Globalization.CultureInfo.InvariantCulture);
                    double quantity = Convert.ToDouble(row.OrderItemQty, System.Globalization.CultureInfo.InvariantCulture);
                    string pos1option1 = "";
                    string pos1option2 = "";
                    string pos1option3 = "";
                    // List.Find returns null when no option has the configured group name. Reading
                    // its name then throws, the empty catch swallows it, and that option stays "".
                    if (!string.IsNullOrEmpty(Option1) || !string.IsNullOrEmpty(Option2) || !string.IsNullOrEmpty(Option3))
                    {
                        try
                        {
                            if (!string.IsNullOrEmpty(Option1))
                                pos1option1 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option1).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option2))
                                pos1option2 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option2).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option3))
                                pos1option3 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option3).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }

                    }

                    // In Demo mode an empty first option becomes "NA" before the line is added.
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.Demo)
                        if (String.IsNullOrEmpty(pos1option1))
                            pos1option1 = "NA";

                    operation.AddByID(id, quantity, price, pos1option1, pos1option2, pos1option3);
                }

                foreach (_Order._OrderTotalLine row in order.OrderTotalLines)
                {
                    // The type is lower-cased only for this test. The four kept types break out of
                    // the switch, and every other type continues to the next line.
                    switch (row.OrderTotalLineType.ToLower())
                    {
                        case "shipping":
                        case "coupon":
                        case "voucher":
                        case "cod":
                            break;
                        default:
                            continue;
                    }
                    // GetGoodID receives the type as written. It creates a missing good only when
                    // the text is exactly one of the four lower-case names; otherwise it returns
                    // 1.
                    int id = GetGoodID(row.OrderTotalLineType);
                    if (((Nomenclature)WHPro.goods).Find(id) != INomenclature.SearchResultsType.Found)
                        ((Nomenclature)WHPro.goods).Find(1);

                    // The line amount is booked as the unit price with quantity 1.
                    double price = Convert.ToDouble(row.OrderTotalLineAmount, System.Globalization.CultureInfo.InvariantCulture);
                    double quantity = 1;

                    string pos1option1 = "";
                    string pos1option2 = "";
                    string pos1option3 = "";
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.Demo)
                        pos1option1 = "NA";

                    operation.AddByID(id, quantity, price, pos1option1, pos1option2, pos1option3);
                }
                // When the save fails, the column named in InvalidData is shown in a message box
                // and the method falls through to return false.
                if (operation.Save())
                    return true;

                if (operation.InvalidData.HasValue)
                    System.Windows.Forms.MessageBox.Show(operation.InvalidData.Value.ColumnName);
                #endregion
            }
            else
            {
                #region Order
                // The branch follows the sale branch, with three differences. DocDate is not set,
                // OrderExist is checked instead of SaleExist, and total lines are added without
                // option values.
                GetPartner(order);

                if (((Nomenclature)WHPro.objects).Find(ServerObject) != INomenclature.SearchResultsType.Found)
                    ((Nomenclature)WHPro.objects).Find(1);//Основен склад
                string s = "Document" + order.OrderID + ";";
                if (OrderExist(s))
                    return false;

                operation = new JalreTia.Operations.OrderOperation(WHPro);
                ((JalreTia.Operations.OrderOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocNote = "Document" + order.OrderID + ";";

                double tform = Convert.ToDouble(order.OrderTotalPayAmount, System.Globalization.CultureInfo.InvariantCulture);

                double count = 1;
                foreach (_Order._OrderItem row in order.OrderItems)
                {
                    int id = GetGoodID(row.OrderItemProductCode.Split('-')[0]);
                    ((Nomenclature)WHPro.goods).Find(id);

                    double price = Convert.ToDouble(row.OrderItemPrice, System.Globalization.CultureInfo.InvariantCulture);
                    double quantity = Convert.ToDouble(row.OrderItemQty, System.Globalization.CultureInfo.InvariantCulture);
                    string pos1option1 = "";
                    string pos1option2 = "";
                    string pos1option3 = "";
                    if (!string.IsNullOrEmpty(Option1) || !string.IsNullOrEmpty(Option2) || !string.IsNullOrEmpty(Option3))
                    {
                        try
                        {
                            if (!string.IsNullOrEmpty(Option1))
                                pos1option1 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option1).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option2))
                                pos1option2 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option2).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(Option3))
                                pos1option3 = row.OrderItemLocalOptions.Find(option => option.OrderItemLocalOptionGroupName == Option3).OrderItemLocalOptionName;
                        }
                        catch (Exception)
                        {
                        }
                    }

                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.Demo)
                        if (String.IsNullOrEmpty(pos1option1))
                            pos1option1 = "NA";

                    operation.AddByID(id, quantity, price, pos1option1, pos1option2, pos1option3);
                }

                foreach (_Order._OrderTotalLine row in order.OrderTotalLines)
                {
                    switch (row.OrderTotalLineType.ToLower())
                    {
                        case "shipping":
                        case "coupon":
                        case "voucher":
                        case "cod":
                            break;
                        default:
                            continue;
                    }
                    int id = GetGoodID(row.OrderTotalLineType);
                    if (((Nomenclature)WHPro.goods).Find(id) != INomenclature.SearchResultsType.Found)
                        ((Nomenclature)WHPro.goods).Find(1);

                    double price = Convert.ToDouble(row.OrderTotalLineAmount, System.Globalization.CultureInfo.InvariantCulture);
                    double quantity = 1;
                    // This three-argument overload passes no option values, so Demo mode adds no
                    // "NA" here.
                    operation.AddByID(id, quantity, price);
                }
                if (operation.Save())
                    return true;

                if (operation.InvalidData.HasValue)
                {
                    System.Windows.Forms.MessageBox.Show(operation.InvalidData.Value.ColumnName);
                }
                #endregion
            }
            return false;
        }

        /// <summary>
        /// Selects the partner whose e-mail matches the order, so that SaveOrder's Init picks it
        /// up.
        /// </summary>
        private void GetPartner(_Order order)
        {
            TPartner p = new TPartner();
            // Without an e-mail the partner is the one SaveCustomer has just added.
            if (string.IsNullOrEmpty(order.OrderCustomerEmail)) return;

            object id = WHPro.config.DatabaseType == TDBAccessType.MySql ? null : WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = ?", new object[] { order.OrderCustomerEmail ?? "" });
            if (WHPro.config.DatabaseType == TDBAccessType.MySql)
            {
                id = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = ? LIMIT 1", new object[] { order.OrderCustomerEmail ?? "" });
            }
            // Find's result is not checked. With no matching row, ID 0 is looked up.
            int partnerID = id == null ? 0 : Convert.ToInt32(id);
            ((Nomenclature)WHPro.partners).Find(partnerID);
        }
        /// <summary>
        /// Returns true when any operation with OperType 19 has a note starting with the given key.
        /// </summary>
        private bool OrderExist(string id)
        {
            DataSet ds =
                WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE ?", new object[] { id + "%" });
            return ds.Tables[0].Rows.Count > 0;
        }
        /// <summary>
        /// Same check as OrderExist, but for operations with OperType 2.
        /// </summary>
        private bool SaleExist(string id)
        {
            DataSet ds =
                WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE ?", new object[] { id + "%" });
            return ds.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Returns 1 when nothing matches, so an unknown code is booked against good 1. Barcode3 is
        /// matched as a substring; a good whose code or first two barcodes equal the text wins over
        /// one that only holds it in Barcode3.
        /// </summary>
        private int GetGoodID(string parameter)
        {
            // 1 is also returned when the matched row's ID is DBNull.
            int id = 1;
            DataSet ds =
                WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID, Code, Barcode1, Barcode2 FROM goods WHERE Code = ? OR Barcode1 = ? OR  Barcode2 = ? OR Barcode3 LIKE ? ", new object[] { parameter, parameter, parameter, "%" + parameter + "%" });
            if (ds.Tables[0].Rows.Count > 0)
            {
                // Example: for "AB", a row with Barcode3 "XABX" and a row with Code "AB" both
                // match. Array.Find picks the second row. When no row matches exactly, the first
                // row returned is used.
                DataRow row = Array.Find(ds.Tables[0].Select(), r => parameter.Equals(r["Code"]) || parameter.Equals(r["Barcode1"]) || parameter.Equals(r["Barcode2"])) ?? ds.Tables[0].Rows[0];
                if (row["ID"].GetType() == typeof(DBNull))
                    return 1;
                id = Convert.ToInt32(row["ID"]);
            }
            else//За нова доставка и купони
            {
                // Only these four exact names create a good. Any other unknown text returns 1.
                if (parameter == "shipping" || parameter == "coupon" || parameter == "voucher" || parameter == "cod")
                {
                    #region Добавяне на доставка
                    // The new good uses the name as code and display name, with zero prices, ratio
                    // 1 and single-space placeholders.
                    TGood g = new TGood();
                    g.Name = parameter;
                    g.Code = parameter;
                    g.DisplayName = parameter;
                    g.GroupID = -1;
                    g.IsRecipe = false;
                    g.IsVeryUsed = false;
                    g.Measure1 = "pcs";
                    g.Measure2 = "pcs";
                    g.MinQtty = 0;
                    g.NominalQtty = 0;
                    g.PriceIn = 0;
                    g.PriceOut = 0;
                    g.PriceOut1 = 0;
                    g.PriceOut2 = 0;
                    g.PriceOut3 = 0;
                    g.PriceOut4 = 0;
                    g.PriceOut5 = 0;
                    g.PriceOut6 = 0;
                    g.PriceOut7 = 0;
                    g.PriceOut8 = 0;
                    g.PriceOut9 = 0;
                    g.PriceOut10 = 0;
                    g.Ratio = 1;
                    g.BarCode1 = " ";
                    g.BarCode2 = " ";
                    g.BarCode3 = " ";
                    g.Catalog1 = " ";
                    g.Catalog2 = " ";
                    g.Catalog3 = " ";
                    g.Type = GoodType.Product;
                    g.VATGroupID = 1;

                    GlobalData.WHPro.goods.Good = g;
                    GlobalData.WHPro.goods.Add();
                    // The new ID is read back from the current good after Add.
                    id = WHPro.goods.Good.ID;
                    // In Demo mode a delivery of 1000000 units at price 0 is booked for the new
                    // good. It uses partner 1 and ServerObject, or object 1. This moves the
                    // current partner and object selection.
                    if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.Demo)
                    {
                        JalreTia.Operations.DeliveryOperation x = new JalreTia.Operations.DeliveryOperation(WHPro);
                        ((Nomenclature)WHPro.partners).Find(1);
                        if (((Nomenclature)WHPro.objects).Find(ServerObject) != INomenclature.SearchResultsType.Found)
                            ((Nomenclature)WHPro.objects).Find(1);
                        x.Init(WHPro.partners.Partner, WHPro.objects.Object);
                        ((JalreTia.Operations.WarehouseProOperation)x).AddByID(id, 1000000, 0, "NA", "", "");
                        ((JalreTia.Operations.WarehouseProOperation)x).Save();
                        ((JalreTia.Operations.WarehouseProOperation)x).Clear();
                    }

                    #endregion
                }
            }
            return id;
        }

        /// <summary>
        /// Any type whose name starts with '_' counts as one of the nested order types and is
        /// parsed recursively. Other types, such as string, are leaves.
        /// </summary>
        private bool IsMyType(Type type)
        {
            if (type.Name.Substring(0, 1) == "_")
                return true;

            return false;

        }

        /// <summary>
        /// The double-underscore prefix marks the list types, whose elements are created per child
        /// node.
        /// </summary>
        private bool IsMyTypeList(Type type)
        {
            if (type.Name.Substring(0, 2) == "__")
                return true;

            return false;
        }

        /// <summary>
        /// The first call passes this object and the XmlDocument. The declaration node, named
        /// "xml", is skipped, and the root element must be named after a public field such as
        /// Orders. For each child element the field with the same name is looked up. Leaf fields
        /// get InnerText, list fields get one new element per child node, and other underscore
        /// types are filled in place. Any failure, including an element with no matching field, is
        /// logged and only that node is lost.
        /// </summary>
        private void ParseNode(object baseObject, System.Xml.XmlNode xmlNode)
        {
            foreach (System.Xml.XmlNode node in xmlNode.ChildNodes)
            {
                try
                {
                    if (node.Name == "xml")
                    {
                        continue;
                    }

                    // Elements named OrderItemOptions are skipped whole, so nothing under them is
                    // read.
                    if (node.Name == "OrderItemOptions")
                    {
                        continue;
                    }

                    System.Reflection.FieldInfo[] fields = baseObject.GetType().GetFields();
                    Type t1 = baseObject.GetType().GetField(node.Name).FieldType;

                    if (IsMyType(t1))
                    {
                        try
                        {
                            if (IsMyTypeList(t1))
                            {

                                // For a List<T> the "Item" property is the indexer, whose type is
                                // T. T needs a parameterless constructor.
                                Type t2 = t1.GetProperty("Item").PropertyType;
                                Type[] t3 = new Type[0];
                                System.Reflection.ConstructorInfo ctor = t2.GetConstructor(t3);

                                foreach (System.Xml.XmlNode n in node.ChildNodes)
                                {
                                    object tmp = ctor.Invoke(null);
                                    // The element is added to the list held in the field and read
                                    // back by its index, so the recursion fills the object stored
                                    // in the list.
                                    int ind = ((IList)baseObject.GetType().GetField(node.Name).GetValue(baseObject)).Add(tmp);
                                    object tmpObject = ((IList)baseObject.GetType().GetField(node.Name).GetValue(baseObject))[ind];
                                    ParseNode(tmpObject, n);
                                }
                            }
                            else
                            {
                                // A nested non-list type is filled in place. A null field value
                                // makes the recursion throw, and the error is logged.
                                ParseNode(baseObject.GetType().GetField(node.Name).GetValue(baseObject), node);
                            }

                        }
                        catch (Exception e)
                        {
                            Managers.Logger.RegisterMessage(this, e.Message);
                        }

                    }
                    else
                    {
                        try
                        {

                            // SetValue assigns text, so this works only for string fields. A
                            // non-string field throws and is logged.
                            baseObject.GetType().GetField(node.Name).SetValue(baseObject, node.InnerText);
                        }
                        catch (Exception e)
                        {
                            Managers.Logger.RegisterMessage(this, e.Message);
                        }

                    }

                }
                catch (System.Exception e)
                {
                    Managers.Logger.RegisterMessage(this, e.Message);
                }


            }
        }

        /// <summary>
        /// Returns the ID of the partner group named ObviZa, creating the group if it is missing.
        /// Any failure yields group 1.
        /// </summary>
        private int GetObviZaPartnerGroup()
        {
            string id = "1";
            string code = "";

            try
            {
                // Partners from the shop go into a group named ObviZa, which is created when
                // missing. MIN(ID) returns DBNull when no row exists.
                object obj = WHPro.dbApp.ExecuteScalar("SELECT MIN(ID) FROM PartnersGroups WHERE Name = 'ObviZa'");
                if (obj == null || obj is DBNull)
                {
                    // ToString of a DBNull result is "", which makes code[0] below throw. The
                    // catch then returns 1.
                    code = WHPro.dbApp.ExecuteScalar("SELECT MAX(Code) FROM PartnersGroups").ToString();
                    if (code == "-1")
                    {
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES('AAA', 'ObviZa')");
                    }
                    else
                    {
                        // The new code keeps the first two characters and increments the third, so
                        // "ABC" becomes "ABD" and "ABCD" also becomes "ABD". A code shorter than
                        // three characters throws, and group 1 is returned.
                        code = "" + code[0] + code[1] + (char)( (byte)(code[2]) + 1);
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES(?, 'ObviZa')", code);
                    }
                    // The group is read back by name after the insert, so the new ID comes from
                    // the database.
                    id = WHPro.dbApp.ExecuteScalar("SELECT MIN(ID) FROM PartnersGroups WHERE Name = 'ObviZa'").ToString();
                }
                else
                {
                    id = obj.ToString();
                }
            }
            catch (Exception x)
            {
                id = "1";
                Managers.Logger.RegisterMessage(this, "Group Select Error:" + x.Message);
            }

            return Convert.ToInt32(id);
        }
    }
}
