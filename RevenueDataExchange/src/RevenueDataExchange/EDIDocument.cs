/*
 * Holds one exchange document as public fields (header, parties, line items, summary) and moves it
 * between the warehouse database and XML files in both directions. For export, the caller sets
 * mainOperationType with mainDocumentID or mainOperationNumber and calls FillOperation. That step
 * reads the documents, registration, payments and operations tables through the shared
 * JalreTia.GlobalData.WHPro cursors, derives each line's prices, tax and discount and accumulates
 * the totals. The caller then calls Export or WriteDocumentToXml, which write those fields as XML.
 * For import, the caller sets XmlDatabaseFolder and calls LoadXML, which parses the file into the
 * same fields. CreateOperation then uses mainDocType, set by parsing, to create or update the
 * matching database operation.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Windows.Forms;

namespace RevenueDataExchange
{
  /// <summary>
  /// The fields below are shared by the fill, write, parse and create steps. A single instance is
  /// meant to go through one of the two sequences described above, because the line lists and
  /// totals only grow and are never reset.
  /// </summary>
  public class EDIDocument
  {
    /// <summary>
    /// Set by the DocType constructor or by ParseNode, where it is the root element name without
    /// "Document-". CreateOperation switches on it, and WriteDocumentToXml puts it at the start of
    /// the file name.
    /// </summary>
    public string mainDocType;
    /// <summary>
    /// Selects the branch in FillOperation and in WriteDocumentToXml. CreateOrder overwrites it
    /// with otPurchaseReq.
    /// </summary>
    public JalreTia.MIOperation mainOperationType;
    /// <summary>
    /// FillDespatchAdvice reads this, cast to int, as the Acct of the waybill operation to load.
    /// FillInvoice replaces it with the document's InvoiceNumber. WriteDocumentToXml appends it to
    /// the file name.
    /// </summary>
    public long mainOperationNumber;
    /// <summary>
    /// ID of the documents row that FillInvoice reads; the value is concatenated straight into that
    /// query.
    /// </summary>
    public int mainDocumentID;
    /// <summary>
    /// Opened by WriteDocumentToXml and closed at its end; every Write* method writes through it
    /// and assumes it is open.
    /// </summary>
    private XmlWriter xmlWriter;
    /// <summary>
    /// Created by CreateOrder for the order it builds from an imported file.
    /// </summary>
    private JalreTia.Operations.OrderOperation _orderOperation;
    /// <summary>
    /// Created by CreateDespatchAdvice, or loaded by CreateReceivingAdvice, which sets it back to
    /// null when no row quantity changed.
    /// </summary>
    private JalreTia.Operations.SaleOperation _saleOperation;
    /// <summary>
    /// Tax rate that TaxSummaryLineMatch compares against; it must be assigned immediately before
    /// each Summary.Tax_Summary.Find call.
    /// </summary>
    private string matchString;
    /// <summary>
    /// Path passed to LoadXML; CreateOrder and CreateReceivingAdvice copy this file into
    /// XmlDatabaseFolder after a successful import.
    /// </summary>
    private string processingFile;
    /// <summary>
    /// Destination folder for the copied XML files; IsInsideFolder rejects any target path that
    /// resolves outside it.
    /// </summary>
    public string XmlDatabaseFolder;
    /// <summary>
    /// IsVATIncluded comes from the config VATPrice flag in both constructors and decides whether
    /// PriceOut is treated as already containing VATOut when line prices are computed.
    /// </summary>
    private bool IsVATIncluded, IsVATRegistered;
    /// <summary>
    /// Full path of the last file written by WriteDocumentToXml, so a caller can pick the file up
    /// after Export.
    /// </summary>
    public string XmlFileName;
    public string UserLogin;
    public string UserPassword;

    #region Document Header, Parties,Lines,Summary Definition
    /// <summary>
    /// Looks up the VAT group of one good. If the good has no VAT group, the values stay TaxRate
    /// "0", CategoryCode "Z" and Code "0".
    /// </summary>
    internal class _VAT
    {
      public string TaxRate;
      public string CategoryCode;
      public string Code;
      /// <summary>
      /// Runs two scalar queries against the same goods and vatgroups join, the second only when
      /// the first returned something, so Code is read only for goods whose VAT value was found.
      /// </summary>
      public _VAT(int ID)
      {
        TaxRate = "0";
        CategoryCode = "Z";
        Code = "0";
        object x = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT VATValue FROM goods a,vatgroups b WHERE a.ID = ? AND a.TaxGroup = b.ID ", ID);
        if (x != null)
        {
          // Turns the VAT value into whole-number text, e.g. a VATValue of 20 gives "20". That
          // text later groups the tax summary lines, so every line with the same rate ends up in
          // one bucket.
          TaxRate = Convert.ToInt32(x).ToString("0");
          CategoryCode = "S";
          // CategoryCode has already been switched to "S" here. A null result from this second
          // query leaves Code at "0".
          x = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT b.Code FROM goods a,vatgroups b WHERE a.ID = ? AND a.TaxGroup = b.ID ", ID);
          if (x != null)
          {
            Code = x.ToString();
          }
        }
      }
    }
    /// <summary>
    /// Header fields for all document kinds in one class; each writer and parser uses only the
    /// subset that belongs to its document type.
    /// </summary>
    public class _Header
    {
      //EDIHeader
      #region Group Document - Order,Invoice,DespatchAdvice,ReceivingAdvice
      public string DocumentNumber;
      public string DocumentDate;
      public string ExpectedDeliveryDate;
      public string EstimatedDeliveryDate;
      public string GoodsReceiptDate;
      public string ExpectedDeliveryTime;
      public string GoodsReceiptTime;
      public string BuyerOrderNumber;
      public string BuyerOrderDate;
      public string DespatchNumber;
      public string DespatchDate;
      public string DespatchAdviceNumber;
      public string TotalAmountOfPallets;
      public string TotalAmountOfPackages;
      public string PromotionReference;
      public string DocumentFunctionCode;
      public string Remarks;
      #endregion
      #region Group Invoice
      public string InvoiceCurrency;
      public string SalesDate;
      public string InvoicePaymentDueDate;
      public string InvoicePaymentTerms;
      public string InvoicePaymentType;
      #endregion
      #region Group Order
      /// <summary>
      /// _Order is a struct held in a field of this class, so ParseNode can assign
      /// Header.Order.BuyerOrderNumber in place without copying it out and back.
      /// </summary>
      public _Order Order;
      #endregion
      #region Group Payment == Parties
      /// <summary>
      /// ParseNode appends one entry for each child of a Payment element, in document order; no
      /// writer shown reads the list.
      /// </summary>
      public List<PaymentTerms> Payment;
      #endregion
      #region Group Delivery == Parties
      public _Delivery Delivery;
      #endregion
      /// <summary>
      /// Creates the nested members up front so parsing can write into Order, Payment and Delivery
      /// without null checks.
      /// </summary>
      public _Header()
      {
        Order = new _Order();
        Payment = new List<PaymentTerms>();
        Delivery = new _Delivery();
      }
    }
    /// <summary>
    /// Value type: assigning it to another variable copies all fields, so edits to the copy do not
    /// reach the header or the line.
    /// </summary>
    public struct _Order
    {
      public string BuyerOrderNumber;
      public string BuyerOrderDate;
    }
    public struct PaymentTerms
    {
      public string PaymentTermsType;
      public string Percentage;
    }
    public struct _Delivery
    {
      public string DeliveryLocationNumber;
      public string DeliveryDate;
      public string ReceivingAdviceNumber;
      public string ReceivingAdviceDate;
      public string DespatchAdviceNumber;
      public string DespatchAdviceDate;
    }
    /// <summary>
    /// Created by both constructors, so Fill* and ParseNode can write into it straight away.
    /// </summary>
    public _Header Header;
    /// <summary>
    /// Value type. ParseNode therefore builds a complete Party and stores it through reflection,
    /// while the Fill* methods assign single fields through Parties.Buyer, which works because
    /// Parties is a class.
    /// </summary>
    public struct Party
    {
      public string ILN;
      public string TaxID;
      public string AccountNumber;
      public string CompanyRegistrationNumber;
      public string CodeByBuyer;
      public string Name;
      public string StreetAndNumber;
      public string CityName;
      public string PostalCode;
      public string Country;
      public string AccountingContact;
      public string BankName;
      public string VeterinaryNumber;
      public string DelegationNumber;
      public string DelegationDate;
      public string DelegationName;
      // Branch definition start 2011
      public string BankCode;
      // Branch definition end 2011
    }
    /// <summary>
    /// The field names here are the XML element names that ParseNode accepts under a *-Parties
    /// element, found by reflection. Renaming a field changes which party elements an import
    /// recognises.
    /// </summary>
    public class _Parties
    {
      public Party Buyer;
      public Party Seller;
      public Party DeliveryPoint;
      public Party Invoicee;
      public Party ShipFrom;
      public Party UltimateConsignee;
      public Party OrderedBy;
      public Party Carrier;
    }
    public _Parties Parties;

    /// <summary>
    /// WriteDespatchAdvice emits a DespatchAdvice-Transport block only when this is non-empty.
    /// </summary>
    public string TransportId;

    /// <summary>
    /// One document line: item data plus its allowance, charge, order and delivery groups, each of
    /// which is a struct copied by value.
    /// </summary>
    public class LineItem
    {
      #region Group Item
      public Item Line_Item;
      #endregion
      #region Group Allowance
      public Allowance Line_Allowance;
      #endregion
      #region Group Charge
      public Charge Line_Charge;
      #endregion
      #region Group Order
      public _Order Line_Order;
      #endregion
      #region Group Delivery
      public _Delivery Line_Delivery;
      #endregion
      public LineItem()
      {
        Line_Item = new Item();
        Line_Allowance = new Allowance();
        Line_Charge = new Charge();
        Line_Order = new _Order();
        Line_Delivery = new _Delivery();
      }
    }
    public struct Item
    {
      public string LineNumber;
      public string EAN;
      public string BuyerItemCode;
      public string SupplierItemCode;
      public string ItemDescription;
      public string ItemType;
      public string PackageType;
      //for Order,Invoice:
      public string OrderedQuantity;
      public string InvoiceQuantity;
      //for Order:
      public string OrderedUnitPacksize;
      //for Invoice:
      public string InvoiceUnitPacksize;
      public string UnitOfMeasure;
      //for DespatchAdvice:
      public string UnitPackSize;
      public string OrderedUnitNetPrice;
      public string InvoiceUnitNetPrice;
      //Allowances and Charges
      public string InvoiceUnitGrossPrice;
      //Item taxation
      public string TaxRate;
      public string TaxCategoryCode;
      public string TaxAmount;
      /// <summary>
      /// Unrounded tax of the line (VATOut times Quantity), kept so the totals can be summed before
      /// rounding rather than from the rounded TaxAmount text.
      /// </summary>
      public double TaxAmountDouble;
      //Item Values
      public string NetAmount;
      public string GrossAmount;

      public string PromotionReference;
      public string ExpectedDeliveryDate;
      public string ExpectedDeliveryTime;
      // for DespatchAdvice
      public string BuyerOrderNumber;//from group line order = buyer_order
      //for DespatchAdvice, ReceivingAdvice#
      public string DeliveredQuantity;
      public string AcceptedQuantity;
      //for ReceivingAdvice
      public string QuantityReceived;
      public string QuantityVariance;
      public string QuantityDespatched;
      public string LotNumber;
      public string ExpiryDate;
      public string UnitNetPrice;

    }
    /// <summary>
    /// Filled by the Fill* methods only when the line discount is positive.
    /// </summary>
    public struct Allowance
    {
      public string Percentage;
      public string AllowanceAmount;
      public string OriginalAmount;
    }
    /// <summary>
    /// Filled by the Fill* methods only when the line discount is negative, with the sign removed.
    /// </summary>
    public struct Charge
    {
      public string Percentage;
      public string ChargeAmount;
      public string OriginalAmount;
    }
    /// <summary>
    /// Lines in insertion order. The Fill* methods number each new line as Count + 1, so line
    /// numbers start at 1 and follow the query's ID order.
    /// </summary>
    public List<LineItem> LineItems;

    /// <summary>
    /// One bucket per distinct tax rate. The "0" text defaults let the first accumulation parse a
    /// number instead of null.
    /// </summary>
    public class Tax_Summary_Line
    {
      public string TaxRate;
      public string TaxCategoryCode;
      public string TaxAmount;
      public string TaxableAmount;
      public string GrossAmount;
      public double TaxAmountDouble;
      public Tax_Summary_Line()
      {
        TaxRate = "0";
        TaxCategoryCode = ("S");
        TaxAmount = ("0");
        TaxableAmount = ("0");
        GrossAmount = ("0");
      }
    }
    /// <summary>
    /// Totals are kept as text starting at "0". Each line adds to them by parsing the current text
    /// and formatting the new sum, so the values stay readable as numbers throughout accumulation.
    /// </summary>
    public class _Summary
    {
      public string TotalLines;
      public string TotalOrderedAmount;
      public string TotalNetAmount;
      public string TotalTaxableBasis;
      public string TotalTaxAmount;
      public string TotalGrossAmount;
      public string TotalDiscountAmount;
      public string TotalGoodsReceiptAmount;
      public List<Tax_Summary_Line> Tax_Summary;
      /// <summary>
      /// Unrounded running tax total; TotalTaxAmount is re-derived from it by rounding after each
      /// line.
      /// </summary>
      public double TotalTaxAmountDouble;
      public _Summary()
      {
        Tax_Summary = new List<EDIDocument.Tax_Summary_Line>();
        TotalLines = ("0");
        TotalOrderedAmount = ("0");
        TotalNetAmount = ("0");
        TotalGrossAmount = ("0");
        TotalTaxableBasis = ("0");
        TotalTaxAmount = ("0");
        TotalDiscountAmount = ("0");
        TotalGoodsReceiptAmount = ("0");
      }
    }
    public _Summary Summary;
    #endregion

    #region xmlObj class
    /// <summary>
    /// Thin wrapper over the current XmlWriter that trims values before writing and can skip empty
    /// ones.
    /// </summary>
    internal class xmlObj
    {
      private XmlWriter _xmlWriter;
      public xmlObj(XmlWriter xmlWriter)
      {
        _xmlWriter = xmlWriter;
      }
      /// <summary>
      /// With dontWriteEmpty true, nothing is written for null, "" or whitespace-only values such
      /// as "   ". The first test handles null and "", and the second handles whitespace. With the
      /// flag false it behaves like the two-argument overload.
      /// </summary>
      public void WriteElementString(string elementName, string elementValue, bool dontWriteEmpty)
      {
        if (string.IsNullOrEmpty(elementValue) && dontWriteEmpty)
          return;
        if (elementValue != null && (elementValue.Trim().Length == 0) && dontWriteEmpty)
          return;
        WriteElementString(elementName, elementValue);        
      }
      /// <summary>
      /// Every element written through this wrapper is cut to its first 35 characters, e.g. a
      /// 40-character company name loses its last 5.
      /// </summary>
      public void WriteElementString(string elementName, string elementValue)
      {
        // set maximum length of fields to 35 symbols
        if (!string.IsNullOrEmpty(elementValue) && elementValue.Length > 35)
        {
          elementValue = elementValue.Substring(0, (35));
        }

        _xmlWriter.WriteElementString(elementName, elementValue);
      }
    }
    #endregion

    /// <summary>
    /// Default constructor: empty document type and fresh containers. Both VAT flags are read from
    /// the global config at construction time.
    /// </summary>
    public EDIDocument()
    {
      mainDocType = "";
      LineItems = new List<LineItem>();
      Header = new _Header();
      Parties = new _Parties();
      Summary = new _Summary();
      IsVATRegistered = JalreTia.GlobalData.WHPro.config.VATRegistration;
      IsVATIncluded = JalreTia.GlobalData.WHPro.config.VATPrice;
    }
    /// <summary>
    /// Same set-up as the default constructor, but with mainDocType preset, which becomes the
    /// prefix of the export file name.
    /// </summary>
    public EDIDocument(string DocType)
    {
      mainDocType = DocType;
      LineItems = new List<LineItem>();
      Header = new _Header();
      Parties = new _Parties();
      Summary = new _Summary();
      IsVATIncluded = JalreTia.GlobalData.WHPro.config.VATPrice;
    }
    /// <summary>
    /// Writes whatever the fields currently hold, so FillOperation must run first on an export.
    /// </summary>
    public void Export(string FolderToWrite)
    {
      WriteDocumentToXml(FolderToWrite);
    }
    /// <summary>
    /// Dispatches on mainOperationType. An operation type not listed in the switch leaves the
    /// document unchanged.
    /// </summary>
    public void FillOperation()
    {
      switch (mainOperationType)
      {
        case JalreTia.MIOperation.otOrder:
          {
            FillOrder();
            break;
          }
        case JalreTia.MIOperation.otInvoice:
          {
            FillInvoice();
            break;
          }
        case JalreTia.MIOperation.otWBill:
          {
            FillDespatchAdvice();
            break;
          }
        case JalreTia.MIOperation.otPurchase:
          {
            FillReceivingAdvice();
            break;
          }
      }
    }
    private void FillOrder()
    {

    }
    /// <summary>
    /// Builds the document from one documents row and the operation rows it points to. The order is
    /// header first, then buyer, seller and lines, and each step moves the shared partner or goods
    /// cursor that the next step reads.
    /// </summary>
    private void FillInvoice()
    {
      // An ID with no documents row returns at once, leaving header, parties and lines empty.
      DataSet documentsDS = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");
      if (documentsDS.Tables[0].Rows.Count == 0)
        return;
      DataRow doc = documentsDS.Tables[0].Rows[0];
      // OperType and Acct identify the operation rows read for the lines. InvoiceNumber also
      // becomes mainOperationNumber, so it appears in the export file name.
      int operType = Convert.ToInt32(doc["OperType"]);
      int opID = Convert.ToInt32(doc["Acct"]);
      mainOperationNumber = Convert.ToInt64(doc["InvoiceNumber"]);
      // Loads the operation with Acct as an otWBill to get its document date and partner; it is
      // cleared at the end of the method.
      JalreTia.Operations.WarehouseProOperation weightOperation = new JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro);
      weightOperation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.otWBill, opID);
      //header details
      Header.DocumentNumber = doc["InvoiceNumber"].ToString();
      // Dates are parsed with the current culture and rewritten as yyyy-MM-dd, e.g. a stored
      // invoice date comes out like "2000-01-31".
      Header.DocumentDate = DateTime.Parse(doc["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
      Header.SalesDate = weightOperation.DocDate.ToString("yyyy-MM-dd");
      Header.InvoiceCurrency = Currency();
      try
      {
        // Takes the end date of the latest matching payments row. A null result throws on ToString
        // and an empty one fails to parse, and either way the catch falls back to the document's
        // TaxDate.
        Header.InvoicePaymentDueDate = DateTime.Parse(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 EndDate FROM payments WHERE Mode = -1 AND Acct = ? AND OperType = ? ORDER BY ID DESC", opID, (int)JalreTia.MIOperation.otWBill).ToString()).ToString("yyyy-MM-dd");
      }
      catch (Exception ex)
      {
        Header.InvoicePaymentDueDate = DateTime.Parse(doc["TaxDate"].ToString()).ToString("yyyy-MM-dd");
      }

      // The payment terms are the whole days between the due date and the sales date. For example,
      // due 2 weeks after the sale gives "14".
      Header.InvoicePaymentTerms = (Convert.ToDateTime(Header.InvoicePaymentDueDate).Subtract(Convert.ToDateTime(Header.SalesDate))).Days.ToString();
      // PaymentType 1 maps to the code "10" and any other value to "42".
      Header.InvoicePaymentType = (Convert.ToInt32(doc["PaymentType"]) == 1)?("10"):("42");
      Header.DocumentFunctionCode = "O";
      // Positions the shared partner cursor; every Partner read below comes from whichever partner
      // this call, or the card-number lookup, leaves current.
      JalreTia.GlobalData.WHPro.partners.Find(weightOperation.baseOperation.PartnerID);
      //parties details
      if (!string.IsNullOrEmpty(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber))
      {
        long lID = GetPartnerID(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber);
        if (lID > 1) JalreTia.GlobalData.WHPro.partners.Find(lID);
      }
      Parties.Buyer.ILN = JalreTia.GlobalData.WHPro.partners.Partner.Code;
      Parties.Buyer.TaxID = JalreTia.GlobalData.WHPro.partners.Partner.TaxNo;
      Parties.Buyer.CompanyRegistrationNumber = JalreTia.GlobalData.WHPro.partners.Partner.Bulstat;
      Parties.Buyer.Name = JalreTia.GlobalData.WHPro.partners.Partner.DisplayCompany;
      Parties.Buyer.StreetAndNumber = JalreTia.GlobalData.WHPro.partners.Partner.DisplayAddress;
      // Branch definition start 2011
      Parties.Buyer.BankCode = JalreTia.GlobalData.WHPro.partners.Partner.BankCode;
      // Branch definition end 2011
      Parties.Buyer.AccountNumber = JalreTia.GlobalData.WHPro.partners.Partner.BankAcct;
      try
      {
        // City holds "city;postal code;country". With fewer parts the missing index throws and the
        // catch puts the whole string in CityName. For example, "CityA;1000" leaves PostalCode
        // "1000" and CityName "CityA;1000".
        Parties.Buyer.CityName = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[0];
        Parties.Buyer.PostalCode = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[1];
        Parties.Buyer.Country = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[2];
      }
      catch
      {
        Parties.Buyer.CityName = JalreTia.GlobalData.WHPro.partners.Partner.City;
      }
      Parties.Buyer.AccountingContact = JalreTia.GlobalData.WHPro.partners.Partner.DisplayMOL;
      // The delegation fields come from the external invoice columns and the recipient. An
      // ExternalInvoiceDate that cannot be parsed falls back to the document date.
      Parties.Buyer.DelegationNumber = doc["ExternalInvoiceNumber"].ToString();
      try
      {
        Parties.Buyer.DelegationDate = DateTime.Parse(doc["ExternalInvoiceDate"].ToString()).ToString("yyyy-MM-dd");
      }
      catch
      {
        Parties.Buyer.DelegationDate = Header.DocumentDate;
      }
      Parties.Buyer.DelegationName = doc["Recipient"].ToString();

      // The seller is the registration row with IsDefault = -1. When no such row exists the method
      // returns here, so the document has a buyer but no seller, lines or totals.
      documentsDS = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration WHERE IsDefault = -1", "registration");
      if (documentsDS.Tables[0].Rows.Count == 0)
        return;
      DataRow def_reg = documentsDS.Tables[0].Rows[0];
      Parties.Seller.ILN = def_reg["Code"].ToString();
      Parties.Seller.TaxID = def_reg["TaxNo"].ToString();
      Parties.Seller.AccountNumber = def_reg["BankAcct"].ToString();
      Parties.Seller.CompanyRegistrationNumber = def_reg["Bulstat"].ToString();
      Parties.Seller.Name = def_reg["Company"].ToString();
      Parties.Seller.StreetAndNumber = def_reg["Address"].ToString();
      try
      {
        Parties.Seller.CityName = def_reg["City"].ToString().Split(';')[0];
        Parties.Seller.PostalCode = def_reg["City"].ToString().Split(';')[1];
        Parties.Seller.Country = def_reg["City"].ToString().Split(';')[2];
      }
      catch
      {
        Parties.Seller.CityName = def_reg["City"].ToString();
      }
      Parties.Seller.AccountingContact = def_reg["MOL"].ToString();
      Parties.Seller.BankName = def_reg["BankName"].ToString();
      // Branch definition start 2011
      Parties.Seller.BankCode = def_reg["BankCode"].ToString();
      // Branch definition end 2011
      Parties.Seller.AccountNumber = def_reg["BankAcct"].ToString();
      //lines details
      DataTable operationsDT = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations a WHERE OperType = " + operType + " AND Acct = " + opID + " ORDER BY ID", "operations").Tables[0];
      foreach (DataRow opRow in operationsDT.Rows)
      {
        LineItem lineItem = new LineItem();
        // Stays 1 unless the line is sold in packs. It then scales the per-unit prices up to
        // per-pack prices so they match the pack quantity.
        double Multiplier = 1.0;
        // Positions the shared goods cursor on this row's good; every Good read in the loop body
        // depends on it.
        JalreTia.GlobalData.WHPro.goods.Find(Convert.ToInt32(opRow["GoodID"]));
        double Discount = Convert.ToDouble(opRow["Discount"]);
        lineItem.Line_Item.LineNumber = (LineItems.Count + 1).ToString();
        lineItem.Line_Item.EAN = JalreTia.GlobalData.WHPro.goods.Good.BarCode1;
        lineItem.Line_Item.BuyerItemCode = "";
        lineItem.Line_Item.SupplierItemCode = JalreTia.GlobalData.WHPro.goods.Good.Code;
        // The description is padded or cut to exactly 25 characters, e.g. "Milk" becomes "Milk"
        // followed by 21 spaces. This keeps it under the writer's 35-character cut.
        lineItem.Line_Item.ItemDescription = JalreTia.GlobalData.WHPro.goods.Good.DisplayName.PadRight(25, ' ').Substring(0, 25);
        lineItem.Line_Item.ItemType = "CU";
        lineItem.Line_Item.InvoiceUnitPacksize = "1";
        // For a client partner with a nonzero Ratio the quantity is expressed in packs. For
        // example, Quantity 24 with Ratio 6 gives "4.000", a pack size of "6" and a Multiplier of
        // 6. The zero check avoids dividing by a zero Ratio.
        if (JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptClient && JalreTia.GlobalData.WHPro.goods.Good.Ratio!=0)
        {
          lineItem.Line_Item.InvoiceQuantity = (Convert.ToDouble(opRow["Quantity"]) / JalreTia.GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
          Multiplier = JalreTia.GlobalData.WHPro.goods.Good.Ratio;
          lineItem.Line_Item.InvoiceUnitPacksize = JalreTia.GlobalData.WHPro.goods.Good.Ratio.ToString("0");
        }
        else
        {
          lineItem.Line_Item.InvoiceQuantity = Convert.ToDouble(opRow["Quantity"]).ToString("0.000");
        }
        lineItem.Line_Item.UnitOfMeasure = GetUnifiedMeasure(JalreTia.GlobalData.WHPro.goods.Good.Measure1);
        lineItem.Line_Item.UnitOfMeasure = JalreTia.GlobalData.WHPro.goods.Good.Measure1;

        // Queries the VAT group separately for every line. TaxCategoryCode ends up holding the
        // group's Code, because that assignment is the last one.
        _VAT tax = new _VAT(Convert.ToInt32(opRow["GoodID"]));
        lineItem.Line_Item.TaxRate = tax.TaxRate;
        lineItem.Line_Item.TaxCategoryCode = tax.CategoryCode;
        lineItem.Line_Item.TaxCategoryCode =tax.Code;
       
        // Prices here include VAT, so net = PriceOut − VATOut. For PriceOut 12, VATOut 2, Quantity
        // 3 and Discount 10: unit net 10.000, unit gross 10/0.9 = 11.111, TaxAmount 6.00,
        // GrossAmount 12/0.9×3 = 40.00 and NetAmount 30.00. Unit prices are rounded to 3 places
        // before being multiplied by Multiplier.
        if (IsVATIncluded == true)
        {
          lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"]), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round(((Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"])) / (1 - (Discount / 100))), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.TaxAmount = Math.Round(Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.TaxAmountDouble = Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]);
          lineItem.Line_Item.GrossAmount = Math.Round(Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.NetAmount = Math.Round(Convert.ToDouble(opRow["Quantity"]) * Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"])), 2).ToString("0.00");
        }
        else
        {
          // Prices here exclude VAT. For PriceOut 10, VATOut 2, Quantity 3 and Discount 10: unit
          // net 10.000, unit gross 11.111, TaxAmount 6.00, GrossAmount 10/0.9×3 = 33.33 and
          // NetAmount 30.00.
          lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(opRow["PriceOut"]), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round((Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.TaxAmount = Math.Round(Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.TaxAmountDouble = Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]);   
          lineItem.Line_Item.GrossAmount = Math.Round(Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.NetAmount = Math.Round(Convert.ToDouble(opRow["Quantity"]) * Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"])), 2).ToString("0.00");
        }

        // A zero discount fills neither group. A positive discount becomes an allowance and a
        // negative one becomes a charge.
        if (Discount != 0)
        {
          switch (Discount > 0)
          {
            case true:
              // Allowance amount = GrossAmount − NetAmount, e.g. 33.33 − 30.00 = 3.33 from the
              // VAT-excluded example; OriginalAmount is the undiscounted gross.
              lineItem.Line_Allowance.Percentage = Discount.ToString("0.00");
              lineItem.Line_Allowance.AllowanceAmount = (Convert.ToDouble(lineItem.Line_Item.GrossAmount) - Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
              lineItem.Line_Allowance.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00");
              break;
            case false:
            default:
              // For Discount −5, PriceOut 10 and Quantity 3: gross = 10/1.05×3 = 28.57 and net =
              // 30.00, so the percentage is "5.00" and the charge is −(28.57 − 30.00) = 1.43.
              lineItem.Line_Charge.Percentage = (-1 * Discount).ToString("0.00");
              lineItem.Line_Charge.ChargeAmount = ((-1) * (Convert.ToDouble(lineItem.Line_Item.GrossAmount) - Convert.ToDouble(lineItem.Line_Item.NetAmount))).ToString("0.00");
              lineItem.Line_Charge.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00"); 
              break;
          }
        }
        LineItems.Add(lineItem);
        //summary details
        Summary.TotalLines = (Convert.ToInt32(Summary.TotalLines) + 1).ToString("0");
        // TotalNetAmount and TotalTaxableBasis receive the same rounded NetAmount, so the two
        // totals always agree.
        Summary.TotalNetAmount = (Convert.ToDouble(Summary.TotalNetAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        Summary.TotalTaxableBasis = (Convert.ToDouble(Summary.TotalTaxableBasis) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        Summary.TotalTaxAmount = (Convert.ToDouble(Summary.TotalTaxAmount) + Convert.ToDouble(lineItem.Line_Item.TaxAmount)).ToString("0.00");
        // The rounded-sum value assigned just above is replaced by the rounded exact sum. For
        // three lines of tax 0.333 each, the lines show 0.33 apiece but the total shows 1.00.
        Summary.TotalTaxAmountDouble = Summary.TotalTaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
        Summary.TotalTaxAmount = Math.Round(Summary.TotalTaxAmountDouble, 2).ToString("0.00");
        Summary.TotalDiscountAmount = (Convert.ToDouble(Summary.TotalDiscountAmount) + Convert.ToDouble(lineItem.Line_Allowance.AllowanceAmount)).ToString("0.00");
        Summary.TotalGrossAmount=(Convert.ToDouble(Summary.TotalNetAmount)+Convert.ToDouble(Summary.TotalTaxAmount)).ToString("0.00");
        // Groups the line by its tax-rate text. Find uses matchString through TaxSummaryLineMatch,
        // and Remove followed by Add moves an existing bucket to the end of the list. When no
        // bucket exists, Remove(null) does nothing and a new bucket is created.
        matchString = lineItem.Line_Item.TaxRate;
        Tax_Summary_Line tax_line = Summary.Tax_Summary.Find(TaxSummaryLineMatch);
        Summary.Tax_Summary.Remove(tax_line);
        if (tax_line == null)
          tax_line = new Tax_Summary_Line();
        tax_line.TaxRate = lineItem.Line_Item.TaxRate;
        tax_line.TaxCategoryCode = lineItem.Line_Item.TaxCategoryCode;
        // The bucket's tax is summed unrounded and rounded again after each line, while its
        // taxable amount adds the rounded line net amounts. Gross is recomputed from the two each
        // time.
        tax_line.TaxAmountDouble = tax_line.TaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
        tax_line.TaxAmount = Math.Round(tax_line.TaxAmountDouble, 2).ToString("0.00");
        tax_line.TaxableAmount = (Convert.ToDouble(tax_line.TaxableAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        tax_line.GrossAmount = (Convert.ToDouble(tax_line.TaxableAmount) + Convert.ToDouble(tax_line.TaxAmount)).ToString("0.00");
        Summary.Tax_Summary.Add(tax_line);
      }
      // Releases the operation that was loaded only to obtain the document date and partner.
      weightOperation.Clear();

    }
    /// <summary>
    /// Predicate for List.Find that compares exact text, so "20" and "20.0" would count as
    /// different rates; _VAT always formats rates without decimals.
    /// </summary>
    private bool TaxSummaryLineMatch(Tax_Summary_Line obj)
    {
      return (obj.TaxRate == matchString);
    }
    /// <summary>
    /// Builds the document from the waybill operation whose Acct is mainOperationNumber, with no
    /// documents row involved. It differs from FillInvoice in the numbering, the dates, the
    /// payment-date fallback and the absence of the card-number partner lookup.
    /// </summary>
    private void FillDespatchAdvice()
    {
      JalreTia.Operations.WarehouseProOperation weightOperation = new JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro);
      weightOperation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.otWBill, (int)mainOperationNumber);
      // The number is zero-padded to ten digits, e.g. 123 becomes "0000000123".
      Header.DocumentNumber =((int)mainOperationNumber).ToString("0000000000");
      Header.DocumentDate = weightOperation.DocDate.ToString("yyyy-MM-dd");
      Header.EstimatedDeliveryDate = weightOperation.DocDate.ToString("yyyy-MM-dd");
      try
      {
        // Same latest-payment lookup as FillInvoice, keyed on mainOperationNumber. The fallback is
        // the estimated delivery date, which equals the document date, so the payment terms then
        // come out as "0".
        Header.InvoicePaymentDueDate = DateTime.Parse(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 EndDate FROM payments WHERE Mode = -1 AND Acct = ? AND OperType = ? ORDER BY ID DESC", (int)mainOperationNumber, (int)JalreTia.MIOperation.otWBill).ToString()).ToString("yyyy-MM-dd");
      }
      catch (Exception ex)
      {
        Header.InvoicePaymentDueDate = Header.EstimatedDeliveryDate;
      }

      Header.InvoicePaymentTerms = (Convert.ToDateTime(Header.InvoicePaymentDueDate).Subtract(Convert.ToDateTime(Header.DocumentDate))).Days.ToString();
      Header.DocumentFunctionCode = "O";
      JalreTia.GlobalData.WHPro.partners.Find(weightOperation.baseOperation.PartnerID);
      //parties details
      Parties.Buyer.ILN = JalreTia.GlobalData.WHPro.partners.Partner.Code;
      Parties.Buyer.TaxID = JalreTia.GlobalData.WHPro.partners.Partner.TaxNo;
      Parties.Buyer.CompanyRegistrationNumber = JalreTia.GlobalData.WHPro.partners.Partner.Bulstat;
      Parties.Buyer.Name = JalreTia.GlobalData.WHPro.partners.Partner.DisplayCompany;
      Parties.Buyer.StreetAndNumber = JalreTia.GlobalData.WHPro.partners.Partner.DisplayAddress;
      // Branch definition start 2011
      Parties.Buyer.BankCode = JalreTia.GlobalData.WHPro.partners.Partner.BankCode;
      // Branch definition end 2011
      Parties.Buyer.AccountNumber = JalreTia.GlobalData.WHPro.partners.Partner.BankAcct;
      try
      {
        Parties.Buyer.CityName = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[0];
        Parties.Buyer.PostalCode = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[1];
        Parties.Buyer.Country = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[2];
      }
      catch
      {
        Parties.Buyer.CityName = JalreTia.GlobalData.WHPro.partners.Partner.City;
      }
      Parties.Buyer.AccountingContact = JalreTia.GlobalData.WHPro.partners.Partner.DisplayMOL;
      // Only the delegation date is set here, copied from the document date; the other delegation
      // fields stay unset.
      Parties.Buyer.DelegationDate = Header.DocumentDate;

      #region Defualt registration
      // As in FillInvoice, a missing default registration row ends the method before any seller
      // field, line or total is set.
      DataSet documentsDS = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration WHERE IsDefault = -1", "registration");
      if (documentsDS.Tables[0].Rows.Count == 0)
        return;
      DataRow def_reg = documentsDS.Tables[0].Rows[0];
      Parties.Seller.ILN = def_reg["Code"].ToString();
      Parties.Seller.TaxID = def_reg["TaxNo"].ToString();
      Parties.Seller.AccountNumber = def_reg["BankAcct"].ToString();
      Parties.Seller.CompanyRegistrationNumber = def_reg["Bulstat"].ToString();
      Parties.Seller.Name = def_reg["Company"].ToString();
      Parties.Seller.StreetAndNumber = def_reg["Address"].ToString();
      try
      {
        Parties.Seller.CityName = def_reg["City"].ToString().Split(';')[0];
        Parties.Seller.PostalCode = def_reg["City"].ToString().Split(';')[1];
        Parties.Seller.Country = def_reg["City"].ToString().Split(';')[2];
      }
      catch
      {
        Parties.Seller.CityName = def_reg["City"].ToString();
      }
      Parties.Seller.AccountingContact = def_reg["MOL"].ToString();
      Parties.Seller.BankName = def_reg["BankName"].ToString();
      // Branch definition start 2011
      Parties.Seller.BankCode = def_reg["BankCode"].ToString();
      // Branch definition end 2011
      Parties.Seller.AccountNumber = def_reg["BankAcct"].ToString();
      #endregion

      //lines details
      DataTable operationsDT = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations a WHERE OperType = " + (int)JalreTia.MIOperation.otWBill + " AND Acct = " + (int)mainOperationNumber + " ORDER BY ID", "operations").Tables[0];
      // Line loop identical to FillInvoice's: per-pack conversion for client partners, the two VAT
      // pricing branches, allowance or charge by the sign of Discount, and the running totals and
      // tax buckets.
      foreach (DataRow opRow in operationsDT.Rows)
      {
        LineItem lineItem = new LineItem();
        double Multiplier = 1.0;
        JalreTia.GlobalData.WHPro.goods.Find(Convert.ToInt32(opRow["GoodID"]));
        double Discount = Convert.ToDouble(opRow["Discount"]);
        lineItem.Line_Item.LineNumber = (LineItems.Count + 1).ToString();
        lineItem.Line_Item.EAN = JalreTia.GlobalData.WHPro.goods.Good.BarCode1;
        lineItem.Line_Item.BuyerItemCode = "";
        lineItem.Line_Item.SupplierItemCode = JalreTia.GlobalData.WHPro.goods.Good.Code;
        lineItem.Line_Item.ItemDescription = JalreTia.GlobalData.WHPro.goods.Good.DisplayName.PadRight(25, ' ').Substring(0, 25);
        lineItem.Line_Item.ItemType = "CU";
        lineItem.Line_Item.InvoiceUnitPacksize = "1";
        // Quantity 24 with Ratio 6 for a client partner becomes 4 packs, with Multiplier 6 scaling
        // the unit prices.
        if (JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptClient && JalreTia.GlobalData.WHPro.goods.Good.Ratio != 0)
        {
          lineItem.Line_Item.InvoiceQuantity = (Convert.ToDouble(opRow["Quantity"]) / JalreTia.GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
          Multiplier = JalreTia.GlobalData.WHPro.goods.Good.Ratio;
          lineItem.Line_Item.InvoiceUnitPacksize = JalreTia.GlobalData.WHPro.goods.Good.Ratio.ToString("0");
        }
        else
        {
          lineItem.Line_Item.InvoiceQuantity = Convert.ToDouble(opRow["Quantity"]).ToString("0.000");
        }
        lineItem.Line_Item.UnitOfMeasure = JalreTia.GlobalData.WHPro.goods.Good.Measure1;

        _VAT tax = new _VAT(Convert.ToInt32(opRow["GoodID"]));
        lineItem.Line_Item.TaxRate = tax.TaxRate;
        lineItem.Line_Item.TaxCategoryCode = tax.CategoryCode;
        lineItem.Line_Item.TaxCategoryCode =tax.Code;

        // Same formulas as FillInvoice; see the worked figures there.
        if (IsVATIncluded == true)
        {
          lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"]), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round(((Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"])) / (1 - (Discount / 100))), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.TaxAmount = Math.Round(Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.TaxAmountDouble = Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]);
          lineItem.Line_Item.GrossAmount = Math.Round(Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.NetAmount = Math.Round(Convert.ToDouble(opRow["Quantity"]) * Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) - Convert.ToDouble(opRow["VATOut"])), 2).ToString("0.00");
        }
        else
        {
          lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(opRow["PriceOut"]), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round((Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))), 3) * Multiplier).ToString("0.000");
          lineItem.Line_Item.TaxAmount = Math.Round(Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.TaxAmountDouble = Convert.ToDouble(opRow["VATOut"]) * Convert.ToDouble(opRow["Quantity"]);
          lineItem.Line_Item.GrossAmount = Math.Round(Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"]) / (1 - (Discount / 100))) * Convert.ToDouble(opRow["Quantity"]), 2).ToString("0.00");
          lineItem.Line_Item.NetAmount = Math.Round(Convert.ToDouble(opRow["Quantity"]) * Convert.ToDouble(Convert.ToDouble(opRow["PriceOut"])), 2).ToString("0.00");
        }

        // Allowance for a positive discount, charge for a negative one, nothing for zero.
        if (Discount != 0)
        {
          switch (Discount > 0)
          {
            case true:
              lineItem.Line_Allowance.Percentage = Discount.ToString("0.00");
              lineItem.Line_Allowance.AllowanceAmount = (Convert.ToDouble(lineItem.Line_Item.GrossAmount) - Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
              lineItem.Line_Allowance.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00");
              break;
            case false:
            default:
              lineItem.Line_Charge.Percentage = (-1 * Discount).ToString("0.00");
              lineItem.Line_Charge.ChargeAmount = ((-1) * (Convert.ToDouble(lineItem.Line_Item.GrossAmount) - Convert.ToDouble(lineItem.Line_Item.NetAmount))).ToString("0.00");
              lineItem.Line_Charge.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00"); 
              break;
          }
        }
        LineItems.Add(lineItem);
        //summary details
        Summary.TotalLines = (Convert.ToInt32(Summary.TotalLines) + 1).ToString("0");
        Summary.TotalNetAmount = (Convert.ToDouble(Summary.TotalNetAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        Summary.TotalTaxableBasis = (Convert.ToDouble(Summary.TotalTaxableBasis) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        Summary.TotalTaxAmount = (Convert.ToDouble(Summary.TotalTaxAmount) + Convert.ToDouble(lineItem.Line_Item.TaxAmount)).ToString("0.00");
        // Total tax is the rounded exact sum, replacing the rounded-sum value assigned just before
        // it.
        Summary.TotalTaxAmountDouble = Summary.TotalTaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
        Summary.TotalTaxAmount = Math.Round(Summary.TotalTaxAmountDouble, 2).ToString("0.00");
        Summary.TotalDiscountAmount = (Convert.ToDouble(Summary.TotalDiscountAmount) + Convert.ToDouble(lineItem.Line_Allowance.AllowanceAmount)).ToString("0.00");
        Summary.TotalGrossAmount = (Convert.ToDouble(Summary.TotalNetAmount) + Convert.ToDouble(Summary.TotalTaxAmount)).ToString("0.00");
        // matchString must be set right before Find, since the predicate reads it.
        matchString = lineItem.Line_Item.TaxRate;
        Tax_Summary_Line tax_line = Summary.Tax_Summary.Find(TaxSummaryLineMatch);
        Summary.Tax_Summary.Remove(tax_line);
        if (tax_line == null)
          tax_line = new Tax_Summary_Line();
        tax_line.TaxRate = lineItem.Line_Item.TaxRate;
        tax_line.TaxCategoryCode = lineItem.Line_Item.TaxCategoryCode;
        tax_line.TaxAmountDouble = tax_line.TaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
        tax_line.TaxAmount= Math.Round(tax_line.TaxAmountDouble, 2).ToString("0.00");
        tax_line.TaxableAmount = (Convert.ToDouble(tax_line.TaxableAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
        tax_line.GrossAmount = (Convert.ToDouble(tax_line.TaxableAmount) + Convert.ToDouble(tax_line.TaxAmount)).ToString("0.00");
        Summary.Tax_Summary.Add(tax_line);
      }
      // Releases the loaded waybill operation once its rows have been copied into LineItems.
      weightOperation.Clear();
    }
    private void FillReceivingAdvice()
    {

    }

    /// <summary>
    /// Code of the default registration row. Rows[0] throws when no row has IsDefault = -1.
    /// </summary>
    private string RegistrationFirm()
    {

      DataSet operDS = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");
      return operDS.Tables[0].Rows[0]["Wanted"].ToString();

    }
    /// <summary>
    /// Default currency code, used as InvoiceCurrency.
    /// </summary>
    private string Currency()
    {
      return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency;
    }
    /// <summary>
    /// Creates a new file in FolderToWrite and writes the current fields into it in the layout
    /// chosen by mainOperationType. It relies on the Fill* step having run first.
    /// </summary>
    public void WriteDocumentToXml(string FolderToWrite)
    {

      // UTF-8 output, tab-indented, one element per line.
      XmlWriterSettings settings = new XmlWriterSettings();
      settings.Encoding = Encoding.UTF8;
      settings.Indent = true;
      settings.IndentChars = "\t";
      // Windows line ends also under Mono: the sender drops the first 40 characters, the XML declaration and its CR LF.
      settings.NewLineChars = "\r\n";
      // The name is mainDocType + "_yyyy_MM_dd_HHmmss_" + mainOperationNumber + ".xml". With the
      // default constructor mainDocType is empty, so the name starts with the underscore. Two
      // exports of the same number within one second produce the same name.
      XmlFileName = Path.Combine(FolderToWrite, mainDocType + DateTime.Now.ToString("_yyyy_MM_dd_HHmmss") + "_" + mainOperationNumber + ".xml");
      xmlWriter = XmlWriter.Create(XmlFileName, settings);
      _xmlObj = new xmlObj(xmlWriter);
      // otInvoice and otWBill both produce the WAYBILL layout; only otOrder and otPurchase use the
      // Document-* layouts.
      switch (mainOperationType)
      {
        case JalreTia.MIOperation.otOrder:
          {
            WriteOrder();
            break;
          }
        case JalreTia.MIOperation.otInvoice:
          {
            WriteInvoice();
            break;
          }

        case JalreTia.MIOperation.otWBill:
          {
            WriteInvoice();
            break;
          }

        case JalreTia.MIOperation.otPurchase:
          {
            WriteReceivingAdvice();
            break;
          }
      }
      // Flushing and closing ends the file and releases it, so XmlFileName can be read by the
      // caller afterwards.
      if (xmlWriter != null)
      {
        xmlWriter.Flush();
        xmlWriter.Close();
      }
    }
    #region Operations writers
    /// <summary>
    /// Writes a Document-Order with header, parties, lines and summary. Only UnitOfMeasure is
    /// skipped when empty; every other element is written even without a value.
    /// </summary>
    private void WriteOrder()
    {
      xmlWriter.WriteStartElement("Document-Order");
      xmlWriter.WriteStartElement("Order-Header");
      _xmlObj.WriteElementString("OrderNumber", Header.DocumentNumber);
      _xmlObj.WriteElementString("OrderDate", Header.DocumentDate);
      _xmlObj.WriteElementString("ExpectedDeliveryDate", Header.ExpectedDeliveryDate);
      _xmlObj.WriteElementString("ExpectedDeliveryTime", Header.ExpectedDeliveryTime);
      _xmlObj.WriteElementString("PromotionReference", Header.PromotionReference);
      _xmlObj.WriteElementString("DocumentFunctionCode", Header.DocumentFunctionCode);
      _xmlObj.WriteElementString("Remarks", Header.Remarks);
      xmlWriter.WriteEndElement();
      // Six party blocks are written, each with the ILN and, for some, the name or CodeByBuyer.
      xmlWriter.WriteStartElement("Order-Parties");
      xmlWriter.WriteStartElement("Buyer");
      _xmlObj.WriteElementString("ILN", Parties.Buyer.ILN);
      _xmlObj.WriteElementString("Name", Parties.Buyer.Name);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("Seller");
      _xmlObj.WriteElementString("ILN", Parties.Seller.ILN);
      _xmlObj.WriteElementString("Name", Parties.Seller.Name);
      _xmlObj.WriteElementString("CodeByBuyer", Parties.Seller.CodeByBuyer);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("DeliveryPoint");
      _xmlObj.WriteElementString("ILN", Parties.DeliveryPoint.ILN);
      _xmlObj.WriteElementString("Name", Parties.DeliveryPoint.Name);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("Invoicee");
      _xmlObj.WriteElementString("ILN", Parties.Invoicee.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("ShipFrom");
      _xmlObj.WriteElementString("ILN", Parties.ShipFrom.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("UltimateConsignee");
      _xmlObj.WriteElementString("ILN", Parties.UltimateConsignee.ILN);
      xmlWriter.WriteEndElement();
      // Closes Order-Parties before the lines start.
      xmlWriter.WriteEndElement();
      // One Line/Line-Item pair per entry in LineItems, in list order.
      xmlWriter.WriteStartElement("Order-Lines");
      foreach (LineItem item in LineItems)
      {
        xmlWriter.WriteStartElement("Line");
        xmlWriter.WriteStartElement("Line-Item");
        _xmlObj.WriteElementString("LineNumber", item.Line_Item.LineNumber);
        _xmlObj.WriteElementString("EAN", item.Line_Item.EAN);
        _xmlObj.WriteElementString("BuyerItemCode", item.Line_Item.BuyerItemCode);
        _xmlObj.WriteElementString("SupplierItemCode", item.Line_Item.SupplierItemCode);
        _xmlObj.WriteElementString("ItemDescription", item.Line_Item.ItemDescription);
        _xmlObj.WriteElementString("ItemType", item.Line_Item.ItemType);
        _xmlObj.WriteElementString("PackageType", item.Line_Item.PackageType);
        //for Order,Invoice:
        _xmlObj.WriteElementString("OrderedQuantity", item.Line_Item.OrderedQuantity);
        _xmlObj.WriteElementString("OrderedUnitPacksize", item.Line_Item.OrderedUnitPacksize);
        _xmlObj.WriteElementString("UnitOfMeasure", item.Line_Item.UnitOfMeasure, true);
        _xmlObj.WriteElementString("OrderedUnitNetPrice", item.Line_Item.OrderedUnitNetPrice);
        _xmlObj.WriteElementString("PromotionReference", item.Line_Item.PromotionReference);
        _xmlObj.WriteElementString("ExpectedDeliveryDate", item.Line_Item.ExpectedDeliveryDate);
        _xmlObj.WriteElementString("ExpectedDeliveryTime", item.Line_Item.ExpectedDeliveryTime);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
      }
      xmlWriter.WriteEndElement();
      // The summary is written from the totals as they stand; the order fields are not summed
      // here.
      xmlWriter.WriteStartElement("Order-Summary");
      _xmlObj.WriteElementString("TotalLines", Summary.TotalLines);
      _xmlObj.WriteElementString("TotalOrderedAmount", Summary.TotalOrderedAmount);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
    }
    /// <summary>
    /// Writes the WAYBILL layout. The goods list comes first, then waybill-level fields written
    /// directly under the root. Several of those fields are fixed literals, and the rest come from
    /// the buyer, the header and the summary.
    /// </summary>
    private void WriteInvoice()
    {
      xmlWriter.WriteStartElement("WAYBILL");
      // WriteRaw emits the text exactly as given, without escaping, so the element with a single
      // space appears verbatim.
      xmlWriter.WriteRaw("<SUB_WAYBILLS> </SUB_WAYBILLS>");
      xmlWriter.WriteStartElement("GOODS_LIST");
      foreach(LineItem item in LineItems)
      {
// One GOODS element per line item, in the order of LineItems.
xmlWriter.WriteStartElement("GOODS");
_xmlObj.WriteElementString("ID", "0");
_xmlObj.WriteElementString("W_NAME", item.Line_Item.ItemDescription);
_xmlObj.WriteElementString("UNIT_ID", "1");
// UNIT_TXT takes the goods Measure1 text that the Fill* methods store in UnitOfMeasure.
_xmlObj.WriteElementString("UNIT_TXT", item.Line_Item.UnitOfMeasure);
_xmlObj.WriteElementString("QUANTITY", item.Line_Item.InvoiceQuantity);
_xmlObj.WriteElementString("PRICE", item.Line_Item.InvoiceUnitNetPrice);
_xmlObj.WriteElementString("STATUS", "1");
// PRICE and AMOUNT are the net values. For pack lines the price is per pack, because Multiplier
// was applied, while QUANTITY counts packs.
_xmlObj.WriteElementString("AMOUNT", item.Line_Item.NetAmount);
_xmlObj.WriteElementString("BAR_CODE", item.Line_Item.EAN);
_xmlObj.WriteElementString("A_ID", "0");
// VAT_TYPE carries the value last assigned to TaxCategoryCode, which in the Fill* methods is the
// VAT group's Code.
_xmlObj.WriteElementString("VAT_TYPE", item.Line_Item.TaxCategoryCode);
xmlWriter.WriteEndElement();
      }
      // Closes GOODS_LIST, so the following elements are direct children of WAYBILL.
      xmlWriter.WriteEndElement();
      _xmlObj.WriteElementString("ID", "0");
_xmlObj.WriteElementString("TYPE", "3");
      // BUYER_TIN takes the buyer's Bulstat value, stored as CompanyRegistrationNumber, not the
      // TaxID.
      _xmlObj.WriteElementString("BUYER_TIN", Parties.Buyer.CompanyRegistrationNumber);
      _xmlObj.WriteElementString("CHEK_BUYER_TIN", "0");
      _xmlObj.WriteElementString("BUYER_NAME", Parties.Buyer.Name);
      _xmlObj.WriteElementString("START_ADDRESS", "");
      _xmlObj.WriteElementString("END_ADDRESS", "");
      _xmlObj.WriteElementString("DRIVER_TIN", "0");
      _xmlObj.WriteElementString("CHEK_DRIVER_TIN", "0");
      // DRIVER_NAME takes the delegation name, which FillInvoice reads from the Recipient column.
      _xmlObj.WriteElementString("DRIVER_NAME", Parties.Buyer.DelegationName);
      _xmlObj.WriteElementString("TRANSPORT_COAST", "0");
      _xmlObj.WriteElementString("RECEPTION_INFO", " ");
      _xmlObj.WriteElementString("RECEIVER_INFO", " ");
      _xmlObj.WriteElementString("DELIVERY_DATE", Header.DocumentDate);
      _xmlObj.WriteElementString("STATUS", "1");
      // SELER_UN_ID and S_USER_ID read Parties.ShipFrom, which neither FillInvoice nor
      // FillDespatchAdvice sets; they carry a value only if a caller fills ShipFrom.
      _xmlObj.WriteElementString("SELER_UN_ID", Parties.ShipFrom.ILN);
      _xmlObj.WriteElementString("PAR_ID", " ");
      // FULL_AMOUNT is net plus tax summed over all lines.
      _xmlObj.WriteElementString("FULL_AMOUNT", Summary.TotalGrossAmount);
      _xmlObj.WriteElementString("CAR_NUMBER", "123456");
      _xmlObj.WriteElementString("WAYBILL_NUMBER", Header.DocumentNumber);
      _xmlObj.WriteElementString("S_USER_ID", Parties.ShipFrom.TaxID);
      _xmlObj.WriteElementString("BEGIN_DATE", Header.DocumentDate);
      _xmlObj.WriteElementString("TRAN_COST_PAYER", "1");
      _xmlObj.WriteElementString("TRANS_ID", "1");
      _xmlObj.WriteElementString("TRANS_TXT", "     ");
      _xmlObj.WriteElementString("COMMENT", " ");
      // Closes the WAYBILL root.
      xmlWriter.WriteEndElement();
    }
    /// <summary>
    /// Holds one operation row so that its MatchesEAN method can serve as the predicate for
    /// LineItems.Find.
    /// </summary>
    class OperationRowMatch
    {
      public Telbebex.Operations.OperationData opData;

      /// <summary>
      /// A line matches when its EAN equals the good's Barcode1 exactly; Find returns the first
      /// matching line only.
      /// </summary>
      internal bool MatchesEAN(LineItem myItem)
      {
        return myItem.Line_Item.EAN == opData.Barcode1;
      }
    }
    /// <summary>
    /// Writes a Document-DespatchAdvice with header, optional transport, parties and a consignment
    /// holding one packing sequence of lines. Optional header and line fields are skipped when
    /// empty.
    /// </summary>
    private void WriteDespatchAdvice()
    {
      xmlWriter.WriteStartElement("Document-DespatchAdvice");
      xmlWriter.WriteStartElement("DespatchAdvice-Header");
      _xmlObj.WriteElementString("DespatchAdviceNumber", Header.DocumentNumber);
      _xmlObj.WriteElementString("DespatchAdviceDate", Header.DocumentDate);
      _xmlObj.WriteElementString("EstimatedDeliveryDate", Header.EstimatedDeliveryDate);
      _xmlObj.WriteElementString("BuyerOrderNumber", Header.BuyerOrderNumber);
      // These header fields use the skip-when-empty overload, so they are absent rather than empty
      // when unset.
      _xmlObj.WriteElementString("DespatchNumber", Header.DespatchNumber, true);
      _xmlObj.WriteElementString("DespatchDate", Header.DespatchDate, true);
      _xmlObj.WriteElementString("TotalAmountOfPallets", Header.TotalAmountOfPallets, true);
      _xmlObj.WriteElementString("TotalAmountOfPackages", Header.TotalAmountOfPackages, true);
      _xmlObj.WriteElementString("PromotionReference", Header.PromotionReference, true);
      xmlWriter.WriteEndElement();
      // The transport block exists only when TransportId has text.
      if (!string.IsNullOrEmpty(TransportId))
      {
        xmlWriter.WriteStartElement("DespatchAdvice-Transport");
        _xmlObj.WriteElementString("TransportId", TransportId);
        xmlWriter.WriteEndElement();
      }
      xmlWriter.WriteStartElement("DespatchAdvice-Parties");
      xmlWriter.WriteStartElement("Buyer");
      _xmlObj.WriteElementString("ILN", Parties.Buyer.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("Seller");
      _xmlObj.WriteElementString("ILN", Parties.Seller.ILN);
      _xmlObj.WriteElementString("CodeByBuyer", Parties.Seller.CodeByBuyer);
      _xmlObj.WriteElementString("VeterinaryNumber", Parties.Seller.VeterinaryNumber, true);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("DeliveryPoint");
      _xmlObj.WriteElementString("ILN", Parties.DeliveryPoint.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("UltimateConsignee");
      // An empty consignee ILN is filled with the buyer's, and this change stays in Parties after
      // writing.
      if (string.IsNullOrEmpty(Parties.UltimateConsignee.ILN))
        Parties.UltimateConsignee.ILN = Parties.Buyer.ILN;
      _xmlObj.WriteElementString("ILN", Parties.UltimateConsignee.ILN, true);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
      // Lines sit inside Packing-Sequence, which ParseNode also recognises on import.
      xmlWriter.WriteStartElement("DespatchAdvice-Consignment");
      xmlWriter.WriteStartElement("Packing-Sequence");
      foreach (LineItem item in LineItems)
      {
        xmlWriter.WriteStartElement("Line");
        xmlWriter.WriteStartElement("Line-Item");
        _xmlObj.WriteElementString("LineNumber", item.Line_Item.LineNumber);
        _xmlObj.WriteElementString("EAN", item.Line_Item.EAN);
        _xmlObj.WriteElementString("BuyerItemCode", item.Line_Item.BuyerItemCode, true);
        _xmlObj.WriteElementString("SupplierItemCode", item.Line_Item.SupplierItemCode, true);
        _xmlObj.WriteElementString("QuantityDespatched", item.Line_Item.QuantityDespatched);
        _xmlObj.WriteElementString("OrderedQuantity", item.Line_Item.OrderedQuantity);
        _xmlObj.WriteElementString("UnitOfMeasure", item.Line_Item.UnitOfMeasure, true);
        _xmlObj.WriteElementString("UnitPackSize", item.Line_Item.UnitPackSize, true);
        _xmlObj.WriteElementString("ItemDescription", item.Line_Item.ItemDescription, true);
        _xmlObj.WriteElementString("ItemType", item.Line_Item.ItemType);
        _xmlObj.WriteElementString("PackageType", item.Line_Item.PackageType);
        _xmlObj.WriteElementString("LotNumber", item.Line_Item.LotNumber, true);
        _xmlObj.WriteElementString("ExpiryDate", item.Line_Item.ExpiryDate, true);
        _xmlObj.WriteElementString("ExpectedDeliveryDate", item.Line_Item.ExpectedDeliveryDate, true);
        _xmlObj.WriteElementString("ExpectedDeliveryTime", item.Line_Item.ExpectedDeliveryTime, true);
        xmlWriter.WriteEndElement();
        // A Line-Order block is added only for lines that carry a buyer order number in
        // Line_Order.
        if (!string.IsNullOrEmpty(item.Line_Order.BuyerOrderNumber))
        {
          xmlWriter.WriteStartElement("Line-Order");
          _xmlObj.WriteElementString("BuyerOrderNumber", item.Line_Order.BuyerOrderNumber);
          xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteEndElement();
      }
      // Closes Packing-Sequence, DespatchAdvice-Consignment and the root element, in that order.
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
    }

    /// <summary>
    /// Writes a Document-ReceivingAdvice with header, parties, lines and summary from the current
    /// fields. Only UnitOfMeasure is skipped when empty.
    /// </summary>
    private void WriteReceivingAdvice()
    {
      xmlWriter.WriteStartElement("Document-ReceivingAdvice");
      xmlWriter.WriteStartElement("ReceivingAdvice-Header");
      _xmlObj.WriteElementString("ReceivingAdviceNumber", Header.DocumentNumber);
      _xmlObj.WriteElementString("ReceivingAdviceDate", Header.DocumentDate);
      _xmlObj.WriteElementString("GoodsReceiptDate", Header.GoodsReceiptDate);
      _xmlObj.WriteElementString("GoodsReceiptTime", Header.GoodsReceiptTime);
      _xmlObj.WriteElementString("BuyerOrderNumber", Header.BuyerOrderNumber);
      _xmlObj.WriteElementString("DespatchNumber", Header.DespatchNumber);
      _xmlObj.WriteElementString("DespatchAdviceNumber", Header.DespatchAdviceNumber);
      _xmlObj.WriteElementString("DocumentFunctionCode", Header.DocumentFunctionCode);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("ReceivingAdvice-Parties");
      xmlWriter.WriteStartElement("Buyer");
      _xmlObj.WriteElementString("ILN", Parties.Buyer.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("Seller");
      _xmlObj.WriteElementString("ILN", Parties.Seller.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("DeliveryPoint");
      _xmlObj.WriteElementString("ILN", Parties.DeliveryPoint.ILN);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("ReceivingAdvice-Lines");
      foreach (LineItem item in LineItems)
      {
        xmlWriter.WriteStartElement("Line");
        xmlWriter.WriteStartElement("Line-Item");
        _xmlObj.WriteElementString("LineNumber", item.Line_Item.LineNumber);
        _xmlObj.WriteElementString("EAN", item.Line_Item.EAN);
        _xmlObj.WriteElementString("BuyerItemCode", item.Line_Item.BuyerItemCode);
        _xmlObj.WriteElementString("SupplierItemCode", item.Line_Item.SupplierItemCode);
        // The element name is written exactly as spelled here, so anything reading this output
        // must use that spelling.
        _xmlObj.WriteElementString("DelivereyQuantity", item.Line_Item.DeliveredQuantity);
        _xmlObj.WriteElementString("AcceptedQuantity", item.Line_Item.AcceptedQuantity);
        //for ReceivingAdvice
        _xmlObj.WriteElementString("QuantityReceived", item.Line_Item.QuantityReceived);
        _xmlObj.WriteElementString("QuantityVariance", item.Line_Item.QuantityVariance);
        _xmlObj.WriteElementString("UnitOfMeasure", item.Line_Item.UnitOfMeasure, true);
        _xmlObj.WriteElementString("ItemType", item.Line_Item.ItemType);
        _xmlObj.WriteElementString("PackageType", item.Line_Item.PackageType);
        // The buyer order number comes from Line_Item, not Line_Order; on import, only a
        // BuyerOrderNumber inside Line-Item fills this field.
        _xmlObj.WriteElementString("BuyerOrderNumber", item.Line_Item.BuyerOrderNumber);
        _xmlObj.WriteElementString("UnitNetPrice", item.Line_Item.UnitNetPrice);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
      }
      xmlWriter.WriteEndElement();
      xmlWriter.WriteStartElement("ReceivingAdvice-Summary");
      _xmlObj.WriteElementString("TotalLines", Summary.TotalLines);
      _xmlObj.WriteElementString("TotalGoodsReceiptAmount", Summary.TotalGoodsReceiptAmount);
      xmlWriter.WriteEndElement();
      xmlWriter.WriteEndElement();
    }
    #endregion
    #region BaseEDIClass
    /// <summary>
    /// Recreated for each WriteDocumentToXml call so it always wraps the writer that is currently
    /// open.
    /// </summary>
    private xmlObj _xmlObj;
    #endregion
    #region Document Import
    /// <summary>
    /// Parses one file into this document. Any load or parse error is logged and not rethrown, so
    /// the caller may be left with a partly filled document.
    /// </summary>
    public void LoadXML(string dataFile)
    {
      processingFile = dataFile;
      XmlDocument xmlDoc = new XmlDocument();
      // With no resolver, external DTDs and entities referenced by the file are not fetched.
      xmlDoc.XmlResolver = null;
      try
      {
        xmlDoc.Load(dataFile);
        foreach (XmlNode node in xmlDoc.ChildNodes)
        {
          // Only top-level nodes whose names contain "Document", such as Document-Order, are
          // parsed; the XML declaration and comments are skipped.
          if (node.Name.Contains("Document")) Import(node);
        }
      }
      catch (Exception e)
      {

        JalreTia.Managers.Logger.RegisterMessage(this, e);
      }
      xmlDoc = null;
    }
    /// <summary>
    /// Public entry for parsing a node that is already in memory; it does the same as LoadXML after
    /// loading.
    /// </summary>
    public void Import(XmlNode xmlNode)
    {
      ParseNode(xmlNode);
    }
    /// <summary>
    /// Fills the fields from one Document-* element. Each child section is handled by name, unknown
    /// sections and elements are ignored, and a repeated element overwrites the earlier value.
    /// </summary>
    private void ParseNode(XmlNode xmlNode)
    {
      // For example, "Document-DespatchAdvice" gives "DespatchAdvice", the value CreateOperation
      // switches on.
      mainDocType = xmlNode.Name.Replace("Document-", "");
      #region Reading elements
      // Each section has its own try, so a failure in one section is logged and the remaining
      // sections are still read.
      foreach (XmlNode node1 in xmlNode.ChildNodes)
      {
        try
        {
          #region Header
          switch (node1.Name)
          {
            case "Order-Header":
            case "Invoice-Header":
            case "DespatchAdvice-Header":
            case "ReceivingAdvice-Header":
              foreach (XmlNode node2 in node1.ChildNodes)
              {
                switch (node2.Name)
                {
                  case "OrderNumber":
                  case "InvoiceNumber":
                  case "ReceivingAdviceNumber":
                    Header.DocumentNumber= node2.InnerText;
                    break;
                  // Inside Invoice-Header this element is the referenced despatch advice and does
                  // not replace the document number; the inner break leaves the switch. In any
                  // other header it is the document's own number.
                  case "DespatchAdviceNumber":
                    if (node1.Name == "Invoice-Header")
                    {
                      Header.DespatchAdviceNumber = node2.InnerText;
                      break;
                    }
                    Header.DocumentNumber = node2.InnerText;
                    break;
                  case "OrderDate":
                  case "InvoiceDate":
                  case "DespatchAdviceDate":
                  case "ReceivingAdviceDate":
                    Header.DocumentDate = node2.InnerText;
                    break;

                  case "ExpectedDeliveryDate":
                    Header.ExpectedDeliveryDate = node2.InnerText;
                    break;
                  case "EstimatedDeliveryDate":
                    Header.EstimatedDeliveryDate = node2.InnerText;
                    break;
                  case "GoodsReceiptDate":
                    Header.GoodsReceiptDate = node2.InnerText;
                    break;
                  case "ExpectedDeliveryTime":
                    Header.ExpectedDeliveryTime = node2.InnerText;
                    break;
                  case "GoodsReceiptTime":
                    Header.GoodsReceiptTime = node2.InnerText;
                    break;
                  case "BuyerOrderNumber":
                    Header.BuyerOrderNumber = node2.InnerText;
                    break;
                  case "BuyerOrderDate":
                    Header.BuyerOrderDate = node2.InnerText;
                    break;
                  case "DespatchNumber":
                    Header.DespatchNumber = node2.InnerText;
                    break;
                  case "DespatchDate":
                    Header.DespatchDate = node2.InnerText;
                    break;
                  case "TotalAmountOfPallets":
                    Header.TotalAmountOfPallets= node2.InnerText;
                    break;
                  case "TotalAmountOfPackages":
                    Header.TotalAmountOfPackages = node2.InnerText;
                    break;
                  case "PromotionReference":
                    Header.PromotionReference = node2.InnerText;
                    break;
                  case "DocumentFunctionCode":
                    Header.DocumentFunctionCode = node2.InnerText;
                    break;
                  case "Remarks":
                    Header.Remarks = node2.InnerText;
                    break;

                  //INVOICE HEADER FIELDS
                  case "InvoiceCurrency":
                    Header.InvoiceCurrency= node2.InnerText;
                    break;
                  case "SalesDate":
                    Header.SalesDate = node2.InnerText;
                    break;
                  case "InvoicePaymentDueDate":
                    Header.InvoicePaymentDueDate = node2.InnerText;
                    break;
                  case "InvoicePaymentTerms":
                    Header.InvoicePaymentTerms = node2.InnerText;
                    break;
                  case "InvoicePaymentType":
                    Header.InvoicePaymentType = node2.InnerText;
                    break;
                  // The nested Order group fills Header.Order, separate from the BuyerOrderNumber
                  // and BuyerOrderDate directly under the header.
                  case "Order":
                    foreach (XmlNode node3 in node2.ChildNodes)
                    {
                      switch (node3.Name)
                      {
                        case "BuyerOrderDate":
                          Header.Order.BuyerOrderDate = node3.InnerText;
                          break;
                        case "BuyerOrderNumber":
                          Header.Order.BuyerOrderNumber = node3.InnerText;
                          break;
                      }
                    }
                    break;
                  // Each child of Payment becomes one PaymentTerms entry, even a child with no
                  // recognised elements.
                  case "Payment":
                    foreach (XmlNode node3 in node2.ChildNodes)
                    {
                      PaymentTerms payment = new PaymentTerms();
                      foreach (XmlNode node4 in node3.ChildNodes)
                      {
                        switch (node4.Name)
                        {
                          case "PaymentTermsType":
                            payment.PaymentTermsType = node4.InnerText;
                            break;
                          case "Percentage":
                            payment.Percentage = node4.InnerText;
                            break;
                        }
                      }
                      Header.Payment.Add(payment);
                    }
                    break;
                  case "Delivery":
                    foreach (XmlNode node3 in node2.ChildNodes)
                    {
                      switch (node3.Name)
                      {
                        case "DeliveryLocationNumber":
                          Header.Delivery.DeliveryLocationNumber = node3.InnerText;
                          break;
                        case "DeliveryDate":
                          Header.Delivery.DeliveryDate = node3.InnerText;
                          break;
                        case "DespatchAdviceNumber":
                          Header.Delivery.DespatchAdviceNumber= node3.InnerText;
                          break;
                        case "DespatchAdviceDate":
                          Header.Delivery.DespatchAdviceDate = node3.InnerText;
                          break;
                        case "ReceivingAdviceNumber":
                          Header.Delivery.ReceivingAdviceNumber= node3.InnerText;
                          break;
                        case "ReceivingAdviceDate":
                          Header.Delivery.ReceivingAdviceDate = node3.InnerText;
                          break;
                      }
                    }
                    break;

                }
              }
              break;
            #endregion
            #region Parties
            case "Order-Parties":
            case "Invoice-Parties":
            case "DespatchAdvice-Parties":
            case "ReceivingAdvice-Parties":
              foreach (XmlNode node2 in node1.ChildNodes)
              {
                // A new Party is built for every child element, e.g. Buyer or Seller, and starts
                // with all fields null.
                Party party = new Party();
                foreach (XmlNode node3 in node2.ChildNodes)
                {
                  switch (node3.Name)
                  {
                    case "ILN":
                      party.ILN = node3.InnerText;
                      break;
                    case "TaxID":
                      party.TaxID = node3.InnerText;
                      break;
                    case "AccountNumber":
                      party.AccountNumber = node3.InnerText;
                      break;
                    case "CompanyRegistrationNumber":
                      party.CompanyRegistrationNumber = node3.InnerText;
                      break;
                    case "CodeByBuyer":
                      party.CodeByBuyer = node3.InnerText;
                      break;
                    case "Name":
                      party.Name = node3.InnerText;
                      break;
                    case "StreetAndNumber":
                      party.StreetAndNumber = node3.InnerText;
                      break;
                    case "CityName":
                      party.CityName = node3.InnerText;
                      break;
                    case "PostalCode":
                      party.PostalCode = node3.InnerText;
                      break;
                    case "Country":
                      party.Country = node3.InnerText;
                      break;
                    case "AccountingContact":
                      party.AccountingContact = node3.InnerText;
                      break;
                    case "BankName":
                      party.BankName = node3.InnerText;
                      break;
                  }
                }
                try
                {
                  // Stores the party in the _Parties field whose name equals the element name,
                  // case-sensitively. An unknown name makes GetField return null, and the
                  // resulting exception is logged before the loop moves on to the next party.
                  Parties.GetType().GetField(node2.Name).SetValue(Parties, party);
                }
                catch (Exception ex)
                {

                  JalreTia.Managers.Logger.RegisterMessage(this, ex.Message);
                }
              }
              break;
            #endregion
            #region Lines
            case "Order-Lines":
            case "Invoice-Lines":
            case "DespatchAdvice-Lines":
            case "DespatchAdvice-Consignment":
            case "ReceivingAdvice-Lines":
              // Lines may appear directly as Line elements or wrapped in Packing-Sequence, which
              // is how despatch consignments arrive.
              foreach (XmlNode node2 in node1.ChildNodes)
              {
                switch (node2.Name)
                {
                  case "Line":
                    ParseLineItem(node2);
                    break;
                  case "Packing-Sequence":
                    foreach (XmlNode node3 in node2.ChildNodes)
                    {
                      if (node3.Name == "Line")
                        ParseLineItem(node3);
                    }
                    break;
                }
              }
              break;
            #endregion
            #region Summary
            case "Order-Summary":
            case "Invoice-Summary":
            case "DespatchAdvice-Summary":
            case "ReceivingAdvice-Summary":
              // Summary values are taken verbatim as text; they are not checked against the parsed
              // lines.
              foreach (XmlNode node2 in node1.ChildNodes)
              {
                switch (node2.Name)
                {
                  case "TotalLines":
                    Summary.TotalLines = node2.InnerText;
                    break;
                  case "TotalOrderedAmount":
                    Summary.TotalOrderedAmount = node2.InnerText;
                    break;
                  case "TotalNetAmount":
                    Summary.TotalNetAmount = node2.InnerText;
                    break;
                  case "TotalTaxableBasis":
                    Summary.TotalTaxableBasis = node2.InnerText;
                    break;
                  case "TotalTaxAmount":
                    Summary.TotalTaxAmount= node2.InnerText;
                    break;
                  case "TotalGrossAmount":
                    Summary.TotalGrossAmount = node2.InnerText;
                    break;
                  case "TotalDiscountAmount":
                    Summary.TotalDiscountAmount = node2.InnerText;
                    break;
                  case "TotalGoodsReceiptAmount":
                    Summary.TotalGoodsReceiptAmount = node2.InnerText;
                    break;
                  // Parsed tax lines are appended to whatever Tax_Summary already holds.
                  case "Tax_Summary":
                    foreach (XmlNode node3 in node2.ChildNodes)
                    {
                      if (node3.Name == "Tax-Summary-Line")
                      {
                        Tax_Summary_Line taxLine = new Tax_Summary_Line();
                        foreach (XmlNode node4 in node3.ChildNodes)
                        {
                          switch (node4.Name)
                          {
                            case "TaxRate":
                              taxLine.TaxRate = node4.InnerText;
                              break;
                            case "TaxCategoryCode":
                              taxLine.TaxCategoryCode = node4.InnerText;
                              break;
                            case "TaxAmount":
                              taxLine.TaxAmount = node4.InnerText;
                              break;
                            case "TaxableAmount":
                              taxLine.TaxableAmount = node4.InnerText;
                              break;
                            case "GrossAmount":
                              taxLine.GrossAmount = node4.InnerText;
                              break;
                          }
                        }
                        Summary.Tax_Summary.Add(taxLine);
                      }
                    }
                    break;
                }
              }
              break;
            #endregion
            default: break;
          }
        }
        catch (Exception ex)
        {
          // Logs and moves on to the next top-level section.
          JalreTia.Managers.Logger.RegisterMessage(this, ex);
          continue;
        }
      }
      #endregion
    }
    /// <summary>
    /// Builds one LineItem from a Line element and appends it to LineItems in document order. If an
    /// exception occurs, the line is logged and not added.
    /// </summary>
    private void ParseLineItem(XmlNode node1)
    {
      #region Initialization
      LineItem lineItem = new LineItem();
      #endregion
      try
      {
        // Handles Line-Item, Line-Order, Line-Delivery, Line-Allowance and Line-Charge; other
        // children are ignored.
        foreach (XmlNode node2 in node1.ChildNodes)
        {
          #region Parsing Reading
          switch (node2.Name)
          {
            case "Line-Item":
              foreach (XmlNode node3 in node2.ChildNodes)
              {
                switch (node3.Name)
                {
                  case "LineNumber":
                    lineItem.Line_Item.LineNumber = node3.InnerText;
                    break;
                  case "EAN":
                    lineItem.Line_Item.EAN = node3.InnerText;
                    break;
                  case "BuyerItemCode":
                    lineItem.Line_Item.BuyerItemCode = node3.InnerText;
                    break;
                  case "SupplierItemCode":
                    lineItem.Line_Item.SupplierItemCode = node3.InnerText;
                    break;
                  case "ItemDescription":
                    lineItem.Line_Item.ItemDescription = node3.InnerText;
                    break;
                  case "ItemType":
                    lineItem.Line_Item.ItemType= node3.InnerText;
                    break;
                  case "PackageType":
                    lineItem.Line_Item.PackageType= node3.InnerText;
                    break;
                  //for Order,Invoice:
                  case "OrderedQuantity":
                    lineItem.Line_Item.OrderedQuantity = node3.InnerText;
                    break;
                  case "InvoiceQuantity":
                    lineItem.Line_Item.InvoiceQuantity = node3.InnerText;
                    break;
                  //for Order:
                  case "OrderedUnitPacksize":
                    lineItem.Line_Item.OrderedUnitPacksize = node3.InnerText;
                    break;
                  //for Invoice:
                  case "InvoiceUnitPacksize":
                    lineItem.Line_Item.InvoiceUnitPacksize = node3.InnerText;
                    break;
                  case "UnitOfMeasure":
                    lineItem.Line_Item.UnitOfMeasure = node3.InnerText;
                    break;
                  //for DespatchAdvice:
                  case "UnitPackSize":
                    lineItem.Line_Item.UnitPackSize = node3.InnerText;
                    break;
                  case "OrderedUnitNetPrice":
                    lineItem.Line_Item.OrderedUnitNetPrice = node3.InnerText;
                    break;
                  case "InvoiceUnitNetPrice":
                    lineItem.Line_Item.InvoiceUnitNetPrice = node3.InnerText;
                    break;
                  //Allowances and Charges
                  case "InvoiceUnitGrossPrice":
                    lineItem.Line_Item.InvoiceUnitGrossPrice = node3.InnerText;
                    break;
                  //Item taxation
                  case "TaxRate":
                    lineItem.Line_Item.TaxRate = node3.InnerText;
                    break;
                  case "TaxCategoryCode":
                    lineItem.Line_Item.TaxCategoryCode = node3.InnerText;
                    break;
                  case "TaxAmount":
                    lineItem.Line_Item.TaxAmount = node3.InnerText;
                    break;
                  //Item Values
                  case "NetAmount":
                    lineItem.Line_Item.NetAmount = node3.InnerText;
                    break;
                  case "GrossAmount":
                    lineItem.Line_Item.GrossAmount = node3.InnerText;
                    break;

                  case "PromotionReference":
                    lineItem.Line_Item.PromotionReference = node3.InnerText;
                    break;
                  case "ExpectedDeliveryDate":
                    lineItem.Line_Item.ExpectedDeliveryDate = node3.InnerText;
                    break;
                  case "ExpectedDeliveryTime":
                    lineItem.Line_Item.ExpectedDeliveryTime = node3.InnerText;
                    break;
                  // for DespatchAdvice
                  //from group line order = buyer_order
                  case "BuyerOrderNumber":
                    // A BuyerOrderNumber inside Line-Item goes to Line_Item, while one inside
                    // Line-Order goes to Line_Order; the two are separate fields.
                    lineItem.Line_Item.BuyerOrderNumber = node3.InnerText;
                    break;

                  //for DespatchAdvice, ReceivingAdvice#
                  case "DeliveredQuantity":
                    lineItem.Line_Item.DeliveredQuantity = node3.InnerText;
                    break;
                  case "AcceptedQuantity":
                    lineItem.Line_Item.AcceptedQuantity = node3.InnerText;
                    break;

                  //for ReceivingAdvice
                  case "QuantityReceived":
                    lineItem.Line_Item.QuantityReceived = node3.InnerText;
                    break;
                  case "QuantityVariance":
                    lineItem.Line_Item.QuantityVariance = node3.InnerText;
                    break;
                  case "QuantityDespatched":
                    lineItem.Line_Item.QuantityDespatched = node3.InnerText;
                    break;
                  case "LotNumber":
                    lineItem.Line_Item.LotNumber = node3.InnerText;
                    break;
                  case "ExpiryDate":
                    lineItem.Line_Item.ExpiryDate = node3.InnerText;
                    break;
                }
              }
              break;
            // WriteDespatchAdvice reads the buyer order number from this group.
            case "Line-Order":
              foreach (XmlNode node3 in node2.ChildNodes)
              {
                switch (node3.Name)
                {
                  case "BuyerOrderDate":
                    lineItem.Line_Order.BuyerOrderDate = node3.InnerText;
                    break;
                  case "BuyerOrderNumber":
                    lineItem.Line_Order.BuyerOrderNumber = node3.InnerText;
                    break;
                }
              }
              break;
            case "Line-Delivery":
              foreach (XmlNode node3 in node2.ChildNodes)
              {
                switch (node3.Name)
                {
                  case "DespatchAdviceNumber":
                    lineItem.Line_Delivery.DespatchAdviceNumber = node3.InnerText;
                    break;
                  case "DespatchAdviceDate":
                    lineItem.Line_Delivery.DespatchAdviceDate = node3.InnerText;
                    break;
                  case "ReceivingAdviceNumber":
                    lineItem.Line_Delivery.ReceivingAdviceNumber = node3.InnerText;
                    break;
                  case "ReceivingAdviceDate":
                    lineItem.Line_Delivery.ReceivingAdviceDate = node3.InnerText;
                    break;
                }
              }
              break;
            case "Line-Allowance":
              foreach (XmlNode node3 in node2.ChildNodes)
              {
                switch (node3.Name)
                {
                  case "Percentage":
                    lineItem.Line_Allowance.Percentage = node3.InnerText;
                    break;
                  case "AllowanceAmount":
                    lineItem.Line_Allowance.AllowanceAmount = node3.InnerText;
                    break;
                  case "OriginalAmount":
                    lineItem.Line_Allowance.OriginalAmount = node3.InnerText;
                    break;
                }
              }
              break;
            case "Line-Charge":
              foreach (XmlNode node3 in node2.ChildNodes)
              {
                switch (node3.Name)
                {
                  case "Percentage":
                    lineItem.Line_Charge.Percentage = node3.InnerText;
                    break;
                  case "ChargeAmount":
                    lineItem.Line_Charge.ChargeAmount = node3.InnerText;
                    break;
                  case "OriginalAmount":
                    lineItem.Line_Charge.OriginalAmount = node3.InnerText;
                    break;
                }
              }
              break;
          }
          #endregion
        }
        // Added only after every child has been read, so a line that failed part-way is not added.
        LineItems.Add(lineItem);
      }
      catch (Exception ex)
      {
        JalreTia.Managers.Logger.RegisterMessage(this, ex.Message);
      }
    }
    #endregion
    #region Creating operations 
    /// <summary>
    /// Acts on mainDocType as set by parsing; call after LoadXML. Any other type does nothing.
    /// </summary>
    public void CreateOperation()
    {
      switch (mainDocType)
      {
        case "Order":
          CreateOrder();
          break;
        case "Invoice":
          CreateInvoice();
          break;
        case "DespatchAdvice":
          CreateDespatchAdvice();
          break;
        case "ReceivingAdvice":
          CreateReceivingAdvice();
          break;
        default:
          break;
      }
    }
    /// <summary>
    /// Turns an imported order into an order operation. It returns early when the partner or object
    /// cannot be uniquely found, or when an order with the same note already exists.
    /// </summary>
    private void CreateOrder()
    {

      // Records the operation type this import produces.
      mainOperationType= JalreTia.MIOperation.otPurchaseReq;
      // Looks for a partner whose Code is the delivery point ILN and whose CardNumber is the buyer
      // ILN. If one exists, the delivery point becomes the partner; otherwise the buyer does.
      long alternativePatnerID = GetAlternativePartnerID(Parties.DeliveryPoint.ILN,Parties.Buyer.ILN);
      if (alternativePatnerID > 1)
      {
        if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(Parties.DeliveryPoint.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
          return;
      }
      else
      {
        if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(Parties.Buyer.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
          return;
      
      }
      // The seller ILN selects the object. GetObjectID falls back to ServerObject when no object
      // has that code.
      if (JalreTia.GlobalData.WHPro.objects.Find(GetObjectID(Parties.Seller.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
        return;
      // For example, partner ID 57 and document number "A12" give "ORDER0057A12". IDs of 10000 or
      // more simply use more digits.
      string orderID = "ORDER" + JalreTia.GlobalData.WHPro.partners.Partner.ID.ToString("0000") + Header.DocumentNumber;
      // A stored order whose note equals this ID stops the import, so re-importing the same file
      // creates nothing.
      if (OrderExist(orderID)) return;
      _orderOperation = new JalreTia.Operations.OrderOperation(JalreTia.GlobalData.WHPro);
      _orderOperation.Init(JalreTia.GlobalData.WHPro.partners.Partner, JalreTia.GlobalData.WHPro.objects.Object);
      // The operation date is the expected delivery date when present, otherwise the order date.
      _orderOperation.baseOperation.DocDate = DateTime.Parse(string.IsNullOrEmpty(Header.ExpectedDeliveryDate) ? Header.DocumentDate : Header.ExpectedDeliveryDate);
      _orderOperation.baseOperation.DocNote = orderID;
      foreach (LineItem l in LineItems)
      {
        // An unknown or empty EAN gives good ID 1. For that good, the order's own unit price is
        // used when given; other goods take the price from GetPriceOut.
        int goodID = GetGoodID(l.Line_Item.EAN);
        JalreTia.GlobalData.WHPro.goods.Find(goodID);
        double price = JalreTia.GlobalData.WHPro.GetPriceOut(JalreTia.GlobalData.WHPro.goods.Good);
        if (goodID == 1)
        {
          price = string.IsNullOrEmpty(l.Line_Item.OrderedUnitNetPrice) ? JalreTia.GlobalData.WHPro.GetPriceOut(JalreTia.GlobalData.WHPro.goods.Good) : Convert.ToDouble(l.Line_Item.OrderedUnitNetPrice);
        }
        double qtty = Convert.ToDouble(l.Line_Item.OrderedQuantity);
        // For TU packages the quantity is multiplied by the pack size given on the line, or by the
        // goods Ratio when none is given. For example, 5 ordered with a pack size of 12 gives 60.
        if (l.Line_Item.PackageType == "TU")
        {
          if (string.IsNullOrEmpty(l.Line_Item.OrderedUnitPacksize))
          {
            qtty = Convert.ToDouble(l.Line_Item.OrderedQuantity)*JalreTia.GlobalData.WHPro.goods.Good.Ratio;
          }
          else
          {
            qtty = Convert.ToDouble(l.Line_Item.OrderedQuantity) * Convert.ToDouble(l.Line_Item.OrderedUnitPacksize);
          }
        }
        else
        {
          // For any other package type, a client partner still has the quantity multiplied by the
          // goods Ratio.
          if (JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptClient)
          {
            qtty = Convert.ToDouble(l.Line_Item.OrderedQuantity) * JalreTia.GlobalData.WHPro.goods.Good.Ratio;
          }
        }
        _orderOperation.AddByID(goodID, qtty, price);
      }
      // The copy is named after the order ID; it is written only when the resulting path stays
      // inside XmlDatabaseFolder.
      string orderFile = XmlDatabaseFolder + "\\" + orderID + ".xml";
      // If the path falls outside the folder the method returns here, before Save, so no order is
      // stored either.
      if (!IsInsideFolder(XmlDatabaseFolder, orderFile))
        return;
      // Overwrites any earlier copy with the same name.
      File.Copy(processingFile, orderFile, true);
      // Saving happens after the file copy. On success, the rows with OperType 19 and this
      // operation's DocNumber get LotID 1 and a blank Lot. On failure, a message box shows the
      // column that was reported invalid.
      if (_orderOperation.Save())
      {
        JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Operations SET LotID = 1, Lot = ' ' WHERE OperType = 19 AND Acct = " + _orderOperation.DocNumber.ToString());
      }
      else if (_orderOperation.InvalidData.HasValue) MessageBox.Show(_orderOperation.InvalidData.Value.ColumnName);
    }
    /// <summary>
    /// Inserts a documents row for an imported invoice, linked to the first operation whose Note
    /// equals the referenced despatch advice number. When there is no such operation, both link
    /// values are 0.
    /// </summary>
    private void CreateInvoice()
    {
      long operOperType = 0, operAcct = 0;
      DataSet DS = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, OperType FROM operations WHERE Note = ?", new object[] { Header.Delivery.DespatchAdviceNumber ?? string.Empty });
      if (DS.Tables[0].Rows.Count > 0)
      {
        // The two variable names are the reverse of the columns they read, but each value is
        // inserted back into the column of the same name it came from.
        operOperType = Convert.ToInt32(DS.Tables[0].Rows[0]["Acct"]);
        operAcct = Convert.ToInt32(DS.Tables[0].Rows[0]["OperType"]);
      }
      // The prefix is added to the header field itself, e.g. "123" becomes "IN123"; a second call
      // on the same object would add it again.
      Header.DocumentNumber = "IN"+ Header.DocumentNumber;
      // Convert.ToDateTime throws when the header has no parseable document date. In that case no
      // row is inserted and the exception reaches the caller.
      JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO documents(Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, ExternalInvoiceDate, ExternalInvoiceNumber, PaymentType, Recipient, EGN, Provider, TaxDate, Reason, Description, Place) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
        operOperType, Header.DocumentNumber, operAcct, DateTime.Now, 0, Convert.ToDateTime(Header.DocumentDate), Header.DocumentNumber, 1, Parties.Invoicee.Name, " ", Parties.Seller.Name, Convert.ToDateTime(Header.DocumentDate), Header.Remarks, " ", Header.Delivery.DeliveryLocationNumber
      );
    }
    /// <summary>
    /// Turns an imported despatch advice into a sale operation, unless one with the note
    /// "DespatchAdvice " + number already exists or the partner or object cannot be uniquely found.
    /// </summary>
    private void CreateDespatchAdvice()
    {
      // The duplicate check depends on the same note text that is written into DocNote below.
      if (SaleExist(Header.DocumentNumber)) return;
      if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(Parties.Buyer.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
        return;
      if (JalreTia.GlobalData.WHPro.objects.Find(GetObjectID(Parties.Seller.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
        return;
      _saleOperation = new JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro);
      _saleOperation.Init(JalreTia.GlobalData.WHPro.partners.Partner, JalreTia.GlobalData.WHPro.objects.Object);
      _saleOperation.baseOperation.DocDate = DateTime.Parse(Header.DocumentDate);
      _saleOperation.baseOperation.DocNote = "DespatchAdvice " + Header.DocumentNumber;
      foreach(LineItem item in LineItems)
      {
        int goodID = GetGoodID(item.Line_Item.EAN);
        double qtty = 0.0;
        // Because of short-circuit evaluation, UnitPackSize is only parsed for TU lines, and an
        // empty pack size reads as 0. For example, 4 despatched with pack size 6 gives 24, while
        // pack size 1 keeps 4.
        if (item.Line_Item.PackageType == "TU" && Convert.ToDouble(item.Line_Item.UnitPackSize) > 1)
        {
          qtty = Convert.ToDouble(item.Line_Item.QuantityDespatched) * Convert.ToDouble(item.Line_Item.UnitPackSize);
        }
        else
        {
          qtty = Convert.ToDouble(item.Line_Item.QuantityDespatched);
        }
        // Goods are added without a price; any good whose EAN is unknown is added as ID 1.
        _saleOperation.AddByID(goodID, qtty);
      }
      // On failure, a message box shows the column reported invalid; nothing is retried.
      if (_saleOperation.Save())
        return;
      else if (_saleOperation.InvalidData.HasValue) MessageBox.Show(_saleOperation.InvalidData.Value.ColumnName);
    }
    /// <summary>
    /// Applies an imported receiving advice to the earlier sale whose note contains the partner ID
    /// and buyer order number. It updates the row quantities, then marks the note and keeps a copy
    /// of the file.
    /// </summary>
    private void CreateReceivingAdvice()
    {
      // Chooses the partner the same way as CreateOrder, with the delivery point first and the
      // buyer second.
      long alternativePatnerID = GetAlternativePartnerID(Parties.DeliveryPoint.ILN, Parties.Buyer.ILN);
      if (alternativePatnerID > 1)
      {
        if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(Parties.DeliveryPoint.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
          return;
      }
      else
      {
        if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(Parties.Buyer.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
          return;

      }
      // Operations with OperType 2 whose note contains the 4-digit partner ID followed by the
      // buyer order number. Notes already containing RECADV or NVOICE are excluded, so an advice
      // is not applied twice.
      DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT [Note], OperType, Acct FROM operations WHERE OperType = 2 AND Note LIKE ? AND Note NOT LIKE '%RECADV%' AND Note NOT LIKE '%NVOICE%'", new object[] { "%" + JalreTia.GlobalData.WHPro.partners.Partner.ID.ToString("0000") + Header.BuyerOrderNumber + "%" }).Tables[0];
      // No matching sale means nothing is changed and no file is copied.
      if (dt.Rows.Count < 1)
        return;
      // When several notes match, only the first returned row is used.
      DataRow dr = dt.Rows[0];
      _saleOperation = new JalreTia.Operations.SaleOperation(JalreTia.GlobalData.WHPro);
      _saleOperation.baseOperation.LoadOperationFromDatabase(Convert.ToInt32(dr["Acct"]));
      //ORDERED OPER ROW
      bool modified = false;
      // Walks every row of the loaded sale and writes each one back through ModifyOperationRow,
      // changed or not.
      for (int i = 0; i < _saleOperation.RowCount;i++ )
      {
        OperationRowMatch varrow = new OperationRowMatch();
        // Also positions the goods cursor on the row's good for the Ratio checks below.
        varrow.opData = _saleOperation.baseOperation.GetOperationRow(i);
        JalreTia.GlobalData.WHPro.goods.Find(varrow.opData.GoodID);
        // Finds the first imported line whose EAN equals the row good's Barcode1; rows without a
        // match keep their quantity.
        LineItem myItem = LineItems.Find(varrow.MatchesEAN);
        if (myItem != null)
        {
          // The received quantity is applied first and the accepted quantity second, so when both
          // are present the accepted one wins. For a client partner with Ratio 6, an accepted
          // quantity of 3 becomes 18.
          if (!string.IsNullOrEmpty(myItem.Line_Item.QuantityReceived) && varrow.opData.Quantity != Convert.ToDouble(myItem.Line_Item.QuantityReceived))
          {
            if (JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptClient && JalreTia.GlobalData.WHPro.goods.Good.Ratio != 0)
            {
              varrow.opData.Quantity = Convert.ToDouble(myItem.Line_Item.QuantityReceived) * JalreTia.GlobalData.WHPro.goods.Good.Ratio;
            }
            else
            {
              varrow.opData.Quantity = Convert.ToDouble(myItem.Line_Item.QuantityReceived);
            }
            modified = true;
          }
          if (!string.IsNullOrEmpty(myItem.Line_Item.AcceptedQuantity) && varrow.opData.Quantity != Convert.ToDouble(myItem.Line_Item.AcceptedQuantity))
          {
            if (JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptClient && JalreTia.GlobalData.WHPro.goods.Good.Ratio != 0)
            {
              varrow.opData.Quantity = Convert.ToDouble(myItem.Line_Item.AcceptedQuantity) * JalreTia.GlobalData.WHPro.goods.Good.Ratio;
            }
            else
            {
              varrow.opData.Quantity = Convert.ToDouble(myItem.Line_Item.AcceptedQuantity);
            }
            modified = true;
          }
        }
        _saleOperation.baseOperation.ModifyOperationRow(i, varrow.opData);
      }
      // Saves only when some quantity changed. A failed save returns before the note and file
      // steps, so the same advice can be applied again later.
      if (modified)
      {
        _saleOperation.EditMode = true;
        if (!_saleOperation.Save()) return;
      }
      else
      {
        ((JalreTia.Operations.WarehouseProOperation)_saleOperation).Clear();
        // Nothing changed, so the loaded sale is cleared and dropped without saving.
        _saleOperation = null;
      }
      // Takes the first ';'-separated part of the note and removes "DESADV", e.g. "DESADV123;X"
      // gives "123".
      string DesadvID = dr["Note"].ToString().Split(';')[0].Replace("DESADV", "");
      // The note becomes "RECADV123;" followed by the old note; the RECADV exclusion in the lookup
      // query then skips this sale on later imports.
      JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = ? WHERE OperType = 2 AND Acct = ?", "RECADV" + DesadvID + ";" + dr["Note"].ToString(), dr["Acct"]);
      string recAdvID = "RECADV" + DesadvID;
      string recAdvFile = XmlDatabaseFolder + "\\" + recAdvID + ".xml";
      // The copy is made only if the path resolves inside XmlDatabaseFolder; the note has already
      // been updated at this point.
      if (!IsInsideFolder(XmlDatabaseFolder, recAdvFile))
        return;
      File.Copy(processingFile, recAdvFile, true);

    }
    /// <summary>
    /// True when path resolves under folder. Both are turned into full paths, the folder is given
    /// exactly one trailing backslash, and the prefix is compared without regard to case.
    /// </summary>
    private static bool IsInsideFolder(string folder, string path)
    {
      // The trailing backslash stops a sibling such as C:\Db2\x.xml from passing for folder C:\Db.
      // A null folder is resolved relative to the current directory.
      string baseFull = Path.GetFullPath((folder ?? string.Empty) + "\\").TrimEnd('\\') + "\\";
      string fullPath = Path.GetFullPath(path);
      // For folder C:\Db, the path C:\Db\..\x.xml resolves to C:\x.xml, which does not start with
      // C:\Db\ and so returns false.
      return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
    }
    /// <summary>
    /// True when an operation with OperType 19 already has exactly this note.
    /// </summary>
    private bool OrderExist(string id)
    {
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = ?", new object[] { id ?? string.Empty });
      return (dt.Tables[0].Rows.Count > 0);
    }
    /// <summary>
    /// Checks for the note text that CreateDespatchAdvice stores, "DespatchAdvice " followed by the
    /// number.
    /// </summary>
    private bool SaleExist(string id)
    {
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note = ?", new object[] { "DespatchAdvice " + id });
      return (dt.Tables[0].Rows.Count > 0);
    }
    /// <summary>
    /// Returns the ID of the first good matching the code, or 1 when nothing matches; callers treat
    /// 1 as not found.
    /// </summary>
    private int GetGoodID(string parameter)
    {
      int retValue = 1;
      // An empty EAN returns 1 without querying, which keeps "%%" from matching every Barcode3.
      if (string.IsNullOrEmpty(parameter)) return retValue;
      // Barcode1 and Barcode2 must match exactly, while Barcode3 only has to contain the code. For
      // example, "123" matches a Barcode3 of "9912345".
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Barcode1 = ? OR  Barcode2 = ? OR Barcode3 LIKE ? ", new object[] { parameter ?? string.Empty, parameter ?? string.Empty, "%" + parameter + "%" });
      if (dt.Tables[0].Rows.Count > 0)
      {
        // A null ID in the first row is treated as not found.
        if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
        retValue = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
      }
      return retValue;

    }
    /// <summary>
    /// ID of the first partner whose Code equals the parameter, or 1 when there is none; callers
    /// compare against 1 to detect a match.
    /// </summary>
    private long GetPartnerID(string parameter)
    {
      int retValue = 1;
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code = ?", new object[] { parameter ?? string.Empty });
      if (dt.Tables[0].Rows.Count > 0)
      {
        if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
        retValue = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
      }
      return retValue;
    }
    /// <summary>
    /// Requires both CardNumber and Code to match, and returns 1 when no partner has both.
    /// </summary>
    private long GetAlternativePartnerID(string code,string cardNumber)
    {
      int retValue = 1;
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE CardNumber = ? AND Code = ?", new object[] { cardNumber ?? string.Empty, code ?? string.Empty });
      if (dt.Tables[0].Rows.Count > 0)
      {
        if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
        retValue = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
      }
      return retValue;
    }
    /// <summary>
    /// ID of the object with this code. When none exists and ServerObject is set, it uses the
    /// object found by ServerObject instead; that lookup also moves the shared object cursor.
    /// Otherwise it returns 1.
    /// </summary>
    private long GetObjectID(string parameter)
    {
      int retValue = 1;
      DataSet dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code = ?", new object[] { parameter ?? string.Empty });
      if (dt.Tables[0].Rows.Count > 0)
      {
        if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
        retValue = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
      }
      else
      {
        if (!string.IsNullOrEmpty(ServerObject))
          if (JalreTia.GlobalData.WHPro.objects.Find(ServerObject) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.rtFoundUnique)
            retValue = JalreTia.GlobalData.WHPro.objects.Object.ID;
      }
      return retValue;
    }
    /// <summary>
    /// Object code used by GetObjectID when the seller ILN matches no object.
    /// </summary>
    public string ServerObject;
    /// <summary>
    /// Maps the listed measure spellings to "KGM" or "LTR" by exact, case-sensitive match; any
    /// other text gives "PCE".
    /// </summary>
    private string GetUnifiedMeasure(string measure)
    {
      string retValue = "PCE";
      switch (measure)
      {
        case "кг.":
        case "кг":
          retValue = "KGM";
          break;
        case "л.":
        case "л":
        case "литър":
          retValue = "LTR";
          break;
        default:
          retValue = "PCE";
          break;
      }
      return retValue;
    }
    #endregion
  }
}
