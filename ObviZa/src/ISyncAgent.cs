/*
 * Gives access to one Catalog with its shop adapter and data adapter, and syncs the contents
 * chosen.
 */
namespace ObviZa.SynchronizationService
{
    public interface ISyncAgent
    {
        void                SynchronizeCatalog( CatalogContents contents );

        IObviZaAdapter  ObviZaAdapter
        {
            get;
        }

        IDataAdapter        DataAdapter
        {
            get;
        }

        Catalog             Catalog
        {
            get;
        }
    }
}
