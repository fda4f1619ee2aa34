/*
 * Turns warehouse sales and invoices into EDI-style XML files, and turns incoming XML invoices
 * back into purchase deliveries. For export, a caller sets mainOperationType and then sets either
 * mainDocumentID (for an invoice) or mainOperationNumber (for a sale). FillOperation then loads
 * Header, Parties, LineItems and Summary from the database. Export opens one XmlWriter in a field
 * and lets the matching Write method emit the tree through xmlObj. For import, LoadXML parses a
 * file into the same model through ParseNode, and CreateOperation then saves a delivery through
 * SetPartner, SetObject and SetGood and records a documents row. Throughout, the partners, goods
 * and objects nomenclatures of GlobalData.WHPro act as shared cursors: a Find makes a record
 * current, and later lines read that current record.
 */
namespace MelbeRio
{
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;

using Telbebex.Common.CommonModule;
using Telbebex.Nomenclatures;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;

using Nomenclature = Telbebex.Nomenclatures.Nomenclature;
using DbCommunicator = Telbebex.Data.Database;

/// <summary>
/// One instance holds a single document model that both directions use. Export code fills it from
/// the database and writes XML. Import code fills it from XML and writes database records. Because
/// the fill and parse methods append to LineItems and add onto Summary, reusing an instance for a
/// second document mixes the two, so create a new instance per document.
/// </summary>
public class EDIDocument
{
	#region полета
	/// <summary>
	/// Тип на документа, генериран по XML/Web схема
	/// </summary>
	public string mainDocType;
	
	/// <summary>
	/// Тип на операцията,генерираща документа
	/// </summary>
	public MIOperation mainOperationType;
	
	/// <summary>
	/// Номер на операцията, генерираща документа
	/// </summary>
	public long mainOperationNumber;

	/// <summary>
	/// Номер на документа(фактура), генериран по електронна схема
	/// </summary>
	public int mainDocumentID = 0;

	/// <summary>
	/// Only valid while WriteDocumentToXml runs. That method creates it, the Write methods call it
	/// directly for start and end elements, and it is closed at the end of the same call.
	/// </summary>
	XmlWriter xmlWriter;
	/// <summary>
	/// Wraps the same writer as xmlWriter, so element values go through its 35-character cut and
	/// optional skipping of blanks while structure goes straight to xmlWriter; both must point at
	/// one writer or the XML nesting breaks.
	/// </summary>
	private xmlObj _xmlObj;
	/// <summary>
	/// Path of the file last passed to LoadXML. CreateOrder copies this file into
	/// XmlDatabaseFolder, so LoadXML must run before that method.
	/// </summary>
	private string processingFile;
	#endregion полета
	
	#region конструктор
	/// <summary>
	/// Инициализира нов документ.
	/// </summary>
	public EDIDocument()
	{
		// An empty type means the exported file name starts directly with the underscore and
		// timestamp.
		this.mainDocType = "";
		this.LineItems = new List<LineItem>();
		this.Header = new _Header();
		this.Parties = new _Parties();
		this.Summary = new _Summary();
		// The VAT settings are read once from global configuration when the document is built, so
		// a later change to the configuration does not affect an existing instance. IsVATIncluded
		// decides in FillInvoice whether PriceOut already contains VAT.
		IsVATRegistered =  GlobalData.WHPro.config.VATRegistration;
		IsVATIncluded = GlobalData.WHPro.config.VATPrice;
	}

    /// <summary>
    /// Инициализира нов документ от поръчки, фактури, ДН, ПН
    /// </summary>
    public EDIDocument(string DocType)
    {
        // DocType becomes the prefix of the XML file name produced by WriteDocumentToXml. This
        // constructor sets IsVATIncluded but leaves IsVATRegistered at its default of false.
        this.mainDocType = DocType;
        this.LineItems = new List<LineItem>();
        this.Header = new _Header();
        this.Parties = new _Parties();
        this.Summary = new _Summary();
		IsVATIncluded = GlobalData.WHPro.config.VATPrice;
    }
	#endregion конструктор
	
	#region методи
	
	/// <summary>
	/// XmlWriter.Create fails with an exception if the folder does not exist, so the caller must
	/// create it first.
	/// </summary>
	public void Export(string FolderToWrite)
	{
		WriteDocumentToXml(FolderToWrite);
	}
	
	/// <summary>
	/// The fill step must run before Export, and it needs different keys per type: Invoice reads
	/// mainDocumentID, while Sale reads mainOperationNumber as the sale's account number. Any
	/// operation type not listed leaves the model as the constructor built it.
	/// </summary>
	public void FillOperation()
	{
		switch (mainOperationType)
		{
			case MIOperation.PurchaseOrder:
				FillOrder();
				break;
			case MIOperation.Invoice:
				FillInvoice();
				break;
			case MIOperation.Sale:
				FillDespatchAdvice();
				break;
			case MIOperation.Delivery:
				FillReceivingAdvice();
				break;
		}
	}

    private void FillOrder()
    {
    }


