/*
 * Runs one synchronization pass. The catalog is loaded from DataAdapter on first use and kept on
 * the agent for later passes. Local changes are then pushed to ObviZa, ObviZa's changes are pulled
 * into the catalog, the catalog is saved, and the operations log is marked synced last. No step
 * catches exceptions, so a failure ends the pass; if saving throws, the log is not marked.
 */
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.Strategies;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService
{
	public class SyncAgent : ISyncAgent
	{
		#region Public Constructors

		/// <summary>
		/// Both adapters must be assigned through the properties before SynchronizeCatalog runs.
		/// </summary>
		public SyncAgent()
		{
		}

		public SyncAgent(IObviZaAdapter obviZaAdapter, IDataAdapter dataAdapter)
		{
			ObviZaAdapter = obviZaAdapter;
			DataAdapter = dataAdapter;
		}

		#endregion

		#region Protected Fields

		protected static NLog.Logger log = NLog.LogManager.GetCurrentClassLogger();

		#endregion

		#region Public Properties

		public IObviZaAdapter ObviZaAdapter { get; set; }

		public IDataAdapter DataAdapter { get; set; }

		public Catalog Catalog { get; set; }

		#endregion

		#region Public Methods

		public virtual void SynchronizeCatalog(CatalogContents contents)
		{
			// --- get current catalog from db
			if (Catalog == null)
			{
				log.Debug("Loading catalog...");
				Catalog = DataAdapter.LoadCatalog();
			}

			// --- update existing products in SC
			log.Info("Updating ObviZa from catalog...");
			ObviZaAdapter.UpdateObviZaFromCatalog(Catalog, contents);

			// --- get synchronized changes from SC
			log.Info("Updating catalog from ObviZa...");
			ObviZaAdapter.UpdateCatalogFromObviZa(Catalog, contents);

			// --- save catalog
			log.Debug("Saving catalog...");
			DataAdapter.SaveCatalog(Catalog);

			// --- mark the operations log as synced
			log.Debug("Marking operations log synced...");
			ObviZaAdapter.MarkOperationsLogSynced(Catalog, contents);
		}

		#endregion
	}
}
