/*
 * Holds the shared logic for warehouse documents: it looks goods up in whPro's nomenclatures by
 * ID, code or barcode and hands each found item to an AddRow overload that a subclass implements.
 * Document number, date, note and row count are read from or written to the operation returned by
 * the abstract baseOperation property, so each of those members needs the subclass to return a
 * ready operation. Each Add method returns true after passing a found item to AddRow, and returns
 * false with nothing added when the lookup does not yield a record.
 */
using System;
using Telbebex.Common.CommonModule;
using Telbebex.Nomenclatures;
using Telbebex.Operations;

namespace JalreTia.Operations
{
    /// <summary>
    /// Subclasses supply baseOperation, InvalidData, Save, Clear and the abstract AddRow overloads.
    /// whPro must be set before any lookup member runs, since those members read its goods,
    /// partners and objects.
    /// </summary>
    public abstract class WarehouseProOperation
    {
        #region Поля и свойства

        public WarehousePro whPro;
        protected bool hasErrorInfo = false;

        public int RowCount
        {
            get
            {
                int cnt = baseOperation.OperationTable.Rows.Count;
                // A table with exactly one row whose GoodID is 0 counts as empty. For example, one
                // row with GoodID 0 gives 0, one row with GoodID 7 gives 1, and three rows give 3
                // whatever their GoodIDs. The unboxing cast throws InvalidCastException if GoodID
                // holds anything but an int.
                if (cnt == 1 && (int)baseOperation.OperationTable.Rows[0]["GoodID"] == 0)
                    return 0;
                else
                    return cnt;
            }
        }

        public int DocNumber
        {
            get { return baseOperation.DocNumber; }
        }

        public DateTime DocDate
        {
            get { return baseOperation.DocDate; }
            set { baseOperation.DocDate = value; }
        }

        public string Note
        {
            get { return baseOperation.DocNote; }
            set { baseOperation.DocNote = value; }
        }
        #endregion

        public TPartner DefaultPartner()
        {
            whPro.partners.Find(1);

            // Partner is read right after Find(1), so the result reflects that lookup.
            return whPro.partners.Partner;
        }

        public TObject DefaultObject()
        {
            whPro.objects.Find(1);

            // Objects follow the same pattern as DefaultPartner: Object is read straight after
            // Find(1).
            return whPro.objects.Object;
        }

        #region Абстрактные методы

        public abstract TInvalidData? InvalidData { get; }
        public abstract operations baseOperation { get; }

        public abstract bool Save();
        public abstract void Clear();
        protected abstract void AddRow(TGood item, double qtty, double price, double discount);
        protected abstract void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn);
        protected abstract void AddRow(Telbebex.Common.CommonModule.TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue);
        /// <summary>
        /// By default the price is dropped and the row is added with item and quantity only, unless
        /// a subclass overrides this overload.
        /// </summary>
        protected virtual void AddRow(TGood item, double qtty, double price) { AddRow(item, qtty); }
        /// <summary>
        /// By default the three options are dropped and the call goes to the price overload. That
        /// overload in turn falls back to the quantity-only one unless overridden, so when neither
        /// is overridden only the item and quantity reach the table.
        /// </summary>
        protected virtual void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3) { AddRow(item, qtty, price); }
        protected abstract void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3, double discount);
        protected abstract void AddRow(TGood item, double qtty);

        /// <summary>
        /// Documents without payments keep the default and report that nothing was paid.
        /// </summary>
        public virtual bool Payment(TPaymentType paymentType, double value) { return false; }

        #endregion

        #region Удаление, добавление по различным параметрам

        public void DeleteRow(int rowIndex)
        {
            baseOperation.DeleteOperationRow(rowIndex);
        }

        /// <summary>
        /// Every AddByID overload has the same shape: find the ID, and on a Record result pass the
        /// current Good with the given values to the matching AddRow. Any other search result
        /// returns false.
        /// </summary>
        public bool AddByID(int id, double qtty)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                // Good is read straight after the successful Find, so the row gets the item just
                // found.
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double price)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double price, double discount)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, price, discount);
                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            else
                return false;
        }

        public bool AddByID(int id, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// option2 and option3 default to empty strings. The call goes to the virtual six-argument
        /// AddRow, which by default discards the options.
        /// </summary>
        public bool AddByID(int id, double qtty, double priceOut, string option1, string option2 = "", string option3 = "")
        {
            if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, option1, option2, option3);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Tries three lookups in order. First comes barcodesDictionary, which maps a barcode to a
        /// good ID and is skipped when null. Then comes goods.FindByBarcode, and last goods.Find
        /// with the barcode treated as a code. A dictionary hit whose ID then fails Find falls
        /// through to the later lookups instead of returning false.
        /// </summary>
        public bool AddByBarcode(string barcode, double qtty, double price, double discount)
        {
            int id;

            if (whPro.barcodesDictionary != null)
            {
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
                    {
                        AddRow(whPro.goods.Good, qtty, price, discount);
                        return true;
                    }
                }
            }
            if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty, price, discount);
                return true;
            }
            else if (whPro.goods.Find(barcode) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, price, discount);
                return true;
            }
            else
                return false;
        }

        public bool AddByBarcode(string barcode, double qtty, double price)
        {
            int id;

            if (whPro.barcodesDictionary != null)
            {
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
                    {
                        AddRow(whPro.goods.Good, qtty, price);
                        return true;
                    }
                }
            }
            if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
           else if (whPro.goods.Find(barcode) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
           else return false;

        }

        /// <summary>
        /// Only the dictionary and FindByBarcode are tried here, so a string that matches only a
        /// good's code returns false.
        /// </summary>
        public bool AddByBarcode(string barcode, double qtty)
        {
            int id;

            if (whPro.barcodesDictionary != null)
            {
                if (whPro.barcodesDictionary.TryGetValue(barcode, out id))
                {
                    if (whPro.goods.Find(id) == INomenclature.SearchResultsType.Record)
                    {
                        AddRow(whPro.goods.Good, qtty);
                        return true;
                    }
                }
            }
             if (whPro.goods.FindByBarcode(barcode))
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
             else return false;

        }

        /// <summary>
        /// The AddByCode overloads look the good up with Find(string) and, like AddByID, return
        /// false without adding a row when no Record comes back.
        /// </summary>
        public bool AddByCode(string code, double qtty)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount, priceIn, VATValue);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double priceOut, double discount)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, priceOut, discount);
                return true;
            }
            else
                return false;
        }

        public bool AddByCode(string code, double qtty, double price)
        {
            if (whPro.goods.Find(code) == INomenclature.SearchResultsType.Record)
            {
                AddRow(whPro.goods.Good, qtty, price);
                return true;
            }
            else
                return false;
        }
        #endregion
    }
}
