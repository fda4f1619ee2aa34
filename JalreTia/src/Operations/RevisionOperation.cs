/*
 * Builds a revision document in the shared WarehousePro instance and saves it, following the same
 * steps as the refund operation but working on whPro.revision. Construction installs a new
 * Revision object, Init resets it and records the active user, partner, object and display price
 * group, the AddRow overloads fill its OperationTable, and Save validates, assigns a document
 * number, optionally prepares a payment and stores it. Init has to come before the AddRow
 * overloads that use partner.Discount, and a validation failure here shows a modal message box
 * rather than writing to a log.
 */
using System;
using Telbebex.Operations;
using Telbebex.Common;
using JalreTia.Managers;
using System.Windows.Forms;
using Telbebex.Common.CommonModule;

namespace JalreTia.Operations
{
    public class RevisionOperation : WarehouseProOperation
    {
        /// <summary>
        /// Assigned by Init; the partner's discount feeds the AddRow overloads that have no
        /// discount parameter.
        /// </summary>
        TPartner partner;
        TObject obj;

        /// <summary>
        /// Non-null only after Save has failed validation and set hasErrorInfo; Save clears that
        /// flag at the start of each call.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.revision.InvalidData;
                else
                    return null;
            }
        }

        /// <summary>
        /// Exposes whPro.revision as the operation object the base class works with.
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.revision;
            }
        }

        public RevisionOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            // Overwrites any Revision already on the shared instance, passing dbApp as both of the
            // first two arguments.
            whPro.revision = new Revision(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        public bool Init(TPartner Partner, TObject Obj)
        {
            // Returns false without storing partner or obj if whPro.revision is null.
            if (whPro.revision == null)
                return false;

            partner = Partner;
            obj = Obj;

            // Resetting before setting the IDs keeps rows from a previous revision out of the new
            // one.
            whPro.revision.ClearOperation();
            whPro.revision.OperatorID = this.whPro.activeUser.ID;
            whPro.revision.PartnerID = partner.ID;
            whPro.revision.ObjectID = obj.ID;
            // SetDisplayPriceOut receives both fields by ref and may change them; its result in
            // whPro.goods.DisplayPriceOut is read on the next line, so the order matters.
            this.whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.revision.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Row prices come from the item and whPro.GetPriceOut, the discount from the partner, and
        /// currency settings are fixed at ID 1, rate 1 and an empty name; services get IsFixedPrice
        /// with PriceOut2.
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

            // Exactly one row with GoodID 0 counts as an empty slot and is replaced at index 0;
            // any other table, including an empty one, gets a new row appended.
            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.revision.ModifyOperationRow(0, rowData);
            else
                whPro.revision.AddOperationRow(rowData);
        }

        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount)
        {
        }

        /// <summary>
        /// Identical to the two-argument overload except that PriceOut is the caller's price.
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

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.revision.ModifyOperationRow(0, rowData);
            else
                whPro.revision.AddOperationRow(rowData);
        }

        /// <summary>
        /// Uses the caller's discount, so partner does not need to be set for this overload.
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

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.revision.ModifyOperationRow(0, rowData);
            else
                whPro.revision.AddOperationRow(rowData);
        }

        /// <summary>
        /// PriceIn is also supplied by the caller here.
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
            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.revision.ModifyOperationRow(0, rowData);
            else
                whPro.revision.AddOperationRow(rowData);
        }

        /// <summary>
        /// VATValue comes from the caller too, overriding item.VATValue.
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

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
                whPro.revision.ModifyOperationRow(0, rowData);
            else
                whPro.revision.AddOperationRow(rowData);
        }

        /// <summary>
        /// True only when Validate passes and whPro.revision.Save reports success.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.revision.Validate())
                {
                    // Numbering happens before the save so that InitPayment receives the same
                    // document number.
                    int DocNumber = whPro.revision.GetSupposedNextAcct();
                    whPro.revision.DocNumber = DocNumber;

                    if (whPro.revision.Options.HasPayment)
                    {
                        whPro.revision.InitPayment(true, DocNumber);
                        // The last payment row is set to the whole SumToPay with Type 1; an empty
                        // payment table throws on index -1, which the catch turns into false.
                        int count = whPro.revision.Payment.PaymentTable.Rows.Count - 1;
                        whPro.revision.Payment.PaymentTable.Rows[count]["Qtty"] = whPro.revision.SumToPay;
                        whPro.revision.Payment.PaymentTable.Rows[count]["Type"] = 1;

                    }

                    if (whPro.revision.Save())
                        return true;
                }
                else
                {
                    // The modal message box blocks until closed, and hasErrorInfo then exposes the
                    // validation details through InvalidData.
                    MessageBox.Show(GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"), "revision");
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            // Every failure path ends here, exceptions included, since both catch blocks return
            // nothing and rethrow nothing.
            return false;
        }

        public override void Clear()
        {
            // Clears only the revision document; partner and obj remain until the next Init.
            whPro.revision.ClearOperation();
        }
    }
}
