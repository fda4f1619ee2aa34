/*
 * Builds and saves a write-off document through the WriteOff object that the constructor creates
 * on the shared WarehousePro instance. Init clears that object and binds the operator, partner and
 * object, and it must precede AddRow because most overloads read the stored partner's discount.
 * Each AddRow overload turns a good plus the passed quantity, prices, discount or VAT into an
 * OperationData row in the operation table. Two overloads also carry lot, serial number and
 * location text; these are applied only when config.Lot is on, and the lot ID is looked up in the
 * Store table. Save validates, numbers, optionally pays and persists the document.
 */
using System;
using System.Windows.Forms;
using Telbebex.Common.CommonModule;
using Telbebex.Operations;

namespace JalreTia.Operations
{
    public class WriteOffOperation : WarehouseProOperation
    {
        /// <summary>
        /// Filled by Init. AddRow overloads without a discount argument take this partner's
        /// Discount.
        /// </summary>
        TPartner partner;
        TObject obj;
        /// <summary>
        /// Returns the WriteOff object's invalid-data details only after a Save whose validation
        /// failed; otherwise null.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get 
            {
                if (hasErrorInfo)
                    return whPro.writeoff.InvalidData; 
                return null;
            }
        }

        public override operations baseOperation
        {
            get { return whPro.writeoff; }
        }

        /// <summary>
        /// Puts a fresh WriteOff object on whPro, replacing any earlier one, with dbApp given for
        /// both database arguments.
        /// </summary>
        public WriteOffOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.writeoff = new WriteOff(whPro.dbApp, whPro.dbApp, whPro.config);
        }
        /// <summary>
        /// Gives false when no WriteOff object exists. Otherwise it resets the operation and
        /// records the operator, partner and object IDs, which AddRow and Save rely on.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.writeoff == null)
                return false;

            partner = Partner;
            obj = Obj;
            whPro.writeoff.ClearOperation();

            whPro.writeoff.OperatorID = whPro.activeUser.ID;
            whPro.writeoff.PartnerID = partner.ID;
            whPro.writeoff.ObjectID = obj.ID;
            // May replace the stored partner and object through ref. The price group to update is
            // read from goods.DisplayPriceOut only after this call.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.writeoff.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// Price comes from whPro.GetPriceOut and the discount from the partner. Ratio, currency ID
        /// and rate are 1, and the currency name is empty.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = whPro.GetPriceOut(item);
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            // Fixed-price is set only for services, which use PriceOut2 as the fixed price.
            data.IsFixedPrice = item.Type == GoodType.Service;
            // A table whose only row has GoodID 0 gets that row overwritten instead of a new one
            // added. For example, one row with GoodID 0 means ModifyOperationRow(0); one row with
            // GoodID 5 means AddOperationRow.
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Lot-aware overload: partner discount, caller price, and option1 to option3 used as lot
        /// name, serial number and location.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price, string option1, string option2, string option3)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            // With lot tracking off, the lot fields are not set here. With it on, the row starts
            // with lot "NA", LotID 1 and a single space for serial and location, and each
            // non-empty option replaces one of these. For example, an empty option1 keeps LotID 1,
            // while an option1 naming a lot absent from Store gives LotID 0.
            if (whPro.config.Lot)
            {
                data.Lot = "NA";
                data.LotID = 1;
                data.SerialNo = " ";
                data.Location = " ";
                if (!String.IsNullOrEmpty(option1))
                {
                    data.Lot = option1;
                    data.LotID = GetLotID(option1);
                }
                if (!String.IsNullOrEmpty(option2))
                {
                    data.SerialNo = option2;
                }
                if (!String.IsNullOrEmpty(option3))
                {
                    data.Location = option3;
                }
            }
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Same lot handling as the overload above, but the discount comes from the caller instead
        /// of the partner.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            if (whPro.config.Lot)
            {
                data.Lot = "NA";
                data.LotID = 1;
                data.SerialNo = " ";
                data.Location = " ";
                if (!String.IsNullOrEmpty(option1))
                {
                    data.Lot = option1;
                    data.LotID = GetLotID(option1);
                }
                if (!String.IsNullOrEmpty(option2))
                {
                    data.SerialNo = option2;
                }
                if (!String.IsNullOrEmpty(option3))
                {
                    data.Location = option3;
                }
            }
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Caller-supplied sale price; everything else comes from the item and the partner
        /// discount, with no lot fields.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Caller supplies both the sale price and the discount.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price, double discount)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Adds a caller-supplied purchase price in place of item.PriceIn.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = discount;
            data.PriceIn = priceIn;
            data.PriceOut = priceOut;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// Every price, the discount and the VAT come from the caller; the item supplies only
        /// identity and display fields.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData data = new OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = discount;
            data.PriceIn = priceIn;
            data.PriceOut = priceOut;
            data.VATValue = VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = item.Type == GoodType.Service;
            if ((whPro.writeoff.OperationTable.Rows.Count == 1) && ((int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.writeoff.ModifyOperationRow(0, data);
            else
                whPro.writeoff.AddOperationRow(data);
        }

        /// <summary>
        /// True only if validation passes and the WriteOff save succeeds. Any exception, including
        /// ConcurrencyException, leads to false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                // Reset so that a failure from an earlier attempt does not linger in InvalidData.
                hasErrorInfo = false;
                if (whPro.writeoff.Validate())
                {
                    // One number fetched here serves both the document and its payment.
                    int newNo = whPro.writeoff.GetSupposedNextAcct();
                    whPro.writeoff.DocNumber = newNo;
                    if (whPro.writeoff.Options.HasPayment)
                    {
                        whPro.writeoff.InitPayment(true, newNo);
                        // After InitPayment, the final payment row receives the whole SumToPay and
                        // type 1.
                        int row = whPro.writeoff.Payment.PaymentTable.Rows.Count - 1;
                        whPro.writeoff.Payment.PaymentTable.Rows[row]["Qtty"] = whPro.writeoff.SumToPay;
                        whPro.writeoff.Payment.PaymentTable.Rows[row]["Type"] = 1;
                    }
                    if (whPro.writeoff.Save())
                        return true;
                }
                else
                {
                    // A failed validation shows a localized message captioned "writeoff" and sets
                    // hasErrorInfo so InvalidData exposes the details.
                    MessageBox.Show(GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"), "writeoff");
                    hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            return false;
        }
        /// <summary>
        /// Looks up the LotID of a Store row whose Lot equals the given text, passed as a query
        /// parameter. Returns 0 when no row matches; when several rows match, TOP 1 picks one of
        /// them.
        /// </summary>
        int GetLotID(string lot)
        {
            object result = whPro.dbApp.ExecuteScalar("SELECT TOP 1 LotID FROM Store WHERE Lot = ?", lot);
            if (result == null)
                return 0;
            return Convert.ToInt32(result);
        }
        /// <summary>
        /// Clears the rows of the current write-off; partner and object stay as Init set them.
        /// </summary>
        public override void Clear()
        {
            whPro.writeoff.ClearOperation();
        }
    }
}
