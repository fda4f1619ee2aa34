/*
 * Finds or creates warehouse records for incoming orders. It matches or creates the order's
 * partner by email, checks for an existing order or sale operation by note prefix, and resolves
 * goods, partners and objects from a code to a numeric ID. Each query is built by string
 * concatenation, with every inserted value first passed through SqlEscape. Partner and object
 * lookups fall back to ID 1 when nothing matches, while an unknown good is created on demand and,
 * in delivery work mode, also given a saved delivery operation. The WHPro partner and goods
 * managers hold a current record that Find, Add and Edit act on, so each method sets that record
 * before saving it.
 */
using System;
using System.Data;
using System.Security;
using System.Text.RegularExpressions;

using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;

using Telbebex.Common;

using Telbebex.Nomenclatures;
using CommonModule = Telbebex.Common.CommonModule;
using Json = JalreTia.Json;

namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : DeviceServer
    {
        /// <summary>
        /// Проверка за наличие партнер за поръчката
        /// </summary>
        /// <param name="order"></param>
        private void GetPartner(Order order)
        {
            WHPro.partners.Load(true);
            CommonModule.TPartner _Partner = new CommonModule.TPartner();
            // email
            {
                int _id = -1;
                // Only the first partner whose eMail equals the order's email is taken; _id stays
                // -1 when there is no row, and that value is still passed to Find.
                DataTable dtResult = WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM partners WHERE eMail = '" + SqlEscape(order.email) + "'", new object[0]).Tables[0];
                if (dtResult.Rows.Count > 0)
                {
                    _id = Convert.ToInt32(dtResult.Rows[0][0]);
                }
                WHPro.partners.Find(_id);
                // The branch is chosen by comparing the manager's current partner after Find with
                // the order's email in C#. This comparison is ordinal, so a stored email that
                // differs only in case or spacing also leads to creating a new partner.
                if (WHPro.partners.Partner.email != order.email)
                {
                    // A temporary code is taken from the tick count: for example, the ticks string
                    // "638400000000123456" gives "123456" from Substring(12). After a successful
                    // Add, this code is replaced with the new partner ID.
                    _Partner.Code = DateTime.Now.Ticks.ToString().Substring(12);
                    if (string.IsNullOrEmpty(_Partner.Code)) _Partner.Code = "1";
                    // The company name falls back in this order: payment company, shipping
                    // company, payment person's name, shipping person's name.
                    _Partner.Company = UnEscape(order.payment_company);
                    if (string.IsNullOrEmpty(order.payment_company)) _Partner.Company = UnEscape(order.shipping_company);
                    if (string.IsNullOrEmpty(_Partner.Company)) _Partner.Company = UnEscape(order.payment_firstname + " " + order.payment_lastname);
                    if (string.IsNullOrEmpty(_Partner.Company)) _Partner.Company = UnEscape(order.shipping_firstname + " " + order.shipping_lastname);
                    _Partner.Bulstat = order.payment_company_id;
                    if (string.IsNullOrEmpty(_Partner.Bulstat)) _Partner.Bulstat = order.shipping_company_id;
                    // When neither company id is given, Bulstat becomes a single space, just like
                    // the bank and card fields below.
                    if (string.IsNullOrEmpty(_Partner.Bulstat)) _Partner.Bulstat = " ";
                    // The two address lines are joined with "; ", so "Main 1" and "" give "Main 1;
                    // ". The shipping lines are used only when both payment lines are empty.
                    _Partner.Address = UnEscape(order.payment_address_1 + "; " + order.payment_address_2);
                    if (string.IsNullOrEmpty(order.payment_address_1 + order.payment_address_2)) _Partner.Address = UnEscape(order.shipping_address_1 + "; " + order.shipping_address_2);
                    _Partner.Phone = order.telephone;
                    _Partner.Fax = order.fax + " ";
                    _Partner.email = order.email;
                    _Partner.TaxNo = order.payment_tax_id;
                    _Partner.MOL = UnEscape(order.payment_firstname + " " + order.payment_lastname);
                    _Partner.City = order.payment_city;
                    _Partner.Search = _Partner.Company; ;
                    // The Display fields describe the delivery side and fall back to the billing
                    // address and company when the shipping values are empty.
                    _Partner.DisplayAddress = UnEscape(order.shipping_address_1 + "; " + order.shipping_address_2);
                    if (string.IsNullOrEmpty(order.shipping_address_1 + order.shipping_address_2)) _Partner.DisplayAddress = _Partner.Address;
                    _Partner.DisplayCompany = UnEscape(order.shipping_company);
                    if (string.IsNullOrEmpty(_Partner.DisplayCompany)) _Partner.DisplayCompany = _Partner.Company;
                    _Partner.DisplayCity = order.shipping_city;
                    _Partner.DisplayPhone = order.telephone;
                    _Partner.DisplayMOL = UnEscape(order.shipping_firstname + " " + order.shipping_lastname);
                    _Partner.GroupID = GetPartnerGroup();
                    _Partner.PriceGroup = CommonModule.GoodPriceGroup.e1;
                    _Partner.Discount = 0d;
                    _Partner.BankAcct = " ";
                    _Partner.BankCode = " ";
                    _Partner.BankName = " ";
                    _Partner.BankVATAcct = " ";
                    _Partner.Type = 0;
                    _Partner.Note1 = order.shipping_method;
                    _Partner.Note2 = order.payment_method;
                    _Partner.IsVeryUsed = true;
                    _Partner.Disabled = false;
                    _Partner.CardNumber = " ";

                    WHPro.partners.Partner = _Partner;


                    // If Add fails, the order and the partner are logged as JSON and nothing else
                    // is changed.
                    if (!WHPro.partners.Add())
                        Logger.RegisterMessage(this, "ORDER:" + Json.JsonConvert.SerializeObject(order) + "\r\nPARTNER:" + Json.JsonConvert.SerializeObject(WHPro.partners.Partner));
                    else
                    {
                        // After Add, the manager's partner holds the new ID. The code is rewritten
                        // as that ID formatted with "0" (ID 57 gives "57") and saved with Edit.
                        _Partner = WHPro.partners.Partner;
                        _Partner.Code = WHPro.partners.Partner.ID.ToString("0");
                        WHPro.partners.Partner = _Partner;
                        WHPro.partners.Edit();
                    }
                }
                else
                {
                    // For an existing partner, a field is overwritten only when the order supplies
                    // a non-empty value, so data already stored is kept otherwise.
                    _Partner = WHPro.partners.Partner;
                    if (!String.IsNullOrEmpty(order.payment_company)) _Partner.Company = order.payment_company;
                    if (!String.IsNullOrEmpty(order.payment_address_1 + order.payment_address_2)) _Partner.Address = UnEscape(order.payment_address_1 + "; " + order.payment_address_2);
                    if (!String.IsNullOrEmpty(order.telephone)) _Partner.Phone = order.telephone;
                    if (!String.IsNullOrEmpty(order.fax)) _Partner.Fax = order.fax;
                    if (!String.IsNullOrEmpty(order.payment_tax_id)) _Partner.TaxNo = order.payment_tax_id;
                    // Bulstat is filled only when it is blank after trimming, trying the payment
                    // company id, then the shipping company id, then the payment tax id.
                    if (String.IsNullOrEmpty(_Partner.Bulstat.Trim())) _Partner.Bulstat = order.payment_company_id;
                    if (String.IsNullOrEmpty(_Partner.Bulstat)) _Partner.Bulstat = order.shipping_company_id;
                    if (String.IsNullOrEmpty(_Partner.Bulstat)) _Partner.Bulstat = order.payment_tax_id;
                    if (!String.IsNullOrEmpty(order.payment_firstname + " " + order.payment_lastname)) _Partner.MOL = UnEscape(order.payment_firstname + " " + order.payment_lastname);
                    // This line sets Company again with the unescaped value, and this later
                    // assignment is the one that is kept. If the result is blank, the next line
                    // uses the MOL name.
                    if (!String.IsNullOrEmpty(order.payment_company)) _Partner.Company = UnEscape(order.payment_company);
                    if (String.IsNullOrEmpty(_Partner.Company.Trim())) _Partner.Company = _Partner.MOL;
                    if (!String.IsNullOrEmpty(order.payment_city)) _Partner.City = UnEscape(order.payment_city);
                    // Unlike the creation branch, Note1 and Note2 here take the payment and
                    // shipping codes, not the method names.
                    if (!String.IsNullOrEmpty(order.payment_code)) _Partner.Note1 = UnEscape(order.payment_code);
                    if (!String.IsNullOrEmpty(order.shipping_code)) _Partner.Note2 = UnEscape(order.shipping_code);
                    if (!String.IsNullOrEmpty(order.shipping_address_1 + order.shipping_address_2)) _Partner.DisplayAddress = UnEscape(order.shipping_address_1 + "; " + order.shipping_address_2);
                    if (!String.IsNullOrEmpty(order.shipping_company)) _Partner.DisplayCompany = UnEscape(order.shipping_company);
                    if (!String.IsNullOrEmpty(order.shipping_city)) _Partner.DisplayCity = UnEscape(order.shipping_city);
                    if (!String.IsNullOrEmpty(order.telephone)) _Partner.DisplayPhone = order.telephone;
                    if (!String.IsNullOrEmpty(order.shipping_firstname + " " + order.shipping_lastname)) _Partner.DisplayMOL = UnEscape(order.shipping_firstname + " " + order.shipping_lastname);
                    WHPro.partners.Partner = _Partner;
                    if (!WHPro.partners.Edit())
                        Logger.RegisterMessage(this, "ORDER:" + Json.JsonConvert.SerializeObject(order) + "\r\nPARTNER:" + Json.JsonConvert.SerializeObject(WHPro.partners.Partner));
                }
            }
        }


        /// <summary>
        /// Проверка за създадена поръчка
        /// </summary>
        /// <param name="id">Кода на поръчката</param>
        /// <returns></returns>
        private bool OrderExist(string id)
        {
            // Order operations have OperType 19. The LIKE pattern with a trailing % matches any
            // note that starts with the given id.
            DataSet dsResult = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + SqlEscape(id) + "%'", "operations");
            return dsResult.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Проверка за създаден документ
        /// </summary>
        /// <param name="id">Кода на поръчката</param>
        /// <returns></returns>
        private bool SaleExist(string id)
        {
            // This is the same prefix check as in OrderExist, but for sale operations with
            // OperType 2.
            DataSet dsResult = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + SqlEscape(id) + "%'", "operations");
            return dsResult.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// The parameter is matched exactly against Code, Barcode1 and Barcode2, and as a substring
        /// of Barcode3; the first row's ID is returned. A null ID gives 1, and when there is no
        /// match a new good is created with the parameter as its name and code.
        /// </summary>
        private int GetGoodID(string parameter)
        {
            int _id = 1;
            string safeParameter = SqlEscape(parameter);
            DataSet dsResult = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Code = '" + safeParameter + "' OR Barcode1 ='" + safeParameter + "' OR  Barcode2 ='" + safeParameter + "' OR Barcode3 LIKE '%" + safeParameter + "%' ", "goods");
            if (dsResult.Tables[0].Rows.Count > 0)
            {
                if (dsResult.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                _id = Convert.ToInt32(dsResult.Tables[0].Rows[0]["ID"]);
            }
            else
            {
                CommonModule.TGood _good = new CommonModule.TGood();
                _good.Name = parameter;
                _good.Code = parameter;
                _good.DisplayName = parameter;
                // The new good has group -1, "pcs" measures, all prices set to zero, ratio 1, VAT
                // group 1, and single-space barcodes, catalog entries and description.
                _good.GroupID = -1;
                _good.IsRecipe = false;
                _good.IsVeryUsed = false;
                _good.Measure1 = "pcs";
                _good.Measure2 = "pcs";
                _good.MinQtty = 0;
                _good.NominalQtty = 0;
                _good.PriceIn = 0;
                _good.PriceOut = 0;
                _good.PriceOut1 = 0;
                _good.PriceOut2 = 0;
                _good.PriceOut3 = 0;
                _good.PriceOut4 = 0;
                _good.PriceOut5 = 0;
                _good.PriceOut6 = 0;
                _good.PriceOut7 = 0;
                _good.PriceOut8 = 0;
                _good.PriceOut9 = 0;
                _good.PriceOut10 = 0;
                _good.Ratio = 1;
                _good.BarCode1 = " ";
                _good.BarCode2 = " ";
                _good.BarCode3 = " ";
                _good.Catalog1 = " ";
                _good.Catalog2 = " ";
                _good.Catalog3 = " ";
                _good.Type = 0;
                _good.Description = " ";
                _good.VATGroupID = 1;
                GlobalData.WHPro.goods.Good = _good;
                GlobalData.WHPro.goods.Add();
                // The new ID is read back from the manager's current good after Add.
                _id = WHPro.goods.Good.ID;
                // In delivery work mode, a delivery for the new good is saved with partner 1 and
                // the server's own object. Oper.Clear resets the operation after saving.
                if (WHPro.config.WorkMethod == Telbebex.Setup.Configuration.TWorkMethod.Delivery)
                {
                    DeliveryOperation Oper = new DeliveryOperation(WHPro);
                    WHPro.partners.Find(1);
                    if (WHPro.objects.Find(this.ServerObject) != INomenclature.SearchResultsType.Found)            // если не се открие зададения обект търсим стандартния
                        WHPro.objects.Find(1);
                    Oper.Init(WHPro.partners.Partner, WHPro.objects.Object);
                    Oper.AddByID(_id, 1000000, 0, "NA");
                    Oper.Save();
                    Oper.Clear();
                }
            }
            return _id;
        }

        /// <summary>
        /// Returns the ID of the partner whose Code matches exactly. The result is 1 when there is
        /// no row or the ID is null.
        /// </summary>
        private long GetPartnerID(string parameter)
        {
            int _id = 1;
            DataSet dsResult = WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + SqlEscape(parameter) + "'", "partners");
            if (dsResult.Tables[0].Rows.Count > 0)
            {
                if (dsResult.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                _id = Convert.ToInt32(dsResult.Tables[0].Rows[0]["ID"]);
            }
            return _id;
        }

        /// <summary>
        /// Same lookup as GetPartnerID, but for objects: an exact Code match, or 1 when nothing is
        /// found or the ID is null.
        /// </summary>
        private long GetObjectID(string parameter)
        {
            int _id = 1;
            DataSet dsResult = WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + SqlEscape(parameter) + "'", "objects");
            if (dsResult.Tables[0].Rows.Count > 0)
            {
                if (dsResult.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                _id = Convert.ToInt32(dsResult.Tables[0].Rows[0]["ID"]);
            }
            return _id;
        }

        /// <summary>
        /// Single quotes are doubled, so O'Neil becomes O''Neil and stays inside the quoted SQL
        /// literal; null becomes an empty string.
        /// </summary>
        private static string SqlEscape(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }

        /// <summary>
        /// Joins query fragments with UNION. The first call returns the fragment unchanged: "" then
        /// "A" gives "A", and adding "B" gives "A UNION B". In SQL, UNION also removes duplicate
        /// rows.
        /// </summary>
        private string AddQuery(string mainString, string stringToAdd)
        {
            if (string.IsNullOrEmpty(mainString))
            {
                mainString = stringToAdd;
            }
            else
            {
                mainString = mainString + " UNION " + stringToAdd;
            }
            return mainString;
        }

        /// <summary>
        /// Passes the text to the global translation manager and returns its localized form.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        /// <summary>
        /// The server is shown by its type name constant.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        #region - replace escaped characters with unescaped -

        private static string Escape(string text)
        {
            // SecurityElement.Escape replaces <, >, &, " and ' with their XML entities.
            return SecurityElement.Escape(text);
        }

        private static string UnEscape(string text)
        {
            // Only &amp; and &quot; are turned back into characters, so "A &amp; B" becomes "A &
            // B", while entities such as &lt; are left unchanged.
            return text.Replace("&amp;", "&").Replace("&quot;", "\"");
        }

        #endregion

        /// <summary>
        /// Each regex is a character class of lower-case accented letters, and every match is
        /// replaced with its base letter, so "café" becomes "cafe". Upper-case accented letters are
        /// not listed and stay as they are.
        /// </summary>
        public static string RemoveAccents(string inputString)
        {
            string returnString = inputString;

            Regex regExpA = new Regex("[á|à|ä|â]", RegexOptions.Compiled);
            Regex regExpE = new Regex("[é|è|ë|ê|ě]", RegexOptions.Compiled);
            Regex regExpI = new Regex("[í|ì|ï|î]", RegexOptions.Compiled);
            Regex regExpO = new Regex("[ó|ò|ö|ô]", RegexOptions.Compiled);
            Regex regExpU = new Regex("[ú|ù|ü|û|ů]", RegexOptions.Compiled);
            Regex regExpS = new Regex("[š]", RegexOptions.Compiled);
            Regex regExpC = new Regex("[č]", RegexOptions.Compiled);
            Regex regExpR = new Regex("[ř]", RegexOptions.Compiled);
            Regex regExpZ = new Regex("[ž]", RegexOptions.Compiled);
            Regex regExpY = new Regex("[ý]", RegexOptions.Compiled);
            Regex regExpT = new Regex("[ť]", RegexOptions.Compiled);
            Regex regExpD = new Regex("[ď]", RegexOptions.Compiled);
            Regex regExpN = new Regex("[ñ|ň]", RegexOptions.Compiled);

            // The replacements run one class at a time on the result of the previous step, and the
            // accented letters listed in the classes do not overlap.
            returnString = regExpA.Replace(returnString, "a");
            returnString = regExpE.Replace(returnString, "e");
            returnString = regExpI.Replace(returnString, "i");
            returnString = regExpO.Replace(returnString, "o");
            returnString = regExpU.Replace(returnString, "u");
            returnString = regExpS.Replace(returnString, "s");
            returnString = regExpC.Replace(returnString, "c");
            returnString = regExpR.Replace(returnString, "r");
            returnString = regExpZ.Replace(returnString, "z");
            returnString = regExpY.Replace(returnString, "y");
            returnString = regExpT.Replace(returnString, "t");
            returnString = regExpD.Replace(returnString, "d");
            returnString = regExpN.Replace(returnString, "n");

            return returnString;
        }

    }
}
