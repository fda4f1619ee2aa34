/*
 * Declares the exchange between a Catalog and the remote shop service. Two methods move catalog
 * data out and in, one marks the operations log synced, and Get sends a raw SOAP request. Settings
 * such as endpoint, credentials, sync mode and chunk sizes are settable properties.
 */
using System.ServiceModel.Channels;

using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService
{
    public interface IObviZaAdapter
    {
        void                        UpdateObviZaFromCatalog( Catalog catalog, CatalogContents contents );
        void                        UpdateCatalogFromObviZa( Catalog catalog, CatalogContents contents );
        void                        MarkOperationsLogSynced( Catalog catalog, CatalogContents contents );
		/// <summary>
		/// Works from a request object alone, without a Catalog or CatalogContents, unlike the
		/// three methods above.
		/// </summary>
		scSoapApiGetResponse        Get( scSoapApiGetRequest getRequest );

        string                      EndpointName
        {
            get;
            set;
        }

        ObviZaAdapterSyncMode   SyncMode
        {
            get;
            set;
        }

        string                      RequestHeaderUsername
        {
            get;
            set;
        }

        string                      RequestHeaderPassword
        {
            get;
            set;
        }

        /// <summary>
        /// Reads and modifications each have their own chunk size, so either can be tuned alone.
        /// </summary>
        int                         GetSyncChunkSize
        {
            get;
            set;
        }

        int                         ModifyChunkSize
        {
            get;
            set;
        }

        IDataAdapter                DataAdapter
        {
            get;
            set;
        }

        /// <summary>
        /// Uses the same CatalogContents type as the contents argument of the sync methods.
        /// </summary>
        CatalogContents             ForceSynchronize
        {
            get;
            set;
        }
    }
}
