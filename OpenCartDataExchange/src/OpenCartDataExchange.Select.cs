/*
 * Reads goods from the local database into the catalog and then writes them to the shop tables.
 * SelectManufacturers collects the distinct values of the configured goods column and renumbers
 * them. SelectGoods must run after it, because each product looks up its manufacturer_id by name
 * in that list. SelectGoods then compares each product id with the ids already in the shop to
 * choose between insert, update or skip. Skipped ids go into ignoreProductID, and each newly
 * inserted product gets its image through SendProductImage.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using JalreTia;
using JalreTia.Json;

namespace OpenCartDataExchange
{
    /// <summary>
    /// The two export steps SendDataToERP calls that the first commit lacked: manufacturers (the
    /// distinct values of the GoodsIDField column) and goods with their descriptions, category,
    /// price (MIPrice), stock and image. Both follow SelectCategories: the rows are read from
    /// Warehouse Pro into the catalog, and the shop statements are queued with OCQuery.
    /// </summary>
    public partial class OpenCartDataExchange : DeviceServer
    {
        private void SelectManufacturers()
        {
            // The chosen column's name is spliced straight into the SQL, so its string form must
            // be a real column of Goods.
            string field = GoodsIDField.ToString();
            DataSet ds = db.ExecuteDataset("SELECT DISTINCT Goods." + field + " AS name FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability);
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                // Blank or whitespace-only values are skipped. A DBNull value gives an empty
                // string and is skipped as well.
                if (string.IsNullOrEmpty(row["name"].ToString().Trim())) continue;
                catalog.manufacturers.Add(new Manufacturer(row));
            }
            // FillAndSort orders by name and renumbers from 1, so a manufacturer's id can shift
            // between runs when names are added or removed.
            catalog.manufacturers.FillAndSort();

            // The catalog stays filled for SelectGoods even when nothing is written to the shop
            // here.
            if (!DocumentTypesList.Contains(LocaleString("Manufacturers")) || boolOption2) return;

            // When BoolOption0 is false, both tables are emptied first, so manufacturers no longer
            // present disappear. Otherwise only the ids below are replaced.
            if (!BoolOption0)
            {
                OCQuery("DELETE FROM " + StringOption0 + "manufacturer");
                OCQuery("DELETE FROM " + StringOption0 + "manufacturer_to_store");
            }
            foreach (Manufacturer m in catalog.manufacturers)
            {
                // Deleting before inserting makes each insert act as a replace, so a rerun does
                // not collide with an existing row.
                OCQuery(string.Format("DELETE FROM " + StringOption0 + "manufacturer WHERE manufacturer_id = {0}", m.manufacturer_id));
                OCQuery(string.Format("INSERT INTO " + StringOption0 + "manufacturer(manufacturer_id,name,image,sort_order) VALUES({0},'{1}',NULL,{2})",
                                      m.manufacturer_id, EscapeOCString(m.name), m.sort_order));
                OCQuery(string.Format("DELETE FROM " + StringOption0 + "manufacturer_to_store WHERE manufacturer_id = {0}", m.manufacturer_id));
                // Every manufacturer is linked to store 0 only.
                OCQuery(string.Format("INSERT INTO " + StringOption0 + "manufacturer_to_store(manufacturer_id,store_id) VALUES({0},0)", m.manufacturer_id));
            }
        }

        private void SelectGoods()
        {
            // Stock is the sum over the store, or over the objects of the chosen object groups.
            string store = "(SELECT SUM(Store.Qtty) FROM Store WHERE Store.GoodID = Goods.ID";
            // The list is taken to have one wrapping character on each side. "(3,5)" has length 5,
            // so Substring(1, 3) gives 3,5. A value of two characters or fewer leaves the stock
            // unfiltered.
            if (!string.IsNullOrEmpty(objectsGroupsIDList) && objectsGroupsIDList.Length > 2)
                store += " AND Store.ObjectID IN (SELECT ID FROM Objects WHERE GroupID IN (" + objectsGroupsIDList.Substring(1, objectsGroupsIDList.Length - 2) + "))";
            store += ")";
            // The first barcode feeds both sku and ean. A good with no store rows gets NULL as its
            // quantity.
            string sql = "SELECT Goods.ID AS product_id, Goods.Code AS model, Goods.BarCode1 AS sku, Goods.BarCode1 AS ean, Goods.GroupID AS category_id, " +
                         "Goods." + MIPrice.ToString() + " AS price, " + store + " AS quantity, Goods.Name AS name, Goods.Description AS description, " +
                         "Goods." + GoodsIDField.ToString() + " AS manufacturer FROM Goods WHERE Goods.GroupID IN " + GroupFilter + usability;
            DataSet ds = db.ExecuteDataset(sql);
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                Product p = new Product();
                p.product_id = Convert.ToInt32(row["product_id"]);
                p.model = Escape(row["model"].ToString());
                p.sku = Escape(row["sku"].ToString());
                p.ean = Escape(row["ean"].ToString());
                p.category_id = Convert.ToInt32(row["category_id"]);
                p.price = row["price"] is DBNull ? 0 : Convert.ToDouble(row["price"]);
                // Convert.ToInt32 rounds a fractional stock sum to the nearest even whole number,
                // so 2.5 gives 2.
                p.quantity = row["quantity"] is DBNull ? 0 : Convert.ToInt32(row["quantity"]);
                // Manufacturer.name is compared with the escaped column value. With no match,
                // manufacturer_id stays 0.
                Manufacturer m = catalog.manufacturers.Find(delegate(Manufacturer item) { return item.name == Escape(row["manufacturer"].ToString()); });
                if (m != null) p.manufacturer_id = m.manufacturer_id;
                // ItemDescriptions gets the raw model, not the escaped one.
                p.descriptions = new ItemDescriptions(row["model"].ToString());
                Product_Description pd = new Product_Description(row);
                // FillDescription reads descriptions.descriptionDict, so it has to come after
                // descriptions is set.
                p.FillDescription(pd);
                catalog.products.Add(p);
                catalog.product_descriptions.Add(pd);
            }

            // The catalog is filled either way. The shop is only touched when Products is a
            // selected document type.
            if (!DocumentTypesList.Contains(LocaleString("Products"))) return;

            // The shop's current product ids decide below whether each good is updated, inserted
            // or skipped.
            this.ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT product_id FROM " + StringOption0 + "product"));
            DataTable existing = JsonConvert.DeserializeObject<DataTable>(this.ocAnswer.result.ToString());
            List<int> inShop = new List<int>();
            foreach (DataRow row in existing.Rows)
                inShop.Add(Convert.ToInt32(row["product_id"]));

            // With BoolOption0 and boolOption2 both false, the four tables are wiped and inShop is
            // cleared, so every good is inserted afresh.
            if (!BoolOption0 && !boolOption2)
            {
                OCQuery("DELETE FROM " + StringOption0 + "product");
                OCQuery("DELETE FROM " + StringOption0 + "product_description");
                OCQuery("DELETE FROM " + StringOption0 + "product_to_category");
                OCQuery("DELETE FROM " + StringOption0 + "product_to_store");
                inShop.Clear();
            }
            else if (BoolOption1 && !boolOption2)
            {
                // A full update later sets status back to 1, so only products missing from this
                // export stay hidden.
                OCQuery("UPDATE " + StringOption0 + "product SET status = 0"); // hide all rows
            }

            for (int i = 0; i < catalog.products.Count; i++)
            {
                // DoEvents lets the UI process messages during the long loop. The progress counter
                // starts at 0.
                System.Windows.Forms.Application.DoEvents();
                ServerMessage = string.Format("Product {0} from {1}", i, catalog.products.Count);
                Product p = catalog.products[i];
                // The invariant culture keeps a dot as the decimal separator in the SQL text, so
                // 12.5 becomes 12.5000.
                string price = p.price.ToString("0.0000", CultureInfo.InvariantCulture);

                if (inShop.Contains(p.product_id))
                {
                    if (BoolOption3)
                    {
                        // "New goods only": goods already in the shop are left as they are.
                        ignoreProductID.Add(p.product_id);
                        continue;
                    }
                    // boolOption2 changes only stock and price, leaving texts, status and
                    // manufacturer untouched.
                    if (boolOption2)
                        OCQuery(string.Format("UPDATE " + StringOption0 + "product SET quantity = {1}, price = {2} WHERE product_id = {0}", p.product_id, p.quantity, price));
                    else
                        OCQuery(string.Format("UPDATE " + StringOption0 + "product SET model = '{1}', sku = '{2}', ean = '{3}', quantity = {4}, price = {5}, manufacturer_id = {6}, status = 1, date_modified = '{7}' WHERE product_id = {0}",
                                              p.product_id, EscapeOCString(p.model), EscapeOCString(p.sku), EscapeOCString(p.ean), p.quantity, price, p.manufacturer_id, p.date_modified.ToString("yyyy-MM-dd HH:mm:ss")));
                    continue;
                }
                // With boolOption2, goods not yet in the shop are not inserted. They are only
                // recorded in ignoreProductID.
                if (boolOption2)
                {
                    ignoreProductID.Add(p.product_id);
                    continue;
                }

                OCQuery(string.Format("INSERT INTO " + StringOption0 + "product(product_id,model,sku,upc,ean,jan,isbn,mpn,location,quantity,stock_status_id,image,manufacturer_id,shipping,price,points,tax_class_id,date_available,weight,weight_class_id,length,width,height,length_class_id,subtract,minimum,sort_order,status,date_added,date_modified,viewed) " +
                                      "VALUES({0},'{1}','{2}','','{3}','','','','',{4},{5},'',{6},{7},{8},0,{9},'{10}',0,{11},0,0,0,{12},{13},1,{14},{15},'{16}','{16}',0)",
                                      p.product_id, EscapeOCString(p.model), EscapeOCString(p.sku), EscapeOCString(p.ean), p.quantity, p.stock_status_id, p.manufacturer_id, p.shipping, price,
                                      p.tax_class_id, p.date_available.ToString("yyyy-MM-dd"), p.weight_class_id, p.length_class_id, p.subtract, p.sort_order, p.status, p.date_added.ToString("yyyy-MM-dd HH:mm:ss")));
                // The loop starts at index 1, so langList[0] gets no description row.
                for (int l = 1; l < langList.Count; l++)
                {
                    Descriptions d = p.descriptions.descriptionDict[langDict[langList[l]]];
                    OCQuery(string.Format("INSERT INTO " + StringOption0 + "product_description(product_id,language_id,name,description,meta_description,meta_keyword,tag) VALUES({0},{1},'{2}','{3}','{4}','{5}','{6}')",
                                          p.product_id, langList[l], EscapeOCString(d.name), EscapeOCString(d.description), EscapeOCString(d.meta_description), EscapeOCString(d.meta_keyword), EscapeOCString(d.tag)));
                }
                OCQuery(string.Format("INSERT INTO " + StringOption0 + "product_to_category(product_id,category_id) VALUES({0},{1})", p.product_id, p.category_id));
                OCQuery(string.Format("INSERT INTO " + StringOption0 + "product_to_store(product_id,store_id) VALUES({0},{1})", p.product_id, p.store_id));
                // Images are sent only for newly inserted products, never for updated ones.
                SendProductImage(p);
            }
        }

        /// <summary>
        /// The image of a good is the file named after its code in ImageFolder (.jpg or .png); it
        /// is uploaded and the path the shop answers becomes the product's image.
        /// </summary>
        private void SendProductImage(Product p)
        {
            // With no folder set, or a folder that does not exist, the product gets no image.
            if (string.IsNullOrEmpty(imageFolder) || !Directory.Exists(imageFolder)) return;
            // .jpg is tried first. The method returns after the first file that exists, so a .png
            // beside a .jpg is never sent.
            foreach (string extension in new string[] { ".jpg", ".png" })
            {
                // The file name is built from the unescaped code plus the extension.
                string path = Path.Combine(imageFolder, UnEscape(p.model) + extension);
                if (!File.Exists(path)) continue;
                OCAnswer answer = JsonConvert.DeserializeObject<OCAnswer>(OCAddImage(p.product_id.ToString(), Path.GetFileName(path), File.ReadAllBytes(path)));
                // When secretStatus is false, the image column is left as it was, and the method
                // still returns without trying .png.
                if (answer.secretStatus)
                    OCQuery(string.Format("UPDATE " + StringOption0 + "product SET image = '{1}' WHERE product_id = {0}", p.product_id, EscapeOCString(answer.result.ToString())));
                return;
            }
        }
    }
}
