/*
 * Builds an XML exchange file from the warehouse database and moves files between a local folder,
 * a zip archive and an SFTP server. SendDataToERP opens the shared __xmlWriter, writes the root
 * element with the export period, splices in a rules file, then calls the Select methods in a
 * fixed order. Each Select method reads rows or builds fixed records and hands each one to a Write
 * method. The Write method emits an object with a fresh LinkNumber and stores a matching reference
 * snippet in a dictionary keyed by code. The order matters because later writers index
 * dictionaries set up by earlier steps: WriteItem reads DictMeasures, and WriteObject reads
 * DictPriceType. The MD5, line-ending, zip and SFTP helpers share folderToWatch, filesList and the
 * sshCp connection.
 */
using System;
using System.Collections.Generic;
using System.Text;
using TelbebexDataClasses;
using JalreTia;
using System.Collections;
using System.Data;
using System.IO;
using SharpSsh;
using TelbebexOperationClasses;
using Ionic.Zip;
using System.Windows.Forms;
using System.Threading;
using System.Xml;
using System.Security.Cryptography;

namespace OneSDataExchange82UKR
{
   public partial class OneSDataExchange82UKR : DeviceServer
   {
      #region MD5 Member Functions
      /// <summary>
      /// Форматирует хэш файла и возвращает его в виде gex-подобной строки "236 123 51" 
      /// </summary>
      private string FormattedMD5(string filePath)
      {
         // Builds the hash as decimal byte values, each followed by a space, so bytes 236, 123, 51
         // give "236 123 51 " with a trailing space. The file is decoded as text and re-encoded
         // with defaultEncoding before hashing, so the hash covers those re-encoded bytes.
         string formattedMD5 = "";
         using (MD5 md5 = MD5.Create())
         {
            byte[] abyteMD5 = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
            foreach (byte val in abyteMD5)
            {
               formattedMD5 += val.ToString() + " ";
            }
         }
         return formattedMD5;
      }

      /// <summary>
      /// Проверка хэша файла, на вход нужно пути файла и хэш в формате десятичных чисел без пробелов
      /// </summary>
      private bool CompareMD5(string filePath, string decimalStringMD5)
      {
         // Hashes the same way as FormattedMD5 but joins the decimals with no separator. Bytes
         // 236, 123, 51 become "23612351", so the caller must pass that form; a string from
         // FormattedMD5 never matches because it contains spaces.
         string receivedMD5StringWithoutSpaces = "";
         using (MD5 md5 = MD5.Create())
         {
            byte[] abyteMD5 = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
            foreach (byte val in abyteMD5)
            {
               receivedMD5StringWithoutSpaces += val.ToString();
            }
         }
         // Plain ordinal string equality decides the result; a null or differently formatted
         // expected value simply returns false.
         return decimalStringMD5 == receivedMD5StringWithoutSpaces;
      }
      #endregion

