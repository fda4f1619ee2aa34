/*
 * Imports goods rows from the shared exchange table into Warehouse Pro. For each row LoadGoods
 * finds the good by code and starts from the stored record or from defaults. It then lays each
 * present, non-empty column over that record through Text and Number. It sets group and VAT group
 * for new goods only, and finally edits or adds the record.
 */
using System;
using System.Data;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using TGood = Telbebex.Common.CommonModule.TGood;
using GoodType = Telbebex.Common.CommonModule.GoodType;

namespace WarehouseDataExchange
{
    internal partial class WhObject
    {
        internal partial class ExImStruct
        {
            // Goods are matched by Code: a known good takes the file's non-empty values, an unknown one is
            // added with its group (Group_Code) and VAT group (VAT_Value), or the first of each.
            private void LoadGoods()
            {
                DataTable dataTable = DataTableLoad;

                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    // Pumping messages here lets timer ticks run mid-import; the server's
                    // deviceBusy flag turns them away.
                    Application.DoEvents();

                    DataRow row = dataTable.Rows[i];
                    TGood item = new TGood();

                    int id = 0;
                    // The code is sent as a quoted literal with inner quotes doubled ("A'1"
                    // becomes 'A''1'). A non-numeric or 0 result counts as not found. DataTable
                    // column lookup ignores case, so "Code" matches a dBase CODE.
                    bool found = int.TryParse(GetValue("ID", "Code", "'" + row["Code"].ToString().Replace("'", "''") + "'", "goods").ToString(), out id) && id != 0;

                    if (found)
                    {
                        whpro.goods.Find(id);
                        item = whpro.goods.Good;
                    }
                    else
                    {
                        item.GroupID = 1;
                        item.VATGroupID = 1;
                        item.IsVeryUsed = true;
                    }

                    // Missing columns and empty cells keep the current value, so a partial file
                    // updates only the fields it carries.
                    item.Code = Text(row, "CODE", item.Code);
                    item.Name = Text(row, "NAME", item.Name);
                    item.DisplayName = Text(row, "NAME2", item.DisplayName);
                    item.BarCode1 = Text(row, "BARCODE1", item.BarCode1);
                    item.BarCode2 = Text(row, "BARCODE2", item.BarCode2);
                    item.BarCode3 = Text(row, "BARCODE3", item.BarCode3);
                    item.Catalog1 = Text(row, "CATALOG1", item.Catalog1);
                    item.Catalog2 = Text(row, "CATALOG2", item.Catalog2);
                    item.Catalog3 = Text(row, "CATALOG3", item.Catalog3);
                    item.Measure1 = Text(row, "MEASURE1", item.Measure1);
                    item.Measure2 = Text(row, "MEASURE2", item.Measure2);
                    item.Description = Text(row, "DESCRIPTION", item.Description);
                    item.Ratio = Number(row, "RATIO", item.Ratio);
                    item.PriceIn = Number(row, "PRICEIN", item.PriceIn);
                    item.PriceOut1 = Number(row, "PRICEOUT1", item.PriceOut1);
                    item.PriceOut2 = Number(row, "PRICEOUT2", item.PriceOut2);
                    item.PriceOut3 = Number(row, "PRICEOUT3", item.PriceOut3);
                    item.PriceOut4 = Number(row, "PRICEOUT4", item.PriceOut4);
                    item.PriceOut5 = Number(row, "PRICEOUT5", item.PriceOut5);
                    item.PriceOut6 = Number(row, "PRICEOUT6", item.PriceOut6);
                    item.PriceOut7 = Number(row, "PRICEOUT7", item.PriceOut7);
                    item.PriceOut8 = Number(row, "PRICEOUT8", item.PriceOut8);
                    item.PriceOut9 = Number(row, "PRICEOUT9", item.PriceOut9);
                    item.PriceOut10 = Number(row, "PRICEOUT10", item.PriceOut10);
                    item.MinQtty = Number(row, "MINQTTY", item.MinQtty);
                    item.NominalQtty = Number(row, "NORMALQTTY", item.NominalQtty);
                    item.Type = (GoodType)(int)Number(row, "TYPE", (int)item.Type);

                    // A lookup result of 0 or below falls back to group 1.
                    if (!found && dataTable.Columns.Contains("GROUP_CODE") && !string.IsNullOrEmpty(row["GROUP_CODE"].ToString()))
                        item.GroupID = Math.Max(1, Convert.ToInt32(GetValue("ID", "Code", "'" + row["GROUP_CODE"].ToString().Replace("'", "''") + "'", "goodsgroups")));
                    // The invariant culture turns a rate such as 20 into "20" for the lookup.
                    if (!found && dataTable.Columns.Contains("VAT_VALUE") && !string.IsNullOrEmpty(row["VAT_VALUE"].ToString()))
                        item.VATGroupID = Math.Max(1, Convert.ToInt32(GetValue("ID", "VATValue", Convert.ToDouble(row["VAT_VALUE"]).ToString(System.Globalization.CultureInfo.InvariantCulture), "vatgroups")));

                    whpro.goods.Good = item;

                    // A failed save is logged, and the loop goes on with the next row.
                    if (!(found ? whpro.goods.Edit() : whpro.goods.Add()))
                    {
                        Logger.RegisterMessage(this, "Good " + item.Code + " was not saved");
                    }
                }
            }

            private static string Text(DataRow row, string column, string value)
            {
                // A null current value becomes a single space, so a new good gets " " in each text
                // field the file leaves empty.
                if (!row.Table.Columns.Contains(column) || string.IsNullOrEmpty(row[column].ToString())) return value ?? " ";
                return row[column].ToString();
            }

            private static double Number(DataRow row, string column, double value)
            {
                double result;
                // This uses the current culture, the same one a double's ToString uses, so doubles
                // from a dBase load parse back. An unparsable cell keeps the current value.
                if (!row.Table.Columns.Contains(column) || !double.TryParse(row[column].ToString(), out result)) return value;
                return result;
            }
        }
    }
}
