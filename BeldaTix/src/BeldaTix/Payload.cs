/*
 * Maps the sales report onto XmlSerializer classes, so element and attribute names come from the
 * members and their attributes, and SaveToFile writes the whole tree in one call. Lists marked
 * XmlElement become repeated sibling elements with no wrapper, while Products is wrapped in one
 * element that holds ProductEntry items. Members left null, such as Products or
 * TransactionDetails, are left out of the output.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace BeldaTix
{
    // The sales report document of the Hellenic FTP exchange, in the shape its schema classes had:
    // Payload / Period (Outlets, Products, Sales), written by SaveToFile.

    [XmlRoot("Payload")]
    public class Payload
    {
        [XmlAttribute] public string WholesalerID;
        [XmlAttribute] public string StructureVersion;
        [XmlElement("Period")] public List<PayloadPeriod> Period = new List<PayloadPeriod>();

        /// <summary>
        /// Creates or overwrites fileName and writes the tree as UTF-8 XML; the using block closes
        /// the writer even when serialization throws.
        /// </summary>
        public void SaveToFile(string fileName)
        {
            using (var writer = new StreamWriter(fileName, false, System.Text.Encoding.UTF8))
                new XmlSerializer(typeof(Payload)).Serialize(writer, this);
        }
    }

    /// <summary>
    /// XmlSerializer writes enum values as their member names, e.g. PeriodType="Week".
    /// </summary>
    public enum PayloadPeriodPeriodType { Date, Week, Month }
    public enum PayloadPeriodSalesTransactionType { Sales, Returns }
    public enum PayloadPeriodProductEntryUnitOfQuantity { Unit, Kilo }

    public class PayloadPeriod
    {
        [XmlAttribute] public PayloadPeriodPeriodType PeriodType;
        /// <summary>
        /// DataType "date" writes only the calendar part as yyyy-MM-dd and drops the time of day.
        /// </summary>
        [XmlAttribute(DataType = "date")] public DateTime DateFrom;
        [XmlAttribute(DataType = "date")] public DateTime DateTo;
        public PayloadPeriodOutlets Outlets;
        [XmlArrayItem("ProductEntry")] public List<PayloadPeriodProductEntry> Products;
        public PayloadPeriodSales Sales;
        /// <summary>
        /// Held as a string, so a null value leaves the attribute out, while TotalVolume, a
        /// decimal, is written every time.
        /// </summary>
        [XmlAttribute] public string TotalRecordsCount;
        [XmlAttribute] public decimal TotalVolume;
    }

    public class PayloadPeriodOutlets
    {
        [XmlElement("OutletEntry")] public List<PayloadPeriodOutletsOutletEntry> OutletEntry = new List<PayloadPeriodOutletsOutletEntry>();
    }

    public class PayloadPeriodOutletsOutletEntry
    {
        public PayloadPeriodOutletsOutletEntryDeliverTo DeliverTo;
        public PayloadPeriodOutletsOutletEntryBillTo BillTo;
    }

    public class PayloadPeriodOutletsOutletEntryAddress
    {
        public string OutletNumber, Name1, PostalCode, City, VatNumber, Address1, Telephone1, ContactPerson;
    }

    /// <summary>
    /// These empty subclasses give DeliverTo and BillTo the same address fields under separate
    /// types.
    /// </summary>
    public class PayloadPeriodOutletsOutletEntryDeliverTo : PayloadPeriodOutletsOutletEntryAddress { }
    public class PayloadPeriodOutletsOutletEntryBillTo : PayloadPeriodOutletsOutletEntryAddress { }

    public class PayloadPeriodProductEntry
    {
        public string ProductNumber, ProductName;
        public PayloadPeriodProductEntryUnitOfQuantity UnitOfQuantity;
    }

    public class PayloadPeriodSales
    {
        [XmlAttribute] public PayloadPeriodSalesTransactionType TransactionType;
        [XmlElement("Transaction")] public List<PayloadPeriodSalesTransaction> Transaction = new List<PayloadPeriodSalesTransaction>();
    }

    public class PayloadPeriodSalesTransaction
    {
        public string OutletNumber;
        [XmlElement(DataType = "date")] public DateTime DeliveryDate;
        /// <summary>
        /// XmlSerializer pairs this flag with DeliveryDate through the Specified suffix: while it
        /// is false, its default, no DeliveryDate element is written; XmlIgnore keeps the flag
        /// itself out of the XML.
        /// </summary>
        [XmlIgnore] public bool DeliveryDateSpecified;
        public string InvoiceNumber, OrderNumberEvdevik;
        [XmlElement("TransactionDetails")] public List<PayloadPeriodSalesTransactionTransactionDetails> TransactionDetails;
    }

    public class PayloadPeriodSalesTransactionTransactionDetails
    {
        public string ProductNumber;
        public decimal Quantity;
    }
}
