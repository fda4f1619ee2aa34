/*
 * Describes entity collections that track sync state. The non-generic part deletes or removes by
 * both ids and reports pending updates. The generic part adds lookups and arrays of new or
 * modified, deleted and unsynchronized entities.
 */
using System.Collections;
using System.Collections.Generic;

using ObviZa.SynchronizationService.Entities;

namespace ObviZa.SynchronizationService
{   
    public interface IEntityList : IEnumerable
    {
        void                Delete( string Id, int obviZaId );
        void                Remove( string Id, int obviZaId );

        void                ResetToSynchronized();
        bool                HasUpdates
        {
            get;
        }
    }
    
    /// <summary>
    /// The new() constraint lets an implementation create T instances itself.
    /// </summary>
    public interface IEntityList< T > : IEntityList, IEnumerable where T : class, IEntity, new()
    {
        T                   FindById( string Id );
        T                   FindByObviZaId( int obviZaId );

        T[]                 NewOrModified
        {
            get;
        }

        T[]                 Deleted
        {
            get;
        }

        T[]                 NotSynchronized
        {
            get;
        }
    }
}
