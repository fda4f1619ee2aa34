/*
 * Imports a remote web store's catalog into the local warehouse database and runs that import on
 * timers. StartWorking opens the local connection and copies option values into static fields that
 * the nested row classes read. It also makes sure the service goods exist and starts three timers;
 * the get-data timer calls GetDataFromERP. That method reads the store's table prefix and
 * languages, then manufacturers, categories and products, sending base64-encoded SQL through a
 * dbServices client and turning each JSON answer into a DataTable and then into row objects held
 * in the static catalog. Categories become goods groups with generated codes, and products become
 * goods whose local IDs are rewritten to the store's product_id.
 */
namespace OpenCartDataExchange
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using System.Data;
    using JalreTia;
    using JalreTia.Json;
    using JalreTia.Managers;
    using JalreTia.Operations;
    using Telbebex.Common;
    using Telbebex.Data;
    using Telbebex.Setup;
    using Telbebex.Nomenclatures;
    using CommonModule = Telbebex.Common.CommonModule;

    /// <summary>
    /// Device server whose static members (catalog, langID, langDict, textFolder, objectID and the
    /// object group lists) are read by the nested row classes, so every instance in the process
    /// shares them.
    /// </summary>
    public class OpenCartImport : JalreTia.DeviceServer
    {
        /// <summary>
        /// Server type name.
        /// </summary>
        public const string SERVER_TYPE_NAME = "OpenCart Import (MSSQL)"; // Do not customize this string, unless you are VERY sure.
        /// <summary>
        /// Store language used when picking names; it starts at 1 and DetectLangID replaces it when
        /// it finds the store's admin language. Row classes copy it into language_id when they are
        /// constructed, so objects made before detection keep the older value.
        /// </summary>
        public static int langID = 1;
        #region Classes
        /// <summary>
        /// Text for one language of one item; every field starts as an empty string, so a missing
        /// line in the text file leaves that value blank rather than null.
        /// </summary>
        public  class Descriptions
        {
            public Descriptions()
            {

            }
            public string name = "";
            public string description = "";
            public string meta_description = "";
            public string meta_keyword = "";
            
        }
        /// <summary>
        /// Loads per-language names and descriptions from a tab-separated file named after the item
        /// key inside textFolder, keyed by language code from langDict, so DetectLangID must have
        /// filled langDict first.
        /// </summary>
        public class ItemDescriptions
        {
            
            public System.Collections.Generic.Dictionary<string, Descriptions> descriptionDict;
            public ItemDescriptions(string itemKey)
            {
                // One empty entry per store language is created before any file is read, so
                // callers can index by any known language code even when no file exists.
                descriptionDict = new Dictionary<string, Descriptions>();
                var fileName = "";
                foreach (KeyValuePair<int, string> kp in langDict)
                {
                    descriptionDict.Add(kp.Value, new Descriptions());
                }
                // Returns with those blank entries when no text folder is set, the folder is
                // missing or the key is blank; a null key or a null textFolder throws on Trim
                // instead.
                if (string.IsNullOrEmpty(textFolder.Trim()) || !Directory.Exists(textFolder) || string.IsNullOrEmpty(itemKey.Trim())) return;
                fileName = Path.Combine(textFolder, itemKey + ".txt");
                var lines = new[] { "" };
                string fileText ;
                if (File.Exists(fileName))
                {
                    fileText = File.ReadAllText(fileName);
                    // The text is split on line feeds only, so a carriage return stays at the end
                    // of the third field until Trim removes it.
                    lines = fileText.Split('\n');
                    for (int i = 0; i < lines.Length; i++)
                    {
                        // Lines of three characters or fewer are ignored, and the rest need at
                        // least three tab-separated fields: language code, field key and value.
                        // For example, a line "en", tab, "name", tab, "Red shirt" sets the name
                        // for the language whose code is en.
                        if (lines[i].Length > 3)
                        {
                            var element = lines[i].Split('\t');
                            if (element.Length < 3) continue;
                            string langKey = element[0].Trim(), fieldKey = element[1].Trim(), fieldValue = element[2].Trim();
                            // Lines for a language code not in langDict are skipped, and unknown
                            // field keys fall through the switch without effect.
                            if (descriptionDict.ContainsKey(langKey))
                            {
                                switch (fieldKey)
                                {
                                    case "description":
                                        descriptionDict[langKey].description = Escape(fieldValue);
                                        break;
                                    case "metadescription":
                                        descriptionDict[langKey].meta_description = Escape(fieldValue);
                                        break;
                                    case "metakeyword":
                                        descriptionDict[langKey].meta_keyword = Escape(fieldValue);
                                        break;
                                    case "name":
                                        descriptionDict[langKey].name = Escape(fieldValue);
                                        break;
                                }
                            }
                        }
                    }
                }
                else
                {
                    // With no file for the whole key, a key such as "red-xl" is split at each
                    // dash, and only the name field from each part's own file is joined.
                    if (itemKey.Contains("-"))
                    {
                        var multiOption = new List<string>(itemKey.Split('-'));
                        foreach (var item in multiOption)
                        {
                            fileName = Path.Combine(textFolder, item + ".txt");
                            if (File.Exists(fileName))
                            {
                                fileText = File.ReadAllText(fileName);
                                lines = fileText.Split('\n');
                                for (int i = 0; i < lines.Length; i++)
                                {
                                    if (lines[i].Length > 3)
                                    {
                                        var element = lines[i].Split('\t');
                                        if (element.Length < 3) continue;
                                        string langKey = element[0].Trim(), fieldKey = element[1].Trim(), fieldValue = element[2].Trim();
                                        if (descriptionDict.ContainsKey(langKey))
                                        {
                                            switch (fieldKey)
                                            {
                                                case "name":
                                                    // Builds the joined name. If red.txt gives "Red" and
                                                    // xl.txt gives "XL", the name goes from "" to
                                                    // "-Red", is trimmed to "Red", then becomes
                                                    // "Red-XL". The Trim also strips dashes at either
                                                    // end of the joined text, and a part with no file
                                                    // adds nothing.
                                                    descriptionDict[langKey].name += "-" + Escape(fieldValue);
                                                    descriptionDict[langKey].name = descriptionDict[langKey].name.Trim('-');
                                                    break;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

        }
        /// <summary>
        /// Shape of the JSON answer from the dbServices calls. result holds the payload, which
        /// callers turn back into a string and parse again into a DataTable.
        /// </summary>
        public class OCAnswer
        {
            public bool secretStatus;
            public object result;
            public Type type;
            public object resultError;
            /// <summary>
            /// Parses result into the type of obj and stores it in the catalog field named after
            /// that type in lower case; for example, a Manufacturers argument fills
            /// catalog.manufacturers. This works only because each Catalog field name is its list
            /// type's name lower-cased. obj is used only for its type, and result is replaced by
            /// the typed list.
            /// </summary>
            public void SetObject(object obj)
            {
                result = JsonConvert.DeserializeObject(result.ToString(), obj.GetType());
                catalog.GetType().GetField(obj.GetType().Name.ToLower()).SetValue(catalog, result);
            }
        }
        /// <summary>
        /// One list per store table for a single import run. GetDataFromERP replaces the whole
        /// static catalog at the start of each run, so no rows carry over between runs. Field names
        /// must stay equal to the lower-cased list type names for OCAnswer.SetObject to find them.
        /// </summary>
        public class Catalog
        {
            public Manufacturers        manufacturers;
            public Categories           categories;
            public Category_Descriptions category_descriptions;
            public Products             products;                 
            public Product_Descriptions product_descriptions;
            public Options              options;                  
            public Option_Descriptions  option_descriptions;      
            public Option_Values        option_values;     
            public Option_Value_Descriptions option_value_descriptions;
            public Product_Options      product_options;
            public Product_Option_Values product_option_values;       
            public Customers customers;
            public Addresses addresses;
            public Customer_Groups customer_groups;
            public Customer_Group_Descriptions customer_group_descriptions;
            public Orders orders;
            public Order_Products order_products;
            public Order_Options order_options;
            public Order_Statuses order_statuses;
            public Order_Totals order_totals;

            /// <summary>
            /// Every list starts empty rather than null, so Find, FindAll and Count work before any
            /// table has been read.
            /// </summary>
            public Catalog()
            {
                manufacturers               = new Manufacturers();
                categories                  = new Categories();
                category_descriptions       = new Category_Descriptions();
                products                    = new Products();
                product_descriptions        = new Product_Descriptions();
                options                     = new Options();
                option_descriptions         = new Option_Descriptions();
                option_values               = new Option_Values();
                option_value_descriptions   = new Option_Value_Descriptions();
                product_options             = new Product_Options();
                product_option_values       = new Product_Option_Values();
                customers                   = new Customers();
                addresses                   = new Addresses();
                customer_groups             = new Customer_Groups();
                customer_group_descriptions = new Customer_Group_Descriptions();
                orders                      = new Orders();
                order_products              = new Order_Products();
                order_options               = new Order_Options();
                order_statuses              = new Order_Statuses();
                order_totals                = new Order_Totals();
            }
        }

        public class Order_Total
        {
            public int order_total_id;
            public int order_id;
            public string code;
            public string title;
            public string text;
            public double value;
            public int sort_order;
        }
        public class Order_Totals : List<Order_Total> { }

        public class Order_Status
        {
            public int order_status_id;
            public string name;
            /// <summary>
            /// Takes the static langID at the moment the instance is created, not when it is used.
            /// </summary>
            public int language_id = langID;
        }
        public class Order_Statuses : List<Order_Status> { }

        public class Order_Option
        {
            public int order_option_id;
            public int order_id;
            public int order_product_id;
            public int product_option_id;
            public int product_option_value_id;
            public string name;
            public string value;
            public string type;
        }
        public class Order_Options : List<Order_Option> { }

        public class Order_Product
        {
            public int order_product_id;
            public int order_id;
            public int product_id;
            public string name;
            public string model;
            public double quantity;
            public double price;
            public double total;
            public double tax;
            public int reward;
        }
        public class Order_Products : List<Order_Product> { }

        /// <summary>
        /// Flat copy of an order row with separate payment and shipping address blocks; unlike the
        /// CatalogItemBase classes it has no DataRow constructor, so its fields are filled some
        /// other way.
        /// </summary>
        public class Order
        {
            public int order_id;
            public int invoice_no;
            public string invoice_prefix;
            public int store_id;
            public string store_name;
            public string store_url;
            public int customer_id;
            public int customer_group_id;
            public string firstname;
            public string lastname;
            public string email;
            public string telephone;
            public string fax;
            public string payment_firstname;
            public string payment_lastname;
            public string payment_company;
            public string payment_company_id;
            public string payment_tax_id;
            public string payment_address1;
            public string payment_address2;
            public string payment_city;
            public string payment_postcode;
            public string payment_country;
            public int paymant_country_id;
            public string payment_zone;
            public int payment_zone_id;
            public string payment_address_format;
            public string payment_method;
            public string payment_code;
            public string shipping_firstname;
            public string shipping_lastname;
            public string shipping_company;
            public string shipping_company_id;
            public string shipping_tax_id;
            public string shipping_address1;
            public string shipping_address2;
            public string shipping_city;
            public string shipping_postcode;
            public string shipping_country;
            public int shipping_country_id;
            public string shipping_zone;
            public int shipping_zone_id;
            public string shipping_address_format;
            public string shipping_method;
            public string shipping_code;
            public string comment;
            public double total;
            public int order_status_id;
            public int affiliate_id;
            public double comission;
            public int currency_id;
            public string currency_code;
            public double currency_value;
            public string ip;
            public string forwarded_ip;
            public string user_agent;
            public string accept_language;
            public string date_added;
            public string date_modified;
            public int language_id = langID;

        }
        public class Orders : List<Order>
        {
            /// <summary>
            /// Rebuilt on each call, so a list returned earlier is a separate object that later
            /// calls do not change.
            /// </summary>
            List<string> id_list;
            public List<string> order_id_list() 
            {
                id_list = new List<string>();
                // The list always starts with "0", so it is never empty even when there are no
                // orders; with orders 17 and 18 it is "0", "17", "18".
                id_list.Add("0");
                for (int i = 0; i < Count; i++)
                {
                    id_list.Add(this[i].order_id.ToString());
                }
                return id_list;
            }
            public List<string> customer_id_list()
            {
                id_list = new List<string>();
                // Duplicates are kept, so two orders from customer 5 give "0", "5", "5".
                id_list.Add("0");
                for (int i = 0; i < Count; i++)
                {
                    id_list.Add(this[i].customer_id.ToString());
                }
                return id_list;
            }
        }

        public class Customer_Group
        {
            public int customer_group_id;
            public int approval;
            public int company_id_display;
            public int company_id_required;
            public int tax_id_display;
            public int tax_id_requred;
            public int sort_order;
        }
        public class Customer_Groups : List<Customer_Group>{ }

        public class Customer_Group_Description
        {
            public int customer_group_id;
            public string name;
            public string description;
            public int language_id = langID;
        }
        public class Customer_Group_Descriptions : List<Customer_Group_Description>{ }

        public class Customer
        {
            public int customer_id;
            public int store_id;
            public string firstname;
            public string lastname;
            public string email;
            public string telephone;
            public string fax;
            public string password;
            public string salt;
            public string cart;
            public string wishlist;
            public int newsletter;
            public int address_id;
            public int customer_group_id;
            public string ip;
            public int status;
            public int approved;
            public string token;
            public string date_added;
        }
        public class Customers : List<Customer> { }

        public class Address
        {
            public int address_id;
            public int customer_id;
            public string firstname;
            public string lastname;
            public string company;
            public string company_id;
            public string tax_id;
            public string address_1;
            public string address_2;
            public string city;
            public string postcode;
            public int country_id;
            public int zone_id;
        }
        public class Addresses : List<Address> { }

        /// <summary>
        /// Base for the row classes. Its DataRow constructor copies matching columns into public
        /// fields by reflection, so a subclass only has to declare fields named like the store's
        /// columns.
        /// </summary>
        public class CatalogItemBase
        {
            public CatalogItemBase(System.Data.DataRow row)
            {
                // GetFields on the runtime type returns the concrete subclass's public fields,
                // inherited ones included.
                System.Reflection.FieldInfo[] fia = this.GetType().GetFields();
                System.Reflection.FieldInfo fi;
                foreach (System.Reflection.FieldInfo obj in fia)
                {
                    fi = obj;
                    // Columns with no matching field, and fields with no matching column, are
                    // ignored.
                    if (row.Table.Columns.Contains(fi.Name))
                    {
                        // A DBNull value leaves the field unchanged. In C# the subclass field
                        // initializers run before this base constructor, so such fields keep their
                        // declared defaults; for example, a null stock_status_id stays 6.
                        if (!(row[fi.Name] is System.DBNull))
                            switch (fi.FieldType.Name)
                            {
                                case "Int32":
                                    this.GetType().GetField(fi.Name).SetValue(this, Convert.ToInt32(row[fi.Name]));
                                    break;
                                case "String":
                                    this.GetType().GetField(fi.Name).SetValue(this, row[fi.Name].ToString());
                                    break;
                                case "DateTime":
                                    break;
                                case "Double":
                                    this.GetType().GetField(fi.Name).SetValue(this, Convert.ToDouble(row[fi.Name]));
                                    break;
                            }
                    }
                }
            }

            /// <summary>
            /// The parameterless form leaves every field at its initializer, for objects built in
            /// code.
            /// </summary>
            public CatalogItemBase()
            {
            }
        }

        public class Product_Option_Value : CatalogItemBase 
        { 
            /// <summary>
            /// After the base fill, looks up the option value whose name equals option_value in
            /// catalog.option_values, so that list must already hold it. Find returns null when it
            /// does not, and the member access then throws.
            /// </summary>
            public Product_Option_Value(System.Data.DataRow row) : base(row)
            {
                // price is reset to 0 whenever the product is already in catalog.products.
                var product   = OpenCartImport.catalog.products.Find(item => item.product_id == product_id);
                if (product != null)
                {
                    price = 0;
                }
                option_value_id = OpenCartImport.catalog.option_values.Find(item => item.name == option_value).option_value_id;
                sqlExt = OpenCartImport.catalog.option_values.Find(item => item.name == option_value).sqlExt;
                name = OpenCartImport.catalog.option_values.Find(item => item.name == option_value).name;
                // Finds the lowest Store.ID among lots at objectID whose column named by sqlExt
                // equals this value's name, for this product. sqlExt and product_id are inserted
                // into the SQL text as they are, while the name is passed as the ? parameter.
                string queryLine =  "SELECT MIN(Store.ID) FROM Store, Lots WHERE Lots.ID = Store.LotID AND ObjectID = " + 
                                    OpenCartImport.objectID.ToString() + " AND " + sqlExt + " = ? AND GoodID =" + product_id;
                // When object groups are configured, the search spans every object in those
                // groups. objectsGroupsIDList is placed between two zeros, so a value like ",3,5,"
                // gives IN (0,3,5,0).
                if (!string.IsNullOrEmpty(OpenCartImport.objectsGroupsList))
                {
                    queryLine =  "SELECT MIN(Store.ID) FROM Store, Lots" +
                                        "  WHERE Lots.ID = Store.LotID AND ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + objectsGroupsIDList + "0)) AND " + 
                                        sqlExt + " = ? AND GoodID =" + product_id;
                }
                // MIN with no GROUP BY always returns one row, holding DBNull when nothing
                // matched, so Rows[0][0] exists. In that case a synthetic id is made from the list
                // size: with three values already stored, it is 2000004.
                var tmp = GlobalData.WHPro.dbApp.ExecuteDataset(queryLine, name ?? "").Tables[0].Rows[0][0];
                if (tmp is System.DBNull)
                    product_option_value_id = 2000000 + OpenCartImport.catalog.product_option_values.Count + 1;
                else
                    product_option_value_id = Convert.ToInt32(tmp);
            }

            public Product_Option_Value()
            {
            }

            public int product_option_value_id = 0;
            public int product_option_id = 0;
            public int product_id = 0;
            public int option_id = 0;
            public int option_value_id = 0;
            public string option_value = "";
            public int quantity = 0;
            public int subtract = 1;
            public double price = 0;
            public string price_prefix = "+";
            public int points = 0;
            public string points_prefix = "+";
            public double weight = 0;
            public string weight_prefix = "+";
            /// <summary>
            /// Local column expression used only to build the stock lookup above; it is copied from
            /// the matching Option_Value.
            /// </summary>
            public string sqlExt = "";
            public string name = "";
        }
        public class Product_Option_Values : List<Product_Option_Value> { }

        public class Product_Option : CatalogItemBase 
        { 
            public Product_Option(System.Data.DataRow row) : base(row)
            {
            }
            public Product_Option()
            {
            }
            public int product_option_id = 0;
            public int product_id = 0;
            public int option_id = 0;
            public string option_value = "";
            public int required = 1;
        }
        public class Product_Options : List<Product_Option> { }

        public class Option_Value_Description : CatalogItemBase 
        { 
            /// <summary>
            /// Loads per-language text keyed by the option value's own name, then gives that name
            /// to any language whose file supplied none, so every language entry ends up with a
            /// name.
            /// </summary>
            public Option_Value_Description(System.Data.DataRow row) : base(row)
            {
                descriptions = new ItemDescriptions(name);
                foreach (KeyValuePair<string, Descriptions> item in descriptions.descriptionDict)
                {
                    if (string.IsNullOrEmpty(descriptions.descriptionDict[item.Key].name))
                        descriptions.descriptionDict[item.Key].name = name;
                }
            }
            public Option_Value_Description()
            {
            }
            public ItemDescriptions descriptions;
            public int option_value_id = 0;
            public int language_id = OpenCartImport.langID;
            public int option_id = 0;
            public string name = "";
        }
        public class Option_Value_Descriptions : List<Option_Value_Description> { }

        public class Option_Value : CatalogItemBase 
        {   
            public Option_Value(System.Data.DataRow row) : base(row)
            { }
            public Option_Value()
            { }
            public int option_value_id = 0;
            public int option_id = 0;
            public string image = "";
            public string name = "";
            /// <summary>
            /// Read only by Product_Option_Value and Option_Values.Add, which put it into their
            /// stock queries as raw SQL.
            /// </summary>
            public string sqlExt = ""; // for sql filter only, not for operation
            public int sort_order = 0;
        }
        public class Option_Values : List<Option_Value> 
        {
            /// <summary>
            /// Hides List.Add with new, so the id lookup runs only when Add is called through an
            /// Option_Values reference. A call through a List&lt;Option_Value&gt; reference uses
            /// the plain List.Add and leaves option_value_id unchanged.
            /// </summary>
            public new void Add(Option_Value item)
            {
                // Same lowest-Store.ID lookup as in Product_Option_Value but without a GoodID
                // condition, so the id can come from a lot of any good with that value.
                string queryLine = "SELECT MIN(Store.ID) FROM Store, Lots WHERE Lots.ID = Store.LotID AND ObjectID = " + 
                                    OpenCartImport.objectID.ToString() + " AND "  + item.sqlExt + " = ?" ;
                if (!string.IsNullOrEmpty(OpenCartImport.objectsGroupsList)){
                    queryLine = "SELECT MIN(Store.ID) FROM Store, Lots" +
                                        "  WHERE Lots.ID = Store.LotID AND ObjectID IN (SELECT Id FROM Objects WHERE GroupID IN (0" + objectsGroupsIDList + "0)) AND " + 
                                        item.sqlExt + " = ?";
                }
                // With no match, the id becomes 2000000 + Count + 1, counted before the item is
                // added; the first unmatched value in an empty list gets 2000001.
                var tmp = GlobalData.WHPro.dbApp.ExecuteDataset(queryLine, item.name ?? "").Tables[0].Rows[0][0];
                if (tmp is System.DBNull)
                    item.option_value_id = 2000000 + Count + 1;
                else
                    item.option_value_id = Convert.ToInt32(tmp);
                // The item is added only after its id has been set.
                base.Add(item);
            }
        }

        public class Option : CatalogItemBase 
        { 
            public Option(System.Data.DataRow row) : base(row)
            { }
            public Option()
            { }
            public int option_id = 0;
            public string type = "select";
            public int sort_order = 0;
        }
        public class Options : List<Option> { } 

         public class Option_Description : CatalogItemBase 
         {  
            /// <summary>
            /// Gets the language code through langList[langID], which indexes langList by position.
            /// langList begins with a 0 placeholder followed by language ids in query order, so
            /// this picks langID's own language only when the ids run 1, 2, 3 in that order. If the
            /// file gave that language no name, the option's own name is used.
            /// </summary>
            public Option_Description(System.Data.DataRow row) : base(row)
            { 
                descriptions = new ItemDescriptions(name);
                if (string.IsNullOrEmpty(descriptions.descriptionDict[OpenCartImport.langDict[OpenCartImport.langList[OpenCartImport.langID]]].name))
                    descriptions.descriptionDict[OpenCartImport.langDict[OpenCartImport.langList[OpenCartImport.langID]]].name = name;
            }
            public Option_Description()
            {
            }
            public ItemDescriptions descriptions;
            public int option_id = 0;
            public int language_id = OpenCartImport.langID;
            public string name = "";
         }
         public class Option_Descriptions : List<Option_Description> { } 

         public class Product : CatalogItemBase
         {
             public Product(System.Data.DataRow row) : base(row)
             { 
                // Starts empty; SelectGoods later replaces it with this product's description
                // rows.
                productDescriptions = new List<Product_Description>();
             }
             
             public Product()
             {
                
             }
             public ItemDescriptions descriptions;
             public List<Product_Description> productDescriptions;
             public void FillDescription(Product_Description itemDescription)
             {
             }
             public int product_id = 0;
             public string model = "";
             public string sku = "";
             public string upc = "";
             public string ean = "";
             public string jan = "";
             public string isbn = "";
             public string mpn = "";
             public string location = "";
             public int quantity = 0;
             public int stock_status_id = 6;
             public string image = "";
             public int manufacturer_id = 0;
             public int shipping = 1;
             public double price = 0;
             public int points = 0;
             public int tax_class_id = 0;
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
             public int viewed = 0;
             /// <summary>
             /// Group used when product_to_category has no row for the product; SelectGoods copies
             /// it into the good's GroupID.
             /// </summary>
             public int category_id = 1;
             public int store_id = 0;
         }

        public class Products : List<Product> { }

        public class Product_Description : CatalogItemBase 
        { 
           public Product_Description(System.Data.DataRow row) : base(row)
           {
           }
           
           public Product_Description()
           {
           }
            public int product_id = 0;
            public int language_id = OpenCartImport.langID;
            public string name = "";
            public string description = "";
            public string meta_description = "";
            public string meta_keyword = "";
            public string tag = "";
        }
        public class Product_Descriptions : List<Product_Description> { }

        public class Category_Description : CatalogItemBase 
        {   
            public Category_Description(System.Data.DataRow row) : base(row)
            {
            }
            public Category_Description()
            {
            }
            public ItemDescriptions descriptions;
            public int category_id = 0;
            public int language_id = OpenCartImport.langID;
            public string name = "";
            public string description = "";
            public string meta_description = "";
            public string meta_keyword = "";
        }
        public class Category_Descriptions : List<Category_Description> { }

        public class Category : CatalogItemBase 
        { 
            public Category(System.Data.DataRow row) : base(row)
            { }
            public Category()
            { }
            public int category_id = 0;
            public string image = "null";
            public int parent_id = 0;
            public int top = 0;
            public int column = 0;
            public int sort_order = 0;
            public int status = 1;
            public DateTime date_added = DateTime.Now;
            public DateTime date_modified = DateTime.Now;
            /// <summary>
            /// Group code set by NewGroupCode. An empty value means no code has been assigned yet,
            /// which is what SelectCategories and NewGroupCode test for.
            /// </summary>
            public string code = "";
            /// <summary>
            /// After NewGroupCode runs, holds this category's own code followed by the next
            /// three-letter block to hand to a child.
            /// </summary>
            public string lastChildCode = "AAA"; // means AAA+AAA+AAA code of last child
        }
        public class Categories : List<Category> 
        { }

        public class Manufacturer : CatalogItemBase 
        { 
            public Manufacturer(System.Data.DataRow row) : base(row)
            { }
            public Manufacturer()
            { }
            public int manufacturer_id = 0;
            public string name = "null";
            public string image = "null";
            public int sort_order = 0;
        }
        public class Manufacturers : List<Manufacturer>
        {
            /// <summary>
            /// Sorts by name with string.CompareTo, which compares by culture, then renumbers the
            /// ids 1 to n in that order, replacing the ids read from the store. A null name throws
            /// during the sort.
            /// </summary>
            public void FillAndSort()
            {
                Sort(delegate(Manufacturer manufacturer, Manufacturer manufacturer1)
                            {
                                return manufacturer.name.CompareTo(manufacturer1.name);
                            });
                for (int i = 0; i < Count; i++)
                {
                    this[i].manufacturer_id = i + 1;
                }
            }

            /// <summary>
            /// Sorts by id, then gives each manufacturer whose id is 0 a new id above the current
            /// maximum: ids 0, 0, 4, 7 become 8, 9, 4, 7. Zeros sort before positive ids, so the
            /// last element holds the maximum. An empty list is left as it is.
            /// </summary>
            public void FillAndSortByID()
            {
                Sort(delegate(Manufacturer manufacturer, Manufacturer manufacturer1)
                {
                    return manufacturer.manufacturer_id.CompareTo(manufacturer1.manufacturer_id);
                });
                var maxID = 0;
                if (Count > 0) maxID = this[Count - 1].manufacturer_id;
                for (int i = 0; i < Count; i++)
                {
                    if (this[i].manufacturer_id == 0)
                    {
                        maxID++;
                        this[i].manufacturer_id = maxID;
                    }
                }
            }
        }
        #endregion
        #region Attributes

        /// <summary>
        /// Client for the store's web service. ConnectToHost creates it on first use, and
        /// GetDataFromERP sets it to null at the start of each run so that a new one is made.
        /// </summary>
        private dbServices OCDbSrv = null;
        private Telbebex.Data.Database db;
        WarehousePro WHPro;
        WarehouseProOperation operation;
        /// <summary>
        /// Static so the nested row classes can reach it as OpenCartImport.catalog; StartWorking
        /// and GetDataFromERP each replace it.
        /// </summary>
        private static Catalog catalog;
        private string folderToWrite;
        private string folderToWatch;
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Set while a timer handler runs. The import calls Application.DoEvents, which can
        /// dispatch other timer ticks during it, and this flag makes those ticks return at once.
        /// </summary>
        private bool deviceBusy = false;
        private string GroupFilter;
        private string ApplicationExchangeFolder;
        /// <summary>
        /// Filled by DetectLangID with a 0 placeholder followed by each store language id;
        /// Option_Description reads it by position.
        /// </summary>
        public static List<int> langList;
        /// <summary>
        /// Maps store language id to language code. DetectLangID fills it, and ItemDescriptions
        /// creates one entry per language from it.
        /// </summary>
        public static Dictionary<int, string> langDict;
        string usability = "";
        /// <summary>
        /// Reused by every request and overwritten by each answer.
        /// </summary>
        OCAnswer ocAnswer;
        DataTable dt;
        string tablePrefix;
        /// <summary>
        /// Folder of per-item text files, copied from TextFolder in StartWorking for
        /// ItemDescriptions.
        /// </summary>
        public static string textFolder;
        public static bool noOptions;
        public static bool boolOption2;
        /// <summary>
        /// ID of the local object selected from ServerObject in StartWorking; the stock lookups
        /// filter on it.
        /// </summary>
        public static int objectID = 0;
        public static string objectsGroupsIDList;
        /// <summary>
        /// Only whether this is empty matters here: it chooses the group form of the stock queries,
        /// while objectsGroupsIDList supplies the ids.
        /// </summary>
        public static string objectsGroupsList;
        public string totalMessage;
        
        #endregion
        /// <summary>
        /// Initialize a new instance of OpenCartImport class.
        /// </summary>
        public OpenCartImport()
        {
            //Set default values
            this._AutoStart = true; //You need to set this value to true to support AutoStart
            this._Enabled = true;
            this._Interface = true;
            this._ServerId = true; //Do you need ServerID to perform synchronization to this device?
            this._ServerName = true; //Do you need ServerName to perform synchronization to this device?
            this._ServerType = true; //Do you need Server type to perform synchronization to this device?
            this._Started = true; //Do you want to hide or show Started option?
            this._StartTypeGetData = true; //Do you want to hide or show StartTypeGetData option?
            this._TimeToGetData = true; //Do you want to hide or show TimeToGetData option?
            this._GetDataInterval = true;
            this._HTTPAddress = true;
            this._UserPassword = true;
            this._OnlyTimeToGetData = true;
            this._BoolOption3 = true;

            //Set supported synchronization options.
            DocumentTypes = new List<MIOperation>() { MIOperation.Delivery, MIOperation.DeliveryAdvice };
            SupportedInterfaces = new List<Interfaces>() { Interfaces.FileExchange };
            Encoding encUTF8 = Encoding.GetEncoding("utf-8");
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
            // AppWorkingFolder is joined by plain concatenation, so it must end with a path
            // separator for Exchange to land inside it. The folder is created when it is missing.
            ApplicationExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
            if (!Directory.Exists(ApplicationExchangeFolder)) Directory.CreateDirectory(ApplicationExchangeFolder);
        }

        /// <summary>
        /// Initialize the server info objects for any instance of DeviceServer.
        /// </summary>
        public override void Initialize()
        {
            // In this method create new info objects and add them to the device.
            // The interface will change according to the properties of the new objects.
            base.Initialize(); //Implement the base members.

            //Replace the default tooltip message of the Document types option for both languages.
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("DocumentTypesList");
            // ToString returns SERVER_TYPE_NAME, so that constant is the key for these
            // translations. Each key is removed and then added for the ru, bg, en and ro sets, so
            // the labels given here take the place of any text already held under that key.
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("DocumentTypesList");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("DocumentTypesList");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("DocumentTypesList");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("DocumentTypesList", @"Данные для обновления");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("DocumentTypesList", @"Данните за актуализиране");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("DocumentTypesList", @"Data for updating");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("DocumentTypesList", @"Datele pentru actualizarea");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption0");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption0", @"Только обновление");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption0", @"Само актуализация");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption0", @"Update only");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption0", @"Numai actualizare");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption1", @"Скрывать несинхронизированные");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption1", @"Скриване на несинхронизирани стоки");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption1", @"Hide non-synchronized");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption1", @"Ascunde non-sincronizate");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption2");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption2");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption2");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption2");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption2", @"Только количество и цена");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption2", @"Само количество и цена");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption2", @"Quantity and price only");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption2", @"Numai cantitatea și prețul");
            // BoolOption3 is the new-goods-only switch: SelectCategories and SelectGoods then skip
            // IDs already in the local database, and the goods ID rewrite touches only new rows.
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption3");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption3");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption3");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption3");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption3", @"Только новые товары");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption3", @"Само нови стоки");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption3", @"New goods only");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("BoolOption3", @"Numai produse noi");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("Object");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("Object");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("Object");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("Object");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("Object", @"Объект для операции");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("Object", @"Обект за операция");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("Object", @"Object for operation");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("Object", @"Depozit pentru operatiuni");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("ObjectsGroupsList");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("ObjectsGroupsList", @"Группы объектов для склада");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("ObjectsGroupsList", @"Групи от обекти за количества");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("ObjectsGroupsList", @"Object groups for store");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("ObjectsGroupsList", @"Grupe depozite pentru cantitati");
            // StringOption0 holds the table prefix. GetOCParameters overwrites it with the prefix
            // the store reports, and every query in this class puts it in front of table names.
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption0", @"Префикс");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("StringOption0", @"Префикс");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("StringOption0", @"Prefix");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("StringOption0", @"Prefix");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("GoodsIDField");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("GoodsIDField", @"Поле производителя");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("GoodsIDField", @"Поле за производител");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("GoodsIDField", @"Manufacturer field");
            GlobalData.GlobalTranslateManager[ToString()].ro.Add("GoodsIDField", @"Câmp Producator");
        }

        /// <summary>
        /// Starts the device.
        /// </summary>
        public override void StartWorking()
        {
            //Implement the base members.
            base.StartWorking();
            // Copies options into fields; the static ones are read by nested row classes that hold
            // no reference to this instance.
            tablePrefix = StringOption0;
            textFolder = TextFolder;
            boolOption2 = BoolOption2;
            // Request counters and the query list start from zero on each start.
            selectCount = 0;
            queryCount = 0;
            imagesCount = 0;
            queryList = new List<string>();
            ignoreProductID = new List<int>();
            objectsGroupsIDList = this.ObjectsGroupsIDList;
            objectsGroupsList = this.ObjectsGroupsList;
            
            // noOptions is set when none of Option1 to Option3 has text or when DocumentTypesList
            // lacks the localised "Options" entry; this method does not set it back to false.
            if (string.IsNullOrEmpty(Option1 + Option2 + Option3) || !DocumentTypesList.Contains(LocaleString("Options")))
            {
                noOptions = true;
            }

            try
            {
                // A new empty catalog is made even when the device is already started.
                catalog = new Catalog();
              // The setup below runs only when not yet started, so calling this again on a running
              // device does nothing more.
              if (!Started)
              {
                // If WHProInit(false), Init or LoadNomenclatures fails, the method returns quietly
                // with Started still false and no timers created.
                GlobalData.WHProInit(false);
                if (GlobalData.WHPro.Init() != WhProInitResult.Success) return;
                if (!GlobalData.WHPro.LoadNomenclatures(true)) return;
                if (GlobalData.WHPro == null) return;
                //retrieving connection to WarehousePro
                WHPro = GlobalData.WHPro;
                db = GlobalData.WHPro.dbApp;
                ((Nomenclature)WHPro.objects).Find(this.ServerObject);
                // objectID is taken from the object selected by the Find on ServerObject just
                // above.
                objectID = WHPro.objects.Object.ID;
                // Strips the first and last character of GoodsGroupsIDList and wraps the rest in
                // brackets, so ",3,5," becomes "(3,5)". A string shorter than two characters
                // throws here, and the catch then stops the device.
                GroupFilter = "(" + this.GoodsGroupsIDList.Substring(1, this.GoodsGroupsIDList.Length - 2) + ")";
                // Turns the Usability setting into a SQL condition on Goods.IsVeryUsed and
                // Goods.Deleted; any other value leaves the string empty.
                switch (Usability)
                {
                    case Usability.InUse:
                        usability = " AND Goods.IsVeryUsed = 0 AND Goods.Deleted = 0";
                          break;
                    case Usability.NotinUse:
                          usability  = " AND Goods.IsVeryUsed = -1 AND Goods.Deleted = 0";
                          break;
                    case Usability.All:
                          usability  = " AND Goods.IsVeryUsed IN (0,-1) AND Goods.Deleted = 0";
                          break;
                }
                
                // Makes sure goods coded shipping, voucher and coupon exist before the connection
                // is set up again; GetGoodID creates any that are missing.
                GetGoodID("shipping");
                GetGoodID("voucher");
                GetGoodID("coupon");
                
                //reInitializing infrastructure with new connection string related to WarehousePro
                GlobalData.WHProInit(true);
                if (GlobalData.WHPro == null) return;
                // WHPro is read again because WHProInit(true) sets GlobalData.WHPro anew.
                WHPro = GlobalData.WHPro;

                //Set Started to true.
                Started = true;

                //Use other timers if necessary. Add them to the StopWorking method!!!
                ThreadTimer = new Timer { Interval = 1000 };
                // Checks once a second whether both data timers have finished, and stops the
                // device when they have.
                ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                ThreadTimer.Start();

                //Initialize the device data.
                InitializeConnection();

                //If the device works only with import process, initialize only the import timer and so on...
                InitializeGetTimer();
                // The get timer starts one second before the send timer.
                System.Threading.Thread.Sleep(1000);
                InitializeSendTimer();

                //If you need to log data, use this sample.
                Logger.RegisterMessage(this, "Started");
                GetSpecialSymbols();
          }
            }
            catch (Exception es)
            {
                // Any failure during start is logged and StopWorking is called; if Started is
                // still false at that point, StopWorking does nothing.
                Logger.RegisterMessage(this, es);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stops the device.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                // The Started guard makes a second call do nothing.
                if (Started)
                {
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking(); //Implement the base members.
                    // If a timer was never created, Stop throws here; the catch logs it, and
                    // Started has already been set to false.
                    ThreadTimer.Stop();
                    SendDataTimer.Stop(); //Stops the current SendData timer.
                    GetDataTimer.Stop(); //Stops the current GetData timer.
                    ThreadTimer = null;
                    SendDataTimer = null; //Destroys the current SendData timer.
                    GetDataTimer = null; //Destroys the current GetData timer.

                    //Set Started to false.
                    Started = false;

                    //If you need to log data, use this sample.
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            GC.Collect();
        }

        /// <summary>
        /// Initilizes the DeviceServer object
        /// </summary>
        public override void Init()
        {
            //Implement the base members.
            base.Init();
        }


        /// <summary>
        /// Initializes the device.
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);            
        }

        /// <summary>
        /// Initializes the send timer
        /// </summary>
        private void InitializeSendTimer()
        {
            // Periodic mode ticks every SendDataInterval minutes, so 15 gives 900000 ms. DayTime
            // and DayTimeOnce tick every minute to compare the clock, and Start mode fires once
            // after one second. Tag false means the timer still has work to do.
            SendDataTimer = new Timer { Interval = StartTypeSendData == StartTypes.Periodic ? SendDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeSendData == StartTypes.Start) SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            // In Manually mode the timer is never started and Tag is true from the outset, so
            // ThreadTimerTick counts it as finished.
            if (StartTypeSendData != StartTypes.Manually)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Initializes the get timer
        /// </summary>
        private void InitializeGetTimer()
        {
            // Same scheme as the send timer, using the GetData settings.
            GetDataTimer = new Timer { Interval = StartTypeGetData == StartTypes.Periodic ? GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.Start) GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            if (StartTypeGetData != StartTypes.Manually)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// SendData timer event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)//Checks if the device is busy(executing another thread).
                    return;

                deviceBusy = true; //Sets the device state to busy.
                // Stopping the timer before the work keeps ticks from piling up during a long run;
                // each branch then decides whether to start it again.
                SendDataTimer.Stop(); //Stops the current timer.

                switch (StartTypeSendData)
                {
                    // Runs once and marks the timer finished.
                    case StartTypes.Start:
                        SendDataToERP(); //SendData method.

                        SendDataTimer.Tag = true;
                        break;

                    case StartTypes.Periodic:
                        SendDataToERP(); //SendData method.

                        SendDataTimer.Start();
                        break;

                    // Runs on a tick whose HH:mm equals the configured time, for example 14:30,
                    // and keeps the timer going so it can match again the next day.
                    case StartTypes.DayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) //Comparison of the current time and the set SendData time.
                            SendDataToERP(); //SendData method.

                        SendDataTimer.Start();
                        break;

                    // Compares the full date and minute. Once the work runs, the timer is marked
                    // finished; until then it keeps waiting.
                    case StartTypes.DayTimeOnce:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm")) //Comparison of the current time and the set SendData time.
                        {
                            SendDataToERP(); //SendData method.
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }

                // Reached only when no exception occurred; on failure, StopWorking resets
                // deviceBusy instead.
                deviceBusy = false; //Sets the device state to available.
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// GetData timer event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)//Checks if the device is busy(executing another thread).
                    return;
                
                deviceBusy = true; //Sets the device state to busy.
                GetDataTimer.Stop(); //Stops the current timer.

                // Same schedule handling as SendDataTimerTick, but this one runs the import in
                // GetDataFromERP.
                switch (StartTypeGetData)
                {
                    case StartTypes.Start:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;

                    case StartTypes.Periodic:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;

                    case StartTypes.DayTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) //Comparison of the current time and the set GetData time.
                            GetDataFromERP();

                        GetDataTimer.Start();
                        break;

                    case StartTypes.DayTimeOnce:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm")) //Comparison of the current time and the set GetData time.
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                }

                deviceBusy = false; //Sets the device state to available.
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Thread tick event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            //You might need this method if you are using other threads. Use ManualResetEvents, Join(), etc., or the timer below for them to finish before StopWorking method execution.
            ThreadTimer.Stop();
            // When both data timers have Tag true, either because their run-once work is done or
            // because they are manual, the device stops itself; otherwise the check repeats a
            // second later. Both timers must exist, since their Tag values are unboxed here.
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        /// <summary>
        /// Method for special symbol detection
        /// </summary>
        private void GetSpecialSymbols()
        {
            // Prefix and Suffix are rewritten in place. A <CHRn> token with one to three decimal
            // digits becomes the character with that code, so "<CHR13><CHR10>" becomes a carriage
            // return followed by a line feed.
            if (UsePrefixes)
            {
                // Any "<Default>" in the prefix empties the whole prefix, whereas in the suffix
                // only the token itself is removed.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }
                if (Prefix.Contains("<CHR"))
                {
                    Regex rx = new Regex(@"<CHR(?<code>\d{1,3})>");
                    Match cp = rx.Match(Prefix);
                    while (cp.Success)
                    {

                        // Replace with a count of 1 swaps the first remaining token. NextMatch
                        // walks the matches of the string as it was before the loop, so the loop
                        // runs once for each token found at the start.
                        Prefix = rx.Replace(Prefix, ((Char)Convert.ToInt32(cp.Groups["code"].Value)).ToString(), 1);
                        cp = cp.NextMatch();
                    }
                }
            }
            else
            {
                // With prefixes turned off, the prefix is emptied; the suffix is handled the same
                // way below.
                Prefix = "";
            }

            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    Suffix = Suffix.Replace("<Default>", "");
                }
                if (Suffix.Contains("<CHR"))
                {
                    Regex rx = new Regex(@"<CHR(?<code>\d{1,3})>");
                    Match cp = rx.Match(Suffix);
                    while (cp.Success)
                    {

                        Suffix = rx.Replace(Suffix, ((Char)Convert.ToInt32(cp.Groups["code"].Value)).ToString(), 1);
                        cp = cp.NextMatch();
                    }
                }
            }
            else
            {
                Suffix = "";
            }
        }
        /// <summary>
        /// Method for send data from WarehousePro to OpenCart
        /// </summary>
        private void SendDataToERP()
        {
            this.ServerActiveState = ServerActiveState.Active;
        }

        /// <summary>
        /// Method for get data from OpenCart to WarehousePro
        /// </summary>
        private void SelectGoods()
        {
            // Products are read in pages of 500 using LIMIT offset, count, so page j covers rows
            // j*500 to j*500+499. The loop ends at the first empty page or after 2000 pages, which
            // is at most 1,000,000 products.
            int readPortion = 500;
            ServerActiveState = ServerActiveState.Importing;
            for (int j = 0; j<2000; j++)
            {
                // DoEvents keeps the window responsive during long reads, and it also lets timer
                // ticks run; deviceBusy stops those ticks from starting a second import.
                System.Windows.Forms.Application.DoEvents();
                ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "product LIMIT {0}, {1}", j * readPortion, readPortion)));
                // The answer's result is JSON for a table; it is parsed again into a DataTable
                // whose columns feed the Product constructor.
                dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
                if (dt.Rows.Count == 0)
                {
                    break;
                }
                foreach (DataRow row in dt.Rows)
                {
                    catalog.products.Add(new Product(row));
                }
            }
            // Each product_to_category row sets its product's category_id, so a product with
            // several rows ends with the category from the last row read. A row for an unknown
            // product makes Find return null, and the empty catch skips it.
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "product_to_category")));
            dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
            for( int i = 0; i < dt.Rows.Count; i++ ){
                System.Windows.Forms.Application.DoEvents();
                try
                {
                    catalog.products.Find(item => item.product_id == Convert.ToInt32(dt.Rows[i]["product_id"])).category_id = Convert.ToInt32(dt.Rows[i]["category_id"]);
                }
                catch (Exception ) 
                { 
                }
            }
            // Description rows are paged the same way as products.
            for (int j = 0; j < 2000; j++)
            {
                System.Windows.Forms.Application.DoEvents();
                ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "product_description LIMIT {0}, {1}", j * readPortion, readPortion)));
                dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
                if (dt.Rows.Count == 0)
                {
                    break;
                }
                foreach (DataRow row in dt.Rows)
                {
                    catalog.product_descriptions.Add(new Product_Description(row));
                }
            }

            ServerActiveState = ServerActiveState.Inserting;
            for (int i = 0; i < catalog.products.Count; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                var item = catalog.products[i];
                List<Product_Description> tmp;
                try
                {
                    // FindAll returns an empty list when a product has no descriptions, so every
                    // product ends with a non-null list.
                    tmp = catalog.product_descriptions.FindAll(item1 => item1.product_id == item.product_id);
                    item.productDescriptions = tmp;
                }
                catch
                {
                    item.productDescriptions = new List<Product_Description>();
                }
            }
            for (int i = 0; i < catalog.products.Count; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                // Progress is shown for every tenth product, when the index ends in 0.
                if (i.ToString("0").EndsWith("0"))
                    ServerMessage = string.Format("Product {0} from {1}", i, catalog.products.Count);
                var product = catalog.products[i];
                try {
                    // In new-goods-only mode, a product whose id is already a local goods ID is
                    // skipped; goods holds those IDs, loaded at the start of GetDataFromERP.
                    if (BoolOption3 && goods.Select("ID = " + product.product_id).Length > 0)
                    {
                        continue;
                    }
                }catch(Exception e)
            {
                        Logger.RegisterMessage(this, e.Message);
                }
                CommonModule.TGood product1 = new CommonModule.TGood();
                // Code falls back from model to sku, and to a single space when both are blank.
                product1.Code = !string.IsNullOrEmpty(product.model.Trim()) ? product.model : !string.IsNullOrEmpty(product.sku.Trim()) ? product.sku : " ";
                product1.ID = product.product_id;
                product1.GroupID = product.category_id;
                product1.IsRecipe = false;
                product1.IsVeryUsed = true;
                product1.Measure1 = "pcs";
                product1.Measure2 = "pcs";
                product1.MinQtty = product.minimum;
                // The store's product_id is carried in this field. The SQL after the loop takes
                // each row's new ID from NormalQtty and then sets NormalQtty to 0, so each
                // imported good ends with ID equal to product_id.
                product1.NominalQtty = product.product_id;
                product1.PriceIn = 0;
                product1.PriceOut = product.price;
                product1.PriceOut1 = product.price;
                product1.PriceOut2 = product.price;
                product1.PriceOut3 = 0;
                product1.PriceOut4 = 0;
                product1.PriceOut5 = 0;
                product1.PriceOut6 = 0;
                product1.PriceOut7 = 0;
                product1.PriceOut8 = 0;
                product1.PriceOut9 = 0;
                product1.PriceOut10 = 0;
                // Weight becomes Ratio, with a weight of 0 mapped to 1.
                product1.Ratio = product.weight == 0 ? 1 : product.weight ;
                product1.Type = CommonModule.GoodType.Material;
                product1.VATGroupID = 1;
                try
                {
                    // Name and display name come from the description in langID. When there is
                    // none, Find returns null, the access throws, and the product id as text, such
                    // as "42", is used instead.
                    product1.Name = product.productDescriptions.Find(item => item.language_id == langID).name;
                    product1.DisplayName = product.productDescriptions.Find(item => item.language_id == langID).name;
                }
                catch
                {
                    product1.Name = product.product_id.ToString("0");
                    product1.DisplayName = product.product_id.ToString("0");
                }
                // Marks goods added in this run so the SQL below can find them; in new-goods-only
                // mode the marker is replaced with a space afterwards.
                product1.Description = "New Stock";
                if (!string.IsNullOrEmpty(product.ean)) product1.BarCode1 = product.ean.ToString(); else
                    product1.BarCode1 = " ";
                product1.BarCode2 = " ";
                product1.BarCode3 = " ";

                try
                {
                    // Catalog1 gets the manufacturer's name, or a space when the product's
                    // manufacturer is not in the list.
                    product1.Catalog1 = catalog.manufacturers.Find(item => item.manufacturer_id == product.manufacturer_id).name;
                }
                catch (Exception)
                {
                    product1.Catalog1 = " ";
                }
                
                product1.Catalog2 = " ";
                product1.Catalog3 = " ";
                GlobalData.WHPro.goods.Good = product1;
                GlobalData.WHPro.goods.Add();
            }
            // In new-goods-only mode, only rows marked "New Stock" are copied to goods_tmp,
            // deleted and inserted again with ID taken from NormalQtty, which IDENTITY_INSERT
            // allows. The inserted rows get NormalQtty 0, and the marker then becomes a single
            // space. Otherwise the whole goods table is rewritten in the same way.
            if (BoolOption3)
            {
                WHPro.dbApp.ExecuteNonQuery(
                          "SET IDENTITY_INSERT goods ON\r\n" +
                          "  select * into goods_tmp from goods WHERE description Like 'New Stock%'\r\n" +
                          " delete from goods WHERE description LIKE 'New Stock%'\r\n" +
                          "  insert into goods(ID,Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,NormalQtty,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted) (SELECT NormalQtty,Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,0,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted FROM goods_tmp)\r\n" +
                          " drop table goods_tmp\r\n" +
                          " SET IDENTITY_INSERT goods OFF"
                          );
                WHPro.dbApp.ExecuteNonQuery("update goods set normalqtty = 0, description = ' ' WHERE description Like 'New Stock%'");
            }else
            {
                WHPro.dbApp.ExecuteNonQuery(
                              "SET IDENTITY_INSERT goods ON\r\n" +
                              "  select * into goods_tmp from goods\r\n" +
                              " delete from goods\r\n" +
                              "  insert into goods(ID,Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,NormalQtty,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted) (SELECT NormalQtty,Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,0,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted FROM goods_tmp)\r\n" +
                              " drop table goods_tmp\r\n" +
                              " SET IDENTITY_INSERT goods OFF"
                              );
                WHPro.dbApp.ExecuteNonQuery("update goods set normalqtty = 0");
            }
        }

        private void SelectManufacturers()
        {
            // Reads every manufacturer row in one request without paging, keeping the store's ids.
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "manufacturer")));
            dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
            foreach (DataRow row in dt.Rows)
            {
                catalog.manufacturers.Add(new Manufacturer(row));
            }
        }

        
        private void NewGroupCode(Category category, ref string groupCode)
        {
            // Codes a category with three-letter blocks, one per level. Roots take groupCode in
            // turn (AAA, AAB and so on), and a child takes its parent's code plus the parent's
            // next child block. A parent that has no code yet is coded first through recursion. A
            // category with parent_id above 0 needs its parent in catalog.categories, since
            // _parent is used without a null check.
            Category _parent = catalog.categories.Find(item => item.category_id == category.parent_id);
            if (_parent != null && string.IsNullOrEmpty(_parent.code)) NewGroupCode(_parent, ref groupCode);

            // Example: the first root gets code AAA and lastChildCode AAAAAA, and groupCode moves
            // to AAB. Its first child gets code AAAAAA and its own lastChildCode AAAAAAAAA, while
            // the parent's lastChildCode becomes AAAAAB, so the next sibling gets AAAAAB.
            string _parentCode = category.parent_id > 0 ? _parent.lastChildCode : groupCode;
            string tempCode = _parentCode.Substring(0, _parentCode.Length - 3);
            category.code = _parentCode;
            category.lastChildCode = category.code + category.lastChildCode;
            _parentCode = _parentCode.Substring(_parentCode.Length - 3, 3);
            // Increments the last letter; past Z (code 90) it wraps to A and carries into the
            // middle letter, so AAZ becomes ABA.
            char last = (char)(_parentCode[2] + 1);
            char mid = _parentCode[1];
            char first = _parentCode[0];
            if (last > 90)
            {
                last = (char)65;
                mid = (char)(_parentCode[1] + 1);
                if (last > 90)
                {
                    last = 'A';
                    mid = 'A';
                    first = (char)(_parentCode[0] + 1);
                }
            }
            _parentCode = "" + first + mid + last;
            // The next free block is stored on the parent for its children, or in groupCode for
            // roots.
            if(category.parent_id > 0)
                catalog.categories.Find(item => item.category_id == category.parent_id).lastChildCode  = tempCode + _parentCode;
            else
                groupCode = _parentCode;
        }
        

        private void SelectCategories()
        {
            // Ordering by parent_id and then category_id puts root categories first, so roots get
            // AAA, AAB and so on in id order.
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "category order by parent_id asc, category_id asc")));
            dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
            foreach (DataRow row in dt.Rows)
            {
                catalog.categories.Add(new Category(row));
            }
            string groupCode = "AAA";
            for (int i = 0; i < catalog.categories.Count; i++)
            {
                // Only categories not already coded, for example through a child's recursion, are
                // passed to NewGroupCode.
                if(string.IsNullOrEmpty(catalog.categories[i].code))  NewGroupCode(catalog.categories[i], ref groupCode);
            }
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect(string.Format("SELECT * FROM " + StringOption0 + "category_description")));
            dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
            foreach (DataRow row in dt.Rows)
            {
                catalog.category_descriptions.Add(new Category_Description(row));
            }
            // Outside new-goods-only mode, the local operations, goods and goodsgroups tables are
            // emptied before any group is inserted; this also removes the shipping, voucher and
            // coupon goods created at start.
            if (!BoolOption3)
            {
                WHPro.dbApp.ExecuteNonQuery("delete from operations");
                WHPro.dbApp.ExecuteNonQuery("delete from goods");
                WHPro.dbApp.ExecuteNonQuery("delete from goodsgroups");
            }
            for (int i = 0; i < catalog.categories.Count; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                if (i.ToString("0").EndsWith("0"))
                    ServerMessage = string.Format("Category {0} from {1}", i, catalog.categories.Count);
                var category = catalog.categories[i];
                try
                {
                    // In new-goods-only mode, a category whose id already exists as a local group
                    // is skipped.
                    if (BoolOption3 && goodsGroups.Select("ID = " + category.category_id).Length > 0)
                    {
                        continue;
                    }
                }
                catch (Exception e)
                {
                    Logger.RegisterMessage(this, e.Message);
                }
                var descriptions = catalog.category_descriptions.FindAll(item2 => item2.category_id == category.category_id);
                try
                {
                    // IDENTITY_INSERT lets the group keep the store's category_id as its ID, which
                    // is the value products carry in GroupID.
                    WHPro.dbApp.ExecuteNonQuery("SET IDENTITY_INSERT GoodsGroups ON\r\n insert into goodsgroups(id,name,code) values(?,?,?)\r\n SET IDENTITY_INSERT GoodsGroups OFF", category.category_id, descriptions.Find(item => item.language_id == langID).name, category.code);
                }
                catch (Exception )
                {
                    // Reached when no description exists in langID: Find returns null, and reading
                    // its name throws.
                    Logger.RegisterMessage(this, "No description for language_id " + langID.ToString("0") + "!");
                    // Falls back to the first description in any language, or to the category id
                    // if the category has no descriptions at all.
                    WHPro.dbApp.ExecuteNonQuery("SET IDENTITY_INSERT GoodsGroups ON\r\n insert into goodsgroups(id,name,code) values(?,?,?)\r\n SET IDENTITY_INSERT GoodsGroups OFF", category.category_id, descriptions.Count > 0 ? descriptions[0].name : category.category_id.ToString("0"), category.code);
                }
            }
        }

       #region Interaction methods

        private void ConnectToHost()
        {
            if (!HTTPAddress.StartsWith("http://") && !HTTPAddress.StartsWith("https://")) HTTPAddress = "http://" + HTTPAddress;
            // The client is made once and reused until GetDataFromERP sets OCDbSrv back to null.
            if (OCDbSrv == null)
            {
                OCDbSrv = new dbServices(HTTPAddress);
                ServerActiveState = ServerActiveState.Connected;
            }
        }

        private void DetectLangID()
        {
            string queryString = "";
            // langList starts with 0 so that the store languages read below sit from index 1
            // onward. langDict is rebuilt on every call, so a second run does not meet duplicate
            // keys.
            langList = new List<int>(){0};
            langDict = new Dictionary<int, string>();
            // Reads the admin language code from the setting table. Without that setting, langList
            // stays as just 0, langDict stays empty and langID keeps its value.
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT value FROM `" + StringOption0 + "setting` WHERE `key` = 'config_admin_language'"));
            dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
            if(dt.Rows.Count > 0)
            {
                string code = dt.Rows[0]["value"].ToString();
                // The code is escaped for the quoted literal; if no language has that code, langID
                // is unchanged.
                ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT language_id FROM `" + StringOption0 + "language` WHERE code = '" + Escape(code) + "'"));
                dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
                if (dt.Rows.Count > 0)
                {
                    langID = Convert.ToInt32(dt.Rows[0]["language_id"]);
                }
                // Every store language is added to both collections, with the id from column 0 and
                // the code from column 1; a repeated language_id would make langDict.Add throw.
                ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCSelect("SELECT language_id, code FROM `" + StringOption0 + "language`"));
                dt = JsonConvert.DeserializeObject<System.Data.DataTable>(ocAnswer.result.ToString());
                if (dt.Rows.Count > 0)
                {
                    foreach (DataRow row in dt.Rows)
                    {
                        langList.Add(Convert.ToInt32(row[0]));
                        langDict.Add(Convert.ToInt32(row[0]), row[1].ToString());
                    }
                }
            }
        }

        private void GetOCParameters() 
        {
            ConnectToHost();
            try
            {
                // A failure to read the version is logged and recorded as "Unknown" so the import
                // can go on. A failure to read the table prefix is not caught here and ends the
                // run through the timer handler's catch.
                ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCDbSrv.getOCVersion(UserPassword));
                OCVersion = ocAnswer.result.ToString();
            }
            catch(Exception e)
            {
                OCVersion = "Unknown";
                Logger.RegisterMessage(this, e.Message);
            }
            ocAnswer = JsonConvert.DeserializeObject<OCAnswer>(OCDbSrv.getTablePrefix(UserPassword));
            StringOption0 = ocAnswer.result.ToString();
            // An answer of "False" is treated as an empty prefix, so tables are queried by their
            // bare names.
            if (StringOption0 == "False") StringOption0 = "";
        }

        private string OCSelect(string sql)
        {
            string albResult = "";
            // The SQL is sent base64-encoded from its UTF-8 bytes, together with the configured
            // password; the returned JSON string is parsed by the caller.
            string b64Sql = EncodeTo64(sql);
            // PadRight(50) before Substring(0, 50) gives exactly 50 characters even for short SQL,
            // so building the log line does not throw.
            LogTimePoint("Start: " + sql.Length.ToString() + " bytes of Base64: " + sql.PadRight(50).Substring(0, 50));
            ConnectToHost();
            albResult = OCDbSrv.select(b64Sql, UserPassword);
            selectCount++;
            LogTimePoint("Finish");
            return albResult;
        }

        private string OCQuery(string sql)
        {
            string albResult = "";
            // Every statement is also kept in queryList, which StartWorking empties on each start.
            queryList.Add(sql);
            string b64Sql = EncodeTo64(sql);
            LogTimePoint("Start: " + b64Sql.Length.ToString() + " bytes of Base64: " + sql.PadRight(50).Substring(0, 50));
            ConnectToHost();
            albResult = OCDbSrv.query(b64Sql, UserPassword);
            queryCount++;
            LogTimePoint("Finish");
            return albResult;
        }

        private string OCAddImage(string product_id, string image_name, byte[] image_data)
        {
            string albResult = "";
            // The image bytes are base64-encoded directly, while the file name is first turned
            // into UTF-8 bytes by EncodeTo64.
            string b64Data = System.Convert.ToBase64String(image_data);
            LogTimePoint("Start Image Upload: " + b64Data.Length.ToString() + " bytes of Base64: " + image_name);
            ConnectToHost();
            albResult = OCDbSrv.addProductImage(UserPassword, product_id, EncodeTo64(image_name), b64Data);
            LogTimePoint("Finish");
            imagesCount++;
            return albResult;
        }

        #endregion
        
        #region Data Coding

        public static string DecodeFrom64(string encodedData)
        {
            // Reverses EncodeTo64 by turning base64 into bytes and the bytes into UTF-8 text;
            // input that is not valid base64 throws FormatException.
            byte[] encodedDataAsBytes = System.Convert.FromBase64String(encodedData);
            return System.Text.Encoding.UTF8.GetString(encodedDataAsBytes);
        }

        public static string EncodeTo64(string toEncode)
        {
            // For example, "abc" becomes "YWJj".
            byte[] toEncodeAsBytes = System.Text.Encoding.UTF8.GetBytes(toEncode);
            return System.Convert.ToBase64String(toEncodeAsBytes);
        }

        #endregion
        /// <summary>
        /// Send service messag eto log user action verbosly
        /// </summary>
        /// <param name="pointName"></param>
        public void LogTimePoint(string pointName)
        {
            // Every service call logs a start point and a finish point through this method,
            // bracketing each request.
            JalreTia.Managers.Logger.RegisterMessage(this, pointName, true);
        }

        private void GetDataFromERP()
        {
            // The client and the catalog are reset so every run starts empty.
            OCDbSrv = null;
            catalog = new Catalog();
            // In new-goods-only mode the IDs of existing goods and groups are loaded for the skip
            // checks. Otherwise a table with an ID column and at most one 0 row is loaded, and in
            // that mode the checks are not evaluated.
            if (BoolOption3) {
                goods = db.ExecuteDataset("select ID from goods", new object[0]).Tables[0];
                goodsGroups = db.ExecuteDataset("select ID from goodsgroups", new object[0]).Tables[0];
            }else
            {
                goods = db.ExecuteDataset("select DISTINCT 0 as ID from goods", new object[0]).Tables[0];
                goodsGroups = db.ExecuteDataset("select DISTINCT 0 AS ID from goodsgroups", new object[0]).Tables[0];
            }
            // Order matters. The prefix and the languages must be known before any table is read,
            // and manufacturers must be loaded before SelectGoods looks up their names.
            // SelectCategories empties goods outside new-goods-only mode, so it must run before
            // the products are added.
            GetOCParameters();
            DetectLangID();
            SelectManufacturers();
            ServerMessage = string.Format("Manufacturers {0}", catalog.manufacturers.Count);
            // Each one-second sleep blocks the calling thread between stages.
            System.Threading.Thread.Sleep(1000);    
            SelectCategories();
            ServerMessage = string.Format("Categories {0}", catalog.categories.Count);
            System.Threading.Thread.Sleep(1000); 
            SelectGoods();
            ServerMessage = string.Format("Products {0}", catalog.products.Count);
            System.Threading.Thread.Sleep(1000); 
            // Each label is padded to 15 characters before the tabs so the counts line up.
            string msg = "Manufacturers".PadRight(15) + "\t\t{0}\r\n" + "Categories".PadRight(15) + "\t\t{1}\r\n" + "Products".PadRight(15) + "\t\t{2}";
            ServerMessage = string.Format(msg, catalog.manufacturers.Count, catalog.categories.Count, catalog.products.Count, catalog.product_option_values.Count, selectCount + queryCount, imagesCount);
            ServerActiveState = ServerActiveState.Active;
        }


        
        /// <summary>
        /// Get goodID from db with code searching
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private int GetGoodID(string parameter)
        {
            // Finds a good by exact Code, Barcode1 or Barcode2, or by Barcode3 containing the text
            // anywhere, and returns the first row's ID. A DBNull ID gives 1, as does a miss for
            // any text other than the three service names.
            int result = 1;
            var ds = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Code = ? OR Barcode1 = ? OR  Barcode2 = ? OR Barcode3 LIKE ? ", parameter, parameter, parameter, "%" + parameter + "%");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull)) return 1;
                result = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            else
            {
                // On a miss, only shipping, coupon and voucher get a good created, named and coded
                // with that word, in group -1 and with IsVeryUsed false.
                if (parameter == "shipping" || parameter == "coupon" || parameter == "voucher" )
                {
                    CommonModule.TGood pr1 = new CommonModule.TGood();
                    pr1.Name = parameter;
                    pr1.Code = parameter;
                    pr1.DisplayName = parameter;
                    pr1.GroupID = -1;
                    pr1.IsRecipe = false;
                    pr1.IsVeryUsed = false;
                    pr1.Measure1 = "pcs";
                    pr1.Measure2 = "pcs";
                    pr1.MinQtty = 0;
                    pr1.NominalQtty = 0;
                    pr1.PriceIn = 0;
                    pr1.PriceOut = 0;
                    pr1.PriceOut1 = 0;
                    pr1.PriceOut2 = 0;
                    pr1.PriceOut3 = 0;
                    pr1.PriceOut4 = 0;
                    pr1.PriceOut5 = 0;
                    pr1.PriceOut6 = 0;
                    pr1.PriceOut7 = 0;
                    pr1.PriceOut8 = 0;
                    pr1.PriceOut9 = 0;
                    pr1.PriceOut10 = 0;
                    pr1.Ratio = 1;
                    pr1.BarCode1 = " ";
                    pr1.BarCode2 = " ";
                    pr1.BarCode3 = " ";
                    pr1.Catalog1 = " ";
                    pr1.Catalog2 = " ";
                    pr1.Catalog3 = " ";
                    pr1.Type = CommonModule.GoodType.Material;
                    pr1.VATGroupID = 1;
                    GlobalData.WHPro.goods.Good = pr1;
                    GlobalData.WHPro.goods.Add();
                    // The new ID is read back from the current good after Add.
                    result = WHPro.goods.Good.ID;
                    // In Retail work mode, a delivery operation for the new good is also saved,
                    // with partner 1 and the server's object, or object 1 when ServerObject is not
                    // found.
                    if (WHPro.config.WorkMethod == Configuration.TWorkMethod.Retail)
                    {
                        DeliveryOperation operation = new DeliveryOperation(WHPro);
                        ((Nomenclature)WHPro.partners).Find(1L);
                        if (((Nomenclature)WHPro.objects).Find(ServerObject) != INomenclature.SearchResultsType.Found)
                        {
                            ((Nomenclature)WHPro.objects).Find(1L);
                        }
                        operation.Init(WHPro.partners.Partner, WHPro.objects.Object);
                        operation.AddByID(result, 100 * 10000, 0, "NA", "", "");
                        operation.Save();
                        operation.Clear();
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Additional Method
        /// </summary>
        /// <param name="mainString"></param>
        /// <param name="stringToAdd"></param>
        /// <returns></returns>
        private string AddQuery(string mainString, string stringToAdd)
        {
            // Joins SELECT statements with UNION: "" and "A" give "A", then "A" and "B" give "A
            // UNION B".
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
        /// Locale data access method
        /// </summary>
        /// <param name="stringToLocalize"></param>
        /// <returns></returns>
        private string LocaleString(string stringToLocalize)
        {
            // StartWorking uses this to compare DocumentTypesList with the localised "Options"
            // text.
            return JalreTia.GlobalData.TranslateManager.Localize(stringToLocalize);
        }
        /// <summary>
        /// Overload ToString method
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // This is also the key under which Initialize registers this server's translations.
            return SERVER_TYPE_NAME;
        }
        /// <summary>
        /// Counted by OCSelect, OCQuery and OCAddImage and reset by StartWorking.
        /// </summary>
        private int selectCount;
        private int queryCount;
        private int imagesCount;
        private List<string> queryList;
        private List<int> ignoreProductID;
        private string OCVersion;
        private string prep;
        private static string Escape(string text)
        {
            // Backslash-escapes single quotes so the text fits inside a single-quoted SQL literal,
            // so it's becomes it\'s; null text throws.
            return text.Replace("'", @"\'").Replace('"', '"');

        }
        /// <summary>
        /// Loaded by GetDataFromERP and used by SelectCategories and SelectGoods for the
        /// new-goods-only skip checks.
        /// </summary>
        DataTable goodsGroups;
        DataTable goods;
    }

}
