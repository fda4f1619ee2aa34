/*
 * Assembles and saves a refund document held in the shared WarehousePro instance as whPro.refund.
 * The constructor installs a fresh Refund object, Init clears it and fills in operator, partner,
 * object and price group, the AddRow overloads put item rows into its OperationTable, and Save
 * validates, numbers, optionally adds a payment and persists it. Every member reads or writes
 * whPro.refund, so the constructor must run first, and Init must run before the AddRow overloads
 * that take no discount argument, because they read the partner field that Init sets.
 */
using System;
using System.Management.Instrumentation;
using Telbebex.Common;
using Telbebex.Operations;
using JalreTia.Managers;
using Telbebex.Common.CommonModule;

namespace JalreTia.Operations
{
    public class RefundOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init; partner.Discount becomes the row discount in the AddRow overloads that take
        /// no discount argument.
        /// </summary>
        TPartner partner;
        TObject obj;

        /// <summary>
        /// Gives the refund's InvalidData only after Save has set hasErrorInfo on a validation
        /// failure; otherwise null.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.refund.InvalidData;
                else
                    return null;
            }
        }

        /// <summary>
        /// Hands the base class the same Refund object that every other member of this class works
        /// on.
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.refund;
            }
        }

        public RefundOperation(WarehousePro WhProInstance)
        {
            this.whPro = WhProInstance;
            // Replaces any Refund already stored on the shared instance; dbApp is passed for both
            // of the first two constructor arguments.
            whPro.refund = new Refund(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        public bool Init(TPartner Partner, TObject Obj)
        {
            // When whPro.refund is null this returns false and leaves partner and obj unchanged.
            if (whPro.refund == null)
                return false;

            partner = Partner;
            obj = Obj;

            // Clearing comes before the IDs are written, so rows and settings from an earlier
            // document do not carry over.
            whPro.refund.ClearOperation();
            whPro.refund.OperatorID = this.whPro.activeUser.ID;
            whPro.refund.PartnerID = partner.ID;
            whPro.refund.ObjectID = obj.ID;
            // Partner and obj are passed by ref, so this call may replace the stored fields; it
            // runs before the next line because that line reads whPro.goods.DisplayPriceOut, which
            // is copied as the price group.
            this.whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.refund.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Builds a row from the item's own data: PriceIn from the item, PriceOut from
        /// whPro.GetPriceOut and the discount from the partner. Ratio, currency ID and rate are
        /// fixed at 1 with an empty currency name, and IsFixedPrice is true only for services,
        /// paired with PriceOut2 as FixedPrice.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData rowData = new OperationData();
            
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = partner.Discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = whPro.GetPriceOut(item);
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.Service;

            // A table holding exactly one row whose GoodID is 0 has that row overwritten at index
            // 0 instead of gaining a second row. For example, one empty row becomes the item's
            // row, while one real item plus this call gives two rows. On an empty table the &&
            // stops before Rows[0] is read, and the int cast requires the GoodID column to hold an
            // int.
            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.refund.ModifyOperationRow(0, rowData);
            else
                whPro.refund.AddOperationRow(rowData);
        }

        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
        }

        /// <summary>
        /// Same as the two-argument overload, except the caller's price replaces whPro.GetPriceOut.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData rowData = new OperationData();

            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = partner.Discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = price;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.Service;

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.refund.ModifyOperationRow(0, rowData);
            else
                whPro.refund.AddOperationRow(rowData);
        }

        /// <summary>
        /// The caller's discount replaces partner.Discount, so this overload does not read the
        /// partner field.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData rowData = new OperationData();

            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = price;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.Service;

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.refund.ModifyOperationRow(0, rowData);
            else
                whPro.refund.AddOperationRow(rowData);
        }

        /// <summary>
        /// Also takes PriceIn from the caller instead of from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData rowData = new OperationData();

            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = priceIn;
            rowData.PriceOut = priceOut;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.Service;

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.refund.ModifyOperationRow(0, rowData);
            else
                whPro.refund.AddOperationRow(rowData);
        }

        /// <summary>
        /// Also takes VATValue from the caller; only the identifying fields, recipe flag, fixed
        /// price and service flag still come from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData rowData = new OperationData();

            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = priceIn;
            rowData.PriceOut = priceOut;
            rowData.VATValue = VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.Service;

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.refund.ModifyOperationRow(0, rowData);
            else
                whPro.refund.AddOperationRow(rowData);
        }

        /// <summary>
        /// Returns true only when validation passes and whPro.refund.Save succeeds; every other
        /// path ends in false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                // Reset first so that InvalidData does not report an error left over from an
                // earlier attempt.
                hasErrorInfo = false;
                if (whPro.refund.Validate())
                {
                    // The number is fetched and assigned before saving so that the payment created
                    // below uses the same number.
                    int DocNumber = whPro.refund.GetSupposedNextAcct();
                    whPro.refund.DocNumber = DocNumber;

                    if (whPro.refund.Options.HasPayment)
                    {
                        whPro.refund.InitPayment(true, DocNumber);
                        // Fills the last payment row with the full SumToPay and Type 1; with one
                        // row, count is 0 and row 0 is filled. If the table is empty, index -1
                        // throws and the catch turns that into false.
                        int count = whPro.refund.Payment.PaymentTable.Rows.Count - 1;
                        whPro.refund.Payment.PaymentTable.Rows[count]["Qtty"] = whPro.refund.SumToPay;
                        whPro.refund.Payment.PaymentTable.Rows[count]["Type"] = 1;

                    }

                    // A false result from the refund's own Save falls through to the final return
                    // false.
                    if (whPro.refund.Save())
                        return true;
                }
                else
                {
                    // The localized message is logged, and hasErrorInfo lets callers read the
                    // details through InvalidData.
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            // Reached after a validation failure, a failed save or any exception, including
            // ConcurrencyException, since none of them is rethrown.
            return false;
        }

        /// <summary>
        /// Returns true without touching the refund; the payment row is filled in inside Save
        /// instead.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            return true;
        }

        /// <summary>
        /// Only the refund's rows and settings are cleared; the partner and obj fields keep their
        /// values until Init runs again.
        /// </summary>
        public override void Clear()
        {
            whPro.refund.ClearOperation();
        }
    }
}