    /// <summary>
    /// Builds an invoice in four stages. It reads the documents row by mainDocumentID and loads its
    /// sale, fills the header and the buyer from the current partner, fills the seller from the
    /// default registration row, and then adds one line per operations row while keeping Summary
    /// and Tax_Summary running. If there is no documents row, the method returns with an empty
    /// model. If there is no default registration row, it returns with a header and buyer but no
    /// lines.
    /// </summary>
    private void FillInvoice()
    {
        DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + this.mainDocumentID, "documents");
        if (ds.Tables[0].Rows.Count == 0) return;
        DataRow row = ds.Tables[0].Rows[0];
		// The document's own OperType is used later to select the goods rows, while the operation
		// loaded below is always opened as a sale by the same Acct.
		int operType = Convert.ToInt32(row["OperType"]);
        int acct = Convert.ToInt32(row["Acct"]);
		// The invoice number replaces mainOperationNumber, so the exported file name ends with the
		// invoice number and not with the account number.
		this.mainOperationNumber = Convert.ToInt64(row["InvoiceNumber"]);
        SaleOperation operation = new SaleOperation(GlobalData.WHPro);
        operation.baseOperation.LoadOperationFromDatabase(TOperType.otSale, acct);
        this.Header.DocumentNumber = row["InvoiceNumber"].ToString();
        // The stored date goes through ToString and DateTime.Parse, so both use the current
        // culture; the output is always normalised to yyyy-MM-dd.
        this.Header.DocumentDate = DateTime.Parse(row["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
        // SalesDate comes from the loaded sale, not from the documents row, and it is the start
        // point for InvoicePaymentTerms below.
        this.Header.SalesDate = operation.DocDate.ToString("yyyy-MM-dd");
        this.Header.InvoiceCurrency = Currency();
        try
        {
            // Takes the newest matching payment row, meaning the highest ID with Mode -1 for this
            // account and OperType 2. If there is no row, or its EndDate does not parse, any
            // exception falls through to the catch and the document's TaxDate is used as the due
            // date instead.
            this.Header.InvoicePaymentDueDate = DateTime.Parse(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 EndDate FROM payments WHERE Mode = -1 AND Acct = ? AND OperType = ? ORDER BY ID DESC", acct,2).ToString()).ToString("yyyy-MM-dd");
        }
        catch (Exception ex)
        {
            this.Header.InvoicePaymentDueDate = DateTime.Parse(row["TaxDate"].ToString()).ToString("yyyy-MM-dd");
        }
        // The payment terms are the whole days between the sales date and the due date. Example:
        // sold on the 1st and due on the 31st gives "30".
        this.Header.InvoicePaymentTerms = (DateTime.Parse(Header.InvoicePaymentDueDate).Subtract(DateTime.Parse(Header.SalesDate))).Days.ToString();
        // A PaymentType of exactly 1 gives "10", and every other stored value, including 0, gives
        // "42".
        this.Header.InvoicePaymentType = Convert.ToInt32(row["PaymentType"]) == 1 ? "10" : "42";
        // Exported invoices are always marked with the original-document function code.
        this.Header.DocumentFunctionCode = "O";
        // A single payment-terms entry with fixed values is appended. PaymentTerms is a struct, so
        // it is copied into the list when added.
        PaymentTerms pt = new PaymentTerms();
        pt.PaymentTermsType = "22";
        pt.Percentage = "0.00";
        this.Header.Payment.Add(pt);
        // Find makes the sale's partner current. If that partner has a card number, the number is
        // looked up as another partner's Code, and a hit replaces the current partner.
        // GetPartnerID returns 1 for no match, so only IDs above 1 count as a hit. All buyer
        // fields below, and the Customer check per line, read whichever partner ends up current.
        GlobalData.WHPro.partners.Find(operation.baseOperation.PartnerID);
        if (!String.IsNullOrEmpty(GlobalData.WHPro.partners.Partner.CardNumber))
        {
            long idd = GetPartnerID(GlobalData.WHPro.partners.Partner.CardNumber);
            if (idd > 1) GlobalData.WHPro.partners.Find(idd);
        }
        this.Parties.Buyer.ILN = GlobalData.WHPro.partners.Partner.Code;
        this.Parties.Buyer.TaxID = GlobalData.WHPro.partners.Partner.TaxNo;
        this.Parties.Buyer.CompanyRegistrationNumber = GlobalData.WHPro.partners.Partner.Bulstat;
        this.Parties.Buyer.Name = GlobalData.WHPro.partners.Partner.DisplayCompany;
        this.Parties.Buyer.StreetAndNumber = GlobalData.WHPro.partners.Partner.DisplayAddress;
        this.Parties.Buyer.BankCode = GlobalData.WHPro.partners.Partner.BankCode;
        this.Parties.Buyer.AccountNumber = GlobalData.WHPro.partners.Partner.BankAcct;
        try
        {
            // City is expected as "city;postcode;country". For "Sofia;1000" the first two are set,
            // then the index out of range is caught and Country stays unset. A null City throws
            // before anything is set, and all three stay empty.
            this.Parties.Buyer.CityName = GlobalData.WHPro.partners.Partner.City.Split(';')[0];
            this.Parties.Buyer.PostalCode = GlobalData.WHPro.partners.Partner.City.Split(';')[1];
            this.Parties.Buyer.Country = GlobalData.WHPro.partners.Partner.City.Split(';')[2];
        }
        catch { }
        this.Parties.Buyer.AccountingContact = GlobalData.WHPro.partners.Partner.DisplayMOL;
        // The external invoice number is stored as the delegation number, and WriteInvoice emits
        // it as the head id rather than DocumentNumber.
        this.Parties.Buyer.DelegationNumber = row["ExternalInvoiceNumber"].ToString();
        try
        {
            // An empty or NULL ExternalInvoiceDate becomes an empty string that does not parse, so
            // the delegation date falls back to the invoice's DocumentDate.
            this.Parties.Buyer.DelegationDate = DateTime.Parse(row["ExternalInvoiceDate"].ToString()).ToString("yyyy-MM-dd");
        }
        catch (Exception ex)
        {
            this.Parties.Buyer.DelegationDate = this.Header.DocumentDate;
        }
        this.Parties.Buyer.DelegationName = row["Recipient"].ToString();
        // The seller is the first registration row flagged IsDefault = -1. Returning here skips
        // the line loop and the operation.Clear call.
        DataSet dsRegistration = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration WHERE IsDefault = -1", "registration");
        if (dsRegistration.Tables[0].Rows.Count == 0) return;
        DataRow rowRegistration = dsRegistration.Tables[0].Rows[0];
        this.Parties.Seller.ILN = rowRegistration["Code"].ToString();
        this.Parties.Seller.TaxID = rowRegistration["TaxNo"].ToString();
        this.Parties.Seller.AccountNumber = rowRegistration["BankAcct"].ToString();
        this.Parties.Seller.CompanyRegistrationNumber = rowRegistration["Bulstat"].ToString();
        this.Parties.Seller.Name = rowRegistration["Company"].ToString();
        this.Parties.Seller.StreetAndNumber = rowRegistration["Address"].ToString();
        try
        {
            // Same "city;postcode;country" split as for the buyer. Missing parts leave the later
            // fields unset, because the exception is swallowed.
            this.Parties.Seller.CityName = rowRegistration["City"].ToString().Split(';')[0];
            this.Parties.Seller.PostalCode = rowRegistration["City"].ToString().Split(';')[1];
            this.Parties.Seller.Country = rowRegistration["City"].ToString().Split(';')[2];
        }
        catch { }
        this.Parties.Seller.AccountingContact = rowRegistration["MOL"].ToString();
        this.Parties.Seller.BankName = rowRegistration["BankName"].ToString();
        this.Parties.Seller.BankCode = rowRegistration["BankCode"].ToString();
        this.Parties.Seller.AccountNumber = rowRegistration["BankAcct"].ToString();
        // Goods rows are taken in ID order, and that order gives LineNumber 1, 2, 3 and so on.
        // OperType and Acct are pasted into the text as numbers taken from the documents row.
        DataTable dteGoodsOperation = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations a WHERE OperType = " + operType + " AND Acct = " + acct + " ORDER BY ID", "operations").Tables[0];
        foreach (DataRow r in dteGoodsOperation.Rows)
        {
            LineItem lineItem = new LineItem();
			// The ratio stays 1 unless the pack conversion below applies, and it scales only the
			// unit prices, not the line amounts.
			double ratio = 1;
			// Makes the line's good current, so every Good read in this iteration refers to it. A
			// failed Find leaves the previous good current.
			GlobalData.WHPro.goods.Find(Convert.ToInt32(r["GoodID"]));
            double discount = Convert.ToDouble(r["Discount"]);
            lineItem.Line_Item.LineNumber = (this.LineItems.Count + 1).ToString();
            lineItem.Line_Item.EAN = GlobalData.WHPro.goods.Good.BarCode1;
            lineItem.Line_Item.BuyerItemCode = "";
            lineItem.Line_Item.SupplierItemCode = GlobalData.WHPro.goods.Good.Code;
            // The name is padded and cut to exactly 25 characters, so "Milk" is sent as "Milk"
            // followed by 21 spaces. This is shorter than the 35-character cut that xmlObj applies
            // later.
            lineItem.Line_Item.ItemDescription = GlobalData.WHPro.goods.Good.DisplayName.PadRight(25, ' ').Substring(0, 25);
            lineItem.Line_Item.ItemType = "CU";
            lineItem.Line_Item.InvoiceUnitPacksize = "1";
            // For customer partners, stock quantities are turned into packs. With Qtty 24 and
            // Ratio 12, InvoiceQuantity becomes "2.000", the pack size becomes "12", and ratio 12
            // later multiplies the unit prices so they are per pack. A Ratio of 0 skips the
            // conversion and avoids dividing by zero.
            if (GlobalData.WHPro.partners.Partner.Type == PartnerType.Customer && GlobalData.WHPro.goods.Good.Ratio != 0)
            {
                lineItem.Line_Item.InvoiceQuantity = (Convert.ToDouble(r["Quantity"]) / GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
				ratio = GlobalData.WHPro.goods.Good.Ratio;
				lineItem.Line_Item.InvoiceUnitPacksize = GlobalData.WHPro.goods.Good.Ratio.ToString("0");
            }
            else
            {
                lineItem.Line_Item.InvoiceQuantity = Convert.ToDouble(r["Quantity"]).ToString("0.000");
            }
            lineItem.Line_Item.UnitOfMeasure = GetUnifiedMeasure(GlobalData.WHPro.goods.Good.Measure1);
			// Looks up the good's VAT rate and category separately from the operation row, so the
			// rate shown comes from the goods master data while the amounts come from VATOut.
			_VAT vat = new _VAT(Convert.ToInt32(r["GoodID"]));
            lineItem.Line_Item.TaxRate = vat.TaxRate;
            lineItem.Line_Item.TaxCategoryCode = vat.CategoryCode;
			// With VAT-inclusive prices, VATOut is the VAT per unit, so net equals PriceOut minus
			// VATOut. Example: PriceOut 12, VATOut 2, discount 0, Qtty 3, ratio 1 gives net and
			// gross unit price 10.000, TaxAmount 6.00, GrossAmount 36.00 and NetAmount 30.00.
			if (IsVATIncluded)
			{
				lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(r["PriceOut"]) - Convert.ToDouble(r["VATOut"]), 3) * ratio).ToString("0.000");
				// The gross unit price undoes the percentage discount: net 8 with discount 20
				// gives 8 / 0.8 = 10.000. Rounding to 3 decimals happens before the pack ratio is
				// applied. A discount of exactly 100 divides a double by zero and yields Infinity,
				// not an exception.
				lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round((Convert.ToDouble(r["PriceOut"]) - Convert.ToDouble(r["VATOut"])) / (1 -  discount / 100), 3) * ratio).ToString("0.000");
				lineItem.Line_Item.TaxAmount = Math.Round((Convert.ToDouble(r["VATOut"]) * Convert.ToDouble(r["Quantity"])), 2).ToString("0.00");
				// The unrounded tax is kept next to the rounded string, so the invoice and
				// per-rate tax totals can be rounded once at the end instead of summing rounded
				// values.
				lineItem.Line_Item.TaxAmountDouble = (Convert.ToDouble(r["VATOut"]) * Convert.ToDouble(r["Quantity"]));
				// In this branch GrossAmount is based on the VAT-inclusive PriceOut grossed up by
				// the discount, while NetAmount is VAT-exclusive. The two therefore differ by both
				// the VAT and the discount.
				lineItem.Line_Item.GrossAmount = (Math.Round(Convert.ToDouble(Convert.ToDouble(r["PriceOut"]) / (1 - discount / 100)) * Convert.ToDouble(r["Quantity"]), 2)).ToString("0.00");
				lineItem.Line_Item.NetAmount = Math.Round((Convert.ToDouble(r["Quantity"]) * Convert.ToDouble(Convert.ToDouble(r["PriceOut"]) - Convert.ToDouble(r["VATOut"]))),2).ToString("0.00");
			}
			else
			{
				// Without VAT-inclusive prices, PriceOut is already net, so it is used as is.
				// TaxAmount is still taken from VATOut times the quantity.
				lineItem.Line_Item.InvoiceUnitNetPrice = (Math.Round(Convert.ToDouble(r["PriceOut"]), 3) * ratio).ToString("0.000");
				lineItem.Line_Item.InvoiceUnitGrossPrice = (Math.Round(Convert.ToDouble(r["PriceOut"]) / (1 - discount / 100), 3) * ratio).ToString("0.000");
				lineItem.Line_Item.TaxAmount = Math.Round((Convert.ToDouble(r["VATOut"]) * Convert.ToDouble(r["Quantity"])), 2).ToString("0.00");
				lineItem.Line_Item.TaxAmountDouble = (Convert.ToDouble(r["VATOut"]) * Convert.ToDouble(r["Quantity"]));
				lineItem.Line_Item.GrossAmount = (Math.Round(Convert.ToDouble(Convert.ToDouble(r["PriceOut"]) / (1 - discount / 100)) * Convert.ToDouble(r["Quantity"]), 2)).ToString("0.00");
				lineItem.Line_Item.NetAmount = Math.Round((Convert.ToDouble(r["Quantity"]) * Convert.ToDouble(Convert.ToDouble(r["PriceOut"]))),2).ToString("0.00");
			}
        // The sign of the discount picks the block: positive fills an allowance, negative fills a
        // charge, and zero leaves both structs with null fields.
        if (discount != 0)
        {
        switch (discount > 0)
        {
                case true :
						lineItem.Line_Allowance.Percentage = discount.ToString("0.00");
						// The allowance is the gap between GrossAmount and NetAmount. Example
						// without VAT in prices: PriceOut 8, discount 20, Qtty 1 gives GrossAmount
						// 10.00, NetAmount 8.00, AllowanceAmount 2.00 and OriginalAmount 10.00.
						lineItem.Line_Allowance.AllowanceAmount = (Convert.ToDouble(lineItem.Line_Item.GrossAmount) - Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
						lineItem.Line_Allowance.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00");
						break;
                case false :
						// A negative discount is reported as a positive charge percentage, so -5
						// becomes "5.00".
						lineItem.Line_Charge.Percentage = (-1 * discount).ToString("0.00");
						lineItem.Line_Charge.ChargeAmount = (-1 * Convert.ToDouble(lineItem.Line_Item.GrossAmount)-Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
						lineItem.Line_Charge.OriginalAmount = Convert.ToDouble(lineItem.Line_Item.GrossAmount).ToString("0.00");
						break;
				}
        }
            this.LineItems.Add(lineItem);
            this.Summary.TotalLines = (Convert.ToInt32(this.Summary.TotalLines) + 1).ToString("0");
            this.Summary.TotalNetAmount = (Convert.ToDouble(Summary.TotalNetAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
            this.Summary.TotalTaxableBasis = (Convert.ToDouble(Summary.TotalTaxableBasis) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
            this.Summary.TotalTaxAmount = (Convert.ToDouble(Summary.TotalTaxAmount) + Convert.ToDouble(lineItem.Line_Item.TaxAmount)).ToString("0.00");
            this.Summary.TotalTaxAmountDouble = Summary.TotalTaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
            // TotalTaxAmount is overwritten by rounding the unrounded running sum, so the total is
            // rounded once. Two lines of 0.333 each show 0.33 per line but 0.67 in total.
            this.Summary.TotalTaxAmount = Math.Round(Summary.TotalTaxAmountDouble,2).ToString("0.00");
            this.Summary.TotalDiscountAmount = (Convert.ToDouble(Summary.TotalDiscountAmount) + Convert.ToDouble(lineItem.Line_Allowance.AllowanceAmount)).ToString("0.00");
            // The gross total is recomputed from the current net and tax totals after every line,
            // not added up from the lines' GrossAmount.
            this.Summary.TotalGrossAmount = (Convert.ToDouble(Summary.TotalNetAmount) + Convert.ToDouble(Summary.TotalTaxAmount)).ToString("0.00");
            matchString = lineItem.Line_Item.TaxRate;
			// Groups tax by rate string. The existing group is removed and appended again after
			// updating, so the list ends up ordered by the last line that touched each rate: rates
			// 20, 9, 20 end as 9 then 20. Remove(null) does nothing when there is no group yet.
			Tax_Summary_Line tsl = Summary.Tax_Summary.Find(line => line.TaxRate == lineItem.Line_Item.TaxRate);
            Summary.Tax_Summary.Remove(tsl);
            if (tsl == null) tsl = new Tax_Summary_Line();
            tsl.TaxRate = lineItem.Line_Item.TaxRate;
            tsl.TaxCategoryCode = lineItem.Line_Item.TaxCategoryCode;
            // Per-rate tax is rounded once from the unrounded sum, while the taxable amount adds
            // up the rounded line NetAmounts; the group's gross is their sum.
            tsl.TaxAmountDouble = tsl.TaxAmountDouble + lineItem.Line_Item.TaxAmountDouble;
            tsl.TaxAmount = Math.Round(tsl.TaxAmountDouble,2).ToString("0.00");
            tsl.TaxableAmount = (Convert.ToDouble(tsl.TaxableAmount) + Convert.ToDouble(lineItem.Line_Item.NetAmount)).ToString("0.00");
            tsl.GrossAmount = (Convert.ToDouble(tsl.TaxableAmount) + Convert.ToDouble(tsl.TaxAmount)).ToString("0.00");
            Summary.Tax_Summary.Add(tsl);
        }
		operation.Clear();
	}
	
	/// <summary>
	/// Finds a good's VAT rate through its tax group. If the goods row has no matching group, the
	/// defaults "0" and "Z" stay. Otherwise the value is converted to a whole number with
	/// Convert.ToInt32, which rounds, and the category becomes "S".
	/// </summary>
	internal class _VAT
	{
		public string TaxRate = "0";
		public string CategoryCode = "Z";
		
		public _VAT(int ID)
		{
			object o = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT VATValue FROM goods a,vatgroups b WHERE a.ID = ? AND a.TaxGroup = b.ID ",ID);
		if (o == null) return;
		TaxRate = Convert.ToInt32(o).ToString("0");
		CategoryCode = "S";
		}
	}

	String matchString;
	bool TaxSummaryLineMatch(Tax_Summary_Line obj) {
        return obj.TaxRate == matchString;
    }

	/// <summary>
	/// Builds a despatch advice for the sale whose account number is in mainOperationNumber.
	/// DocumentNumber is that number padded to ten digits, so 4521 becomes "0000004521". The buyer
	/// comes from the partner, with the same card-number substitution as invoices, and the seller
	/// from the sale's object. Lines carry only codes, quantities and units: there are no prices or
	/// totals.
	/// </summary>
	private void FillDespatchAdvice()
	{
		SaleOperation operation = new SaleOperation(GlobalData.WHPro);
		// The account number is narrowed to int here and for the document number, so values above
		// int range cannot be loaded correctly.
		operation.baseOperation.LoadOperationFromDatabase(TOperType.otSale, (int)this.mainOperationNumber);
		this.Header.DocumentNumber = ((int)this.mainOperationNumber).ToString("0000000000");
		this.Header.DocumentDate = operation.DocDate.ToString("yyyy-MM-dd");
		this.Header.EstimatedDeliveryDate = operation.DocDate.ToString("yyyy-MM-dd");
		GlobalData.WHPro.partners.Find(operation.baseOperation.PartnerID);
        if (!String.IsNullOrEmpty(GlobalData.WHPro.partners.Partner.CardNumber))
        {
            long idd = GetPartnerID(GlobalData.WHPro.partners.Partner.CardNumber);
            if (idd > 1) GlobalData.WHPro.partners.Find(idd);
        }
		this.Parties.Buyer.ILN = GlobalData.WHPro.partners.Partner.Code;
		// The seller's ILN comes from the warehouse object the sale was made from, not from the
		// registration data.
		GlobalData.WHPro.objects.Find(operation.baseOperation.ObjectID);
		this.Parties.Seller.ILN = GlobalData.WHPro.objects.Object.Code;
        // Object codes that are blank or shorter than 13 characters are replaced by the default
        // registration Code. RegistrationFirm throws if no default registration row exists.
        if (String.IsNullOrEmpty(this.Parties.Seller.ILN.Trim()) || this.Parties.Seller.ILN.Trim().Length < 13) this.Parties.Seller.ILN = RegistrationFirm();
		// The enum value of mainOperationType is used as the OperType number, so it must equal the
		// value stored in operations for these rows.
		DataTable dteGoodsOperation = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = " + (int)this.mainOperationType + " AND Acct = " + this.mainOperationNumber + " ORDER BY ID", "operations").Tables[0];
		foreach (DataRow r in dteGoodsOperation.Rows)
		{
			LineItem lineItem = new LineItem();
			GlobalData.WHPro.goods.Find(Convert.ToInt32(r["GoodID"]));
			lineItem.Line_Item.LineNumber = (this.LineItems.Count + 1).ToString();
			lineItem.Line_Item.EAN = GlobalData.WHPro.goods.Good.BarCode1;
			lineItem.Line_Item.SupplierItemCode = GlobalData.WHPro.goods.Good.Code;
			// Same pack conversion as for invoices: Qtty 24 with Ratio 12 for a customer gives
			// "2.000". Here UnitPackSize stays "1" even when converted.
			if (GlobalData.WHPro.partners.Partner.Type == PartnerType.Customer && GlobalData.WHPro.goods.Good.Ratio != 0)
			{
				lineItem.Line_Item.QuantityDespatched = (Convert.ToDouble(r["Quantity"]) / GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
			}
			else
			{
				lineItem.Line_Item.QuantityDespatched = Convert.ToDouble(r["Quantity"]).ToString("0.000");
			}
			lineItem.Line_Item.UnitOfMeasure = GetUnifiedMeasure(GlobalData.WHPro.goods.Good.Measure1);
			lineItem.Line_Item.ItemDescription = GlobalData.WHPro.goods.Good.DisplayName.PadRight(25, ' ').Substring(0, 25);
			lineItem.Line_Item.ItemType = "CU";
			lineItem.Line_Item.PackageType = "CU";
			lineItem.Line_Item.UnitPackSize = "1";
			this.LineItems.Add(lineItem);
		}
		operation.Clear();
	}
	
	private void FillReceivingAdvice()
	{
	}
	
	/// <summary>
	/// Returns the Code of the first registration row flagged as default. With no such row, Rows[0]
	/// throws IndexOutOfRangeException.
	/// </summary>
	private string RegistrationFirm()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");
			return ds.Tables[0].Rows[0]["Wanted"].ToString();
		}

	/// <summary>
	/// The invoice currency is whatever the currency nomenclature reports as its default; nothing
	/// here converts amounts.
	/// </summary>
	private string Currency()
		{
            return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency;
		}
		
	/// <summary>
	/// Записва данните от документа към диска като файл във формат XML.
	/// </summary>
	/// <param name="FolderToWrite">Име на папка, в която да се запише файла</param>
	public void WriteDocumentToXml(string FolderToWrite)
	{	
		// The writer writes UTF-8, indents with tabs, and, through the setting below, uses CR LF
		// line ends.
		XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
		xmlWriterSettings.Encoding = System.Text.Encoding.UTF8;
		xmlWriterSettings.Indent = true;
		xmlWriterSettings.IndentChars = ("\t");
		// Windows line ends also under Mono: the upload drops the first 40 characters, the XML declaration and its CR LF.
		xmlWriterSettings.NewLineChars = "\r\n";
		// The file name is the document type, a local timestamp to the second and the operation
		// number, as "{type}_yyyy_MM_dd_HHmmss_{number}.xml". Two exports of the same number
		// within one second give the same name, and XmlWriter.Create overwrites the first file.
		XmlFileName = Path.Combine(FolderToWrite,this.mainDocType + DateTime.Now.ToString("_yyyy_MM_dd_HHmmss") + "_" + mainOperationNumber + ".xml");
		xmlWriter = XmlWriter.Create(XmlFileName, xmlWriterSettings);
        _xmlObj = new xmlObj(xmlWriter); 
		// Uses the same choice of type as FillOperation, so the fill and the write must run with
		// the same mainOperationType for the fields to line up.
		switch (mainOperationType)
		{
			case MIOperation.PurchaseOrder:
				WriteOrder();
				break;
			case MIOperation.Invoice:
				WriteInvoice();
				break;
			case MIOperation.Sale:
				WriteDespatchAdvice();
				break;
			case MIOperation.Delivery:
				WriteReceivingAdvice();
				break;
		}
		// Closing the writer also closes any elements still open and releases the file. The field
		// keeps pointing at the closed writer until the next export.
		if (xmlWriter != null)
		{
			xmlWriter.Flush();
			xmlWriter.Close();
		}
	}

    /// <summary>
    /// Writes the order layout: header, parties, lines and then summary, all under one root.
    /// Two-argument writes emit an empty element when the value is null. Only UnitOfMeasure is left
    /// out when blank.
    /// </summary>
    private void WriteOrder()
    {
        xmlWriter.WriteStartElement("Document-Order");
        xmlWriter.WriteStartElement("Order-Header");
        _xmlObj.WriteElementString("OrderNumber",this.Header.DocumentNumber);
        _xmlObj.WriteElementString("OrderDate",this.Header.DocumentDate);
        _xmlObj.WriteElementString("ExpectedDeliveryDate",this.Header.ExpectedDeliveryDate);
        _xmlObj.WriteElementString("ExpectedDeliveryTime",this.Header.ExpectedDeliveryTime);
        _xmlObj.WriteElementString("PromotionReference",this.Header.PromotionReference);
        _xmlObj.WriteElementString("DocumentFunctionCode",this.Header.DocumentFunctionCode);
        _xmlObj.WriteElementString("Remarks",this.Header.Remarks);
        xmlWriter.WriteEndElement();

        xmlWriter.WriteStartElement("Order-Parties");
        xmlWriter.WriteStartElement("Buyer");
        _xmlObj.WriteElementString("ILN", this.Parties.Buyer.ILN);
        _xmlObj.WriteElementString("Name", this.Parties.Buyer.Name);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Seller");
        _xmlObj.WriteElementString("ILN", this.Parties.Seller.ILN);
        _xmlObj.WriteElementString("Name", this.Parties.Seller.Name);
        _xmlObj.WriteElementString("CodeByBuyer", this.Parties.Seller.CodeByBuyer);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("DeliveryPoint");
        _xmlObj.WriteElementString("ILN", this.Parties.DeliveryPoint.ILN);
        _xmlObj.WriteElementString("Name", this.Parties.DeliveryPoint.Name);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Invoicee");
        _xmlObj.WriteElementString("ILN", this.Parties.Invoicee.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("ShipFrom");
        _xmlObj.WriteElementString("ILN", this.Parties.ShipFrom.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("UltimateConsignee");
        _xmlObj.WriteElementString("ILN", this.Parties.UltimateConsignee.ILN);
        xmlWriter.WriteEndElement();
        // This closes Order-Parties; the element before it closed UltimateConsignee.
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Order-Lines");
        foreach (LineItem li in this.LineItems)
        {
            xmlWriter.WriteStartElement("Line");
            xmlWriter.WriteStartElement("Line-Item");
            _xmlObj.WriteElementString("LineNumber", li.Line_Item.LineNumber);
            _xmlObj.WriteElementString("EAN", li.Line_Item.EAN);
            _xmlObj.WriteElementString("BuyerItemCode", li.Line_Item.BuyerItemCode);
            _xmlObj.WriteElementString("SupplierItemCode", li.Line_Item.SupplierItemCode);
            _xmlObj.WriteElementString("ItemDescription", li.Line_Item.ItemDescription);
            _xmlObj.WriteElementString("ItemType", li.Line_Item.ItemType);
            _xmlObj.WriteElementString("PackageType", li.Line_Item.PackageType);
            _xmlObj.WriteElementString("OrderedQuantity", li.Line_Item.OrderedQuantity);
            _xmlObj.WriteElementString("OrderedUnitPacksize", li.Line_Item.OrderedUnitPacksize);
            _xmlObj.WriteElementString("UnitOfMeasure", li.Line_Item.UnitOfMeasure, true);
            _xmlObj.WriteElementString("OrderedUnitNetPrice", li.Line_Item.OrderedUnitNetPrice);
            _xmlObj.WriteElementString("PromotionReference", li.Line_Item.PromotionReference);
            _xmlObj.WriteElementString("ExpectedDeliveryDate", li.Line_Item.ExpectedDeliveryDate);
            _xmlObj.WriteElementString("ExpectedDeliveryTime", li.Line_Item.ExpectedDeliveryTime);
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Order-Summary");
        _xmlObj.WriteElementString("TotalLines", this.Summary.TotalLines);
        _xmlObj.WriteElementString("TotalOrderedAmount", this.Summary.TotalOrderedAmount);
        xmlWriter.WriteEndElement();
        // This closes the Document-Order root; the element before it closed Order-Summary.
        xmlWriter.WriteEndElement();
    }
	
	/// <summary>
	/// Writes the invoice in a different, lowercase vocabulary from the other layouts: credentials
	/// first, then one invoice with head, body and footer. UserLogin and UserPassword must be set
	/// before the export, or their elements come out empty. Every value passes the 35-character
	/// cut.
	/// </summary>
	private void WriteInvoice()
	{
        xmlWriter.WriteStartElement("invoices");
        xmlWriter.WriteStartElement("userdata");
        _xmlObj.WriteElementString("username", this.UserLogin);
        _xmlObj.WriteElementString("password", this.UserPassword);
        xmlWriter.WriteEndElement();
        
        xmlWriter.WriteStartElement("invocelist");
        xmlWriter.WriteStartElement("invoice");

        xmlWriter.WriteStartElement("head");
        // The head id is the buyer's delegation number, which FillInvoice fills from
        // ExternalInvoiceNumber. date and releasedate both carry DocumentDate.
        _xmlObj.WriteElementString("id", this.Parties.Buyer.DelegationNumber);
        _xmlObj.WriteElementString("date", this.Header.DocumentDate);
        _xmlObj.WriteElementString("releasedate", this.Header.DocumentDate);
        _xmlObj.WriteElementString("fiscalcode_f", this.Parties.Seller.CompanyRegistrationNumber);
        // The _c and _t fields both come from the buyer, so the two blocks repeat the same
        // company. On import, ParseNode reads the _t fields into DeliveryPoint.
        _xmlObj.WriteElementString("fiscalcode_c", this.Parties.Buyer.CompanyRegistrationNumber);
        _xmlObj.WriteElementString("fiscalcode_t", this.Parties.Buyer.CompanyRegistrationNumber);
        _xmlObj.WriteElementString("VATcode_f", this.Parties.Seller.TaxID);
        _xmlObj.WriteElementString("VATcode_c", this.Parties.Buyer.TaxID);
        _xmlObj.WriteElementString("VATcode_t", this.Parties.Buyer.TaxID);
        _xmlObj.WriteElementString("name_f", this.Parties.Seller.Name);
        _xmlObj.WriteElementString("name_c", this.Parties.Buyer.Name);
        _xmlObj.WriteElementString("name_t", this.Parties.Buyer.Name);
        // Addresses are written as "street,city". A combined text longer than 35 characters keeps
        // only its first 35, so the city part may be cut off.
        _xmlObj.WriteElementString("address_f", this.Parties.Seller.StreetAndNumber + "," + this.Parties.Seller.CityName);
        _xmlObj.WriteElementString("bankCod_f", this.Parties.Seller.BankCode);
        _xmlObj.WriteElementString("bankName_f", this.Parties.Seller.BankName);
        _xmlObj.WriteElementString("bankCont_f", this.Parties.Seller.AccountNumber);
        _xmlObj.WriteElementString("address_c", this.Parties.Buyer.StreetAndNumber + "," + this.Parties.Buyer.CityName);
        _xmlObj.WriteElementString("bankCod_c", this.Parties.Buyer.BankCode);
        _xmlObj.WriteElementString("bankName_c", this.Parties.Buyer.BankName);
        _xmlObj.WriteElementString("bankCont_c", this.Parties.Buyer.AccountNumber);
        _xmlObj.WriteElementString("address_t", this.Parties.Buyer.StreetAndNumber + "," + this.Parties.Buyer.CityName);
        _xmlObj.WriteElementString("bankCod_t", this.Parties.Buyer.BankCode);
        _xmlObj.WriteElementString("bankName_t", this.Parties.Buyer.BankName);
        _xmlObj.WriteElementString("bankCont_t", this.Parties.Buyer.AccountNumber);
        // delegationNumber is always written empty, because the delegation number itself has
        // already gone into id.
        _xmlObj.WriteElementString("delegationNumber", "");
        _xmlObj.WriteElementString("delegationDate", this.Parties.Buyer.DelegationDate);
        _xmlObj.WriteElementString("delegationName", this.Parties.Buyer.DelegationName);
        _xmlObj.WriteElementString("documentsAttached", "");
        _xmlObj.WriteElementString("loadingPlace", this.Parties.Seller.StreetAndNumber + "," + this.Parties.Seller.CityName);
        _xmlObj.WriteElementString("unloadingPlace", this.Parties.Buyer.StreetAndNumber + "," + this.Parties.Buyer.CityName);
        _xmlObj.WriteElementString("readdressing", "");
        _xmlObj.WriteElementString("roadmapSeries", "");
        _xmlObj.WriteElementString("roadmapNr", "");
        _xmlObj.WriteElementString("roadmapDate", "");
        xmlWriter.WriteEndElement();
        
        xmlWriter.WriteStartElement("body");
        foreach (LineItem li in this.LineItems)
        {
            xmlWriter.WriteStartElement("row");
            _xmlObj.WriteElementString("rownumber", li.Line_Item.LineNumber);           
            _xmlObj.WriteElementString("barcodeprod", li.Line_Item.EAN);
            _xmlObj.WriteElementString("codeprod", li.Line_Item.SupplierItemCode);
            _xmlObj.WriteElementString("nameprod", li.Line_Item.ItemDescription);
            // For customer partners the quantity is in packs and priceperunit is the price per
            // pack, matching the ratio conversion in FillInvoice.
            _xmlObj.WriteElementString("quantity", li.Line_Item.InvoiceQuantity);
            _xmlObj.WriteElementString("um", li.Line_Item.UnitOfMeasure);

            _xmlObj.WriteElementString("priceperunit", li.Line_Item.InvoiceUnitNetPrice);
            _xmlObj.WriteElementString("VATrate", li.Line_Item.TaxRate);
            _xmlObj.WriteElementString("amountVAT", li.Line_Item.TaxAmount);
            _xmlObj.WriteElementString("amount", li.Line_Item.NetAmount);
            _xmlObj.WriteElementString("totalamount", li.Line_Item.GrossAmount);
            xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("footer");
        // The footer sends the net, tax and gross totals that FillInvoice accumulated. The gross
        // total is always net plus tax, as that method computes it.
        _xmlObj.WriteElementString("totalamount", this.Summary.TotalNetAmount);
        _xmlObj.WriteElementString("totalamountVAT", this.Summary.TotalTaxAmount);
        _xmlObj.WriteElementString("totalinvoice", this.Summary.TotalGrossAmount);
        xmlWriter.WriteEndElement();

        // These two ends close invoice and then invocelist; the root is closed by the writer's
        // Close in WriteDocumentToXml.
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
    }
	
	/// <summary>
	/// Writes the despatch advice. Elements written with the true flag are left out when null,
	/// empty or blank, and the transport and line-order blocks appear only when their numbers are
	/// set. Lines sit inside a packing sequence within the consignment.
	/// </summary>
	private void WriteDespatchAdvice()
	{
        xmlWriter.WriteStartElement("Document-DespatchAdvice");
        xmlWriter.WriteStartElement("DespatchAdvice-Header");
        _xmlObj.WriteElementString("DespatchAdviceNumber",this.Header.DocumentNumber);
        _xmlObj.WriteElementString("DespatchAdviceDate",this.Header.DocumentDate);
        _xmlObj.WriteElementString("EstimatedDeliveryDate",this.Header.EstimatedDeliveryDate);
        _xmlObj.WriteElementString("BuyerOrderNumber",this.Header.BuyerOrderNumber);
        _xmlObj.WriteElementString("DespatchNumber",this.Header.DespatchNumber, true);
        _xmlObj.WriteElementString("DespatchDate", this.Header.DespatchDate, true);
        _xmlObj.WriteElementString("TotalAmountOfPallets",this.Header.TotalAmountOfPallets, true);
        _xmlObj.WriteElementString("TotalAmountOfPackages",this.Header.TotalAmountOfPackages, true);
        _xmlObj.WriteElementString("PromotionReference", this.Header.PromotionReference, true);
        xmlWriter.WriteEndElement();
        if (!String.IsNullOrEmpty(this.TransportId)) 
        {
            xmlWriter.WriteStartElement("DespatchAdvice-Transport");
            _xmlObj.WriteElementString("TransportId",this.TransportId);            
            xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteStartElement("DespatchAdvice-Parties");
        xmlWriter.WriteStartElement("Buyer");
        _xmlObj.WriteElementString("ILN",this.Parties.Buyer.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Seller");
        _xmlObj.WriteElementString("ILN",this.Parties.Seller.ILN);
        _xmlObj.WriteElementString("CodeByBuyer", this.Parties.Seller.CodeByBuyer);
        _xmlObj.WriteElementString("VeterinaryNumber", this.Parties.Seller.VeterinaryNumber, true);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("DeliveryPoint");
        _xmlObj.WriteElementString("ILN",this.Parties.DeliveryPoint.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("UltimateConsignee");
        // When no ultimate consignee was given, the buyer's ILN is copied into the model itself,
        // so the Parties object changes as a side effect of writing.
        if (String.IsNullOrEmpty(Parties.UltimateConsignee.ILN)) Parties.UltimateConsignee.ILN = Parties.Buyer.ILN;
        _xmlObj.WriteElementString("ILN", this.Parties.UltimateConsignee.ILN, true);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("DespatchAdvice-Consignment");
        xmlWriter.WriteStartElement("Packing-Sequence");
        foreach (LineItem li in this.LineItems)
        {
            xmlWriter.WriteStartElement("Line");
            xmlWriter.WriteStartElement("Line-Item");
            _xmlObj.WriteElementString("LineNumber", li.Line_Item.LineNumber);
            _xmlObj.WriteElementString("EAN", li.Line_Item.EAN);
            _xmlObj.WriteElementString("BuyerItemCode", li.Line_Item.BuyerItemCode, true);
            _xmlObj.WriteElementString("SupplierItemCode", li.Line_Item.SupplierItemCode, true);
            _xmlObj.WriteElementString("QuantityDespatched", li.Line_Item.QuantityDespatched);
            _xmlObj.WriteElementString("OrderedQuantity", li.Line_Item.OrderedQuantity);
            _xmlObj.WriteElementString("UnitOfMeasure", li.Line_Item.UnitOfMeasure, true);
            _xmlObj.WriteElementString("UnitPackSize", li.Line_Item.UnitPackSize, true);
            _xmlObj.WriteElementString("ItemDescription", li.Line_Item.ItemDescription, true);
            _xmlObj.WriteElementString("ItemType", li.Line_Item.ItemType);
            _xmlObj.WriteElementString("PackageType", li.Line_Item.PackageType);
            _xmlObj.WriteElementString("LotNumber", li.Line_Item.LotNumber, true);
            _xmlObj.WriteElementString("ExpiryDate", li.Line_Item.ExpiryDate, true);
            _xmlObj.WriteElementString("ExpectedDeliveryDate", li.Line_Item.ExpectedDeliveryDate, true);
            _xmlObj.WriteElementString("ExpectedDeliveryTime", li.Line_Item.ExpectedDeliveryTime, true);
            xmlWriter.WriteEndElement();
            // A line's order reference is written only when it has a buyer order number. The Line
            // element is closed after it, so Line-Order is a sibling of Line-Item.
            if (!String.IsNullOrEmpty(li.Line_Order.BuyerOrderNumber))
            {
                xmlWriter.WriteStartElement("Line-Order");
                _xmlObj.WriteElementString("BuyerOrderNumber",li.Line_Order.BuyerOrderNumber);
                xmlWriter.WriteEndElement();
            }           
            xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
        // These three ends close Packing-Sequence, DespatchAdvice-Consignment and the root, in
        // that order.
        xmlWriter.WriteEndElement();
	}
    	
	/// <summary>
	/// Writes the receiving advice layout from the same header, party and line fields. Nothing in
	/// FillOperation fills the receipt-specific fields, so their elements carry whatever was set by
	/// hand or by parsing.
	/// </summary>
	private void WriteReceivingAdvice()
	{
        xmlWriter.WriteStartElement("Document-ReceivingAdvice");
        xmlWriter.WriteStartElement("ReceivingAdvice-Header");
        _xmlObj.WriteElementString("ReceivingAdviceNumber", this.Header.DocumentNumber);
        _xmlObj.WriteElementString("ReceivingAdviceDate", this.Header.DocumentDate);
        _xmlObj.WriteElementString("GoodsReceiptDate", this.Header.GoodsReceiptDate);
        _xmlObj.WriteElementString("GoodsReceiptTime", this.Header.GoodsReceiptTime);
        _xmlObj.WriteElementString("BuyerOrderNumber", this.Header.BuyerOrderNumber);
        _xmlObj.WriteElementString("DespatchNumber", this.Header.DespatchNumber);
        _xmlObj.WriteElementString("DespatchAdviceNumber", this.Header.DespatchAdviceNumber);
        _xmlObj.WriteElementString("DocumentFunctionCode", this.Header.DocumentFunctionCode);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("ReceivingAdvice-Parties");
        xmlWriter.WriteStartElement("Buyer");
        _xmlObj.WriteElementString("ILN", this.Parties.Buyer.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("Seller");
        _xmlObj.WriteElementString("ILN", this.Parties.Seller.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("DeliveryPoint");
        _xmlObj.WriteElementString("ILN", this.Parties.DeliveryPoint.ILN);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("ReceivingAdvice-Lines");
        foreach (LineItem li in this.LineItems)
        {
            xmlWriter.WriteStartElement("Line");
            xmlWriter.WriteStartElement("Line-Item");
            _xmlObj.WriteElementString("LineNumber", li.Line_Item.LineNumber);
            _xmlObj.WriteElementString("EAN", li.Line_Item.EAN);
            _xmlObj.WriteElementString("BuyerItemCode", li.Line_Item.BuyerItemCode);
            _xmlObj.WriteElementString("SupplierItemCode", li.Line_Item.SupplierItemCode);
            _xmlObj.WriteElementString("DelivereyQuantity", li.Line_Item.DeliveredQuantity);
            _xmlObj.WriteElementString("AcceptedQuantity", li.Line_Item.AcceptedQuantity);
            _xmlObj.WriteElementString("QuantityReceived", li.Line_Item.QuantityReceived);
            _xmlObj.WriteElementString("QuantityVariance", li.Line_Item.QuantityVariance);
            _xmlObj.WriteElementString("UnitOfMeasure", li.Line_Item.UnitOfMeasure, true);
            _xmlObj.WriteElementString("ItemType", li.Line_Item.ItemType);
            _xmlObj.WriteElementString("PackageType", li.Line_Item.PackageType);
            _xmlObj.WriteElementString("BuyerOrderNumber", li.Line_Item.BuyerOrderNumber);
            _xmlObj.WriteElementString("UnitNetPrice", li.Line_Item.UnitNetPrice);
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndElement();
        }
        xmlWriter.WriteEndElement();
        xmlWriter.WriteStartElement("ReceivingAdvice-Summary");
        _xmlObj.WriteElementString("TotalLines", this.Summary.TotalLines);
        _xmlObj.WriteElementString("TotalGoodsReceiptAmount", this.Summary.TotalGoodsReceiptAmount);
        xmlWriter.WriteEndElement();
        xmlWriter.WriteEndElement();	
	}


	/// <summary>
	/// The folder where CreateOrder keeps copies of processed files. It is joined with a backslash,
	/// so the path is built in Windows style.
	/// </summary>
	public string XmlDatabaseFolder;
    bool IsVATIncluded;
    bool IsVATRegistered;
	/// <summary>
	/// Set by WriteDocumentToXml to the full path of the file just written, so a caller can pick it
	/// up after Export.
	/// </summary>
	public string XmlFileName;
	/// <summary>
	/// Emitted into the invoice's userdata block; all layouts other than the invoice ignore these
	/// two values.
	/// </summary>
	public string UserLogin;
	public string UserPassword;
	public _Header Header;
	public _Parties Parties;
	/// <summary>
	/// When empty, WriteDespatchAdvice leaves out the whole transport block.
	/// </summary>
	public string TransportId;
    public List<LineItem> LineItems;
    public _Summary Summary;
	/// <summary>
	/// Name of the warehouse object to fall back to. GetObjectID uses it when an ILN matches no
	/// object, and SetObject uses it to choose the receiving object.
	/// </summary>
	public string ServerObject;
	
	#region групи декларации
	#region Header
	/// <summary>
	/// Заглавна част
	/// </summary>
    public class _Header 
	{
		/// <summary>
		/// Номер на документа
		/// </summary>
		public string DocumentNumber;

		/// <summary>
		/// Дата на документа
		/// </summary>
		public string DocumentDate;

		/// <summary>
		/// Очаквана дата на доставка (само за поръчки)
		/// </summary>
		public string ExpectedDeliveryDate;

		/// <summary>
		/// Очаквана дата на доставка (само за ДН)
		/// </summary>
		public string EstimatedDeliveryDate;

        /// <summary>
        /// Дата на получаване (само за ПН)
        /// </summary>
        public string GoodsReceiptDate;

		/// <summary>
		/// Очаквано време на доставка ( само за поръчки ) 
		/// </summary>
		public string ExpectedDeliveryTime;

		/// <summary>
		/// Време на получаване (само за ПН)
		/// </summary>
		public string GoodsReceiptTime;

		/// <summary>
		/// Номер на поръчка на клиент (само за ДН)
		/// </summary>
		public string BuyerOrderNumber;

		/// <summary>
		/// Дата на поръчка на клиент (само за ДН)
		/// </summary>
		public string BuyerOrderDate;

		/// <summary>
		/// Номер на експедиция
		/// </summary>
		public string DespatchNumber;

		/// <summary>
		/// Дата на експедиция
		/// </summary>
		public string DespatchDate;

		/// <summary>
		/// Номер на ДН; необходимо, ако типът на документа е 351
		/// </summary>
		public string DespatchAdviceNumber;

		/// <summary>
		/// Общо количество на палетите
		/// </summary>
		public string TotalAmountOfPallets;
		
		/// <summary>
		/// Общо количество на опаковките
		/// </summary>
		public string TotalAmountOfPackages;
		
		/// <summary>
		/// Референция за промоция
		/// </summary>
		public string PromotionReference;
		
		/// <summary>
		/// Код на функцията на документа
		/// O - оригинал
		/// 9 - заместващ предишен
		/// </summary>
		public string DocumentFunctionCode;

		/// <summary>
		/// Забележки
		/// </summary>
		public string Remarks;

		/// <summary>
		/// Валута на фактурата, код по ISO 4217
		/// </summary>
		public string InvoiceCurrency;

		/// <summary>
		/// Данъчна дата
		/// </summary>
		public string SalesDate;

		/// <summary>
		/// Падеж на плащане
		/// </summary>
		public string InvoicePaymentDueDate;

		/// <summary>
		/// Дни за плащане
		/// </summary>
		public string InvoicePaymentTerms;

		/// <summary>
		/// Условие на плащане
		/// </summary>
		public string InvoicePaymentType;

		/// <summary>
		/// Препратка към поръчка
		/// </summary>
		public _Order Order;

		/// <summary>
		/// Условия на плащане
		/// </summary>
		public List<PaymentTerms> Payment;

		/// <summary>
		/// Препратка към доставка
		/// </summary>
		public _Delivery Delivery;

	/// <summary>
	/// Creates the payment list up front so FillInvoice can add to it without a null check. Order
	/// and Delivery are structs, so their assignments only reset them.
	/// </summary>
	public _Header()
		{
			Order = new _Order();
			Payment = new List<PaymentTerms>();
			Delivery = new _Delivery();
		}
	}
	#endregion Header

	#region Parties
	/// <summary>
	/// Страни, участващи в обработката на документа
	/// </summary>
	public class _Parties
	{
		/// <summary>
		/// Купувач
		/// </summary>
		public Party Buyer;

		/// <summary>
		/// Доставчик
		/// </summary>
		public Party Seller;

		/// <summary>
		/// Място на доставка
		/// </summary>
		public Party DeliveryPoint;

		/// <summary>
		/// Получател на фактура
		/// </summary>
		public Party Invoicee;

		/// <summary>
		/// Изпращач на качаните
		/// </summary>
		public Party ShipFrom;

		/// <summary>
		/// Краен получател на стоките
		/// </summary>
		public Party UltimateConsignee;

		/// <summary>
		/// Поръчано от
		/// </summary>
		public Party OrderedBy;

		/// <summary>
		/// Превозвач
		/// </summary>
		public Party Carrier;
	}
	#endregion Parties

	#region Line
	/// <summary>
	/// Ред от документ
	/// </summary>
	public class LineItem 
	{
		/// <summary>
		/// Информация стоки
		/// </summary>
		public Item Line_Item;
		/// <summary>
		/// Информация за отстъпка
		/// </summary>
		public Allowance Line_Allowance;
		/// <summary>
		/// Информация за надценка
		/// </summary>
		public Charge Line_Charge;
		/// <summary>
		/// Препратка към поръчка
		/// </summary>
		public _Order Line_Order;
		/// <summary>
		/// Препратка към документ за доставка
		/// </summary>
		public _Delivery Line_Delivery;

		/// <summary>
		/// Item, Allowance, Charge and the references are structs held in fields of this class.
		/// That is why code like li.Line_Item.EAN = ... changes the stored line in place, even
		/// inside a foreach over LineItems; turning these fields into properties would stop those
		/// assignments from compiling.
		/// </summary>
		public LineItem()
		{
			Line_Item = new Item();
			Line_Allowance = new Allowance();
			Line_Charge = new Charge();
			Line_Order = new _Order();
			Line_Delivery = new _Delivery();
		}
	}

	/// <summary>
	/// One shape covers every document kind, so each kind fills only its own subset and leaves the
	/// rest null. Amounts are kept as formatted text, and only TaxAmountDouble holds the unrounded
	/// number used for totals.
	/// </summary>
	public struct Item
	{
		/// <summary>
		/// Поредният номер на артикул в документа
		/// /квантифицира 6 символа/
		/// </summary>
		public string LineNumber;

		/// <summary>
		/// EAN код на стоките.
		/// </summary>
		public string EAN;

		/// <summary>
		/// Код на артикула от кода на купувача.
		/// </summary>
		public string BuyerItemCode;

		/// <summary>
		/// Код на артикула от кода на доставчика.
		/// </summary>
		public string SupplierItemCode;

		/// <summary>
		/// Описание на артикула
		/// </summary>
		public string ItemDescription;

		/// <summary>
		/// Код на артикула
		/// UC - косметика
		/// ST - дребни амбалажи
		/// CU - стандарт
		/// </summary>
		public string ItemType;

		/// <summary>
		/// Код на амбалажа
		/// ST - дребни амбалажи
		/// CU - стандарт
		/// </summary>
		public string PackageType;

		/// <summary>
		/// Поръчано количество
		/// </summary>
		public string OrderedQuantity;

		/// <summary>
		/// Фактурирано количество
		/// </summary>
		public string InvoiceQuantity;

		/// <summary>
		/// Количество в поръчка/мастер карт
		/// </summary>
		public string OrderedUnitPacksize;

		/// <summary>
		/// Количество във фактура/мастер карт
		/// */
		public string InvoiceUnitPacksize;

		/// <summary>
		/// Мерна единица за артикула
		/// </summary>
		public string UnitOfMeasure;

		/// <summary>
		/// Количество в мастер карта
		/// </summary>
		public string UnitPackSize;

		/// <summary>
		/// Нетна цена без ДДС в поръчка
		/// </summary>
		public string OrderedUnitNetPrice;

		/// <summary>
		/// Нетна цена без ДДС във фактура
		/// */
		public string InvoiceUnitNetPrice;

		/// <summary>
		/// Бруто цена без ДДС във фактура
		/// */
		public string InvoiceUnitGrossPrice;

		/// <summary>
		/// ДДС ставка
		/// */
		public string TaxRate;

		/// <summary>
		/// Код за категорията на ДДС
		/// */
		public string TaxCategoryCode;

		/// <summary>
		/// Приложимо ДДС за даден артикул
		/// */
		public string TaxAmount;

		/// <summary>
		/// Сума без ДДС
		/// */
		public string NetAmount;

		/// <summary>
		/// Сума с ДДС
		/// */
		public string GrossAmount;

		/// <summary>
		/// Препратка за промоция
		/// */
		public string PromotionReference;

		/// <summary>
		/// Очаквана дата на доставка
		/// */
		public string ExpectedDeliveryDate;

		/// <summary>
		/// Очаквано време на доставка
		/// */
        public string ExpectedDeliveryTime;

		/// <summary>
		/// Пореден номер за поръчка на клиента (за ДН)
		/// */
		public string BuyerOrderNumber;

		/// <summary>
		/// Доставено количество (за ПН)
		/// */
		public string DeliveredQuantity;

		/// <summary>
		/// Прието количество (за ПН)
		/// */
		public string AcceptedQuantity;

		/// <summary>
		/// Получено количество (за ПН)
		/// */
		public string QuantityReceived;

		/// <summary>
		/// Количество отклонение (за ПН)
		/// */
		public string QuantityVariance;

		/// <summary>
		/// Експедирано количество (за ДН)
		/// */
		public string QuantityDespatched;

		/// <summary>
		/// Номер на партида (за ДН)
		/// */
		public string LotNumber;

		/// <summary>
		/// Към дата (за ДН)
		/// */
		public string ExpiryDate;

		/// <summary>
		/// Цена без ДДС (не съществува в ЕИСН хармон/нова/)
		/// */
		public string UnitNetPrice;

		/// <summary>
		/// Начисленото ДДС
		/// */
		public double TaxAmountDouble;
	}
	#endregion Line

	#region Summary
	/// <summary>
	/// Тотали
	/// </summary>
    public class _Summary
	{
		/// <summary>
		/// Общ брой позиции в документа
		/// */
		public string TotalLines;

		/// <summary>
		/// Обща поръчана сума без ДДС
		/// */
		public string TotalOrderedAmount;

		/// <summary>
		/// Обща фактурирана сума без ДДС
		/// */
		public string TotalNetAmount;

		/// <summary>
		/// Данъчна основа без отстъпки
		/// */
		public string TotalTaxableBasis;

		/// <summary>
		/// Обща данъчна сума
		/// */
		public string TotalTaxAmount;

		/// <summary>
		/// Обща фактурирана сума с ДДС
		/// */
		public string TotalGrossAmount;

		/// <summary>
		/// Обща сума с отстъпка
		/// */
		public string TotalDiscountAmount;

		/// <summary>
		/// Получена сума без ДДС (за ПН)
		/// */
		public string TotalGoodsReceiptAmount;

		/// <summary>
		/// Данъчна сума (числов формат)
		/// */
		public double TotalTaxAmountDouble;

		/// <summary>
		/// Таблица 'Данъчно обобщение'
		/// */
		public List<Tax_Summary_Line> Tax_Summary;

		/// <summary>
		/// Totals start as "0" so that the first parse in FillInvoice reads zero and not null.
		/// TotalTaxAmountDouble starts at its default of 0.
		/// </summary>
		public _Summary()
		{
			Tax_Summary = new List<Tax_Summary_Line>();
            TotalLines =  "0";
            TotalOrderedAmount = "0";
            TotalNetAmount = "0";
            TotalGrossAmount = "0";
            TotalTaxableBasis = "0";
            TotalTaxAmount = "0";
            TotalDiscountAmount = "0";
            TotalGoodsReceiptAmount = "0";
		}
	}

    /// <summary>
    /// One group per VAT rate. It is a class, so the instance returned by Find can be updated and
    /// added back to Tax_Summary.
    /// </summary>
    public class Tax_Summary_Line
    {
        public string TaxRate;
        public string TaxCategoryCode;
        public string TaxAmount;
        public string TaxableAmount;
        public string GrossAmount;
        public double TaxAmountDouble;

        /// <summary>
        /// The defaults allow the first line of a rate to be added by parsing "0". The category is
        /// replaced by the line's own code when the group is first filled.
        /// </summary>
        public Tax_Summary_Line()
        {
            TaxRate = "0";
            TaxCategoryCode = "S";
            TaxAmount = "0";
            TaxableAmount = "0";
            GrossAmount = "0";
        }
    }
	#endregion Summary

	#region misc structures
    public struct Allowance
    {
        public string Percentage;
        public string AllowanceAmount;
        public string OriginalAmount;
    }
    public struct Charge
    {
        public string Percentage;
        public string ChargeAmount;
        public string OriginalAmount;
    }    
    /// <summary>
    /// Party is a struct, so passing Parties.Seller to SetPartner hands over a copy, and changes
    /// made there do not reach the document.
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
        public string BankCode;
        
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
	
	public struct _Order
    {
        public string BuyerOrderNumber;
        public string BuyerOrderDate;
    }
	#endregion misc structures
	#endregion групи декларации
	
	/// <summary>
	/// Writes leaf elements through the shared writer and applies the rules for truncation and for
	/// skipping blanks. All structure is still written directly on xmlWriter by the Write methods.
	/// </summary>
	internal class xmlObj
	{
		private XmlWriter _xmlWriter;
		
		public xmlObj(XmlWriter xmlWriter)
		{
		_xmlWriter = xmlWriter;
		}
		
        /// <summary>
        /// With dontWriteEmpty set, null, empty and whitespace-only values produce no element at
        /// all; "  " is skipped here but written as is by the two-argument overload. With the flag
        /// false, this simply forwards.
        /// </summary>
        public void WriteElementString(string elementName, string elementValue, bool dontWriteEmpty)
        {
			if (String.IsNullOrEmpty(elementValue) && dontWriteEmpty) return;
			if (elementValue != null && elementValue.Trim().Length == 0 && dontWriteEmpty) return;
			WriteElementString(elementName,elementValue);
		}

		public void WriteElementString(string elementName, string elementValue)
        	{
        	// Every value is cut to its first 35 characters, so a 40-character name loses its last
        	// 5. A null value produces an empty element.
        	if (!String.IsNullOrEmpty(elementValue) && elementValue.Length > 35)
        	{
        	elementValue = elementValue.Substring(0,35);
        	}
        	_xmlWriter.WriteElementString(elementName,elementValue);
		} 
	}
	
	#endregion методи
	
	#region Import

	public void LoadXML(string dataFile)
	{
        this.processingFile = dataFile;
		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
		// Without a resolver, Load does not fetch external DTDs or entities that the file refers
		// to.
		doc.XmlResolver = null;
		try
		{
			// Any failure to load or parse is logged and swallowed, so the caller gets a partly
			// filled or empty model and no exception; processingFile is set even then.
			doc.Load(dataFile);
			foreach (XmlNode n in doc.ChildNodes)
			{
				// Only top-level nodes whose name contains "Document" are parsed; the match is
				// case-sensitive, and the XML declaration node is skipped.
				if (n.Name.Contains("Document")) Import(n);
			}
		}
		catch (Exception ex)
		{
			Logger.RegisterMessage(this, ex);
		}
		doc = null;
	}

	public void Import(XmlNode xmlNode)
	{
		ParseNode(xmlNode);
	}

	/// <summary>
	/// Reads the direct children of a document node. head fills the header and parties, and each
	/// body row becomes a new LineItem. Each child is wrapped in its own try, so one bad child is
	/// logged and the rest are still read. Unknown names are ignored, a repeated element overwrites
	/// the earlier one, and all values stay as text, without parsing.
	/// </summary>
	public void ParseNode(XmlNode xmlNode)
	{
		foreach (XmlNode node1 in xmlNode.ChildNodes)
		{
			try
			{
			switch (node1.Name)
			{
				case "head" :
					foreach (XmlNode node2 in node1.ChildNodes)
					{
						switch (node2.Name)
						{
							case "id":
								this.Header.DocumentNumber = node2.InnerText;
								break;
							case "date":
								this.Header.DocumentDate = node2.InnerText;
								break;
							case "releasedate":
								// releasedate is stored as the expected delivery date, which
								// CreateOrder prefers over DocumentDate as the order date.
								this.Header.ExpectedDeliveryDate = node2.InnerText;
								break;
							case "fiscalcode_f":
								this.Parties.Seller.CompanyRegistrationNumber = node2.InnerText;
								break;
							case "fiscalcode_c":
								this.Parties.Buyer.CompanyRegistrationNumber = node2.InnerText;
								break;
							// On import the _f fields fill Seller, _c fill Buyer and _t fill
							// DeliveryPoint.
							case "fiscalcode_t":
								this.Parties.DeliveryPoint.CompanyRegistrationNumber = node2.InnerText;
								break;
							case "VATcode_f":
								this.Parties.Seller.TaxID = node2.InnerText;
								break;
							case "VATcode_c":
								this.Parties.Buyer.TaxID = node2.InnerText;
								break;
							case "VATcode_t":
								this.Parties.DeliveryPoint.TaxID = node2.InnerText;
								break;
							case "name_f":
								this.Parties.Seller.Name = node2.InnerText;
								break;
							case "name_c":
								this.Parties.Buyer.Name = node2.InnerText;
								break;
							case "name_t":
								this.Parties.DeliveryPoint.Name = node2.InnerText;
								break;
							case "address_f":
								this.Parties.Seller.StreetAndNumber = node2.InnerText;
								break;
							case "bankCod_f":
								this.Parties.Seller.BankCode = node2.InnerText;
								break;
							case "bankName_f":
								this.Parties.Seller.BankName = node2.InnerText;
								break;
							case "bankCont_f":
								this.Parties.Seller.AccountNumber = node2.InnerText;
								break;
							case "address_c":
								this.Parties.Buyer.StreetAndNumber = node2.InnerText;
								break;
							case "bankCod_c":
								this.Parties.Buyer.BankCode = node2.InnerText;
								break;
							case "bankName_c":
								this.Parties.Buyer.BankName = node2.InnerText;
								break;
							case "bankCont_c":
								this.Parties.Buyer.AccountNumber = node2.InnerText;
								break;
							case "address_t":
								this.Parties.DeliveryPoint.StreetAndNumber = node2.InnerText;
								break;
							case "bankCod_t":
								this.Parties.DeliveryPoint.BankCode = node2.InnerText;
								break;
							case "bankName_t":
								this.Parties.DeliveryPoint.BankName = node2.InnerText;
								break;
							case "bankCont_t":
								this.Parties.DeliveryPoint.AccountNumber = node2.InnerText;
								break;
							case "delegationNumber":
								this.Parties.Buyer.DelegationNumber = node2.InnerText;
								break;
							case "delegationDate":
								this.Parties.Buyer.DelegationDate = node2.InnerText;
								break;
							case "delegationName":
								this.Parties.Buyer.DelegationName = node2.InnerText;
								break;
						}
					}
					break;
				case "body" :
					foreach (XmlNode node2 in node1.ChildNodes)
					{
						switch (node2.Name)
						{
							// quantity and totalamount become InvoiceQuantity and GrossAmount,
							// from which CreateReceivingAdvice later derives the unit price.
							case "row" :
								LineItem li = new LineItem();
								foreach (XmlNode node3 in node2.ChildNodes)
								{
									switch (node3.Name)
									{
										case "rownumber" :
												li.Line_Item.LineNumber = node3.InnerText;
												break;
										case "barcodeprod":
												li.Line_Item.EAN = node3.InnerText;
												break;
										case "codeprod":
												li.Line_Item.SupplierItemCode = node3.InnerText;
												break;
										case "nameprod":
												li.Line_Item.ItemDescription = node3.InnerText;
												break;
										case "quantity":
												li.Line_Item.InvoiceQuantity = node3.InnerText;
												break;
										case "um":
												li.Line_Item.UnitOfMeasure = node3.InnerText;
												break;										
										case "priceperunit":
												li.Line_Item.InvoiceUnitNetPrice = node3.InnerText;
												break;
										case "VATrate":
												li.Line_Item.TaxRate = node3.InnerText;
												break;
										case "amountVAT":
												li.Line_Item.TaxAmount = node3.InnerText;
												break;
										case "amount":
												li.Line_Item.NetAmount = node3.InnerText;
												break;
										case "totalamount":
												li.Line_Item.GrossAmount = node3.InnerText;
												break;										
									}
								}
								this.LineItems.Add(li);
								break;
						}
					}
					break;
			}
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
			}
		}
	}
    	
	/// <summary>
	/// Reads one Line node of the structured layouts, filling the item, order, delivery, allowance
	/// and charge parts of one LineItem. The line is appended only after all its children are read;
	/// on any exception only the message is logged and the line is dropped.
	/// </summary>
	private void ParseLineItem(XmlNode node1)
	{
		LineItem li = new LineItem();
		try
		{
			foreach (XmlNode node2 in node1.ChildNodes)
			{
				switch (node2.Name)
				{
					case "Line-Item" :
						foreach (XmlNode node3 in node2.ChildNodes)
						{
							switch (node3.Name)
							{
								case "LineNumber" :
									li.Line_Item.LineNumber = node3.InnerText;
									break;
								case "EAN" :
									li.Line_Item.EAN = node3.InnerText;
									break;
								case "BuyerItemCode" :
									li.Line_Item.BuyerItemCode = node3.InnerText;
									break;
								case "SupplierItemCode" :
									li.Line_Item.SupplierItemCode = node3.InnerText;
									break;
								case "ItemDescription" :
									li.Line_Item.ItemDescription = node3.InnerText;
									break;
								case "ItemType" :
									li.Line_Item.ItemType = node3.InnerText;
									break;
								case "PackageType" :
									li.Line_Item.PackageType = node3.InnerText;
									break;
								case "OrderedQuantity" :
									li.Line_Item.OrderedQuantity = node3.InnerText;
									break;
								case "InvoiceQuantity" :
									li.Line_Item.InvoiceQuantity = node3.InnerText;
									break;
								case "OrderedUnitPacksize" :
									li.Line_Item.OrderedUnitPacksize = node3.InnerText;
									break;
								case "InvoiceUnitPacksize" :
									li.Line_Item.InvoiceUnitPacksize = node3.InnerText;
									break;
								case "UnitOfMeasure" :
									li.Line_Item.UnitOfMeasure = node3.InnerText;
									break;
								case "UnitPackSize" :
									li.Line_Item.UnitPackSize = node3.InnerText;
									break;
								case "OrderedUnitNetPrice" :
									li.Line_Item.OrderedUnitNetPrice = node3.InnerText;
									break;
								case "InvoiceUnitNetPrice" :
									li.Line_Item.InvoiceUnitNetPrice = node3.InnerText;
									break;
								case "InvoiceUnitGrossPrice" :
									li.Line_Item.InvoiceUnitGrossPrice = node3.InnerText;
									break;
								case "TaxRate" :
									li.Line_Item.TaxRate = node3.InnerText;
									break;
								case "TaxCategoryCode" :
									li.Line_Item.TaxCategoryCode = node3.InnerText;
									break;
								case "TaxAmount" :
									li.Line_Item.TaxAmount = node3.InnerText;
									break;
								case "NetAmount" :
									li.Line_Item.NetAmount = node3.InnerText;
									break;
								case "GrossAmount" :
									li.Line_Item.GrossAmount = node3.InnerText;
									break;
								case "PromotionReference" :
									li.Line_Item.PromotionReference = node3.InnerText;
									break;
								case "ExpectedDeliveryDate" :
									li.Line_Item.ExpectedDeliveryDate = node3.InnerText;
									break;
								case "ExpectedDeliveryTime" :
									li.Line_Item.ExpectedDeliveryTime = node3.InnerText;
									break;
								case "BuyerOrderNumber" :
									li.Line_Item.BuyerOrderNumber = node3.InnerText;
									break;
								case "DeliveredQuantity" :
									li.Line_Item.DeliveredQuantity = node3.InnerText;
									break;
								case "AcceptedQuantity" :
									li.Line_Item.AcceptedQuantity = node3.InnerText;
									break;
								case "QuantityReceived" :
									li.Line_Item.QuantityReceived = node3.InnerText;
									break;
								case "QuantityVariance" :
									li.Line_Item.QuantityVariance = node3.InnerText;
									break;
								case "QuantityDespatched" :
									li.Line_Item.QuantityDespatched = node3.InnerText;
									break;
								case "LotNumber" :
									li.Line_Item.LotNumber = node3.InnerText;
									break;
								case "ExpiryDate" :
									li.Line_Item.ExpiryDate = node3.InnerText;
									break;	
							}
						}
						break;
					case "Line-Order" :
						foreach (XmlNode node3 in node2.ChildNodes)
						{
							switch(node3.Name)
							{
								case "BuyerOrderDate" :
									li.Line_Order.BuyerOrderDate = node3.InnerText;
									break;
								case "BuyerOrderNumber" :
									li.Line_Order.BuyerOrderNumber = node3.InnerText;
									break;
							}
						}					
						break;
					case "Line-Delivery" :
						foreach (XmlNode node3 in node2.ChildNodes)
						{
							switch (node3.Name)
							{
								case "DespatchAdviceNumber" :
									li.Line_Delivery.DespatchAdviceNumber = node3.InnerText;
									break;
								case "DespatchAdviceDate" :
									li.Line_Delivery.DespatchAdviceDate = node3.InnerText;
									break;
								case "ReceivingAdviceNumber" :
									li.Line_Delivery.ReceivingAdviceNumber = node3.InnerText;
									break;
								case "ReceivingAdviceDate" :
									li.Line_Delivery.ReceivingAdviceDate = node3.InnerText;
									break;
							}
						}					
						break;
					case "Line-Allowance" :
						foreach (XmlNode node3 in node2.ChildNodes)
						{
							switch (node3.Name)
							{
								case "Percentage" :
									li.Line_Allowance.Percentage = node3.InnerText;
									break;
								case "AllowanceAmount" :
									li.Line_Allowance.AllowanceAmount = node3.InnerText;
									break;
								case "OriginalAmount" :
									li.Line_Allowance.OriginalAmount = node3.InnerText;
									break;
							}
						}					
						break;
					case "Line-Charge" :
						foreach (XmlNode node3 in node2.ChildNodes)
						{
							switch (node3.Name)
							{
								case "Percentage" :
									li.Line_Charge.Percentage = node3.InnerText;
									break;
								case "ChargeAmount" :
									li.Line_Charge.ChargeAmount = node3.InnerText;
									break;
								case "OriginalAmount" :
									li.Line_Charge.OriginalAmount = node3.InnerText;
									break;
							}
						}					
						break;
				}
			}
			this.LineItems.Add(li);
		}
		catch (Exception ex)
		{
			Logger.RegisterMessage(this, ex.Message);
		}
	}

	#endregion Import
	
    #region Create operation

    /// <summary>
    /// Imports always become a receiving advice, meaning a purchase delivery, whatever
    /// mainOperationType holds. The model must already be filled by LoadXML.
    /// </summary>
    public void CreateOperation()
    {
        this.CreateReceivingAdvice();
    }

    /// <summary>
    /// Saves an imported order. It picks the partner and the object from the ILNs and skips
    /// duplicates by a note built from the partner ID and the document number. It adds one line per
    /// item with a resolved price and quantity, copies the source file, and saves; if the partner
    /// or object cannot be found, it returns without saving anything.
    /// </summary>
    private void CreateOrder()
    {
        this.mainOperationType = MIOperation.Order;
        // A partner whose CardNumber equals the buyer ILN and whose Code equals the delivery point
        // ILN means the delivery point is looked up as the partner; otherwise the buyer is. Since
        // GetPartnerID returns 1 for an unknown code, an unknown ILN resolves to partner 1
        // whenever that Find succeeds.
        long AlternativeIDD = GetAlternativePartnerID(this.Parties.DeliveryPoint.ILN, this.Parties.Buyer.ILN);
        if (AlternativeIDD > 1)
        {
            if (GlobalData.WHPro.partners.Find(this.GetPartnerID(this.Parties.DeliveryPoint.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        }
        else
        {
            if (GlobalData.WHPro.partners.Find(this.GetPartnerID(this.Parties.Buyer.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        }
        if (GlobalData.WHPro.objects.Find(this.GetObjectID(this.Parties.Seller.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        // The note is "ORDER", the partner ID padded to four digits and the document number:
        // partner 37 with document "A15" gives "ORDER0037A15". OrderExist checks this note, so
        // importing the same file again does nothing.
        string note = "ORDER" + GlobalData.WHPro.partners.Partner.ID.ToString("0000") + this.Header.DocumentNumber;
        if (this.OrderExist(note)) return;
        this._orderOperation = new JalreTia.Operations.OrderOperation(GlobalData.WHPro);
        this._orderOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
        // The order date is the expected delivery date when the file has one, otherwise the
        // document date. Both are parsed with the current culture.
        this._orderOperation.baseOperation.DocDate = DateTime.Parse(!String.IsNullOrEmpty(this.Header.ExpectedDeliveryDate) ? this.Header.ExpectedDeliveryDate : this.Header.DocumentDate);
        this._orderOperation.baseOperation.DocNote = note;
        foreach (LineItem li in this.LineItems)
        {
            int gID = this.GetGoodID(li.Line_Item.EAN);
			GlobalData.WHPro.goods.Find(gID);
			double price = GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
			// GetGoodID returns 1 when no barcode matches, and only then does the ordered net
			// price from the file replace the partner's price, if one was sent.
			if (gID == 1)
			{
			   price = !String.IsNullOrEmpty(li.Line_Item.OrderedUnitNetPrice) ? Convert.ToDouble(li.Line_Item.OrderedUnitNetPrice) : GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
			}
            // Converts ordered units to stock units. For transport units, 5 units with a pack size
            // of 12 give 60, and without a pack size the good's Ratio is used instead. For other
            // package types, customer partners are multiplied by Ratio. A missing OrderedQuantity
            // converts to 0.
            double qtty = Convert.ToDouble(li.Line_Item.OrderedQuantity);
            if (li.Line_Item.PackageType == "TU")
            {
                if (String.IsNullOrEmpty(li.Line_Item.OrderedUnitPacksize))
                {
                    qtty = Convert.ToDouble(li.Line_Item.OrderedQuantity) * GlobalData.WHPro.goods.Good.Ratio;
                }
                else
                {
                    qtty = Convert.ToDouble(li.Line_Item.OrderedQuantity) * Convert.ToDouble(li.Line_Item.OrderedUnitPacksize);
                }
            }
            else
            {
                if (GlobalData.WHPro.partners.Partner.Type == PartnerType.Customer)
                {
                    qtty = Convert.ToDouble(li.Line_Item.OrderedQuantity) * GlobalData.WHPro.goods.Good.Ratio;
                }                
            }
            this._orderOperation.AddByID(gID, qtty, price);
        }
        // The source file is copied under the note's name, with characters that are not allowed in
        // file names replaced, before Save runs, and it overwrites any earlier copy.
        File.Copy(this.processingFile, this.XmlDatabaseFolder + "\\" + ToFileName(note) + ".xml", true);
        if (this._orderOperation.Save())
        {
            // After a successful save, the new order's operations rows get a fixed lot.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Operations SET LotID = 1, Lot = ' ' WHERE OperType = 19 AND Acct = " + this._orderOperation.DocNumber);
        }
        else
        {
            // On failure, the only feedback is a message box with the name of the invalid column;
            // nothing is logged.
            if (this._orderOperation.InvalidData.HasValue) MessageBox.Show(this._orderOperation.InvalidData.Value.ColumnName);
        }
    }

    /// <summary>
    /// Records the imported invoice in documents. It must run after the delivery is saved, because
    /// it finds that delivery's Acct and OperType through the note "Purchase " plus the original
    /// document number. Both stay 0 when no operation matches. The lookup has to happen before
    /// DocumentNumber is rewritten below, or the note would no longer match.
    /// </summary>
    private void CreateInvoice()
    {
        long acct = 0;
        long operType = 0;
        DataSet dsAcct = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct, OperType FROM operations WHERE Note = ?", new object[] { "Purchase " + this.Header.DocumentNumber });
        if (dsAcct.Tables[0].Rows.Count > 0)
        {
            acct = Convert.ToInt32(dsAcct.Tables[0].Rows[0]["Acct"]);
            operType = Convert.ToInt32(dsAcct.Tables[0].Rows[0]["OperType"]);
        }
        long documentNumber;
        // Only the digits are kept: "INV-00123/A" becomes 123 and then "0000000123". With no
        // digits, or a number too large for long, TryParse leaves 0 and the number becomes
        // "0000000000". This rewrites Header.DocumentNumber in the model.
        long.TryParse(System.Text.RegularExpressions.Regex.Replace(Header.DocumentNumber,"[^\\d]+",""), out documentNumber);
        this.Header.DocumentNumber = documentNumber.ToString("0000000000");
        // The same digits-only number serves as both the internal and the external invoice number,
        // every date is the document date, the seller's name fills both Recipient and Provider,
        // and unused text columns get a single space.
        GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO documents(Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, ExternalInvoiceDate, ExternalInvoiceNumber, PaymentType, Recipient, EGN, Provider, TaxDate, Reason, Description, Place) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", 
        acct, this.Header.DocumentNumber, operType, Convert.ToDateTime(this.Header.DocumentDate), 0, Convert.ToDateTime(this.Header.DocumentDate), this.Header.DocumentNumber, 1, Parties.Seller.Name, " ", Parties.Seller.Name, Convert.ToDateTime(this.Header.DocumentDate), " ", " ", " ");
    }

    /// <summary>
    /// Saves an imported despatch advice as a sale. The note "DespatchAdvice " plus the document
    /// number blocks repeats. The buyer ILN must match a partner Code and the seller ILN must
    /// resolve to an object, or nothing is saved.
    /// </summary>
    private void CreateDespatchAdvice()
    {
        if (SaleExist(this.Header.DocumentNumber)) return;
        if (GlobalData.WHPro.partners.Find(this.GetPartnerID(this.Parties.Buyer.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        if (GlobalData.WHPro.objects.Find(this.GetObjectID(this.Parties.Seller.ILN)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        this._saleOperation = new JalreTia.Operations.SaleOperation(GlobalData.WHPro);
        this._saleOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
        this._saleOperation.baseOperation.DocDate = DateTime.Parse(this.Header.DocumentDate);
        this._saleOperation.baseOperation.DocNote = "DespatchAdvice " + this.Header.DocumentNumber;
        foreach (LineItem li in this.LineItems)
        {
            int gID = this.GetGoodID(li.Line_Item.EAN);
            double qtty = 0;
            // Transport units with a pack size above 1 are multiplied by UnitPackSize, so 3
            // despatched with UnitPackSize 6 gives 18. A missing pack size converts to 0 and takes
            // the plain quantity.
            if (li.Line_Item.PackageType == "TU" && Convert.ToDouble(li.Line_Item.OrderedUnitPacksize) > 1)
            {
                qtty = Convert.ToDouble(li.Line_Item.QuantityDespatched) * Convert.ToDouble(li.Line_Item.UnitPackSize);
            }
            else
            {
                qtty = Convert.ToDouble(li.Line_Item.QuantityDespatched);                
            }
            this._saleOperation.AddByID(gID, qtty);
        }
        if (this._saleOperation.Save()) return;
        if (this._saleOperation.InvalidData.HasValue) MessageBox.Show(this._saleOperation.InvalidData.Value.ColumnName);
    }

    /// <summary>
    /// Saves an imported invoice as a purchase delivery from the seller. It skips the invoice if a
    /// delivery with the same "Purchase " note exists. It finds or creates the supplier and the
    /// goods, selects the receiving object, adds the lines, and writes the documents row only when
    /// the save succeeds.
    /// </summary>
    private void CreateReceivingAdvice()
    {
        if (this.PurchaseExist(this.Header.DocumentNumber)) return;
        this.SetPartner(this.Parties.Seller);
        this.SetObject();
        this._deliveryOperation = new JalreTia.Operations.DeliveryOperation(GlobalData.WHPro);
        this._deliveryOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
        this._deliveryOperation.baseOperation.DocDate = DateTime.Parse(this.Header.DocumentDate);
        this._deliveryOperation.baseOperation.DocNote = "Purchase " + this.Header.DocumentNumber;
        foreach (LineItem li in this.LineItems)
        {
            // SetGood leaves the matched or newly added good as the current one, and the next line
            // reads its ID from there.
            this.SetGood(li);
            int gID = GlobalData.WHPro.goods.Good.ID;
            double qtty = 0;
            qtty = Convert.ToDouble(li.Line_Item.InvoiceQuantity);
            // The unit price is the line total divided by the quantity: totalamount 24.00 with
            // quantity 2 gives 12. A quantity of 0 divides a double by zero and gives Infinity or
            // NaN, not an exception.
            double price = Convert.ToDouble(li.Line_Item.GrossAmount) / qtty;
            this._deliveryOperation.AddByID(gID, qtty, price);
        }
        if (this._deliveryOperation.Save())
        {
            CreateInvoice();
        }
        else
        {
            if (this._deliveryOperation.InvalidData.HasValue) MessageBox.Show(this._deliveryOperation.InvalidData.Value.ColumnName);
        }
    }
	/// <summary>
	/// Replaces each character that is not allowed in file names with an underscore, so
	/// "ORDER0037A/15" becomes "ORDER0037A_15" on Windows.
	/// </summary>
	private static string ToFileName(string name)
	{
		foreach (char c in Path.GetInvalidFileNameChars())
		{
			name = name.Replace(c, '_');
		}
		return name;
	}

	private bool OrderExist(string id)
	{
		// An order counts as existing when any operations row with OperType 19 has exactly this
		// note; a null id is compared as an empty string.
		DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = ?", new object[] { id ?? "" });
		return (ds.Tables[0].Rows.Count > 0);
	}
	
	private bool SaleExist(string id)
	{
		// Uses the same "DespatchAdvice " prefix that CreateDespatchAdvice writes into the sale's
		// note, so the two must stay in step.
		DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note = ?", new object[] { "DespatchAdvice " + id });
		return (ds.Tables[0].Rows.Count > 0);
	}
	
	private bool PurchaseExist(string id)
	{
		// Uses the same "Purchase " prefix that CreateReceivingAdvice writes and CreateInvoice
		// searches for.
		DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 1 AND a.Note = ?", new object[] { "Purchase " + id });
		return (ds.Tables[0].Rows.Count > 0);
	}
	
	/// <summary>
	/// Returns the first good whose Barcode1 or Barcode2 equals the code, or whose Barcode3
	/// contains it. It returns 1 when nothing matches or the ID is NULL, so callers treat 1 as "not
	/// found". A null code becomes the pattern "%%", which matches any good with a non-null
	/// Barcode3.
	/// </summary>
	private int GetGoodID(string parameter)
	{
		int result = 1;
        DataSet dsGood = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Barcode1 = ? OR  Barcode2 = ? OR Barcode3 LIKE ? ", new object[] { parameter ?? "", parameter ?? "", "%" + parameter + "%" });
		if (dsGood.Tables[0].Rows.Count > 0)
        {
            if (dsGood.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
			result = Convert.ToInt32(dsGood.Tables[0].Rows[0]["ID"]);
        }
		return result;
	}
	
	/// <summary>
	/// Exact match on partner Code, with 1 standing for no match or a NULL ID. The ID is read as
	/// int and widened to long.
	/// </summary>
	private long GetPartnerID(string parameter)
	{
		int result = 1;
		DataSet dsPartner = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code = ?", new object[] { parameter ?? "" });
		if (dsPartner.Tables[0].Rows.Count > 0)
        {
            if (dsPartner.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
			result = Convert.ToInt32(dsPartner.Tables[0].Rows[0]["ID"]);
        }
		return result;
	}
	
	/// <summary>
	/// Both the card number and the code must match the same partner; otherwise the result is 1,
	/// which CreateOrder reads as "use the buyer".
	/// </summary>
	private long GetAlternativePartnerID(string code, string cardNumber)
	{
		int result = 1;
		DataSet dsPartner = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE CardNumber = ? AND Code = ?", new object[] { cardNumber ?? "", code ?? "" });
		if (dsPartner.Tables[0].Rows.Count > 0)
        {
            if (dsPartner.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
			result = Convert.ToInt32(dsPartner.Tables[0].Rows[0]["ID"]);
        }
		return result;
	}
		
	/// <summary>
	/// Matches the object Code exactly. When no row matches and ServerObject names an object that
	/// Find can locate, that object's ID is returned instead; otherwise the result is 1.
	/// </summary>
	private long GetObjectID(string parameter)
	{
		int result = 1;
		DataSet dsObject = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code = ?", new object[] { parameter ?? "" });
		if (dsObject.Tables[0].Rows.Count > 0)
        {
            if (dsObject.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
			result = Convert.ToInt32(dsObject.Tables[0].Rows[0]["ID"]);
        }
        else
        {
            if (!String.IsNullOrEmpty(ServerObject) && GlobalData.WHPro.objects.Find(ServerObject) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) result = GlobalData.WHPro.objects.Object.ID;
        }
		return result;
	}
    
    /// <summary>
    /// Maps the local unit names "кг"/"кг." to KGM and "литър"/"л"/"л." to LTR. Matching is exact
    /// and case-sensitive, so "Кг", an empty string or null all fall through to PCE.
    /// </summary>
    private string GetUnifiedMeasure(string measure)
    {
        string result = "PCE";

        switch (measure)
        {
            case "кг.":
            case "кг":
                result = "KGM";
                break;
            case "литър":
            case "л":
            case "л.":
                result = "LTR";
                break;
            default :
                result = "PCE";
                break;
        }

        return result;
    }
	/// <summary>
	/// Makes the line's good current. It searches first by EAN and then, only if that fails, by
	/// supplier code. A hit is overwritten with the file's non-empty values and saved. A miss
	/// creates a new good for sale with zero prices, Ratio 1 and default text fields.
	/// </summary>
	private void SetGood(LineItem item)
	{
		TGood good = new TGood();
		if (GlobalData.WHPro.goods.Find(item.Line_Item.EAN) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful || GlobalData.WHPro.goods.Find(item.Line_Item.SupplierItemCode) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful)
		{
			good = GlobalData.WHPro.goods.Good;
			if (!String.IsNullOrEmpty(item.Line_Item.UnitOfMeasure)) good.Measure1 = item.Line_Item.UnitOfMeasure;
			if (!String.IsNullOrEmpty(item.Line_Item.ItemDescription)) good.Name = item.Line_Item.ItemDescription;
			if (!String.IsNullOrEmpty(item.Line_Item.EAN)) good.BarCode1 = item.Line_Item.EAN;
			if (!String.IsNullOrEmpty(item.Line_Item.SupplierItemCode)) good.Code = item.Line_Item.SupplierItemCode;
            // Each value is trimmed and then given one trailing space before being stored. Name2
            // receives the good's DisplayName, which this method does not change for an existing
            // good.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE Goods SET Code = ?, Barcode1 = ?, Name = ?,  Name2 = ?, Measure1 = ?  WHERE ID = ?",good.Code.Trim() + " ", good.BarCode1.Trim() + " ", good.Name.Trim() + " ", good.DisplayName.Trim() + " ", good.Measure1.Trim() + " ", good.ID);
		}
		else
		{
			good.GroupID = -1;
            good.Type = GoodType.GoodForSale;
			good.IsRecipe = false;
			good.IsVeryUsed = true;
			good.Measure2 = "pcs";
			good.MinQtty = 0;
			good.NominalQtty = 0;
			good.PriceIn = 0;
			good.PriceOut = 0;
			good.PriceOut1 = 0;
			good.PriceOut2 = 0;
			good.PriceOut3 = 0;
			good.PriceOut4 = 0;
			good.PriceOut5 = 0;
			good.PriceOut6 = 0;
			good.PriceOut7 = 0;
			good.PriceOut8 = 0;
			good.PriceOut9 = 0;
			good.PriceOut10 = 0;
			good.BarCode2 = " ";
			good.BarCode3 = " ";
			good.Catalog1 = " ";
			good.Catalog2 = " ";
			good.Catalog3 = " ";
			good.Ratio = 1;
			good.Code = !String.IsNullOrEmpty(item.Line_Item.SupplierItemCode) ? item.Line_Item.SupplierItemCode : " ";
			// A new good takes the unit from the file as is, without GetUnifiedMeasure, and uses
			// "pcs" only when the file gives none.
			good.Measure1 = !String.IsNullOrEmpty(item.Line_Item.UnitOfMeasure) ? item.Line_Item.UnitOfMeasure : "pcs";
			good.Name = !String.IsNullOrEmpty(item.Line_Item.ItemDescription) ? item.Line_Item.ItemDescription : " ";
			good.DisplayName = !String.IsNullOrEmpty(item.Line_Item.ItemDescription) ? item.Line_Item.ItemDescription : " ";
			good.BarCode1 = !String.IsNullOrEmpty(item.Line_Item.EAN) ? item.Line_Item.EAN : " ";
			GlobalData.WHPro.goods.Good = good;
			GlobalData.WHPro.goods.Add();
		}
	}
	
	/// <summary>
	/// Makes the supplier current. The lookup key is the company registration number. A hit gets
	/// its non-empty fields replaced and is saved with Edit. A miss becomes a new supplier whose
	/// Code is that registration number, with single spaces in fields the file does not supply. The
	/// results of Edit and Add do not stop the import.
	/// </summary>
	private void SetPartner(Party item)
	{
		TPartner partner = new TPartner();
		if (GlobalData.WHPro.partners.Find(item.CompanyRegistrationNumber) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful)
		{     
			partner = GlobalData.WHPro.partners.Partner;
			if (!String.IsNullOrEmpty(item.Name)) partner.Company = item.Name;
			if (!String.IsNullOrEmpty(item.CompanyRegistrationNumber)) partner.Bulstat = item.CompanyRegistrationNumber;
			if (!String.IsNullOrEmpty(item.StreetAndNumber)) partner.Address = item.StreetAndNumber;
			if (!String.IsNullOrEmpty(item.TaxID)) partner.TaxNo = item.TaxID;
			if (!String.IsNullOrEmpty(item.AccountNumber)) partner.BankAcct = item.AccountNumber;
			if (!String.IsNullOrEmpty(item.BankCode)) partner.BankCode = item.BankCode;
            if (!String.IsNullOrEmpty(item.BankName)) partner.BankName = item.BankName;            
			GlobalData.WHPro.partners.Partner = partner;
			if (!GlobalData.WHPro.partners.Edit())
            {                
            }
		}
		else
		{
			partner.Code = " ";
			partner.Phone = " ";
			partner.Fax = " ";
			partner.email = " ";
			partner.MOL = " ";
			partner.City = " ";
			partner.DisplayCity = " ";
			partner.DisplayPhone = " ";
			partner.DisplayMOL = " ";
			partner.GroupID = -1;
			partner.PriceGroup = GoodPriceGroup.Level1;
			partner.Discount = 0;
			partner.BankVATAcct = " ";
			partner.Type = PartnerType.Supplier;
			partner.Note1 = " ";
			partner.Note2 = " ";
			partner.IsVeryUsed = true;
			partner.Disabled = false;
			partner.CardNumber = " ";
			partner.PaymentDays = 0;
			partner.BankAcct = !String.IsNullOrEmpty(item.AccountNumber) ? item.AccountNumber : " ";
			partner.BankCode = !String.IsNullOrEmpty(item.BankCode) ? item.BankCode : " ";
			partner.BankName = !String.IsNullOrEmpty(item.BankName) ? item.BankName : " ";
			partner.DisplayCompany = !String.IsNullOrEmpty(item.Name) ? item.Name : " ";
			partner.TaxNo = !String.IsNullOrEmpty(item.TaxID) ? item.TaxID : " ";
			partner.Company = !String.IsNullOrEmpty(item.Name) ? item.Name : " ";
			partner.Bulstat = !String.IsNullOrEmpty(item.CompanyRegistrationNumber) ? item.CompanyRegistrationNumber : " ";
			// This second assignment overrides the space set at the start, so a new partner's Code
			// is its registration number whenever one exists.
			partner.Code = !String.IsNullOrEmpty(item.CompanyRegistrationNumber) ? item.CompanyRegistrationNumber : " ";
			partner.Address = !String.IsNullOrEmpty(item.StreetAndNumber) ? item.StreetAndNumber : " ";
			partner.DisplayAddress = !String.IsNullOrEmpty(item.StreetAndNumber) ? item.StreetAndNumber : " ";
			GlobalData.WHPro.partners.Partner = partner;
			if (!GlobalData.WHPro.partners.Add())
            {
            }
		}
	}
	
	/// <summary>
	/// The receiving object is the one named by ServerObject; when that Find fails, object ID 1 is
	/// made current, and its own result is not checked.
	/// </summary>
	private void SetObject()
	{
        if (GlobalData.WHPro.objects.Find(this.ServerObject) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.SearchSuccessful) return;
        GlobalData.WHPro.objects.Find(1L);
	}
    #endregion Create operation

    #region поля

    /// <summary>
    /// Each Create method stores its operation here, so after Save the failure branch can read
    /// InvalidData from the same instance.
    /// </summary>
    private JalreTia.Operations.OrderOperation _orderOperation;
    private JalreTia.Operations.SaleOperation _saleOperation;
    private JalreTia.Operations.DeliveryOperation _deliveryOperation;

    #endregion поля
}
}
