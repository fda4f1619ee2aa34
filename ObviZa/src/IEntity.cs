namespace ObviZa.SynchronizationService
{   
    /// <summary>
    /// Entities carry both a local Id and the shop's nullable ObviZaId; null means not yet known
    /// to the shop.
    /// </summary>
    public interface IEntity
    {
        /// <summary>
        /// Hides object.GetHashCode with a string-returning version, so callers must go through
        /// IEntity to reach it.
        /// </summary>
        string GetHashCode();

        string Id
        {
            get;
            set;
        }

        int? ObviZaId
        {
            get;
            set;
        }

        EntityState State
        {
            get;
            set;
        }

        string CustomData
        {
            get;
            set;
        }

        string Timestamp
        {
            get;
            set;
        }
    }
}
