/*
 * Builds and saves a waste document through the Waste object that the constructor creates on the
 * shared WarehousePro instance. Init must run next: it clears that object and binds the operator,
 * partner and object, and the AddRow overloads read the stored partner's discount. Each AddRow
 * overload fills an OperationData row from the good and the values passed in, then writes it into
 * the operation table. Save validates, numbers the document, fills a payment when the options ask
 * for one, and persists. A validation failure is exposed through InvalidData.
 */
using System;
using System.Windows.Forms;
using Telbebex.Common.CommonModule;
using Telbebex.Operations;

namespace JalreTia.Operations
{
    public class WasteOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init. The AddRow overloads that take no discount use this partner's Discount.
        /// </summary>
        TPartner partner;
        TObject obj;
        /// <summary>
        /// Null unless the last Save failed validation. In that case it returns the Waste object's
        /// own invalid-data details.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get 
            {
                if (hasErrorInfo)
                    return whPro.waste.InvalidData; 
                return null;
            }
        }

        public override operations baseOperation
        {
            get { return whPro.waste; }
        }

        /// <summary>
        /// Replaces whPro.waste with a new Waste object, so any waste operation held there before
        /// is dropped. dbApp is passed for both database arguments.
        /// </summary>
        public WasteOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.waste = new Waste(whPro.dbApp, whPro.dbApp, whPro.config);
        }
        /// <summary>
        /// Returns false and changes nothing when no Waste object exists. Otherwise it clears the
        /// current operation and sets the operator, partner and object IDs, which must happen
        /// before any AddRow.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.waste == null)
                return false;

            partner = Partner;
            obj = Obj;
            whPro.waste.ClearOperation();

            whPro.waste.OperatorID = whPro.activeUser.ID;
            whPro.waste.PartnerID = partner.ID;
            whPro.waste.ObjectID = obj.ID;
            // Partner and object are passed by ref, so this call can replace the stored values.
            // The price group is read from goods.DisplayPriceOut only after this call.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.waste.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// Uses the partner discount and the sale price from whPro.GetPriceOut. Ratio, currency ID
        /// and currency rate are fixed at 1, with an empty currency name.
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
            // Only services are marked fixed-price, with PriceOut2 as their fixed price.
            data.IsFixedPrice = item.Type == GoodType.Service;
            // If the table holds exactly one row and its GoodID is 0, that row is overwritten. For
            // example, with one such row the good lands in row 0; with two rows, or one row with a
            // nonzero GoodID, it is appended.
            if ((whPro.waste.OperationTable.Rows.Count == 1) && ((int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.waste.ModifyOperationRow(0, data);
            else
                whPro.waste.AddOperationRow(data);
        }

        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
        }
        /// <summary>
        /// Same as the quantity-only overload, but the caller supplies the sale price.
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
            if ((whPro.waste.OperationTable.Rows.Count == 1) && ((int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.waste.ModifyOperationRow(0, data);
            else
                whPro.waste.AddOperationRow(data);
        }

        /// <summary>
        /// The caller supplies the sale price and the discount; the partner's discount is not used.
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
            if ((whPro.waste.OperationTable.Rows.Count == 1) && ((int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.waste.ModifyOperationRow(0, data);
            else
                whPro.waste.AddOperationRow(data);
        }

        /// <summary>
        /// Also takes the purchase price from the caller instead of item.PriceIn.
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
            if ((whPro.waste.OperationTable.Rows.Count == 1) && ((int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.waste.ModifyOperationRow(0, data);
            else
                whPro.waste.AddOperationRow(data);
        }

        /// <summary>
        /// Takes every price figure and the VAT value from the caller. Only identity and display
        /// fields come from the item.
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
            if ((whPro.waste.OperationTable.Rows.Count == 1) && ((int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0))
                whPro.waste.ModifyOperationRow(0, data);
            else
                whPro.waste.AddOperationRow(data);
        }

        /// <summary>
        /// Returns true only when validation passes and the Waste save succeeds. Any exception,
        /// ConcurrencyException included, ends in false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                // Cleared first so that InvalidData reflects only this attempt.
                hasErrorInfo = false;
                if (whPro.waste.Validate())
                {
                    // The next document number is fetched once and used both as the document
                    // number and for the payment.
                    int newNo = whPro.waste.GetSupposedNextAcct();
                    whPro.waste.DocNumber = newNo;
                    if (whPro.waste.Options.HasPayment)
                    {
                        whPro.waste.InitPayment(true, newNo);
                        // After InitPayment, the last payment row gets the whole SumToPay as its
                        // amount and type 1.
                        int row = whPro.waste.Payment.PaymentTable.Rows.Count - 1;
                        whPro.waste.Payment.PaymentTable.Rows[row]["Qtty"] = whPro.waste.SumToPay;
                        whPro.waste.Payment.PaymentTable.Rows[row]["Type"] = 1;
                    }
                    if (whPro.waste.Save())
                        return true;
                }
                else
                {
                    // On validation failure a localized message captioned "waste" is shown, and
                    // hasErrorInfo is set so InvalidData returns the details.
                    MessageBox.Show(GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"), "waste");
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
        /// Clears the rows of the current waste operation. Partner and object keep the values Init
        /// set.
        /// </summary>
        public override void Clear()
        {
            whPro.waste.ClearOperation();
        }
    }
}
