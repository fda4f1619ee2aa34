/*
 * Contract for loading a whole Catalog and saving one back.
 */
namespace ObviZa.SynchronizationService
{
    public interface IDataAdapter
    {
        Catalog LoadCatalog();
        void SaveCatalog(Catalog catalog);
    }
}
