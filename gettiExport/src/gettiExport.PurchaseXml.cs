/*
 * Holds the data classes that WriteObjToXML turns into XML. String fields become leaf elements
 * named after the field. Nested classes become elements named after their type without
 * underscores, such as Retailer, TimeStamp and Quantity. Double-underscore list types add no
 * wrapper, so purchases appear as repeated <Purchase> and items as repeated <Item>. Constructors
 * create the nested objects up front.
 */
using System;
using System.Collections.Generic;

using JalreTia;

namespace gettiExport
{
    public partial class gettiExport
    {
        #region __PurchasesA

        /// <summary>
        /// The root of the PurchaseList file. Total starts at "0" and is replaced after each type
        /// in SelectOperations.
        /// </summary>
        public class _Purchases
        {
            public _Retailer Retailer;
            public _TimeStamp TimeStamp;
            public __PurchasesList Purchases;
            public string Total;

            public _Purchases()
            {
                Purchases = new __PurchasesList();
                Retailer = new _Retailer();
                TimeStamp = new _TimeStamp();
                Total = "0";
            }

            public void Fill()
            {
            }
        }

        public class _TimeStamp
        {
            public string PurchaseDataFrom;
            public string PurchaseDataTo;
        }

        /// <summary>
        /// Its items are written straight into the parent element, with no list wrapper.
        /// </summary>
        public class __PurchasesList : List<_Purchase> { }

        public class _Purchase
        {
            public string ExternalId;
            public string EndpointId;
            public string SalePointId;
            public string EmployeeId;
            public string GettiId;
            public string PurchaseTimeStamp;
            public __Items Items;

            public _Purchase()
            {
                Items = new __Items();
            }
        }

        public class __Items : List<_Item> { }

        public class _Item
        {
            public string ExternalId;
            public _Quantity Quantity;
            public string Price;
            public string Name;
            public string ExternalCategoryCode;

            public _Item()
            {
                Quantity = new _Quantity();
            }

        }



        public class _Quantity
        {
            public string Qty;
            public string UnitOfMeasure;
        }

        public class _Retailer
        {
            public string RetailerId;
            public _Retailer()
            {
                // Takes the Code of the registration row with IsDefault = -1. A null or empty
                // result becomes "Not specified".
                Object retailerId = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM registration WHERE IsDefault = -1");
                RetailerId = ((retailerId != null && !String.IsNullOrEmpty(retailerId.ToString())) ? (retailerId.ToString()) : "Not specified");
            }
        }

        /// <summary>
        /// The root of the checksum file, written with an xmlns:xsi declaration and filled from
        /// per-object properties.
        /// </summary>
        public class _checksum
        {
            public string RetailerId;
            public string EndpointId;
            public string Date;
            public string TotalPurchasesCount;
        }
        #endregion
    }
}
