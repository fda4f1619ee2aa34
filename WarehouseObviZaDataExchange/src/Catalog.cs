/*
 * Builds the XML product feed that the ObviZa exchange posts to the store, reading every section
 * from the warehouse database. Catalog owns one list per section, and each list's Fill runs SQL
 * through the shared static db, joining SELECTs with AddQuery where needed. Fill turns each row
 * into an item whose CatalogItemBase constructor copies matching columns into public fields by
 * reflection. Building a product starts its own queries for stock lots, the barcode attribute and
 * per-product option groups, and looks its category up in the static ObviZa.catalog, so categories
 * are filled before products. The static settings read here, such as GroupFilter, cultureName,
 * option1 to option3 and groupCode, come from StartWorking, which must run first; each ToString
 * concatenates element text, with Catalog.ToString wrapping the sections in the Response root.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace Warehouse.ObviZaDataExchange
{
    public partial class ObviZa
    {
        //------------------------------------- Catalog ---------------------------------------//
        public class Catalog
        {
            /// <summary>
            /// Filled by _Products.Fill and written first among the sections; each product also
            /// carries its variants, option groups and a copy of its category element.
            /// </summary>
            public _Products Products;
            public _OptionGroups OptionGroups;
            /// <summary>
            /// Holds the Barcode attribute definition that each product's attribute value refers to
            /// by code.
            /// </summary>
            public _Attributes Attributes;
            /// <summary>
            /// Class ID and class name are both the Catalog2 text, the same text products send as
            /// ProductClassID.
            /// </summary>
            public _ProductClasses ProductClasses;
            /// <summary>
            /// Filled from the column chosen by the GoodsIDField setting, while products read their
            /// BrandID from Catalog1.
            /// </summary>
            public _Brands Brands;
            /// <summary>
            /// Products search this list through the static ObviZa.catalog, not through the Catalog
            /// that contains them, so only the instance stored there gives products their
            /// categories.
            /// </summary>
            public _Categories Categories;

            /// <summary>
            /// All six lists start empty and nothing is queried here; ToString on a fresh Catalog
            /// gives the header with empty section elements.
            /// </summary>
            public Catalog()
            {
                Products = new _Products();
                OptionGroups = new _OptionGroups();
                Attributes = new _Attributes();
                ProductClasses = new _ProductClasses();
                Brands = new _Brands();
                Categories = new _Categories();
            }

            /// <summary>
            /// Root of the feed. Products are written before attributes, classes, brands and
            /// categories, and each product repeats its own category element.
            /// </summary>
            public override string ToString()
            {
                // The LanguageCode list must match the four keys that DString always holds.
                string tmp = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Response xmlns=\"http://schemas.obviza.com/dealer/v1\">";

                tmp += "<Store>";
                // StoreName is written empty.
                tmp += "<StoreName></StoreName>";
                // httpAddress is the static copy that SendDataToERP sets after filling the catalog
                // and before calling this method.
                tmp += "<StoreUrl>" + ObviZa.httpAddress + "</StoreUrl>";
                tmp += "</Store>";

                // The "|" declared as CategoriesSeparator is the character that FIllCategoryBranch
                // and _Category use to join ancestor names in CategoryBranch.
                tmp += "<FeedInfo>";
                tmp += "<LanguageCode><EN>English</EN><BG>Български</BG><RU>Русский</RU><RO>Romana</RO></LanguageCode>";
                // The same static defaultCurrency is copied into each product's and variant's
                // currencycode attribute, so the whole feed uses one currency.
                tmp += "<CurrencyCode>" + ObviZa.defaultCurrency + "</CurrencyCode>";
                tmp += "<ContentEncoding>UTF-8</ContentEncoding>";
                tmp += "<Generator>ObviZa</Generator>";
                tmp += "<CategoriesSeparator>|</CategoriesSeparator>";
                tmp += "</FeedInfo>";

                // Each section writes its own wrapper element; with boolOption0 set, the brand
                // section comes out as Manufacturers instead of Brands.
                tmp += Products.ToString()
                    + Attributes.ToString()
                    + ProductClasses.ToString()
                    + Brands.ToString()
                    + Categories.ToString();

                tmp += "</Response>";

                return tmp;
            }
        }
        /// <summary>
        /// Fill appends without clearing, so calling it twice on one list repeats every product;
        /// SendDataToERP builds a new Catalog on each send.
        /// </summary>
        public class _Products : List<_Product>, ICatalogItemList
        {
            /// <summary>
            /// Needs GroupFilter, usability and syncPriceOutField from StartWorking; they are
            /// pasted into the SQL as text, so their form decides whether the query parses.
            /// </summary>
            public void Fill()
            {
                // Main product query, limited to the synced groups, goods that are not deleted,
                // the chosen usability and a non-blank code. ProductPrice comes from the column
                // named by the MIPrice setting.
                string q = "SELECT ID AS ProductID, Catalog2 AS ProductClassId, Code AS ProductCode, Name AS name, GroupID AS CategoryId, Catalog1 AS BrandID, 'yes' AS ProductIsActive, "
                    + ObviZa.syncPriceOutField + " AS ProductPrice, Ratio AS ProductWeight, Description AS description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID) AS ProductQuantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS ProductCreatedTimestamp, PriceOut1 AS ProductDistributorPrice, IsRecipe " +
                    "FROM Goods a " +
                    "WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + ObviZa.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + ObviZa.usability;

                // The same columns with no filter at all. It is used only to look up the stock of
                // recipe ingredients, which may sit outside the synced groups.
                string qq = "SELECT ID AS ProductID, Catalog2 AS ProductClassId, Code AS ProductCode, Name AS name, GroupID AS CategoryId, Catalog1 AS BrandID, 'yes' AS ProductIsActive, "
                        + ObviZa.syncPriceOutField + " AS ProductPrice, Ratio AS ProductWeight, Description AS description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID) AS ProductQuantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS ProductCreatedTimestamp, PriceOut1 AS ProductDistributorPrice, IsRecipe " +
                        "FROM Goods a";

                // When object groups are set, stock counts only objects in those groups. The ID
                // list is wrapped as "(0" + list + "0)", so the list is expected to start and end
                // with a comma (for example ",3,5," gives "(0,3,5,0)").
                if (!string.IsNullOrEmpty(objectsGroupsList))
                {
                    // Only the ProductQuantity subquery changes in this branch: a Store row counts
                    // only when its ObjectID belongs to an object in one of the listed object
                    // groups.
                    q = "SELECT ID AS ProductID, Catalog2 AS ProductClassId, Code AS ProductCode, Name AS name, GroupID AS CategoryId, Catalog1 AS BrandID, 'yes' AS ProductIsActive, "
                        + ObviZa.syncPriceOutField + " AS ProductPrice, Ratio AS ProductWeight, Description AS description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID AND b.ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + ObviZa.objectsGroupsIDList + "0))) AS ProductQuantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS ProductCreatedTimestamp, PriceOut1 AS ProductDistributorPrice, IsRecipe " +
                        "FROM Goods a " +
                        "WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + ObviZa.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + ObviZa.usability;

                    // The unfiltered lookup gets the same restricted stock subquery, so recipe
                    // ingredients are counted from the same stores as ordinary products.
                    qq = "SELECT ID AS ProductID, Catalog2 AS ProductClassId, Code AS ProductCode, Name AS name, GroupID AS CategoryId, Catalog1 AS BrandID, 'yes' AS ProductIsActive, "
                        + ObviZa.syncPriceOutField + " AS ProductPrice, Ratio AS ProductWeight, Description AS description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID AND b.ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + ObviZa.objectsGroupsIDList + "0))) AS ProductQuantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS ProductCreatedTimestamp, PriceOut1 AS ProductDistributorPrice, IsRecipe " +
                        "FROM Goods a";
                }

                // One row per synced, non-deleted good with a code and the chosen usability.
                DataSet ds = db.ExecuteDataset(q);

                // Loaded once per Fill, not once per product, and passed to every _Product; only
                // recipe products with no own stock read it.
                DataSet d = db.ExecuteDataset(qq);

                // Each _Product constructor runs its own queries for variants, barcode and option
                // groups, and up to two more for an empty recipe, so database calls grow with the
                // number of products.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _Product(row, d));
                }
            }

            /// <summary>
            /// Products are written in the order the query returned them, inside one Products
            /// element even when the list is empty.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<Products>";
                foreach (_Product item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</Products>";

                return tmp;
            }
        }
        
        // ---------------------------------- Базови ----------------------------------
        public class CatalogItemBase
        {
            /// <summary>
            /// Copies each row column into the public field of the same name, by reflection. Only
            /// Int32, String, DateTime and Double fields are set; DString and list fields are
            /// skipped, and DBNull leaves the field at its default.
            /// </summary>
            public CatalogItemBase(DataRow row)
            {
                // GetFields returns public instance fields, including those declared on
                // subclasses.
                System.Reflection.FieldInfo[] fields = this.GetType().GetFields();
                // Columns with no field of the same name, such as name or product_id, are left for
                // the subclass constructors to read from the row themselves.
                foreach (System.Reflection.FieldInfo field in fields)
                {
                    if (row.Table.Columns.Contains(field.Name))
                    {
                        // A NULL column leaves the field untouched; a string field then stays null
                        // and prints as empty text, since concatenating null in C# adds nothing.
                        if (row[field.Name] is DBNull)
                            continue;
                        // Fields of any other type, such as the _Category field of _Product, match
                        // no case and keep their value.
                        switch (field.FieldType.Name)
                        {
                            case "Int32":
                                // Convert.ToInt32 throws on text that is not a number and rounds a
                                // fractional number to the nearest integer.
                                this.GetType().GetField(field.Name).SetValue(this, Convert.ToInt32(row[field.Name]));
                                break;
                            // Numeric columns that land in string fields are formatted with the
                            // current culture, so prices and weights use the machine's decimal
                            // separator.
                            case "String":
                                // Every string field passes through Escape, so quotes in database
                                // text come out as \' in the feed.
                                this.GetType().GetField(field.Name).SetValue(this, Escape(Convert.ToString(row[field.Name])));
                                break;
                            case "DateTime":
                                this.GetType().GetField(field.Name).SetValue(this, Convert.ToDateTime(row[field.Name]));
                                break;
                            case "Double":
                                this.GetType().GetField(field.Name).SetValue(this, Convert.ToDouble(row[field.Name]));
                                break;
                        }
                    }

                }
            }

            /// <summary>
            /// Leaves every field null, DString fields included; of the parameterless subclass
            /// constructors, only _Option's creates its text field.
            /// </summary>
            public CatalogItemBase()
            {
            }
        }



        // ---------------------------------- Products ----------------------------------
        public class _Product : CatalogItemBase
        {
            /// <summary>
            /// Goods.ID as text; it is spliced into the variant, barcode and recipe queries and
            /// converted to int for the option groups.
            /// </summary>
            public string ProductID;
            public string ProductCode;
            /// <summary>
            /// Filled from the name column after base(row), because the base constructor skips
            /// DString fields.
            /// </summary>
            public DString ProductName;
            public DString ProductDescription;
            public DString ProductDetailedDescription;
            /// <summary>
            /// Text from the stock SUM subquery; replaced with "0" when NULL and, for an empty
            /// recipe, with the number of units its ingredients allow.
            /// </summary>
            public string ProductQuantity;
            /// <summary>
            /// Comes from the column named by syncPriceOutField; it also becomes listingprice and
            /// the price of every variant.
            /// </summary>
            public string ProductPrice;
            /// <summary>
            /// Copied from defaultCurrency and written on both price elements.
            /// </summary>
            public string currencycode;
            public string listingprice;
            /// <summary>
            /// PriceOut1, written with the same currency attribute as the selling price.
            /// </summary>
            public string ProductDistributorPrice;
            /// <summary>
            /// Ratio from Goods, written with the fixed "kgs" unit.
            /// </summary>
            public string ProductWeight;
            public string units;
            public string ProductIsEgood;
            public string ProductUrl;
            public string ProductCreatedTimestamp;

            /// <summary>
            /// Catalog2 text, set by the base constructor from the ProductClassId alias.
            /// </summary>
            public string ProductClassID;
            /// <summary>
            /// The same Catalog2 text as ProductClassID, which matches _ProductClasses, where one
            /// value serves as both ID and name.
            /// </summary>
            public DString ProductClassName;

            /// <summary>
            /// The query returns the literal 'yes' for every row.
            /// </summary>
            public string ProductIsActive;

            /// <summary>
            /// Compared with "0" to decide whether a product with no stock is treated as a recipe.
            /// </summary>
            public string IsRecipe;

            /// <summary>
            /// Points at the shared _Category object in the catalog's list, so the same category
            /// element is written once in Categories and again inside each of its products.
            /// </summary>
            public _Category Category;
            /// <summary>
            /// Catalog1 text, whichever column the GoodsIDField setting picks for the brand list.
            /// </summary>
            public string BrandID;
            public DString BrandName;
            /// <summary>
            /// The group ID from the CategoryId alias, set again from Category when one is found;
            /// the two values are equal.
            /// </summary>
            public string CategoryID;

            /// <summary>
            /// Stock lots of this good; their count also decides whether option groups are written.
            /// </summary>
            public _ProductVariants ProductVariants;
            /// <summary>
            /// Holds the barcode value read for this product.
            /// </summary>
            public _ProductAttributeValues ProductAttributeValues;
            /// <summary>
            /// Per-product option groups whose IDs end in this product's padded ID.
            /// </summary>
            public _OptionGroups OptionGroups;

            /// <summary>
            /// The base constructor has already filled the string fields whose names match query
            /// aliases. The matching ignores letter case because DataColumnCollection.Contains
            /// does, so "name" and "ProductClassId" also fill ProductName-like fields only when the
            /// names line up exactly apart from case.
            /// </summary>
            public _Product(DataRow row, DataSet dataSet)
                : base(row)
            {
                // The three text fields are created here because base(row) skips DString fields;
                // each starts with all four language keys empty.
                ProductName = new DString();
                ProductDescription = new DString();
                ProductDetailedDescription = new DString();
                // defaultCurrency is the StringOption0 setting, upper-cased and trimmed in
                // StartWorking.
                currencycode = ObviZa.defaultCurrency;
                // listingprice takes the price that base(row) has just loaded.
                listingprice = ProductPrice;
                // The weight unit and the e-good flag are the same for every product.
                units = "kgs";
                ProductIsEgood = "false";

                // Needs ObviZa.catalog with its categories already filled. A product whose
                // group has a code of 2 characters or less has no category, so Find returns null
                // and the product keeps the group ID loaded by base(row) with no category element.
                Category = ObviZa.catalog.Categories.Find(item => item.CategoryID == row["CategoryId"].ToString());
                
                // The found category's ID is the same text as the row's CategoryId, since the
                // lookup compares them directly.
                if (Category != null)
                    CategoryID = Category.CategoryID;

                ProductVariants = new _ProductVariants();
                // Fill(string) queries the stock lots of this good only; a good with no stock
                // above zero gets an empty list.
                ProductVariants.Fill(ProductID);
                for (int i = 0; i < ProductVariants.Count; i++)
                {
                    // Every variant is priced at the product's price; the per-lot price loaded by
                    // the variant query is overwritten here.
                    ProductVariants[i].ProductVariantPrice = ProductPrice;
                }

                ProductAttributeValues = new _ProductAttributeValues();
                // Adds the rows read from Goods for this ID.
                ProductAttributeValues.Fill(ProductID);

                // Created after the per-product queries and filled from the row just below.
                ProductClassName = new DString();
                BrandName = new DString();

                OptionGroups = new _OptionGroups();
                // Convert.ToInt32 throws if ProductID is empty. It is always filled from the
                // Goods.ID column.
                OptionGroups.Fill(Convert.ToInt32(ProductID));

                // DString.Add puts the name under cultureName and copies it into every empty
                // language. Example: culture "BG" and name "Bread" give "Bread" under EN, BG, RU
                // and RO.
                if (row.Table.Columns.Contains("name"))
                    this.ProductName.Add(cultureName, row["name"].ToString());
                // The description goes through the same copying, so one language's text appears
                // under all four keys.
                if (row.Table.Columns.Contains("description"))
                    this.ProductDescription.Add(cultureName, row["description"].ToString());

                // Matches the ProductClassId alias, so the class name is the same Catalog2 text as
                // the class ID.
                if (row.Table.Columns.Contains("ProductClassID"))
                    this.ProductClassName.Add(cultureName, row["ProductClassID"].ToString());
                // The brand name is the Catalog1 text, the same as BrandID.
                if (row.Table.Columns.Contains("BrandID"))
                    this.BrandName.Add(cultureName, row["BrandID"].ToString());

                // A product with no stock rows gets NULL from SUM, which the base constructor
                // skips, so it is set to "0" here.
                if (String.IsNullOrEmpty(ProductQuantity))
                    ProductQuantity = "0";

                // A recipe with no own stock shows how many whole units its ingredients could
                // make. The recipe comes from the first operation of type 21 for this good; its
                // ingredients are the type 20 rows in the same Acct.
                if (ProductQuantity == "0" && IsRecipe != "0")
                {
                    // min stays 0 when there is no recipe operation or no ingredient with a
                    // non-zero quantity, so such a recipe is reported as 0.
                    int min = 0;
                    bool minSet = false;
                    string query = "SELECT TOP 1 Acct FROM Operations WHERE GoodID = " + ProductID + " AND OperType = 21";
                    DataSet ds = db.ExecuteDataset(query);
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        // The Acct of the recipe operation ties it to its ingredient rows.
                        int id = Convert.ToInt32(ds.Tables[0].Rows[0][0]);

                        // Each type 20 row is one ingredient: its good and the quantity one recipe
                        // unit needs.
                        query = "SELECT GoodID, Qtty FROM Operations WHERE OperType=20 AND Acct=" + id;
                        ds = db.ExecuteDataset(query);

                        if (ds.Tables[0].Rows.Count > 0)
                        {
                            foreach (DataRow dr in ds.Tables[0].Rows)
                            {
                                int goodID = Convert.ToInt32(dr[0]);
                                // Convert.ToInt32 rounds a fractional amount to the nearest whole
                                // number, halves going to the even one, so 0.4 becomes 0 and is
                                // skipped below, and 2.5 becomes 2.
                                int qtty = Convert.ToInt32(dr[1]);

                                int qty = 0;

                                // Searches the unfiltered goods table, so ingredients outside the
                                // synced groups still count; an ingredient not found there leaves
                                // qty at 0, which caps the result at 0.
                                DataRow[] drs= dataSet.Tables[0].Select("ProductID = " + goodID);
                                if (drs.Length > 0)
                                {
                                    foreach(DataRow dd in drs)
                                    {
                                        // Convert.ToInt32 on a fractional stock value rounds it,
                                        // and a NULL stock is skipped.
                                        if (!(dd["ProductQuantity"] is DBNull))
                                            qty += Convert.ToInt32(dd["ProductQuantity"]);
                                    }
                                }
                                // Integer division, so partial units are dropped. Example:
                                // ingredients with stock 10 needing 3 and stock 7 needing 2 give
                                // min(3, 3) = 3. Ingredients with quantity 0 are skipped.
                                if (qtty != 0)
                                {
                                    // The first ingredient sets min; later ones can only lower it.
                                    if (!minSet)
                                    {
                                        min = qty / qtty;
                                        minSet = true;
                                    }

                                    // Negative stock carries through: stock -4 needing 2 gives -2,
                                    // which then becomes the recipe's quantity.
                                    if (min > qty / qtty)
                                        min = qty / qtty;
                                }
                            }
                        }
                    }
                    // Format "0" prints the whole number, for example 3 or -2.
                    ProductQuantity = min.ToString("0");
                }
            }

            public _Product()
            { }

            /// <summary>
            /// Elements follow a fixed order; each DString loop writes one child per language key,
            /// named after the key, such as &lt;EN&gt;Bread&lt;/EN&gt;.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<Product>";

                tmp += "<ProductID>" + ProductID + "</ProductID>";
                tmp += "<ProductCode>" + ProductCode + "</ProductCode>";

                // The quantity as settled in the constructor: the stock sum, "0", or the recipe
                // count.
                tmp += "<ProductQuantity>" + ProductQuantity + "</ProductQuantity>";

                // listingprice and the price element carry the same value, and the currency is the
                // one set in StringOption0.
                tmp += "<ProductPrice  currencycode=\"" + currencycode + "\" listingprice=\"" + listingprice + "\">" + ProductPrice + "</ProductPrice>";
                // Ratio value with the fixed unit attribute.
                tmp += "<ProductWeight units=\"" + units + "\">" + ProductWeight + "</ProductWeight>";
                tmp += "<ProductIsEgood>" + ProductIsEgood + "</ProductIsEgood>";
                // The literal "yes" from the product query.
                tmp += "<ProductIsActive>" + ProductIsActive + "</ProductIsActive>";
                tmp += "<ProductClassID>" + ProductClassID + "</ProductClassID>";

                tmp += "<ProductClassName>";
                foreach (KeyValuePair<string, string> item in this.ProductClassName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</ProductClassName>";

                // With the "ObviZa v5" option on, brand data goes out under Manufacturer
                // element names; the same switch sits in _Brands and _Brand, and all three must
                // agree.
                if (!ObviZa.boolOption0)
                {
                    // BrandID is the Catalog1 text; ManufacturerID in the other branch carries the
                    // same value.
                    tmp += "<BrandID>" + BrandID + "</BrandID>";

                    tmp += "<BrandName>";
                    foreach (KeyValuePair<string, string> item in this.BrandName)
                    {
                        tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                    }
                    tmp += "</BrandName>";
                }
                else
                {
                    tmp += "<ManufacturerID>" + BrandID + "</ManufacturerID>";

                    tmp += "<ManufacturerName>";
                    foreach (KeyValuePair<string, string> item in this.BrandName)
                    {
                        tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                    }
                    tmp += "</ManufacturerName>";
                }


                // Written even when no category was found; the group ID from the row then appears
                // with no Category element.
                tmp += "<CategoryID>" + CategoryID + "</CategoryID>";

                // PriceOut1 in the same currency as the selling price.
                tmp += "<ProductDistributorPrice currencycode=\"" + currencycode + "\">" + ProductDistributorPrice + "</ProductDistributorPrice>";

                tmp += "<ProductName>";
                foreach (KeyValuePair<string, string> item in this.ProductName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</ProductName>";

                tmp += "<ProductDescription>";
                foreach (KeyValuePair<string, string> item in this.ProductDescription)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</ProductDescription>";

                // Written for every product; an empty ProductAttributeValues element results when
                // the barcode query returned no row.
                tmp += ProductAttributeValues.ToString();

                // Option groups are written only for products that have stock lots to show as
                // variants.
                if (ProductVariants.Count > 0)
                {
                    // These groups carry IDs ending in this product's six-digit ID, the same IDs
                    // each variant option names in refLocalOptionGroupId.
                    tmp += OptionGroups.ToString();
                    tmp += ProductVariants.ToString();
                }

                // Category.ToString repeats the full category, name and branch included.
                if (Category != null)
                    tmp += Category.ToString();

                tmp += "</Product>";

                return tmp;
            }
        }



        // ---------------------------------- ProductAttributeValues ----------------------------------
        public class _ProductAttributeValues : List<_ProductAttributeValue>, ICatalogItemList
        {
            /// <summary>
            /// Barcode1 is sent as a product attribute with code "Barcode", which must match the
            /// code declared by _Attributes.
            /// </summary>
            public void Fill(string goodID)
            {
                // goodID, the product's Goods.ID, goes into the SQL as text.
                string q = "SELECT 'Barcode' AS AttributeCode, Barcode1 AS ProductAttributeValueText " +
                    "FROM Goods a " +
                    "WHERE a.ID = " + goodID;

                DataSet ds = db.ExecuteDataset(q);

                // Each returned row becomes one value; Barcode1 passes through Escape in the base
                // constructor.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _ProductAttributeValue(row));
                }
            }

            /// <summary>
            /// Wraps all values in one ProductAttributeValues element, which is empty when the list
            /// is.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<ProductAttributeValues>";
                foreach (_ProductAttributeValue item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</ProductAttributeValues>";

                return tmp;
            }



            #region ICatalogItemList Members

            /// <summary>
            /// Meets ICatalogItemList; values are loaded only through Fill(goodID).
            /// </summary>
            public void Fill()
            {
            }

            #endregion
        }
        /// <summary>
        /// One attribute value; both fields are set by base(row) from the query aliases.
        /// </summary>
        public class _ProductAttributeValue : CatalogItemBase
        {
            public string AttributeCode;
            public string ProductAttributeValueText;

            public _ProductAttributeValue(DataRow row)
                : base(row)
            { }
            public _ProductAttributeValue()
            { }

            /// <summary>
            /// Refers to the attribute by code only, so the code must equal an AttributeCode in the
            /// Attributes section.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<ProductAttributeValue>";

                tmp += "<AttributeCode>" + AttributeCode + "</AttributeCode>";
                tmp += "<ProductAttributeValueText>" + ProductAttributeValueText + "</ProductAttributeValueText>";

                tmp += "</ProductAttributeValue>";

                return tmp;
            }
        }



        // ---------------------------------- ProductVariants ----------------------------------
        public class _ProductVariants : List<_ProductVariant>, ICatalogItemList
        {
            /// <summary>
            /// Meets ICatalogItemList; a product's variants are loaded through Fill(goodID).
            /// </summary>
            public void Fill()
            {
            }
            /// <summary>
            /// Called once per product from the _Product constructor with that product's ID text.
            /// </summary>
            public void Fill(string goodID)
            {

                string q = "";

                // Each stored lot with stock above zero becomes one variant. 1000000 is added to
                // the store row ID so variant IDs keep clear of product IDs (store row 42 gives
                // 1000042).
                q = AddQuery(q, " SELECT DISTINCT (1000000 + store.ID) AS ProductVariantID, Goods.Code AS ProductVariantCode, GoodId AS product_id, Lot AS option_value1, SerialNo AS option_value2, Location AS option_value3, (1000000 + store.ID) AS option_value_id, Qtty as ProductVariantQuantity, (SELECT TOP 1 PriceOut FROM Operations WHERE OperType = 1 AND Operations.LotID = Lots.ID) AS ProductVariantPrice, Ratio AS ProductVariantWeight FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.ID = " + goodID);

                // Only Store rows with a matching Lots row and Qtty above zero come back, one per
                // row.
                DataSet ds = db.ExecuteDataset(q);

                int number = 0;
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    number++;
                    // base(row) sets ID, code, quantity, price and weight from the aliases; the
                    // constructor reads product_id and the option_value columns from the row
                    // directly.
                    _ProductVariant _PV = new _ProductVariant(row);
                    // The variant code is the product code, a hyphen and the variant ID (for
                    // example "A100-1000042"). SaveOrder splits incoming codes at the first '-' to
                    // find the good again, so product codes that contain '-' do not resolve.
                    _PV.ProductVariantCode = _PV.ProductVariantCode + "-" + _PV.ProductVariantID;
                    // Appends, so a second Fill on the same list would repeat the variants.
                    this.Add(_PV);
                }
            }

            public override string ToString()
            {
                string tmp = "";
                tmp += "<ProductVariants>";
                foreach (_ProductVariant item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</ProductVariants>";

                return tmp;
            }
        }
        public class _ProductVariant : CatalogItemBase
        {
            /// <summary>
            /// 1000000 plus the Store row ID, as text.
            /// </summary>
            public string ProductVariantID;
            /// <summary>
            /// Starts as Goods.Code and gets the "-" and ID suffix in _ProductVariants.Fill.
            /// </summary>
            public string ProductVariantCode;
            /// <summary>
            /// Qtty of that one Store row.
            /// </summary>
            public string ProductVariantQuantity;
            /// <summary>
            /// Set from the lot's first sale price, then overwritten with the product price by
            /// _Product.
            /// </summary>
            public string ProductVariantPrice;
            public string currencycode;
            public string listingprice;
            /// <summary>
            /// Ratio of the good, the same value as the product weight.
            /// </summary>
            public string ProductVariantWeight;
            public string units;

            /// <summary>
            /// At most one option per set setting, added in option1 to option3 order.
            /// </summary>
            public _Options ProductVariantOptions;

            /// <summary>
            /// Option group IDs are the group prefix followed by the product ID padded to six
            /// digits (1000111 and product 42 give "1000111000042"). These must match the IDs built
            /// in _OptionGroup(row, goodID).
            /// </summary>
            public _ProductVariant(DataRow row)
                : base(row)
            {
                // The same static currency as the product.
                currencycode = ObviZa.defaultCurrency;
                // listingprice keeps the lot price from the query, even though _Product later
                // overwrites ProductVariantPrice with the product price.
                listingprice = ProductVariantPrice;
                // The weight unit is fixed, as for products.
                units = "kgs";

                // Created even when no option is set; it then writes an empty
                // ProductVariantOptions element.
                ProductVariantOptions = new _Options();
                // Lot becomes the first option when the option1 setting has text.
                if (!string.IsNullOrEmpty(ObviZa.option1))
                {
                    _Option option1 = new _Option();
                    // ToString("000000") pads but does not cut: product 42 gives "1000111000042"
                    // and product 1234567 gives "10001111234567".
                    option1.refGlobalOptionGroupId = "1000111" + Convert.ToInt32(row["product_id"]).ToString("000000");
                    option1.scope = "local";
                    // A NULL Lot gives empty text, and DString.Add with "" leaves all four names
                    // empty.
                    option1.OptionName.Add(cultureName, row["option_value1"].ToString());
                    ProductVariantOptions.Add(option1);
                }

                // SerialNo becomes the second option, under group prefix 1000112.
                if (!string.IsNullOrEmpty(ObviZa.option2))
                {
                    _Option option2 = new _Option();
                    option2.refGlobalOptionGroupId = "1000112" + Convert.ToInt32(row["product_id"]).ToString("000000");
                    option2.scope = "local";
                    option2.OptionName.Add(cultureName, row["option_value2"].ToString());
                    ProductVariantOptions.Add(option2);
                }

                // Location becomes the third option, under group prefix 1000113.
                if (!string.IsNullOrEmpty(ObviZa.option3))
                {
                    _Option option3 = new _Option();
                    option3.refGlobalOptionGroupId = "1000113" + Convert.ToInt32(row["product_id"]).ToString("000000");
                    option3.scope = "local";
                    option3.OptionName.Add(cultureName, row["option_value3"].ToString());
                    ProductVariantOptions.Add(option3);
                }

            }

            public _ProductVariant()
            { }

            /// <summary>
            /// Options are written last inside the variant.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";

                tmp += "<ProductVariant>";

                tmp += "<ProductVariantID>" + ProductVariantID + "</ProductVariantID>";
                tmp += "<ProductVariantCode>" + ProductVariantCode + "</ProductVariantCode>";
                tmp += "<ProductVariantQuantity>" + ProductVariantQuantity + "</ProductVariantQuantity>";

                tmp += "<ProductVariantWeight units=\"" + units + "\">" + ProductVariantWeight + "</ProductVariantWeight>";
                // listingprice shows the lot price while the element content shows the product
                // price set by _Product.
                tmp += "<ProductVariantPrice currencycode=\"" + currencycode + "\" listingprice=\"" + listingprice + "\">" + ProductVariantPrice + "</ProductVariantPrice>";

                tmp += ProductVariantOptions.ToString();

                tmp += "</ProductVariant>";

                return tmp;
            }
        }



        // ---------------------------------- OptionGroups ----------------------------------
        public class _OptionGroups : List<_OptionGroup>, ICatalogItemList
        {
            /// <summary>
            /// Returns one row for each configured option, named after the option setting. Each
            /// SELECT reads from Goods with ID 1, so a database without that good gets no option
            /// groups.
            /// </summary>
            public void Fill()
            {
                // Each set option adds one SELECT; the constant IDs 1000111 to 1000113 are the
                // values _Options.Fill switches on.
                string query = "";

                // The option name is put into the SQL as a literal, so a quote inside it breaks
                // the query.
                if (!string.IsNullOrEmpty(ObviZa.option1))
                    query = AddQuery(query, " SELECT 1000111 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option1 + "' AS name FROM Goods WHERE goods.ID = 1");

                if (!string.IsNullOrEmpty(ObviZa.option2))
                    query = AddQuery(query, " SELECT 1000112 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option2 + "' AS name FROM Goods WHERE goods.ID = 1");

                if (!string.IsNullOrEmpty(ObviZa.option3))
                    query = AddQuery(query, " SELECT 1000113 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option3 + "' AS name FROM Goods WHERE goods.ID = 1");
                // With no option set, no query runs and the list stays empty.
                if (string.IsNullOrEmpty(query))
                    return;
                // One row per set option; the differing IDs keep UNION from merging them.
                DataSet ds = db.ExecuteDataset(query);

                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    // Each group loads option names across all synced goods that have stock.
                    this.Add(new _OptionGroup(row));
                }
            }

            /// <summary>
            /// Same rows as Fill(), but each group is bound to one product: its options come from
            /// that good's lots and its ID gains the product suffix. Called from every _Product
            /// constructor.
            /// </summary>
            public void Fill(int goodID)
            {
                string query = "";

                if (!string.IsNullOrEmpty(ObviZa.option1))
                    query = AddQuery(query, " SELECT 1000111 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option1 + "' AS name FROM Goods WHERE goods.ID = 1");

                if (!string.IsNullOrEmpty(ObviZa.option2))
                    query = AddQuery(query, " SELECT 1000112 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option2 + "' AS name FROM Goods WHERE goods.ID = 1");

                if (!string.IsNullOrEmpty(ObviZa.option3))
                    query = AddQuery(query, " SELECT 1000113 AS GlobalOptionGroupID, 'variant' AS type, '" + ObviZa.option3 + "' AS name FROM Goods WHERE goods.ID = 1");
                if (string.IsNullOrEmpty(query))
                    return;
                DataSet ds = db.ExecuteDataset(query);

                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _OptionGroup(row, goodID));
                }
            }

            /// <summary>
            /// One OptionGroup element per group, in the option1 to option3 order of the settings.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<OptionGroups>";
                foreach (_OptionGroup item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</OptionGroups>";

                return tmp;
            }
        }
        public class _OptionGroup : CatalogItemBase
        {
            /// <summary>
            /// Holds the bare ID from the query, such as "1000111", until the per-product
            /// constructor appends the product ID.
            /// </summary>
            public string GlobalOptionGroupID;
            public string OptionGroupCode;
            /// <summary>
            /// The configured option name, copied into all four languages.
            /// </summary>
            public DString OptionGroupName;
            /// <summary>
            /// The distinct lot, serial or location values offered in this group.
            /// </summary>
            public _Options Options;

            /// <summary>
            /// Set to "variant" and written as the type attribute.
            /// </summary>
            public string type;
            /// <summary>
            /// Catalog-wide form, built by _OptionGroups.Fill().
            /// </summary>
            public _OptionGroup(DataRow row)
                : base(row)
            {
                OptionGroupName = new DString();
                Options = new _Options();
                // Runs after base(row) has set GlobalOptionGroupID to the bare group number, which
                // Options.Fill switches on.
                Options.Fill(GlobalOptionGroupID);
                OptionGroupCode = GlobalOptionGroupID;
                type = "variant";
                // The name column carries the option setting text from the query.
                if (row.Table.Columns.Contains("name"))
                    this.OptionGroupName.Add(cultureName, row["name"].ToString());
            }

            /// <summary>
            /// Per-product form, built by _OptionGroups.Fill(int).
            /// </summary>
            public _OptionGroup(DataRow row, int goodID)
                : base(row)
            {
                OptionGroupName = new DString();
                Options = new _Options();
                // The options receive a reference that already carries the product suffix, so it
                // equals the group's final ID.
                Options.Fill(GlobalOptionGroupID, goodID);
                OptionGroupCode = GlobalOptionGroupID;
                type = "variant";
                if (row.Table.Columns.Contains("name"))
                    this.OptionGroupName.Add(cultureName, row["name"].ToString());
                // The product suffix is added last, after Options.Fill and OptionGroupCode have
                // used the bare ID.
                GlobalOptionGroupID += goodID.ToString("000000");
            }

            public _OptionGroup()
            { }

            public override string ToString()
            {
                string tmp = "";
                // Every group is written with local scope, whichever constructor built it.
                tmp += "<OptionGroup type=\"" + type + "\" scope =\"local\">";

                // The variants' options point at this value through refLocalOptionGroupId.
                tmp += "<LocalOptionGroupID>" + GlobalOptionGroupID + "</LocalOptionGroupID>";

                tmp += "<OptionGroupName>";
                foreach (KeyValuePair<string, string> item in OptionGroupName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</OptionGroupName>";

                // Options are written here as bare name elements, without the scope and reference
                // attributes that _Option.ToString adds.
                foreach (_Option opt in Options)
                {
                    tmp += "<Option>";
                    tmp += "<OptionName>";
                    {
                        foreach (KeyValuePair<string, string> item in opt.OptionName)
                        {
                            tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                        }
                        tmp += "</OptionName>";
                    }
                    tmp += "</Option>";
                }


                tmp += "</OptionGroup>";

                return tmp;
            }
        }
        public class _Options : List<_Option>, ICatalogItemList
        {
            /// <summary>
            /// Its rows carry ProductVariantId and LocalOptionId columns and no name column, so the
            /// _Option items it builds keep empty names.
            /// </summary>
            public void Fill()
            {
                string query = "";

                // The SQL text is the option word, the Lot value and the good ID joined, for
                // example 'option1' + lot + '42'.
                if (!string.IsNullOrEmpty(ObviZa.option1))
                    query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option1' + Lot + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);

                if (!string.IsNullOrEmpty(ObviZa.option2))
                    query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option2' + SerialNo + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);

                if (!string.IsNullOrEmpty(ObviZa.option3))
                    query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option3' + Location + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);
                // When no options are set, a query that matches no rows is used so the result set
                // still exists.
                if (string.IsNullOrEmpty(query))
                    query = "SELECT NULL AS ProductVariantId, NULL AS LocalOptionGroupId FROM Store WHERE ID = -2";


                DataSet ds = db.ExecuteDataset(query);

                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _Option(row));
                }
            }

            /// <summary>
            /// Catalog-wide form: distinct values of the chosen column across all synced goods with
            /// stock, used by _OptionGroup(row).
            /// </summary>
            public void Fill(string optionGroupID)
            {
                string q = "";

                // The cases must match the literal IDs selected in _OptionGroups; any other ID
                // leaves q empty.
                switch (optionGroupID)
                {
                    case "1000111":
                        if (!string.IsNullOrEmpty(ObviZa.option1))
                            q = AddQuery(q, " SELECT DISTINCT Lot AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);
                        break;
                    case "1000112":
                        if (!string.IsNullOrEmpty(ObviZa.option2))
                            q = AddQuery(q, " SELECT DISTINCT SerialNo AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);
                        break;
                    case "1000113":
                        if (!string.IsNullOrEmpty(ObviZa.option3))
                            q = AddQuery(q, " SELECT DISTINCT Location AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + ObviZa.GroupFilter);
                        break;
                }

                // When the group ID is unknown or its option is not set, q is empty and an empty
                // command reaches ExecuteDataset.
                DataSet ds = db.ExecuteDataset(q);


                // Each distinct value becomes one option that refers to the bare group ID.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    _Option opt = new _Option(row);
                    opt.refGlobalOptionGroupId = optionGroupID;
                    this.Add(opt);
                }
            }

            /// <summary>
            /// Same lookup limited to one good, used by _OptionGroup(row, goodID).
            /// </summary>
            public void Fill(string optionGroupID, int goodID)
            {
                string q = "";

                // Called here only with IDs of groups that exist because their option is set, so
                // on this path q holds a query.
                switch (optionGroupID)
                {
                    case "1000111":
                        if (!string.IsNullOrEmpty(ObviZa.option1))
                            q = AddQuery(q, " SELECT DISTINCT Lot AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.Id = " + goodID);
                        break;
                    case "1000112":
                        if (!string.IsNullOrEmpty(ObviZa.option2))
                            q = AddQuery(q, " SELECT DISTINCT SerialNo AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.Id = " + goodID);
                        break;
                    case "1000113":
                        if (!string.IsNullOrEmpty(ObviZa.option3))
                            q = AddQuery(q, " SELECT DISTINCT Location AS name FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.Id = " + goodID);
                        break;
                }

                DataSet ds = db.ExecuteDataset(q);


                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    _Option opt = new _Option(row);
                    // Example: group "1000112" and good 42 give "1000112000042", the group's final
                    // ID and the reference the variant options use.
                    opt.refGlobalOptionGroupId = optionGroupID + goodID.ToString("000000");
                    this.Add(opt);
                }

                
            }
            /// <summary>
            /// Used for variant options; the wrapper is ProductVariantOptions.
            /// </summary>
            public override string ToString()
            {

                string tmp = "";
                tmp += "<ProductVariantOptions>";
                foreach (_Option item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</ProductVariantOptions>";

                return tmp;
            }
        }
        public class _Option : CatalogItemBase
        {
            /// <summary>
            /// Filled from the name column, or by the variant constructor for lot, serial and
            /// location values.
            /// </summary>
            public DString OptionName;
            public string scope;
            /// <summary>
            /// Written as the refLocalOptionGroupId attribute.
            /// </summary>
            public string refGlobalOptionGroupId;

            /// <summary>
            /// Row form; the name column holds a distinct lot, serial or location value.
            /// </summary>
            public _Option(DataRow row)
                : base(row)
            {
                OptionName = new DString();
                // "local" for every option built from a row.
                scope = "local";
                if (row.Table.Columns.Contains("name"))
                    this.OptionName.Add(cultureName, row["name"].ToString());
            }

            /// <summary>
            /// Creates OptionName so _ProductVariant can add a name at once; scope and reference
            /// are set by the caller.
            /// </summary>
            public _Option()
            {
                OptionName = new DString();
            }

            public override string ToString()
            {
                string tmp = "";


                // The attribute is named refLocalOptionGroupId while the field is
                // refGlobalOptionGroupId.
                tmp += "<Option scope=\"" + scope + "\" refLocalOptionGroupId=\"" + refGlobalOptionGroupId + "\">";

                tmp += "<OptionName>";
                foreach (KeyValuePair<string, string> item in this.OptionName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</OptionName>";

                tmp += "</Option>";

                return tmp;
            }
        }



        // ---------------------------------- Attributes ----------------------------------
        public class _Attributes : List<_Attribute>, ICatalogItemList
        {
            public void Fill()
            {
                // Declares the Barcode attribute once. The row is read from Goods with ID 1, so a
                // database without that good sends no attribute definitions.
                string q = "SELECT DISTINCT 'Barcode' AS AttributeCode, 'Barcode' AS Code, 'Баркод' AS name FROM Goods WHERE ID = 1";
                // DISTINCT over constant columns leaves at most one row, so at most one attribute
                // is declared.
                DataSet ds = db.ExecuteDataset(q);

                // Each row becomes an _Attribute with fixed flags.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _Attribute(row));
                }
            }

            /// <summary>
            /// Wraps the definitions in one Attributes element.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<Attributes>";
                foreach (_Attribute item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</Attributes>";

                return tmp;
            }
        }
        public class _Attribute : CatalogItemBase
        {
            /// <summary>
            /// "Barcode" from the alias; the Code column has no field and is ignored.
            /// </summary>
            public string AttributeCode;
            /// <summary>
            /// Filled from the name column and copied into all four languages.
            /// </summary>
            public DString AttributeName;
            public DString AttributeUnit;

            public string AttributeType;
            public string AttributeValidator;
            public string AttributeApplyToAllProducts;
            public string AttributeShowAfterDescription;
            public string AttributeShowInTab;

            public string AttributeIsSearchable;
            public string AttributeIsComparable;
            public string AttributeIsFilterable;
            public string AttributeFilterWidget;
            public string AttributeFilterWidgetHideIrrelevant;
            public string AttributeFilterWidgetShowCounts;


            /// <summary>
            /// The flags are set here and not read from the row.
            /// </summary>
            public _Attribute(DataRow row)
                : base(row)
            {
                AttributeName = new DString();
                AttributeUnit = new DString();

                AttributeType = "text";
                AttributeApplyToAllProducts = "false";

                AttributeShowAfterDescription = "true";
                AttributeShowInTab = "true";

                AttributeIsSearchable = "true";
                AttributeIsComparable = "true";
                AttributeIsFilterable = "true";
                AttributeFilterWidget = "text";

                // The literal name from the query, copied into every empty language.
                if (row.Table.Columns.Contains("name"))
                {
                    this.AttributeName.Add(cultureName, row["name"].ToString());
                }
            }

            public _Attribute()
            { }

            /// <summary>
            /// Flags are written as the text set in the constructor.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";

                tmp += "<Attribute>";

                tmp += "<AttributeCode>" + AttributeCode + "</AttributeCode>";

                tmp += "<AttributeType>" + AttributeType + "</AttributeType>";
                tmp += "<AttributeApplyToAllProducts>" + AttributeApplyToAllProducts + "</AttributeApplyToAllProducts>";

                tmp += "<AttributeShowAfterDescription>" + AttributeShowAfterDescription + "</AttributeShowAfterDescription>";
                tmp += "<AttributeShowInTab>" + AttributeShowInTab + "</AttributeShowInTab>";

                tmp += "<AttributeIsSearchable>" + AttributeIsSearchable + "</AttributeIsSearchable>";
                tmp += "<AttributeIsComparable>" + AttributeIsComparable + "</AttributeIsComparable>";
                tmp += "<AttributeIsFilterable>" + AttributeIsFilterable + "</AttributeIsFilterable>";
                tmp += "<AttributeFilterWidget>" + AttributeFilterWidget + "</AttributeFilterWidget>";

                tmp += "<AttributeName>";
                foreach (KeyValuePair<string, string> item in this.AttributeName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</AttributeName>";

                tmp += "</Attribute>";

                return tmp;
            }
        }



        // ---------------------------------- ProductClasses ----------------------------------
        public class _ProductClasses : List<_ProductClass>, ICatalogItemList
        {
            public void Fill()
            {
                // Product classes are the distinct non-blank Catalog2 values of the synced goods,
                // and each value is used as both ID and name.
                string q = "SELECT DISTINCT [Catalog2] AS ProductClassID, [Catalog2] AS name " +
                    "FROM Goods " +
                    "WHERE [Catalog2] NOT IN ('',' ') AND LEN(Catalog2)>0 AND Goods.GroupID in " + ObviZa.GroupFilter;
                // Only goods in the synced groups supply class values.
                DataSet ds = db.ExecuteDataset(q);

                // Each distinct Catalog2 value becomes one class.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _ProductClass(row));
                }
            }

            public override string ToString()
            {
                string tmp = "";
                tmp += "<ProductClasses>";
                foreach (_ProductClass item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</ProductClasses>";

                return tmp;
            }
        }
        public class _ProductClass : CatalogItemBase
        {
            /// <summary>
            /// The Catalog2 text, set by base(row) from the alias.
            /// </summary>
            public string ProductClassID;
            public DString ProductClassName;

            public _ProductClass(DataRow row)
                : base(row)
            {
                ProductClassName = new DString();

                // The same Catalog2 text as the ID, under every language.
                if (row.Table.Columns.Contains("name"))
                    this.ProductClassName.Add(cultureName, row["name"].ToString());
            }

            public _ProductClass()
            { }

            /// <summary>
            /// One ProductClass element with its ID and per-language name.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<ProductClass>";

                tmp += "<ProductClassID>" + ProductClassID + "</ProductClassID>";

                tmp += "<ProductClassName>";
                foreach (KeyValuePair<string, string> item in ProductClassName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</ProductClassName>";

                tmp += "</ProductClass>";

                return tmp;
            }
        }



        // ---------------------------------- Brands ----------------------------------
        public class _Brands : List<_Brand>, ICatalogItemList
        {
            public void Fill()
            {
                // The brand column is chosen by the GoodsIDField setting. Brand ID and name are
                // the same text, which matches the BrandID that products send from Catalog1.
                string q = "SELECT DISTINCT " + goodsIDField.ToString() + " AS name " +
                    "FROM Goods " +
                    "WHERE " + goodsIDField.ToString() + " NOT IN ('',' ') AND LEN(" + goodsIDField.ToString() + ")>0 AND Goods.GroupID in " + ObviZa.GroupFilter;

                DataSet ds = db.ExecuteDataset(q);

                // Each distinct value becomes one brand whose ID and name are that text.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _Brand(row));
                }
            }

            /// <summary>
            /// boolOption0 picks the wrapper, Brands when off and Manufacturers when on; _Brand
            /// picks its inner element with the same flag.
            /// </summary>
            public override string ToString()
            {
                if (!ObviZa.boolOption0)
                {
                    string tmp = "";
                    tmp += "<Brands>";
                    foreach (_Brand item in this)
                    {
                        tmp += item.ToString();
                    }
                    tmp += "</Brands>";

                    return tmp;
                }
                else
                {
                    string tmp = "";
                    tmp += "<Manufacturers>";
                    foreach (_Brand item in this)
                    {
                        tmp += item.ToString();
                    }
                    tmp += "</Manufacturers>";

                    return tmp;
                }
            }
        }
        public class _Brand : CatalogItemBase
        {
            /// <summary>
            /// The text of the brand column, taken from the name alias.
            /// </summary>
            public string BrandID;
            public string BrandWebsite;
            public DString BrandName;
            public DString BrandDescription;

            public string CustomUrls;

            /// <summary>
            /// base(row) sets nothing here, because the only column is name and no field has that
            /// name.
            /// </summary>
            public _Brand(DataRow row)
                : base(row)
            {
                BrandName = new DString();
                BrandDescription = new DString();
                if (row.Table.Columns.Contains("name"))
                {
                    // ID and name are the same column text.
                    this.BrandID = row["name"].ToString();
                    this.BrandName.Add(cultureName, row["name"].ToString());
                }
            }

            public _Brand()
            { }

            /// <summary>
            /// Element names follow boolOption0, like the wrapper in _Brands.
            /// </summary>
            public override string ToString()
            {
                if (!ObviZa.boolOption0)
                {
                    string tmp = "";
                    tmp += "<Brand>";

                    tmp += "<BrandID>" + BrandID + "</BrandID>";

                    tmp += "<BrandName>";
                    foreach (KeyValuePair<string, string> item in this.BrandName)
                    {
                        tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                    }
                    tmp += "</BrandName>";

                    tmp += "</Brand>";

                    return tmp;
                }
                else
                {
                    string tmp = "";
                    tmp += "<Manufacturer>";

                    tmp += "<ManufacturerID>" + BrandID + "</ManufacturerID>";

                    tmp += "<ManufacturerName>";
                    foreach (KeyValuePair<string, string> item in this.BrandName)
                    {
                        tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                    }
                    tmp += "</ManufacturerName>";

                    tmp += "</Manufacturer>";

                    return tmp;
                }
            }
        }



        // ---------------------------------- Categories ----------------------------------
        public class _Categories : List<_Category>, ICatalogItemList
        {
            public void Fill()
            {
                // The parent is the group whose code has the last three characters removed. Groups
                // with codes of two characters or less are left out. Any product with Catalog2 =
                // 'top' marks its group with [top]; TOP 1 keeps the subquery to one row when more
                // than one such product exists.
                string q = "SELECT b.ID AS CategoryID, " +
                    "(SELECT a.ID FROM GoodsGroups a WHERE a.Code = Left(b.Code, LEN(b.Code) - 3) AND a.Code <> b.Code and LEN(b.Code) > 2) AS CategoryParentID, " +
                    "b.Name AS name, " +
                    "(SELECT TOP 1 '1' FROM goods WHERE b.Id = goods.GroupId  AND Catalog2 = 'top') AS [top] " +
                    "FROM GoodsGroups b " +
                    "WHERE LEN(b.Code)> 2  AND b.ID in " + ObviZa.GroupFilter;

                // One row per synced group with a code longer than two characters.
                DataSet ds = db.ExecuteDataset(q);

                // Each row becomes a _Category that reads its branch from groupCode.
                foreach (DataRow row in ds.Tables[0].Rows)
                {
                    this.Add(new _Category(row));
                }
            }

            /// <summary>
            /// Wraps all categories in one Categories element.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<Categories>";
                foreach (_Category item in this)
                {
                    tmp += item.ToString();
                }
                tmp += "</Categories>";

                return tmp;
            }
        }
        public class _Category : CatalogItemBase
        {
            /// <summary>
            /// The group ID from b.ID, matched by products through their CategoryId.
            /// </summary>
            public string CategoryID;
            /// <summary>
            /// The subquery returns NULL for a group with no parent in GoodsGroups, so the field
            /// stays null and an empty CategoryParentID element is written.
            /// </summary>
            public string CategoryParentID;
            /// <summary>
            /// The group name, copied into all four languages.
            /// </summary>
            public DString CategoryName;
            public DString CategoryDescription;
            /// <summary>
            /// The ancestor path plus the group's own name, joined with "|".
            /// </summary>
            public DString CategoryBranch;
            public string CategorySort;

            public string CustomUrls;

            public _Category(DataRow row)
                : base(row)
            {
                CategoryName = new DString();
                CategoryDescription = new DString();
                CategoryBranch = new DString();

                // The group name under cultureName, copied into the empty languages.
                if (row.Table.Columns.Contains("name"))
                    this.CategoryName.Add(cultureName, row["name"].ToString());
                // Throws when the category ID is missing from groupCode. Both use GroupFilter, so
                // they hold the same IDs. A top-level group's branch is its own name; otherwise it
                // is the ancestor path, "|" and the name.
                if (String.IsNullOrEmpty(groupCode[Convert.ToInt32(CategoryID)][7]))
                    CategoryBranch.Add(cultureName, groupCode[Convert.ToInt32(CategoryID)][6]);
                else
                CategoryBranch.Add(cultureName, groupCode[Convert.ToInt32(CategoryID)][7] + "|" + groupCode[Convert.ToInt32(CategoryID)][6]);
            }

            public _Category()
            { }

            /// <summary>
            /// Also used inside each product, so a category appears once per product in addition to
            /// its place in Categories.
            /// </summary>
            public override string ToString()
            {
                string tmp = "";
                tmp += "<Category>";

                tmp += "<CategoryID>" + CategoryID + "</CategoryID>";
                tmp += "<CategoryParentID>" + CategoryParentID + "</CategoryParentID>";

                tmp += "<CategoryName>";
                foreach (KeyValuePair<string, string> item in this.CategoryName)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</CategoryName>";

                tmp += "<CategoryBranch>";
                // Each language holds the same path, for example "Food|Dairy|Milk".
                foreach (KeyValuePair<string, string> item in this.CategoryBranch)
                {
                    tmp += "<" + item.Key + ">" + item.Value + "</" + item.Key + ">";
                }
                tmp += "</CategoryBranch>";

                tmp += "</Category>";

                return tmp;
            }
        }



        // ---------------------------------- Interfaces ----------------------------------
        private static string Escape(string text)
        {
            // The second Replace swaps the double-quote character for itself and has no effect.
            // Only single quotes are changed.
            return text.Replace("'", "\\'").Replace('"', '"');
        }

        /// <summary>
        /// Language-keyed text that always holds EN, BG, RU and RO.
        /// </summary>
        public class DString : Dictionary<string, string>
        {
            /// <summary>
            /// Starts with four empty entries; Add keeps them, and adds a fifth key only when
            /// called with some other key.
            /// </summary>
            public DString()
            {
                this.Add("EN", "");
                this.Add("BG", "");
                this.Add("RU", "");
                this.Add("RO", "");
            }

            /// <summary>
            /// Setting one language also fills every language that is still empty, so the feed
            /// never carries an empty translation. Example: Add("BG", "Хляб") on a new DString sets
            /// all four keys to "Хляб".
            /// </summary>
            public new void Add(string key, string value)
            {
                // Removing first lets Add overwrite a key that already exists, where the base Add
                // alone would throw. Add hides the base method with new, so a call through a
                // Dictionary reference skips the filling below.
                if (this.ContainsKey(key))
                {
                    this.Remove(key);
                }
                base.Add(key, value);

                // The keys are copied to an array because changing a value while enumerating Keys
                // would make the enumerator throw.
                string[] keys = new string[this.Keys.Count];
                this.Keys.CopyTo(keys, 0);

                // Only still-empty entries are filled, so earlier text wins: Add("EN", "Bread")
                // then Add("BG", "Хляб") leaves EN, RU and RO as "Bread" and BG as "Хляб".
                foreach (string item in keys)
                    if (this[item] == "")
                        this[item] = value;
            }
        }


        /// <summary>
        /// Each list class implements this parameterless Fill; the interface is private to ObviZa.
        /// </summary>
        private interface ICatalogItemList
        {
            void Fill();
        }
    }
}
