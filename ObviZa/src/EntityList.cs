using System.Collections.Generic;
using System.Linq;

namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// The catalog's list of one kind of entity, found by local id or by shop id.
    /// </summary>
    public class EntityList<T> : List<T>, IEntityList<T> where T : class, IEntity, new()
    {
        public T FindById(string Id)
        {
            return this.FirstOrDefault(e => e.Id == Id);
        }

        public T FindByObviZaId(int obviZaId)
        {
            return this.FirstOrDefault(e => e.ObviZaId == obviZaId);
        }

        /// <summary>
        /// Marks the entity deleted; one the catalog doesn't hold is added as deleted, so that a
        /// DELETE goes to the shop.
        /// </summary>
        public void Delete(string Id, int obviZaId)
        {
            T entity = FindById(Id) ?? FindByObviZaId(obviZaId);
            if (entity == null)
                Add(new T() { Id = Id, ObviZaId = obviZaId, State = EntityState.Deleted });
            else
            {
                entity.ObviZaId = obviZaId;
                entity.State = EntityState.Deleted;
            }
        }

        public void Remove(string Id, int obviZaId)
        {
            T entity = FindById(Id) ?? FindByObviZaId(obviZaId);
            if (entity != null)
                Remove(entity);
        }

        /// <summary>
        /// Drops the deleted entities and marks the rest synchronized.
        /// </summary>
        public void ResetToSynchronized()
        {
            RemoveAll(e => (e.State & EntityState.Deleted) != 0);
            foreach (T entity in this)
                entity.State = EntityState.Synchronized;
        }

        /// <summary>
        /// Lookups search the list itself, so there is no index to rebuild after ids change.
        /// </summary>
        public void RebuildIndexes()
        {
        }

        /// <summary>
        /// Entities whose state asks for an operation in the shop (see
        /// SynchronizationStrategy.GetEntityModifyOperationType), in list order.
        /// </summary>
        public T[] ForSynchronization()
        {
            return this.Where(e => e.State == EntityState.New || e.State == EntityState.Modified || e.State == EntityState.Deleted
                                || e.State == (EntityState.NewInObviZa | EntityState.Saved)).ToArray();
        }

        public bool HasUpdates
        {
            get { return this.Any(e => e.State != EntityState.Synchronized); }
        }

        public T[] NewOrModified
        {
            get { return this.Where(e => e.State == EntityState.New || e.State == EntityState.Modified).ToArray(); }
        }

        public T[] Deleted
        {
            get { return this.Where(e => e.State == EntityState.Deleted).ToArray(); }
        }

        public T[] NotSynchronized
        {
            get { return this.Where(e => (e.State & EntityState.Synchronized) == 0).ToArray(); }
        }
    }
}
