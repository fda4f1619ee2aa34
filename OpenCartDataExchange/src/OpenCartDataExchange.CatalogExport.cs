/*
 * Copies product groups, customer groups and group prices from the local database into an OpenCart
 * store's tables, working through a remote database service. Local rows are read with
 * db.ExecuteDataset and turned into catalog objects. Each is then checked against the store with
 * OCSelect, which calls the service straight away and returns JSON that is unwrapped through
 * OCAnswer into a DataTable. Writes go through OCQuery, which only queues SQL text and sends it in
 * batches. The export methods read StringOption0 (the table prefix) and OCVersion, set by
 * GetOCParameters, and langList and langDict, set by DetectLangID, so those two must run first.
 * They also share the this.dt, this.ocAnswer, prep and queryList fields, and BoolOption0 switches
 * between updating existing rows and clearing the tables to insert everything again.
 */
using System;
using System.Data;
using System.Text;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;


using System.Windows.Forms;


using Telbebex.Common;
using Telbebex.Data;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Json;



namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : DeviceServer
    {
        /// <summary>
        /// Loads the local product groups into catalog.categories and
        /// catalog.category_descriptions, then, if the Categories document type is chosen, writes
        /// them to the store's category, category_description and category_to_store tables, either
        /// updating matching rows or inserting new ones.
        /// </summary>
        private void SelectCategories()
        {
            // A group's parent is the group whose Code is its own Code minus the last three
            // characters; for example code "001004" gets the ID of the group coded "001" as
            // parent_id. Only codes longer than two characters and IDs in GroupFilter are taken,
            // and top is '1' when any goods row of the group has Catalog2 = 'top'.
            string sql = "SELECT b.ID AS category_id, (SELECT TOP 1 a.ID FROM GoodsGroups a WHERE a.Code = Left(b.Code, LEN(b.Code) - 3) AND a.Code <> b.Code and LEN(b.Code) > 2) AS parent_id, b.Name AS name, (SELECT TOP 1 '1' FROM goods WHERE b.Id = goods.GroupId  AND Catalog2 = 'top') AS [top] FROM GoodsGroups b WHERE LEN(b.Code)> 2  AND b.ID in " + GroupFilter ;
            // MySQL has no TOP, so the same query is rebuilt with LIMIT 1 inside each subquery;
            // every other part of the text is the same.
            if (GlobalData.WHPro.config.DatabaseType == TDBAccessType.MySql) 
            {
                sql = "SELECT b.ID AS category_id, (SELECT a.ID FROM GoodsGroups a WHERE a.Code = Left(b.Code, LEN(b.Code) - 3) AND a.Code <> b.Code and LEN(b.Code) > 2 LIMIT 1) AS parent_id, b.Name AS name, (SELECT '1' FROM goods WHERE b.Id = goods.GroupId  AND Catalog2 = 'top' LIMIT 1) AS [top] FROM GoodsGroups b WHERE LEN(b.Code)> 2  AND b.ID in " + GroupFilter;
            }
            // The Category and Category_Description constructors read the same row, so both lists
            // are filled in the same order with one entry per group.
            DataSet ds = db.ExecuteDataset(sql);
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                catalog.categories.Add(new Category(row));
                catalog.category_descriptions.Add(new Category_Description(row));
            }

            // The local catalog lists are filled even when nothing is sent, so the store is
            // written only when the Categories document type is chosen and boolOption2 is false.
            if (!DocumentTypesList.Contains(LocaleString("Categories")) || boolOption2) return;

            string query = "";

            // With BoolOption0 set, existing rows are kept and updated in place, and BoolOption1
            // also switches every category off first, so categories missing from this export stay
            // disabled. Otherwise all three tables are emptied and every category is inserted
            // again.
            if (BoolOption0)
            {
                if (BoolOption1)
                    query = OCQuery("UPDATE "+StringOption0 +"category SET status = 0"); //disable all rows
            }
            else
            {
                // OCQuery only queues the text, so the three deletes reach the store in the same
                // batch and ahead of the inserts queued below them.
                query = OCQuery("DELETE FROM " + StringOption0 + "category");
                query = OCQuery("DELETE FROM " + StringOption0 + "category_description");
                query = OCQuery("DELETE FROM " + StringOption0 + "category_to_store");                
            }
            
            // The progress message counts from zero, so the last category shows as Count - 1 of
            // Count.
            for (int i = 0; i < catalog.categories.Count; i++)
            {
                // DoEvents lets the Windows Forms message loop run between items, so the window
                // keeps responding during a long export that runs on the UI thread.
                System.Windows.Forms.Application.DoEvents();
                ServerMessage = string.Format("Category {0} from {1}", i, catalog.categories.Count);

                Category c = catalog.categories[i];
                if (!BoolOption0)
                {
                    // An empty table sends every category to the insert branch, which fits replace
                    // mode because the tables were just emptied.
                    this.dt = new DataTable();
                }
                else
                {
                    // One remote select per category tells whether its category_id already exists
                    // in the store; the JSON result holds the rows, which are read back as a
                    // DataTable.
                    this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT category_id FROM " + StringOption0 + "category WHERE category_id = {0}", c.category_id)));
                    this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString()); 
                }

                // The description is matched on category_id, because the two lists were filled
                // from the same rows.
                Category_Description cd = catalog.category_descriptions.Find(delegate(Category_Description cdItem) { return cdItem.category_id == c.category_id; });
                if (dt.Rows.Count > 0)
                {
                    // The format gets all nine category values but the text uses only {0}, {2},
                    // {6} and {8}, so an existing category has only its parent, status and
                    // modified date changed while its image, sort order and date added stay as
                    // they are.
                    query = OCQuery(string.Format("UPDATE " + StringOption0 + "category SET parent_id = {2}, status = {6}, date_modified = '{8}'  WHERE category_id = {0}", 
                                        c.category_id, c.image, c.parent_id, c.top, c.column, c.sort_order, c.status, c.date_added.ToString("yyyy-MM-dd HH:mm:ss"), c.date_modified.ToString("yyyy-MM-dd HH:mm:ss")
                                        ));
                    // Index 0 of langList is the placeholder that DetectLangID adds, so the loop
                    // starts at 1 and visits only real language ids; langDict turns each id into
                    // the language code used as the key of descriptionDict.
                    for (int l = 1; l < langList.Count; l++)
                    {
                        if (!BoolOption0)
                        {
                            this.dt = new DataTable();
                        }
                        else
                        {
                            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT category_id FROM " + StringOption0 + "category_description WHERE category_id = {0} AND language_id = {1}", cd.category_id, langList[l])));
                            this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
                        }
                        if (dt.Rows.Count > 0)//update
                        {
                            // The SET list starts with a no-op assignment so that each field below
                            // can be added with a leading comma, and so that an unchanged string
                            // shows there is nothing to update.
                            string changes = " category_id = category_id "; //opredelqne na promenite

                            if (!String.IsNullOrEmpty(cd.descriptions.descriptionDict[langDict[langList[l]]].name)) changes += ", name = '{2}'";
                            if (!String.IsNullOrEmpty(cd.descriptions.descriptionDict[langDict[langList[l]]].description)) changes += ", description = '{3}'";
                            if (!String.IsNullOrEmpty(cd.descriptions.descriptionDict[langDict[langList[l]]].meta_description)) changes += ", meta_description = '{4}'";
                            if (!String.IsNullOrEmpty(cd.descriptions.descriptionDict[langDict[langList[l]]].meta_keyword.Trim()))
                            {
                                switch (OCVersion)
                                {
                                    case "1.4.9.1": changes += ", meta_keywords = '{5}'"; break;
                                    case "1.4.9.3": changes += ", meta_keywords = '{5}'"; break;
                                    default: changes += ", meta_keyword = '{5}'"; break;
                                }
                            }
                            // When every field is empty no UPDATE is queued and the loop goes on
                            // with the next language.
                            if (changes == " category_id = category_id ")
                            {
                                continue;
                            }
                            else
                            {
                                query = OCQuery(string.Format("UPDATE " + StringOption0 + "category_description SET " + changes + " WHERE category_id = {0} AND language_id = {1}",
                                                cd.category_id, langList[l], cd.descriptions.descriptionDict[langDict[langList[l]]].name,
                                                cd.descriptions.descriptionDict[langDict[langList[l]]].description, cd.descriptions.descriptionDict[langDict[langList[l]]].meta_description,
                                                cd.descriptions.descriptionDict[langDict[langList[l]]].meta_keyword
                                                ));
                            }
                        }
                        else
                        {
                            prep = "INSERT INTO " + StringOption0 + 
                                   "category_description(category_id,language_id,name,description,meta_description,meta_keyword) " +
                                   "VALUES({0},{1},'{2}','{3}','{4}','{5}')";
                            switch (OCVersion)
                            {
                                case "1.4.9.1": prep
                                    = "INSERT INTO " + StringOption0 + 
                                      "category_description(category_id,language_id,name,description,meta_description,meta_keywords) " +
                                      "VALUES({0},{1},'{2}','{3}','{4}','{5}')"; break;
                                case "1.4.9.3": prep
                                    = "INSERT INTO " + StringOption0 + 
                                      "category_description(category_id,language_id,name,description,meta_description,meta_keywords) " +
                                      "VALUES({0},{1},'{2}','{3}','{4}','{5}')"; break;
                            //OpenCart-1.5.3.1
                                case "1.5.3.1": break;
                            }
                            query = OCQuery(string.Format(prep, 
                                            cd.category_id, langList[l], cd.descriptions.descriptionDict[langDict[langList[l]]].name,
                                            cd.descriptions.descriptionDict[langDict[langList[l]]].description, cd.descriptions.descriptionDict[langDict[langList[l]]].meta_description,
                                            cd.descriptions.descriptionDict[langDict[langList[l]]].meta_keyword
                                            ));
                        }
                    }
                }
                else//insert
                {
                    // The default INSERT fills all nine category columns; column is quoted with
                    // backticks because it is a reserved word in MySQL.
                    prep= "INSERT INTO " + StringOption0 + 
                                "category(category_id,image,parent_id,top,`column`,sort_order,status,date_added,date_modified) " + 
                                "VALUES({0},'{1}',{2},{3},{4},{5},{6},'{7}','{8}')";
                    switch (OCVersion)
                    {
                        case "1.4.9.1": prep
                            = "INSERT INTO " + StringOption0 + 
                                "category(category_id,image,parent_id,sort_order,status,date_added,date_modified) " + 
                                "VALUES({0},'{1}',{2},{5},{6},'{7}','{8}')"; break;
                        case "1.4.9.3": prep
                            = "INSERT INTO " + StringOption0 + 
                                "category(category_id,image,parent_id,sort_order,status,date_added,date_modified) " +
                                "VALUES({0},'{1}',{2},{5},{6},'{7}','{8}')"; break;
                        //OpenCart-1.5.3.1
                        case "1.5.3.1": break;
                    }                    
                    query = OCQuery(string.Format(prep, 
                                    c.category_id, c.image, c.parent_id, c.top, c.column, c.sort_order, c.status, 
                                    c.date_added.ToString("yyyy-MM-dd HH:mm:ss"), c.date_modified.ToString("yyyy-MM-dd HH:mm:ss")
                                    ));
                    // A new category gets one description row for every store language, all with
                    // the same local text, because each language's text comes from descriptionDict
                    // under that language's code.
                    for (int l = 1; l < langList.Count; l++)
                    {
                        prep ="INSERT INTO " + StringOption0 + 
                              "category_description(category_id,language_id,name,description,meta_description,meta_keyword) " +
                              "VALUES({0},{1},'{2}','{3}','{4}','{5}')";
                        switch (OCVersion)
                        {
                            case "1.4.9.1": prep
                                = "INSERT INTO " + StringOption0 + 
                                    "category_description(category_id,language_id,name,description,meta_description,meta_keywords) " +
                                    "VALUES({0},{1},'{2}','{3}','{4}','{5}')"; break;
                            case "1.4.9.3": prep
                                = "INSERT INTO " + StringOption0 + 
                                    "category_description(category_id,language_id,name,description,meta_description,meta_keywords) " +
                                    "VALUES({0},{1},'{2}','{3}','{4}','{5}')"; break;
                            //OpenCart-1.5.3.1
                            case "1.5.3.1": break;
                        }                        
                        query = OCQuery(string.Format(prep, 
                                        cd.category_id, langList[l], cd.descriptions.descriptionDict[langDict[langList[l]]].name,
                                        cd.descriptions.descriptionDict[langDict[langList[l]]].description, cd.descriptions.descriptionDict[langDict[langList[l]]].meta_description,
                                        cd.descriptions.descriptionDict[langDict[langList[l]]].meta_keyword
                                        ));
                    }
                }
                // The store link is deleted and then inserted, so each category ends with one row
                // for store 0 whether or not it had one before. Any exception from these two calls
                // is caught and dropped, so the loop goes on with the next category.
                try
                {
                    query = OCQuery(string.Format("DELETE FROM " + StringOption0 + "category_to_store WHERE category_id = {0} AND store_id = {1}", c.category_id, 0));
                    query = OCQuery(string.Format("INSERT INTO " + StringOption0 + "category_to_store(category_id,store_id) VALUES({0},{1})", c.category_id, 0));
                }
                catch { }
            }
        }

        /// <summary>
        /// Sends a fixed set of ten customer groups to the store's customer_group and
        /// customer_group_description tables when the PriceGroups document type is chosen.
        /// </summary>
        private void SelectCustomerGroups()
        {
            //Select All Groups
            string sql = @"SELECT 101 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Wholesale' AS name 
UNION SELECT 102 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Retail' AS name 
UNION SELECT 103 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 1' AS name 
UNION SELECT 104 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 2' AS name 
UNION SELECT 105 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 3' AS name 
UNION SELECT 106 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 4' AS name 
UNION SELECT 107 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 5' AS name 
UNION SELECT 108 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 6' AS name 
UNION SELECT 109 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 7' AS name 
UNION SELECT 110 AS customer_group_id,  0 AS approval, 1 AS company_id_display, 0 AS company_id_required, 0 AS tax_id_display, 0 AS tax_id_required, 0 AS sort_order, '' AS description, 'Price Group 8' AS name ";

            // The query reads no table: ten UNIONed constant rows give ids 101 to 110, Wholesale,
            // Retail and Price Group 1 to 8, the same ids SelectProductSpecial uses to link each
            // price column to a group.
            DataSet ds = db.ExecuteDataset(sql);
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                catalog.customer_groups.Add(new Customer_Group(row));
                catalog.customer_group_descriptions.Add(new Customer_Group_Description(row));
            }

            // As with categories, the local lists are filled before this check, and boolOption2
            // stops only the writes to the store.
            if (!DocumentTypesList.Contains(LocaleString("PriceGroups")) || boolOption2) return;

            string query = "";

            // Update mode has nothing to prepare here. Replace mode deletes every group and
            // description with an id above 1, so groups with id 1 or lower stay in the store.
            if (BoolOption0)
            {
            }
            else
            {
                query = OCQuery("DELETE FROM " + StringOption0 + "customer_group WHERE customer_group_id > 1");
                query = OCQuery("DELETE FROM " + StringOption0 + "customer_group_description WHERE customer_group_id > 1");
            }

            // Each group is checked and written on its own, with the same DoEvents and progress
            // message as the category loop.
            for (int i = 0; i < catalog.customer_groups.Count; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                ServerMessage = string.Format("Customer Group {0} from {1}", i, catalog.customer_groups.Count);

                Customer_Group c = catalog.customer_groups[i];
                if (!BoolOption0)
                {
                    this.dt = new DataTable();
                }
                else
                {
                    this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT customer_group_id FROM " + StringOption0 + "customer_group WHERE customer_group_id = {0}", c.customer_group_id)));
                    this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
                }

                // The description is looked up on customer_group_id from the list built from the
                // same query rows.
                Customer_Group_Description cd = catalog.customer_group_descriptions.Find(delegate(Customer_Group_Description cdItem) { return cdItem.customer_group_id == c.customer_group_id; });
                // For a group that already exists only missing language descriptions are added:
                // the //update branch below is empty, so existing names are never changed.
                if (dt.Rows.Count > 0)
                {
                    for (int l = 1; l < langList.Count; l++)
                    {
                        if (!BoolOption0)
                        {
                            this.dt = new DataTable();
                        }
                        else
                        {
                            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT customer_group_id FROM " + StringOption0 + "customer_group_description WHERE customer_group_id = {0} AND language_id = {1}", c.customer_group_id, langList[l])));
                            this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
                        }
                        // In replace mode this.dt is a new empty table, so every description takes
                        // the insert branch.
                        if (dt.Rows.Count > 0)//update
                        {
                        }
                        else
                        {
                            prep = ("INSERT INTO " + StringOption0 + "customer_group_description(customer_group_id,language_id,name,description) " +
                                  "VALUES({0},{1},'{2}','{3}')");
                            query = OCQuery(string.Format(prep, 
                                            cd.customer_group_id, langList[l], cd.descriptions.descriptionDict[langDict[langList[l]]].name,
                                            cd.descriptions.descriptionDict[langDict[langList[l]]].description
                                            ));
                        }
                    }
                }
                else//insert
                {
                    prep = ("INSERT INTO " + StringOption0 + "customer_group(customer_group_id,approval," +
                                 "company_id_display, company_id_required, tax_id_display, tax_id_required, sort_order) " +
                                 "VALUES({0},{1},{2},{3},{4},{5},{6})");
                    switch (OCVersion)
                    {
                        case "2.0.0.0":
                        case "2.0.1.1":
                        case "2.0.2.0":
                        case "2.0.3.1": prep = ("INSERT INTO " + StringOption0 + "customer_group(customer_group_id,approval, sort_order) " +
                                                "VALUES({0},{1},{6})"); break;
                    }
                    // The seven values are passed in a fixed order whatever the text, so the
                    // placeholder numbers in both INSERT forms line up with this argument list.
                    query = OCQuery(string.Format(prep, 
                                c.customer_group_id, c.approval, c.company_id_display, c.company_id_required, c.tax_id_display, c.tax_id_requred, c.sort_order
                                ));
                    // As with categories, a new group gets one description row for every real
                    // language, starting at index 1 of langList.
                    for (int l = 1; l < langList.Count; l++)
                    {
                        prep = ("INSERT INTO " + StringOption0 + "customer_group_description(customer_group_id,language_id,name,description) " +
                              "VALUES({0},{1},'{2}','{3}')");
                        query = OCQuery(string.Format(prep, 
                                        cd.customer_group_id, langList[l], cd.descriptions.descriptionDict[langDict[langList[l]]].name,
                                        cd.descriptions.descriptionDict[langDict[langList[l]]].description
                                        ));
                    }
                }
            }
        }

        /// <summary>
        /// Builds one special-price row for each goods item and each of the ten price groups, drops
        /// rows that add nothing, and writes the rest to the store's product_special table.
        /// </summary>
        private void SelectProductSpecial()
        {
            // Each UNION part maps PriceOutN to group 100 + N and builds product_special_id as the
            // group id times 1000000 plus the goods ID; for example goods 57 in group 103 gets
            // 103000057, and ids stay distinct while goods IDs are below 1000000. Priority is 2
            // for group 101, 1 for group 102 and N for the rest, and retail is the MIPrice value
            // written into the text as a constant.
            string sql = @"SELECT 101 AS customer_group_id,  101000000 + ID AS product_special_id, ID AS product_id, 2 AS priority, PriceOut1 AS price, "+MIPrice.ToString()+" AS retail, '2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN "+ GroupFilter + usability+
" UNION SELECT 102 AS customer_group_id,  102000000 + ID AS product_special_id, ID AS product_id, 1 AS priority, PriceOut2 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 103 AS customer_group_id,  103000000 + ID AS product_special_id, ID AS product_id, 3 AS priority, PriceOut3 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 104 AS customer_group_id,  104000000 + ID AS product_special_id, ID AS product_id, 4 AS priority, PriceOut4 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 105 AS customer_group_id,  105000000 + ID AS product_special_id, ID AS product_id, 5 AS priority, PriceOut5 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 106 AS customer_group_id,  106000000 + ID AS product_special_id, ID AS product_id, 6 AS priority, PriceOut6 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 107 AS customer_group_id,  107000000 + ID AS product_special_id, ID AS product_id, 7 AS priority, PriceOut7 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 108 AS customer_group_id,  108000000 + ID AS product_special_id, ID AS product_id, 8 AS priority, PriceOut8 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 109 AS customer_group_id,  109000000 + ID AS product_special_id, ID AS product_id, 9 AS priority, PriceOut9 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability +
" UNION SELECT 110 AS customer_group_id,  110000000 + ID AS product_special_id, ID AS product_id, 10 AS priority, PriceOut10 AS price, " + MIPrice.ToString() + " AS retail,'2000-01-01' AS date_start, '2020-01-01' AS date_end " +
" FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability;


            // UNION removes fully identical rows, but rows from different groups always differ in
            // customer_group_id, so every goods item can yield up to ten rows.
            DataSet ds = db.ExecuteDataset(sql);
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                // A row is skipped when its price prints the same as retail or when the price is
                // zero, so only prices that differ from the base are sent.
                if (row["price"].ToString()==row["retail"].ToString()) continue;
                if (Convert.ToDouble(row["price"]) == 0) continue;
                catalog.product_specials.Add(new Product_Special(row));
            }

            // Unlike the two methods above, this gate does not check boolOption2, so prices are
            // written whenever the PriceGroups document type is chosen.
            if (!DocumentTypesList.Contains(LocaleString("PriceGroups"))) return;

            string query = "";

            if (BoolOption0)
            {
            }
            else
            {
                query = OCQuery("DELETE FROM " + StringOption0 + "product_special");
            }

            // All existing special ids are fetched in one select and kept in a local table that
            // hides the this.dt field, so each item is checked in memory instead of with a remote
            // call.
            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT product_special_id FROM " + StringOption0 + "product_special")));
            DataTable dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());

            for (int i = 0; i < catalog.product_specials.Count; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                // The message is set only when i ends in "00", that is at 100, 200 and so on, so a
                // long price list is not slowed by screen updates.
                if (i.ToString("0").EndsWith("00")) ServerMessage = string.Format("Price {0} from {1}", i, catalog.product_specials.Count);

                Product_Special ps = catalog.product_specials[i];
                if (!BoolOption0)
                {
                    this.dt = new DataTable();
                }
                else
                {
                    // The filter compares product_special_id with the id printed as a whole number
                    // in quotes. A match is copied into a one-row clone assigned to this.dt, while
                    // no match clears the rows of whatever this.dt holds, so the insert branch
                    // runs.
                    DataRow[] rows = dt.Select("product_special_id = '"+ps.product_special_id.ToString("0")+"'");
                    if (rows.Length > 0)
                    {
                        this.dt = dt.Clone();
                        this.dt.Rows.Add(rows[0].ItemArray);
                    }
                    else
                        this.dt.Rows.Clear();
                }

                // An existing special has only its price updated; the format gets all seven values
                // but the text uses only {0} and {4}.
                if (this.dt.Rows.Count > 0)
                {
                    prep = "UPDATE " + StringOption0 + 
                           "product_special SET price = {4}  WHERE product_special_id = {0}";
                    query = OCQuery(string.Format(prep,
                                    ps.product_special_id, ps.product_id, ps.customer_group_id, ps.priority, ps.price, 
                                    ps.date_start, ps.date_end));
                }
                else//insert
                {
                    // New rows get their dates as yyyy-MM-dd strings, which the INSERT wraps in
                    // quotes.
                    prep = ("INSERT INTO " + StringOption0 + "product_special(product_special_id,product_id,customer_group_id," +
                                 "priority,price, date_start, date_end) VALUES({0},{1},{2},{3},{4},'{5}','{6}')");
                    query = OCQuery(string.Format(prep, 
                                ps.product_special_id, ps.product_id, ps.customer_group_id, ps.priority, ps.price, ps.date_start.ToString("yyyy-MM-dd"),
                                ps.date_end.ToString("yyyy-MM-dd")));
                }
            }
        }

        /// <summary>
        /// Sends the SEO keywords gathered in seowords to the store's url_alias table, skips any
        /// query the store already has, then empties the list and flushes the queued statements.
        /// </summary>
        private void SendSeoWords()
        {
            if (seowords.Count < 1) return;
            // The whole url_alias table is read once and placed into catalog.url_alias through
            // SetObject, so the check in the loop is done in memory.
            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT * FROM `" + StringOption0 + "url_alias`"));
            this.ocAnswer.SetObject(catalog.url_alias);

            string query;
            for (int i = 0; i < seowords.Count; i++)
            {
                Url_Alias urls = catalog.url_alias; 
                // A word is skipped when any stored alias has the same query string, so existing
                // store keywords are never replaced.
                if (urls.FindAll(delegate(SeoWord su) { return su.query == seowords[i].query; }).Count > 0)
                    continue;
                // The message shows at each i ending in "0", that is 0, 10, 20 and so on.
                if (i.ToString("0").EndsWith("0")) ServerMessage = string.Format("SEO optimization {0} from {1}", i, seowords.Count);

                // Any row with the same query is deleted before the insert; {1} is passed but not
                // used in the text, so the match is on query only.
                query = string.Format("delete from {0}url_alias where query = '{2}'", StringOption0, seowords[i].url_alias_id, seowords[i].query);
                OCQuery(query);
                query = string.Format("insert into {0}url_alias(url_alias_id, query, keyword) values({1},'{2}','{3}')",
                            StringOption0, seowords[i].url_alias_id,seowords[i].query, seowords[i].keyword);
                OCQuery(query);
            }
            // The list is cleared before SendQuery so the same words are not sent again on the
            // next call, and SendQuery pushes out what is queued, even under the 1000-statement
            // limit.
            seowords.Clear();
            SendQuery();
        }
        
        /// <summary>
        /// Fills a category description's text fields from UTF-8 files in TextFolder whose names
        /// start with the item's name and an underscore. It does nothing when TextFolder is empty
        /// or missing.
        /// </summary>
        private void SelectCategoryDescriptions(ref Category_Description item)
        {
            if (String.IsNullOrEmpty(TextFolder) || !Directory.Exists(TextFolder)) return;
            // For a category named Shoes the pattern is "Shoes_*", which matches files such as
            // Shoes_description.txt, Shoes_metadescription.txt and Shoes_metakeyword.txt.
            string[] flist = Directory.GetFiles(TextFolder, item.name + "_*");
            for (int f = 0; f < flist.Length; f++)
            {
                System.Windows.Forms.Application.DoEvents();
                // "_description.txt" does not occur in a name ending "_metadescription.txt",
                // because "meta" comes right before "description", so each file fills one field.
                // If several files match the same field, the last one in the list wins, and every
                // text passes through Escape before it is stored.
                if (flist[f].Contains("_description.txt")) item.description = Escape(System.IO.File.ReadAllText(flist[f], Encoding.UTF8));
                if (flist[f].Contains("metadescription.txt")) item.meta_description = Escape(System.IO.File.ReadAllText(flist[f], Encoding.UTF8));
                if (flist[f].Contains("metakeyword.txt")) item.meta_keyword = Escape(System.IO.File.ReadAllText(flist[f], Encoding.UTF8));
            }
        }

        /// <summary>
        /// Makes sure the service client exists and points at a clean base address; OCSelect calls
        /// it before every select.
        /// </summary>
        private void ConnectToHost()
        {
            if (!HTTPAddress.StartsWith("http")) HTTPAddress = "http://" + HTTPAddress;
            if (HTTPAddress.EndsWith("/")) HTTPAddress = HTTPAddress.TrimEnd('/');
            // The client is created only once, so later address changes have no effect once
            // OCDbSrv is set.
            if (OCDbSrv == null)
            {
                OCDbSrv = new dbServices(HTTPAddress);
                ServerActiveState = ServerActiveState.AtIdle;
            }
        }

        /// <summary>
        /// Reads the store's languages into langList and langDict and its admin language into
        /// langID.
        /// </summary>
        private void DetectLangID()
        {
            string langCode="";
            langList = new List<int>();
            // The placeholder 0 at index 0 is why every language loop starts at 1. If the setting
            // row is missing, only the placeholder stays, and those loops write no descriptions.
            langList.Add(0);
            langDict = new Dictionary<int, string>();
            // The config_admin_language setting holds a language code, which is then looked up in
            // the language table to find its numeric id.
            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT value FROM `" + StringOption0 + "setting` WHERE `key` = 'config_admin_language'"));
            Logger.RegisterMessage(this, "languages result:" + this.ocAnswer.result.ToString());
            this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
            if (this.dt.Rows.Count > 0)
            {
                langCode = dt.Rows[0]["value"].ToString();
                //Code = Language file name on the admin and catalog side of OpenCart!
                //DetectLangID:set language_id from DbValues
                this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT language_id FROM `" + StringOption0 + "language` WHERE code = '" + langCode + "'"));
                this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
                if (this.dt.Rows.Count > 0)
                {
                    langID = Convert.ToInt32(this.dt.Rows[0]["language_id"]);                    
                }
                //DetectLangID:prepare descriptions for insert in RESIVE category, product, etc.
                this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT language_id, code FROM `" + StringOption0 + "language` ORDER BY language_id ASC"));
                // Languages come in ascending id order, and each id is added to langList and
                // mapped to its code in langDict, the code being the key that descriptionDict
                // uses.
                this.dt = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
                if (this.dt.Rows.Count > 0)
                {
                    foreach (DataRow row in this.dt.Rows)
                    {
                        // Dictionary.Add throws if an id comes twice, which would stop the method
                        // before the list is complete.
                        langList.Add(Convert.ToInt32(row[0]));
                        langDict.Add(Convert.ToInt32(row[0]), row[1].ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Connects, then reads the store's version and table prefix; the prefix goes before every
        /// table name in the SQL this class builds.
        /// </summary>
        private void GetOCParameters()
        {
            ConnectToHost();
            try
            {
                // If the version call fails, OCVersion becomes "Unknown" and the error is logged,
                // and every version switch then takes its default branch.
                this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCDbSrv.getOCVersion(UserPassword));
                OCVersion = this.ocAnswer.result.ToString();
            }
            catch (Exception ex) 
            {
                OCVersion = "Unknown";
                Logger.RegisterMessage(this, ex.Message);
            }

            // This call has no try block, so a failure here reaches the caller and StringOption0
            // keeps its old value.
            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCDbSrv.getTablePrefix(UserPassword));
            StringOption0 = this.ocAnswer.result.ToString();
            // A result of "False" is read as no prefix, so table names are used bare.
            if (StringOption0 == "False") StringOption0 = "";
            Logger.RegisterMessage(this, "Version: " + OCVersion);
        }

        /// <summary>
        /// Sends one SELECT to the store right away and returns the service's raw JSON answer,
        /// which callers unwrap with OCAnswer.
        /// </summary>
        private string OCSelect(string sql)
        {
            string result="";
            string code64 = EncodeTo64(sql);
            // The log shows the length of the plain SQL text in characters and its first 50
            // characters; PadRight makes Substring safe for statements shorter than 50.
            LogTimePoint("Start: " + sql.Length.ToString() +" bytes of Base64: "+ sql.PadRight(50).Substring(0,50));
            ConnectToHost();       
            // The SQL travels Base64 encoded along with UserPassword, and selectCount counts every
            // call.
            result = OCDbSrv.select(code64, UserPassword);
            selectCount+=1;
            LogTimePoint("Finish");
            return result;
        }

        /// <summary>
        /// Queues a write statement instead of sending it, so callers usually get an empty string
        /// back.
        /// </summary>
        private string OCQuery(string sql)
        {
            string result="";
            // Statements are trimmed and empty ones dropped, so whitespace-only text never enters
            // the queue.
            if (!String.IsNullOrEmpty(sql.Trim())) queryList.Add(sql.Trim());
            // The queue is sent through SendQuery only when it holds more than 1000 statements,
            // that is on the 1001st addition, and SendQuery's result is passed back. Smaller
            // remainders wait for an explicit SendQuery, such as the one at the end of
            // SendSeoWords.
            if(queryList.Count > 1000) return SendQuery();
            return result;            
        }
    }
}
