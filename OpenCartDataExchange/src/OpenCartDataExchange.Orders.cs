/*
 * Pulls pending orders from an OpenCart store through a remote service and turns each one into a
 * sale or order document in the local warehouse system. GetDataFromERP resets the shared run state
 * (query buffer, catalog, image lists), initializes the global warehouse object and then calls
 * GetOrderData. GetOrderData runs a fixed series of SELECTs, fills the catalog lists from their
 * JSON answers and passes each order to SaveOrder. When SaveOrder returns true, an UPDATE moving
 * the order to status 2 goes to OCQuery, and at the end SendQuery sends whatever is in queryList
 * in one Base64-encoded call. SaveCustomer, SaveCustomerAddress and GetPartnerGroup keep the
 * partner records in the warehouse database.
 */
using System;
using System.Collections.Generic;
using System.Text;
using JalreTia;
using JalreTia.Operations;
using JalreTia.Managers;
using JalreTia.Json;

using Telbebex.Common;
using Telbebex.Operations;
using Telbebex.Nomenclatures;
using Telbebex.Setup;

namespace OpenCartDataExchange
{
    /// <summary>
    /// Класс за връзка с OpenCart
    /// </summary>
    public partial class OpenCartDataExchange: DeviceServer
    {
        /// <summary>
        /// Изпращане на данни към интернет магазина
        /// </summary>
        private string SendQuery()
        {
            // Returned unchanged when nothing is queued or the remote call fails, so callers get
            // an empty string rather than null.
            string ocAnswer = "";

            //проверка дали има нещо за изпращане
            if (queryList.Count == 0) return ocAnswer;

            //Съединяване на данните
            string queryListTemp = string.Join("|", queryList.ToArray());
            if (queryListTemp.Trim().EndsWith("|")) queryListTemp = queryListTemp.Trim().TrimEnd(new char[] { '|' });

            //Кодиране на данните
            string query = OpenCartDataExchange.EncodeTo64(queryListTemp);

            // Logs the encoded length together with the plain statements, and pairs with the
            // "Finish QueryList" marker to time the call.
            LogTimePoint("Start QueryList: " + query.Length.ToString() + " bytes: " + queryListTemp);
            // Called before every use of OCDbSrv. GetDataFromERP sets OCDbSrv to null at the start
            // of each run.
            ConnectToHost();
            try
            {
                // The whole batch goes in one call together with the password. An exception is
                // logged and swallowed, so ocAnswer stays "".
                ocAnswer = OCDbSrv.query(query, this.UserPassword);
            }
            catch (Exception eq)
            {
                Logger.RegisterMessage(this, eq.Message);
            }
            // Counts the attempt even if it failed. The value feeds the "Requests" figure in
            // ServerMessage.
            queryCount++;
            
            LogTimePoint("Finish QueryList");
            // The queue is replaced after every attempt, whether it succeeded or failed, so
            // statements from a failed batch are not sent again by a later call.
            queryList = new List<string>();

            return ocAnswer;
        }

        /// <summary>
        /// Качване на файл на сървъра на OpenCart
        /// </summary>
        /// <param name="image_name">Път на картинката</param>
        /// <param name="image_data">Данни на картинката</param>
        /// <returns>Път на качената картинка</returns>
        private string OCAddImage(string product_id ,string image_name, byte[] image_data)
        {
            // Starts empty, but it is overwritten by the service answer because no exception is
            // caught here.
            string ocAnswer = "";

            // Raw image bytes go straight to Base64. Only the name passes through the UTF-8 step
            // of EncodeTo64.
            string image_data_base64 = Convert.ToBase64String(image_data);

            LogTimePoint("Start Image Upload: " + image_data_base64.Length.ToString() + " bytes of Base64: " + image_name);
            
            // Connects first, just as SendQuery does. Exceptions from the upload are not caught
            // here and go up to the caller.
            ConnectToHost();
            ocAnswer = OCDbSrv.addProductImage(this.UserPassword, product_id, OpenCartDataExchange.EncodeTo64(image_name), image_data_base64);

            LogTimePoint("Finish");
            // Reached only when the upload call returns without an exception, so imagesCount
            // counts completed uploads.
            imagesCount++;

            return ocAnswer;
        }

        #region Помошни функции

