/*
 * Serves a synchronization service's catalogue, customer and order entities from a warehouse
 * database and writes the service's customers and orders back into it. Each Get method builds SQL
 * text, picks a dialect variant by the configured database type, splices in filters from Program
 * settings and returns it through ExecuteReader as a reader over a fully loaded table. The write
 * methods go through WHPro's partner, object and goods lookups, which keep a current record that
 * later calls read, so Find must come before Partner, Object or Good is used. Orders are matched
 * to earlier warehouse operations by a "Document<id>;" prefix in the operation note, so repeated
 * syncs do not add the same order twice.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Telbebex.WarehouseProtocol;
using Telbebex.Data;
using ObviZa.SynchronizationService;
using ObviZa.SynchronizationService.Entities;
using System.Windows.Forms;
using Telbebex.Common.CommonModule;
using Telbebex.Common;
using JalreTia;
using JalreTia.Operations;
using Telbebex.Nomenclatures;
using ObviZaOrder = ObviZa.SynchronizationService.Entities.Order;

namespace Warehouse.ObviZaSynchronization.Data.Adapters {
    /// <summary>
    /// Implements IDataProvider over the warehouse database reached through WHPro. Every data and
    /// write member dereferences WHPro, so each one needs the constructor's initialization to have
    /// succeeded.
    /// </summary>
    public class WarehouseDataProvider : IDataProvider {

        #region Fields

        /// <summary>
        /// Warehouse application handle used for database access (dbApp), configuration and the
        /// partners, objects and goods lookups. It is left null when initialization fails.
        /// </summary>
        private WarehousePro WHPro;
        /// <summary>
        /// Operation being built by SaveOrder or UpdateOrderStatus. Each call that creates a
        /// document replaces it with a new SaleOperation or OrderOperation.
        /// </summary>
        private WarehouseProOperation operation;
        /// <summary>
        /// Partner group ID that the constructor resolves once through GetObviZaPartnerGroup. Every
        /// partner created by SaveCustomer or GetPartner is given this group.
        /// </summary>
        private int ObviZaPartnerGroup;
        private string connectionString;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes WHPro and, only on a Normal result, loads nomenclatures and resolves the
        /// partner group. A LoginFailed result shows only the result name; any other non-Normal
        /// result shows it after a fixed message text. In both failure cases WHPro becomes null, so
        /// the data and write methods, which all dereference it, cannot run afterwards.
        /// </summary>
        public WarehouseDataProvider() {
            WHPro = new WarehousePro();
            WhProInitResult WarehouseProInitResult = WHPro.Init();
            if (WarehouseProInitResult != WhProInitResult.Normal) {
                if (WarehouseProInitResult != (WhProInitResult.LoginFailed)) {
                    MessageBox.Show("WHProNotInstalled" + "\r\n" + WarehouseProInitResult.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                } else {
                    MessageBox.Show(WarehouseProInitResult.ToString());
                }
                WHPro = null;
            } else {
                WHPro.LoadNomenclatures(false);
                // Runs once per provider instance, and the cached ID is reused for every partner
                // added later.
                ObviZaPartnerGroup = GetObviZaPartnerGroup();
            }
        }

        #endregion

        #region IDataProvider Members
        #region Get Methods

        /// <summary>
        /// Reads goods groups whose code is longer than two characters and whose ID is in
        /// Program.GroupFilter. That filter is spliced in directly after IN, so it must be a
        /// parenthesized SQL list. The parent is the group whose code equals this code minus its
        /// last three characters: for code "AAABBB" the parent is the group coded "AAA". Image URI
        /// and sort index are returned as NULL.
        /// </summary>
        public DbDataReader GetCategories() {
            return ExecuteReader(@"SELECT b.ID AS Id, " +
              @"(SELECT a.ID FROM GoodsGroups a WHERE a.Code = Left(b.Code, LEN(b.Code) - 3) AND a.Code <> b.Code and LEN(b.Code) > 2) " +
              @"AS ParentCategoryId, b.Name AS Name, NULL AS CategoryImageUri, NULL AS SortIndex FROM GoodsGroups b WHERE LEN(b.Code)> 2 AND b.ID in " + Program.GroupFilter);
        }

        /// <summary>
        /// Manufacturers are the distinct Catalog1 values of Goods, used as both Id and Name, so
        /// GetProducts' ManufacturerId (also Catalog1) links to them by text. Empty strings and a
        /// single space are excluded, and a length check is applied on top of that.
        /// </summary>
        public DbDataReader GetManufacturers() {
            return ExecuteReader(@"SELECT DISTINCT [Catalog1] AS Id, [Catalog1] AS Name, '' AS ManufacturerImageUri, NULL AS SortIndex " +
              @"FROM Goods WHERE [Catalog1] NOT IN ('',' ') AND LEN(Catalog1)>0");
        }

        /// <summary>
        /// Lists customer groups as the distinct partner price groups shifted by 11: price group 0
        /// becomes Id 11 and price group 9 becomes Id 20. GetCustomers and the wholesale price
        /// queries use the same +11 numbering. Each of the ten price groups has a fixed label, and
        /// a price group outside 0 to 9 gets a NULL name in both dialects.
        /// </summary>
        public DbDataReader GetCustomerGroups() {
            string Query = "";
            // The Access dialect needs its Switch function here, while other databases take the
            // standard CASE expression in the else branch.
            if (WHPro.config.DatabaseType == TDBAccessType.ACCESS) {
                Query = @"SELECT DISTINCT (PriceGroup + 11) AS Id, Switch(PriceGroup = 0 , 'Hа едрo...' , PriceGroup = 1 , 'Hа дребнo...' , PriceGroup = 2 , 'Ценова група 1' , PriceGroup = 3 , 'Ценова група 2' , PriceGroup = 4 , 'Ценова група 3' , PriceGroup = 5 , 'Ценова група 4'  , PriceGroup = 6 , 'Ценова група 5' , PriceGroup = 7 , 'Ценова група 6'  , PriceGroup = 8 , 'Ценова група 7'  , PriceGroup = 9 , 'Ценова група 8') AS Name, NULL AS SortIndex FROM partners";
            } else {
                Query = @"SELECT DISTINCT (PriceGroup + 11) AS Id, (CASE PriceGroup WHEN 0 THEN 'Hа едрo...' WHEN 1 THEN 'Hа дребнo...' WHEN 2 THEN 'Ценова група 1' WHEN 3 THEN 'Ценова група 2' WHEN 4 THEN 'Ценова група 3' WHEN 5 THEN 'Ценова група 4'  WHEN 6 THEN 'Ценова група 5' WHEN 7 THEN 'Ценова група 6'  WHEN 8 THEN 'Ценова група 7'  WHEN 9 THEN 'Ценова група 8' END) AS Name, NULL AS SortIndex FROM partners";
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes an option result from the objects table filtered on ID = -2. Code fills the Id,
        /// group and name columns, and the price modifiers are zero.
        /// </summary>
        public DbDataReader GetOptions() {
            return ExecuteReader(@"SELECT Code AS Id, Code AS OptionGroupId, Code AS Name, 0 AS PriceModifierType, 0 AS PriceModifierValue, NULL AS IsRequired, NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Product classes are the distinct non-blank Catalog2 values. The attribute queries below
        /// key their per-class rows on the same Catalog2 text.
        /// </summary>
        public DbDataReader GetProductClasses() {
            return ExecuteReader(@"SELECT DISTINCT [Catalog2] AS Id, [Catalog2] AS Name, NULL AS SortIndex FROM Goods WHERE [Catalog2] " +
              @"NOT IN ('',' ') AND LEN(Catalog2)>0");
        }

        /// <summary>
        /// Emits two attributes, Description and Barcode, marked searchable and comparable and
        /// shown after the description and in a tab. Outside MySql each gets a fixed Id and Code,
        /// and UNION collapses the per-goods rows into one row per attribute, as long as some goods
        /// in the filtered groups has a non-blank Catalog2. On MySql the Id and Code are built per
        /// class, so class "Shoes" yields "DescriptionShoes" and "BarcodeShoes".
        /// </summary>
        public DbDataReader GetAttributes() {
            string Query = "SELECT DISTINCT 'Description' AS Id, 'Description' AS Code, 'Описание' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex  FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + @" UNION SELECT DISTINCT 'Barcode' AS Id, 'Barcode' AS Code, 'Баркод' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable,  0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            // MySql replaces the fixed Ids with per-class ones built with CONCAT.
            // GetProductClassXAttributes and GetProductAttributeValues use the matching form for
            // each dialect.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = @"SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, CONCAT('Description', Catalog2) AS Code, 'Описание' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + @" UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, CONCAT('Barcode', Catalog2) AS Code, 'Баркод' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes attribute options from Store rows with non-negative quantity and ID = -2. The
        /// store row ID is the Id, GoodID the attribute and Lot the display text.
        /// </summary>
        public DbDataReader GetAttributeOptions() {
            string Query = @"SELECT DISTINCT Store.ID AS Id, GoodID AS AttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty >= 0 AND ID = -2";
            // When SyncObject is set, objects.Find positions the lookup on that object, and its
            // Object.ID then limits the rows to that location.
            if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                this.WHPro.objects.Find(Program.parameters.SyncObject);
                Query = "SELECT DISTINCT Store.ID AS Id, GoodID AS AttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty >= 0 AND ObjectID = " + this.WHPro.objects.Object.ID + "  AND ID = -2";
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes attribute intervals from objects filtered on ID = -2. From and To are bracketed
        /// because both are SQL reserved words.
        /// </summary>
        public DbDataReader GetAttributeIntervals() {
            return ExecuteReader(@"SELECT Code AS Id, Code AS AttributeId, Code AS Name, 0 AS [From], 0 AS [To], NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Links each product class to the Description and Barcode attributes. The link Id is the
        /// attribute name followed by the Catalog2 text, for example "DescriptionShoes". Outside
        /// MySql the AttributeId is the fixed 'Description' or 'Barcode', matching GetAttributes in
        /// that dialect.
        /// </summary>
        public DbDataReader GetProductClassXAttributes() {
            string Query = @"SELECT DISTINCT 'Description'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Description' AS AttributeId  " +
              @" FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + " UNION SELECT DISTINCT 'Barcode'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Barcode' AS AttributeId  " +
              @" FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            // On MySql the AttributeId is the per-class CONCAT form, again matching that dialect's
            // GetAttributes Ids. MySql needs CONCAT because + does not join strings there.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = @"SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, Catalog2 AS ProductClassId, CONCAT('Description', Catalog2) AS AttributeId " +
                  @" FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + " UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, Catalog2 AS ProductClassId, CONCAT('Barcode', Catalog2) AS AttributeId " +
                  @" FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }

            return ExecuteReader(Query);
        }

        /// <summary>
        /// Gives per-class attribute definitions named Description and Barcode, keyed by attribute
        /// name plus Catalog2 as in the links above. Type and Validator are zero.
        /// </summary>
        public DbDataReader GetProductClassAttributes() {
            string Query = "SELECT DISTINCT 'Description'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Description' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + " UNION SELECT DISTINCT 'Barcode'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Barcode' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            // Same rows, with CONCAT in place of + for MySql string joining.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = "SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, Catalog2 AS ProductClassId, 'Description' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter + " UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, Catalog2 AS ProductClassId, 'Barcode' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Turns Store rows with positive quantity into attribute values: the store row ID is the
        /// Id, the goods ID the owning attribute and the lot the display text. Unlike
        /// GetAttributeOptions, rows with zero quantity are left out.
        /// </summary>
        public DbDataReader GetProductClassAttributeValues() {
            string Query = @"SELECT DISTINCT Store.ID AS Id, GoodID AS ProductClassAttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty > 0";
            // With SyncObject set, rows are limited to the Object.ID that Find positions on.
            if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                this.WHPro.objects.Find(Program.parameters.SyncObject);
                Query = "SELECT DISTINCT Store.ID AS Id, GoodID AS ProductClassAttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty > 0 AND ObjectID = " + this.WHPro.objects.Object.ID;
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes attribute intervals from objects filtered on ID = -2, as GetAttributeIntervals
        /// does.
        /// </summary>
        public DbDataReader GetProductClassAttributeIntervals() {
            return ExecuteReader(@"SELECT Code AS Id, Code AS ProductClassAttributeId, Code AS Name, 0 AS [From], 0 AS [To], NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Reads goods with a non-blank Code in the filtered groups that are not deleted and whose
        /// IsVeryUsed is in Program.parameters.Usability, which is spliced in as an IN list. The
        /// Price column is whatever field name SyncPriceOutField holds. Quantity sums Store.Qtty
        /// across all locations, and a goods with no store rows gets NULL from SUM. EntryDate is
        /// the latest UserRealTime among the goods' operations.
        /// </summary>
        public DbDataReader GetProducts() {
            string Query = @"SELECT ID AS Id, Catalog2 AS ProductClassId, Code AS Code, Name AS Name, GroupID AS CategoryId, Catalog1 AS ManufacturerId, 1 AS IsActive, " +
              Program.parameters.SyncPriceOutField + " AS Price, Ratio AS Weight, Description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID) AS Quantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS EntryDate " +
              @" FROM Goods a WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            // Object-scoped form: identical except for the ObjectID filter inside the quantity
            // subquery, so Quantity counts only stock at the configured location.
            if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                this.WHPro.objects.Find(Program.parameters.SyncObject);
                Query = @"SELECT ID AS Id, Catalog2 AS ProductClassId, Code AS Code, Name AS Name, GroupID AS CategoryId, Catalog1 AS ManufacturerId, 1 AS IsActive, " +
                  Program.parameters.SyncPriceOutField + " AS Price, Ratio AS Weight, Description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID AND b.ObjectID = " + this.WHPro.objects.Object.ID + ") AS Quantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS EntryDate " +
                  @" FROM Goods a WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            }
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Gives each product two values: its Description text and its Barcode1. The Ids append the
        /// goods ID, so goods 57 yields "Description57" and "Barcode57", which are unique across
        /// products. Rows need a Catalog2 other than a single space and pass the same group,
        /// deletion and usability filters as GetProducts.
        /// </summary>
        public DbDataReader GetProductAttributeValues() {
            // On MySql the AttributeId carries the Catalog2 suffix to match the per-class
            // attribute Ids. Elsewhere it is the fixed name.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                return ExecuteReader(@"SELECT CONCAT('Description' , CAST(a.ID AS varchar(10))) AS Id, a.ID AS ProductId, CONCAT('Description', Catalog2) AS AttributeId, NULL AS AttributeOptionId, Description AS [Value] FROM Goods a WHERE a.Catalog2<>' ' AND  a.GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability + @" UNION SELECT CONCAT('Barcode' , CAST(a.ID AS varchar(10))) AS Id, a.ID AS ProductId, CONCAT('Barcode', Catalog2) AS AttributeId, NULL AS AttributeOptionId, Barcode1 AS [Value] FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability);
            } else {
                return ExecuteReader(@"SELECT 'Description' + CAST(a.ID AS varchar(10)) AS Id, a.ID AS ProductId, 'Description' AS AttributeId, NULL AS AttributeOptionId, Description AS [Value] FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability + @" UNION SELECT 'Barcode' + CAST(a.ID AS varchar(10)) AS Id, a.ID AS ProductId, 'Barcode' AS AttributeId, NULL AS AttributeOptionId, Barcode1 AS [Value] FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability);
            }
        }

        /// <summary>
        /// Builds one UNION branch for each price group 0 to 9. Branch k gives CustomerGroupId k +
        /// 11 and the price column PriceOut(k+1), so price group 3 maps to group 14 with PriceOut4.
        /// Goods are cross joined with Partners filtered to that price group, so a branch returns
        /// rows only if at least one partner has that group, and DISTINCT removes the duplicates
        /// the join creates. Every branch except the group 12 branch also requires its price to be
        /// above 0.
        /// </summary>
        public DbDataReader GetProductWholesalePrices() {
            return ExecuteReader(@"SELECT 
                                    DISTINCT a.ID AS ProductId, 11 AS CustomerGroupId, 1 AS Quantity, (case (PriceOut1) WHEN 0 then PriceOut2 else PriceOut1 end) AS Price " +
              @"FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut1 > 0 AND b.PriceGroup = 0 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 12 AS CustomerGroupId, 1 AS Quantity, PriceOut2 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter +
              @" AND b.PriceGroup = 1 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 13 AS CustomerGroupId, 1 AS Quantity, PriceOut3 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut3 > 0 AND b.PriceGroup = 2 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 14 AS CustomerGroupId, 1 AS Quantity, PriceOut4 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut4 > 0 AND b.PriceGroup = 3 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 15 AS CustomerGroupId, 1 AS Quantity, PriceOut5 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut5 > 0 AND b.PriceGroup = 4 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 16 AS CustomerGroupId, 1 AS Quantity, PriceOut6 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut6 > 0 AND b.PriceGroup = 5 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 17 AS CustomerGroupId, 1 AS Quantity, PriceOut7 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut7 > 0 AND b.PriceGroup = 6 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 18 AS CustomerGroupId, 1 AS Quantity, PriceOut8 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut8 > 0 AND b.PriceGroup = 7 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 19 AS CustomerGroupId, 1 AS Quantity, PriceOut9 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut9 > 0 AND b.PriceGroup = 8 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              @"SELECT DISTINCT a.ID AS ProductId, 20 AS CustomerGroupId, 1 AS Quantity, PriceOut10 " +
              @"AS Price FROM Goods a, Partners b WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + @" AND PriceOut10 > 0 AND b.PriceGroup = 9 " +
              @"AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability);
        }

        /// <summary>
        /// Shapes product-to-option-group links from objects filtered on ID = -2, with Name in both
        /// columns.
        /// </summary>
        public DbDataReader GetProductOptionGroups() {
            string Query = @"SELECT Name AS ProductID, Name AS OptionGroupId FROM objects WHERE ID = -2";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes the order-status result from goods filtered on ID = -1, with both columns NULL.
        /// </summary>
        public DbDataReader GetNotSynchronizedOrders() {
            return ExecuteReader("SELECT NULL AS OrderID, NULL AS OrderStatus FROM goods WHERE ID = -1");
        }

        /// <summary>
        /// Returns one default image per listed product. The goods ID is both the image Id and the
        /// ProductId, and the goods Code is returned as the image URI. The filters match
        /// GetProducts, so every image row has a matching product row.
        /// </summary>
        public DbDataReader GetProductImages() {
            return ExecuteReader(@"SELECT Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods " +
              @"WHERE Code NOT IN ('',' ') AND LEN(CODE)>0  AND GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " +
              Program.parameters.Usability);
        }

        /// <summary>
        /// Returns the single goods row for productImage.Id, in the same shape as GetProductImages.
        /// The Id is concatenated into the text as it stands.
        /// </summary>
        public DbDataReader GetProductImageData(ProductImage productImage) {
            // MySql takes LIMIT 1 at the end, while other databases use TOP 1 after SELECT.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                return ExecuteReader(@"SELECT  Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods " +
                 @"WHERE Id=" + productImage.Id + " LIMIT 1");
            } else 
            return ExecuteReader(@"SELECT TOP 1 Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods " +
              @"WHERE Id=" + productImage.Id);

        }

        /// <summary>
        /// Returns one file per listed product, using the goods Code as URI, original name and
        /// display name, with size 0 and a fixed 'txt' extension. The filters match GetProducts.
        /// </summary>
        public DbDataReader GetProductFiles() {
            return ExecuteReader(@"SELECT Id, Id AS ProductId, Code AS FileUri, Code AS OriginalName, Code AS DisplayName, 0 AS FileSize,'txt' AS Extension, NULL AS SortIndex FROM goods " +
              @"WHERE Code NOT IN ('',' ') AND LEN(CODE)>0  AND GroupID in " + Program.GroupFilter + @" AND Deleted = 0 AND IsVeryUsed IN " +
              Program.parameters.Usability);
        }

        /// <summary>
        /// Turns each Store row of a listed goods into a variant. The store ID is the variant Id,
        /// the goods ID the product, and Code is the goods code, a hyphen and the store ID; Lots
        /// supplies the serial number and location. The query is chosen in layers: the generic
        /// form, then an Access form, then a MySql form, and a later matching block overwrites the
        /// earlier text.
        /// </summary>
        public DbDataReader GetProductVariants() {
            string Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CAST(store.ID AS Char(10))) AS Code, " +
              Program.parameters.SyncPriceOutField + @" AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
              @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
              Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
            // Object-scoped generic form. WHPro.objects.Find must run before Object.ID is read.
            if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                WHPro.objects.Find(Program.parameters.SyncObject);
                Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CAST(store.ID AS Char(10))) AS Code, " +
                  Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
                  @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
                  Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
            }

            // Access replaces CAST with CSTR for the code suffix and drops the DECIMAL cast of the
            // weight.
            if (WHPro.config.DatabaseType == TDBAccessType.ACCESS) {
                Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CSTR(store.ID)) AS Code, " +
                  Program.parameters.SyncPriceOutField + @" AS Price, goods.Ratio AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
                  @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
                  Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
                // Object-scoped Access form, built the same way with the added ObjectID filter.
                if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                    WHPro.objects.Find(Program.parameters.SyncObject);
                    Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CSTR(store.ID)) AS Code, " +
                      Program.parameters.SyncPriceOutField + " AS Price, goods.Ratio AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
                      @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
                      Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
                }
            }

            // MySql joins the code parts with CONCAT, because + does not concatenate strings
            // there.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, CONCAT(goods.Code,'-', CAST(store.ID AS Char(10))) AS Code, " +
                   Program.parameters.SyncPriceOutField + @" AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
                   @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
                   Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
                // Object-scoped MySql form.
                if (!String.IsNullOrEmpty(Program.parameters.SyncObject)) {
                    WHPro.objects.Find(Program.parameters.SyncObject);
                    Query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, CONCAT(goods.Code ,'-', CAST(store.ID AS Char(10))) AS Code, " +
                      Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, (store.Qtty) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store " +
                      @"WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " +
                      Program.parameters.Usability + @" AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
                }
            }

            return ExecuteReader(Query);
        }

        /// <summary>
        /// Shapes variant-option links from Store filtered on ID = -2, with both columns NULL.
        /// </summary>
        public DbDataReader GetProductVariantOptions() {
            string Query = @"SELECT NULL AS ProductVariantId, NULL AS OptionId FROM Store WHERE ID = -2";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Links each positive-quantity store row to one local option for each enabled Option1,
        /// Option2 or Option3 setting, joined by UNION through AddQuery. The LocalOptionId uses the
        /// same form as GetLocalOptions' Id: a prefix, then the lot, serial number or location
        /// text, then the goods ID. For example, lot "L3" of goods 57 gives "option1L357".
        /// </summary>
        public DbDataReader GetProductVariantLocalOptions() {
            string Query = String.Empty;

            if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option1' + Lot + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option2' + SerialNo + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option3' + Location + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);

            // The MySql block discards the + form and rebuilds the same branches with CONCAT.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = String.Empty;

                if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option1' , Lot , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option2' , SerialNo , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option3' , Location , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            }
            // With no option configured, a query on ID = -2 takes the place of empty SQL text.
            if (String.IsNullOrEmpty(Query)) Query = @"SELECT NULL AS ProductVariantId, NULL AS LocalOptionGroupId FROM Store WHERE ID = -2";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Each enabled option adds the same branch: every positive-quantity store row priced at
        /// PriceOut2 for customer group 12 at quantity 1. Because UNION removes duplicate rows,
        /// one, two or three enabled options give the same rows; the settings only decide whether
        /// any branch is built.
        /// </summary>
        public DbDataReader GetProductVariantWholesalePrices() {
            string Query = String.Empty;

            if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);

            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = String.Empty;

                if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT store.ID AS Id, store.ID AS ProductVariantId, 12 AS CustomerGroupId, Goods.PriceOut2 AS Price, 1 AS Quantity FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            }
            // With no option configured, a query on ID = -2 with the expected columns is returned.
            if (String.IsNullOrEmpty(Query)) Query = Query = @"SELECT NULL AS Id, NULL AS ProductVariantId, NULL AS CustomerGroupId, NULL AS Quantity, NULL AS Price FROM objects WHERE ID = -2";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Builds an expression from the enabled option columns, in the order Lot, SerialNo,
        /// Location. It returns that expression's distinct values, as both Id and ImageUri, over
        /// positive-quantity store rows in the filtered groups. With Option1 and Option3 set, the
        /// expression is "Lot + Location" or, on MySql, "CONCAT(Lot, Location)".
        /// </summary>
        public DbDataReader GetProductVariantImageData(ProductVariant productVariant) {
            string Query = String.Empty; ;
            Query = "SELECT NULL AS ImageUri FROM objects WHERE ID = -2";
            List<string> Options = new List<string>();
            if (!String.IsNullOrEmpty(Program.parameters.Option1)) Options.Add("Lot");
            if (!String.IsNullOrEmpty(Program.parameters.Option2)) Options.Add("SerialNo");
            if (!String.IsNullOrEmpty(Program.parameters.Option3)) Options.Add("Location");
            String condition = String.Empty;
            // With no option enabled, the query on ID = -2 is returned.
            if (Options.Count == 0) return ExecuteReader(Query);
            else {
                switch (Options.Count) {
                    // A single column is used without any joining.
                    case 1:
                        condition = Options[0];
                        break;
                    default:
                        foreach (String item in Options) {
                            if (String.IsNullOrEmpty(condition)) {
                                condition = item;
                            } else if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                                condition = condition + ", " + item;
                            } else {
                                condition = condition + " + " + item;
                            }
                        }
                        // Wraps the comma list once all columns have been added.
                        if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                            condition = "CONCAT(" + condition + ")";
                        }
                        break;
                }
                Query = " SELECT DISTINCT " + condition + " AS Id, " + condition + " AS ImageUri FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter;
                return ExecuteReader(Query);
            }
        }

        public DbDataReader GetRelatedProducts() {
            string Query = @"SELECT NULL AS Id,NULL AS ProductId,NULL AS RelatedProductId,NULL AS SortIndex FROM objects WHERE ID = -2";
            return ExecuteReader(Query);
        }

        public DbDataReader GetBundleProducts() {
            return ExecuteReader(@"SELECT Id, NULL AS ProductId, NULL AS SubProductId, NULL AS Quantity FROM goods WHERE ID = -1");
        }

        /// <summary>
        /// For each enabled option setting, makes one group per goods that has stock. The Id is the
        /// option prefix plus the goods ID, for example "option157" for goods 57, and
        /// GetLocalOptions uses the same value as LocalOptionGroupId. Name is the configured option
        /// label, passed through EscapeSql before it is quoted into the SQL. Type is fixed at 4.
        /// </summary>
        public DbDataReader GetLocalOptionGroups() {
            string Query = String.Empty;

            if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT 'option1' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option1) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT 'option2' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option2) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT 'option3' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option3) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);

            // The MySql block rebuilds the same branches with CONCAT.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = String.Empty;

                if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option1' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option1) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option2' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option2) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option3' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + EscapeSql(Program.parameters.Option3) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            }
            // With no option configured, a query on ID = -1 with the expected columns is returned.
            if (String.IsNullOrEmpty(Query)) Query = @"SELECT NULL AS Id, NULL AS ProductId, NULL AS Name, NULL AS Type, NULL AS SortIndex FROM goods WHERE ID = -1";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Turns each distinct lot, serial number or location value of a stocked goods into an
        /// option within its group. The Id puts the value between the prefix and the goods ID
        /// ("option1" + "L3" + "57"), and the value itself is the Name. Price modifiers, required
        /// flag and sort index are returned as NULL.
        /// </summary>
        public DbDataReader GetLocalOptions() {
            string Query = String.Empty;

            if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT ('option1' + Lot + CAST(GoodID AS varchar(10))) AS Id, " +
              @"'option1' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, Lot AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue," +
              @"NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT ('option2' + SerialNo + CAST(GoodID AS varchar(10))) AS Id, " +
              @"'option2' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, SerialNo AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue," +
              @"NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT ('option3' + Location + CAST(GoodID AS varchar(10))) AS Id, " +
              @"'option3' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, Location AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue," +
              @"NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);

            // The MySql block rebuilds the same branches with CONCAT.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                Query = String.Empty;

                if (!String.IsNullOrEmpty(Program.parameters.Option1)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option1' , Lot , CAST(GoodID AS varchar(10))) AS Id, " +
                  @"CONCAT('option1' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, Lot AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option2)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option2' , SerialNo , CAST(GoodID AS varchar(10))) AS Id, " +
                  @"CONCAT('option2' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, SerialNo AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
                if (!String.IsNullOrEmpty(Program.parameters.Option3)) Query = AddQuery(Query, " SELECT DISTINCT CONCAT('option3' , Location , CAST(GoodID AS varchar(10))) AS Id, " +
                  @"CONCAT('option3' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, Location AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots, Goods WHERE Lots.ID = Store.LotID AND Qtty > 0 AND Store.GoodID = Goods.Id AND Goods.GroupID in " + Program.GroupFilter);
            }
            // With no option configured, a query on ID = -1 with the expected columns is returned.
            if (String.IsNullOrEmpty(Query)) Query = @"SELECT NULL AS Id, NULL AS LocalOptionGroupId, NULL AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store WHERE ID = -1";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Lists partners whose Code, eMail and CardNumber are all non-blank. Code is the customer
        /// Id, PriceGroup + 11 the group as in GetCustomerGroups, and CardNumber the Password
        /// column, which is the same field SaveCustomer fills from customer.Password.
        /// </summary>
        public DbDataReader GetCustomers() {
            string Query = @"SELECT partners.Code AS Id, (partners.PriceGroup + 11) AS GroupID, partners.eMail, partners.CardNumber AS [Password], 0 AS Status " +
              @"FROM partners WHERE partners.Code NOT IN " +
              @"('',' ') AND LEN(partners.Code)>0 AND partners.eMail NOT IN ('',' ') AND LEN(partners.eMail)>0 AND partners.CardNumber NOT IN ('',' ') AND LEN(partners.CardNumber)>0";
            return ExecuteReader(Query);
        }

        /// <summary>
        /// Returns one address per partner that has a Code and an eMail, marked as the default for
        /// both billing and shipping. MOL fills FirstName, and the last name, state and country
        /// name are placeholders next to a fixed country code 'BG'. CustomerId is the partner Code,
        /// matching GetCustomers' Id.
        /// </summary>
        public DbDataReader GetCustomerAddresses() {
            return ExecuteReader(@"SELECT " +
              @"partners.ID AS Id, Code AS CustomerId, MOL AS FirstName,' ' AS LastName, " +
              @"partners.Phone AS Phone, partners.Fax AS Fax, Company AS Company, Address AS AddressLine1, Address2 AS AddressLine2, " +
              @"partners.City AS City, ' ' AS StateCode, NULL AS StateName, 'BG' AS CountryCode, ' ' AS CountryName,TaxNo AS VatNumber, " +
              @"1 AS IsDefaultBillingAddress, 1 AS IsDefaultShippingAddress FROM partners WHERE Code NOT IN ('',' ') AND LEN(CODE)>0 AND eMail NOT IN ('',' ') AND LEN(eMail)>0");
        }

        /// <summary>
        /// Shapes option groups from objects filtered on ID = -2, with all columns NULL.
        /// </summary>
        public DbDataReader GetOptionGroups() {
            string Query = @"SELECT NULL AS Id, NULL AS Name, NULL AS Type FROM objects WHERE ID = -2";
            return ExecuteReader(Query);
        }

        #endregion
        #region Write Methods

        /// <summary>
        /// Finds the partner by e-mail, and an absent ID becomes 0 before Find. When Find does not
        /// report Successful, a new partner is created with the customer Id as Code, single spaces
        /// in the other text fields, the ObviZa group and retail pricing. A found partner takes the
        /// customer's e-mail, while its card number and Note1 are replaced only by non-empty
        /// incoming values.
        /// </summary>
        public void SaveCustomer(Customer customer) {
            object o = null;
            // The TOP 1 form runs first, and for MySql the LIMIT 1 form then replaces its result.
            o = WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = '" + EscapeSql(customer.Email) + "'");
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                o = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = '" + EscapeSql(customer.Email) + "' LIMIT 1");
            }
            Int32 partner = (o == null) ? 0 : Convert.ToInt32(o);
            if (WHPro.partners.Find(partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                TPartner NewPartner = new TPartner();
                NewPartner.Code = customer.Id;
                NewPartner.Company = " ";
                NewPartner.Bulstat = " ";
                NewPartner.Address = " ";
                NewPartner.Phone = " ";
                NewPartner.Fax = " ";
                NewPartner.email = customer.Email;
                NewPartner.TaxNo = " ";
                NewPartner.MOL = " ";
                NewPartner.City = " ";
                NewPartner.Search = NewPartner.Company;
                NewPartner.DisplayAddress = " ";
                NewPartner.DisplayCompany = " ";
                NewPartner.DisplayCity = " ";
                NewPartner.DisplayPhone = " ";
                NewPartner.DisplayMOL = NewPartner.MOL;
                NewPartner.GroupID = ObviZaPartnerGroup;
                NewPartner.PriceGroup = GoodPriceGroup.ByRetailPrice;
                NewPartner.Discount = 0;
                NewPartner.BankAcct = " ";
                NewPartner.BankCode = " ";
                NewPartner.BankName = " ";
                NewPartner.BankVATAcct = " ";
                NewPartner.Type = PartnerType.OwnFirm;
                NewPartner.Note1 = customer.CustomData;
                NewPartner.Note2 = " ";
                NewPartner.IsVeryUsed = true;
                NewPartner.Disabled = false;
                NewPartner.CardNumber = customer.Password;
                // Add works on the lookup's current Partner, so the new record is assigned to it
                // first.
                WHPro.partners.Partner = NewPartner;
                Boolean b;
                b = WHPro.partners.Add();
            } else {
                TPartner Partner = new TPartner();
                Partner = WHPro.partners.Partner;
                // Afterwards email equals customer.Email in every case; the comparison only
                // decides whether the same value is written again.
                if (String.IsNullOrEmpty(Partner.email.Trim()) || Partner.email != customer.Email) Partner.email = customer.Email;
                // The password replaces the stored card number only when it is non-empty. If the
                // card number is still empty afterwards, the next line stores a single space.
                if ((String.IsNullOrEmpty(Partner.CardNumber.Trim()) || Partner.CardNumber != customer.Password) && !String.IsNullOrEmpty(customer.Password)) Partner.CardNumber = customer.Password;
                if (String.IsNullOrEmpty(Partner.CardNumber)) Partner.CardNumber = " ";
                // Custom data follows the same rule: Note1 is replaced only by a non-empty value
                // and falls back to a single space.
                if ((String.IsNullOrEmpty(Partner.Note1.Trim()) || Partner.Note1 != customer.CustomData) && !String.IsNullOrEmpty(customer.CustomData)) Partner.Note1 = customer.CustomData;
                if (String.IsNullOrEmpty(Partner.Note1)) Partner.Note1 = " ";
                WHPro.partners.Partner = Partner;
                Boolean b;
                b = WHPro.partners.Edit();
            }
        }

        /// <summary>
        /// Applies only addresses flagged as the default billing or shipping address and ignores
        /// the rest. The partner is found by customerAddress.CustomerId, and each field takes the
        /// incoming value when it is non-empty and keeps the stored one otherwise. The Display
        /// fields copy the final values, except DisplayAddress, which comes from AddressLine2.
        /// </summary>
        public void SaveCustomerAddress(CustomerAddress customerAddress) {
            if ((!Convert.ToBoolean(customerAddress.IsDefaultBillingAddress)) && (!Convert.ToBoolean(customerAddress.IsDefaultShippingAddress))) return;
            if (WHPro.partners.Find(customerAddress.CustomerId) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                TPartner Partner = new TPartner();
                Partner = WHPro.partners.Partner;
                Partner.Address = String.IsNullOrEmpty(customerAddress.AddressLine1) ? WHPro.partners.Partner.Address : customerAddress.AddressLine1;
                Partner.Phone = String.IsNullOrEmpty(customerAddress.Phone) ? WHPro.partners.Partner.Phone : customerAddress.Phone;
                Partner.Fax = String.IsNullOrEmpty(customerAddress.Fax) ? WHPro.partners.Partner.Fax : customerAddress.Fax;
                Partner.TaxNo = String.IsNullOrEmpty(customerAddress.VatNumber) ? WHPro.partners.Partner.TaxNo : customerAddress.VatNumber;
                // MOL is the first and last name joined by a space, or Company when both are
                // blank; the next line then lets Company fall back to MOL. For first name "Ana"
                // and no last name, MOL is "Ana " with the trailing space kept.
                Partner.MOL = String.IsNullOrEmpty((customerAddress.FirstName + " " + customerAddress.LastName).Trim()) ? customerAddress.Company : (customerAddress.FirstName + " " + customerAddress.LastName);
                Partner.Company = String.IsNullOrEmpty(customerAddress.Company) ? Partner.MOL : customerAddress.Company;
                Partner.City = String.IsNullOrEmpty(customerAddress.City) ? WHPro.partners.Partner.City : customerAddress.City;
                Partner.DisplayAddress = String.IsNullOrEmpty(customerAddress.AddressLine2) ? WHPro.partners.Partner.DisplayAddress : customerAddress.AddressLine2;
                Partner.DisplayCompany = Partner.Company;
                Partner.DisplayCity = Partner.City;
                Partner.DisplayPhone = Partner.Phone;
                Partner.DisplayMOL = Partner.MOL;
                Partner.Note1 = String.IsNullOrEmpty(customerAddress.CustomData) ? WHPro.partners.Partner.Note1 : customerAddress.CustomData;
                WHPro.partners.Partner = Partner;
                Boolean b;
                b = WHPro.partners.Edit();
            }
        }

        /// <summary>
        /// Creates one warehouse document per store order. SyncOperationType 2 builds a
        /// SaleOperation checked by SaleExist, and any other value builds an OrderOperation checked
        /// by OrderExist. A successful Save increments Program.ordersCount. A failed Save shows the
        /// invalid column name when one is reported.
        /// </summary>
        public void SaveOrder(ObviZaOrder order) {
            if (Program.parameters.SyncOperationType == 2) {
                // GetPartner sets WHPro.partners.Partner from the order's e-mail, and Init below
                // reads that partner.
                GetPartner(order);

                // Falls back to object 1 when the configured SyncObject is not found.
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                    WHPro.objects.Find(1);
                }

                // The trailing semicolon keeps the prefix match exact: "Document4;" does not match
                // a note that starts with "Document42;".
                String Note = "Document" + order.Id + ";";

                if (SaleExist(Note)) return;

                operation = new SaleOperation(WHPro);
                (operation as SaleOperation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                // The note records the status name. An OrderStatusId outside 1 to 10 is written as
                // its number, because enum ToString falls back to the numeric value.
                operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                // Spreads any difference between the item sum and order.Total over every line
                // price. Items 2 × 10 and 1 × 30 sum to 50; with an order total of 45 the factor
                // is 0.9, so the prices become 9 and 27. A zero item sum leaves the factor at 1.
                decimal Total = order.Items.Sum(item => item.Price * item.Quantity);
                decimal CouponInfluence = (decimal)1;
                if ((Total != order.Total) && (Total != (decimal)0)) {
                    CouponInfluence = order.Total / Total;
                }
                foreach (OrderItem item in order.Items) {
                    // GetGoodID returns 1 when no code or barcode matches, so an unknown product
                    // code goes onto goods 1.
                    Int32 GoodID = GetGoodID(item.ProductCode);
                    WHPro.goods.Find(GoodID);
                    String lo1 = "", lo2 = "", lo3 = "";
                    // Up to three local option names are passed in order. Missing or null entries
                    // become empty strings, and any entries past the third are ignored.
                    if ((item.LocalOptions != null) && (item.LocalOptions.Length > 0)) {
                        if ((item.LocalOptions.Length > 0) && (item.LocalOptions[0] != null)) lo1 = item.LocalOptions[0].Name;
                        if ((item.LocalOptions.Length > 1) && (item.LocalOptions[1] != null)) lo2 = item.LocalOptions[1].Name;
                        if ((item.LocalOptions.Length > 2) && (item.LocalOptions[2] != null)) lo3 = item.LocalOptions[2].Name;
                    }
                    operation.AddByID(GoodID, item.Quantity, Convert.ToDouble(item.Price * CouponInfluence), lo1, lo2, lo3);
                }
                if (operation.Save()) {
                    Program.ordersCount++;
                    
                } else
                    if (operation.InvalidData.HasValue) MessageBox.Show(operation.InvalidData.Value.ColumnName);
            } else {
                // Order path: the same steps as the sale path, but with OrderOperation and
                // OrderExist and without local options on the lines.
                GetPartner(order);

                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                    WHPro.objects.Find(1);
                }

                String Note = "Document" + order.Id + ";";

                if (OrderExist(Note)) return;

                operation = new OrderOperation(WHPro);
                (operation as OrderOperation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                decimal Total = order.Items.Sum(item => item.Price * item.Quantity);
                decimal CouponInfluence = (decimal)1;
                if ((Total != order.Total) && (Total != (decimal)0)) {
                    CouponInfluence = order.Total / Total;
                }
                foreach (OrderItem item in order.Items) {
                    Int32 GoodID = GetGoodID(item.ProductCode);
                    WHPro.goods.Find(GoodID);
                    operation.AddByID(GoodID, item.Quantity, Convert.ToDouble(item.Price * CouponInfluence));
                }
                if (operation.Save()) {
                    Program.ordersCount++;
                } else
                    if (operation.InvalidData.HasValue) MessageBox.Show(operation.InvalidData.Value.ColumnName);
            }
        }

        /// <summary>
        /// For an order with no matching operation yet, creates the operation the same way
        /// SaveOrder does. When one exists, it appends ";" and the new status name to the first
        /// matching note, so "Document42;New" becomes "Document42;New;InProgress". The UPDATE
        /// applies to every operation of the same type with that Acct. The sale path uses operation
        /// type 2 and the order path type 19.
        /// </summary>
        public void UpdateOrderStatus(ObviZaOrder order) {
            if (Program.parameters.SyncOperationType == 2) {
                GetPartner(order);
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                    WHPro.objects.Find(1);
                }
                String Note = "Document" + order.Id + ";";
                if (!SaleExist(Note)) {
                    operation = new SaleOperation(WHPro);
                    (operation as SaleOperation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                    operation.baseOperation.DocDate = DateTime.Now;
                    operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    decimal Total = order.Items.Sum(item => item.Price * item.Quantity);
                    decimal CouponInfluence = (decimal)1;
                    if ((Total != order.Total) && (Total != (decimal)0)) {
                        CouponInfluence = order.Total / Total;
                    }
                    foreach (OrderItem item in order.Items) {
                        Int32 GoodID = GetGoodID(item.ProductCode);
                        WHPro.goods.Find(GoodID);
                        String lo1 = "", lo2 = "", lo3 = "";
                        if ((item.LocalOptions != null) && (item.LocalOptions.Length > 0)) {
                            if ((item.LocalOptions.Length > 0) && (item.LocalOptions[0] != null)) lo1 = item.LocalOptions[0].Name;
                            if ((item.LocalOptions.Length > 1) && (item.LocalOptions[1] != null)) lo2 = item.LocalOptions[1].Name;
                            if ((item.LocalOptions.Length > 2) && (item.LocalOptions[2] != null)) lo3 = item.LocalOptions[2].Name;
                        }
                        operation.AddByID(GoodID, item.Quantity, Convert.ToDouble(item.Price * CouponInfluence), lo1, lo2, lo3);
                    }
                    if (operation.Save()) {
                        Program.ordersCount++;
                    } else
                        if (operation.InvalidData.HasValue) MessageBox.Show(operation.InvalidData.Value.ColumnName);
                } else {
                    DataSet DS;
                    // Rows[0] exists because SaleExist has just found a type 2 note with the same
                    // prefix.
                    DS = WHPro.dbApp.ExecuteDataset("SELECT a.Acct, a.Note FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + EscapeSql(Note) + "%'", "operations");
                    int Acct = Convert.ToInt32(DS.Tables[0].Rows[0]["Acct"]);
                    string C = DS.Tables[0].Rows[0]["Note"].ToString() + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    // The combined note is escaped before it is quoted into the UPDATE, since an
                    // earlier status or order text may contain quotes.
                    WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = '" + EscapeSql(C) + "' WHERE OperType = 2 AND Acct = " + Acct.ToString());
                }
            } else {
                GetPartner(order);
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                    WHPro.objects.Find(1);
                }
                String Note = "Document" + order.Id + ";";
                if (!OrderExist(Note)) {
                    operation = new OrderOperation(WHPro);
                    (operation as OrderOperation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                    operation.baseOperation.DocDate = DateTime.Now;
                    operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    decimal Total = order.Items.Sum(item => item.Price * item.Quantity);
                    decimal CouponInfluence = (decimal)1;
                    if ((Total != order.Total) && (Total != (decimal)0)) {
                        CouponInfluence = order.Total / Total;
                    }
                    foreach (OrderItem item in order.Items) {
                        Int32 GoodID = GetGoodID(item.ProductCode);
                        WHPro.goods.Find(GoodID);
                        // This path also scales the quantity by the goods Ratio when Ratio is
                        // positive: 4 ordered with Ratio 0.5 becomes 2. A Ratio of 0 or less
                        // leaves the quantity unchanged. WHPro.goods.Find must run first so that
                        // Good refers to this goods.
                        double price = Convert.ToDouble(item.Price * CouponInfluence);
                        double quantity = item.Quantity;
                        if (WHPro.goods.Good.Ratio > 0) quantity *= WHPro.goods.Good.Ratio;
                        operation.AddByID(GoodID, quantity, price);
                    }
                    if (operation.Save()) {
                        Program.ordersCount++;
                        return;
                    } else
                        if (operation.InvalidData.HasValue) MessageBox.Show(operation.InvalidData.Value.ColumnName);
                } else {
                    DataSet DS;
                    // Rows[0] exists because OrderExist has just found a type 19 note with the
                    // same prefix.
                    DS = WHPro.dbApp.ExecuteDataset("SELECT a.Acct, a.Note FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + EscapeSql(Note) + "%'", "operations");
                    int Acct = Convert.ToInt32(DS.Tables[0].Rows[0]["Acct"]);
                    string C = DS.Tables[0].Rows[0]["Note"].ToString() + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = '" + EscapeSql(C) + "' WHERE OperType = 19 AND Acct=" + Acct.ToString());
                }
            }
        }

        public void SetOrderSynchronized(ObviZaOrder order) {
        }

        #endregion

        #endregion


        /// <summary>
        /// Names for OrderStatusId values 1 to 10. The name, not the number, is written into
        /// operation notes.
        /// </summary>
        private enum OrderStates {
            Unfinished = 1,
            PaymentFailed = 2,
            PaymentPending = 3,
            New = 4,
            InProgress = 5,
            Cancelled = 6,
            OnHold = 7,
            Delivered = 8,
            Returned = 9,
            Queued = 10
        }

        #region Properties

        /// <summary>
        /// Gets or sets the connection string.
        /// </summary>
        /// <value>The connection string.</value>
        public string ConnectionString {
            get {
                return connectionString;
            }
            set {
                connectionString = value;
            }
        }

        #endregion

        #region Private/Protected Methods

        /// <summary>
        /// Loads the whole result into a DataSet and returns a DataTableReader over its first
        /// table. The reader therefore works from memory and can be read after the query has
        /// finished.
        /// </summary>
        protected DbDataReader ExecuteReader(string query) {
            // For MySql the command timeout is raised to 600 before the query, and it is not reset
            // afterwards.
            if (WHPro.dbApp.DatabaseType == Telbebex.Data.Database.DatabaseTypes.MySql) {
                Telbebex.Data.Database.CommandTimeOut = 600;
            }
            return new DataTableReader(WHPro.dbApp.ExecuteDataset(query).Tables[0]);
        }

        /// <summary>
        /// Finds the partner by the order's e-mail. If none is found, creates one from the billing
        /// fields, using Company or else "First Last" and single spaces for the required bank and
        /// note fields. If one is found, the billing data overwrite its fields, Note1 takes the
        /// customer instructions and the Display fields take the shipping data unless
        /// ShipToBillingAddress is 1. In both cases WHPro.partners.Partner is set before Add or
        /// Edit, and callers then pass it to Init.
        /// </summary>
        private void GetPartner(ObviZaOrder order) {
            TPartner Partner = new TPartner();
            object objpartner = WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = '" + EscapeSql(order.CustomerEmail) + "'");
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) {
                objpartner = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = '" + EscapeSql(order.CustomerEmail) + "' LIMIT 1");
            }
            Int32 partner = (objpartner == null) ? 0 : Convert.ToInt32(objpartner);
            if (WHPro.partners.Find(partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Successful) {
                // The new Code is the highest partner Code plus one, and an empty result falls
                // back to "1".
                Partner.Code = WHPro.dbApp.ExecuteScalar("SELECT Max(Code)+1 FROM partners").ToString();
                if (String.IsNullOrEmpty(Partner.Code)) Partner.Code = "1";
                Partner.Company = order.BillingCompany;
                Partner.Bulstat = order.BillingVatNumber;
                Partner.Address = order.BillingAddress1;
                Partner.Phone = order.BillingPhone;
                Partner.Fax = order.BillingFax;
                Partner.email = order.CustomerEmail;
                Partner.TaxNo = order.BillingVatNumber;
                Partner.MOL = order.BillingFirstName + " " + order.BillingLastName;
                if (String.IsNullOrEmpty(Partner.Company)) Partner.Company = Partner.MOL;
                Partner.City = order.BillingCity;
                Partner.Search = Partner.Company;

                Partner.DisplayAddress = Partner.Address;
                Partner.DisplayCompany = Partner.Company;
                Partner.DisplayCity = Partner.City;
                Partner.DisplayPhone = Partner.Phone;
                Partner.DisplayMOL = Partner.MOL;
                Partner.GroupID = ObviZaPartnerGroup;
                Partner.PriceGroup = GoodPriceGroup.ByRetailPrice;
                Partner.Discount = 0;
                Partner.BankAcct = " ";
                Partner.BankCode = " ";
                Partner.BankName = " ";
                Partner.BankVATAcct = " ";
                Partner.Type = PartnerType.OwnFirm;
                Partner.Note1 = " ";
                Partner.Note2 = " ";
                Partner.IsVeryUsed = true;
                Partner.Disabled = false;
                Partner.CardNumber = " ";
                WHPro.partners.Partner = Partner;
                if (!WHPro.partners.Add()) {
                }
            } else {
                Partner = WHPro.partners.Partner;
                Partner.Company = order.BillingCompany;
                Partner.Address = order.BillingAddress1;
                Partner.Phone = order.BillingPhone;
                Partner.Fax = order.BillingFax;
                Partner.email = order.CustomerEmail;
                Partner.TaxNo = order.BillingVatNumber;
                Partner.MOL = order.BillingFirstName + " " + order.BillingLastName;
                if (String.IsNullOrEmpty(Partner.Company)) Partner.Company = Partner.MOL;
                Partner.City = order.BillingCity;
                Partner.Note1 = order.CustomerInstructions;

                // When ShipToBillingAddress is 1 the Display fields repeat the billing data; any
                // other value takes the shipping fields.
                Partner.DisplayAddress = (order.ShipToBillingAddress == 1) ? order.BillingAddress1 : order.ShippingAddress1;
                Partner.DisplayCompany = (order.ShipToBillingAddress == 1) ? order.BillingCompany : order.ShippingCompany;
                Partner.DisplayCity = (order.ShipToBillingAddress == 1) ? order.BillingCity : order.ShippingCity;
                Partner.DisplayPhone = (order.ShipToBillingAddress == 1) ? order.BillingPhone : order.ShippingPhone;
                Partner.DisplayMOL = (order.ShipToBillingAddress == 1) ? order.BillingFirstName + " " + order.BillingLastName : order.ShippingFirstName + " " + order.ShippingLastName;
                WHPro.partners.Partner = Partner;
                if (!WHPro.partners.Edit()) {
                }
            }
        }

        /// <summary>
        /// Returns true when a type 19 operation has a note starting with the given prefix, escaped
        /// before quoting. With "Document&lt;id&gt;;" as the prefix, this stops the class from
        /// adding a store order that was already imported.
        /// </summary>
        private bool OrderExist(String id) {
            DataSet DS = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + EscapeSql(id) + "%'", "operations");
            return (DS.Tables[0].Rows.Count > 0);
        }

        /// <summary>
        /// Same check as OrderExist, for type 2 operations.
        /// </summary>
        private bool SaleExist(String id) {
            DataSet DS = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + EscapeSql(id) + "%'", "operations");
            return DS.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Matches the value exactly against Code, Barcode1 and Barcode2, and as a substring of
        /// Barcode3, then takes the first row returned. With no match or a NULL ID it returns 1.
        /// </summary>
        private Int32 GetGoodID(string parameter) {
            Int32 goodid = 1;
            string value = EscapeSql(parameter);
            DataSet DS = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods " +
              @"WHERE Code = '" + value + "' OR Barcode1 ='" + value + "' OR  Barcode2 =" +
              @"'" + value + "' OR Barcode3 LIKE '%" + value + "%' ", "goods");
            if (DS.Tables[0].Rows.Count > 0) {
                if (DS.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                goodid = Convert.ToInt32(DS.Tables[0].Rows[0]["ID"]);
            }
            return goodid;
        }

        /// <summary>
        /// Looks up the partner ID by Code and returns 1 when no row or a NULL ID is found.
        /// </summary>
        private long GetPartnerID(string parameter) {
            Int32 partnerid = 1;
            DataSet DS = WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + EscapeSql(parameter) + "'", "partners");
            if (DS.Tables[0].Rows.Count > 0) {
                if (DS.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                partnerid = Convert.ToInt32(DS.Tables[0].Rows[0]["ID"]);
            }
            return partnerid;
        }

        /// <summary>
        /// Looks up the object ID by Code and returns 1 when no row or a NULL ID is found.
        /// </summary>
        private long GetObjectID(string parameter) {
            Int32 objid = 1;
            DataSet DS = WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + EscapeSql(parameter) + "'", "objects");
            if (DS.Tables[0].Rows.Count > 0) {
                if (DS.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                objid = Convert.ToInt32(DS.Tables[0].Rows[0]["ID"]);
            }
            return objid;
        }

        /// <summary>
        /// Returns the ID of the partner group named ObviZa, creating the group if it is absent.
        /// Any exception, including a highest code shorter than three characters, returns group 1
        /// instead.
        /// </summary>
        private Int32 GetObviZaPartnerGroup() {
            String ID = "1";
            String Code = "";
            try {
                object o = WHPro.dbApp.ExecuteScalar("SELECT ID FROM PartnersGroups WHERE Name = 'ObviZa'");
                if (o == null) {
                    Code = WHPro.dbApp.ExecuteScalar("SELECT MAX(Code) FROM PartnersGroups").ToString();
                    // A highest code of "-1" makes the insert use 'AAA'.
                    if (Code == "-1") {
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES('AAA', 'ObviZa')");
                    } else {
                        // Moves only the third character up by one, so "AAC" becomes "AAD". The
                        // (Byte) cast keeps the low eight bits of that character before the
                        // addition.
                        Code = new string(new char[] { Code[0], Code[1], (char)((Byte)Code[2] + 1) });
                        // The new code is passed as a parameter rather than quoted into the SQL
                        // text.
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES(?, 'ObviZa')", new object[] { Code });
                    }
                    // Reads back the ID of the group that was just inserted, using its name.
                    ID = WHPro.dbApp.ExecuteScalar("SELECT ID FROM PartnersGroups WHERE Name = 'ObviZa'").ToString();
                } else {
                    ID = o.ToString();
                }
            } catch (Exception) {
                ID = "1";
            }
            return Convert.ToInt32(ID);
        }

        /// <summary>
        /// Joins SELECT branches with UNION. An empty start returns the branch alone, so "A" then
        /// "B" gives "A UNION B", and UNION also removes duplicate rows across the branches.
        /// </summary>
        private string AddQuery(string mainString, string stringToAdd) {
            if (String.IsNullOrEmpty(mainString)) {
                mainString = stringToAdd;
            } else {
                mainString = mainString + @" UNION " + stringToAdd;
            }
            return mainString;
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal: O'Neil becomes
        /// O''Neil. Null or empty input is returned unchanged.
        /// </summary>
        private string EscapeSql(string value) {
            if (String.IsNullOrEmpty(value)) return value;
            // MySql treats the backslash as an escape character in string literals, so backslashes
            // are doubled as well.
            if (WHPro.config.DatabaseType == TDBAccessType.MySql) value = value.Replace(@"\", @"\\");
            return value.Replace("'", "''");
        }

        #endregion
    }
}
