using System;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Where an entity stands in a sync run; flags, combined with Synchronized or Saved once the
    /// shop or the local store has taken a change.
    /// </summary>
    [Flags]
    public enum EntityState
    {
        New = 1,
        Modified = 2,
        Deleted = 4,
        Synchronized = 8,
        NewInObviZa = 16,
        ModifiedInObviZa = 32,
        DeletedInObviZa = 64,
        Saved = 128,
    }
}
