/*
 * Builds and saves a delivery document held on the shared WarehousePro instance, along with the
 * payments recorded against it. The constructor puts a fresh Delivery on whPro.delivery. Init
 * clears it and stamps the operator, partner, object and price group. The AddRow overloads turn a
 * TGood, plus any explicit prices, discount or lot data, into OperationData rows. Payment appends
 * payment rows and adds each amount to paymentAmount. Save validates the document, assigns a
 * document number, covers any unpaid remainder with a cash payment and persists. Init must run
 * before the AddRow overloads that read the partner's discount.
 */
using System;
using System.Data;

using Telbebex.Common.CommonModule;

using JalreTia.Managers;

namespace JalreTia.Operations
{
    public class DeliveryOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init and passed by ref to SetDisplayPriceOut, so that call can replace them. The
        /// AddRow overloads without a discount argument read partner.Discount.
        /// </summary>
        private TPartner partner;
        private TObject obj;
        /// <summary>
        /// Running total of payments added through Payment since the last successful save or clear; Save
        /// tops the cash payment up to TotalSum from this figure and resets it to 0 on success.
        /// </summary>
        private double paymentAmount = 0;

        /// <summary>
        /// If true - save the operation without adding a payment.
        /// </summary>
        public bool EditMode = false;

        /// <summary>
        /// Gets the list of invalid data for the current operation.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                // hasErrorInfo is cleared at the start of every Save and set only when Validate
                // fails, so InvalidData is non-null only after a failed validation.
                if (hasErrorInfo)
                    return this.whPro.delivery.InvalidData;
                else
                    return null;
            }
        }


        /// <summary>
        /// Gets the current operation object.
        /// </summary>
        public override Telbebex.Operations.operations baseOperation
        {
            get { return whPro.delivery; }
        }

        /// <summary>
        /// Replaces whatever delivery the shared WarehousePro held before, so other code reading
        /// whPro.delivery sees this new, empty document.
        /// </summary>
        public DeliveryOperation(WarehousePro WhProInstance)
        {
            this.whPro = WhProInstance;

            this.whPro.delivery = new Telbebex.Operations.Delivery(this.whPro.dbApp, this.whPro.dbApp, this.whPro.config);
        }

        /// <summary>
        /// Returns false only when whPro.delivery has been set to null since construction.
        /// Otherwise it resets the document and the payment running total, so each call starts a
        /// new delivery from zero.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (this.whPro.delivery == null)
                return false;
            this.partner = Partner;
            this.obj = Obj;

            this.whPro.delivery.ClearOperation();
            paymentAmount = 0;
            this.whPro.delivery.OperatorID = this.whPro.activeUser.ID;
            this.whPro.delivery.PartnerID = this.partner.ID;
            this.whPro.delivery.ObjectID = this.obj.ID;

            // Must run before PriceGroupToUpdate is copied, because it decides
            // whPro.goods.DisplayPriceOut from the partner and object.
            this.whPro.SetDisplayPriceOut(ref this.partner, ref this.obj);

            this.whPro.delivery.PriceGroupToUpdate = this.whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Uses the catalogue PriceIn, the output price chosen by GetPriceOut and the partner's
        /// discount. Currency is fixed at ID 1 with rate 1.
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
            // A table holding exactly one row whose GoodID is 0 is treated as an empty placeholder
            // and overwritten. For example, a fresh table with one blank row gets
            // ModifyOperationRow(0, data), while a table with two rows gets a new row appended.
            // The cast requires GoodID to be stored as an int.
            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
        }

        /// <summary>
        /// Returns true only when delivery.Save succeeds. A validation failure, a
        /// ConcurrencyException or any other exception all yield false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                bool result = false;
                hasErrorInfo = false;
                if (this.whPro.delivery.Validate())
                {
                    // An existing DocNumber is kept, for example when an already numbered document
                    // is edited. Only 0 is replaced by the next expected number.
                    int supposedNextAcct = this.whPro.delivery.GetSupposedNextAcct();
                    if (this.whPro.delivery.DocNumber == 0)
                        this.whPro.delivery.DocNumber = supposedNextAcct;
                    
                    // In EditMode no payment is added, even when the operation options require
                    // one.
                    if (this.whPro.delivery.Options.HasPayment && !EditMode)
                    {
                        // With no payments recorded, InitPayment creates the payment table. Its
                        // last row is set to the whole SumToPay as cash.
                        if (this.whPro.delivery.Payment == null || this.whPro.delivery.Payment.PaymentTable.Rows.Count == 0)
                        {
                            this.whPro.delivery.InitPayment(true, supposedNextAcct);
                            int RowNr = this.whPro.delivery.Payment.PaymentTable.Rows.Count - 1;
                            this.whPro.delivery.Payment.PaymentTable.Rows[RowNr]["Qtty"] = this.whPro.delivery.SumToPay;
                            this.whPro.delivery.Payment.PaymentTable.Rows[RowNr]["Type"] = (int)TPaymentType.PType_Cash;
                        }
                        else if (paymentAmount < this.whPro.delivery.TotalSum)
                        {
                            Payment(TPaymentType.PType_Cash, this.whPro.delivery.TotalSum - paymentAmount);
                        }
                    }

                    // EditMode is reset before persisting, so it lasts for one Save attempt
                    // whether or not the save succeeds.
                    EditMode = false;
                    result = this.whPro.delivery.Save();
                    if (result)
                    {
                        // The total is reset only on success. After a failed save, the top-up
                        // added through Payment is still counted in paymentAmount, so a retry does
                        // not add a second cash row.
                        paymentAmount = 0;
                        return true;
                    }
                }
                else
                {
                    // The message is logged and hasErrorInfo is set, so callers can read the
                    // details through InvalidData.
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    this.hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException) { }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
            }

            return false;
        }

        /// <summary>
        /// Always returns true. Like Save, it fills in DocNumber only when it is still 0.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            int supposedNextAcct = this.whPro.delivery.GetSupposedNextAcct();
            if (this.whPro.delivery.DocNumber == 0)
                this.whPro.delivery.DocNumber = supposedNextAcct;

            int PayNr;

            // The first payment initialises the payment table and reuses the last row that
            // InitPayment leaves there.
            if (this.whPro.delivery.Payment == null || this.whPro.delivery.Payment.PaymentTable.Rows.Count == 0)
            {                
                this.whPro.delivery.InitPayment(true, supposedNextAcct);
                PayNr = this.whPro.delivery.Payment.PaymentTable.Rows.Count - 1;
            }
            else
            {
                // Later payments copy the last row's ItemArray into a new row, so the new row
                // inherits every other column, and then overwrite its Qtty and Type.
                PayNr = this.whPro.delivery.Payment.PaymentTable.Rows.Count - 1;
                DataRow row = this.whPro.delivery.Payment.PaymentTable.Rows[PayNr];
                this.whPro.delivery.Payment.PaymentTable.Rows.Add(
                    row.ItemArray
                );
                PayNr = this.whPro.delivery.Payment.PaymentTable.Rows.Count - 1;
            }

            this.whPro.delivery.Payment.PaymentTable.Rows[PayNr]["Qtty"] = value;
            this.whPro.delivery.Payment.PaymentTable.Rows[PayNr]["Type"] = paymentType;

            // Every call adds its value, including negative values. Save uses this sum to work out
            // the cash remainder.
            paymentAmount += value;

            return true;
        }

        /// <summary>
        /// Drops all rows and resets the running payment total. EditMode is left as it is.
        /// </summary>
        public override void Clear()
        {
            this.whPro.delivery.ClearOperation();
            paymentAmount = 0;
        }

        /// <summary>
        /// Here price becomes PriceIn, while the output price still comes from GetPriceOut. An
        /// empty or null option1 becomes "NA". When lot tracking is on, the lot ID is always 1, and
        /// the serial number and location are stored as passed.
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
            data.PriceIn = price;
            data.PriceOut = this.whPro.GetPriceOut(item);
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (String.IsNullOrEmpty(option1)) option1 = "NA";

            if (this.whPro.config.Lot)
            {
                data.Lot = option1;
                data.LotID = 1;
                data.SerialNo = option2;
                data.Location = option3;
            }

            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
        }

        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
            
        }

        /// <summary>
        /// The explicit price goes to PriceIn. Discount comes from the partner, and the output
        /// price comes from GetPriceOut.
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
            data.PriceIn = price;
            data.PriceOut = this.whPro.GetPriceOut(item);
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
        }

        /// <summary>
        /// The discount argument replaces the partner's discount. PriceOut is taken directly from
        /// item.PriceOut rather than from GetPriceOut.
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
            data.PriceIn = price;
            data.PriceOut = item.PriceOut;
            data.VATValue = item.VATValue;
            data.CurrencyID = 1;
            data.CurrencyRate = 1;
            data.Currency = "";
            data.IsRecipe = item.IsRecipe;
            data.FixedPrice = item.PriceOut2;
            data.IsFixedPrice = (item.Type == GoodType.GType_Fixed_Price);

            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
        }

        /// <summary>
        /// Both prices and the discount come from the caller. Only VAT and the descriptive fields
        /// come from the item.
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

            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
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

            if (this.whPro.delivery.OperationTable.Rows.Count == 1 && (int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0)
                this.whPro.delivery.ModifyOperationRow(0, data);
            else
                this.whPro.delivery.AddOperationRow(data);
        }
    }
}
