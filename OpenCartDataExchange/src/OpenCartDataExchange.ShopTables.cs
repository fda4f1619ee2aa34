/*
 * Holds in-memory records for shop tables such as orders, customers, products, options, categories
 * and manufacturers, and gives each record a List subclass to act as its collection. Catalog types
 * derive from CatalogItemBase and pass a System.Data.DataRow to the base constructor, then adjust
 * some values themselves: composite option ids, a fallback special price and per-language names.
 * Description types build an ItemDescriptions from their name and fill the entry for the current
 * language, which is found through langList and langDict by langID. Category and product
 * descriptions also append SeoWord entries to the shared seowords list. Product option values
 * search the shared catalog's products and option values, so those lists should be filled before
 * option value rows are built; otherwise the lookups fail and are logged.
 */
using System;
using System.Collections.Generic;
using JalreTia;
using JalreTia.Managers;

namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : DeviceServer
    {
        /// <summary>
        /// One line item of an order, tied to its order by order_id and to the catalog by
        /// product_id; quantity is a double, so fractional amounts pass through as they are.
        /// </summary>
        public class Order_Product
        {
            public int order_product_id;
            public int order_id;
            public int product_id;
            public String name;
            public String model;
            public double quantity;
            public double price;
            public double total;
            public double tax;
            public int reward;
        }

        /// <summary>
        /// Plain collection of order lines with no extra behaviour.
        /// </summary>
        public class Order_Products : List<Order_Product>
        {
        }

        /// <summary>
        /// Order header with separate payment and shipping address blocks; dates are kept as
        /// strings, as they were received, not parsed.
        /// </summary>
        public class Order
        {
            public int order_id;
            public int invoice_no;
            public String invoice_prefix;
            public int store_id;
            public String store_name;
            public String store_url;
            public int customer_id;
            public int customer_group_id;
            public String firstname;
            public String lastname;
            public String email;
            public String telephone;
            public String fax;
            public String payment_firstname;
            public String payment_lastname;
            public String payment_company;
            public String payment_company_id;
            public String payment_tax_id;
            public String payment_address_1;
            public String payment_address_2;
            public String payment_city;
            public String payment_postcode;
            public String payment_country;
            public int paymant_country_id;
            public String payment_zone;
            public int payment_zone_id;
            public String payment_address_format;
            public String payment_method;
            public String payment_code;
            public String shipping_firstname;
            public String shipping_lastname;
            public String shipping_company;
            public String shipping_company_id;
            public String shipping_tax_id;
            public String shipping_address_1;
            public String shipping_address_2;
            public String shipping_city;
            public String shipping_postcode;
            public String shipping_country;
            public int shipping_country_id;
            public String shipping_zone;
            public int shipping_zone_id;
            public String shipping_address_format;
            public String shipping_method;
            public String shipping_code;
            public String comment;
            public double total;
            public int order_status_id;
            public int affiliate_id;
            public double comission;
            public int currency_id;
            public String currency_code;
            public double currency_value;
            public String ip;
            public String forwarded_ip;
            public String user_agent;
            public String accept_language;
            public string date_added;
            public string date_modified;
            /// <summary>
            /// Takes the enclosing class's langID when each Order is created, so changing langID
            /// later does not alter orders that already exist.
            /// </summary>
            public int language_id = langID;
        }

        /// <summary>
        /// Collection of orders that can also produce string id lists from its members.
        /// </summary>
        public class Orders : List<Order>
        {
            /// <summary>
            /// Shared by both id methods; each call replaces it with a new list, so a list returned
            /// earlier is not changed by a later call.
            /// </summary>
            private List<String> id_list;

            public List<String> order_id_list()
            {
                // The list always begins with "0", so even an empty Orders yields one element;
                // orders with ids 5 and 7 give ["0", "5", "7"].
                id_list = new List<string> { "0" };
                for (int i = 0; i < Count; i++)
                {
                    id_list.Add(this[i].order_id.ToString());
                }
                return id_list;
            }

            public List<String> customer_id_list()
            {
                // Same layout as order_id_list, with a leading "0" and then one entry per order in
                // list order; a customer with several orders appears once for each order.
                id_list = new List<string> { "0" };
                for (int i = 0; i < Count; i++)
                {
                    id_list.Add(this[i].customer_id.ToString());
                }
                return id_list;
            }
        }

        /// <summary>
        /// Customer group row; the row constructor leaves filling to CatalogItemBase, and the
        /// parameterless one keeps every field at zero.
        /// </summary>
        public class Customer_Group : CatalogItemBase
        {
            public int customer_group_id;
            public int approval;
            public int company_id_display;
            public int company_id_required;
            public int tax_id_display;
            public int tax_id_requred;
            public int sort_order;

            public Customer_Group(System.Data.DataRow row)
                : base(row) { }

            public Customer_Group() { }
        }

        public class Customer_Groups : List<Customer_Group>
        {
        }

        /// <summary>
        /// Customer group name and description, with per-language names held in descriptions.
        /// </summary>
        public class Customer_Group_Description : CatalogItemBase
        {
            public int customer_group_id;
            public string name;
            public string description;
            public ItemDescriptions descriptions;
            public int language_id = langID;

            public Customer_Group_Description(System.Data.DataRow row)
                : base(row)
            {
                // Built from name, so name must already be set by the base constructor by this
                // point for the seed to carry a value.
                descriptions = new ItemDescriptions(name);
                try
                {
                    // Fills the name only for the current language, picked by langID through
                    // langList and then langDict, and only where that entry is still empty, so an
                    // existing translation is kept.
                    if (string.IsNullOrEmpty(descriptions.descriptionDict[langDict[langList[langID]]].name))
                        descriptions.descriptionDict[langDict[langList[langID]]].name = name;
                }
                catch (Exception)
                {
                    // A failed lookup, such as a langID with no matching langList or langDict
                    // entry, is logged with the language id instead of aborting construction;
                    // descriptions stays as built.
                    Logger.RegisterMessage(this, langID.ToString("0") + ":OpenCart language list is corrupted! \r\nCheck Security Code or Repair Opencart database, please...");
                }
            }

            public Customer_Group_Description() { }
        }

        public class Customer_Group_Descriptions : List<Customer_Group_Description>
        {
        }

        public class Customer
        {
            public int customer_id;
            public int store_id;
            public String firstname;
            public String lastname;
            public String email;
            public String telephone;
            public String fax;
            public String password;
            public String salt;
            public String cart;
            public String wishlist;
            public int newsletter;
            public int address_id;
            public int customer_group_id;
            public String ip;
            public int status;
            public int approved;
            public String token;
            public string date_added;
        }

        public class Customers : List<Customer>
        {
        }

        /// <summary>
        /// Special price for a product and customer group, valid between date_start and date_end.
        /// </summary>
        public class Product_Special : CatalogItemBase
        {
            public int product_special_id;
            public int product_id;
            public int customer_group_id;
            public int priority;
            public double price;
            public DateTime date_start;
            public DateTime date_end;

            public Product_Special(System.Data.DataRow row)
                : base(row)
            {
                // A zero price after the base constructor means no special price was given, so the
                // row's "retail" column is used instead; the row must contain that column and it
                // must convert to a double.
                if (price == 0)
                    price = Convert.ToDouble(row["retail"]);
            }

            public Product_Special() { }

        }

        public class Product_Specials : List<Product_Special>
        {
        }

        public class Address
        {
            public int address_id;
            public int customer_id;
            public String firstname;
            public String lastname;
            public String company;
            public String company_id;
            public String tax_id;
            public String address_1;
            public String address_2;
            public String city;
            public string postcode;
            public int country_id;
            public int zone_id;
        }

        public class Addresses : List<Address>
        {
        }

        /// <summary>
        /// One selectable value of a product option; the defaults ("+" prefixes, subtract 1) apply
        /// to any field the row does not supply.
        /// </summary>
        public class Product_Option_Value : CatalogItemBase
        {
            public int product_option_value_id = 0;
            public int product_option_id = 0;
            public int product_id = 0;
            public int option_id = 0;
            public int option_value_id = 0;
            public String option_value = "";
            public int quantity = 0;
            public int subtract = 1;
            public double price = 0;
            public String price_prefix = "+";
            public int points = 0;
            public String points_prefix = "+";
            public double weight = 0;
            public String weight_prefix = "+";

            public String sqlExt = "";
            public String name = "";

            public Product_Option_Value(System.Data.DataRow row)
                : base(row)
            {
                try
                {
                    // If product_id matches a product already in the shared catalog, the option
                    // value's price is reset to zero, so it adds nothing on top of the product
                    // price.
                    Product product = catalog.products.Find(item => item.product_id == product_id);
                    if (product != null)
                    {
                        price = 0;
                    }
                    // Builds the id by writing GoodID and then LotOrder padded to five digits and
                    // parsing the text back: GoodID 12 and LotOrder 3 give "12" + "00003" =
                    // 1200003. A GoodID above 21474 makes the text exceed Int32, Convert throws,
                    // and the catch logs the error.
                    option_value_id = Convert.ToInt32(Convert.ToInt32(row["GoodID"]).ToString("0") + Convert.ToInt32(row["LotOrder"]).ToString("00000"));
                    // Copies sqlExt and name from the catalog option value whose name equals
                    // option_value; if none matches, Find returns null, the member access throws,
                    // and the catch runs.
                    sqlExt = catalog.option_values.Find(item => item.name == option_value).sqlExt;
                    name = catalog.option_values.Find(item => item.name == option_value).name;
                    // Uses the same composite formula as option_value_id, but it is assigned after
                    // the catalog lookups, so a failed lookup leaves it at 0 while option_value_id
                    // is already set.
                    product_option_value_id = Convert.ToInt32(Convert.ToInt32(row["GoodID"]).ToString("0") + Convert.ToInt32(row["LotOrder"]).ToString("00000"));
                }
                catch (Exception e)
                {
                    // Every failure in the block is logged with the product id and the exception
                    // message; the object is still created with whatever fields were set before
                    // the failure.
                    Logger.RegisterMessage(this, "Product ID:" + product_id + " Exception message:" + e.Message);
                }
            }

            public Product_Option_Value() { }
        }

        public class Product_Option_Values : List<Product_Option_Value>
        {
        }

        /// <summary>
        /// Links a product to an option; required defaults to 1.
        /// </summary>
        public class Product_Option : CatalogItemBase
        {
            public int product_option_id = 0;
            public int product_id = 0;
            public int option_id = 0;
            public String option_value = "";
            public int required = 1;

            public Product_Option(System.Data.DataRow row)
                : base(row) { }

            public Product_Option() { }
        }

        public class Product_Options : List<Product_Option>
        {
        }

        /// <summary>
        /// Option value name, with per-language names held in descriptions.
        /// </summary>
        public class Option_Value_Description : CatalogItemBase
        {
            public ItemDescriptions descriptions;
            public int option_value_id = 0;
            public int language_id = langID;
            public int option_id = 0;
            public int product_id = 0;
            public String name = "";

            public Option_Value_Description(System.Data.DataRow row)
                : base(row)
            {
                descriptions = new ItemDescriptions(name);
                // Unlike the category and option descriptions, this fills every language entry
                // that has an empty name, not just the current one.
                foreach (var description in descriptions.descriptionDict)
                {
                    if (string.IsNullOrEmpty(description.Value.name))
                        description.Value.name = name;
                }
            }

            public Option_Value_Description() { }
        }

        public class Option_Value_Descriptions : List<Option_Value_Description>
        {
        }

        public class Option_Value : CatalogItemBase
        {
            public int option_value_id = 0;
            public int option_id = 0;
            public String image = "";
            public String name = "";
            public String sqlExt = "";
            public int sort_order = 0;

            /// <summary>
            /// Passes the row to the base constructor, then sets option_value_id from GoodID and
            /// LotOrder.
            /// </summary>
            public Option_Value(System.Data.DataRow row)
                : base(row)
            {
                // Same GoodID plus five-digit LotOrder formula as in Product_Option_Value, so the
                // ids of both types match for the same row; there is no catch here, so conversion
                // errors reach the caller.
                option_value_id = Convert.ToInt32(Convert.ToInt32(row["GoodID"]).ToString("0") + Convert.ToInt32(row["LotOrder"]).ToString("00000"));
            }

            public Option_Value() { }

        }

        public class Option_Values : List<Option_Value>
        {
            /// <summary>
            /// Hides List.Add and only forwards to it; calls made through a
            /// List&lt;Option_Value&gt; reference go straight to the base method.
            /// </summary>
            new public void Add(Option_Value item)
            {
                base.Add(item);
            }
        }

        /// <summary>
        /// Option header; type defaults to "select".
        /// </summary>
        public class Option : CatalogItemBase
        {
            public int option_id = 0;
            public string type = "select";
            public int sort_order = 0;

            public Option(System.Data.DataRow row)
                : base(row) { }

            public Option() { }
        }

        public class Options : List<Option>
        {
        }

        /// <summary>
        /// Option name, with per-language names held in descriptions.
        /// </summary>
        public class Option_Description : CatalogItemBase
        {
            public ItemDescriptions descriptions;
            public int option_id = 0;
            public int language_id = langID;
            public String name = "";

            public Option_Description(System.Data.DataRow row)
                : base(row)
            {
                descriptions = new ItemDescriptions(name);
                // Fills only the current language's empty name, as Customer_Group_Description
                // does, but without a try block, so a bad language lookup throws out of the
                // constructor.
                if (string.IsNullOrEmpty(descriptions.descriptionDict[langDict[langList[langID]]].name))
                    descriptions.descriptionDict[langDict[langList[langID]]].name = name;
            }

            public Option_Description() { }

        }


        public class Option_Descriptions : List<Option_Description>
        {
        }

        /// <summary>
        /// Product row in the catalog, plus its category, store and description text and its
        /// per-language descriptions.
        /// </summary>
        public class Product : CatalogItemBase
        {

            #region Data
            public int product_id = 0;
            public String model = "";
            public String sku = "";
            public String upc = "";
            public String ean = "";
            public String jan = "";
            public String isbn = "";
            public String mpn = "";
            public String location = "";
            public int quantity = 0;
            /// <summary>
            /// Default stock status id applied when the source gives none.
            /// </summary>
            public int stock_status_id = 8;
            public String image = "";
            public int manufacturer_id = 0;
            public int shipping = 1;
            public double price = 0;
            public int points = 0;
            public int tax_class_id = 0;
            /// <summary>
            /// The three date defaults are taken when each Product is created, not when it is
            /// saved.
            /// </summary>
            public DateTime date_available = DateTime.Now;
            public double weight = 0;
            public int weight_class_id = 0;
            public double length = 0;
            public double width = 0;
            public double height = 0;
            public int length_class_id = 0;
            public int subtract = 1;
            public int minimum = 0;
            public int sort_order = 0;
            public int status = 1;
            public DateTime date_added = DateTime.Now;
            public DateTime date_modified = DateTime.Now;
            public int viewed = 0;

            public int category_id = 0;
            public int store_id = 0;
            public String description = "";
            #endregion

            /// <summary>
            /// Not set by any constructor here; it must be assigned before FillDescription runs,
            /// since that method reads it.
            /// </summary>
            public ItemDescriptions descriptions;

            /// <summary>
            /// Copies the text of a Product_Description into this product's current-language entry
            /// and records an SEO alias for the product.
            /// </summary>
            public void FillDescription(Product_Description itemDescription)
            {
                // When boolOption2 is true, descriptions are left untouched and only the SEO alias
                // is added.
                if (boolOption2 == false)
                {
                    // Only empty fields are filled, so text already present for this language wins
                    // over itemDescription.
                    if (string.IsNullOrEmpty(descriptions.descriptionDict[langDict[langList[langID]]].description))
                        descriptions.descriptionDict[langDict[langList[langID]]].description = itemDescription.description;
                    if (string.IsNullOrEmpty(descriptions.descriptionDict[langDict[langList[langID]]].name))
                        descriptions.descriptionDict[langDict[langList[langID]]].name = itemDescription.name;
                }
                // Added every time the method is called, regardless of boolOption2. The alias id
                // is 1000000 + product_id (product 42 gives 1000042 and query "product_id=42"),
                // which stays below the 2000000 range used for categories while product ids are
                // under 1000000.
                seowords.Add(new SeoWord()
                {
                    url_alias_id = 1000000 + product_id,
                    keyword = GetLinkRewrite(itemDescription.name),
                    query = "product_id=" + product_id
                });
            }
        }

        public class Products : List<Product>
        {
        }

        /// <summary>
        /// Product text for one language; language_id defaults to langID at creation.
        /// </summary>
        public class Product_Description : CatalogItemBase
        {
            public int product_id = 0;
            public int language_id = langID;
            public String name = "";
            public String description = "";
            public String meta_description = "";
            public String meta_keyword = "";
            public String tag = "";

            public Product_Description(System.Data.DataRow row)
                : base(row) { }

            public Product_Description() { }

        }

        public class Product_Descriptions : List<Product_Description>
        {
        }

        /// <summary>
        /// Category text for one language; besides filling descriptions, the row constructor adds a
        /// SeoWord for the category.
        /// </summary>
        public class Category_Description : CatalogItemBase
        {
            public ItemDescriptions descriptions;
            public int category_id = 0;
            public int language_id = langID;
            public String name = "";
            public String description = "";
            public String meta_description = "";
            public String meta_keyword = "";

            public Category_Description(System.Data.DataRow row)
                : base(row)
            {
                // Seeds descriptions from name, which must already be set by the base constructor
                // by this point.
                descriptions = new ItemDescriptions(name);
                try
                {
                    if (string.IsNullOrEmpty(descriptions.descriptionDict[langDict[langList[langID]]].name))
                        descriptions.descriptionDict[langDict[langList[langID]]].name = name;
                    // The category alias id is 2000000 + category_id (category 7 gives 2000007 and
                    // query "category_id=7"); if the language lookup above throws, no SeoWord is
                    // added for this category.
                    seowords.Add(new SeoWord() { url_alias_id = 2000000 + category_id, keyword = GetLinkRewrite(name), query = "category_id=" + category_id });
                }
                catch (Exception)
                {
                    // Logs the language id and continues, so the description is still created even
                    // though its name and alias may be missing.
                    Logger.RegisterMessage(this, langID.ToString("0") + "OpenCart language list is corrupted! \r\nCheck Security Code or Repair Opencart database, please...");
                }
            }

            public Category_Description() { }
        }

        public class Category_Descriptions : List<Category_Description>
        {
        }

        public class Category : CatalogItemBase
        {
            public int category_id = 0;
            /// <summary>
            /// The default is the four-letter text "null", not a null reference; Manufacturer's
            /// name and image use the same default.
            /// </summary>
            public String image = "null";
            public int parent_id = 0;
            public int top = 0;
            public int column = 0;
            public int sort_order = 0;
            public int status = 1;
            public System.DateTime date_added = DateTime.Now;
            public System.DateTime date_modified = DateTime.Now;

            public Category(System.Data.DataRow row)
                : base(row) { }

            public Category() { }
        }

        public class Categories : List<Category>
        {
        }

        public class Manufacturer : CatalogItemBase
        {
            public int manufacturer_id = 0;
            public String name = "null";
            public String image = "null";
            public int sort_order = 0;

            public Manufacturer(System.Data.DataRow row)
                : base(row) { }

            public Manufacturer() { }

        }

        public class Manufacturers : List<Manufacturer>
        {
            /// <summary>
            /// Sorts by name and then renumbers all manufacturers 1..Count, replacing any id they
            /// had before.
            /// </summary>
            public void FillAndSort()
            {
                // string.CompareTo uses the current culture's ordering, so the ids given out
                // depend on that culture; a null name makes the comparison throw.
                this.Sort((manufacturer, manufacturer1) => manufacturer.name.CompareTo(manufacturer1.name));
                for (int i = 0; i < Count; i++)
                {
                    // Example: names "Beta", "Alpha" become Alpha = 1, Beta = 2.
                    this[i].manufacturer_id = i + 1;
                }
            }

            /// <summary>
            /// Keeps existing ids and gives each manufacturer with id 0 an id above the current
            /// maximum.
            /// </summary>
            public void FillAndSortByID()
            {
                this.Sort((manufacturer, manufacturer1) => manufacturer.manufacturer_id.CompareTo(manufacturer1.manufacturer_id));
                int maxIndex = 0;
                // After the sort, the last element holds the largest id; an empty list keeps
                // maxIndex at 0, and the loop then does nothing.
                if (Count > 0)
                    maxIndex = this[Count - 1].manufacturer_id;
                for (int i = 0; i < Count; i++)
                {
                    // Example: ids 0, 0, 3, 5 stay in that order after sorting, maxIndex starts at
                    // 5, and the two zeros become 6 and 7.
                    if (this[i].manufacturer_id == 0)
                    {
                        maxIndex++;
                        this[i].manufacturer_id = maxIndex;
                    }
                }
            }
        }

        /// <summary>
        /// Image file name and raw bytes for a product; product_id is kept as text here.
        /// </summary>
        public class ImageInfo
        {
            public String product_id;
            public String image_name;
            public byte[] image_data;
        }

        /// <summary>
        /// Pairs an action with its data: a query text, an ImageInfo, or both.
        /// </summary>
        public class ProductImageActionClass
        {
            public ProductImageAction action;
            public String query;
            public ImageInfo image;
        }

        /// <summary>
        /// Selects which field of ProductImageActionClass applies: query for Query, image for
        /// AddImage.
        /// </summary>
        public enum ProductImageAction
        {
            Query,
            AddImage
        }
    }
}
