/*
 * Exercises the host's global state, which one HostFixture builds for every test of the Host
 * collection: the Warehouse Pro connection and its partner, object and group lists, a sale saved
 * through SaleOperation, the UC Server Manager plug-in, T-SQL forms of SQL, Licensing and an
 * unknown section id. Each server is made by NewServer under a config section with a fresh random
 * id, so tests never share one and sections left by earlier runs don't clash. Each database test
 * calls GlobalData.WHProInit itself rather than relying on another test, since xUnit sets no order
 * among tests.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using JalreTia;
using JalreTia.Operations;
using Telbebex.Common;
using Xunit;

namespace Core.Tests
{
    [Collection("Host")]
    public class HostTests
    {
        /// <summary>
        /// Ids are S and the 32 hex digits of a new Guid, so each call makes a distinct section.
        /// The settings delegate runs after ServerType is set and before UpdateInfo, so whatever it
        /// changes is part of what UpdateInfo takes.
        /// </summary>
        private static string NewServer(string name, string type, Action<ServerSectionConfig> settings)
        {
            string id = "S" + Guid.NewGuid().ToString("N");
            GlobalData.SectionManager.CreateSection(id, name);
            ServerSectionConfig ssc = (ServerSectionConfig)GlobalData.SectionManager.SectionHandle(id);
            ssc.ServerType = type;
            settings(ssc);
            GlobalData.SectionManager.UpdateInfo(id);
            return id;
        }

        [Fact]
        public void WHProInit_ConnectsThroughTheRegistryAndFillsTheLists()
        {
            GlobalData.WHProInit(false);

            Assert.NotNull(GlobalData.WHPro);
            DataTable partners = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Company FROM partners WHERE Company <> ''").Tables[0];
            DataTable objects = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM objects").Tables[0];
            DataTable groups = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM goodsgroups").Tables[0];
            Assert.True(partners.Rows.Count > 0 && objects.Rows.Count > 0 && groups.Rows.Count > 0);
            // Each list must be one space followed by the query's rows in their order, e.g.
            // companies A and B give " ", "A", "B"; partners with an empty Company are not in it.
            Assert.Equal(new[] { " " }.Concat(partners.Rows.Cast<DataRow>().Select(r => r["Company"].ToString())), GlobalData.WHPartners);
            Assert.Equal(new[] { " " }.Concat(objects.Rows.Cast<DataRow>().Select(r => r["Name"].ToString())), GlobalData.WHObjects);
            Assert.Equal(new[] { " " }.Concat(groups.Rows.Cast<DataRow>().Select(r => r["Name"].ToString())), GlobalData.WHGroups);
        }

        [Fact]
        public void SaleOperation_SavesItsRowsPaymentAndStore()
        {
            GlobalData.WHProInit(false);
            WarehousePro wh = GlobalData.WHPro;
            DataTable goods = wh.dbApp.ExecuteDataset("SELECT ID FROM goods ORDER BY ID").Tables[0];
            int good1 = Convert.ToInt32(goods.Rows[0]["ID"]), good2 = Convert.ToInt32(goods.Rows[1]["ID"]);
            wh.partners.Find(1);
            wh.objects.Find(1);
            // Sums every store row of a good at object 1, the object found above, giving 0 when
            // there is none, so the check holds whatever stock earlier runs left.
            Func<int, double> store = id => Convert.ToDouble(wh.dbApp.ExecuteScalar("SELECT COALESCE(SUM(Qtty), 0) FROM store WHERE GoodID = ? AND ObjectID = 1", id));
            double before1 = store(good1), before2 = store(good2);

            SaleOperation sale = new SaleOperation(wh);
            Assert.True(sale.Init(wh.partners.Partner, wh.objects.Object));
            Assert.True(sale.AddByID(good1, 2, 10.0));
            Assert.True(sale.AddByID(good2, 3, 5.0));
            Assert.True(sale.Save());

            DataTable rows = wh.dbApp.ExecuteDataset("SELECT GoodID, Qtty, PriceOut FROM operations WHERE OperType = 2 AND Acct = ? ORDER BY GoodID", sale.DocNumber).Tables[0];
            Assert.Equal(2, rows.Rows.Count);
            Assert.Equal(2.0, Convert.ToDouble(rows.Rows[0]["Qtty"]));
            Assert.Equal(10.0, Convert.ToDouble(rows.Rows[0]["PriceOut"]));
            Assert.Equal(3.0, Convert.ToDouble(rows.Rows[1]["Qtty"]));
            // 35 is the sale's total, 2 × 10 + 3 × 5, found as the sum of the Mode 1 payment rows
            // under the sale's document number.
            Assert.Equal(35.0, Convert.ToDouble(wh.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM payments WHERE OperType = 2 AND Acct = ? AND Mode = 1", sale.DocNumber)));
            // Stock falls by exactly the quantities sold, 2 and 3.
            Assert.Equal(before1 - 2, store(good1));
            Assert.Equal(before2 - 3, store(good2));
        }

        [Fact]
        public void UCServerManager_IsRegisteredAndStartsItsClientsInOrderThenStops()
        {
            // All three sections below use this type, so it must be registered.
            Assert.True(GlobalData.ServerDictionary.ContainsKey("UC Server Manager"));
            string[] names = { "First" + Guid.NewGuid().ToString("N"), "Second" + Guid.NewGuid().ToString("N") };
            List<string> started = new List<string>();
            foreach (string name in names)
            {
                // Both schedules of each client are disabled, so it runs only when the manager
                // starts it; the handler records a client's name the first time its active state
                // changes, giving the order of the starts.
                string clientId = NewServer(name, "UC Server Manager", s => { s.StartTypeSendData = StartTypes.Disable; s.StartTypeGetData = StartTypes.Disable; });
                DeviceServer client = GlobalData.ServerManager.AddServer(clientId);
                client.ServerActiveStateChanged += (sender, e) => { if (!started.Contains(client.ServerName)) started.Add(client.ServerName); };
            }
            string id = NewServer("Scheduler", "UC Server Manager", s => { s.StartTypeSendData = StartTypes.Manual; s.StartTypeGetData = StartTypes.Disable; });
            // CurrentSection and CurrentClientCollection are set before RefreshConfig, and the
            // manager's Clients are then expected to carry these serial numbers in this order.
            GlobalData.CurrentSection = id;
            GlobalData.CurrentClientCollection = new List<Client>();
            foreach (string name in names)
                GlobalData.CurrentClientCollection.Add(new Client { ECRSerialNumber = name });
            GlobalData.SectionManager.RefreshConfig();

            DeviceServer manager = GlobalData.ServerManager.AddServer(id);
            GlobalData.ServerManager.StartServer(id);
            Assert.Equal(names, manager.Clients.Select(c => c.ECRSerialNumber));
            Assert.True(manager.Started);
            // The manager starts with its send schedule on Manual and must stop by itself within
            // the limit of 30 while the loop is pumped; by then each client must have changed
            // state, in the order given.
            Assert.True(HostFixture.PumpUntil(() => !manager.Started, 30));
            Assert.Equal(names, started);
        }

        [Fact]
        public void TSqlForms_RunOnMariaDb()
        {
            GlobalData.WHProInit(false);
            // TOP 1, square brackets, ISNULL, LEN and the + for strings must give the same text as
            // joining Code and Name of good 1 from a plain query.
            object top = GlobalData.WHPro.dbApp.ExecuteScalar(
                "SELECT TOP 1 [Code] + '-' + ISNULL(Name, '') FROM goods WHERE LEN(Code) > 0 AND ID = ? ORDER BY ID", 1);
            DataRow good = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code, Name FROM goods WHERE ID = 1").Tables[0].Rows[0];
            Assert.Equal(good["Code"] + "-" + good["Name"], top);
            Assert.Equal(DateTime.Now.Date, Convert.ToDateTime(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT GETDATE()")).Date);
        }

        [Fact]
        public void Licensing_RefusesTheNumberTheLicenceFormChecks()
        {
            Licensing licensing = new Licensing();
            string sn = licensing.GenTN("00001");
            // The generated number must not come back from CheckNumber for the 25-digit input, nor
            // may the fixed 25-digit string be returned unchanged.
            Assert.NotEqual(sn, licensing.CheckNumber("1234512345123451234512345", sn, false));
            Assert.NotEqual("8965412345896541450268034", licensing.CheckNumber(sn, "8965412345896541450268034"));
        }

        [Fact]
        public void MissingSectionId_AddsAndStartsNothing()
        {
            int count = GlobalData.ServerCollection.Count;
            // AddServer gives null for a section id that doesn't exist; StartServer on that id
            // must then add no server and leave it not started.
            Assert.Null(GlobalData.ServerManager.AddServer("Snosuchserver"));
            GlobalData.ServerManager.StartServer("Snosuchserver");
            Assert.Equal(count, GlobalData.ServerCollection.Count);
            Assert.False(GlobalData.ServerManager.IsServerStarted("Snosuchserver"));
        }
    }
}
