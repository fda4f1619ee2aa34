/*
 * Builds and saves a production document through the whPro.production object that the constructor
 * creates. Callers run Init with a source and a destination object first; it clears the document
 * and sets the operator, object and partner IDs. Goods are then added with the AddRow overloads,
 * and Save validates the document, numbers it, fills an optional payment line and stores it. The
 * AddRow overloads that have bodies set the currency ID, currency rate and ratio to 1, and either
 * fill a single blank placeholder row or append a new row. A validation failure is kept in
 * hasErrorInfo, so InvalidData can report it after Save.
 */
using System;
using Telbebex.Operations;
using TelbebexDatabaseLayer;
using Telbebex.Common.CommonModule;
using Telbebex.DBObject;

namespace JalreTia.Operations
{
    /// <summary>
    /// Documents for production operations
    /// </summary>
    class SimpleProductionOperation : WarehouseProOperation
    {
        #region Private Vars
        TObject objSrc;
        TObject objDest;
        #endregion

        #region Properties

        /// <summary>
        /// Returns the production's invalid data only after a Save whose validation failed;
        /// otherwise it returns null, including when Save caught an exception.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                {
                    return whPro.production.InvalidData;
                }
                return null;
            }
        }

       
        /// <summary>
        /// overrides active<br/>
        /// return operation
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.production;

                
            }
        }

       

      
        #endregion

        public SimpleProductionOperation(WarehousePro WhProInstance)
        {

            whPro = WhProInstance;
            // Replaces whatever production object whPro held with a new ProductionStandard, so
            // every other member here works on this one; whPro.dbApp is passed as both of its
            // first two arguments.
            whPro.production = new ProductionStandard(whPro.dbApp, whPro.dbApp,whPro.config);

        }

        #region Methods

        public bool Init(TObject ObjSrc, TObject ObjDest)
        {
            // The constructor sets production, so this is false only if it was set to null
            // afterwards.
            if (whPro.production == null) return false;
            objSrc = ObjSrc;
            objDest = ObjDest;

            // Clearing before the IDs are set makes Init start a new document and drops any rows
            // added earlier.
            whPro.production.ClearOperation();
            whPro.production.OperatorID = whPro.activeUser.ID;
            whPro.production.ObjectID = ObjSrc.ID;
            whPro.production.PartnerID = ObjDest.ID;

            // PriceGroupToUpdate is read from whPro.goods.DisplayPriceOut right after this call
            // with the source object, so the price group follows whatever this call leaves there.
            whPro.SetDisplayPriceOut(ref ObjSrc);
            whPro.production.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
           
        }

        /// <summary>
        /// Prices the good at whPro.GetPriceOut(item) for output and at item.PriceIn for input,
        /// with no discount.
        /// </summary>
        protected override void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty)
        {
            OperationData operation = new OperationData();
            operation.GoodID = item.ID;
            operation.Code = item.Code;
            operation.Barcode1 = item.BarCode1;
            operation.Catalog1 = item.Catalog1;
            operation.Name = item.Name;
            operation.Measure = item.Measure1;
            operation.Ratio = 1;
            operation.Quantity = qtty;
            operation.Discount = 0;
            operation.PriceIn = item.PriceIn;
            operation.PriceOut = whPro.GetPriceOut(item);
            operation.VATValue = item.VATValue;
            operation.CurrencyID = 1;
            operation.CurrencyRate = 1;
            operation.Currency = "";

            operation.IsRecipe = item.IsRecipe;
            operation.FixedPrice = item.PriceOut2;
            // Only services get IsFixedPrice set, while FixedPrice carries PriceOut2 for every
            // good.
            operation.IsFixedPrice = item.Type == GoodType.Service;
            // A table that holds one row with GoodID 0 is treated as an empty placeholder, and the
            // first good overwrites row 0 instead of leaving a blank line. For example, with one
            // blank row the first call fills row 0 and the count stays 1; the second call sees a
            // non-zero GoodID and appends, so the count becomes 2.
            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, operation);
            }
            else
            {
                whPro.production.AddOperationRow(operation);
            }

           
        }

      
      

        /// <summary>
        /// Saves operation<br/>
        /// payment to all is set Software Payment
        /// </summary>
        /// <returns>success</returns>
        public override bool Save()
        {
            try
            {
                // Reset here so that an earlier failed validation no longer shows through
                // InvalidData.
                hasErrorInfo = false;
                if (whPro.production.Validate())
                {

                    // The number is set before the payment is created, because InitPayment
                    // receives the same number.
                    int docNumber = whPro.production.GetSupposedNextAcct();
                    whPro.production.DocNumber = docNumber;

                    if (whPro.production.Options.HasPayment)
                    {
                        whPro.production.InitPayment(true, docNumber);
                        // The line written is the last row of the payment table after InitPayment;
                        // it gets the whole SumToPay and Type 1.
                        int index = whPro.production.Payment.PaymentTable.Rows.Count - 1;
                        whPro.production.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.production.SumToPay;
                        whPro.production.Payment.PaymentTable.Rows[index]["Type"] = 1;
                    }

                    // True is returned only when the production itself saves; a false result here
                    // falls through to return false, with hasErrorInfo still false.
                    if (whPro.production.Save())
                    {
                        return true;
                      
                    }
                }
                else
                {
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException ex)
            {
                
            }
            catch (Exception ex)
            {
                
            }
            // Reached on failed validation, on a failed save, or on any caught exception,
            // including ConcurrencyException; exceptions leave hasErrorInfo false, so InvalidData
            // gives null for them.
            return false;
        }


        public override void Clear()
        {
            whPro.production.ClearOperation();
            
        }

        #endregion
        /// <summary>
        /// Works like the two-argument AddRow but takes the output price and discount from the
        /// caller; PriceIn still comes from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData operation = new OperationData();
            operation.GoodID = item.ID;
            operation.Code = item.Code;
            operation.Barcode1 = item.BarCode1;
            operation.Catalog1 = item.Catalog1;
            operation.Name = item.Name;
            operation.Measure = item.Measure1;
            operation.Ratio = 1;
            operation.Quantity = qtty;
            operation.Discount = discount;
            operation.PriceIn = item.PriceIn;
            operation.PriceOut = price;
            operation.VATValue = item.VATValue;
            operation.CurrencyID = 1;
            operation.CurrencyRate = 1;
            operation.Currency = "";

            operation.IsRecipe = item.IsRecipe;
            operation.FixedPrice = item.PriceOut2;
            operation.IsFixedPrice = item.Type == GoodType.Service;
            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, operation);
            }
            else
            {
                whPro.production.AddOperationRow(operation);
            }

           
        }

        /// <summary>
        /// Also takes the input price from the caller; VAT still comes from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData operation = new OperationData();
            operation.GoodID = item.ID;
            operation.Code = item.Code;
            operation.Barcode1 = item.BarCode1;
            operation.Catalog1 = item.Catalog1;
            operation.Name = item.Name;
            operation.Measure = item.Measure1;
            operation.Ratio = 1;
            operation.Quantity = qtty;
            operation.Discount = discount;
            operation.PriceIn = priceIn;
            operation.PriceOut = priceOut;
            operation.VATValue = item.VATValue;
            operation.CurrencyID = 1;
            operation.CurrencyRate = 1;
            operation.Currency = "";

            operation.IsRecipe = item.IsRecipe;
            operation.FixedPrice = item.PriceOut2;
            operation.IsFixedPrice = item.Type == GoodType.Service;
            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, operation);
            }
            else
            {
                whPro.production.AddOperationRow(operation);
            }

           
        }

        /// <summary>
        /// Takes every price field and the VAT value from the caller; the other fields and the
        /// placeholder-row rule match the other overloads.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData operation = new OperationData();
            operation.GoodID = item.ID;
            operation.Code = item.Code;
            operation.Barcode1 = item.BarCode1;
            operation.Catalog1 = item.Catalog1;
            operation.Name = item.Name;
            operation.Measure = item.Measure1;
            operation.Ratio = 1;
            operation.Quantity = qtty;
            operation.Discount = discount;
            operation.PriceIn = priceIn;
            operation.PriceOut = priceOut;
            operation.VATValue = VATValue;
            operation.CurrencyID = 1;
            operation.CurrencyRate = 1;
            operation.Currency = "";

            operation.IsRecipe = item.IsRecipe;
            operation.FixedPrice = item.PriceOut2;
            operation.IsFixedPrice = item.Type == GoodType.Service;
            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, operation);
            }
            else
            {
                whPro.production.AddOperationRow(operation);
            }

          
        }
    }
}
