/*
 * Turns one Document into exchange XML objects. A non-empty DocumentTypesList first filters by
 * type. Then come the object start, a header chosen per operation type, header-level extra values,
 * a table part of rows with row-level extra values, and, after a POS sale, a cash-receipt object.
 * Output goes to a private buffer and reaches the shared __xmlWriter only after all of it is
 * written, while LinkNumber and DictOperations change as writing proceeds. Header and rows read
 * the lookup dictionaries filled by the selection steps, and any lookup that throws drops the
 * whole document.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using JalreTia;
using JalreTia.Managers;

namespace OneSDataExchange82UKR
{
    public partial class OneSDataExchange82UKR : DeviceServer
    {
        /// <summary>
        /// Writes one document as an object element of the exchange XML through the shared writer.
        /// POS sales are followed by a second cash-receipt object. Any exception leaves the document
        /// out and is only logged (see the catch below).
        /// </summary>
        void WriteDocument(Document document)
        {
            // The type filter applies only when the selection is non-empty. An empty selection
            // exports every type. Types with no case here, such as TransferIn, are never filtered
            // out.
            if ((!String.IsNullOrEmpty(DocumentTypesList)))
            {
                // Each case that does not find its entry returns at once, before LinkNumber is
                // touched, so a filtered-out document takes no sequence number and registers
                // nothing in DictOperations.
                switch (document.DocType)
                {
                    case MIOperation.Purchase:
                        // Each check looks for the localized type name as a substring of the
                        // selection, so the selection must be stored with the same locale strings.
                        if (!DocumentTypesList.Contains(LocaleString("Purchase"))) return;
                        break;
                    case MIOperation.Sale:
                        if (!DocumentTypesList.Contains(LocaleString("Sale"))) return;
                        break;
                    case MIOperation.StockTaking:
                        if (!DocumentTypesList.Contains(LocaleString("StockTaking"))) return;
                        break;
                    case MIOperation.Transfer:
                        if (!DocumentTypesList.Contains(LocaleString("Transfer"))) return;
                        break;
                    case MIOperation.Refund:
                        if (!DocumentTypesList.Contains(LocaleString("Refund"))) return;
                        break;
                    case MIOperation.Waste:
                        if (!DocumentTypesList.Contains(LocaleString("Waste"))) return;
                        break;
                    case MIOperation.POS:
                        if (!DocumentTypesList.Contains(LocaleString("POS"))) return;
                        break;
                    case MIOperation.WriteOff:
                        if (!DocumentTypesList.Contains(LocaleString("WriteOff"))) return;
                        break;//Списание
                    // Assembly and disassembly share one "Production" selection entry.
                    case MIOperation.Assembly://Обробка - Производство
                        if (!DocumentTypesList.Contains(LocaleString("Production"))) return;
                        break;
                    case MIOperation.Dissasembly://Обробка - Разъединение
                        if (!DocumentTypesList.Contains(LocaleString("Production"))) return;
                        // Disassembly is written as Assembly so it uses the Assembly link,
                        // exchange rule, header and row layout below.
                        document.DocType = MIOperation.Assembly;
                        break;
                    case MIOperation.CreditInvoice:
                        // CreditInvoice has no case in the header or row switches below. When it
                        // passes, its object holds only the date, number and extra values, plus an
                        // empty table part if it has rows.
                        if (!DocumentTypesList.Contains(LocaleString("RefundToSupplier"))) return;
                        break;
                    case MIOperation.CashTransfer:
                        // The four cash kinds, CashTransfer, CurrencyTransfer, IncomingCash and
                        // OutgoungCash, all pass or fail on the single CashRegister entry.
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.CurrencyTransfer:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.IncomingCash://Внесение наличных в кассу
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.OutgoungCash:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.SPReceiptOfGoodsAndServices:
                        // Goods-and-services receipts are selected by the ReceivedInvoices entry,
                        // and acceptance certificates by IssuedInvoices.
                        if (!DocumentTypesList.Contains(LocaleString("ReceivedInvoices"))) return;
                        break;
                    case MIOperation.SPReceiptOfAcceptanceCertificate:
                        if (!DocumentTypesList.Contains(LocaleString("IssuedInvoices"))) return;
                        break;
                }
            }
            // The same mapping is repeated here because the filter block above is skipped when the
            // selection is empty.
            if (document.DocType == MIOperation.Dissasembly) document.DocType = MIOperation.Assembly;

            // Every element is written to the document's own buffer and copied to the shared writer
            // once the whole document is written, so a document that fails part-way leaves nothing.
            StringBuilder documentXml = new StringBuilder();
            // Fragment conformance lets the buffer hold more than one top-level object, which the
            // POS sale and its receipt need.
            XmlWriter documentWriter = XmlWriter.Create(documentXml, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment });
            // This XMLObject wraps the buffer writer, so nothing reaches __xmlWriter until the
            // copy at the end.
            XMLObject xmlObject = new XMLObject(documentWriter);
            // ss is filled only by the two bank-payment cases, with the inline account reference.
            string ss = "";
            try
            {
                // LinkNumber is incremented before use, so each object gets a new sequence number.
                // The same value is reused as the object's link number just below. OperationLink
                // and ExchangeRules must both hold an entry for the type, or the dictionary lookup
                // throws and nothing of this document is written.
                xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[document.DocType], ExchangeRules[OperationLink[document.DocType]]);
                // The link part holds the date and number. The DictOperations reference built
                // below carries the same pair with the same sequence number. If a later lookup
                // throws, the numbers already taken stay used and leave a gap in the sequence.
                xmlObject.WriteLinkStartElement(LinkNumber.ToString());
                xmlObject.WriteProperty("Дата", "Дата", document.Date);
                xmlObject.WriteProperty("Номер", "Строка", document.Number);
                xmlObject.WriteLinkEndElement();
                // This switch writes header properties per type. Every Dict lookup below throws
                // KeyNotFoundException for an unknown firm, warehouse, partner, currency, price
                // type or item, and that leaves the document out.
                switch (document.DocType)
                {
                    // In this and the later cases, fixed account and tax-purpose codes are written
                    // as plain string values through WriteProperty. References to exported objects
                    // go through WritePropertyRaw with a fragment stored by the selection steps.
                    case MIOperation.Assembly:
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийКомплектацияНоменклатуры", "Комплектация");
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        // For assembly, the finished good comes from the document header (GoodID,
                        // GoodQtty). The components come from the rows written further down.
                        xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[document.GoodID]);
                        // MeasureItems must hold the finished good's code here.
                        xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[document.GoodID]);
                        xmlObject.WriteProperty("Количество", "Число", document.GoodQtty);
                        // As in every goods document, the warehouse and the firm must both
                        // resolve.
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                        xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                        break;
                    case MIOperation.Purchase:
                        // Purchase works on the incoming side: SumIn is the total, and rows carry
                        // PriceIn with VATIn.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеТоваровУслуг", "ПокупкаКомиссия");
                        // The incoming document's date and number repeat the document's own.
                        xmlObject.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
                        xmlObject.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
                        xmlObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        // For example, rows of 2 × 10.50 and 1 × 4.00 give a SumIn of "25.00"
                        // here.
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "631");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6442");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6441");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "3711");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        // Contract is either the fragment from GetContract or "" when the partner
                        // was not exported, and it is written raw either way.
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // The partner key is Prefix plus the mapped partner ID from MakeDocument,
                        // and it must be in DictPartners.
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        break;
                    // Sale, Refund and POS work on the outgoing side: SumOut is the total, and
                    // rows carry PriceOut with VATOut.
                    case MIOperation.Sale:
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
                        // Sale writes no settlement rate or multiplicity, while Purchase and
                        // Refund set both to 1.
                        xmlObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "361");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6431");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "6811");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;
                    // Stock-taking writes no total or currency, and its rows are rebuilt from
                    // paired items below.
                    case MIOperation.StockTaking:
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        // Rows with ItemKind "1" are matched by Code to rows with ItemKind "-1".
                        // The matched "-1" row carries the surplus quantity in ContAccount, and
                        // that value is written negated as the book quantity. For example, a "1"
                        // row with Qtty 3 gives КоличествоУчет -3.0000 on its "-1" partner.
                        List<DocumentItem> plus = document.Items.FindAll(delegate(DocumentItem item) { return item.ItemKind == "1"; });                //для излишка количество учетное должно быть перенесено из минусового количества
                        List<DocumentItem> items = new List<DocumentItem>();
                        for (int k = 0; k < plus.Count; k++)
                        {
                            DocumentItem documentItem = plus[k];
                            // Find returns the first "-1" row with that code. A "1" row that has
                            // no partner is dropped.
                            DocumentItem item = document.Items.Find(delegate(DocumentItem ditem) { return ((ditem.ItemKind == "-1") && (ditem.Code.Equals(documentItem.Code))); });
                            // If two "1" rows share a code, both find the same "-1" row, so it is
                            // added twice and ContAccount holds the later quantity.
                            if (!object.Equals(item, null))
                            {
                                // ContAccount receives the Qtty string as Format produced it, for
                                // example "3.00", and the row writer parses it back with invariant
                                // culture.
                                item.ContAccount = documentItem.Qtty;
                                items.Add(item);
                            }
                        }
                        // Items is replaced, so only matched "-1" rows are exported and the rows
                        // loop below sees this reduced list. Unpaired "-1" rows are dropped as
                        // well. When no row matches, the list is empty and no table part is
                        // opened.
                        document.Items = items;
                        break;
                    // Inbound transfers share the transfer layout but are never checked by the
                    // type filter above.
                    case MIOperation.TransferIn:
                    case MIOperation.Transfer:
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        // Transfer headers write no partner, currency, contract or total.
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПеремещениеТоваров", "ТоварыПродукция");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        // For transfers, PartnerID holds a warehouse key. It is looked up in
                        // DictObjects, not DictPartners, and names the sending warehouse.
                        xmlObject.WritePropertyRaw("СкладОтправитель", Guides["Object"], DictObjects[document.PartnerID]);
                        // The receiving warehouse is the document's own ObjectID.
                        xmlObject.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.ObjectID]);
                        break;
                    case MIOperation.Refund:
                        // Refund writes the same account values as Sale and uses SumOut as its
                        // total.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        // The operation kind value is the same one Sale writes.
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровОтПокупателя", "ПродажаКомиссия");
                        xmlObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "361");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6431");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;
                    case MIOperation.Waste:
                        // Waste writes no document total, and its rows carry the incoming side,
                        // SumIn and PriceIn.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровПоставщику", "ПокупкаКомиссия");
                        xmlObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // Unlike write-off, waste needs its partner in DictPartners.
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "631");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6442");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6441");
                        xmlObject.WriteProperty("СчетУчетаДоходовБУ", "ПланСчетовСсылка.Хозрасчетный", "719");
                        xmlObject.WriteProperty("СчетУчетаРасходовБУ", "ПланСчетовСсылка.Хозрасчетный", "949");
                        break;
                    case MIOperation.POS:
                        // POS writes no partner or contract. The cash receipt written after the
                        // object carries the payment.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObject.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        // The document rate is fixed at 1 beside the cash account value.
                        xmlObject.WriteProperty("КурсДокумента", "Число", "1");
                        xmlObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "301");
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
                        break;
                    case MIOperation.WriteOff:
                        // Comments is written twice, as the comment and as the basis.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийСписаниеТоваров", "ТоварыПродукция");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        // Write-off writes no currency, partner or price type, so only the firm
                        // and the warehouse must resolve.
                        xmlObject.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObject.WriteProperty("СчетДт", "ПланСчетовСсылка.Хозрасчетный", "2821");
                        xmlObject.WriteProperty("НалоговоеНазначениеДоходовИЗатрат", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000030");
                        break;
                    case MIOperation.OutgoungCash:
                        // The bank and cash payment kinds write their own one-record payment table
                        // inside the header and close it before the generic table part below.
                        // Their total is document.Sum, which equals SumOut.
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        xmlObject.WriteProperty("СчетБанк", "ПланСчетовСсылка.Хозрасчетный", "311");
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийППИсходящее", "ОплатаПоставщику");
                        // The inline bank-account reference uses up its own sequence number. The
                        // same reference string is written as both the firm's account and the
                        // partner's account.
                        ss = "<Ссылка Нпп=\"" + (++LinkNumber) + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Расчетный счет</Значение></Свойство></Ссылка>";
                        xmlObject.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", ss);
                        xmlObject.WritePropertyRaw("СчетКонтрагента", "СправочникСсылка.БанковскиеСчета", ss);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WriteProperty("Оплачено", "Булево", "true");
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        // The same Sum is written as the document total and again as the payment
                        // and settlement amounts in the record.
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObject.WriteRecordStartElement();
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "631");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6442");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6441");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "3711");
                        xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // The record's VAT amount is written empty, and the contract is repeated
                        // inside the record.
                        xmlObject.WriteProperty("СуммаНДС", "Число", "");
                        xmlObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObject.WriteRecordEndElement();
                        xmlObject.WriteTablePartEndElement();
                        break;
                    case MIOperation.CashTransfer:
                        // CashTransfer uses the cash account value instead of a bank-account
                        // reference, so it takes no extra sequence number.
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        // Several text fields are written empty.
                        xmlObject.WriteProperty("Выдать", "Строка", "");
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObject.WriteProperty("ПоДокументу", "Строка", "");
                        xmlObject.WriteProperty("Приложение", "Строка", "");
                        xmlObject.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРКО", "ОплатаПоставщику");
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "301");
                        xmlObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObject.WriteRecordStartElement();
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "631");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6442");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6441");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "3711");
                        xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                        xmlObject.WriteProperty("СуммаНДС", "Число", "");
                        xmlObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObject.WriteRecordEndElement();
                        xmlObject.WriteTablePartEndElement();
                        break;
                    case MIOperation.CurrencyTransfer:
                        // This case has the same shape as OutgoungCash, with its own operation
                        // kind and its own set of fixed account values in the record.
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеБезналичныхДенежныхСредств", "ОплатаПокупателя");
                        // Same inline reference as for outgoing bank payments. It uses up a
                        // sequence number of its own.
                        ss = "<Ссылка Нпп=\"" + (++LinkNumber) + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>Расчетный счет</Значение></Свойство></Ссылка>";//Расчетный счет
                        xmlObject.WritePropertyRaw("СчетОрганизации", "СправочникСсылка.БанковскиеСчета", ss);
                        xmlObject.WritePropertyRaw("СчетКонтрагента", "СправочникСсылка.БанковскиеСчета", ss);
                        xmlObject.WriteProperty("СчетБанк", "ПланСчетовСсылка.Хозрасчетный", "311");
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteProperty("Оплачено", "Булево", "true");
                        xmlObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObject.WriteRecordStartElement();
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "361");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6431");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "6811");
                        xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteProperty("СуммаНДС", "Число", "");
                        xmlObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObject.WriteRecordEndElement();
                        xmlObject.WriteTablePartEndElement();
                        break;
                    case MIOperation.IncomingCash:
                        // IncomingCash resembles CashTransfer's layout, with its own operation
                        // kind and account values.
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObject.WriteProperty("Приложение", "Строка", "");
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "301");
                        xmlObject.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObject.WriteRecordStartElement();
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "362");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетУчетаНДСПодтвержденный", "ПланСчетовСсылка.Хозрасчетный", "6431");
                        xmlObject.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "6812");
                        xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                        xmlObject.WriteProperty("СуммаНДС", "Число", "");
                        xmlObject.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObject.WriteRecordEndElement();
                        xmlObject.WriteTablePartEndElement();
                        break;
                    case MIOperation.SPReceiptOfAcceptanceCertificate:
                        // Both tax-invoice kinds take SumIn as their total and point through
                        // ДокументОснование at a document written earlier in this run.
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        // The responsible user is written empty here.
                        xmlObject.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // BaseDocument must be a number already registered in DictOperations by an
                        // earlier document in this run. Otherwise the lookup throws and the
                        // invoice is left out.
                        xmlObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[document.BaseDocument]);
                        xmlObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетНДС", "ПланСчетовСсылка.Хозрасчетный", "6412");
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийНалоговаяНакладная", "ОблагаемыеОперации");
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        break;
                    case MIOperation.SPReceiptOfGoodsAndServices:
                        xmlObject.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObject.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        xmlObject.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        // BaseDocument is SrcDocID from the first row, and it must equal the Acct
                        // text of a document already written. SelectOperations writes by type,
                        // then number, so the base must belong to a type written earlier or have a
                        // lower number of this type.
                        xmlObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[document.BaseDocument]);
                        xmlObject.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                        xmlObject.WriteProperty("СчетНДС", "ПланСчетовСсылка.Хозрасчетный", "6412");
                        xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийНалоговаяНакладная", "ОблагаемыеОперации");
                        xmlObject.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        break;
                }
                // User-defined extra values for this document kind. Only header-level ones
                // (TablePart false) are written in this loop. Row-level ones are handled per row
                // below.
                List<DocumentObjectValue> values = _modifiersValues.FindAll(delegate(DocumentObjectValue item) { return item.DocumentName == OperationLink[document.DocType]; });
                for (int k = 0; k < values.Count; k++)
                {
                    DocumentObjectValue dVal = values[k];
                    DocumentObject dObject = dVal.Modifier;
                    if ((dObject.DocumentName != OperationLink[document.DocType]) || (dObject.TablePart == true)) continue;
                    if (dObject.Type.ToLower().Contains("ссылка"))//  Свойство Имя="СчетПоступления"         Тип="ПланСчетовСсылка.Хозрасчетный"
                        xmlObject.WriteProperty(dObject.Name, dObject.Type, dVal.Value);
                    else xmlObject.WriteProperty(dObject.Name, dObject.Type, dVal.Value);
                }
                // The table part is opened only when there are rows. The closing call after the
                // rows loop uses the same test, so the two conditions must stay identical or the
                // XML nesting breaks.
                if (document.Items.Count > 0)
                    switch (document.DocType)
                    {
                        case MIOperation.SPReceiptOfAcceptanceCertificate:
                            // Tax-invoice documents list their base documents as rows instead of
                            // goods.
                            xmlObject.WriteTablePartStartElement("ДокументыОснования");
                            break;
                        case MIOperation.SPReceiptOfGoodsAndServices:
                            xmlObject.WriteTablePartStartElement("ДокументыОснования");
                            break;
                        case MIOperation.Assembly:
                            xmlObject.WriteTablePartStartElement("Комплектующие");
                            break;
                        // All other types use the writer's default table-part name.
                        default: xmlObject.WriteTablePartStartElement();
                            break;
                    }
                string sOperation = "";
                // Registers this document's number against a reference built from the current
                // LinkNumber. Later tax invoices use it to point at this document. A number that
                // is already registered keeps its first reference, so a repeated document number
                // in one run resolves to the earlier document.
                if ((!DictOperations.TryGetValue(document.Number, out sOperation))) DictOperations.Add(document.Number, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Номер\" Тип=\"Строка\"><Значение>" + document.Number + "</Значение></Свойство><Свойство Имя=\"Дата\" Тип=\"Дата\"><Значение>" + document.Date + "</Значение></Свойство></Ссылка>");
                // For stock-taking this walks the reduced list built in the header step. Other
                // types walk MakeDocument's rows in order.
                foreach (DocumentItem docItem in document.Items)
                {
                    switch (document.DocType)
                    {
                        case MIOperation.SPReceiptOfAcceptanceCertificate:
                            // Code here is MakeDocument's Prefix + GetMyGoodID value, so the
                            // lookup succeeds only when that string equals a registered document
                            // number.
                            xmlObject.WriteRecordStartElement();
                            // For tax invoices, each row's Code holds a document number, not an
                            // item code. It must already be registered, or the lookup throws.
                            xmlObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[docItem.Code]);
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.SPReceiptOfGoodsAndServices:
                            xmlObject.WriteRecordStartElement();
                            // Both tax-invoice kinds write their row reference with the same
                            // document reference type.
                            xmlObject.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[docItem.Code]);
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.Assembly:
                            // Assembly rows are all of the document's items, including the
                            // incoming row already named in the header as the finished good.
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            // Assembly rows carry no price or sum, only the item, quantity,
                            // measure and an account value.
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.Purchase:
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // VATIn is already multiplied by quantity, so СуммаНДС is the row's
                            // total VAT, not a per-unit amount.
                            xmlObject.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            // item.VAT is either a DictVAT key or "0", so this lookup relies on
                            // DictVAT holding "0".
                            xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            xmlObject.WriteProperty("Сумма", "Число", docItem.SumIn);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            // The retail price comes from PriceOut even on a purchase.
                            xmlObject.WriteProperty("ЦенаВРознице", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.Sale:
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // For example, 3 × PriceOut 12.00 with VATOut 2.00 gives Сумма "36.00"
                            // and СуммаНДС "6.00".
                            xmlObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            xmlObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("СхемаРеализации", "СправочникСсылка.СхемыРеализации", "00000001");
                            xmlObject.WriteProperty("НалоговоеНазначениеДоходовИЗатрат", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000030");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.StockTaking:
                            // Stock-taking rows carry no measure, VAT or sum.
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // ContAccount was set from the paired surplus row in the header step.
                            // It is negated and formatted with four decimals, for example 2.5
                            // becomes -2.5000.
                            xmlObject.WriteProperty("КоличествоУчет", "Число", (Convert.ToDouble(docItem.ContAccount, CultureInfo.InvariantCulture) * -1d).ToString("0.0000", CultureInfo.InvariantCulture));
                            // Количество is the "-1" row's own quantity, written beside the
                            // negated surplus quantity above.
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.TransferIn:
                        case MIOperation.Transfer://Перемещение
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            // Transfer rows write both prices, and the same account value as the
                            // old and the new account.
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            xmlObject.WriteProperty("ЦенаВРознице", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НовыйСчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.Refund:
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // Refund rows take VAT, sum and price from the outgoing side, and
                            // SumIn as a cost value.
                            xmlObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            xmlObject.WriteProperty("Себестоимость", "Число", docItem.SumIn);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            xmlObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("Себестоимость", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("СебестоимостьНУ", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteProperty("НалоговоеНазначениеДоходовИЗатрат", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000030");
                            xmlObject.WriteProperty("СхемаРеализации", "СправочникСсылка.СхемыРеализации", "00000001");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.Waste:
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // Waste rows write the VAT rate but no VAT amount.
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            xmlObject.WriteProperty("Сумма", "Число", docItem.SumIn);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceIn);
                            xmlObject.WriteProperty("ЦенаВРознице", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.POS:
                            xmlObject.WriteRecordStartElement();
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // POS rows carry the same values as sale rows, with the measure
                            // written last.
                            xmlObject.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            xmlObject.WriteProperty("Сумма", "Число", docItem.SumOut);
                            xmlObject.WriteProperty("Цена", "Число", docItem.PriceOut);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("СхемаРеализации", "СправочникСсылка.СхемыРеализации", "00000001");
                            xmlObject.WriteProperty("НалоговоеНазначениеДоходовИЗатрат", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000030");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteRecordEndElement();
                            break;
                        case MIOperation.WriteOff:
                            xmlObject.WriteRecordStartElement();
                            // Write-off rows write the item, quantity, measure and fixed codes,
                            // with no price or sum.
                            xmlObject.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            xmlObject.WriteProperty("Количество", "Число", docItem.Qtty);
                            xmlObject.WriteProperty("ЕдиницаИзмерения", "СправочникСсылка.КлассификаторЕдиницИзмерения", MeasureItems[docItem.Code]);
                            xmlObject.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "2821");
                            xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                            xmlObject.WriteRecordEndElement();
                            break;
                        // Payment operations write no row properties, but their row-level extra
                        // values are still written below.
                        case MIOperation.OutgoingPayment:
                            break;
                        case MIOperation.IncomingPayment:
                            break;
                    }
                    // Row-level extra values are matched to a row by its Number. Empty values are
                    // skipped. A non-numeric Number makes Int32.Parse throw and aborts the rest of
                    // the document.
                    values = _modifiersValues.FindAll(delegate(DocumentObjectValue item) { return ((item.DocumentName == OperationLink[document.DocType]) && (Int32.Parse(item.Number) == docItem.Number) && (item.Value != "")); });
                    for (int k = 0; k < values.Count; k++)
                    {
                        DocumentObjectValue dVal = values[k];
                        DocumentObject dObject = dVal.Modifier;
                        // Only table-part extra values belong inside a row record. Header-level
                        // ones were written above.
                        if ((dObject.DocumentName != OperationLink[document.DocType]) || (dObject.TablePart == false)) continue;
                        if (dObject.Type.ToLower().Contains("ссылка"))//  Свойство Имя="СчетПоступления"         Тип="ПланСчетовСсылка.Хозрасчетный"
                            xmlObject.WriteProperty(dObject.Name, dObject.Type, dVal.Value);
                        else xmlObject.WriteProperty(dObject.Name, dObject.Type, dVal.Value);
                    }
                }
                // This closes the table part opened above under the same condition.
                if (document.Items.Count > 0) xmlObject.WriteTablePartEndElement();
                // The main object is closed only after its table part, which keeps the nesting
                // that the copy below reads back.
                xmlObject.WriteObjectEndElement();
                // A POS sale is followed by a separate cash receipt for the takings, written as
                // the incoming-cash document kind with a new sequence number. This happens only
                // after the sale object is fully closed.
                if (document.DocType == MIOperation.POS)
                {
                    // The receipt uses the IncomingCash link and rule even when cash types are
                    // excluded from the selection, so both entries must exist for every POS
                    // export.
                    xmlObject.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[MIOperation.IncomingCash], ExchangeRules[OperationLink[MIOperation.IncomingCash]]);
                    xmlObject.WriteLinkStartElement(LinkNumber.ToString());
                    xmlObject.WriteProperty("Дата", "Дата", document.Date);
                    // The receipt number is the sale number prefixed with "C", for example sale
                    // 145 gives receipt C145, so it does not collide with the sale's own number.
                    xmlObject.WriteProperty("Номер", "Строка", "C" + document.Number);
                    xmlObject.WriteLinkEndElement();
                    // The receipt takes the sale's currency, comments and firm.
                    xmlObject.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                    xmlObject.WriteProperty("Комментарий", "Строка", document.Comments);
                    xmlObject.WriteProperty("Основание", "Строка", document.Comments);
                    xmlObject.WriteProperty("Приложение", "Строка", "");
                    // The receipt's counterparty is the sale's warehouse, looked up in DictObjects
                    // with the warehouse guide type.
                    xmlObject.WritePropertyRaw("Контрагент", Guides["Object"], DictObjects[document.ObjectID]);
                    xmlObject.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ПриходДенежныхСредствРозничнаяВыручка");
                    xmlObject.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                    // The whole sale total goes into one receipt row. Its VAT amount is left
                    // empty, and the VAT rate comes from DictVAT key "0", which must exist or the
                    // sale and its receipt are left out.
                    xmlObject.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                    xmlObject.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "301");
                    // The receipt's single record sits in its own table part, which is closed
                    // before the receipt object ends.
                    xmlObject.WriteTablePartStartElement("ПриемРозничнойВыручки");
                    xmlObject.WriteRecordStartElement();
                    xmlObject.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                    xmlObject.WriteProperty("СуммаНДС", "Число", "");
                    xmlObject.WriteProperty("Сумма", "Число", document.SumOut);
                    xmlObject.WriteProperty("НалоговоеНазначение", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000033");
                    xmlObject.WriteProperty("НоменклатурнаяГруппа", "СправочникСсылка.НоменклатурныеГруппы", "00000001");
                    xmlObject.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "6432");
                    xmlObject.WriteProperty("НалоговоеНазначениеДоходовИЗатрат", "СправочникСсылка.НалоговыеНазначенияАктивовИЗатрат", "000030");
                    xmlObject.WriteProperty("СхемаРеализации", "СправочникСсылка.СхемыРеализации", "00000001");
                    xmlObject.WriteRecordEndElement();
                    xmlObject.WriteTablePartEndElement();
                    xmlObject.WriteObjectEndElement();
                }
                // Close flushes whatever the buffer writer still holds into documentXml. Reading
                // the StringBuilder before this could miss the end of the document.
                documentWriter.Close();
                // WriteNode on a reader in its initial state copies every node through to the end,
                // so both the sale and its receipt reach __xmlWriter, default attributes included.
                using (XmlReader reader = XmlReader.Create(new StringReader(documentXml.ToString()), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment }))
                    __xmlWriter.WriteNode(reader, true);
            }
            catch (Exception e)
            {
                // Only the message is logged. The exception is not rethrown, so the export
                // continues with the next document, and nothing of this one is written.
                Logger.RegisterMessage(this, e.Message);
            }
        }
    }
}