      #region CR Member Function
      /// <summary>
      /// Rewrites the file in place so every line feed is preceded by a carriage return. The text
      /// goes back out through StreamWriter's default UTF-8 encoding, whatever encoding the reader
      /// detected.
      /// </summary>
      private void AddCR(string filePath)
      {
         char[] content;
         using (StreamReader sr = new StreamReader(filePath))
         {
            content = sr.ReadToEnd().ToCharArray();
            sr.Close();
         }
         List<char> arrayWithCR = new List<char>();
         for (int i = 0; i < content.Length; i++)
         {
            // Inserts \r only before a \n that lacks one, so "a\nb\r\nc" becomes "a\r\nb\r\nc" and
            // existing CRLF pairs are not doubled. The i == 0 test keeps content[i - 1] from
            // reading index -1.
            if (content[i] == '\n' && (i == 0 || content[i - 1] != '\r'))
               arrayWithCR.Add('\r');
            arrayWithCR.Add(content[i]);
         }
         using (TextWriter tw1 = new StreamWriter(filePath, false))
         {
            tw1.Write(arrayWithCR.ToArray());
            tw1.Flush();
            tw1.Close();
         }
      }
      #endregion
      #region Zip Member Function
      /// <summary>
      /// Zips the files lying directly in GlobalExchangeFolder\folderToArchive, without subfolders,
      /// into ArchiveDirectory\folderToArchive\&lt;sequenceNumber&gt;.zip. A later call with the
      /// same sequenceNumber targets the same archive path.
      /// </summary>
      private void MakeArchive(string folderToArchive)
      {
         string nameInArchive = "";
         using (ZipFile zip = new ZipFile())
         {
            // The handler is attached before Save so it sees every progress event, including the
            // completion event that triggers deletion of processed files.
            zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);

            foreach (string file in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
            {
               nameInArchive = Path.GetFileName(file);
               // Setting FileName to the bare name stores each entry at the archive root rather
               // than under its full local path.
               zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + nameInArchive).FileName = nameInArchive;
            }

            // The archive subfolder must exist before Save, which writes into it.
            if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
               Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);

