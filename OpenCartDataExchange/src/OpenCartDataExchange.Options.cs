/*
 * Reads lot, serial-number and location stock from the local Goods, Store and Lots tables and
 * writes it as a single select-type option, id 111, into target tables whose names start with
 * StringOption0. SelectOptions first fills the shared catalog lists from local SQL: options,
 * option values, product options, product option values and their descriptions. Stock rows are
 * merged per product along the way. It then may empty the target tables, and finally walks the
 * lists, writing rows with OCQuery after checking for existing ones read through OCSelect.
 * OCVersion picks the tables and columns written, and BoolOption0, BoolOption3 and boolOption2
 * choose between clearing, looking up and overwriting.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using TelbebexDatabase;
using TelbebexDatabase.Objects;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Json;

using static JalreTia.GlobalData;



namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : DeviceServer
    {
        #region Catalog

        /// <summary>
        /// Makes text fit inside a single-quoted SQL literal by doubling every backslash and every
        /// single quote, so a\b'c becomes a\\b''c; null comes back as null. Neither replacement
        /// adds the other character, so swapping the two calls gives the same result. In this file
        /// only description names pass through it; ids, numbers, image, type, option_value and the
        /// prefixes are formatted into the statements as they are.
        /// </summary>
        private static string EscapeOCString(string value)
        {
            if (value == null)
                return value;
            return value.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Builds the option data in catalog from four local queries, then pushes it to the target
        /// tables in one write pass chosen by OCVersion. Option1, Option2 and Option3 are switches
        /// deciding which of Lot, SerialNo and Location take part; only the option name uses their
        /// actual text. The long loops call Application.DoEvents so pending window messages are
        /// handled between rows.
        /// </summary>
        void SelectOptions()
        {
            // These locals are reused by every block. result first holds a GROUP BY clause and
            // later the answers of OCQuery, so each block resets what it needs before building its
            // query.
            string q = "", result = "", valueStr = "";

            // The test compares against the localized label, so it only passes when LocaleString
            // returns the same text that DocumentTypesList was filled with; otherwise nothing is
            // read or written.
            if (!DocumentTypesList.Contains(LocaleString("Options")))
                return;

            // Joins the non-empty texts of Option1..3 with '-' in that order into the option's
            // display name. With Option1 = "Lot", Option2 empty and Option3 = "Place" the name is
            // "Lot-Place". If all three are empty no option row is made.
            if (!string.IsNullOrEmpty(Option1))
                valueStr = Option1;
            if (!string.IsNullOrEmpty(Option2))
                valueStr = (valueStr.Length == 0 ? Option2 : valueStr + "-" + Option2);
            if (!string.IsNullOrEmpty(Option3))
                valueStr = (valueStr.Length == 0 ? Option3 : valueStr + "-" + Option3);

            if (!string.IsNullOrEmpty(valueStr))
            {
                // TOP 1 over Goods only serves to return one row of constant columns: option id
                // 111, type select and the joined name, with its quotes doubled for the literal.
                // If Goods has no row with ID > 0 nothing comes back and no option is created.
                q = AddQuery(q,
                    " SELECT TOP 1 111 AS option_id, 'select' AS type," +
                    " '" + valueStr.Replace("'", "''") + "' AS name" +
                    " FROM Goods WHERE goods.ID > 0");

                DataSet ds = db.ExecuteDataset(q);
                // The option and its description are both built from the same row, which carries
                // option_id 111 for both.
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    catalog.options.Add(new Option(dr));
                    catalog.option_descriptions.Add(new Option_Description(dr));
                }
            }

            // Second query: the same switches now pick column names, joined in SQL with '-'
            // between them. Option1 and Option2 set gives Lot + '-' + SerialNo, in the same order
            // as the name built above.
            q = ""; valueStr = "";
            if (!string.IsNullOrEmpty(Option1))
                valueStr = "Lot";
            if (!string.IsNullOrEmpty(Option2))
                valueStr = (valueStr.Length == 0 ? "SerialNo" : valueStr + " + '-' + SerialNo");
            if (!string.IsNullOrEmpty(Option3))
                valueStr = (valueStr.Length == 0 ? "Location" : valueStr + " + '-' + Location");

            if (!string.IsNullOrEmpty(valueStr))
            {
                // Lists each distinct combined value with stock left (Qtty > 0) for goods in the
                // GroupFilter groups. GroupFilter is pasted right after IN and usability right
                // after it, so GroupFilter has to be a parenthesized list and usability either
                // empty or a further AND condition. LotOrder and GoodID are part of the DISTINCT,
                // so one text can come back once per good and lot order.
                q = AddQuery(q,
                    " SELECT DISTINCT 111 AS option_id, " + valueStr + " AS name, LotOrder, GoodID" +
                    " FROM Store, Lots, Goods" +
                    " WHERE Lots.ID = Store.LotID" +
                    " AND Qtty > 0" +
                    " AND Store.GoodID = Goods.Id" +
                    " AND Goods.GroupID in " + GroupFilter +
                    usability);

                DataSet ds = db.ExecuteDataset(q);
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    // Lets the window process messages while many rows are converted.
                    System.Windows.Forms.Application.DoEvents();
                    Option_Value ov = new Option_Value(dr);
                    ov.sqlExt = valueStr;
                    catalog.option_values.Add(ov);
                    // The description takes its option_value_id from the Option_Value just built.
                    // Later lookups pair the two on option_id and option_value_id and depend on
                    // this copy.
                    Option_Value_Description ovd = new Option_Value_Description(dr);
                    ovd.option_value_id = ov.option_value_id;
                    catalog.option_value_descriptions.Add(ovd);
                }
                // Orders option values by name with string CompareTo, then numbers sort_order from
                // 1 in that order. Names Lot2 and Lot1 end as Lot1 = 1 and Lot2 = 2. Only
                // option_values is reordered; descriptions keep row order and are found by id.
                catalog.option_values.Sort(delegate(Option_Value item, Option_Value item1) { return item.name.CompareTo(item1.name); });
                for (int i = 0; i < catalog.option_values.Count; i++)
                {
                    catalog.option_values[i].sort_order = i + 1;
                }
            }

            // Third query: the same choices as SQL string literals. 'Lot' + '-' + 'SerialNo'
            // evaluates to the fixed text Lot-SerialNo for every product, not to the stored lot or
            // serial values.
            q = ""; valueStr = "";
            if (!string.IsNullOrEmpty(Option1))
                valueStr = "'Lot'";
            if (!string.IsNullOrEmpty(Option2))
                valueStr = (valueStr.Length == 0 ? "'SerialNo'" : valueStr + " + '-' + 'SerialNo'");
            if (!string.IsNullOrEmpty(Option3))
                valueStr = (valueStr.Length == 0 ? "'Location'" : valueStr + " + '-' + 'Location'");

            if (!string.IsNullOrEmpty(valueStr))
            {
                // One product option per good in the filtered groups. Its id is 1000000 plus the
                // good id, so good 42 gets 1000042. The fourth query derives the same number,
                // which ties product option values to their product option.
                q = AddQuery(q,
                    " SELECT DISTINCT (1000000 + Id) AS product_option_id, Id AS product_id, 111 AS option_id, " + valueStr + " AS option_value" +
                    " FROM Goods WHERE Goods.GroupID in " + GroupFilter + usability);

                DataSet ds = db.ExecuteDataset(q);
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    // Column 1 of the row is product_id; goods listed in ignoreProductID get no
                    // product option.
                    if (ignoreProductID.Contains(Convert.ToInt32(dr[1])))
                        continue;
                    catalog.product_options.Add(new Product_Option(dr));
                }
            }

            // Fourth query: result starts as the GROUP BY clause and each chosen column is
            // appended, so the grouping covers every non-summed column. With Option1 and Option3
            // set it reads GROUP BY GoodID, LotOrder,Lot,Location.
            q = ""; valueStr = ""; result = " GROUP BY GoodID, LotOrder";
            if (!string.IsNullOrEmpty(Option1))
            {
                valueStr = "Lot";
                result += ",Lot";
            }
            if (!string.IsNullOrEmpty(Option2))
            {
                valueStr = (valueStr.Length == 0 ? "SerialNo" : valueStr + " + '-' + SerialNo");
                result += ",SerialNo";
            }
            if (!string.IsNullOrEmpty(Option3))
            {
                valueStr = (valueStr.Length == 0 ? "Location" : valueStr + " + '-' + Location");
                result += ",Location";
            }

            if (!string.IsNullOrEmpty(valueStr))
            {
                // Sums stock per good, lot order and combined value into quantity. SQL returns
                // product_option_value_id and option_value_id as 0 and price as 0, with option_id
                // fixed at 111 and product_option_id as 1000000 + GoodId.
                q = AddQuery(q,
                    " SELECT DISTINCT 0 AS product_option_value_id, 1000000 + GoodId AS product_option_id, GoodId AS product_id, 111 AS option_id, " +
                    valueStr + " AS option_value, 0 AS option_value_id, SUM(Qtty) as quantity, 0 AS price, LotOrder, GoodID" +
                    " FROM Store, Lots, Goods" +
                    " WHERE Lots.ID = Store.LotID" +
                    " AND Qtty > 0" +
                    " AND Store.GoodID = Goods.Id" +
                    " AND Goods.GroupID in " + GroupFilter +
                    usability + result);

                DataSet ds = db.ExecuteDataset(q);
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    // Here product_id is column 2, after the value id and the product option id.
                    if (ignoreProductID.Contains(Convert.ToInt32(dr[2])))
                        continue;
                    catalog.product_option_values.Add(new Product_Option_Value(dr));
                }


                // Collapses the list to one entry per product_id, option_id and option_value_id.
                // The header adds and subtracts one, so i stays 0. Each pass takes the first
                // entry, sums quantity over entries sharing those three ids, and removes the ones
                // that also share its product_option_id. The taken entry always matches itself, so
                // the list shrinks every pass and the loop ends once it is empty. For example,
                // entries for product 42 holding 3 and 4 with equal ids become one entry holding
                // 7.
                List<Product_Option_Value> newList = new List<Product_Option_Value>();
                for (int i = 0; i < catalog.product_option_values.Count; i++, i--)
                {
                    Product_Option_Value productOptionValue = catalog.product_option_values[i];
                    int quantity = 0;

                    List<Product_Option_Value> list = catalog.product_option_values.FindAll(delegate(Product_Option_Value item) { return (item.product_id == productOptionValue.product_id && item.option_id == productOptionValue.option_id && item.option_value_id == productOptionValue.option_value_id) ? true : false; });
                    if (list.Count > 0)
                        list.ForEach(delegate(Product_Option_Value item) { quantity += item.quantity; });

                    catalog.product_option_values.RemoveAll(delegate(Product_Option_Value item) { return (item.product_option_id == productOptionValue.product_option_id && item.product_id == productOptionValue.product_id && item.option_id == productOptionValue.option_id && item.option_value_id == productOptionValue.option_value_id) ? true : false; });

                    // The kept entry's own quantity is overwritten with the group total, and that
                    // same object goes into newList.
                    productOptionValue.quantity = quantity;
                    newList.Add(productOptionValue);
                }
                // The list is empty at this point. Refilling it from newList leaves one entry per
                // group, in the order each group was first met.
                catalog.product_option_values.Clear();
                catalog.product_option_values.AddRange(newList);
            }

            // With BoolOption0 and BoolOption3 both false, the target tables are emptied first.
            // Most later lookups are then replaced by an empty table, so rows are inserted afresh.
            // With either flag set, stored rows are kept and checked before writing.
            if (BoolOption0 == false && BoolOption3 == false)
            {
                switch (OCVersion)
                {
                    case "1.4.9.1":
                        result = OCQuery("DELETE FROM " + StringOption0 + "product_option");

                        result = OCQuery("DELETE FROM " + StringOption0 + "product_option_value");

                        result = OCQuery("DELETE FROM " + StringOption0 + "product_option_value_description");
                        break;
                    case "1.4.9.3":
                        break;
                    default:
                        // Backticks around option keep the name from being read as the SQL keyword
                        // OPTION; the other table names are written bare.
                        result = OCQuery("DELETE FROM `" + StringOption0 + "option`");

                        result = OCQuery("DELETE FROM " + StringOption0 + "option_description");

                        result = OCQuery("DELETE FROM " + StringOption0 + "option_value");

                        result = OCQuery("DELETE FROM " + StringOption0 + "option_value_description");

                        result = OCQuery("DELETE FROM " + StringOption0 + "product_option");

                        result = OCQuery("DELETE FROM " + StringOption0 + "product_option_value");
                        break;
                }
            }

            switch (OCVersion)
            {
                case "1.4.9.1":
                    // In this layout each catalog option value becomes a product_option_value row
                    // keyed by its option_value_id and option_id, carrying its image and sort
                    // order.
                    for (int i = 0; i < catalog.option_values.Count; i++)
                    {
                        System.Windows.Forms.Application.DoEvents();
                        Option_Value ov = catalog.option_values[i];

                        // After clearing, an empty table stands in for the lookup. Otherwise
                        // OCSelect returns JSON whose result member is read into dt, and an
                        // existing row leaves the value untouched.
                        if (BoolOption0 == false && BoolOption3 == false)
                        {
                            dt = new DataTable();
                        }
                        else
                        {
                            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_value_id FROM " + StringOption0 + "product_option_value WHERE product_option_value_id = {0} AND product_option_id = {1}",
                                                                ov.option_value_id, ov.option_id)));
                            dt = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        }
                        if (dt.Rows.Count > 0)
                            continue;

                        // The image is formatted into quotes as it is, and sort_order is the
                        // 1-based position from the name sort.
                        q = string.Format("INSERT INTO " + StringOption0 + "product_option_value(product_option_value_id, product_option_id, image, sort_order) VALUES({0},{1},'{2}',{3})",
                                                ov.option_value_id, ov.option_id, ov.image, ov.sort_order);
                        result = OCQuery(q);
                    }

                    for (int i = 0; i < catalog.product_options.Count; i++)
                    {
                        System.Windows.Forms.Application.DoEvents();
                        Product_Option po = catalog.product_options[i];

                        // Only BoolOption0 decides here, unlike the block above. With BoolOption0
                        // false and BoolOption3 true, product options are inserted without a check
                        // into tables that were not emptied.
                        if (BoolOption0 == false)
                        {
                            dt = new DataTable();
                        }
                        else
                        {
                            // string.Format uses only {0} and {1}, so the match is on
                            // product_option_id and product_id; the other arguments are ignored.
                            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_id FROM " + StringOption0 + "product_option WHERE product_option_id ={0} AND product_id ={1}",
                                                po.product_option_id, po.product_id, po.option_id, po.option_value)));
                            dt = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        }

                        if (dt.Rows.Count > 0)
                            continue;

                        // Only the two ids are stored in this layout; option_id, option_value and
                        // required are passed but the pattern never reads them.
                        q = string.Format("INSERT INTO " + StringOption0 + "product_option(product_option_id, product_id) VALUES({0},{1})",
                                                po.product_option_id, po.product_id, po.option_id, po.option_value, po.required);
                        result = OCQuery(q);
                    }

                    for (int i = 0; i < catalog.product_option_values.Count; i++)
                    {
                        System.Windows.Forms.Application.DoEvents();
                        // Progress text is set whenever the index's last digit is 0, that is at 0,
                        // 10, 20 and so on.
                        if (i.ToString("0").EndsWith("0"))
                            ServerMessage = string.Format("Option {0} from {1}", i, catalog.product_option_values.Count);

                        Product_Option_Value pov = catalog.product_option_values[i];

                        // As with product options, the lookup depends on BoolOption0 alone.
                        if (BoolOption0 == false)
                        {
                            dt = new DataTable();
                        }
                        else
                        {
                            // The match uses product_option_value_id, product_option_id and
                            // product_id; option_id and option_value_id are passed but not in the
                            // pattern.
                            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_value_id FROM " + StringOption0 + "product_option_value WHERE product_option_value_id = {0} AND product_option_id = {1} AND product_id={2}",
                                                pov.product_option_value_id, pov.product_option_id, pov.product_id, pov.option_id, pov.option_value_id)));
                            dt = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        }

                        if (dt.Rows.Count > 0)
                        {
                            // A stored row only has its quantity refreshed; {5} is pov.quantity
                            // and the later arguments are ignored.
                            q = string.Format("UPDATE " + StringOption0 + "product_option_value SET quantity = {5} WHERE product_option_value_id = {0} AND product_option_id = {1} AND product_id={2}",
                                pov.product_option_value_id, pov.product_option_id, pov.product_id, pov.option_id, pov.option_value_id, pov.quantity, pov.subtract, pov.price, pov.price_prefix,
                                pov.points, pov.points_prefix, pov.weight, pov.weight_prefix);
                            result = OCQuery(q);
                        }
                        else
                        {
                            // A new row gets the ids, quantity, subtract, price and the quoted
                            // price_prefix. The padding spaces inside VALUES do not change the
                            // statement.
                            q = string.Format("INSERT INTO " + StringOption0 + "product_option_value(product_option_value_id,product_option_id,product_id,quantity,subtract,price,price_prefix) VALUES({0},                {1},            {2},           {5},    {6},    {7},    '{8}')",
                                pov.product_option_value_id, pov.product_option_id, pov.product_id, pov.option_id, pov.option_value_id, pov.quantity, pov.subtract, pov.price, pov.price_prefix,
                                pov.points, pov.points_prefix, pov.weight, pov.weight_prefix);
                            result = OCQuery(q);
                        }

                        // Adds this entry's quantity to the product's stock. This layout does not
                        // set the product quantity to zero first, so each run adds onto the
                        // quantity already stored.
                        result = OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = quantity + {0} WHERE product_id = {1}", pov.quantity, pov.product_id));

                        // Finds the description matching the entry's product, option and option
                        // value ids. Without one, no names are written for this entry and the loop
                        // moves on.
                        Option_Value_Description ovd = catalog.option_value_descriptions.Find(delegate(Option_Value_Description item)
                        {
                            return (item.product_id == pov.product_id
                                    && item.option_id == pov.option_id
                                    && item.option_value_id == pov.option_value_id) ? true : false;
                        });
                        if (ovd == null)
                            continue;

                        // Languages start at index 1 of langList, so the language at index 0 is
                        // never written. langDict turns each language id into the key used by
                        // descriptionDict.
                        for (int j = 1; j < langList.Count; j++)
                        {
                            // Each language has its own try. A missing dictionary key or a failed
                            // call is logged with its tag, and the next language still runs.
                            try
                            {
                                if (BoolOption0 == false && BoolOption3 == false)
                                {
                                    dt = new DataTable();
                                }
                                else
                                {
                                    ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_value_id FROM " + StringOption0 + "product_option_value_description WHERE product_option_value_id = {0} AND language_id = {1} AND product_id = {2}",
                                        ovd.option_value_id, langList[j], pov.product_id)));
                                    dt = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                                }

                                if (dt.Rows.Count > 0)
                                {
                                    // With boolOption2 set, stored names are kept as they are.
                                    // Otherwise an update is also skipped when the new name is
                                    // empty after trimming.
                                    if (boolOption2)
                                        continue;

                                    if (string.IsNullOrEmpty(ovd.descriptions.descriptionDict[langDict[langList[j]]].name.Trim()))
                                        continue;

                                    // Only the name is changed, escaped for the quoted literal;
                                    // the row is found by value id, language and product.
                                    q = string.Format("UPDATE " + StringOption0 + "product_option_value_description SET name = '{3}' WHERE product_option_value_id = {0} AND language_id = {1} AND product_id = {2}",
                                                ovd.option_value_id, langList[j], pov.product_id, EscapeOCString(ovd.descriptions.descriptionDict[langDict[langList[j]]].name));
                                    result = OCQuery(q);
                                }
                                else
                                {
                                    // A new row is inserted even when the name is empty, because
                                    // only the update path checks it.
                                    q = string.Format("INSERT INTO " + StringOption0 + "product_option_value_description(product_option_value_id, language_id, product_id, name) VALUES({0},{1},{2},'{3}')",
                                                ovd.option_value_id, langList[j], pov.product_id, EscapeOCString(ovd.descriptions.descriptionDict[langDict[langList[j]]].name));
                                    result = OCQuery(q);
                                }
                            }
                            catch (Exception err)
                            {
                                Logger.RegisterMessage(this, err.Message + "\r\noption_value_description1");
                            }
                        }
                    }
                    break;
                case "1.4.9.3":
                    break;
                // The four 2.0 values share this block. Rather than querying per row, it loads the
                // key columns of all six target tables once and looks rows up in memory with
                // DataTable.Select.
                case "2.0.0.0":
                case "2.0.1.1":
                case "2.0.2.0":
                case "2.0.3.1":
                    {
                        // These loads run whatever the flags are. Each answer's result member is
                        // read as a DataTable that later loops only filter and clone.
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_id FROM `" + StringOption0 + "option`")));
                        DataTable dtOption = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_id, language_id FROM " + StringOption0 + "option_description")));
                        DataTable dtOptionDescription = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_value_id, option_id FROM " + StringOption0 + "option_value")));
                        DataTable dtOptionValue = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_value_id, language_id, option_id FROM " + StringOption0 + "option_value_description")));
                        DataTable dtOptionValueDescription = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_id, product_id, option_id FROM " + StringOption0 + "product_option")));
                        DataTable dtProductOption = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_value_id, product_option_id, product_id, option_id, option_value_id FROM " + StringOption0 + "product_option_value")));
                        DataTable dtProductOptionValue = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());

                        for (int i = 0; i < catalog.options.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Option option = catalog.options[i];

                            // Same rule as the clearing step: with both flags false the tables
                            // were emptied, and dt becomes a fresh empty table.
                            if (BoolOption0 == false && BoolOption3 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                // The unfiltered Select guards the filtered one, since a table
                                // read from an empty JSON result may have no columns, and
                                // filtering on an absent column throws. A found row is copied into
                                // a clone. Within this method dt only receives new tables or
                                // clones, so clearing it leaves the cached tables intact.
                                DataRow[] drs = dtOption.Select();
                                if (drs.Length > 0)
                                    drs = dtOption.Select("option_id = '" + option.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtOption.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            // Stored options are never updated; only absent ones are inserted with
                            // their type and sort order.
                            if (dt.Rows.Count == 0)
                            {
                                q = string.Format("INSERT INTO `" + StringOption0 + "option`(option_id, type, sort_order) VALUES ({0},'{1}',{2})", option.option_id, option.type, option.sort_order);
                                result = OCQuery(q);
                            }

                            // The description is matched on option_id alone, and the first match
                            // is used.
                            Option_Description option_description = catalog.option_descriptions.Find(delegate(Option_Description item) { return (item.option_id == option.option_id) ? true : false; });
                            if (option_description == null)
                                continue;

                            for (int j = 1; j < langList.Count; j++)
                            {
                                try
                                {
                                    if (BoolOption0 == false && BoolOption3 == false)
                                    {
                                        dt = new DataTable();
                                    }
                                    else
                                    {
                                        // Existing option names are looked up on option_id plus
                                        // language_id in the cached table.
                                        DataRow[] drs = dtOptionDescription.Select();
                                        if (drs.Length > 0)
                                            drs = dtOptionDescription.Select("option_id = '" + option_description.option_id.ToString("0") + "' AND language_id = '" + langList[j].ToString("0") + "'");
                                        if (drs.Length > 0)
                                        {
                                            dt = dtOptionDescription.Clone();
                                            dt.Rows.Add(drs[0].ItemArray);
                                        }
                                        else
                                            dt.Rows.Clear();
                                    }

                                    if (dt.Rows.Count > 0)
                                    {

                                        // With a stored description, boolOption2 keeps it.
                                        // Otherwise an empty new name is skipped; it is not
                                        // trimmed here, so a name made only of spaces does
                                        // overwrite.
                                        if (boolOption2)
                                            continue;

                                        if (string.IsNullOrEmpty(option_description.descriptions.descriptionDict[langDict[langList[j]]].name))
                                            continue;

                                        q = string.Format("UPDATE " + StringOption0 + "option_description SET name = '{2}' WHERE option_id = {0} AND language_id = {1}",
                                                option_description.option_id, langList[j], EscapeOCString(option_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                    else
                                    {
                                        // An absent description is inserted even with an empty
                                        // name.
                                        q = string.Format("INSERT INTO " + StringOption0 + "option_description(option_id, language_id, name) VALUES ({0},{1},'{2}')",
                                                option_description.option_id, langList[j], EscapeOCString(option_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                }
                                catch (Exception err)
                                {
                                    Logger.RegisterMessage(this, err.Message + "\r\noption_description2");
                                }
                            }
                        }

                        // Option values are matched on option_value_id and option_id. Absent ones
                        // are inserted with image and sort_order; stored ones keep their image and
                        // sort order.
                        for (int i = 0; i < catalog.option_values.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Option_Value option_value = catalog.option_values[i];

                            if (BoolOption0 == false && BoolOption3 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                DataRow[] drs = dtOptionValue.Select();
                                if (drs.Length > 0)
                                    drs = dtOptionValue.Select("option_value_id = '" + option_value.option_value_id.ToString("0") + "' AND option_id = '" + option_value.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtOptionValue.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count == 0)
                            {
                                q = string.Format("INSERT INTO " + StringOption0 + "option_value(option_value_id, option_id, image, sort_order) VALUES({0},{1},'{2}',{3})",
                                        option_value.option_value_id, option_value.option_id, option_value.image, option_value.sort_order);
                                result = OCQuery(q);
                            }

                            // Found by option_id and option_value_id, the pair copied onto the
                            // description when the values were read.
                            Option_Value_Description option_value_description = catalog.option_value_descriptions.Find(delegate(Option_Value_Description item) { return (item.option_id == option_value.option_id && item.option_value_id == option_value.option_value_id) ? true : false; });
                            if (option_value_description == null)
                                continue;

                            for (int j = 1; j < langList.Count; j++)
                            {
                                try
                                {
                                    if (BoolOption0 == false && BoolOption3 == false)
                                    {
                                        dt = new DataTable();
                                    }
                                    else
                                    {
                                        // Stored value names are keyed on option_value_id,
                                        // language_id and option_id.
                                        DataRow[] drs = dtOptionValueDescription.Select();
                                        if (drs.Length > 0)
                                            drs = dtOptionValueDescription.Select("option_value_id = '" + option_value_description.option_value_id.ToString("0") + "' AND language_id = '" + langList[j].ToString("0") + "' AND option_id = '" + option_value_description.option_id.ToString("0") + "'");
                                        if (drs.Length > 0)
                                        {
                                            dt = dtOptionValueDescription.Clone();
                                            dt.Rows.Add(drs[0].ItemArray);
                                        }
                                        else
                                            dt.Rows.Clear();
                                    }

                                    if (dt.Rows.Count > 0)
                                    {
                                        // Same overwrite rule as option names: boolOption2 keeps
                                        // stored text, and an empty new name is skipped without
                                        // trimming.
                                        if (boolOption2)
                                            continue;

                                        if (string.IsNullOrEmpty(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name))
                                            continue;

                                        q = string.Format("UPDATE " + StringOption0 + "option_value_description SET name = '{3}' WHERE option_value_id = {0} AND language_id = {1} AND option_id = {2}",
                                            option_value_description.option_value_id, langList[j], option_value_description.option_id, EscapeOCString(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                    else
                                    {
                                        q = string.Format("INSERT INTO " + StringOption0 + "option_value_description(option_value_id, language_id, option_id, name) VALUES({0},{1},{2},'{3}')",
                                            option_value_description.option_value_id, langList[j], option_value_description.option_id, EscapeOCString(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                }
                                catch (Exception err)
                                {
                                    Logger.RegisterMessage(this, err.Message + "\r\noption_value_description3");
                                }
                            }
                        }

                        // The lookup depends on BoolOption0 alone. A stored product option gets
                        // its text in the value column updated unless boolOption2 is set; an
                        // absent one is inserted with required.
                        for (int i = 0; i < catalog.product_options.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Product_Option product_option = catalog.product_options[i];

                            if (BoolOption0 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                DataRow[] drs = dtProductOption.Select();
                                if (drs.Length > 0)
                                    drs = dtProductOption.Select("product_option_id = '" + product_option.product_option_id.ToString("0") + "' AND product_id = '" + product_option.product_id.ToString("0") + "' AND option_id = '" + product_option.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtProductOption.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count > 0)
                            {
                                if (boolOption2)
                                    continue;
                                q = string.Format("UPDATE " + StringOption0 + "product_option SET value = '{3}' WHERE product_option_id ={0} AND product_id ={1} AND option_id={2}",
                                                    product_option.product_option_id, product_option.product_id, product_option.option_id, product_option.option_value);
                                result = OCQuery(q);
                            }
                            else
                            {
                                q = string.Format("INSERT INTO " + StringOption0 + "product_option(product_option_id, product_id, option_id, value, required) VALUES({0},{1},{2},'{3}',{4})",
                                                    product_option.product_option_id, product_option.product_id, product_option.option_id, product_option.option_value, product_option.required);
                                result = OCQuery(q);
                            }
                        }

                        // Before stock is written, every good in the filtered groups gets quantity
                        // 0 on product_option_value and product, with the goods list read through
                        // WHPro.dbApp. The add step below then leaves each product's quantity
                        // equal to the sum of its entries, so a product with entries of 3 and 4
                        // ends at 7.
                        DataTable dti = WHPro.dbApp.ExecuteDataset("SELECT ID AS product_id FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability).Tables[0];
                        foreach (DataRow dr in dti.Rows)
                        {
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product_option_value SET quantity = 0 WHERE product_id={0}", dr[0].ToString()));
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = 0 WHERE product_id={0}", dr[0].ToString()));
                        }

                        for (int i = 0; i < catalog.product_option_values.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            // Progress every hundred entries: "00" matches 100, 200 and so on, but
                            // not index 0, whose text is just "0".
                            if (i.ToString("0").EndsWith("00"))
                                ServerMessage = string.Format("Option {0} from {1}", i, catalog.product_option_values.Count);

                            Product_Option_Value product_option_value = catalog.product_option_values[i];

                            if (BoolOption0 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                DataRow[] drs = dtProductOptionValue.Select();
                                // Match on all five ids, so an entry whose value id differs from
                                // the stored row counts as new.
                                if (drs.Length > 0)
                                    drs = dtProductOptionValue.Select("product_option_value_id = '" + product_option_value.product_option_value_id.ToString("0") + "' AND product_option_id = '" + product_option_value.product_option_id.ToString("0") + "' AND product_id = '" + product_option_value.product_id.ToString("0") + "' AND option_id = '" + product_option_value.option_id.ToString("0") + "' AND option_value_id = '" + product_option_value.option_value_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtProductOptionValue.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count > 0)
                            {
                                // A stored row only has its quantity refreshed, since the pattern
                                // stops at {5}.
                                q = string.Format("UPDATE " + StringOption0 + "product_option_value SET quantity = {5} WHERE product_option_value_id = {0} AND product_option_id = {1} AND product_id={2} AND option_id = {3} AND option_value_id = {4}",
                                    product_option_value.product_option_value_id, product_option_value.product_option_id, product_option_value.product_id, product_option_value.option_id, product_option_value.option_value_id, product_option_value.quantity, product_option_value.subtract, product_option_value.price, product_option_value.price_prefix, product_option_value.points, product_option_value.points_prefix, product_option_value.weight, product_option_value.weight_prefix);
                                result = OCQuery(q);
                            }
                            else
                            {
                                // A new row gets all thirteen columns. The three prefixes are
                                // quoted but not escaped.
                                q = string.Format("INSERT INTO " + StringOption0 + "product_option_value(product_option_value_id,product_option_id,product_id,option_id,option_value_id,quantity,subtract,price,price_prefix,points,points_prefix,weight,weight_prefix) VALUES({0},{1},{2},{3},{4},{5},{6},{7},'{8}',{9},'{10}',{11},'{12}')",
                                    product_option_value.product_option_value_id, product_option_value.product_option_id, product_option_value.product_id, product_option_value.option_id, product_option_value.option_value_id, product_option_value.quantity, product_option_value.subtract, product_option_value.price, product_option_value.price_prefix, product_option_value.points, product_option_value.points_prefix, product_option_value.weight, product_option_value.weight_prefix);
                                result = OCQuery(q);
                            }

                            // Adds the entry's quantity onto the product total that was zeroed
                            // above.
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = quantity + {0} WHERE product_id = {1}", product_option_value.quantity, product_option_value.product_id));
                        }
                    }
                    break;
                // Any OCVersion value not named above lands here. The steps match the 2.0 block
                // except that the product_option text column is option_value, and the option value
                // name check has its own try.
                default:
                    {
                        // The six key-column loads mirror the 2.0 block and likewise happen
                        // whatever the flags are.
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_id FROM `" + StringOption0 + "option`")));
                        DataTable dtOption = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_id, language_id FROM " + StringOption0 + "option_description")));
                        DataTable dtOptionDescription = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_value_id, option_id FROM " + StringOption0 + "option_value")));
                        DataTable dtOptionValue = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT option_value_id, language_id, option_id FROM " + StringOption0 + "option_value_description")));
                        DataTable dtOptionValueDescription = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_id, product_id, option_id FROM " + StringOption0 + "product_option")));
                        DataTable dtProductOption = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());
                        ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_option_value_id, product_option_id, product_id, option_id, option_value_id FROM " + StringOption0 + "product_option_value")));
                        DataTable dtProductOptionValue = JsonConvert.DeserializeObject<DataTable>(ocAnswer.result.ToString());

                        for (int i = 0; i < catalog.options.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Option option = catalog.options[i];

                            // Both flags false means the tables were emptied above and every
                            // option is inserted.
                            if (BoolOption0 == false && BoolOption3 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                // The unfiltered Select keeps the filter off a table that may lack
                                // columns; a hit is copied into a clone of the cached table.
                                DataRow[] drs = dtOption.Select();
                                if (drs.Length > 0)
                                    drs = dtOption.Select("option_id = '" + option.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtOption.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count == 0)
                            {
                                q = string.Format("INSERT INTO `" + StringOption0 + "option`(option_id, type, sort_order) VALUES ({0},'{1}',{2})", option.option_id, option.type, option.sort_order);
                                result = OCQuery(q);
                            }

                            // First description with the same option_id; without one, this
                            // option's names are left as they are.
                            Option_Description option_description = catalog.option_descriptions.Find(delegate(Option_Description item) { return (item.option_id == option.option_id) ? true : false; });
                            if (option_description == null)
                                continue;

                            // Index 0 of langList is skipped here too.
                            for (int j = 1; j < langList.Count; j++)
                            {
                                try
                                {
                                    if (BoolOption0 == false && BoolOption3 == false)
                                    {
                                        dt = new DataTable();
                                    }
                                    else
                                    {
                                        DataRow[] drs = dtOptionDescription.Select();
                                        if (drs.Length > 0)
                                            drs = dtOptionDescription.Select("option_id = '" + option_description.option_id.ToString("0") + "' AND language_id = '" + langList[j].ToString("0") + "'");
                                        if (drs.Length > 0)
                                        {
                                            dt = dtOptionDescription.Clone();
                                            dt.Rows.Add(drs[0].ItemArray);
                                        }
                                        else
                                            dt.Rows.Clear();
                                    }

                                    if (dt.Rows.Count > 0)
                                    {
                                        // boolOption2 keeps stored names; an empty new name is
                                        // skipped without trimming.
                                        if (boolOption2)
                                            continue;

                                        if (string.IsNullOrEmpty(option_description.descriptions.descriptionDict[langDict[langList[j]]].name))
                                            continue;

                                        q = string.Format("UPDATE " + StringOption0 + "option_description SET name = '{2}' WHERE option_id = {0} AND language_id = {1}",
                                                option_description.option_id, langList[j], EscapeOCString(option_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                    else
                                    {
                                        // Inserted even when the name is empty.
                                        q = string.Format("INSERT INTO " + StringOption0 + "option_description(option_id, language_id, name) VALUES ({0},{1},'{2}')",
                                                option_description.option_id, langList[j], EscapeOCString(option_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                }
                                catch (Exception err)
                                {
                                    Logger.RegisterMessage(this, err.Message + "\r\noption_description4");
                                }
                            }
                        }

                        // Absent option values are inserted; stored ones are not updated.
                        for (int i = 0; i < catalog.option_values.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Option_Value option_value = catalog.option_values[i];

                            if (BoolOption0 == false && BoolOption3 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                DataRow[] drs = dtOptionValue.Select();
                                if (drs.Length > 0)
                                    drs = dtOptionValue.Select("option_value_id = '" + option_value.option_value_id.ToString("0") + "' AND option_id = '" + option_value.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtOptionValue.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count == 0)
                            {
                                q = string.Format("INSERT INTO " + StringOption0 + "option_value(option_value_id, option_id, image, sort_order) VALUES({0},{1},'{2}',{3})",
                                        option_value.option_value_id, option_value.option_id, option_value.image, option_value.sort_order);
                                result = OCQuery(q);
                            }

                            // Paired with its value through option_id and option_value_id.
                            Option_Value_Description option_value_description = catalog.option_value_descriptions.Find(delegate(Option_Value_Description item) { return (item.option_id == option_value.option_id && item.option_value_id == option_value.option_value_id) ? true : false; });
                            if (option_value_description == null)
                                continue;

                            for (int j = 1; j < langList.Count; j++)
                            {
                                try
                                {
                                    if (BoolOption0 == false && BoolOption3 == false)
                                    {
                                        dt = new DataTable();
                                    }
                                    else
                                    {
                                        DataRow[] drs = dtOptionValueDescription.Select();
                                        if (drs.Length > 0)
                                            drs = dtOptionValueDescription.Select("option_value_id = '" + option_value_description.option_value_id.ToString("0") + "' AND language_id = '" + langList[j].ToString("0") + "' AND option_id = '" + option_value_description.option_id.ToString("0") + "'");
                                        if (drs.Length > 0)
                                        {
                                            dt = dtOptionValueDescription.Clone();
                                            dt.Rows.Add(drs[0].ItemArray);
                                        }
                                        else
                                            dt.Rows.Clear();
                                    }

                                    if (dt.Rows.Count > 0)
                                    {
                                        if (boolOption2)
                                            continue;

                                        // A failing lookup of the name is logged with the language
                                        // index and skips only this language; other failures reach
                                        // the outer catch.
                                        try
                                        {
                                            if (string.IsNullOrEmpty(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name))
                                                continue;
                                        }
                                        catch (Exception)
                                        {
                                            Logger.RegisterMessage(this, "index:" + j.ToString());
                                            continue;
                                        }

                                        // Only the name is replaced, escaped for the quoted
                                        // literal.
                                        q = string.Format("UPDATE " + StringOption0 + "option_value_description SET name = '{3}' WHERE option_value_id = {0} AND language_id = {1} AND option_id = {2}",
                                            option_value_description.option_value_id, langList[j], option_value_description.option_id, EscapeOCString(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                    else
                                    {
                                        // New descriptions are inserted without the empty-name
                                        // check.
                                        q = string.Format("INSERT INTO " + StringOption0 + "option_value_description(option_value_id, language_id, option_id, name) VALUES({0},{1},{2},'{3}')",
                                            option_value_description.option_value_id, langList[j], option_value_description.option_id, EscapeOCString(option_value_description.descriptions.descriptionDict[langDict[langList[j]]].name));
                                        result = OCQuery(q);
                                    }
                                }
                                catch (Exception err)
                                {
                                    Logger.RegisterMessage(this, err.Message + "\r\noption_value_description5");
                                }
                            }
                        }

                        for (int i = 0; i < catalog.product_options.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            Product_Option product_option = catalog.product_options[i];

                            // Only BoolOption0 decides this lookup, as in the 2.0 block.
                            if (BoolOption0 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                DataRow[] drs = dtProductOption.Select();
                                if (drs.Length > 0)
                                    drs = dtProductOption.Select("product_option_id = '" + product_option.product_option_id.ToString("0") + "' AND product_id = '" + product_option.product_id.ToString("0") + "' AND option_id = '" + product_option.option_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtProductOption.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count > 0)
                            {
                                if (boolOption2)
                                    continue;
                                // In this layout the text column is option_value, not value as in
                                // the 2.0 block.
                                q = string.Format("UPDATE " + StringOption0 + "product_option SET option_value = '{3}' WHERE product_option_id ={0} AND product_id ={1} AND option_id={2}",
                                                    product_option.product_option_id, product_option.product_id, product_option.option_id, product_option.option_value);
                                result = OCQuery(q);
                            }
                            else
                            {
                                // The inserted row carries the product option's text and required
                                // flag; the text is formatted as it is.
                                q = string.Format("INSERT INTO " + StringOption0 + "product_option(product_option_id, product_id, option_id, option_value, required) VALUES({0},{1},{2},'{3}',{4})",
                                                    product_option.product_option_id, product_option.product_id, product_option.option_id, product_option.option_value, product_option.required);
                                result = OCQuery(q);
                            }
                        }

                        // Zeroes stock for every filtered good before adding, so product quantity
                        // ends as the sum of the written entries.
                        DataTable dti = WHPro.dbApp.ExecuteDataset("SELECT ID AS product_id FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability).Tables[0];
                        foreach (DataRow dr in dti.Rows)
                        {
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product_option_value SET quantity = 0 WHERE product_id={0}", dr[0].ToString()));
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = 0 WHERE product_id={0}", dr[0].ToString()));
                        }

                        for (int i = 0; i < catalog.product_option_values.Count; i++)
                        {
                            System.Windows.Forms.Application.DoEvents();
                            // Progress at 100, 200 and so on, never at index 0.
                            if (i.ToString("0").EndsWith("00"))
                                ServerMessage = string.Format("Option {0} from {1}", i, catalog.product_option_values.Count);

                            Product_Option_Value product_option_value = catalog.product_option_values[i];

                            if (BoolOption0 == false)
                            {
                                dt = new DataTable();
                            }
                            else
                            {
                                // All five ids must match for a stored row to count.
                                DataRow[] drs = dtProductOptionValue.Select();
                                if (drs.Length > 0)
                                    drs = dtProductOptionValue.Select("product_option_value_id = '" + product_option_value.product_option_value_id.ToString("0") + "' AND product_option_id = '" + product_option_value.product_option_id.ToString("0") + "' AND product_id = '" + product_option_value.product_id.ToString("0") + "' AND option_id = '" + product_option_value.option_id.ToString("0") + "' AND option_value_id = '" + product_option_value.option_value_id.ToString("0") + "'");
                                if (drs.Length > 0)
                                {
                                    dt = dtProductOptionValue.Clone();
                                    dt.Rows.Add(drs[0].ItemArray);
                                }
                                else
                                    dt.Rows.Clear();
                            }

                            if (dt.Rows.Count > 0)
                            {
                                // Refreshes only quantity on a stored row.
                                q = string.Format("UPDATE " + StringOption0 + "product_option_value SET quantity = {5} WHERE product_option_value_id = {0} AND product_option_id = {1} AND product_id={2} AND option_id = {3} AND option_value_id = {4}",
                                    product_option_value.product_option_value_id, product_option_value.product_option_id, product_option_value.product_id, product_option_value.option_id, product_option_value.option_value_id, product_option_value.quantity, product_option_value.subtract, product_option_value.price, product_option_value.price_prefix, product_option_value.points, product_option_value.points_prefix, product_option_value.weight, product_option_value.weight_prefix);
                                result = OCQuery(q);
                            }
                            else
                            {
                                // New rows get all thirteen columns, with the prefixes quoted.
                                q = string.Format("INSERT INTO " + StringOption0 + "product_option_value(product_option_value_id,product_option_id,product_id,option_id,option_value_id,quantity,subtract,price,price_prefix,points,points_prefix,weight,weight_prefix) VALUES({0},{1},{2},{3},{4},{5},{6},{7},'{8}',{9},'{10}',{11},'{12}')",
                                    product_option_value.product_option_value_id, product_option_value.product_option_id, product_option_value.product_id, product_option_value.option_id, product_option_value.option_value_id, product_option_value.quantity, product_option_value.subtract, product_option_value.price, product_option_value.price_prefix, product_option_value.points, product_option_value.points_prefix, product_option_value.weight, product_option_value.weight_prefix);
                                result = OCQuery(q);
                            }

                            // Adds onto the product total zeroed before this loop.
                            result = OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = quantity + {0} WHERE product_id = {1}", product_option_value.quantity, product_option_value.product_id));
                        }
                    }
                    break;
            }
        }

        #endregion

    }
}
