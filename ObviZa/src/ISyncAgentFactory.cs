namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Builds a sync agent from a name alone; no other setting is passed in.
    /// </summary>
    public interface ISyncAgentFactory
    {
        ISyncAgent          CreateSyncAgent( string name );
    }
}
