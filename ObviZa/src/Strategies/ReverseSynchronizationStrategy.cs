/*
 * Abstract base for strategies that both send local changes and take in changes recorded by
 * ObviZa. The four type parameters name the operation, its result, the log entry and the
 * acknowledgement. Subclasses assign ObviZaAdapter and implement the four steps.
 * ApplyModifyResponse is a shared helper that applies one operation result to an entity list.
 */
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
	public abstract class ReverseSynchronizationStrategy<Operation, OperationResult, OperationsLog, OperationsLogSynced>
	{
		#region Protected Constructors

		protected ReverseSynchronizationStrategy()
		{
		}

		#endregion

		#region Protected Fields

		/// <summary>
		/// Because the field is static in a generic class, each closed generic type has its own
		/// logger, shared by all of that type's instances.
		/// </summary>
		protected static NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();

		#endregion

		#region Protected Properties

		protected IObviZaAdapter ObviZaAdapter { get; set; }

		#endregion

		#region Public Methods

		public abstract Operation[] CreateModifyOperations(Catalog catalog);

		public abstract void ApplyModifyResults(Catalog catalog, OperationResult[] results);

		public abstract void ApplyOperationsLog(Catalog catalog, OperationsLog[] log);

		public abstract OperationsLogSynced[] GetOperationsLogResult(Catalog catalog);

		#endregion

		#region Protected Methods

		/// <summary>
		/// The entity is looked up by local Id first, and by ObviZaId only if that fails. On
		/// SUCCESS the State is replaced outright, not combined, with New, Modified or Deleted plus
		/// Synchronized. INSERT and UPDATE also store the returned ObviZaId. Any other operation
		/// value leaves the entity untouched. A failure only logs a warning and does not change the
		/// entity.
		/// </summary>
		protected virtual void ApplyModifyResponse<T>(EntityList<T> entities, string Id, int obviZaId, scSoapApiOperationType operation, scSoapApiOperationStatusCode statusCode, string message) where T : class, IEntity, new()
		{
			T entity = entities.FindById(Id);

			if (entity == null)
			{
				entity = entities.FindByObviZaId(obviZaId);
			}

			if (statusCode == scSoapApiOperationStatusCode.SUCCESS)
			{
				if (entity == null)
				{
					Log.Error("ApplyModifyResponse<{0}>() failed for {3} operation marked SUCCESS, because {0} with ObviZaId='{1}' or Id='{2}' was not found in the catalog.",
						new object[] { typeof(T).Name, obviZaId, Id, operation });
				}
				else
				{
					switch (operation)
					{
						case scSoapApiOperationType.INSERT:
							entity.ObviZaId = obviZaId;
							entity.State = EntityState.New | EntityState.Synchronized;
							break;

						case scSoapApiOperationType.UPDATE:
							entity.ObviZaId = obviZaId;
							entity.State = EntityState.Modified | EntityState.Synchronized;
							break;

						case scSoapApiOperationType.DELETE:
							entity.State = EntityState.Deleted | EntityState.Synchronized;
							break;
					}
				}
			}
			else
			{
				Log.Warn("{3} failed for {0} with ObviZaId='{1}', Id='{2}': {4}",
					new object[] { typeof(T).Name, obviZaId, Id, operation, message });
			}
		}

		#endregion
	}
}
