/*
 * Builds and saves two kinds of warehouse documents, sales and transfers, by driving operation
 * objects kept on a shared WarehousePro instance. Each constructor puts a new Sale or Transfer
 * into whPro.sale or whPro.transfer. Any other wrapper on the same instance then works on that new
 * object too. The expected order is construct, Init, then AddRow calls, then optional Payment
 * calls, then Save; Clear starts over. Every AddRow overload builds an OperationData from a good,
 * then either overwrites a lone blank row or appends a new one. Save validates, fills in the
 * document number and payment rows, and hands off to the underlying Save.
 */
using System;
using System.Data;
using JalreTia.Managers;
using Telbebex.Common.CommonModule;
using Telbebex.Operations;
using Telbebex.WarehousePro;

namespace JalreTia.Operations
{
    /// <summary>
    /// Fills whPro.sale for one partner and object. Overloads without a discount parameter use the
    /// partner's discount. Payment calls add up in paymentAmount, which Save uses to cover any
    /// unpaid rest in cash.
    /// </summary>
    public class SaleOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init. The overloads without a discount argument read partner.Discount, so they
        /// throw NullReferenceException if called before Init.
        /// </summary>
        private TPartner partner;

        /// <summary>
        /// Stored by Init and passed by reference to SetDisplayPriceOut, which may therefore
        /// replace it.
        /// </summary>
        private TObject obj;

        /// <summary>
        /// When true, both Save methods skip building payment rows. They reset it only once
        /// validation has passed, so a failed validation leaves it set for the next attempt.
        /// </summary>
        public bool EditMode = false;

