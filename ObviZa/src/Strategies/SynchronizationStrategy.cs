/*
 * Holds the state logic shared by the entity strategies for the two-step exchange with the ObviZa
 * service. ApplySyncResponse turns each sync verdict into a local state: New for INSERT, Modified
 * for UPDATE, and a removal or a NewInObviZa item for DELETE. GetEntityModifyOperationType then
 * maps these states back to an operation type, so the states it reads are the ones the first step
 * wrote. ApplyModifyResponse adds the Synchronized flag once an operation succeeds. Two protected
 * flags, both false by default, change how DELETE and UPDATE verdicts are applied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
    /// <summary>
    /// Subclasses supply the four typed message builders and appliers, and they reuse the protected
    /// helpers for the entity states.
    /// </summary>
    public abstract class SynchronizationStrategy<SyncInfo, SyncInfoResult, Operation, OperationResult>
    {
        /// <summary>
        /// The logger is static, so each closed generic type has one logger shared by all of its
        /// instances.
        /// </summary>
        protected static NLog.Logger Log = LogManager.GetCurrentClassLogger();

        private IObviZaAdapter m_ObviZaAdapter;
        private bool m_SetNewInObviZaOnDelete = false;
        private bool m_SetModifiedInObviZaOnUpdate = false;

        public abstract SyncInfo[] CreateSyncInfo(Catalog catalog);
        public abstract void ApplySyncResults(Catalog catalog, SyncInfoResult[] results);
        public abstract Operation[] CreateModifyOperations(Catalog catalog);
        public abstract void ApplyModifyResults(Catalog catalog, OperationResult[] results);

        #region Operations on entities

        /// <summary>
        /// Each verdict changes only the item found by Id, and any exception in a branch, such as
        /// one from a failed lookup, is logged and swallowed so that the remaining verdicts are
        /// still applied.
        /// </summary>
        protected virtual void ApplySyncResponse<T>(EntityList<T> entities, string Id, int obviZaId, scSoapApiOperationType operation, string hashCode)
            where T : class, IEntity, new()
        {
            try
            {
                switch (operation)
                {
                    case scSoapApiOperationType.INSERT:
                        // The INSERT verdict sets only the state, since no ObviZa id exists yet
                        // and it is recorded later by ApplyModifyResponse.
                        T entityInsert = entities.FindById(Id);
                        entityInsert.State = EntityState.New;
                        break;
                    case scSoapApiOperationType.UPDATE:
                        T entityUpdate = entities.FindById(Id);
                        entityUpdate.ObviZaId = obviZaId;
                        // With SetModifiedInObviZaOnUpdate on, an update that comes back with a
                        // hash marks the item ModifiedInObviZa instead of Modified.
                        if (SetModifiedInObviZaOnUpdate && !string.IsNullOrEmpty(hashCode))
                            entityUpdate.State = EntityState.ModifiedInObviZa;
                        else
                            entityUpdate.State = EntityState.Modified;
                        break;
                    case scSoapApiOperationType.DELETE:
                        // With SetNewInObviZaOnDelete on, a delete verdict adds a NewInObviZa
                        // item under both ids instead of removing the local one.
                        if (SetNewInObviZaOnDelete)
                            entities.Add(new T() { Id = Id, ObviZaId = obviZaId, State = EntityState.NewInObviZa });
                        else
                            entities.Delete(Id, obviZaId);
                        break;
                }
            }
            catch (Exception ex)
            {
                // The exception text is joined to the format string, so any braces in it would be
                // read as format placeholders.
                Log.Error("ApplySyncResponse<{0}>() failed for operation {1} over {0} with Id='{2}' and ObviZaId='{3}'.\n" + ex.ToString(), typeof(T).Name, operation, Id, obviZaId);
            }
        }

        /// <summary>
        /// An operation other than SUCCESS only logs a warning and leaves both the entity's state
        /// and its ObviZa id unchanged.
        /// </summary>
        protected virtual void ApplyModifyResponse<T>(EntityList<T> entities, string Id, int obviZaId, scSoapApiOperationType operation, scSoapApiOperationStatusCode statusCode, string message)
            where T : class, IEntity, new()
        {
            // If the local Id finds nothing, the lookup falls back to the shop's ObviZaId.
            T entity = entities.FindById(Id);
            if (entity == null)
                entity = entities.FindByObviZaId(obviZaId);

            if (statusCode == scSoapApiOperationStatusCode.SUCCESS)
            {
                if (entity == null)
                    Log.Error("ApplyModifyResponse<{0}>() failed for {3} operation marked SUCCESS, because {0} with ObviZaId='{1}' or Id='{2}' was not found in the catalog.", typeof(T).Name, obviZaId, Id, operation);
                else
                {
                    switch (operation)
                    {
                        case scSoapApiOperationType.INSERT:
                            entity.ObviZaId = obviZaId;
                            // Adding Synchronized makes the state no longer equal plain New, so
                            // GetEntityModifyOperationType gives null for it, provided
                            // Synchronized adds its own bit.
                            entity.State = (EntityState.New | EntityState.Synchronized);
                            break;
                        case scSoapApiOperationType.UPDATE:
                            entity.ObviZaId = obviZaId;
                            entity.State = (EntityState.Modified | EntityState.Synchronized);
                            break;
                        case scSoapApiOperationType.DELETE:
                            // The DELETE success keeps the item in the list and marks it Deleted |
                            // Synchronized, while removal from the list happens only in
                            // ApplySyncResponse.
                            entity.State = (EntityState.Deleted | EntityState.Synchronized);
                            break;
                    }
                }
            }
            else
                Log.Warn("{3} failed for {0} with ObviZaId='{1}', Id='{2}': {4}", typeof(T).Name, obviZaId, Id, operation, message);
        }

        #endregion

        #region Helpers

        /// <summary>
        /// The match is on the exact value, so NewInObviZa alone, ModifiedInObviZa and any state
        /// with the Synchronized flag added return null and produce no operation.
        /// </summary>
        protected virtual scSoapApiOperationType? GetEntityModifyOperationType(IEntity entity)
        {
            switch (entity.State)
            {
                case EntityState.New: return scSoapApiOperationType.INSERT;
                case EntityState.Modified: return scSoapApiOperationType.UPDATE;
                // A NewInObviZa item, as added by the DELETE branch, is sent as an UPDATE only
                // once it also carries Saved.
                case EntityState.NewInObviZa | EntityState.Saved: return scSoapApiOperationType.UPDATE;
                case EntityState.Deleted: return scSoapApiOperationType.DELETE;
            }

            return null;
        }

        /// <summary>
        /// Each dictionary entry becomes one text element, with the key as its lang attribute and
        /// the value as its text.
        /// </summary>
        protected virtual scSoapApiMultilanguageText[] ConvertToMultilanguageText(LocalizableString value)
        {
            if (value == null)
                return null;

            List<scSoapApiMultilanguageText> res = new List<scSoapApiMultilanguageText>();
            foreach (KeyValuePair<string, string> kvp in value)
                res.Add(new scSoapApiMultilanguageText() { lang = kvp.Key, Value = kvp.Value });

            return res.ToArray();
        }

        protected virtual scSoapApiImage ConvertToImage(ImageInfo value)
        {
            // A null image is sent as a request to delete the image, with the Specified flag set
            // so that the flag is serialized.
            if (value == null)
                return new scSoapApiImage() { ImageDelete = true, ImageDeleteSpecified = true };

            // Raw image bytes are sent Base64-encoded, and when ImageData is null no encoded
            // content is sent and only the name and URI go out.
            return new scSoapApiImage() { ImageName = value.ImageName, ImageUri = value.ImageUri, ImageEncoded = (value.ImageData != null) ? Convert.ToBase64String(value.ImageData) : null };
        }

        #endregion

        #region Properties

        /// <summary>
        /// The subclass constructors set the adapter through this setter.
        /// </summary>
        protected IObviZaAdapter ObviZaAdapter { get { return m_ObviZaAdapter; } set { m_ObviZaAdapter = value; } }
        /// <summary>
        /// Setting this to true makes a DELETE verdict add a NewInObviZa item instead of deleting
        /// the local one.
        /// </summary>
        protected bool SetNewInObviZaOnDelete { get { return m_SetNewInObviZaOnDelete; } set { m_SetNewInObviZaOnDelete = value; } }
        protected bool SetModifiedInObviZaOnUpdate { get { return m_SetModifiedInObviZaOnUpdate; } set { m_SetModifiedInObviZaOnUpdate = value; } }

        #endregion
    }
}
