/*
 * Checks the exchange-file server type. Each export creates a server that writes into a new folder
 * and starts it, so the Now send schedule runs the job once. It waits for the server to stop
 * itself, then loads the one file matching the export's name pattern. Property and Item read the
 * file's Объект and Свойство layout by the Имя attribute, looking at an element and its Ссылка but
 * no deeper. DropDown drives the settings grid's DocumentTypesEditor without a window, to get the
 * DocumentTypesList value a user would pick. Sales are saved through SaleOperation for partner 1
 * and object 1.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Xml.Linq;
using JalreTia;
using JalreTia.PropertyGridExt;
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
            // Find loads partner 1 and object 1 into Partner and Object, which Init takes. The two
            // lines are good 1 × 2 at 5.5 and good 2 × 3 at 1.8, so the sale totals 11.00 + 5.40 =
            // 16.40.
            WarehousePro wh = GlobalData.WHPro;
            wh.partners.Find(1);
            wh.objects.Find(1);
            SaleOperation sale = new SaleOperation(wh);
            Assert.True(sale.Init(wh.partners.Partner, wh.objects.Object));
            Assert.True(sale.AddByID(1, 2, 5.5));
            Assert.True(sale.AddByID(2, 3, 1.8));
            Assert.True(sale.Save());
            // Returned as the document number; tests match it against Номер in the file and
            // against Acct in operations.
            return sale.DocNumber;
        }

        /// <summary>Sets the server up as a user does and starts it; its send schedule (Now) runs the job once. The file it wrote.</summary>
        private static XDocument Export(DateTime from, DateTime to, string documentTypes)
        {
            // A new folder per export, so the Single at the end sees only this run's file.
            string folder = Host.NewFolder();
            DeviceServer server = Host.NewServer(Type, s =>
            {
                s.Interface = Interfaces.LPT;
                s.GlobalExchangeFolder = folder;
                s.StartDate = from;
                s.EndDate = to;
                // An empty list leaves no document type out; a list such as the editor's
                // "Purchase;" keeps only the types named.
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
            // Single fails if the run wrote no matching file or more than one.
            return XDocument.Load(Directory.GetFiles(folder, "TelbebexUCTo1C8_2_UKR_*.xml").Single());
        }

        /// <summary>A property of the element itself or of its link (Ссылка), not of the references inside them.</summary>
        private static string Property(XElement parent, string name)
        {
            // The element's own Свойство children come first, then those of its Ссылка.
            // FirstOrDefault returns the first match, or null when neither has the name; the tests
            // use that null to tell goods from groups, which carry ЭтоГруппа.
            XElement link = parent.Element("Ссылка");
            return parent.Elements("Свойство").Concat(link != null ? link.Elements("Свойство") : Enumerable.Empty<XElement>())
                .Where(p => (string)p.Attribute("Имя") == name).Select(p => (string)p.Element("Значение")).FirstOrDefault();
        }

        /// <summary>The code of the item a row or property refers to.</summary>
        private static string Item(XElement parent, string name)
        {
            // Single throws unless the element has exactly one property of that name; the code is
            // read as that property's Код, on itself or its Ссылка.
            return Property(parent.Elements("Свойство").Single(p => (string)p.Attribute("Имя") == name), "Код");
        }

        private static XElement[] Objects(XDocument file, string type)
        {
            // Only direct children of the root are searched, so objects nested inside documents
            // are not returned.
            return file.Root.Elements("Объект").Where(o => (string)o.Attribute("Тип") == type).ToArray();
        }

        [Fact]
        public void Export_WritesTheRulesTheReferencesAndTheSaleWithItsTwoLines()
        {
            // An earlier sale whose partner is no longer in Warehouse Pro is left out, and the file goes on.
            int lost = NewSale();
            // For a sale, Acct holds the document number. The earlier sale is pointed at partner
            // 999999, and the export must skip it yet still write the second sale.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET PartnerID = 999999 WHERE OperType = 2 AND Acct = ?", lost);
            int acct = NewSale();

            XDocument file = Export(DateTime.Today, DateTime.Today, "");

            Assert.Equal("ФайлОбмена", file.Root.Name.LocalName);
            // The exchange rules' Ид must be written exactly as this fixed value.
            Assert.Equal("7e141fea-4399-48a2-9e3e-f1994f3acd0e", (string)file.Root.Element("ПравилаОбмена").Element("Ид"));
            // Only goods, not groups: entries with an ЭтоГруппа property are left out.
            string[] goods = Objects(file, "СправочникСсылка.Номенклатура").Where(o => Property(o, "ЭтоГруппа") == null).Select(o => Property(o, "Код")).ToArray();
            Assert.Contains("1001", goods);
            Assert.Contains("1002", goods);
            Assert.Contains("Demo Company Ltd", Objects(file, "СправочникСсылка.Организации").Select(o => Property(o, "Наименование")));
            Assert.Contains("Retail customer", Objects(file, "СправочникСсылка.Контрагенты").Select(o => Property(o, "Наименование")));

            Assert.DoesNotContain(lost.ToString(), Objects(file, "ДокументСсылка.РеализацияТоваровУслуг").Select(o => Property(o.Element("Ссылка"), "Номер")));
            XElement sale = Objects(file, "ДокументСсылка.РеализацияТоваровУслуг").Single(o => Property(o.Element("Ссылка"), "Номер") == acct.ToString());
            // The counterparty code 1 is partner 1, the one NewSale found.
            Assert.Equal("1", Item(sale, "Контрагент"));
            XElement[] rows = sale.Element("ТабличнаяЧасть").Elements("Запись").ToArray();
            Assert.Equal(2, rows.Length);
            // Amounts have two decimals, and each row's sum is quantity times price: 2.00 × 5.50 =
            // 11.00.
            Assert.Equal(new[] { "1001", "2.00", "5.50", "11.00" }, new[] { Item(rows[0], "Номенклатура"), Property(rows[0], "Количество"), Property(rows[0], "Цена"), Property(rows[0], "Сумма") });
            Assert.Equal(new[] { "1002", "3.00", "1.80", "5.40" }, new[] { Item(rows[1], "Номенклатура"), Property(rows[1], "Количество"), Property(rows[1], "Цена"), Property(rows[1], "Сумма") });
            // The document total is the sum of the rows: 11.00 + 5.40 = 16.40.
            Assert.Equal("16.40", Property(sale, "СуммаДокумента"));
        }

        /// <summary>
        /// The settings grid's drop-down for DocumentTypesList (DocumentTypesEditor), as a user ticks
        /// only the given types in it: what it offered, and the value it gives back.
        /// </summary>
        private class DropDown : ITypeDescriptorContext, IWindowsFormsEditorService
        {
            /// <summary>
            /// Null until the editor shows its list through DropDownControl; then it holds every
            /// offered name.
            /// </summary>
            public string[] Offered;
            /// <summary>
            /// The names to leave ticked; every other offered item is unticked.
            /// </summary>
            private readonly string[] tick;

            public DropDown(params string[] tick)
            {
                this.tick = tick;
                // A fresh section with only ServerType set, handed to the editor as Instance, so
                // it lists the document types of this server type.
                ServerSectionConfig section = new ServerSectionConfig();
                section.ServerType = Type;
                Instance = section;
            }

            public string Choose()
            {
                // The object serves as both context and service provider. EditValue shows its list
                // through DropDownControl, then builds the result from the ticked items; for one
                // ticked type, that is its name followed by ";".
                return (string)new DocumentTypesEditor().EditValue(this, this, "");
            }

            public object Instance { get; private set; }
            public IContainer Container { get { return null; } }
            public PropertyDescriptor PropertyDescriptor { get { return null; } }
            public bool OnComponentChanging() { return true; }
            public void OnComponentChanged() { }
            /// <summary>
            /// Every service request returns this object, so the editor's request for
            /// IWindowsFormsEditorService reaches DropDownControl.
            /// </summary>
            public object GetService(System.Type serviceType) { return this; }
            public void CloseDropDown() { }
            /// <summary>
            /// Cancel, so any dialog the editor tried would change nothing.
            /// </summary>
            public DialogResult ShowDialog(Form dialog) { return DialogResult.Cancel; }

            /// <summary>
            /// Records the offered names, then sets each item's Checked before returning, so
            /// EditValue reads back only the ticks given.
            /// </summary>
            public void DropDownControl(Control control)
            {
                ListView list = (ListView)control;
                Offered = list.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray();
                foreach (ListViewItem item in list.Items)
                    item.Checked = tick.Contains(item.Text);
            }
        }

        [Fact]
        public void DocumentTypesList_LeavesOutTheTypesNotChosen()
        {
            int acct = NewSale();
            // Localized so the name matches the text the editor lists under the current language.
            string purchase = GlobalData.TranslateManager.Localize("Purchase");
            DropDown grid = new DropDown(purchase);
            string chosen = grid.Choose();
            Assert.Contains(GlobalData.TranslateManager.Localize("Sale"), grid.Offered);
            Assert.Equal(purchase + ";", chosen);

            XDocument file = Export(DateTime.Today, DateTime.Today, chosen);

            // The sale is left out of the file, while goods are still written.
            Assert.DoesNotContain(acct.ToString(), Objects(file, "ДокументСсылка.РеализацияТоваровУслуг").Select(o => Property(o.Element("Ссылка"), "Номер")));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Номенклатура"));
        }

        [Fact]
        public void NoDocumentsInThePeriod_WritesTheReferencesOnly()
        {
            // A period long past, with no documents, so the export has nothing but reference lists
            // to write.
            XDocument file = Export(new DateTime(2001, 1, 1), new DateTime(2001, 1, 31), "");

            Assert.Empty(file.Root.Elements("Объект").Where(o => ((string)o.Attribute("Тип")).StartsWith("ДокументСсылка.")));
            // No individual goods are written, only groups, so goods appear in the file only
            // through documents; the Организации and Контрагенты lists are still written in full.
            Assert.Empty(Objects(file, "СправочникСсылка.Номенклатура").Where(o => Property(o, "ЭтоГруппа") == null));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Организации"));
            Assert.NotEmpty(Objects(file, "СправочникСсылка.Контрагенты"));
        }
    }
}