            // With an empty source folder no archive is written, SaveProgress never fires, and so
            // no files from filesList are deleted.
            if (zip.Count > 0)
            {
               zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
            }
         }
         WaitForZip();
      }

      /// <summary>
      /// Runs for every save progress event: it marks zipIsWorking and pumps the UI message queue
      /// with DoEvents so the window stays responsive. On Saving_Completed it clears the flag and
      /// deletes each filesList entry from folderToWatch, not from the archived folder.
      /// </summary>
      private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
      {
         zipIsWorking = true;
         Application.DoEvents();
         if (e.EventType == ZipProgressEventType.Saving_Completed)
         {
            zipIsWorking = false;
            foreach (string _file in filesList)
            {
               // Files whose names contain "status" are kept, since PostProcessFTP later uploads
               // the *.status files from folderToWatch.
               if (_file.Contains("status"))
               {
                  continue;
               }
               File.Delete(folderToWatch + "\\" + _file);
            }
         }
      }
      #endregion

      #region FTP Member Functions
      /// <summary>
      /// Lazily creates the shared sshCp from FTPServerAddress, UserLogin and UserPassword and
      /// connects if it is not already connected. Convert.ToInt32 throws FormatException if
      /// FTPServerPort is not numeric.
      /// </summary>
      private bool CheckSFTP()
      {
         if (sshCp == null)
            sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
         if (!sshCp.Connected)
            sshCp.Connect(Convert.ToInt32(FTPServerPort));

         // Polls up to 1000 times with a 10 ms sleep, roughly ten seconds plus DoEvents time,
         // keeping the state at InProcess. It returns true as soon as the connection reports
         // Connected and false when the loop runs out.
         for (int i = 0; i < 1000; i++)
         {
            ServerActiveState = ServerActiveState.InProcess;
            Application.DoEvents();
            if (sshCp.Connected)
               return true;
            Thread.Sleep(10);
         }
         return false;
      }

      private bool PreProcessFTP()
      {
         if (!CheckSFTP())
            return false;

         // Lists the remote "out" directory and keeps names longer than three characters that do
         // not contain "status", which also drops "." and "..". Each kept name becomes
         // "out/<name>", and all of them are fetched into folderToWatch in a single Get call.
         ArrayList info = sshCp.GetFileList("out");
         List<string> filesForDownload = new List<string>();
         foreach (var x in info)
         {
            if (x.ToString().Length > 3 && !x.ToString().Contains("status"))
            {
               filesForDownload.Add("out/" + x);
            }
         }
         sshCp.Get(filesForDownload.ToArray(), folderToWatch);
         return true;
      }

      private bool PostProcessFTP()
      {
         if (!CheckSFTP())
            return false;

         // Creates the remote "archive" directory only when the root listing does not already
         // contain that name.
         ArrayList info = sshCp.GetFileList(".");
         if (!info.Contains("archive"))
            sshCp.Mkdir("archive");

         info = sshCp.GetFileList("out");
         // Uploads each local *.status file to the remote "out" directory and deletes it locally
         // only after Put returns. If Put throws, that file and the remaining ones stay on disk.
         foreach (string x in Directory.GetFiles(folderToWatch, "*.status"))
         {
            sshCp.Put(x, "out");
            File.Delete(x);
         }
         return true;
      }
      #endregion

      /// <summary>
      /// Writes one complete exchange file: the root element and its attributes, the raw rules
      /// block, then every catalog and operation section, before closing the writer.
      /// </summary>
      private void SendDataToERP()
      {
         // Database access must be initialised before any Select method runs its query through
         // GlobalData.WHPro.dbApp.
         JalreTia.GlobalData.WHProInit(true);
         ServerActiveState = ServerActiveState.OK;

         // DictContracts is recreated empty on every export, so no references carry over between
         // runs.
         DictContracts = new DictionaryW<string, string>();

         XmlWriterSettings settings = new XmlWriterSettings();
         settings.Encoding = defaultEncoding;
         settings.ConformanceLevel = ConformanceLevel.Auto;

         settings.Indent = true;
         settings.IndentChars = "\t";

         // The file name is stamped to the second, so two exports started within the same second
         // target the same file name.
         __xmlWriter = XmlWriter.Create(GlobalExchangeFolder + "\\" + "TelbebexUCTo1C8_2_UKR_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", settings);
         __xmlWriter.WriteStartElement("ФайлОбмена");
         __xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");
         // The period runs from midnight of StartDate to 23:59:00 of EndDate, the same window
         // SelectItems uses to choose goods.
         __xmlWriter.WriteAttributeString("ДатаВыгрузки", DateTime.Now.ToString(@"yyyy-MM-ddTHH:mm:ss"));
         __xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", StartDate.ToString(@"yyyy-MM-ddT00:00:00"));
         __xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", EndDate.ToString(@"yyyy-MM-ddT23:59:00"));
         __xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", "&quot;Торговля 24h&quot;, версия 3.2");
         __xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", "Бухгалтерия для Украины, редакция 1.2");

         __xmlWriter.WriteAttributeString("ИдПравилКонвертации", "7e141fea-4399-48a2-9e3e-f1994f3acd0e");
         __xmlWriter.WriteAttributeString("Комментарий", "Telbebex UC -> 1C 8.2 UKR, ред. 1.2: " + AssemblyVersion);
         // Flushes the writer first so the root start tag and its attributes reach the file before
         // the rules text. WriteRaw inserts ExchangeRules8.2.xml verbatim with no escaping or
         // checking, so that file must hold well-formed XML content.
         __xmlWriter.Flush();
         __xmlWriter.WriteRaw(File.ReadAllText(ApplicationExchangeFolder + "\\" + "ExchangeRules8.2.xml"));
         __xmlWriter.Flush();

         // Each Select call advances LinkNumber and resets its own dictionary. Measures and the
         // price type must come before items and objects because WriteItem and WriteObject index
         // DictMeasures and DictPriceType.
         SelectCountry();
         SelectPriceType();
         SelectVATs();
         SelectMeasures();
         SelectCurrencies();
         SelectGroups();
         SelectPartners();
         SelectFirm();
         SelectObjects();
         SelectItems();
         SelectOperations();
         // Closes the root element; Close completes the document, and only then is the state set
         // back to NA.
         __xmlWriter.WriteEndElement();
         __xmlWriter.Flush();
         __xmlWriter.Close();
         ServerActiveState = ServerActiveState.NA;
      }

      #region money flow
      /// <summary>
      /// Seeds the dictionary with an empty key mapped to an empty string, so a lookup with a blank
      /// code returns an empty reference instead of a snippet.
      /// </summary>
      private void SelectMoneyFlowStates()
      {
         DictMoneyFlowStates = new DictionaryW<string, string>();
         DictMoneyFlowStates.Add("", "");

         WritemoneyFlow();
      }

      private void WritemoneyFlow()
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         // Pre-incrementing LinkNumber gives the object and its link block the same sequence
         // number. If LinkNumber was 41, both use Нпп 42, and the stored snippet also carries
         // Нпп="42".
         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "СредстваПолученныеОтПокупателейИЗаказчиков");
         o.WriteLinkEndElement();

         o.WriteObjectEndElement();

         // The snippet is assembled by hand and must repeat exactly the properties written inside
         // the link block above, or references to it will not match the object.
         DictMoneyFlowStates.Add("СредстваПолученныеОтПокупателейИЗаказчиков", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\"><Значение>СредстваПолученныеОтПокупателейИЗаказчиков</Значение></Свойство></Ссылка>");

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "ОплатаОборотныхАктивов");
         o.WriteLinkEndElement();
         o.WriteObjectEndElement();

         DictMoneyFlowStates.Add("ОплатаОборотныхАктивов", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\"><Значение>ОплатаОборотныхАктивов</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region other in-out types
      /// <summary>
      /// Same empty-key seeding as the other dictionaries, followed by a single fixed entry written
      /// by WriteInOutType.
      /// </summary>
      private void SelectInOutTypes()
      {
         DictOtherInOut = new DictionaryW<string, string>();
         DictOtherInOut.Add("", "");

         WriteInOutType();
      }

      private void WriteInOutType()
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         // Writes one fixed enumeration value as an object; its link block holds only that value,
         // so the reference matches on the value alone.
         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["OtherInOut"], ExchangeRules[Guides["OtherInOut"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("ВидПрочихДоходовИРасходов", "ПеречислениеСсылка.ВидыПрочихДоходовИРасходов", "ПрочиеВнереализационныеДоходыРасходы");
         o.WriteLinkEndElement();

         o.WriteObjectEndElement();

         DictOtherInOut.Add("ПрочиеВнереализационныеДоходыРасходы", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидПрочихДоходовИРасходов\" Тип=\"ПеречислениеСсылка.ВидыПрочихДоходовИРасходов\"><Значение>ПрочиеВнереализационныеДоходыРасходы</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region //firm
      /// <summary>
      /// Reads every row of registration, deleted ones included, and writes each as a legal-entity
      /// firm. TaxNo goes to KPP, Bulstat to INN, and Note2 to OKPO.
      /// </summary>
      private void SelectFirm()
      {
         DictFirm = new DictionaryW<string, string>();
         DictFirm.Add("", "");

         Firm firm;

         DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration", "registration");

         foreach (DataRow dr in ds.Tables[0].Rows)
         {
            firm = new Firm();
            firm.Code = Prefix + GetMyID(dr["ID"], dr["Code"]);
            firm.FullName = dr["Company"].ToString();
            firm.KPP = dr["TaxNo"].ToString();
            firm.INN = dr["Bulstat"].ToString();
            firm.Name = dr["Company"].ToString();
            firm.PartnerKind = "ЮрЛицо";
            firm.OKPO = dr["Note2"].ToString();
            WriteFirm(firm);
         }
      }

      /// <summary>
      /// The link block holds only Наименование, so references to the firm match on its name. The
      /// dictionary, however, is keyed by the prefixed code.
      /// </summary>
      private void WriteFirm(Firm firm)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Firm"], ExchangeRules[Guides["Firm"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("Наименование", "Строка", firm.Name);
         o.WriteLinkEndElement();
         o.WriteProperty("ОсновнойБанковскийСчет", "СправочникСсылка.БанковскиеСчета", firm.MainBankAccount);
         o.WriteProperty("Префикс", "Строка", firm.Prefix);
         o.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);
         o.WriteProperty("Код", "Строка", firm.Code);
         o.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], firm.PartnerKind);
         o.WriteProperty("НаименованиеПолное", "Строка", firm.FullName);
         o.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);
         o.WriteObjectEndElement();

         // The name is escaped with SecurityElement.Escape because the snippet is later inserted
         // as raw XML; "A & B" becomes "A &amp; B".
         DictFirm.Add(firm.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + System.Security.SecurityElement.Escape(firm.Name) + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region country
      /// <summary>
      /// Writes a single fixed country with code Prefix + "1", the same code SelectItems assigns to
      /// every item's Country.
      /// </summary>
      private void SelectCountry()
      {
         DictCountry = new DictionaryW<string, string>();
         DictCountry.Add("", "");

         Country country;

         country = new Country();
         country.Code = Prefix + "1";
         country.Name = "Российская Федерация";
         country.Deleted = "";
         WriteCountry(country);
      }

      private void WriteCountry(Country c)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Country"], ExchangeRules[Guides["Country"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("Наименование", "Строка", c.Name);
         o.WriteProperty("Код", "Строка", c.Code);
         o.WriteLinkEndElement();
         o.WriteProperty("ПометкаУдаления", "Булево", c.Deleted);
         o.WriteObjectEndElement();

         // This reference matches on both name and code, the two properties written inside the
         // link block.
         DictCountry.Add(c.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + c.Name + "</Значение></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + c.Code + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region price type
      /// <summary>
      /// Writes a single fixed price type with code "1". SelectObjects gives every object price
      /// type "1", so WriteObject's DictPriceType lookup finds this entry.
      /// </summary>
      private void SelectPriceType()
      {
         DictPriceType = new DictionaryW<string, string>();
         DictPriceType.Add("", "");

         PriceType priceType;

         priceType = new PriceType();
         priceType.Code = "1";
         priceType.Name = "Розничная цена";
         priceType.Comment = ".";
         WritePriceType(priceType);
      }

      private void WritePriceType(PriceType pt)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["PriceType"], ExchangeRules[Guides["PriceType"]]);
         // Instead of opening a link block, it passes the link number to the property writer
         // together with the code. The stored snippet likewise references the type by Код alone.
         o.WriteProperty("Код", "Строка", pt.Code, LinkNumber.ToString());
         o.WriteProperty("Наименование", "Строка", pt.Name);
         o.WriteProperty("ПометкаУдаления", "Булево", pt.Deleted);
         o.WriteProperty("Комментарий", "Строка", pt.Comment);
         o.WriteObjectEndElement();

         DictPriceType.Add(pt.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + pt.Code + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region vat calculation mode
      /// <summary>
      /// Builds one fixed calculation mode, code "1", with VAT included in the amount and no rate
      /// set.
      /// </summary>
      private void SelectVATCalculationMode()
      {
         DictVATCalculationMode = new DictionaryW<string, string>();
         DictVATCalculationMode.Add("", "");

         VATCalculationMode vatCalculationMode;

         vatCalculationMode = new VATCalculationMode();
         vatCalculationMode.Code = "1";
         vatCalculationMode.Name = "НДС в сумме";
         vatCalculationMode.VAT = "";
         vatCalculationMode.VATIncluded = "1";
         WriteVATCalculationMode(vatCalculationMode);
      }

      private void WriteVATCalculationMode(VATCalculationMode vcm)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["VATCalculationType"], ExchangeRules[Guides["VATCalculationType"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         // The rate is written with a null value; the snippet below encodes the same property as
         // <Пусто/> so that the two match.
         o.WriteProperty("СтавкаНДС", Guides["VAT"], null);
         o.WriteProperty("СуммаВключаетНДС", "Число", vcm.VATIncluded);
         o.WriteLinkEndElement();
         o.WriteProperty("Код", "Число", vcm.Code);
         o.WriteProperty("Наименование", "Строка", vcm.Name);
         o.WriteObjectEndElement();

         DictVATCalculationMode.Add(vcm.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"СтавкаНДС\" Тип=\"СправочникСсылка.СтавкиНДС\"><Пусто/></Свойство><Свойство Имя=\"СуммаВключаетНДС\" Тип=\"Число\"><Значение>" + vcm.VATIncluded + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region //partners
      /// <summary>
      /// The query maps GroupID to ABS(GroupID) + 100000, so group -5 and group 5 both become
      /// 100005. The parent key is then Prefix + "100005", which is looked up in DictPartnerGroups.
      /// </summary>
      private void SelectPartners()
      {
         DictPartners = new DictionaryW<string, string>();
         DictPartners.Add("", "");

         Partner p;

         DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners", "partners");

         foreach (DataRow dr in ds.Tables[0].Rows)
         {
            p = new Partner();
            p.Code = Prefix + GetMyID(dr["ID"], dr["Code"]);
            // FullName comes from Company2 and Name from Company. MOL fills both MainContact and
            // ContactPerson.
            p.FullName = dr["Company2"].ToString();
            p.KPP = dr["TaxNo"].ToString();
            p.IDDoc = "";
            p.INN = dr["Bulstat"].ToString();
            p.MainContact = dr["MOL"].ToString();
            p.Name = dr["Company"].ToString();
            p.Parent = Prefix + dr["GroupID"].ToString();
            p.PartnerKind = "ЮрЛицо";
            p.OKPO = dr["Note2"].ToString();
            //partner parameters
            p.ContragentType = dr["Type"].ToString();
            p.ContactPerson = dr["MOL"].ToString();
            p.City = dr["City"].ToString();
            p.Address = dr["Address"].ToString();
            p.Phone = dr["Phone"].ToString();
            p.AccountNumber = dr["BankAcct"].ToString();
            p.BankName = dr["BankName"].ToString();
            p.BIK = dr["BankCode"].ToString();
            WritePartner(p);
         }
      }

      private void WritePartner(Partner pr)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);

         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("Код", "Строка", pr.Code);
         // Inserts the parent group's stored snippet as raw XML inside the link block, so the
         // parent reference must already be present in DictPartnerGroups.
         o.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[pr.Parent]);
         o.WriteProperty("ЭтоГруппа", "Булево", pr.IsGroup);
         o.WriteLinkEndElement();
         o.WriteProperty("НаименованиеПолное", "Строка", pr.FullName);
         o.WriteProperty("ДокументУдостоверяющийЛичность", "Строка", pr.IDDoc);
         o.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], pr.PartnerKind);
         o.WriteProperty("Наименование", "Строка", pr.Name);
         o.WriteProperty("ПометкаУдаления", "Булево", pr.Deleted);
         // The main contact property is written as an empty string; the contact person only
         // reaches the output inside the comment text below.
         o.WriteProperty("ОсновноеКонтактноеЛицо", "СправочникСсылка.КонтактныеЛица", "");

         // Packs the contact and bank fields into one pipe-delimited comment. ContactPerson "A"
         // and Phone "1" start it as "|КонтактноеЛицо:A|Телефон:1|Адрес:|"; empty fields keep
         // their label.
         string comment = "|";
         comment += string.Format("КонтактноеЛицо:{0}|", pr.ContactPerson);
         comment += string.Format("Телефон:{0}|", pr.Phone);
         comment += string.Format("Адрес:{0}|", pr.Address);
         comment += string.Format("Город:{0}|", pr.City);
         comment += string.Format("НомерСчета:{0}|", pr.AccountNumber);
         comment += string.Format("Банк:{0}|", pr.BankName);
         comment += string.Format("БИК:{0}|", pr.BIK);
         comment += string.Format("ТипКонтрагента:{0}|", pr.ContragentType);
         o.WriteProperty("Комментарий", "Строка", comment);
         o.WriteObjectEndElement();

         DictPartners.Add(pr.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + pr.Code + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region vat
      /// <summary>
      /// Maps the database VAT groups and then one extra zero-rate entry with code "0". No XML is
      /// written here; the only result is DictVAT.
      /// </summary>
      private void SelectVATs()
      {
         DictVAT = new DictionaryW<string, string>();
         DictVAT.Add("", "");

         VAT v;

         DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, VATValue FROM vatgroups", "vatgroups");

         foreach (DataRow dr in ds.Tables[0].Rows)
         {
            v = new VAT();
            v.Code = dr["ID"].ToString();
            v.Name = dr["Name"].ToString();
            v.VATValue = dr["VATValue"].ToString();
            WriteVAT(v);
         }
         v = new VAT();
         v.Code = "0";
         v.Name = "БезНДС";
         v.VATValue = "0";
         WriteVAT(v);
      }

      /// <summary>
      /// Maps both the group ID and the rate text to "НДС0" when the rate text is exactly "0", and
      /// to "НДС20" otherwise. ID "3" with rate "20" adds "3"→НДС20 and "20"→НДС20, and a rate of
      /// "7" also maps to НДС20.
      /// </summary>
      private void WriteVAT(VAT vat)
      {
         string s;

         // TryGetValue makes the first mapping win; a later row with the same ID or rate text
         // leaves the earlier entry unchanged. If a database row already has ID "0", the extra
         // zero-rate entry adds nothing.
         if (!DictVAT.TryGetValue(vat.Code, out s))
            DictVAT.Add(vat.Code, vat.VATValue=="0"?"НДС0":"НДС20");
         if (!DictVAT.TryGetValue(vat.VATValue, out s))
            DictVAT.Add(vat.VATValue, vat.VATValue == "0" ? "НДС0" : "НДС20");
      }
      #endregion

      #region //goods
      private void SelectItems()
      {
         DictItems = new DictionaryW<string, string>();
         DictItems.Add("", "");

         MeasureItems = new DictionaryW<string, string>();

         Item i;
         // Exports only goods with at least one operation whose Date falls between StartDate
         // 00:00:00 and EndDate 23:59:00. The dates are formatted directly into the SQL text.
         DataSet dsGoods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe FROM goods WHERE ID IN (SELECT DISTINCT GoodID FROM Operations WHERE operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')", "goods");

         foreach (DataRow dr in dsGoods.Tables[0].Rows)
         {
            i = new Item();
            i.Code = Prefix + GetMyID(dr["ID"], dr["Code"]);
            i.FullName = dr["Name2"].ToString();
            i.IsGroup = "";
            // Anything other than the text "0" counts as a recipe: a NULL IsRecipe gives "", which
            // is not "0", so the item becomes Собственный.
            i.ItemType = (dr["IsRecipe"].ToString() != "0") ? "Собственный" : "ПокупныеИзделия";
            // The measure is upper-cased the same way SelectMeasures upper-cases its codes, so
            // WriteItem's DictMeasures lookup uses matching keys, for example "kg" becomes "KG".
            i.MeasureCode = dr["Measure1"].ToString().ToUpper();
            i.Name = dr["Name"].ToString();
            i.NomenclatureGroup = "";
            i.Parent = Prefix + dr["GroupID"].ToString();
            i.VATValue = dr["TaxGroup"].ToString();
            i.Country = Prefix + "1";
            i.CustomDeclarationNumber = "";
            i.IsService = "";
            WriteItem(i);
            // Records each exported item's measure code by item code, and only after WriteItem has
            // returned.
            MeasureItems.Add(i.Code, i.MeasureCode);
         }
      }

      /// <summary>
      /// Raw parent and measure snippets come from DictItemGroups and DictMeasures, so both must
      /// already hold the item's keys. Both name properties take FullName, which comes from Name2.
      /// </summary>
      private void WriteItem(Item item)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);
         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("ЭтоГруппа", "Булево", item.IsGroup);
         o.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[item.Parent]);
         o.WriteProperty("Код", "Строка", item.Code);
         o.WriteLinkEndElement();
         o.WritePropertyRaw("БазоваяЕдиницаИзмерения", Guides["Measure"], DictMeasures[item.MeasureCode]);
         o.WriteProperty("Услуга", "Булево", item.IsService);
         o.WriteProperty("НаименованиеПолное", "Строка", item.FullName);
         o.WriteProperty("НоменклатурнаяГруппа", Guides["NomenclatureGroups"], item.NomenclatureGroup);
         o.WriteProperty("Комментарий", "Строка", item.Comment);
         o.WriteProperty("Наименование", "Строка", item.FullName);
         o.WriteProperty("НоменклатурнаяГруппа", "СправочникСсылка.НоменклатурныеГруппы", "00000001");
         o.WriteProperty("ПометкаУдаления", "Булево", item.Deleted);
         o.WriteObjectEndElement();

         DictItems.Add(item.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + item.Code + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region //objects
      /// <summary>
      /// Reads every row of objects as a retail warehouse, giving each the fixed price type "1" so
      /// that WriteObject's lookup resolves to the entry from SelectPriceType.
      /// </summary>
      private void SelectObjects()
      {
         DictObjects = new DictionaryW<string, string>();
         DictObjects.Add("", "");

         Object o;

         DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, GroupID, Pricegroup FROM objects", "objects");
         foreach (DataRow dr in ds.Tables[0].Rows)
         {
            o = new Object();
            o.Code = Prefix + GetMyID(dr["ID"], dr["Code"]);
            o.Name = dr["Name"].ToString();
            o.Type = "Розничный";
            o.PriceType = "1";
            WriteObject(o);
         }
      }

      private void WriteObject(Object objecT)
      {
         XMLObject o;

         o = new XMLObject(__xmlWriter);
         o.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Object"], ExchangeRules[Guides["Object"]]);
         o.WriteLinkStartElement(LinkNumber.ToString());
         o.WriteProperty("ЭтоГруппа", "Булево", objecT.IsGroup);
         o.WriteProperty("Код", "Строка", objecT.Code);
         o.WriteLinkEndElement();
         o.WriteProperty("ВидСклада", Guides["ObjectType"], objecT.Type);
         o.WriteProperty("Комментарий", "Строка", objecT.Comment);
         o.WriteProperty("Наименование", "Строка", objecT.Name);
         o.WriteProperty("ПометкаУдаления", "Булево", objecT.Deleted);
         // Inserts the price type's stored snippet as raw XML, linking the warehouse to the object
         // written by WritePriceType.
         o.WritePropertyRaw("ТипЦенРозничнойТорговли", Guides["PriceType"], DictPriceType[objecT.PriceType]);
         o.WriteObjectEndElement();

         // The reference records ЭтоГруппа as <Пусто/> plus the code, mirroring the two properties
         // inside the link block.
         DictObjects.Add(objecT.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Пусто/></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + objecT.Code + "</Значение></Свойство></Ссылка>");
      }
      #endregion

      #region //measures
      /// <summary>
      /// Takes distinct Measure1 values across all goods, not only those in the export period.
      /// DISTINCT compares the raw text, so "kg" and "KG" arrive as two rows that both upper-case
      /// to "KG" and reach WriteMeasure with the same code.
      /// </summary>
      private void SelectMeasures()
      {
         DictMeasures = new DictionaryW<string, string>();
         DictMeasures.Add("", "");

         Measure m;

         DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Measure1 FROM goods", "goods");

         foreach (DataRow dr in ds.Tables[0].Rows)
         {
            m = new Measure();
            m.Code = dr["Measure1"].ToString().ToUpper();
            m.Name = dr["Measure1"].ToString().ToUpper();
            m.FullName = dr["Measure1"].ToString().ToUpper();
            m.Deleted = "";
            WriteMeasure(m);
         }
      }
      #endregion
   }
}
