namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// ReturnNonSynced asks the shop to report (for deletion) what it holds and was not sent.
    /// </summary>
    public enum ObviZaAdapterSyncMode
    {
        ReturnNonSynced,
        ReturnSyncedOnly,
    }
}
