/*
 * Builds and saves an order document on the shared WarehousePro instance, following the same steps
 * as deliveries. The constructor puts a fresh Order on whPro.order, Init stamps the operator,
 * partner, object and price group, and the AddRow overloads add OperationData rows. Save
 * validates, numbers the document and persists it. In these overloads an explicit price becomes
 * PriceOut, with PriceIn taken from the item. When lot tracking is on, the lot ID is looked up in
 * the Store table. No running payment total is kept: when the options require a payment, Save
 * rebuilds a single cash payment for the full sum on every call.
 */
using System;

using Telbebex.Common.CommonModule;

namespace JalreTia.Operations
{
    public class OrderOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init and passed by ref to SetDisplayPriceOut. The overloads without a discount
        /// argument read partner.Discount.
        /// </summary>
        private TPartner partner;
        private TObject obj;

        /// <summary>
        /// Gets the list of invalid data for the current operation.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                // Non-null only after Save has found the order invalid. Every Save clears the flag
                // first.
                if (hasErrorInfo)
                    return this.whPro.order.InvalidData;
                else
                    return null;
            }
        }


        /// <summary>
        /// Gets the current operation object.
        /// </summary>
        public override Telbebex.Operations.operations baseOperation
        {
            get { return whPro.order; }
        }

        /// <summary>
        /// Replaces any order previously held on whPro.order with a new empty one built from the
        /// shared database and configuration.
        /// </summary>
        public OrderOperation(WarehousePro WhProInstance)
        {
            this.whPro = WhProInstance;

            this.whPro.order = new Telbebex.Operations.Order(this.whPro.dbApp, this.whPro.dbApp, this.whPro.config);
        }

        /// <summary>
        /// Returns false only if whPro.order has been set to null. Otherwise it clears the rows and
        /// stamps the IDs, and the price group is copied only after SetDisplayPriceOut has chosen
        /// it.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (this.whPro.order == null)
                return false;
            this.partner = Partner;
            this.obj = Obj;

            this.whPro.order.ClearOperation();
            this.whPro.order.OperatorID = this.whPro.activeUser.ID;
            this.whPro.order.PartnerID = this.partner.ID;
            this.whPro.order.ObjectID = this.obj.ID;

            this.whPro.SetDisplayPriceOut(ref this.partner, ref this.obj);

            this.whPro.order.PriceGroupToUpdate = this.whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Uses the catalogue PriceIn, the output price from GetPriceOut and the partner's
        /// discount, with currency fixed at ID 1 and rate 1.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();
            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = this.partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = this.whPro.GetPriceOut(item);
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);
            // A single row with GoodID 0 is an empty placeholder and is overwritten. Any other
            // table state gets a new row appended.
            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// The price argument sets PriceOut, and PriceIn comes from the item. With lot tracking on,
        /// the defaults are lot "NA", lot ID 1 and single spaces for serial number and location.
        /// Each option replaces its default only when it is non-empty. For example, option1 "L7"
        /// with no matching Store row gives lot "L7" with lot ID 0.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();

            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = this.partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.config.Lot)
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

            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Same as the lot overload above, except that the discount argument replaces the partner's
        /// discount.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();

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
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.config.Lot)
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

            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Получает идентификатор партии по ее номеру.
        /// </summary>
        /// <param name="lot">Номер партии.</param>
        /// <returns>Идентификатор партии.</returns>
        private int GetLotID(string lot)
        {
            // TOP 1 returns a single LotID even when several Store rows share the lot number. The
            // lot is passed as a positional parameter. A null result means no match, and 0 is
            // returned.
            object LotID = whPro.dbApp.ExecuteScalar("SELECT TOP 1 LotID FROM Store WHERE Lot = ?", new object[] { lot });
            if (LotID == null)
                return 0;
            else
                return Convert.ToInt32(LotID);
        }

        /// <summary>
        /// The price argument sets PriceOut. PriceIn comes from the catalogue and the discount from
        /// the partner.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();

            data.GoodID = item.ID;
            data.Code = item.Code;
            data.Barcode1 = item.BarCode1;
            data.Catalog1 = item.Catalog1;
            data.Name = item.Name;
            data.Measure = item.Measure1;
            data.Ratio = 1;
            data.Quantity = qtty;
            data.Discount = this.partner.Discount;
            data.PriceIn = item.PriceIn;
            data.PriceOut = price;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Explicit output price and discount. PriceIn still comes from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();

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
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);
            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Both prices and the discount come from the caller. VAT comes from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();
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
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Every price-related field, VAT included, comes from the arguments.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            Telbebex.Operations.OperationData data = new Telbebex.Operations.OperationData();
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
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.order.OperationTable.Rows.Count == 1 && (int)this.whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.order.ModifyOperationRow(0, data);
            else
                this.whPro.order.AddOperationRow(data);
        }

        /// <summary>
        /// Returns true only when order.Save succeeds. Invalid data and any exception give false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                bool result = false;
                hasErrorInfo = false;
                if (this.whPro.order.Validate())
                {
                    int supposedNextAcct = this.whPro.order.GetSupposedNextAcct();
                    // Unlike a zero check, this overwrites any existing DocNumber with the next
                    // expected number on every save.
                    this.whPro.order.DocNumber = supposedNextAcct;

                    // Each save initialises the payments again and sets the last row to the full
                    // SumToPay in cash. No earlier partial payments are taken into account.
                    if (this.whPro.order.Options.HasPayment)
                    {
                        this.whPro.order.InitPayment(true, supposedNextAcct);
                        int RowNr = this.whPro.order.Payment.PaymentTable.Rows.Count - 1;
                        this.whPro.order.Payment.PaymentTable.Rows[RowNr]["Qtty"] = this.whPro.order.SumToPay;
                        this.whPro.order.Payment.PaymentTable.Rows[RowNr]["Type"] = (int)TPaymentType.PType_Cash;
                    }
                    result = this.whPro.order.Save();
                    if (result)
                        return true;
                }
                else
                {
                    // Only the flag is set, with no log message, so the details are available
                    // through InvalidData.
                    hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException) { }
            catch (Exception) { }

            return false;
        }

        /// <summary>
        /// Clears the order's rows only. The partner and object stay set until the next Init.
        /// </summary>
        public override void Clear()
        {
            this.whPro.order.ClearOperation();
        }
    }
}
