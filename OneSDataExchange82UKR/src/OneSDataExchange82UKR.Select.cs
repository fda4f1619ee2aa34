/*
 * Writes the reference objects of the exchange XML and gathers the period's operations into
 * documents. Currencies and goods and partner groups are read from the application database. Each
 * row is written as an object through the shared __xmlWriter, and its reference fragment is stored
 * in a lookup dictionary under its key so later objects can point at it. Every object takes the
 * next LinkNumber as both sequence and link number. SelectOperations builds each document from
 * DictCurrency, DictFirm, DictPartners, DictVAT and MeasureItems, as filled by the other selection
 * steps, and passes it straight to WriteDocument.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using JalreTia;

namespace OneSDataExchange82UKR
{
    /// <summary>
    /// The export steps that SendDataToERP calls and the first commit lacked: currencies, the
    /// goods and partner groups, the measures' objects and the documents of the period.
    /// </summary>
    public partial class OneSDataExchange82UKR : DeviceServer
    {
        #region currencies
        /// <summary>
        /// Recreates DictCurrency on each call, so references from an earlier call are dropped,
        /// then writes one currency object per row of the currencies table. An empty table leaves
        /// only the empty key.
        /// </summary>
        private void SelectCurrencies()
        {
            DictCurrency = new DictionaryW<string, string>();
            // The empty key maps to an empty reference. MakeDocument sets Currency to "" for an
            // unknown CurrencyID, and WriteDocument's DictCurrency lookups then find this entry
            // and write an empty value.
            DictCurrency.Add("", "");

            Currency c;

            // Tables[0] holds the query result, and its columns are read by name below.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Currency, Description FROM currencies", "currencies");
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                c = new Currency();
                // Documents name their currency by operations.CurrencyID, so the id is the key.
                c.Code = dr["ID"].ToString();
                c.Name = dr["Currency"].ToString();
                c.FullName = dr["Description"].ToString();
                // The deletion mark is written as an empty value.
                c.Deleted = "";
                WriteCurrency(c);
            }
        }

        /// <summary>
        /// Writes one currency object and registers its reference. The number taken from LinkNumber
        /// here is the one stored in the reference, so the two stay in step.
        /// </summary>
        private void WriteCurrency(Currency c)
        {
            XMLObject o;

            o = new XMLObject(__xmlWriter);

            // The object type and the exchange rule both come through the "Currency" guide, so
            // Guides and ExchangeRules must hold those keys.
            o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Currency"], ExchangeRules[Guides["Currency"]]);
            o.WriteLinkStartElement(LinkNumber.ToString());
            o.WriteProperty("Код", "Строка", c.Code);
            o.WriteLinkEndElement();
            o.WriteProperty("Наименование", "Строка", c.Name);
            o.WriteProperty("НаименованиеПолное", "Строка", c.FullName);
            o.WriteProperty("ПометкаУдаления", "Булево", c.Deleted);
            o.WriteObjectEndElement();

            // The stored fragment carries the same sequence number and the code. Documents pass it
            // to WritePropertyRaw when they name this currency.
            DictCurrency.Add(c.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + c.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region groups
        private void SelectGroups()
        {
            DictItemGroups = new DictionaryW<string, string>();
            // Both group dictionaries are rebuilt on each call. The empty key resolves a missing
            // parent in WriteGroups, where a null parent is turned into "".
            DictItemGroups.Add("", "");
            DictPartnerGroups = new DictionaryW<string, string>();
            DictPartnerGroups.Add("", "");
            // Group id 0 is no group: a good or partner with it has no parent.
            DictItemGroups.Add(Prefix + "100000", "");
            DictPartnerGroups.Add(Prefix + "100000", "");

            // Group keys are Prefix + (ID + 100000), the form SelectItems and SelectPartners build
            // from ABS(GroupID) + 100000. Ordered by code, a parent comes before its children.
            WriteGroups(GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name FROM goodsgroups ORDER BY Code", "goodsgroups"), Guides["Nomenclature"], DictItemGroups);
            // Partner groups are written after all goods groups, so they take the later sequence
            // numbers.
            WriteGroups(GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name FROM partnersgroups ORDER BY Code", "partnersgroups"), Guides["Partner"], DictPartnerGroups);
        }

        /// <summary>
        /// Writes one group object per row in row order and adds its reference to dict. Example: a
        /// row with ID 7 gets the key Prefix + "100007". Its code "001002" looks up code "001"
        /// among the rows already written, and if that is found, that row's key becomes the parent.
        /// </summary>
        private void WriteGroups(DataSet ds, string guide, DictionaryW<string, string> dict)
        {
            // Group codes grow by three characters a level; the parent is the code minus three.
            Dictionary<string, string> keyByCode = new Dictionary<string, string>();
            // One XMLObject on the shared writer serves every row of the call.
            XMLObject o = new XMLObject(__xmlWriter);
            Group g;
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                g = new Group();
                g.Code = Prefix + (Convert.ToInt32(dr["ID"]) + 100000).ToString();
                g.Name = dr["Name"].ToString();
                g.IsGroup = "true";
                string code = dr["Code"].ToString();
                g.Parent = "";
                // A code of three characters or fewer, or one whose parent code has not been seen
                // yet, gets no parent. TryGetValue sets Parent to null on a miss, and the lookup
                // below maps that to the empty key.
                if (code.Length > 3)
                    keyByCode.TryGetValue(code.Substring(0, code.Length - 3), out g.Parent);
                // A later row with the same code replaces the earlier key, so children after it
                // attach to the later group.
                keyByCode[code] = g.Code;

                o.WriteObjectStartElement((++LinkNumber).ToString(), guide, ExchangeRules[guide]);
                o.WriteLinkStartElement(LinkNumber.ToString());
                o.WriteProperty("ЭтоГруппа", "Булево", g.IsGroup);
                o.WriteProperty("Код", "Строка", g.Code);
                o.WriteLinkEndElement();
                // Any parent key found in keyByCode is present in dict, because both receive each
                // key in the same iteration.
                o.WritePropertyRaw("Родитель", guide, dict[g.Parent ?? ""]);
                o.WriteProperty("Наименование", "Строка", g.Name);
                o.WriteProperty("ПометкаУдаления", "Булево", g.Deleted);
                o.WriteObjectEndElement();

                // Unlike the currency reference, the group reference also carries the is-group
                // flag set to true.
                dict.Add(g.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>true</Значение></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + g.Code + "</Значение></Свойство></Ссылка>");
            }
        }
        #endregion

        #region measures
        /// <summary>
        /// Writes one measure object and adds its reference to DictMeasures under the measure's
        /// code. DictMeasures is not created here, so it must exist before the first call.
        /// </summary>
        private void WriteMeasure(Measure m)
        {
            XMLObject o;

            o = new XMLObject(__xmlWriter);

            o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Measure"], ExchangeRules[Guides["Measure"]]);
            o.WriteLinkStartElement(LinkNumber.ToString());
            o.WriteProperty("Код", "Строка", m.Code);
            o.WriteLinkEndElement();
            o.WriteProperty("Наименование", "Строка", m.Name);
            o.WriteProperty("НаименованиеПолное", "Строка", m.FullName);
            o.WriteProperty("ПометкаУдаления", "Булево", m.Deleted);
            o.WriteObjectEndElement();

            DictMeasures.Add(m.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + m.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region documents
        /// <summary>
        /// One document per operation type and number (Acct) dated within StartDate..EndDate,
        /// each written by WriteDocument. Types with no document in OperationLink are passed over.
        /// </summary>
        private void SelectOperations()
        {
            // Recreated per call. WriteDocument fills it with each written document's number so
            // later tax invoices can refer to that document.
            DictOperations = new DictionaryW<string, string>();

            // The firm of every document is the first firm SelectFirm exported.
            string firm = "";
            // Takes the first non-empty key the enumeration of DictFirm.Keys yields. If DictFirm
            // holds only the empty key, firm stays "".
            foreach (string key in DictFirm.Keys)
                if (key != "") { firm = key; break; }

            // The range runs from midnight of StartDate to 23:59 on EndDate's day. The left join
            // keeps operations whose good is missing. Their TaxGroup is null, ToString gives "",
            // and MakeDocument then falls back to VAT key "0".
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.ID, operations.OperType, operations.Acct, operations.GoodID, operations.PartnerID, operations.ObjectID, operations.Qtty, operations.Sign, operations.PriceIn, operations.PriceOut, operations.VATIn, operations.VATOut, operations.CurrencyID, operations.Date, operations.Note, operations.SrcDocID, goods.TaxGroup FROM operations LEFT JOIN goods ON goods.ID = operations.GoodID WHERE operations.Date BETWEEN ? AND ? ORDER BY operations.OperType, operations.Acct, operations.ID",
                new object[] { StartDate.Date, EndDate.Date.AddHours(23).AddMinutes(59) });

            // keys records first-seen order, because dictionary enumeration order is not
            // guaranteed. With the query's ORDER BY, documents are written sorted by type, then by
            // number.
            List<string> keys = new List<string>();
            Dictionary<string, List<DataRow>> documents = new Dictionary<string, List<DataRow>>();
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                // For example, type 2 with Acct 145 gives key "2:145", and all rows sharing that
                // key become one document.
                string key = dr["OperType"] + ":" + dr["Acct"];
                if (!documents.ContainsKey(key))
                {
                    keys.Add(key);
                    documents.Add(key, new List<DataRow>());
                }
                documents[key].Add(dr);
            }

            foreach (string key in keys)
            {
                MIOperation docType = (MIOperation)Convert.ToInt32(documents[key][0]["OperType"]);
                // Disassembly passes even without a link of its own, because WriteDocument writes
                // it as Assembly.
                if (docType != MIOperation.Dissasembly && !OperationLink.ContainsKey(docType))
                    continue;
                WriteDocument(MakeDocument(docType, documents[key], firm));
            }
        }

        /// <summary>
        /// Header fields come from the first row in operation ID order, and item fields come from
        /// every row in order. Totals are summed from unrounded products and formatted once, so
        /// they need not equal the sum of the rounded row sums.
        /// </summary>
        private Document MakeDocument(MIOperation docType, List<DataRow> rows, string firm)
        {
            DataRow h = rows[0];
            int acct = Convert.ToInt32(h["Acct"]);
            Document document = new Document();
            document.DocType = docType;
            document.Number = acct.ToString();
            document.Date = Convert.ToDateTime(h["Date"]).ToString("yyyy-MM-ddTHH:mm:ss");
            document.Firm = firm;
            document.ObjectID = Prefix + GetMyObjectID(h["ObjectID"].ToString());
            // Transfers name the other warehouse in PartnerID.
            if (docType == MIOperation.Transfer || docType == MIOperation.TransferIn)
                document.PartnerID = Prefix + GetMyObjectID(h["PartnerID"].ToString());
            else
                document.PartnerID = Prefix + GetMyPartnerID(h["PartnerID"].ToString());
            string currency = h["CurrencyID"].ToString();
            // Currency keeps the id only when SelectCurrencies exported it. Otherwise it is "",
            // which maps to an empty reference.
            document.Currency = DictCurrency.ContainsKey(currency) ? currency : "";
            // Every document uses price type "1", which must be a key of DictPriceType for the
            // types that write a price type.
            document.PriceType = "1";
            document.Comments = h["Note"].ToString();
            document.BaseDocument = h["SrcDocID"].ToString();
            document.Contract = "";
            // A contract is looked up only for a partner already in DictPartners. Otherwise
            // Contract stays "" and is written as an empty raw value.
            if (DictPartners.ContainsKey(document.PartnerID))
                document.Contract = GetContract(document.PartnerID, firm, docType, document.Currency);

            if (OperationLink.ContainsKey(docType))
                ModifierExpression(docType, acct);

            document.Items = new List<DocumentItem>();
            double sumIn = 0, sumOut = 0;
            foreach (DataRow r in rows)
            {
                DocumentItem item = new DocumentItem();
                // Numbers run 1, 2, 3 in row order, and WriteDocument matches row-level extra
                // values against them.
                item.Number = document.Items.Count + 1;
                item.Code = Prefix + GetMyGoodID(r["GoodID"].ToString());
                double qtty = ToDouble(r["Qtty"]);
                double priceIn = ToDouble(r["PriceIn"]);
                double priceOut = ToDouble(r["PriceOut"]);
                item.Qtty = Format(qtty);
                item.PriceIn = Format(priceIn);
                item.PriceOut = Format(priceOut);
                // The VAT columns are per-unit amounts multiplied by quantity. Example: Qtty 2,
                // PriceIn 10.5 and VATIn 1.75 give SumIn "21.00" and VATIn "3.50".
                item.VATIn = Format(ToDouble(r["VATIn"]) * qtty);
                item.VATOut = Format(ToDouble(r["VATOut"]) * qtty);
                item.SumIn = Format(priceIn * qtty);
                item.SumOut = Format(priceOut * qtty);
                string vat = r["TaxGroup"].ToString();
                // A tax group not found in DictVAT falls back to "0", so WriteDocument's DictVAT
                // lookups rely on that key.
                item.VAT = DictVAT.ContainsKey(vat) ? vat : "0";
                // Sign is kept as text such as "1" or "-1". The production header below and the
                // stock-taking pairing compare it as a string.
                item.ItemKind = r["Sign"].ToString();
                // Measure is filled only when MeasureItems holds the item code.
                MeasureItems.TryGetValue(item.Code, out item.Measure);
                sumIn += priceIn * qtty;
                sumOut += priceOut * qtty;
                // Production: the incoming row is the finished good.
                if (item.ItemKind == "1" && string.IsNullOrEmpty(document.GoodID))
                {
                    document.GoodID = item.Code;
                    document.GoodQtty = item.Qtty;
                }
                if (OperationLink.ContainsKey(docType))
                    ModifierExpressionItem(docType, acct, Convert.ToInt32(r["GoodID"]), item.Code);
                document.Items.Add(item);
            }
            document.SumIn = Format(sumIn);
            document.SumOut = Format(sumOut);
            // Sum repeats SumOut, and the cash documents write Sum as their total.
            document.Sum = Format(sumOut);
            return document;
        }

        /// <summary>
        /// A null database value counts as zero, so a missing quantity or price gives zero sums.
        /// </summary>
        private static double ToDouble(object value)
        {
            return value is DBNull ? 0d : Convert.ToDouble(value);
        }

        /// <summary>
        /// Invariant culture gives a point as the decimal separator. The pattern keeps two to four
        /// decimals, so 5 becomes "5.00" and 2.125 becomes "2.125".
        /// </summary>
        private static string Format(double value)
        {
            return value.ToString("0.00##", CultureInfo.InvariantCulture);
        }
        #endregion
    }
}
