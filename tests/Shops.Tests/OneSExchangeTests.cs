using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using JalreTia.Operations;
using Xunit;

namespace Shops.Tests
{
    /// <summary>024 "1C v8.2(1.2) Data Exchange Ukraine": the exchange file for 1C written from Warehouse Pro.</summary>
    [Collection("Host")]
    public class OneSExchangeTests
    {
        private const string Type = "1C v8.2(1.2) Data Exchange Ukraine";

        /// <summary>A sale of two goods today; its document number.</summary>
        private static int NewSale()
        {
            WarehousePro wh = GlobalData.WHPro;
            wh.partners.Find(1);
            wh.objects.Find(1);
            SaleOperation sale = new SaleOperation(wh);
            Assert.True(sale.Init(wh.partners.Partner, wh.objects.Object));
            Assert.True(sale.AddByID(1, 2, 5.5));
            Assert.True(sale.AddByID(2, 3, 1.8));
            Assert.True(sale.Save());
            return sale.DocNumber;
        }

        /// <summary>Sets the server up as a user does and starts it; its send schedule (Now) runs the job once. The file it wrote.</summary>
        private static XDocument Export(DateTime from, DateTime to, string documentTypes)
        {
            // The rules file ships with the part and belongs in the program's Exchange folder.
            string exchange = GlobalData.AppWorkingFolder + "Exchange";
            Directory.CreateDirectory(exchange);
            File.Copy(Path.Combine(Host.Root, "bin", "DeviceDrivers", "Exchange", "ExchangeRules8.2.xml"), Path.Combine(exchange, "ExchangeRules8.2.xml"), true);

            string folder = Host.NewFolder();
            DeviceServer server = Host.NewServer(Type, s =>
            {
                s.Interface = Interfaces.LPT;
                s.GlobalExchangeFolder = folder;
                s.StartDate = from;
                s.EndDate = to;
                s.DocumentTypesList = documentTypes;
                s.StartTypeSendData = StartTypes.Now;
                s.StartTypeGetData = StartTypes.DoNotStart;
            });
            GlobalData.ServerManager.StartServer(server.ServerId);
            Assert.True(server.Started);
            // Now sends once about a second after the start; the watchdog then stops the server.
            for (DateTime end = DateTime.Now.AddSeconds(60); server.Started && DateTime.Now < end; System.Threading.Thread.Sleep(20))
                System.Windows.Forms.Application.DoEvents();
            Assert.False(server.Started, "the Now schedule did not run");
            return XDocument.Load(Directory.GetFiles(folder, "TelbebexUCTo1C8_2_UKR_*.xml").Single());
        }

        /// <summary>A property of the element itself or of its link (Ссылка), not of the references inside them.</summary>
        private static string Property(XElement parent, string name)
        {
            XElement link = parent.Element("Ссылка");
            return parent.Elements("Свойство").Concat(link != null ? link.Elements("Свойство") : Enumerable.Empty<XElement>())
                .Where(p => (string)p.Attribute("Имя") == name).Select(p => (string)p.Element("Значение")).FirstOrDefault();
        }

        /// <summary>The code of the item a row or property refers to.</summary>
        private static string Item(XElement parent, string name)
        {
            return Property(parent.Elements("Свойство").Single(p => (string)p.Attribute("Имя") == name), "Код");
        }

        private static XElement[] Objects(XDocument file, string type)
        {
            return file.Root.Elements("Объект").Where(o => (string)o.Attribute("Тип") == type).ToArray();
        }

        [Fact]
        public void Export_WritesTheRulesTheReferencesAndTheSaleWithItsTwoLines()
        {
            int acct = NewSale();

            XDocument file = Export(DateTime.Today, DateTime.Today, "");

            Assert.Equal("ФайлОбмена", file.Root.Name.LocalName);
            Assert.Equal("7e141fea-4399-48a2-9e3e-f1994f3acd0e", (string)file.Root.Element("ПравилаОбмена").Element("Ид"));
            string[] goods = Objects(file, "СправочникСсылка.Номенклатура").Where(o => Property(o, "ЭтоГруппа") == null).Select(o => Property(o, "Код")).ToArray();
            Assert.Contains("1001", goods);
            Assert.Contains("1002", goods);
            Assert.Contains("Demo Company Ltd", Objects(file, "СправочникСсылка.Организации").Select(o => Property(o, "Наименование")));
            Assert.Contains("Retail customer", Objects(file, "СправочникСсылка.Контрагенты").Select(o => Property(o, "Наименование")));

            XElement sale = Objects(file, "ДокументСсылка.РеализацияТоваровУслуг").Single(o => Property(o.Element("Ссылка"), "Номер") == acct.ToString());
            Assert.Equal("1", Item(sale, "Контрагент"));
            XElement[] rows = sale.Element("ТабличнаяЧасть").Elements("Запись").ToArray();
            Assert.Equal(2, rows.Length);
            Assert.Equal(new[] { "1001", "2.00", "5.50", "11.00" }, new[] { Item(rows[0], "Номенклатура"), Property(rows[0], "Количество"), Property(rows[0], "Цена"), Property(rows[0], "Сумма") });
            Assert.Equal(new[] { "1002", "3.00", "1.80", "5.40" }, new[] { Item(rows[1], "Номенклатура"), Property(rows[1], "Количество"), Property(rows[1], "Цена"), Property(rows[1], "Сумма") });
            Assert.Equal("16.40", Property(sale, "СуммаДокумента"));
        }

        [Fact]
        public void DocumentTypesList_LeavesOutTheTypesNotChosen()
        {
            int acct = NewSale();

            XDocument file = Export(DateTime.Today, DateTime.Today, GlobalData.TranslateManager.Localize("Purchase"));

            Assert.DoesNotContain(acct.ToString(), Objects(file, "ДокументСсылка.РеализацияТоваровУслуг").Select(o => Property(o.Element("Ссылка"), "Номер")));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Номенклатура"));
        }

        [Fact]
        public void NoDocumentsInThePeriod_WritesTheReferencesOnly()
        {
            XDocument file = Export(new DateTime(2001, 1, 1), new DateTime(2001, 1, 31), "");

            Assert.Empty(file.Root.Elements("Объект").Where(o => ((string)o.Attribute("Тип")).StartsWith("ДокументСсылка.")));
            Assert.Empty(Objects(file, "СправочникСсылка.Номенклатура").Where(o => Property(o, "ЭтоГруппа") == null));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Организации"));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Контрагенты"));
        }
    }
}