        /// <summary>
        /// Returns data only after a Save whose validation failed set hasErrorInfo; otherwise it
        /// returns null.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return ((Sale)whPro.sale).InvalidData;
                else
                    return null;
            }
        }

        /// <summary>
        /// Lets base-class code reach the same Sale object this wrapper fills.
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.sale;
            }
        }

        /// <summary>
        /// Replaces whatever sale object the shared instance held before; the dbApp connection is
        /// passed for both constructor arguments.
        /// </summary>
        public SaleOperation(WarehousePro WhProInstance) {
            whPro = WhProInstance;
            whPro.sale = new Sale(whPro.dbApp, whPro.dbApp, whPro.config, TOperType.Sale);
        }

        /// <summary>
        /// Returns false only when whPro.sale is null. The operation is cleared and paymentAmount
        /// is zeroed before the new ids are set, so rows and payments from an earlier sale do not
        /// carry over.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.sale == null)
                return false;
            partner = Partner;
            obj = Obj;
            whPro.sale.ClearOperation();
            paymentAmount = 0;
            whPro.sale.OperatorID = whPro.activeUser.ID;
            whPro.sale.PartnerID = partner.ID;
            whPro.sale.ObjectID = obj.ID;
            // Must run before the next line, which reads the DisplayPriceOut value this call
            // prepares from the partner and object.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.sale.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// The price comes from whPro.GetPriceOut and the discount from the partner. Currency is
        /// fixed at id 1 with rate 1.0, as in every overload here.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = partner.Discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = whPro.GetPriceOut(item);
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            // IsFixedPrice is true only for FixedPriceGood items, but FixedPrice is filled from
            // PriceOut2 for every good.
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            // A table whose only row has GoodID 0 counts as an empty placeholder. The new good
            // overwrites row 0, so the sale holds one row, not two. With any other contents the
            // row is appended.
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// The discount is taken from the caller instead of the partner. The three option strings
        /// are used only when config.Lot is on; otherwise they are ignored.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
            OperationData operationData = new OperationData();            
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = price;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;

            // Lot fields start at "NA", LotID 1 and single-space serial and location, and each
            // non-empty option replaces one default. Example: option1 "L5", option2 "", option3
            // null gives Lot "L5", a LotID looked up for that good, SerialNo " " and Location " ".
            if (whPro.config.Lot)
            {
                operationData.Lot = "NA";
                operationData.LotID = 1;
                operationData.SerialNo = " ";
                operationData.Location = " ";

                if (!string.IsNullOrEmpty(option1))
                {
                    operationData.Lot = option1;
                    // GetLotID returns 0 when Store has no row for this lot and good, and the
                    // price lookup below then searches LotID 0.
                    operationData.LotID = GetLotID(option1, operationData.GoodID);
                }
                if (!string.IsNullOrEmpty(option2))
                {
                    operationData.SerialNo = option2;
                }
                if (!string.IsNullOrEmpty(option3))
                {
                    operationData.Location = option3;
                }
                // Replaces item.PriceIn with the Store price for this good and lot, which is 0
                // when no row matches.
                operationData.PriceIn = GetPriceIn(operationData.GoodID, operationData.LotID);
            }

            OperationData opData = operationData;
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// Takes the price from the caller but the discount from the partner, so Init must have
        /// run.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = partner.Discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = price;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// Takes both price and discount from the caller. Cost and VAT still come from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = price;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// Also takes the cost price from the caller instead of item.PriceIn.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = priceIn;
            operationData.PriceOut = priceOut;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// Takes price, discount, cost and VAT from the caller. Only descriptive fields and the
        /// fixed-price flags still come from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = priceIn;
            operationData.PriceOut = priceOut;
            operationData.VATValue = VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// Same lot handling as the seven-argument overload, but the discount comes from the
        /// partner.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = partner.Discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = price;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;

            if (whPro.config.Lot)
            {
                operationData.Lot = "NA";
                operationData.LotID = 1;
                operationData.SerialNo = " ";
                operationData.Location = " ";

                if (!string.IsNullOrEmpty(option1))
                {
                    operationData.Lot = option1;
                    operationData.LotID = GetLotID(option1, operationData.GoodID);
                }
                if (!string.IsNullOrEmpty(option2))
                {
                    operationData.SerialNo = option2;
                }
                if (!string.IsNullOrEmpty(option3))
                {
                    operationData.Location = option3;
                }
                operationData.PriceIn = GetPriceIn(operationData.GoodID, operationData.LotID);
            }

            OperationData opData = operationData;

            if (whPro.sale.OperationTable.Rows.Count == 1 && ((int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.sale.ModifyOperationRow(0, opData);
                return;
            }
            whPro.sale.AddOperationRow(opData);
        }

        /// <summary>
        /// The ? placeholders are positional, so the array order must stay lot, then GoodID. TOP 1
        /// without ORDER BY means the query does not decide which row wins when several match. A
        /// missing row yields 0.
        /// </summary>
        private int GetLotID(string lot, int GoodID)
        {
            object temp = whPro.dbApp.ExecuteScalar("SELECT TOP 1 LotID FROM Store WHERE Lot = ? AND GoodID =?", new object[] { lot, GoodID });
            if (temp == null)
                return 0;
            else
                return Convert.ToInt32(temp);
        }

        /// <summary>
        /// Same positional-parameter rule as GetLotID: GoodID first, then LotID. Returns 0 when no
        /// Store row matches.
        /// </summary>
        private double GetPriceIn(int GoodID, int LotID)
        {
            object price = whPro.dbApp.ExecuteScalar("SELECT TOP 1 Price FROM Store WHERE GoodID =? AND LotID = ?", new object[] { GoodID, LotID });
            if (price == null)
                return 0;
            return Convert.ToDouble(price);
        }

        /// <summary>
        /// Returns true only when validation and the underlying save both succeed. A failed
        /// validation logs a localized message and sets hasErrorInfo. A ConcurrencyException
        /// returns false without logging; any other exception is logged and also returns false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;

                if (whPro.sale.Validate())
                {
                    // Computed even when DocNumber is already set, because InitPayment below needs
                    // it. A document number set by the caller is kept.
                    int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
                    if (whPro.sale.DocNumber == 0)
                        whPro.sale.DocNumber = supposedNextAcct;

                    if (whPro.sale.Options.HasPayment && !EditMode)
                    {
                        // With no payment rows yet, one cash row covers the whole SumToPay.
                        if (whPro.sale.Payment == null || whPro.sale.Payment.PaymentTable.Rows.Count == 0)
                        {
                            whPro.sale.InitPayment(true, supposedNextAcct);
                            int lastPaymentIndex = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                            whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Qtty"] = whPro.sale.SumToPay;
                            whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Type"] = (int)TPaymentType.Cash;
                        }
                        else if (paymentAmount < whPro.sale.SumToPay)
                        {
                            Payment(TPaymentType.Cash, whPro.sale.SumToPay - paymentAmount);
                        }              
                    }
                    // Cleared before the underlying save, so edit mode ends even if that save
                    // fails.
                    EditMode = false;
                    if (whPro.sale.Save())
                    {
                        // The total is zeroed only on success, so a retry after a failure still
                        // counts the payments already made.
                        paymentAmount = 0;
                        return true;
                    }
                }
                else
                {
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }

            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            return false;
        }

        /// <summary>
        /// Running total of the amounts passed to Payment since Init, Clear or the last successful
        /// Save.
        /// </summary>
        private double paymentAmount = 0;

        /// <summary>
        /// Always returns true. Computes the document number and fills DocNumber if it is 0, since
        /// InitPayment needs that number.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
            if (whPro.sale.DocNumber == 0)
                whPro.sale.DocNumber = supposedNextAcct;

            int lastPaymentIndex;
            if (whPro.sale.Payment == null || whPro.sale.Payment.PaymentTable.Rows.Count == 0)
            {
                whPro.sale.InitPayment(true, supposedNextAcct);
                lastPaymentIndex = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
            }
            else
            {
                lastPaymentIndex = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                DataRow dataRow = whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex];
                whPro.sale.Payment.PaymentTable.Rows.Add(dataRow.ItemArray);
                lastPaymentIndex = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
            }

            whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Qtty"] = value;
            whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Type"] = paymentType;
            // This running total is what Save compares with SumToPay to decide how much cash to
            // add. It is not reduced by anything shown here.
            paymentAmount += value;
            return true;
        }

        /// <summary>
        /// Unlike Save(), this calls InitPayment and puts the whole SumToPay into one row of the
        /// given type, without regard to paymentAmount. A ConcurrencyException still returns false,
        /// but other exceptions are rethrown instead of logged.
        /// </summary>
        public bool Save(int paymentType)
        {
            try
            {
                hasErrorInfo = false;

                if (whPro.sale.Validate())
                {
                    int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
                    if (whPro.sale.DocNumber == 0)
                        whPro.sale.DocNumber = supposedNextAcct;

                    if (whPro.sale.Options.HasPayment && !EditMode)
                    {
                        whPro.sale.InitPayment(true, supposedNextAcct);
                        int lastPaymentIndex = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                        whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Qtty"] = whPro.sale.SumToPay;
                        whPro.sale.Payment.PaymentTable.Rows[lastPaymentIndex]["Type"] = paymentType;
                    }
                    EditMode = false;
                    if (whPro.sale.Save())
                    {
                        paymentAmount = 0;
                        return true;
                    }
                }
                else
                {
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }

            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return false;
        }

        /// <summary>
        /// Clears the sale rows and the payment total, but leaves partner, obj and EditMode as they
        /// are.
        /// </summary>
        public override void Clear()
        {
            whPro.sale.ClearOperation();
            paymentAmount = 0;
        }
    }
    

    /// <summary>
    /// Fills whPro.transfer to move goods from a source object to a destination object. It has no
    /// partner, and its Payment always reports failure.
    /// </summary>
    public class TransferOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init to the source object; its ID goes to ObjectID.
        /// </summary>
        private TObject objSrc;

        /// <summary>
        /// Set by Init to the destination object; its ID goes to ObjectToID.
        /// </summary>
        private TObject objDest;

        /// <summary>
        /// Non-null only after a Save whose validation failed.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return ((Transfer)whPro.transfer).InvalidData;
                else
                    return null;
            }
        }

        public override operations baseOperation
        {
            get
            {
                return whPro.transfer;
            }
        }

        /// <summary>
        /// Replaces the transfer object held by the shared instance.
        /// </summary>
        public TransferOperation(WarehousePro WhProInstance) {
            whPro = WhProInstance;
            whPro.transfer = new Transfer(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        /// <summary>
        /// Returns false only when whPro.transfer is null. The price group comes from the source
        /// object alone.
        /// </summary>
        public bool Init(TObject ObjSrc, TObject ObjDest) 
        {
            if (whPro.transfer == null)
                return false;

            objSrc = ObjSrc;
            objDest = ObjDest;
            whPro.transfer.ClearOperation();
            whPro.transfer.OperatorID = whPro.activeUser.ID;
            whPro.transfer.ObjectID = ObjSrc.ID;
            whPro.transfer.ObjectToID = ObjDest.ID;
            // The parameter is passed by reference, not the field, so a replacement made by this
            // call reaches ObjSrc but not objSrc, which was stored earlier.
            whPro.SetDisplayPriceOut(ref ObjSrc);
            whPro.transfer.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }


        /// <summary>
        /// The body is empty, so a call with this signature leaves the transfer rows unchanged.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3)
        {
        }

        /// <summary>
        /// The body is empty, so lot, serial and location options are never recorded for a
        /// transfer.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
            
        }

        /// <summary>
        /// The body is empty, so a call with this signature leaves the transfer rows unchanged.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
        }

        /// <summary>
        /// Discount is fixed at 0, and the price comes from whPro.GetPriceOut. A lone row with
        /// GoodID 0 is overwritten, as in the sale overloads.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = 0;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = whPro.GetPriceOut(item);
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.transfer.OperationTable.Rows.Count == 1 && ((int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.transfer.ModifyOperationRow(0, opData);
                return;
            }
            whPro.transfer.AddOperationRow(opData);
        }

        /// <summary>
        /// Unlike the sale, DocNumber is always overwritten with the next expected number. A failed
        /// validation sets hasErrorInfo without logging. Every exception is swallowed and returns
        /// false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;

                if (whPro.transfer.Validate())
                {
                    int supposedNextAcct = whPro.transfer.GetSupposedNextAcct();
                    whPro.transfer.DocNumber = supposedNextAcct;
                    // When the options require a payment, one cash row covers the whole SumToPay.
                    if (whPro.transfer.Options.HasPayment)
                    {
                        whPro.transfer.InitPayment(true, supposedNextAcct);
                        int lastPaymentIndex = whPro.transfer.Payment.PaymentTable.Rows.Count - 1;
                        whPro.transfer.Payment.PaymentTable.Rows[lastPaymentIndex]["Qtty"] = whPro.transfer.SumToPay;
                        whPro.transfer.Payment.PaymentTable.Rows[lastPaymentIndex]["Type"] = (int)TPaymentType.Cash;
                    }  

                    if (whPro.transfer.Save())
                        return true;
                }
                else
                    hasErrorInfo = true;
            }
            catch (ConcurrencyException)
            {

            }
            catch (Exception)
            {

            }
            return false;
        }//Save()


        /// <summary>
        /// Adds no payment row and always returns false.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            return false;
        }

        /// <summary>
        /// Clears only the transfer rows; the stored objects and ids stay until the next Init.
        /// </summary>
        public override void Clear()
        {
            whPro.transfer.ClearOperation();
        }

        /// <summary>
        /// Takes price and discount from the caller; cost and VAT come from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = item.PriceIn;
            operationData.PriceOut = price;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.transfer.OperationTable.Rows.Count == 1 && ((int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.transfer.ModifyOperationRow(0, opData);
                return;
            }
            whPro.transfer.AddOperationRow(opData);
        }

        /// <summary>
        /// Also takes the cost price from the caller instead of item.PriceIn.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = priceIn;
            operationData.PriceOut = priceOut;
            operationData.VATValue = item.VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.transfer.OperationTable.Rows.Count == 1 && ((int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.transfer.ModifyOperationRow(0, opData);
                return;
            }
            whPro.transfer.AddOperationRow(opData);
        }

        /// <summary>
        /// Takes VAT from the caller as well; only descriptive fields and the fixed-price flags
        /// come from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData operationData = new OperationData();
            operationData.GoodID = item.ID;
            operationData.Code = item.Code;
            operationData.Barcode1 = item.BarCode1;
            operationData.Catalog1 = item.Catalog1;
            operationData.Name = item.Name;
            operationData.Measure = item.Measure1;
            operationData.Ratio = 1.0;
            operationData.Quantity = qtty;
            operationData.Discount = discount;
            operationData.PriceIn = priceIn;
            operationData.PriceOut = priceOut;
            operationData.VATValue = VATValue;
            operationData.CurrencyID = 1;
            operationData.CurrencyRate = 1.0;
            operationData.Currency = "";
            operationData.IsRecipe = item.IsRecipe;
            operationData.FixedPrice = item.PriceOut2;
            operationData.IsFixedPrice = item.Type == GoodType.FixedPriceGood;
            OperationData opData = operationData;
            if (whPro.transfer.OperationTable.Rows.Count == 1 && ((int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0))
            {
                whPro.transfer.ModifyOperationRow(0, opData);
                return;
            }
            whPro.transfer.AddOperationRow(opData);
        }
    }
}
