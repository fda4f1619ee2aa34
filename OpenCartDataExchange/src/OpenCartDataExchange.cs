/*
 * Runs a timed exchange between the warehouse data loaded through GlobalData.WHPro and a database
 * named by SERVER_TYPE_NAME, as a DeviceServer. StartWorking copies settings into fields, several
 * of them static so other members share them, loads nomenclatures and creates three WinForms
 * timers. The send and get timers each run one pass per schedule mode and share deviceBusy, so
 * only one pass runs at a time. ThreadTimer checks every second and stops the server once both
 * timers have set their Tag to true. SendDataToERP rebuilds the static catalog on every run and
 * reports counts through ServerMessage.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Web;
using System.Windows.Forms;
using System.Data;
using System.Reflection;

using Telbebex.Data;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;

namespace OpenCartDataExchange
{
    public partial class OpenCartDataExchange : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "OpenCart Data Exchange (MSSQL)";
        /// <summary>
        /// Static, like catalog, seowords and the option flags below, so every instance sees the
        /// value set by the most recent StartWorking call.
        /// </summary>
        static string imageFolder = null;
        dbServices OCDbSrv = null;
        Database db = null;
        JalreTia.WarehousePro WHPro = null;
        JalreTia.Operations.WarehouseProOperation operation = null;
        /// <summary>
        /// Replaced with a new Catalog at start and at the top of every send pass, so counts in the
        /// summary cover only the current run.
        /// </summary>
        static Catalog catalog = null;

        string folderToWrite = "";
        string folderToWatch = "";
        /// <summary>
        /// Each timer's Tag means finished: true once a one-shot run has happened or when the mode
        /// is manual. ThreadTimerTick reads both Tags.
        /// </summary>
        System.Windows.Forms.Timer SendDataTimer;
        System.Windows.Forms.Timer GetDataTimer = null;
        System.Windows.Forms.Timer ThreadTimer = null;
        /// <summary>
        /// Shared by both tick handlers. A tick that finds it true returns before stopping its
        /// timer, so that timer keeps its schedule and tries again on its next tick.
        /// </summary>
        bool deviceBusy = false;
        /// <summary>
        /// SQL list built in StartWorking by dropping the first and last character of
        /// GoodsGroupsIDList and wrapping the rest in parentheses; for example ",4,9," becomes
        /// "(4,9)".
        /// </summary>
        string GroupFilter;

        string ApplicationExchangeFolder;
        public static List<int> langList;
        public static Dictionary<int, string> langDict;

        /// <summary>
        /// SQL fragment chosen from the Usability setting and meant to be appended after a WHERE
        /// clause. It stays empty if the setting matches none of the three cases.
        /// </summary>
        private string usability = "";

        private OCAnswer ocAnswer;
        private DataTable dt;
        private string tablePrefix;
        public static string textFolder;
        public static bool noOptions;
        public static bool boolOption2;
        public static bool boolOption5;
        public static int objectID;
        public static string objectsGroupsIDList;
        public static string objectsGroupsList;
        public string totalMessage;
        /// <summary>
        /// Counters reset at the start and at each send pass. selectCount plus queryCount is shown
        /// as Requests and imagesCount as Images in the summary.
        /// </summary>
        private int selectCount;
        private int queryCount;
        private int imagesCount;
        private List<String> queryList;
        private List<int> ignoreProductID;
        private string OCVersion;
        private string prep;
        private List<ProductImageActionClass> Images;
        private List<string> imageSortOrders;
        static Url_Alias seowords;
        private static bool boolOption0;

		public OpenCartDataExchange()
		{
			// Each of these base flags is only switched on here; nothing in this constructor turns
			// one off.
			base._AutoStart = true;
			base._Enabled = true;
			base._Interface = true;
			base._ServerId = true;
			base._ServerName = true;
			base._ServerType = true;
			base._Started = true;
			base._StartTypeSendData = true;
			base._StartTypeGetData = true;
			base._TimeToGetData = true;
			base._TimeToSendData = true;
			base._SendDataInterval = true;
			base._GetDataInterval = true;
			base._HTTPAddress = true;
			base._GoodsGroupList = true;
			base._UserPassword = true;
			base._OnlyTimeToGetData = true;
			base._OnlyTimeToSendData = true;
			base._MIPrice = true;
			base._ServerObject = true;
			base._ImageFolder = true;
			base._TextFolder = true;
			base._DocumentType = true;
			base._Option1 = true;
			base._Option2 = true;
			base._Option3 = true;
			base._BoolOption0 = true;
			base._DocumentTypesList = true;
			base._Usability = true;
			base._BoolOption1 = true;
			base._BoolOption2 = true;
			base._BoolOption3 = true;
			base._BoolOption4 = true;
			base._BoolOption5 = true;
			base._ObjectsGroupsList = true;
			base._GoodsIDField = true;
			base.HideDocumentTypes = true;
			base.LicenseRequired = true;
			base.ExtendedLicenseRequired = true;
			base.SupportedInterfaces = new List<Interfaces>() { Interfaces.Database };
			base.AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
			// The folder name is appended to AppWorkingFolder with no separator, so the working
			// folder value must end in a separator for Exchange to be created inside it.
			this.ApplicationExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
			if (!Directory.Exists(this.ApplicationExchangeFolder))
				Directory.CreateDirectory(this.ApplicationExchangeFolder);
		}

		public override void Initialize()
		{
			// The base runs first, so the translations and the DocumentTypes list set below
			// replace whatever it set up.
			base.Initialize();
			this.SetTranslation("DocumentTypesList", "Данные для обновления", "Данните за актуализиране", "Data for updating", "Datele pentru actualizarea");
			this.SetTranslation("BoolOption0", "Только обновление", "Само актуализация", "Update only", "Numai actualizare");
			this.SetTranslation("BoolOption1", "Скрывать несинхронизированные", "Скриване на несинхронизирани стоки", "Hide non-synchronized", "Ascunde non-sincronizate");
			this.SetTranslation("BoolOption2", "Только количество и цена", "Само количество и цена", "Quantity and price only", "Numai cantitatea și prețul");
			this.SetTranslation("BoolOption3", "Только новые товары", "Само нови стоки", "New goods only", "Numai produse noi");
			this.SetTranslation("BoolOption4", "Регистрация доставки", "Фактуриране на доставка", "Delivery registartion", "Delivery registartion");
			this.SetTranslation("BoolOption5", "Минимальное количество", "Минимално количество", "Minimal quantity", "Cantitatea minimala");
			this.SetTranslation("Object", "Объект для операции", "Обект за операция", "Object for operation", "Depozit pentru operatiuni");
			this.SetTranslation("ObjectsGroupsList", "Группы объектов для склада", "Групи от обекти за количества", "Object groups for store", "Grupe depozite pentru cantitati");
			this.SetTranslation("StringOption0", "Префикс", "Префикс", "Prefix", "Prefix");
			this.SetTranslation("GoodsIDField", "Поле производителя", "Поле за производител", "Manufacturer field", "Câmp Producator");
			base.DocumentTypes = new List<MIOperation>() { MIOperation.Sale, MIOperation.Order };
		}

		/// <summary>
		/// Stores one setting caption in four languages, in the order ru, bg, en, ro. Removing each
		/// key before adding it lets the same key be set again, as on a repeated Initialize.
		/// </summary>
		private void SetTranslation(string key, string ru, string bg, string en, string ro)
		{
			var translation = GlobalData.GlobalTranslateManager[this.ToString()];
			translation.ru.Remove(key);
			translation.bg.Remove(key);
			translation.en.Remove(key);
			translation.ro.Remove(key);
			translation.ru.Add(key, ru);
			translation.bg.Add(key, bg);
			translation.en.Add(key, en);
			translation.ro.Add(key, ro);
		}

		public override void StartWorking()
		{
			base.StartWorking();
			this.tablePrefix = base.StringOption0;
			textFolder = base.TextFolder;
			boolOption2 = base.BoolOption2;
			boolOption5 = base.BoolOption5;
			this.selectCount = 0;
			this.queryCount = 0;
			this.imagesCount = 0;
			this.queryList = new List<string>();
			this.ignoreProductID = new List<int>();
			objectsGroupsIDList = base.ObjectsGroupsIDList;
			objectsGroupsList = base.ObjectsGroupsList;
			imageFolder = base.ImageFolder;
			boolOption0 = base.BoolOption0;
			// noOptions is set when all three option strings are empty or when DocumentTypesList
			// lacks the localized "Options" entry. Nothing in this method sets it back to false.
			if (string.IsNullOrEmpty(base.Option1 + base.Option2 + base.Option3) || !base.DocumentTypesList.Contains(LocaleString("Options")))
			{
				noOptions = true;
			}
			try
			{
				OpenCartDataExchange.catalog = new Catalog();
				seowords = new Url_Alias();
				// All setup runs only when the server is not already started, so a second call on
				// a running server only rebuilds catalog and seowords.
				if (!base.Started)
				{
					GlobalData.WHProInit(false);
					if (GlobalData.WHPro.Init() != WhProInitResult.wiOK) return;
					if (!GlobalData.WHPro.LoadNomenclatures(true)) return;
					if (GlobalData.WHPro == null) return;
					this.WHPro = GlobalData.WHPro;
					this.db = GlobalData.WHPro.dbApp;
					((Telbebex.Nomenclatures.Nomenclature)this.WHPro.objects).Find(base.ServerObject);
					OpenCartDataExchange.objectID = this.WHPro.objects.Object.ID;
					this.GroupFilter = "(" + base.GoodsGroupsIDList.Substring(1, base.GoodsGroupsIDList.Length - 2) + ")";
					switch (base.Usability)
					{
						case Usability.uNormal:
							this.usability = " AND Goods.IsVeryUsed = 0 AND Goods.Deleted = 0";
							break;
						case Usability.uVeryUsed:
							this.usability = " AND Goods.IsVeryUsed = -1 AND Goods.Deleted = 0";
							break;
						case Usability.uAll:
							this.usability = " AND Goods.IsVeryUsed IN (0,-1) AND Goods.Deleted = 0";
							break;
					}
					this.GetGoodID("shipping");
					this.GetGoodID("voucher");
					this.GetGoodID("coupon");
					// A Sale setup without a server object cannot run, so it logs the localized
					// message and marks the server as errored instead of creating timers.
					if (base.DocumentType == MIOperation.Sale && string.IsNullOrEmpty(base.ServerObject.Trim()))
					{
						Logger.RegisterMessage(this, new Exception(GlobalData.TranslateManager.Localize("NoObjectSelected")));
						this.StopWorking();
						base.ServerActiveState = ServerActiveState.saError;
					}
					else
					{
						GlobalData.WHProInit(true);
						if (GlobalData.WHPro == null) return;
						this.WHPro = GlobalData.WHPro;
						base.Started = true;
						// ThreadTimer starts first so that the finished check runs from the first
						// second on.
						this.ThreadTimer = new System.Windows.Forms.Timer() { Interval = 1000 };
						this.ThreadTimer.Tick += new EventHandler(this.ThreadTimerTick);
						this.ThreadTimer.Start();
						this.InitializeConnection();
						this.InitializeGetTimer();
						// The send timer is created a second after the get timer, so with both on
						// stOnStart the get pass normally ticks first and the send tick finds
						// deviceBusy set and waits for a later tick.
						System.Threading.Thread.Sleep(1000);
						this.InitializeSendTimer();
						Logger.RegisterMessage(this, "Started");
						this.GetSpecialSymbols();
					}
				}
			}
			catch (Exception e)
			{
				Logger.RegisterMessage(this, e);
				this.StopWorking();
			}
			GC.Collect();
		}

		public override void StopWorking()
		{
			try
			{
				// Started is cleared first, so a repeated call does nothing. The timers are
				// stopped and dropped, and StartWorking creates new ones.
				if (base.Started)
				{
					base.Started = false;
					this.deviceBusy = false;
					base.StopWorking();
					this.ThreadTimer.Stop();
					this.SendDataTimer.Stop();
					this.GetDataTimer.Stop();
					this.ThreadTimer = null;
					this.SendDataTimer = null;
					this.GetDataTimer = null;
					base.Started = false;
					Logger.RegisterMessage(this, "Stopped");
				}
			}
			catch (Exception e)
			{
				Logger.RegisterMessage(this, e);
			}
			GC.Collect();
		}

		public override void Init()
		{
			base.Init();
		}

		private void InitializeConnection()
		{
			GlobalData.WHProInit(true);
		}

		private void InitializeSendTimer()
		{
			this.SendDataTimer = new System.Windows.Forms.Timer()
			{
				Interval = base.StartTypeSendData == StartTypes.stInterval ? base.SendDataInterval * 60000 : 60000,
				Tag = false
			};
			// On-start mode overrides the interval so the single run begins about one second after
			// the timer starts.
			if (base.StartTypeSendData == StartTypes.stOnStart)
				this.SendDataTimer.Interval = 1000;
			this.SendDataTimer.Tick += new EventHandler(this.SendDataTimerTick);
			if (base.StartTypeSendData != StartTypes.stManual)
				this.SendDataTimer.Start();
			else
				this.SendDataTimer.Tag = true;
		}

		private void InitializeGetTimer()
		{
			this.GetDataTimer = new System.Windows.Forms.Timer()
			{
				Interval = base.StartTypeGetData == StartTypes.stInterval ? base.GetDataInterval * 60000 : 60000,
				Tag = false
			};
			if (base.StartTypeGetData == StartTypes.stOnStart)
				this.GetDataTimer.Interval = 1000;
			this.GetDataTimer.Tick += new EventHandler(this.GetDataTimerTick);
			if (base.StartTypeGetData != StartTypes.stManual)
				this.GetDataTimer.Start();
			else
				this.GetDataTimer.Tag = true;
		}

		private void SendDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				if (this.deviceBusy) return;
				this.deviceBusy = true;
				// The timer is stopped while work runs so ticks do not pile up. The interval and
				// every-day modes restart it, and stOnce until its minute matches.
				this.SendDataTimer.Stop();
				switch (base.StartTypeSendData)
				{
					case StartTypes.stOnStart:
						this.SendDataToERP();
						// Tag true marks the one run as done. The timer is not restarted, so
						// ThreadTimerTick can stop the server once the get side is also done.
						this.SendDataTimer.Tag = true;
						break;
					case StartTypes.stInterval:
						this.SendDataToERP();
						this.SendDataTimer.Start();
						break;
					case StartTypes.stEveryDay:
						// Only the hour and minute are compared. With the one-minute interval, a
						// run happens on the tick that falls inside the configured minute.
						if (DateTime.Now.ToString("HH:mm") == base.TimeToSendData.ToString("HH:mm"))
							this.SendDataToERP();
						this.SendDataTimer.Start();
						break;
					case StartTypes.stOnce:
						// This comparison includes the date, so the run happens on that one minute
						// only. The timer is not restarted after the run, so no further ticks come.
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
						{
							this.SendDataToERP();
							this.SendDataTimer.Tag = true;
						}
						else
							this.SendDataTimer.Start();
						break;
				}
				// Left true if the pass throws; the catch then calls StopWorking, which clears it.
				this.deviceBusy = false;
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
				// Any exception here stops the whole server, not only this timer.
				this.StopWorking();
			}
		}

		private void GetDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				if (this.deviceBusy) return;
				this.deviceBusy = true;
				// The timer is stopped while work runs so ticks do not pile up. The interval and
				// every-day modes restart it, and stOnce until its minute matches.
				this.GetDataTimer.Stop();
				switch (base.StartTypeGetData)
				{
					case StartTypes.stOnStart:
						this.GetDataFromERP();
						// Marks the get side as finished after its single run.
						this.GetDataTimer.Tag = true;
						break;
					case StartTypes.stInterval:
						this.GetDataFromERP();
						this.GetDataTimer.Start();
						break;
					case StartTypes.stEveryDay:
						// Only the hour and minute are compared, the same rule as on the send
						// side.
						if (DateTime.Now.ToString("HH:mm") == base.TimeToGetData.ToString("HH:mm"))
							this.GetDataFromERP();
						this.GetDataTimer.Start();
						break;
					case StartTypes.stOnce:
						// This comparison includes the date, so the run happens on that one minute
						// only. The timer is not restarted after the run, so no further ticks come.
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
						{
							this.GetDataFromERP();
							this.GetDataTimer.Tag = true;
						}
						else
							this.GetDataTimer.Start();
						break;
				}
				// Reached only when the pass does not throw; otherwise StopWorking clears the
				// flag.
				this.deviceBusy = false;
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
				this.StopWorking();
			}
		}

		private void ThreadTimerTick(object sender, EventArgs e)
		{
			// Stopped while checking and restarted only if a timer is still pending, so it keeps
			// polling once a second until both Tags are true.
			this.ThreadTimer.Stop();
			if ((bool)this.SendDataTimer.Tag && (bool)this.GetDataTimer.Tag)
				this.StopWorking();
			else
				this.ThreadTimer.Start();
		}

		private void GetSpecialSymbols()
		{
			Regex regex;
			Match match;
			if (base.UsePrefixes)
			{
				// For the prefix, any "<Default>" token empties the whole value, while the suffix
				// below only has the token itself removed.
				if (base.Prefix.Contains("<Default>"))
				{
					base.Prefix = "";
				}
				if (base.Prefix.Contains("<CHR"))
				{
					// Each <CHRn> token, with n of one to three digits, becomes the character with
					// that code; for example "<CHR13><CHR10>" becomes a carriage return and line
					// feed.
					regex = new Regex("<CHR(?<code>\\d{1,3})>");
					for (match = regex.Match(base.Prefix); match.Success; match = match.NextMatch())
					{
						// Each pass replaces only the leftmost remaining token. Matches come from
						// the string as it was before the loop and run left to right, so each
						// match's code lands in the right place.
						base.Prefix = regex.Replace(base.Prefix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
					}
				}
			}
			else
			{
				// With prefixes turned off the prefix is forced to an empty string, so later code
				// can append it without a check.
				base.Prefix = "";
			}
			if (base.UseSuffixes)
			{
				if (base.Suffix.Contains("<Default>"))
				{
					base.Suffix = base.Suffix.Replace("<Default>", "");
				}
				if (base.Suffix.Contains("<CHR"))
				{
					regex = new Regex("<CHR(?<code>\\d{1,3})>");
					for (match = regex.Match(base.Suffix); match.Success; match = match.NextMatch())
					{
						base.Suffix = regex.Replace(base.Suffix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
					}
				}
			}
			else
			{
				base.Suffix = "";
			}
		}

		private void SendDataToERP()
		{
			try
			{
				// Counters, query lists, catalog and SEO words start empty on every run, so
				// nothing from a previous pass carries over.
				this.selectCount = 0;
				this.queryCount = 0;
				this.imagesCount = 0;
				this.queryList = new List<string>();
				this.ignoreProductID = new List<int>();

				OpenCartDataExchange.catalog = new Catalog();
				seowords = new Url_Alias();

                // Nomenclatures are reloaded on each pass, so warehouse changes made since the
                // last run are picked up. A failed load ends the pass without changing
                // ServerActiveState.
                GlobalData.WHProInit(false);
                if (GlobalData.WHPro.Init() != WhProInitResult.wiOK) return;
                if (!GlobalData.WHPro.LoadNomenclatures(true)) return;

                if (GlobalData.WHPro == null) return;
                this.WHPro = GlobalData.WHPro;
                this.db = GlobalData.WHPro.dbApp;
                ((Telbebex.Nomenclatures.Nomenclature)this.WHPro.objects).Find(this.ServerObject);
				OpenCartDataExchange.objectID = this.WHPro.objects.Object.ID;
				this.Images = new List<ProductImageActionClass>();
				this.imageSortOrders = new List<string>();

				// OCDbSrv is cleared before GetOCParameters so that it is set up again for this
				// pass.
				this.OCDbSrv = null;
				this.GetOCParameters();
				// Both branches call the same methods in the same order. They differ only in which
				// progress messages are shown and in which counts the final summary lists.
				if (boolOption2)
				{
					this.DetectLangID();
					this.SelectManufacturers();
					this.SendQuery();
					this.SelectCustomerGroups();
					this.SendQuery();
					this.SelectCategories();
					this.SendQuery();
					this.SelectGoods();
					this.SendQuery();
					this.SendSeoWords();
					this.SendQuery();
					this.SelectProductSpecial();
					this.SendQuery();
					base.ServerMessage = string.Format("Products {0}", OpenCartDataExchange.catalog.products.Count);
					// The pauses keep each progress message on screen for about a second before
					// the next step overwrites it.
					System.Threading.Thread.Sleep(1000);
					this.SelectOptions();
					this.SendQuery();
					base.ServerMessage = string.Format("Options {0}", OpenCartDataExchange.catalog.product_option_values.Count);
					System.Threading.Thread.Sleep(1000);
					base.ServerActiveState = ServerActiveState.saOnline;
					// PadRight(15) lines up the labels, for example "Images" gets nine spaces,
					// before two tabs and the count. The placeholder numbers follow the array
					// order, so {4} here is the special price count shown on the Prices line.
					base.ServerMessage = string.Format(
						"Products".PadRight(15) + "\t\t{0}\r\n" +
						"Prices".PadRight(15) + "\t\t{4}\r\n" +
						"Options".PadRight(15) + "\t\t{1}\r\n" +
						"Requests".PadRight(15) + "\t\t{2}\r\n" +
						"Images".PadRight(15) + "\t\t{3}", new object[]
					{
						OpenCartDataExchange.catalog.products.Count,
						OpenCartDataExchange.catalog.product_option_values.Count,
						this.selectCount + this.queryCount,
						this.imagesCount,
						OpenCartDataExchange.catalog.product_specials.Count
					});
				}
				else
				{
					this.DetectLangID();
					this.SelectManufacturers();
					this.SendQuery();
					base.ServerMessage = string.Format("Manufacturers {0}", OpenCartDataExchange.catalog.manufacturers.Count);
					System.Threading.Thread.Sleep(1000);
					this.SelectCustomerGroups();
					this.SendQuery();
					base.ServerMessage = string.Format("Customer Groups {0}", OpenCartDataExchange.catalog.customer_groups.Count);
					System.Threading.Thread.Sleep(1000);
					this.SelectCategories();
					this.SendQuery();
					base.ServerMessage = string.Format("Categories {0}", OpenCartDataExchange.catalog.categories.Count);
					System.Threading.Thread.Sleep(1000);
					this.SelectGoods();
					this.SendQuery();
					base.ServerMessage = string.Format("Products {0}", OpenCartDataExchange.catalog.products.Count);
					this.SendSeoWords();
					this.SendQuery();
					System.Threading.Thread.Sleep(1000);
					this.SelectProductSpecial();
					this.SendQuery();
					base.ServerMessage = string.Format("Prices {0}", OpenCartDataExchange.catalog.product_specials.Count);
					System.Threading.Thread.Sleep(1000);
					this.SelectOptions();
					this.SendQuery();
					base.ServerMessage = string.Format("Options {0}", OpenCartDataExchange.catalog.product_option_values.Count);
					System.Threading.Thread.Sleep(1000);
					base.ServerActiveState = ServerActiveState.saOnline;
					// Placeholder {6} is the special price count, so Prices appears before Options
					// even though its value comes last in the array.
					base.ServerMessage = string.Format(
						"Manufacturers".PadRight(15) + "\t\t{0}\r\n" +
						"Categories".PadRight(15) + "\t\t{1}\r\n" +
						"Products".PadRight(15) + "\t\t{2}\r\n" +
						"Prices".PadRight(15) + "\t\t{6}\r\n" +
						"Options".PadRight(15) + "\t\t{3}\r\n" +
						"Requests".PadRight(15) + "\t\t{4}\r\n" +
						"Images".PadRight(15) + "\t\t{5}", new object[]
					{
						OpenCartDataExchange.catalog.manufacturers.Count,
						OpenCartDataExchange.catalog.categories.Count,
						OpenCartDataExchange.catalog.products.Count,
						OpenCartDataExchange.catalog.product_option_values.Count,
						this.selectCount + this.queryCount,
						this.imagesCount,
						OpenCartDataExchange.catalog.product_specials.Count
					});
				}
			}
			catch (Exception e)
			{
				// The error is handled here, so the tick handler does not stop the server. An
				// interval timer is restarted and the next pass runs as scheduled.
				Logger.RegisterMessage(this, e.Message);
				base.ServerActiveState = ServerActiveState.saError;
			}
		}
	}
}