        /// <summary>
        /// Декодиране от Base64
        /// </summary>
        /// <param name="encodedData">Стринг за декодиране</param>
        /// <returns>декодиран стринг</returns>
        public static string DecodeFrom64(string encodedData)
        {
            // The inverse of EncodeTo64: "Zm9v" decodes to the bytes of "foo". Input that is not
            // valid Base64 makes Convert throw a FormatException.
            byte[] bytes = Convert.FromBase64String(encodedData);
            return Encoding.UTF8.GetString(bytes);
        }

        /// <summary>
        /// Кодиране в Base64
        /// </summary>
        /// <param name="toEncode">Стринг за кодиране</param>
        /// <returns>Кодиран стринг</returns>
        public static string EncodeTo64(string toEncode)
        {
            // For example, "foo" gives the bytes 66 6F 6F, which encode to "Zm9v". Multi-byte
            // UTF-8 characters take more than one byte each.
            byte[] toEncodeAsBytes = Encoding.UTF8.GetBytes(toEncode);
            return Convert.ToBase64String(toEncodeAsBytes);
        }
        #endregion

        public void LogTimePoint(string pointName)
        {
            // Sends timing markers to Logger with the extra flag set to true. The markers bracket
            // each remote call.
            Logger.RegisterMessage(this, pointName ,true);
        }

        /// <summary>
        /// Вземане на данни от локалната база
        /// </summary>
        private void GetDataFromERP()
        {
            // Per-run collections are recreated so that statements, ignored IDs and catalog data
            // from an earlier synchronization do not carry over.
            queryList = new List<string>();
            ignoreProductID = new List<int>();

            catalog = new OpenCartDataExchange.Catalog();
            seowords = new OpenCartDataExchange.Url_Alias();

            // If initialization or nomenclature loading fails, the method returns quietly and
            // leaves ServerMessage and ServerActiveState unchanged.
            GlobalData.WHProInit(false);
            if (GlobalData.WHPro.Init() != WhProInitResult._Init) return;
            if (!GlobalData.WHPro.LoadNomenclatures(true)) return;
            WHPro = GlobalData.WHPro;
            if (WHPro == null) return;
            
            Images = new List<ProductImageActionClass>();
            imageSortOrders = new List<string>();

            // Cleared for each run. The remote calls in this file first call ConnectToHost.
            OCDbSrv = null;

            // Parameters and the language ID are read before any orders are fetched or saved.
            GetOCParameters();
            DetectLangID();
            GetOrderData();

            // PadRight(15) aligns the labels. Requests adds the SELECT and UPDATE-batch counters:
            // with 10 selects and 1 batch it shows 11.
            ServerMessage = string.Format("Orders".PadRight(15) + "\t\t{0}\r\n" +
                                           "Customers".PadRight(15) + "\t\t{1}\r\n" +
                                           "Requests".PadRight(15) + "\t\t{2}\r\n",
                                          catalog.orders.Count,
                                          catalog.customers.Count,
                                          selectCount + queryCount);
            // Set only after a run that got past initialization.
            ServerActiveState = ServerActiveState.SYNCHRONIZED;
        }

        private void GetOrderData()
        {
            // Receives the answer of each status update.
            string ocAnswerString = "";

            //поръчки
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM `" + StringOption0 + "order` WHERE order_status_id = 1"));
            // Fills catalog.orders from the deserialized answer. The later steps build their ID
            // lists from this list.
            ocAnswer.SetObject(catalog.orders);
            
            //детайли поръчки
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "order_product WHERE order_id IN (" + string.Join(",", catalog.orders.order_id_list().ToArray()) + ")"));
            ocAnswer.SetObject(catalog.order_products);

