/*
 * Helper members of the exchange server that turn warehouse records into the exchange XML and pull
 * data back from it. Database IDs of partners, objects and goods are mapped to exported codes, and
 * counterparty contracts are built once per key and cached as ready-made reference fragments.
 * Configurable modifier queries are run per document or per line, and their values are collected
 * for output. The nested XMLObject writes the property, link, object and table-part elements, and
 * its start and end calls must be paired. DictionaryW, the plain structs and the modifier classes
 * hold the data passed between these steps.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using Telbebex.Common.CommonModule;
using System.Data;
using JalreTia;
using JalreTia.Managers;
using Telbebex.Nomenclatures;


namespace OneSDataExchange82UKR
{
    #region Class OneSDataExchange82UKR
    public partial class OneSDataExchange82UKR : DeviceServer
    {
        #region Private_Methods

        /// <summary>
        /// Maps a partner database ID to its exported code through GetMyID. A non-numeric id
        /// returns "1" without querying. A query error is only logged, so the code stays null and
        /// the result falls back to the internal form.
        /// </summary>
        private string GetMyPartnerID(string id)
        {
            int i = 0;
            // The numeric check also keeps the text that is later concatenated into the query to
            // digits only.
            if (!int.TryParse(id, out i))
                return "1";
            string query = "SELECT Code FROM partners WHERE ID = " + id;
            object partner = null;
            // On failure partner stays null; for id "15" GetMyID then returns "I15" unless
            // UseInternalID is set.
            try
            {
                partner = GlobalData.WHPro.dbApp.ExecuteScalar(query);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message + " PartnerID:" + id);
            }

            return GetMyID(id, partner);
        }

        /// <summary>
        /// Same mapping for warehouse objects. A non-numeric id makes TryParse leave 0, so the
        /// query looks up ID 0, while GetMyID still receives the original string.
        /// </summary>
        private string GetMyObjectID(string id)
        {
            int objectID;
            int.TryParse(id, out objectID);
            object partner = GlobalData.WHPro.dbApp.ExecuteScalar(
                  "SELECT Code FROM objects WHERE ID = " + objectID);

            return GetMyID(id, partner);
        }

        /// <summary>
        /// Same mapping for goods, with the same fallback to ID 0 when id is not numeric.
        /// </summary>
        private string GetMyGoodID(string id)
        {
            int goodID;
            int.TryParse(id, out goodID);
            object good = GlobalData.WHPro.dbApp.ExecuteScalar(
                  "SELECT Code FROM goods WHERE ID = " + goodID);
            return GetMyID(id, good);
        }

        /// <summary>
        /// Chooses the exported identifier in this order: the raw id when UseInternalID is set,
        /// then the trimmed code if it is not blank, otherwise "I" followed by the id. For example,
        /// id 7 with code " A7 " gives "A7", and with a null or blank code it gives "I7".
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (UseInternalID)
                return id.ToString();
            else if ((code!=null)&&(!string.IsNullOrEmpty(code.ToString().Trim())))
                return code.ToString().Trim();
            else return "I" + id.ToString();
        }       


        /// <summary>
        /// Returns the XML reference to a counterparty contract for one counterparty, firm,
        /// operation and currency. The first call for a key builds the full reference and caches it
        /// in DictContracts; later calls return the cached text. The switch below folds related
        /// operations into two contract directions.
        /// </summary>
        private string GetContract(string contrAgent, string firm, MIOperation operType, string currency)
        {
            // DictContracts is created on first use, so this method works before any explicit
            // setup.
            if (DictContracts == null)
                DictContracts = new DictionaryW<string, string>();
            string contractKind = "Прочее";
            string name = "Договор " + contrAgent + " " + operType.ToString();
            string code = "";
            int nextID = 0;
            // Sales-type operations become ShipmentToCustomer with a customer contract, and
            // return, complaint and price-increase-on-income... (see below) become
            // ReceiptFromSupplier with a supplier contract. Any other operation keeps its own type
            // and the "Прочее" kind. IncreasePriceIncome is folded to ShipmentToCustomer; Return,
            // WaybillReturn and Complaint are folded to ReceiptFromSupplier.
            switch (operType)
            {
                case MIOperation.ReceiptFromSupplier: { contractKind = "СПоставщиком"; break; }
                case MIOperation.ShipmentToCustomer: { contractKind = "СПокупателем"; break; }
                case MIOperation.Sale: { operType = MIOperation.ShipmentToCustomer; contractKind = "СПокупателем"; break; }
                case MIOperation.WaybillSale: { operType = MIOperation.ShipmentToCustomer; contractKind = "СПокупателем"; break; }
                case MIOperation.Return: { operType = MIOperation.ReceiptFromSupplier; contractKind = "СПоставщиком"; break; }
                case MIOperation.WaybillReturn: { operType = MIOperation.ReceiptFromSupplier; contractKind = "СПоставщиком"; break; }
                case MIOperation.Complaint: { operType = MIOperation.ReceiptFromSupplier; contractKind = "СПоставщиком"; break; }
                case MIOperation.IncreasePriceIncome: { operType = MIOperation.ShipmentToCustomer; contractKind = "СПокупателем"; break; }
            }
            // The name is rebuilt here so that it uses the folded operation. A Sale and a Shipment
            // for the same counterparty therefore share one name and one code.
            name = "Договор " + contrAgent + " " + operType.ToString();
            string code1 = contrAgent;
            // The configured prefix is removed before the numeric test, so "P42" with prefix "P"
            // is treated as the number 42.
            if (!string.IsNullOrEmpty(Prefix))
                code1 = contrAgent.Replace(Prefix, "");
            // Worked example for a numeric counterparty, contrAgent "42" with operation value 3:
            // 42 + 10000000 formatted "00000000" gives "10000042", then "03" is appended, so the
            // key is "1000004203". The leading 1 keeps the digit count fixed, and Substring(1)
            // later drops it so the exported code is "000004203". When the code is not numeric,
            // TryParse leaves nextID at 0 and the key becomes 1000000000 + operation, so every
            // non-numeric counterparty with the same operation shares one code, and the cache key
            // then also carries the counterparty so each one keeps its own contract.
            code = int.TryParse(code1.Trim(), out nextID) ? (nextID + 10000000).ToString("00000000") + ((int)operType).ToString("00") : (nextID + 1000000000 + (int)operType).ToString("0000000000");
            // TryParse runs again here only to pick the key form. Its output into nextID is
            // overwritten below.
            string contractKey = int.TryParse(code1.Trim(), out nextID) ? code : code + " " + contrAgent;
            string res = "";
                string name2 = "";
                try
                {
                    // A contract is emitted in full only the first time its key is seen. Later
                    // calls return the same cached reference text, so each contract keeps a single
                    // ordinal in the file.
                    if (!DictContracts.TryGetValue(contractKey, out res))
                    {
                        // LinkNumber is shared with the rest of the export and supplies the next
                        // ordinal, so every new contract gets an Нпп value not used before.
                        LinkNumber++;
                        nextID = LinkNumber;
                        // The owner, currency and firm references come from DictPartners,
                        // DictCurrency and DictFirm, keyed by the raw arguments. Those entries
                        // must already have been registered. The code is written without its
                        // leading digit.
                        res = @"<Ссылка Нпп=""" + nextID + @""">" +
                         @"<Свойство Имя=""Код"" Тип=""Строка""><Значение>" + code.Substring(1) + @"</Значение></Свойство>" +
                         @"<Свойство Имя=""Наименование"" Тип=""Строка""><Значение>" + name + @"</Значение></Свойство>" +
                         @"<Свойство Имя=""ЭтоГруппа"" Тип=""Булево""><Значение>false</Значение></Свойство>" +
                         @"<Свойство Имя=""Владелец"" Тип=""СправочникСсылка.Контрагенты"">" + DictPartners[contrAgent] + @"</Свойство>" +
                         @"<Свойство Имя=""ВалютаВзаиморасчетов"" Тип=""СправочникСсылка.Валюты"">" + DictCurrency[currency] + @"</Свойство>" +
                         @"<Свойство Имя=""Организация"" Тип=""СправочникСсылка.Организации"">" + DictFirm[firm] + @"</Свойство>" +
                         @"<Свойство Имя=""ВидДоговора"" Тип=""ПеречислениеСсылка.ВидыДоговоровКонтрагентов""><Значение>" + contractKind + @"</Значение></Свойство>" +
                         @"<Свойство Имя=""СхемаНалоговогоУчета"" Тип=""СправочникСсылка.СхемыНалоговогоУчетаПоДоговорамКонтрагентов""><Значение>000001</Значение></Свойство>" +
                     @"<Свойство Имя=""ВидВзаиморасчетов"" Тип=""СправочникСсылка.ВидыВзаиморасчетов""><Значение>000000001</Значение></Свойство>" +
                         @"<Свойство Имя=""ВедениеВзаиморасчетов"" Тип=""ПеречислениеСсылка.ВедениеВзаиморасчетовПоДоговорам""><Значение>ПоДоговоруВЦелом</Значение></Свойство>" +
                            @"<Свойство Имя=""ВедениеВзаиморасчетовНУ"" Тип=""ПеречислениеСсылка.ВедениеВзаиморасчетовПоДоговорам""><Значение>ПоДоговоруВЦелом</Значение></Свойство>" +
                         @"</Ссылка>";
                        // The fragment is cached only after it has been fully built, so a lookup
                        // that fails above leaves no half-made entry.
                        DictContracts.Add(contractKey, res);
                    }
                }
                catch (Exception ex)
                {
                    name2 = ex.Message;
                    // The exception is rethrown after its message is captured, so callers still
                    // see the failure.
                    throw;
                }
            return res;
        }


        /// <summary>
        /// Passes the text through the application's translation manager and returns the localized
        /// form.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }
        #endregion

        #region DocumentModifiers
        /// <summary>
        /// Runs every header-level modifier defined for this operation's document. Each modifier's
        /// Expression is a scalar query with the operation number and acct as parameters. Each
        /// non-null result is formatted and added to _modifiersValues.
        /// </summary>
        private void ModifierExpression(MIOperation operType, int acct)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject mod = _documentModifiers[i];
                // Only modifiers whose DocumentName matches the document linked to this operation,
                // and which are not table-part modifiers, apply here.
                if ((mod.DocumentName != OperationLink[operType]) || mod.TablePart)
                    continue;
                if (string.IsNullOrEmpty(mod.Expression))
                    continue;
                // Parameters are passed in the order operation, acct, so the expression must
                // expect them in that order.
                object modValue = GlobalData.WHPro.dbApp.ExecuteScalar(mod.Expression, new object[] { (int)operType, acct });
                if (modValue == null)
                    continue;
                DocumentObjectValue value = new DocumentObjectValue();
                value.Modifier = mod;
                // The key joins the two-digit operation and the six-digit account: operation 3 and
                // acct 42 give "03000042".
                value.ID = ((int)operType).ToString("00") + acct.ToString("000000");
                double tmp;
                // Numeric results are normalised: 5.0 becomes "5" and 5.456 becomes "5.46".
                // Non-numeric results are kept as returned.
                value.Value = double.TryParse(modValue.ToString(), out tmp) ? tmp.ToString((int)tmp == tmp ? "0" : "0.00") : modValue.ToString();
                // Remove followed by Add leaves the newly computed entry at the end of the list.
                _modifiersValues.Remove(value);
                _modifiersValues.Add(value);
            }
        }

        /// <summary>
        /// Line-level counterpart of ModifierExpression. It uses only table-part modifiers, passes
        /// the good ID as an extra first parameter, and appends the good code to the key.
        /// </summary>
        private void ModifierExpressionItem(MIOperation operType, int acct, int goodID, string goodCode)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject mod = _documentModifiers[i];
                // The TablePart test is the reverse of the header version, so each modifier is
                // used by exactly one of the two methods.
                if ((mod.DocumentName != OperationLink[operType]) || (!mod.TablePart))
                    continue; 
                if (string.IsNullOrEmpty(mod.Expression))
                    continue;
                // The parameter order here is good, operation, acct.
                object modValue = GlobalData.WHPro.dbApp.ExecuteScalar(mod.Expression, new object[] { goodID, (int)operType, acct });
                if (modValue == null)
                    continue;
                DocumentObjectValue value = new DocumentObjectValue();
                value.Modifier = mod;
                // For operation 3, acct 42 and good code "A1" the key is "03000042A1".
                value.ID = ((int)operType).ToString("00") + acct.ToString("000000") + goodCode;
                double tmp;
                value.Value = double.TryParse(modValue.ToString(), out tmp) ? tmp.ToString((int)tmp == tmp ? "0" : "0.00") : modValue.ToString();
                _modifiersValues.Remove(value);
                _modifiersValues.Add(value);
            }
        }

        #endregion

        #region Get Data from ERP

        /// <summary>
        /// Reads every .xml file in GlobalExchangeFolder in the order Directory.GetFiles returns
        /// them, passes each to ParseDocument, and then marks the server as in progress.
        /// </summary>
        private void GetDataFromERP()
        {
            string[] fileNames = Directory.GetFiles(GlobalExchangeFolder, "*.xml");
            foreach (string fileName in fileNames)
                ParseDocument(fileName);
            // The state is set only after all files have been read. An exception from a file stops
            // the loop before this line.
            ServerActiveState = ServerActiveState.Progress;
        }
        

        private void ParseDocument(string fileName)
        {
        }

        /// <summary>
        /// Finds the ID of the first good whose GoodsIDField column equals code. It returns 0 when
        /// no row matches or the ID is DBNull.
        /// </summary>
        private int GetGoodID(string code)
        {
            int goodID = 0;
            // A null code is treated as empty, and single quotes are doubled, so "O'Brien" is
            // compared as 'O''Brien'.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() +" ='" + (code ?? string.Empty).Replace("'", "''") + "'",
                                          "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull))
                    return 0;
                goodID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }           
            return goodID;
        }

        /// <summary>
        /// Selects an object in the objects manager and returns the manager's current record. ID 0
        /// looks up record 1. Otherwise the object is searched by name and created with the given
        /// ID as its code when it is not found.
        /// </summary>
        private TObject SetObject(int objectID, string objectName)
        { 
        
            // The result of Find(1) is not checked, so the return value is whatever record the
            // manager holds afterwards.
            if(objectID==0)
                GlobalData.WHPro.objects.Find(1);
            else
                if (GlobalData.WHPro.objects.Find(objectName) != INomenclature.SearchResultsType.Found)
                    CreateObject(objectID, objectName);

            // This depends on Find and Add leaving the matched or newly added record in
            // objects.Object.
            return GlobalData.WHPro.objects.Object;
        }

        /// <summary>
        /// Builds an enabled, ungrouped object using price group 1, with the ID as its code and the
        /// name as both name and display name, and adds it through the manager.
        /// </summary>
        private void CreateObject(int objectID, string objectName)
        {

            TObject fmObject =  new TObject();
            fmObject.Code = objectID.ToString();
            fmObject.Disabled = false;
            fmObject.DisplayName = objectName;
            fmObject.GroupID = -1;
            fmObject.IsVeryUsed = false;
            fmObject.Name = objectName;           
            fmObject.PriceGroup = GoodPriceGroup.Price1;

            // The record must be assigned to the manager before Add, because Add takes no
            // argument. On failure only the name is shown to the user.
            GlobalData.WHPro.objects.Object = fmObject;
            if (!GlobalData.WHPro.objects.Add())
                MessageBox.Show(objectName);                                  
        }        

        /// <summary>
        /// Partner counterpart of SetObject: ID 0 looks up record 1, and otherwise the partner is
        /// searched by name and created when it is not found.
        /// </summary>
        private TPartner SetPartner(int partnerID, string partnerName)
        { 
        
            // As in SetObject, the outcome of Find(1) is not checked before the current partner is
            // returned.
            if(partnerID==0)
                GlobalData.WHPro.partners.Find(1);
            else
                if (GlobalData.WHPro.partners.Find(partnerName) != INomenclature.SearchResultsType.Found)
                    CreatePartner(partnerID, partnerName);

            return GlobalData.WHPro.partners.Partner;
        }

        /// <summary>
        /// Builds an enabled, ungrouped partner record with the ID as code and the name as company,
        /// display company and search text, then adds it through the partners manager.
        /// </summary>
        private void CreatePartner(int partnerID, string partnerName)
        {

            TPartner fmPartner =  new TPartner();

            fmPartner.Code = partnerID.ToString();
            fmPartner.Company = partnerName;
            // Text fields with no source value are set to a single space rather than left empty.
            fmPartner.Bulstat = " ";
            fmPartner.Address = " ";
            fmPartner.Phone = " ";
            fmPartner.Fax = " ";
            fmPartner.email = " ";
            fmPartner.TaxNo = " ";
            fmPartner.MOL = " ";
            fmPartner.City = " ";
            fmPartner.Search = fmPartner.Company;
            fmPartner.DisplayAddress = " ";
            fmPartner.DisplayCompany = partnerName;
            fmPartner.DisplayCity = " ";
            fmPartner.DisplayPhone = " ";
            fmPartner.DisplayMOL = " ";
            fmPartner.GroupID = -1;
            fmPartner.PriceGroup = GoodPriceGroup.Price1;
            fmPartner.Discount = 0;
            fmPartner.BankAcct = " ";
            fmPartner.BankCode = " ";
            fmPartner.BankName = " ";
            fmPartner.BankVATAcct = " ";
            fmPartner.Type = PartnerType.Partner;
            fmPartner.Note1 = " ";
            fmPartner.Note2 = " ";
            fmPartner.IsVeryUsed = false;
            fmPartner.Disabled = false;

            // The partner is assigned to the manager before Add, and a failed Add shows only the
            // partner name.
            GlobalData.WHPro.partners.Partner = fmPartner;
            if (!GlobalData.WHPro.partners.Add())
                MessageBox.Show(partnerName);
        }

        #endregion

        #region overrides
        /// <summary>
        /// The server is shown by its type name, for example in lists of devices.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
        #endregion

        #region XMLObject
        /// <summary>
        /// Thin writer for the exchange XML. It emits Свойство elements with a Значение or an empty
        /// Пусто child, Ссылка wrappers carrying an Нпп ordinal, and Объект, ТабличнаяЧасть and
        /// Запись containers. Each start call opens an element that the matching end call must
        /// close, because every end call closes the innermost open element.
        /// </summary>
        internal class XMLObject
        {
            private const string PROPERTY = "Свойство";
            private const string NAME = "Имя";
            private const string TYPE = "Тип";
            private const string VALUE = "Значение";
            private const string EMPTY = "Пусто";
            private const string LINK = "Ссылка";
            private const string ORDINAL = "Нпп";
            private const string OBJECT = "Объект";
            private const string RULENAME = "ИмяПравила";
            private const string TABLEPART = "ТабличнаяЧасть";
            private const string RECORD = "Запись";
            private const string GOODS = "Товары";

            /// <summary>
            /// The writer is supplied by the caller, who also owns its document start, end and
            /// disposal.
            /// </summary>
            private System.Xml.XmlWriter _xmlWriter;
            public String Name;
            public String Type;
            public String Value;
            public String Ordinal;
            public String RuleName;

            public XMLObject(System.Xml.XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }

            public void WriteTablePartStartElement()
            {
                _xmlWriter.WriteStartElement(TABLEPART);
                _xmlWriter.WriteAttributeString(NAME, GOODS);
            }

            public void WriteTablePartStartElement(string tablePartName)
            {
                _xmlWriter.WriteStartElement(TABLEPART);
                _xmlWriter.WriteAttributeString(NAME, tablePartName);
            }

            public void WriteTablePartEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            public void WriteRecordStartElement()
            {
                _xmlWriter.WriteStartElement(RECORD);
            }

            public void WriteRecordEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens an Объект element with its ordinal and type attributes. It stays open until
            /// WriteObjectEndElement.
            /// </summary>
            public void WriteObjectStartElement(string ordinal, string type, string rule)
            {
                _xmlWriter.WriteStartElement(OBJECT);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                _xmlWriter.WriteAttributeString(TYPE, type);
            }

            /// <summary>
            /// Closing an object also flushes the writer, so each finished object reaches the
            /// output before the next begins.
            /// </summary>
            public void WriteObjectEndElement()
            {
                _xmlWriter.WriteEndElement();
                _xmlWriter.Flush();
                // Pending window messages are processed after each object, so the form stays
                // responsive during a long export.
                System.Windows.Forms.Application.DoEvents();
            }
            /// <summary>
            /// Writes a property from the public Name, Type and Value fields, which must be set
            /// beforehand.
            /// </summary>
            public void WriteProperty()
            {
                WriteProperty(this.Name, this.Type, this.Value);
            }

            public void WriteProperty(string name, string type, string value)
            {
                WriteProperty(name, type, value, null);
            }

            /// <summary>
            /// Writes one property, trimming the value first. A null or blank value produces an
            /// empty Пусто child. The Ссылка wrapper with the ordinal is added only when both the
            /// ordinal and the value are non-empty. For example, ("Код", "Строка", " 12 ", "5")
            /// gives &lt;Ссылка Нпп="5"&gt;&lt;Свойство
            /// ...&gt;&lt;Значение&gt;12&lt;/Значение&gt;&lt;/Свойство&gt;&lt;/Ссылка&gt;.
            /// </summary>
            public void WriteProperty(string name, string type, string value, string ordinal)
            {
                if (value != null)
                    value = value.Trim();
                // The same condition is tested again at the end, so the wrapper is closed exactly
                // when it was opened.
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(LINK);
                    _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                }
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                // The value text is escaped by WriteString, so characters such as < and & are safe
                // here.
                if (string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(VALUE);
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();
                // This close belongs to the Ссылка opened above and must follow the Свойство
                // close.
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteEndElement();
                }
            }


            /// <summary>
            /// Writes a property whose content is inserted without escaping. It is used for
            /// prebuilt fragments such as the contract reference from GetContract, and the value
            /// must be well-formed XML. The value is not trimmed, and only a null or empty value
            /// becomes Пусто.
            /// </summary>
            public void WritePropertyRaw(string name, string type, string value)
            {
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                if (!string.IsNullOrEmpty(value))
                {
                    // WriteRaw bypasses the writer's escaping and nesting checks, so a malformed
                    // fragment will corrupt the output.
                    _xmlWriter.WriteRaw(value);
                }
                else
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();                
            }            


            /// <summary>
            /// Opens a property for content written by the caller, such as a nested link. It must
            /// be closed with WritePropertyEndElement.
            /// </summary>
            public void WritePropertyStartElement(string name, string type)
            {
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
            }

            public void WritePropertyEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens a Ссылка with the given ordinal. The caller writes its properties and then
            /// closes it with WriteLinkEndElement.
            /// </summary>
            public void WriteLinkStartElement(string ordinal)
            {

                _xmlWriter.WriteStartElement(LINK);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
            }

            public void WriteLinkEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

        }
        #endregion

        #region DictionaryW
        /// <summary>
        /// Dictionary whose Add logs a duplicate key and keeps the newest value instead of
        /// throwing. Because the base Add is not virtual, this behaviour applies only when the call
        /// is made through a DictionaryW reference.
        /// </summary>
        public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue>
        {
            /// <summary>
            /// For example, adding ("A", "1") and then ("A", "2") logs the duplicate and leaves "A"
            /// mapped to "2".
            /// </summary>
            public void Add(TKey key, TValue value)
            {
                if (this.ContainsKey(key))
                {
                    // The value's ToString is called for the log message, so a null value makes
                    // this line throw.
                    Logger.RegisterMessage(this, string.Format("Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.", key.ToString(), value.ToString()));
                    this.Remove(key);
                }
                base.Add(key, value);
            }
        }
        #endregion

        #region Structures
        /// <summary>
        /// Header of an exchanged document. Most fields are kept as strings in their exchange text
        /// form; the operation is kept as MIOperation.
        /// </summary>
        struct Document
        {
            public string Date; // документ - дата документа YYYY-MM-DDThh:mm:ss 
            public string Number; // документ - номер документа CHAR(10) 
            public string Firm; // документ - организация POINTER(firms) //дополнительное свойство ID и Code 
            public string OperationKind; // документ - вид операции INT //дополнительное свойство ID и Code 
            public List<DocumentItem> Items;
            public string Mod; // документ - модификатор  BOOL 
            public string Rate; // документ - курс валюты float 
            public string IsVATUsed; // документ - включать в операцию налоги BOOL 
            public string IsVATIncluded; // документ - признак цен с налогами BOOL 
            public string Sum; // документ - сумма по цене продажи float 
            public string PartnerPaymentsAccount; // документ - счет по партнеру VARCHAR(254)
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT    
            public string IsUsedByTaxAccounting; // ФЛАГ ИСПОЛЬЗОВАТЬ КАК НАЛОГОВЫЙ УЧЕТ
            public string IsVATIncludedInSum;
            public string IncomingInvoiceNumber; // Номер входящего счета фактуры
            public string IncomingInvoivceDate; // Дата входящегот счета фактуры

            public string ObjectID;
            public string Currency;
            public string Contract;
            public string PartnerID;
            public string PriceType;
            public string Comments;
            public string OutgoingOperationType;
            public string Consignee;
            /// <summary>
            /// Operation type of the document, kept as the enum rather than as text.
            /// </summary>
            public MIOperation DocType;

            public string SumIn;
            public string SumOut;
            public string GoodID;
            public string GoodQtty;
            /// <summary>
            /// Coefficient is the only numeric field in this struct.
            /// </summary>
            public double Coefficient;
            public string BaseDocument;           
        
        }

        /// <summary>
        /// One line of a document, holding both purchase and sale prices, VAT amounts and sums as
        /// text.
        /// </summary>
        struct DocumentItem
        { 
            public string Code; // код товара CHAR(20) 
            public string Qtty; // количество float 
            public string Price; // цена float 
            public string Sum; // сумма по цене без НДС float 
            public string VATSum; // сумма НДС float 
            public string CustomDeclaration; // номер таможенной декларации VARCHAR(100) 
            public string VATAccount; // счет НДС VARCHAR(254) 
            public string TaxAccount; // счет налогового учета VARCHAR(254) 
            public string ItemKind;
            public string ContAccount; // счет приходцв\расходов VARCHAR(254)
            public string VAT; // vat,
            public string PriceIn;
            public string PriceOut;
            public string VATIn;
            public string VATOut;
            public string SumIn;
            public string SumOut;
            public string Measure;
            /// <summary>
            /// Line number within the document, stored as an integer.
            /// </summary>
            public int Number; // номер строки документа
        }

         
        /// <summary>
        /// Organization data as exchanged. AltCode sits beside Code, as it does in the other
        /// reference structs below.
        /// </summary>
        struct Firm
        {
            public string Name; // Наименование //ELEMENT      
            public string RegistrationDate; // Дата регистрации DATETIME
            public string MainBankAccount; // Основной расчетный счет VARCHAR(254)          
            public string Prefix; // Префикс номера документа VARCHAR(254)
            public string OKPO; // ОКПО VARCHAR(8)          
            public string NameApprovementDocument; // Наименование документа, на основании которого\nдействует организация VARCHAR(254)            
            public string INN; // ИНН VARCHAR(254)            
            public string KPP; // КПП VARCHAR(254) 
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string Code;//Код
            public string PartnerKind;//КодВидКонтрагента POINTER(SpecificationPartnerKind)
            public string OKONH; //КодОКОНХ CHAR(10)
            public string FullName;//ПолноеНаименование TEXT
            public string AltCode;

        }

        /// <summary>
        /// Counterparty data as exchanged, including grouping (IsGroup, Parent) and bank details.
        /// </summary>
        struct Partner
        {
            public string Code; // Код ELEMENT
            public string PartnerKind; // КодВидКонтрагента POINTER(SpecificationPartnerKind)
            public string IDDoc; // ДокументУдостоверяющийЛичность VARCHAR(254)
            public string MainContact; // ОсновноеКонтактноеЛицо VARCHAR(150)
            public string FullName; // ПолноеНаименование TEXT
            public string INN; // ИНН VARCHAR(254)
            public string OKPO; // ОКПО CHAR(8)
            public string Name; // Наименование ELEMENT
            public string IsGroup; // ЭтоГруппа
            public string Parent; // Родитель
            public string Comment; // Комментарий
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string KPP; // КПП VARCHAR(254)
            public string ContragentType; // ТипКонтрагента
            public string ContactPerson; // ОсновноеКонтактноеЛицо
            public string City; // Город
            public string Address; // Адрес
            public string Phone; // Телефон
            public string AccountNumber; // НомерСчета
            public string BankName; // НаименованиеБанка
            public string BIK; // БИК
            public string AltCode;

        }


        /// <summary>
        /// Currency reference record as exchanged.
        /// </summary>
        struct Currency
        {
            
            public string Code; // Код ELEMENT
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string Name;
            public string FullName;
            public string AltCode;
        }

         struct Country
        {
            public string Name; // Наименование ELEMENT
            public string Code; // Код ELEMENT
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string AltCode;

        }

         struct Group
        {
            public string Code; // Код ELEMENT
            public string Name; // Наименование ELEMENT
            public string IsGroup; // ЭтоГруппа
            public string Parent; // Родитель
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string FullGroupPath; // FullGroupPath
            public string AltCode;
        }


         /// <summary>
         /// Nomenclature item as exchanged, with references to its group, measure, country and VAT
         /// rate held as codes.
         /// </summary>
         struct Item
         {
             public string Code; //Код ELEMENT
             public string Name; //Наименование ELEMENT
             public string IsGroup; // ЭтоГруппа
             public string Parent; // Родитель
             public string ItemType; //ВидНоменклатуры POINTER 
             public string VATValue; // СтавкаНДС INT 
             public string FullName; // ПолноеНаименование TEXT 
             public string MeasureCode; // КодЕдиницаИзмерения POINTER 
             public string Country; // СтранаПроисхождения POINTER 
             public string IsService; // ЭтоУслуга BOOL 
             public string NomenclatureGroup; // ГруппаНоменклатуры
             public string Comment; // Комментарий CHAR 
             public string CustomDeclarationNumber; // НомерТаможеннойДекларации CHAR(100) 
             public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
             public string AltCode;
        
        }

        /// <summary>
        /// Unit of measure reference record as exchanged.
        /// </summary>
        struct Measure     
        {
            public string Code; // Код // ELEMENT
            public string Name; // Наименование // ELEMENT
            public string Deleted; // ФЛАГ УДАЛЕНИЯ // ELEMENT
            public string FullName; // ПолноеНаименование CHAR(8)
            public string AltCode;
        }

        /// <summary>
        /// Warehouse object as exchanged, including its responsible person and price type.
        /// </summary>
        struct Object
        {
            public string Code; // Код ELEMENT
            public string Name; // Наименование ELEMENT
            public string Type; // вид POINTER(SpecificationObjectType)
            public string MOL; // МОЛ CHAR(50)
            public string PriceType; // ВидЦены POINTER(SpecificationGoodPriceGroup)            
            public string IsGroup; // ЭтоГруппа
            public string Comment; // Комментарий
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string AltCode;
        }

        struct PriceType
        {
            public string Code; // Код ELEMENT
            public string Name; // Наименование ELEMENT
            public string Deleted; // ФЛАГ УДАЛЕНИЯ ELEMENT
            public string Comment; // Комментарий
            public string AltCode;
        }

        /// <summary>
        /// VAT rate reference, keyed by code and carrying the percentage as text.
        /// </summary>
        struct VAT
        {
            public string VATValue; // Процент INT
            public string Code; // Код  - addtional element - ELEMENT
            public string Name; // Наименование - additional element - ELEMENT
            public string AltCode;

        }

        /// <summary>
        /// Pairs the VAT and VAT-included flags under one code.
        /// </summary>
        struct VATCalculationMode
        {
            public string VAT;//НДС
            public string VATIncluded;//НДСВключен
            public string Code; // Код  - addtional element - ELEMENT
            public string Name; // Наименование - additional element - ELEMENT
            public string AltCode;
        }
        #endregion

        #region DocumentObject
        /// <summary>
        /// Definition of a modifier. DocumentName is matched against OperationLink for the
        /// operation, and Expression is run as a scalar query whose parameters are chosen by the
        /// header or line method.
        /// </summary>
        internal class DocumentObject
        {
            public string Name;
            /// <summary>
            /// False marks a header modifier, used by ModifierExpression, and true marks a line
            /// modifier, used by ModifierExpressionItem.
            /// </summary>
            public bool TablePart;
            public string DocumentName;
            public string Expression;
            public string Type;
            public string Value;
        }

        /// <summary>
        /// Typed list of modifier definitions, as iterated by the modifier methods.
        /// </summary>
        internal class DocumentObjects : List<DocumentObject>
        {
        }

        /// <summary>
        /// One computed modifier result, linked to its definition.
        /// </summary>
        internal class DocumentObjectValue
        {
            /// <summary>
            /// Key built by the modifier methods: operation, account and, for lines, the good code.
            /// </summary>
            public string ID;
            public string Value;
            public DocumentObject Modifier;
            public string DocumentName;
            public string Number;
        }

        /// <summary>
        /// Typed list of computed modifier results, such as _modifiersValues.
        /// </summary>
        internal class DocumentObjectValues : List<DocumentObjectValue>
        {
        }
        #endregion

    }
    #endregion
}