            //опции
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "order_option WHERE order_id IN (" + string.Join(",", catalog.orders.order_id_list().ToArray()) + ")"));
            ocAnswer.SetObject(catalog.order_options);

            //общи суми поръчки
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "order_total WHERE order_id IN (" + string.Join(",", catalog.orders.order_id_list().ToArray()) + ")"));
            ocAnswer.SetObject(catalog.order_totals);

            //статуси
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "order_status"));
            ocAnswer.SetObject(catalog.order_statuses);

            //клиенти
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "customer WHERE customer_id IN (" + string.Join(",", catalog.orders.customer_id_list().ToArray()) + ")"));
            ocAnswer.SetObject(catalog.customers);

            //адреси
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "address WHERE customer_id IN (" + string.Join(",", catalog.orders.customer_id_list().ToArray()) + ")"));
            ocAnswer.SetObject(catalog.addresses);

            ///групи клиенти
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "customer_group_description"));
            ocAnswer.SetObject(catalog.customer_group_descriptions);
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM " + StringOption0 + "customer_group"));
            ocAnswer.SetObject(catalog.customer_groups);


            // Partners are reloaded so that the lookups inside SaveOrder see the current database
            // contents.
            WHPro.partners.Load(true);

            foreach (Order order in catalog.orders)
            {
                // SaveOrder also returns true when the document already exists, so an order that
                // was saved before still gets its status moved to 2.
                if (this.SaveOrder(order))
                {
                    ocAnswerString = this.OCQuery("UPDATE `" + StringOption0 + "order` SET order_status_id = 2 WHERE order_id = " + order.order_id);
                }                
            }

            // Sends every status UPDATE queued during this loop in one batch.
            SendQuery();
        }
        /// <summary>
        /// Запис на данни на клиент
        /// </summary>
        /// <param name="customer">Описание на клиента</param>
        public void SaveCustomer(Customer customer)
        {
            // Returns quietly without an email or password, because the email is the match key and
            // the password is stored as the card number.
            if (customer == null) return;
            if (string.IsNullOrEmpty(customer.email)) return;
            if (string.IsNullOrEmpty(customer.password)) return;
            if (string.IsNullOrEmpty(customer.customer_id.ToString())) return;
            if (WHPro == null) return;
            if (WHPro.dbApp == null) return;
            if (WHPro.config == null) return;
            if (WHPro.partners == null) return;
            // Reloads partners before the email lookup so that records added earlier in the run
            // are visible.
            WHPro.partners.Load(true);
            try
            {
                System.Data.DataTable mainDataTable;
                int partnerID = -1;

                // Looks up the first partner with this email, passing the email as a parameter.
                // partnerID stays -1 when there is no match.
                mainDataTable = WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM partners WHERE eMail = ?", customer.email).Tables[0];
                if (mainDataTable.Rows.Count > 0)
                {
                    partnerID = Convert.ToInt32(mainDataTable.Rows[0][0]);
                }

                // Find is called even with -1. The email comparison that follows decides the
                // branch, not the result of Find.
                WHPro.partners.Find(partnerID);
                if (WHPro.partners.Partner.email != customer.email)
                {
                    // A new partner gets a single space in most text fields, and later edits fill
                    // blank values the same way.
                    Telbebex.Common.CommonModule.TPartner partner = new Telbebex.Common.CommonModule.TPartner();
                    partner.Code = customer.customer_id.ToString();
                    partner.Company = " ";                         //Наименование на фирма
                    partner.Bulstat = " ";                         //Булстат
                    partner.Address = " ";                         //Адрес
                    partner.Phone = " ";                           //Телефон
                    partner.Fax = " ";                             //Факс
                    partner.email = customer.email;                //E-MAIL
                    partner.TaxNo = " ";                           //ДДС№
                    partner.MOL = " ";                             //МОЛ
                    partner.City = " ";                            //Град
                    // Copies Company, so the search text is also the placeholder space.
                    partner.Search = partner.Company;              //Търсене по
                    partner.DisplayAddress = " ";
                    partner.DisplayCompany = " ";
                    partner.DisplayCity = " ";
                    partner.DisplayPhone = " ";
                    partner.DisplayMOL = partner.MOL;
                    // Puts the partner in the group named "OpenCart", which GetPartnerGroup
                    // creates if needed.
                    partner.GroupID = this.GetPartnerGroup() ;
                    partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Group1;
                    partner.Discount = 0;
                    partner.BankAcct = " ";                        //Банк. сметка
                    partner.BankCode = " ";                        //БИК
                    partner.BankName = " ";                        //Банка
                    partner.BankVATAcct = " ";                     //Д.А. сметка по ДДС
                    partner.Type = Telbebex.Common.CommonModule.PartnerType._client;                 // 0 - Клиен, 1 - Доставчик
                    partner.Note1 = "";
                    partner.Note2 = " ";
                    partner.IsVeryUsed = true;
                    partner.Disabled = false;
                    // The store password is kept in the card-number field, and the else branch
                    // compares it to keep it current.
                    partner.CardNumber = customer.password;        //Номер на карта за отстъпки

                    // Add assigns the database ID. The partner is then read back, and Code is
                    // replaced by that ID formatted without decimals (ID 42 gives "42") and saved
                    // with Edit. The customer_id set earlier is therefore not kept as the code.
                    WHPro.partners.Partner = partner;
                    this.WHPro.partners.Add();
                    partner = WHPro.partners.Partner;
                    partner.Code = WHPro.partners.Partner.ID.ToString("0");
                    WHPro.partners.Partner = partner;
                    this.WHPro.partners.Edit();
                }
                else
                {
                    Telbebex.Common.CommonModule.TPartner partner = new Telbebex.Common.CommonModule.TPartner();
                    // The existing record is taken from the partners cursor that Find positioned
                    // above. Only the email and card number are updated.
                    partner = WHPro.partners.Partner;
                    if ((string.IsNullOrEmpty(partner.email) || partner.email != customer.email) && !string.IsNullOrEmpty(customer.email)) partner.email = customer.email;
                    if ((string.IsNullOrEmpty(partner.CardNumber) || partner.CardNumber != customer.password) && !string.IsNullOrEmpty(customer.password)) partner.CardNumber = customer.password;
                    // Empty fields get a single space, as they do when a partner is created.
                    if (string.IsNullOrEmpty(partner.CardNumber)) partner.CardNumber = " ";    //Номер на карта за отстъпки
                    if (string.IsNullOrEmpty(partner.Note1)) partner.Note1 = " "; 
                    WHPro.partners.Partner = partner;
                    this.WHPro.partners.Edit();
                }
            }
            catch (Exception ex)
            {
                
                // The log includes the company of the partner currently held by the cursor and the
                // customer's email, to identify the failing record.
                Logger.RegisterMessage(this, ex.Message + "\r\nPartner.Company:" + WHPro.partners.Partner.Company + "\r\nCustomer e-mail:" + customer.email);
            }
            

            
        }

        private int GetPartnerGroup()
        {
            // Default group ID, returned if neither the lookup nor the creation below replaces it.
            string result = "1";

            string partnerGroupCode = "";
            
            ////////////////////////    Проверка за данните във вярната таблица    /////////////////////////////////////
            try
            {
                // MIN over no rows returns NULL. Its DBNull value turns into an empty string,
                // which means no "OpenCart" group exists yet.
                object partnerGroupID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MIN(ID) FROM PartnersGroups WHERE Name = 'OpenCart'");
                if (string.IsNullOrEmpty(partnerGroupID.ToString()))
                {
                    partnerGroupCode = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(Code) FROM PartnersGroups").ToString();
                    // When MAX(Code) comes back as "-1", the new group gets code 'AAA'.
                    if (partnerGroupCode == "-1")
                    {
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES('AAA', 'OpenCart')");
                    }
                    else
                    {
                        // Otherwise the first three characters of the highest code are kept and
                        // the third is raised by one character code: "AAC" becomes "AAD".
                        partnerGroupCode = String.Concat((char)(partnerGroupCode[0]), (char)(partnerGroupCode[1]), (char)((byte)partnerGroupCode[2] + 1));
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES(?, 'OpenCart')", partnerGroupCode);
                    }
                    // Reads back the ID of the group just inserted, using the same query as the
                    // lookup.
                    result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MIN(ID) FROM PartnersGroups WHERE Name = 'OpenCart'").ToString();
                }
                else
                {
                    result = partnerGroupID.ToString();
                }
            }
            catch (Exception ex)
            {
                // Any database error gives -1, which becomes the partner's GroupID.
                result = "-1";
                Logger.RegisterMessage(this, "Group Select Error:" + ex.Message);
            }           

            return Convert.ToInt32(result);

        }

        /// <summary>
        /// Запис на данни за доставка към клиент
        /// </summary>
        /// <param name="customerAddress"></param>
        public void SaveCustomerAddress(Address customerAddress)
        {
            // Updates only a partner whose Code equals the store customer_id. Otherwise nothing is
            // written.
            if (this.WHPro.partners.Find(customerAddress.customer_id.ToString()) == Telbebex.Nomenclatures.INomenclature.SearchResultsType._FoundByCode)
            {
                Telbebex.Common.CommonModule.TPartner partner;

                partner = new Telbebex.Common.CommonModule.TPartner();
                partner = this.WHPro.partners.Partner;
                // An empty store field keeps the current partner value. Non-empty text passes
                // through UnEscape first.
                partner.Address = string.IsNullOrEmpty(customerAddress.address_1) ? this.WHPro.partners.Partner.Address : OpenCartDataExchange.UnEscape(customerAddress.address_1);
                partner.TaxNo = string.IsNullOrEmpty(customerAddress.tax_id) ? this.WHPro.partners.Partner.TaxNo : customerAddress.tax_id;
                // MOL prefers the person's name and Company prefers the company name, each falling
                // back to the other. With firstname X, lastname Y and no company, both become "X
                // Y".
                partner.MOL = string.IsNullOrEmpty((customerAddress.firstname + " " + customerAddress.lastname).Trim()) ? OpenCartDataExchange.UnEscape(customerAddress.company) : OpenCartDataExchange.UnEscape(customerAddress.firstname + " " + customerAddress.lastname);
                partner.Company = string.IsNullOrEmpty(customerAddress.company) ? OpenCartDataExchange.UnEscape(customerAddress.firstname + " " + customerAddress.lastname) : OpenCartDataExchange.UnEscape(customerAddress.company);
                partner.City = string.IsNullOrEmpty(customerAddress.city) ? this.WHPro.partners.Partner.City : OpenCartDataExchange.UnEscape(customerAddress.city);
                partner.DisplayAddress = string.IsNullOrEmpty(customerAddress.address_2) ? this.WHPro.partners.Partner.DisplayAddress : OpenCartDataExchange.UnEscape(customerAddress.address_2);
                // The display fields mirror the values just set. DisplayPhone copies the phone
                // already on record.
                partner.DisplayCompany = partner.Company;
                partner.DisplayCity = partner.City;
                partner.DisplayPhone = partner.Phone;
                partner.DisplayMOL = partner.MOL;
                this.WHPro.partners.Partner = partner;
                this.WHPro.partners.Edit();
            }

        }

        /// <summary>
        /// Запис на данни за поръчка
        /// </summary>
        /// <param name="order">Поръчка от интернет магазин</param>
        public bool SaveOrder(Order order)
        {
            // Both branches have the same shape: find the partner and object, skip existing
            // documents, add product lines, add total lines, then save. DocumentType picks a sale
            // operation or an order operation.
            string orderDocument;
            double orderTotal, orderComputedTotal;

            if (this.DocumentType == MIOperation.Sale)
            {
                // Init below uses whatever partner WHPro.partners holds after this call.
                this.GetPartner(order);
                // Falls back to object 1 when ServerObject is not found by code.
                if (this.WHPro.objects.Find(ServerObject) != INomenclature.SearchResultsType._FoundByCode) this.WHPro.objects.Find(1);
                // The order-15 marker is "Document15;". Finding it returns true, so the store
                // status is still updated.
                orderDocument = "Document" + order.order_id + ";";

                //проверка дали вече съществува такъв документ
                if (this.SaleExist(orderDocument)) return true;

                this.operation = new SaleOperation(this.WHPro);
                ((SaleOperation)this.operation).Init(this.WHPro.partners.Partner, this.WHPro.objects.Object);
                this.operation.baseOperation.DocDate = DateTime.Now;
                // DocNote starts with the same marker that SaleExist checks, followed by the name
                // of the order's status.
                this.operation.baseOperation.DocNote = "Document" + order.order_id + ";" + catalog.order_statuses.Find(delegate(Order_Status s) { return s.order_status_id == order.order_status_id; }).name;

                orderTotal = order.total;
                // Fixed at 1, so line prices are used exactly as the store sends them.
                double currency_value = 1;
                List<Order_Product> items = catalog.order_products.FindAll(delegate(Order_Product p) { return (p.order_id == order.order_id); });
                foreach (Order_Product item in items)
                {
                    // Find returns null when no option matches. The accesses below then throw
                    // inside their try blocks and the option strings stay empty.
                    Order_Option optionItem =new Order_Option();
                    
                        // Order options are matched by the order line id against order_product_id,
                        // and only the first match per line is used.
                        optionItem = catalog.order_options.Find(delegate(Order_Option s) { return order.order_id == s.order_id && item.order_product_id == s.order_product_id; });
                    
                    
                    int goodID = item.product_id;
                    this.WHPro.goods.Find(goodID);
                    orderComputedTotal = item.price * currency_value;
                    double quantity = item.quantity;
                    string option1 = "";
                    string option2 = "";
                    string option3 = "";

                    // The option value is split on '-'. "Red-XL-Cotton" gives Red, XL and Cotton;
                    // "Red-XL" leaves option3 empty. Each part is taken only when the matching
                    // setting Option1 to Option3 is set.
                    if (!string.IsNullOrEmpty(this.Option1) || !string.IsNullOrEmpty(this.Option2) || !string.IsNullOrEmpty(this.Option3))
                    {
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option1)) option1 = optionItem.value.Split('-')[0];
                        }
                        catch (Exception ex)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option2)) option2 = optionItem.value.Split('-')[1];
                        }
                        catch (Exception ex)
                        {
                            
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option3)) option3 = optionItem.value.Split('-')[2];
                        }
                        catch (Exception ex)
                        {
                            
                        }
                    }
                    // Under the PriceNotFixedValue work method, an empty first option is replaced
                    // by "NA".
                    if (this.WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.PriceNotFixedValue
                        && string.IsNullOrEmpty(option1)) option1 = "NA";
                    // If the product ID is rejected, the line is added to good 1 with the same
                    // quantity, price and options.
                    if (!this.operation.AddByID(goodID, quantity, orderComputedTotal, option1, option2, option3)) this.operation.AddByID(1, quantity, orderComputedTotal, option1, option2, option3);

                }

                // Totals with codes tax, total and sub_total are not added as lines. Shipping is
                // added only when BoolOption4 is set. Any other code becomes a quantity-1 line
                // priced at its value.
                List<Order_Total> totals = catalog.order_totals.FindAll(delegate(Order_Total t) { return (t.order_id == order.order_id); });
                foreach (Order_Total total in totals)
                {
                    int goodID;
                    double quantity;
                    string option1, option2, option3;
                    switch (total.code)
                    {
                        case "tax":
                        case "total":
                        case "sub_total":
                            break;
                        case "shipping":
                            if (this.BoolOption4)
                            {
                                goodID = this.GetGoodID(total.code);
                                // The result of Find only moves the goods cursor to good 1. goodID
                                // is passed on unchanged, and AddByID falls back to 1 if it
                                // rejects it.
                                if (this.WHPro.goods.Find(goodID) == INomenclature.SearchResultsType._FoundByCode)
                                {
                                }
                                else
                                {
                                    this.WHPro.goods.Find(1);
                                }
                                orderComputedTotal = total.value;
                                quantity = 1;

                                    option1 = "";
                                    option2 = "";
                                    option3 = "";
                                    if (this.WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.PriceNotFixedValue) option1 = "NA";
                                    if (!this.operation.AddByID(goodID, quantity, orderComputedTotal, option1, option2, option3)) this.operation.AddByID(1, quantity, orderComputedTotal, option1, option2, option3);
                            }
                            break;
                        default:
                            goodID = GetGoodID(total.code);
                            if (this.WHPro.goods.Find(goodID) == INomenclature.SearchResultsType._FoundByCode)
                            {
                            }
                            else
                            {
                                this.WHPro.goods.Find(1);
                            }
                            orderComputedTotal = total.value;
                            quantity = 1;
                            option1 = "";
                            option2 = "";
                            option3 = "";
                            if (this.WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.PriceNotFixedValue) option1 = "NA";
                            if (!this.operation.AddByID(goodID, quantity, orderComputedTotal, option1, option2, option3)) this.operation.AddByID(1, quantity, orderComputedTotal, option1, option2, option3);

                            break;
                    }
                }

                // On success the order counts as saved. On failure the invalid column is shown and
                // the method reaches the final false.
                if (this.operation.Save())
                {
                    return true;
                }

                if (this.operation.InvalidData.HasValue)
                {
                    System.Windows.Forms.MessageBox.Show(this.operation.InvalidData.Value.ColumnName);
                }
            }
            else
            {
                //проверка за наличие на клиента в речника и в случай че го няма, записват му се данните
                this.GetPartner(order);

                //избор на обект на записваните данни
                if (this.WHPro.objects.Find(ServerObject) != INomenclature.SearchResultsType._FoundByCode) this.WHPro.objects.Find(1);
                // Same marker format as the sale branch, checked here with OrderExist.
                orderDocument = "Document" + order.order_id.ToString() + ";";

                //проверка дали вече съществува такъв документ
                if (this.OrderExist(orderDocument)) return true;

                // The rest of this branch mirrors the sale branch but builds an order operation.
                this.operation = new OrderOperation(this.WHPro);

                ((OrderOperation)this.operation).Init(this.WHPro.partners.Partner, this.WHPro.objects.Object);
                this.operation.baseOperation.DocDate = DateTime.Now;
                this.operation.baseOperation.DocNote = "Document" + order.order_id.ToString() + ";" + catalog.order_statuses.Find(delegate(Order_Status s) { return s.order_status_id == order.order_status_id; }).name;

                orderTotal = order.total;
                double currency_value = 1;

                List<Order_Product> items = catalog.order_products.FindAll(delegate(Order_Product p) { return (p.order_id == order.order_id); });
                foreach (Order_Product item in items)
                {
                    // A null result means no matching option. The following try blocks then leave
                    // the option strings empty.
                    Order_Option optionItem = catalog.order_options.Find(delegate(Order_Option s) { return order.order_id == s.order_id && item.order_product_id == s.order_product_id ; });
                    
                    int goodID = item.product_id;
                    this.WHPro.goods.Find(goodID) ;

                    orderComputedTotal = item.price * currency_value;
                    double quantity = item.quantity;
                    string option1 = "";
                    string option2 = "";
                    string option3 = "";
                    
                    if (!string.IsNullOrEmpty(this.Option1) || !string.IsNullOrEmpty(this.Option2) || !string.IsNullOrEmpty(this.Option3))
                    {
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option1)) option1 = optionItem.value.Split('-')[0];
                        }
                        catch (Exception ex)
                        {
                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option2)) option2 = optionItem.value.Split('-')[1];
                        }
                        catch (Exception ex)
                        {

                        }
                        try
                        {
                            if (!string.IsNullOrEmpty(this.Option3)) option3 = optionItem.value.Split('-')[2];
                        }
                        catch (Exception ex)
                        {

                        }
                    }
                    // Under the PriceNotFixedValue work method, an empty first option is replaced
                    // by "NA", as in the sale branch.
                    if (this.WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.PriceNotFixedValue
                        && string.IsNullOrEmpty(option1)) option1 = "NA";

                    // Falls back to good 1 if the product ID is rejected.
                    if (!this.operation.AddByID(goodID, quantity, orderComputedTotal, option1, option2, option3)) this.operation.AddByID(1, quantity, orderComputedTotal, option1, option2, option3);

                }

                List<Order_Total> totals = catalog.order_totals.FindAll(delegate(Order_Total t) { return (t.order_id == order.order_id); }); 
                foreach (Order_Total total in totals)
                {
                    int goodID;
                    double quantity;
                    switch (total.code)
                    {
                        case "tax":
                        case "total":
                        case "sub_total":
                            break;
                        case "shipping":
                            if (this.BoolOption4)
                            {
                                goodID = this.GetGoodID(total.code);
                                if (this.WHPro.goods.Find(goodID) == INomenclature.SearchResultsType._FoundByCode)
                                {
                                }
                                else
                                {
                                    this.WHPro.goods.Find(1);
                                }
                                orderComputedTotal = total.value;
                                quantity = 1;
                                // In this branch total lines are added without option strings, so
                                // the "NA" rule does not apply to them.
                                if (!this.operation.AddByID(goodID, quantity, orderComputedTotal)) this.operation.AddByID(1, quantity, orderComputedTotal);
                            }
                            break;
                        default:
                            goodID = GetGoodID(total.code);
                            if (this.WHPro.goods.Find(goodID) == INomenclature.SearchResultsType._FoundByCode)
                            {
                            }
                            else
                            {
                                this.WHPro.goods.Find(1);
                            }
                            orderComputedTotal = total.value;
                            quantity = 1;
                            // Non-skipped totals become quantity-1 lines priced at the total
                            // value, falling back to good 1.
                            if (!this.operation.AddByID(goodID, quantity, orderComputedTotal)) this.operation.AddByID(1, quantity, orderComputedTotal);
                            break;
                    }
                }


                if (this.operation.Save())
                {
                    return true;
                }

                if (this.operation.InvalidData.HasValue)
                {
                    System.Windows.Forms.MessageBox.Show(this.operation.InvalidData.Value.ColumnName);
                }
            }
            // Returning false leaves the store status at 1, so the order is picked up again on the
            // next run.
            return false;
        }


    }
}
