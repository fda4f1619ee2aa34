/*
 * Keeps orders in step in both directions. Locally modified orders become UPDATE operations that
 * carry only the order id and status, and successful results add the Synchronized flag. Changes
 * made on the ObviZa side arrive as an operations log. PrepareOperationsLog collapses that log to
 * one entry per order and turns it into a get request, and the fetched orders are then filled into
 * the catalog and flagged new or modified. GetOperationsLogResult reports which log entries can be
 * acknowledged. ApplyOperationsLog depends on PrepareOperationsLog rewriting the list it is given
 * in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ObviZa.SynchronizationService.Entities;
using ObviZa.SynchronizationService.ObviZaService;

namespace ObviZa.SynchronizationService.Strategies
{
	public class OrdersSynchronizationStrategy : ReverseSynchronizationStrategy<scSoapApiOrderOperation, scSoapApiOrderOperationResult, scSoapApiOperationsLogOrder, scSoapApiOperationsLogSyncedOrder>
	{
		#region Public Constructors

		public OrdersSynchronizationStrategy(IObviZaAdapter obviZaAdapter, ObviZaEntityFactory entityFactory)
		{
			ObviZaAdapter = obviZaAdapter;
			EntityFactory = entityFactory;
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Only orders whose State equals exactly Modified are sent, so an order with any other
		/// flag combined, such as Modified with Synchronized, is left out. ObviZaId.Value throws if
		/// a modified order has no ObviZaId, so such orders must already carry one.
		/// </summary>
		public override scSoapApiOrderOperation[] CreateModifyOperations(Catalog catalog)
		{
			List<scSoapApiOrderOperation> list = new List<scSoapApiOrderOperation>();

			foreach (Order order in catalog.Orders)
			{
				// check if it is a modified order
				if (order.State == EntityState.Modified)
				{
					scSoapApiOrder sc_order = new scSoapApiOrder();

					// ... but only with the changed order status, everything else including order ID should be completely ignored
					sc_order.OrderId = order.ObviZaId.Value;
					sc_order.OrderStatus = order.OrderStatusId;

					// add the order update to the operation list
					list.Add(new scSoapApiOrderOperation
					{
						Operation = scSoapApiOperationType.UPDATE,
						Order = sc_order
					});
				}
			}

			return list.ToArray();
		}

		/// <summary>
		/// A successful result ORs Synchronized into the matching order's existing state rather
		/// than replacing it. A failed result is only logged, and the order's state stays as it
		/// was.
		/// </summary>
		public override void ApplyModifyResults(Catalog catalog, scSoapApiOrderOperationResult[] results)
		{
			// last resort failsafe - we shouldn't ever get this situation
			if (results == null || results.Length == 0) return;

			// update order status changes
			foreach (scSoapApiOrderOperationResult result in results)
			{
				if (result.OperationStatusCode == scSoapApiOperationStatusCode.SUCCESS)
				{
					try
					{
						// ObviZaId is compared as a nullable, so orders without an ObviZaId never
						// match.
						Order order = catalog.Orders.FirstOrDefault(o => o.ObviZaId == result.OrderId);

						if (order != null)
						{
							order.State |= EntityState.Synchronized;
						}
						else
						{
							Log.Error(String.Format("Order {0} should be marked as synchronized, but it was not found.", result.OrderId));
						}
					}
					catch (Exception ex)
					{
						Log.ErrorException(String.Format("Exception occured while trying to update order {0}.", result.OrderId), ex);
					}
				}
				else
				{
					Log.Error("{0} failed for order with Id='{1}': {2}", result.OperationStatusCode, result.OrderId, result.OperationStatusMessage);
					continue;
				}
			}
		}

		public override void ApplyOperationsLog(Catalog catalog, scSoapApiOperationsLogOrder[] log)
		{
			// the log should contain orders created/updated/deleted in ObviZa
			if (log == null || log.Length == 0) return;

			// consolidate changes in the log
			List<scSoapApiOperationsLogOrder> OperationsLog = new List<scSoapApiOperationsLogOrder>(log);
			// PrepareOperationsLog overwrites OperationsLog with the consolidated entries, so the
			// loop below walks one entry per order rather than the raw log.
			scSoapApiGetRequest request = PrepareOperationsLog(catalog, OperationsLog);

			// The selector is empty when every entry was dropped, for example when each order was
			// inserted and then deleted; those orders were already added to the catalog during
			// preparation.
			if (request == null || request.OrderSelector == null || request.OrderSelector.Length == 0)
				return;
			
			scSoapApiGetResponse response = ObviZaAdapter.Get(request);

			if (response == null || response.Order == null || response.Order.Length == 0)
				return;

			foreach (scSoapApiOperationsLogOrder operation in OperationsLog)
			{
				if (operation.Operation == scSoapApiOperationType.DELETE)
					// no need to fetch deleted order, we don't want it (we set the DeletedInObviZa state below)
					continue;
				
				// An order missing from the response is logged and skipped, and its catalog entry
				// is left unchanged.
				scSoapApiOrder scorder = response.Order.FirstOrDefault(e => e.OrderId == operation.OrderId);

				if (scorder == null)
				{
					Log.Error("service.getOperationsLog() reported we need to {0} order {1}, but such order was not found through service.get()", operation.Operation, operation.OrderId);
					continue;
				}

				Order order = catalog.Orders.FindByObviZaId(scorder.OrderId);
				// An order with no catalog match starts from State 0, so only the ObviZa flag is
				// set on it. An existing order keeps its flags and gains NewInObviZa or
				// ModifiedInObviZa.
				Order neworder = (order != null) ? order : new Order();
				
				try
				{
					EntityFactory.FillOrder(neworder, scorder);
				}
				catch (Exception ex)
				{
					Log.ErrorException(String.Format("Failed to fill order {0}: {1}", operation.OrderId, ex.Message), ex);
				}

				neworder.OperationsLogId = operation.OrderOperationsLogId;

				// set state
				if (order == null) neworder.State = 0;

				if (operation.Operation == scSoapApiOperationType.INSERT)
					neworder.State |= EntityState.NewInObviZa;

				else if (operation.Operation == scSoapApiOperationType.UPDATE)
					neworder.State |= EntityState.ModifiedInObviZa;

				// New orders are added only after being filled and given their log id.
				if (order == null) catalog.Orders.Add(neworder);
			}
		}

		/// <summary>
		/// Selects orders whose State equals exactly one of three combinations and returns each
		/// one's ObviZa id and last log id. The third combination is the one PrepareOperationsLog
		/// assigns to orders inserted and then deleted, so those orders qualify without Saved. An
		/// order carrying any extra flag is not reported.
		/// </summary>
		public override scSoapApiOperationsLogSyncedOrder[] GetOperationsLogResult(Catalog catalog)
		{
			List<scSoapApiOperationsLogSyncedOrder> list = new List<scSoapApiOperationsLogSyncedOrder>();

			foreach (Order order in catalog.Orders)
			{
				if (order.State == (EntityState.NewInObviZa | EntityState.Saved) ||
                    order.State == (EntityState.ModifiedInObviZa | EntityState.Saved) ||
                    order.State == (EntityState.NewInObviZa | EntityState.DeletedInObviZa))
				{
					list.Add(new scSoapApiOperationsLogSyncedOrder
					{
						OrderId = order.ObviZaId.Value,
						OrderOperationsLogId = order.OperationsLogId
					});
				}
			}

			return list.ToArray();
		}

		#endregion

		#region Public Properties

		public ObviZaEntityFactory EntityFactory { get; set; }

		#endregion

		#region Protected Methods

		/// <summary>
		/// Walks the log oldest first by Timestamp and keeps the first entry seen for each OrderId,
		/// folding later entries into it. For example, order 7 with INSERT (log id 10) and UPDATE
		/// (12) becomes one INSERT entry with log id 12. A later DELETE (15) then removes that
		/// entry and adds a catalog order with ObviZaId 7, log id 15 and state NewInObviZa |
		/// DeletedInObviZa.
		/// </summary>
		protected virtual scSoapApiGetRequest PrepareOperationsLog(Catalog catalog, List<scSoapApiOperationsLogOrder> log)
		{
			List<scSoapApiOperationsLogOrder> list = new List<scSoapApiOperationsLogOrder>();

			foreach (scSoapApiOperationsLogOrder operation in log.OrderBy(e => e.Timestamp))
			{
				scSoapApiOperationsLogOrder log_entry = list.FirstOrDefault(e => e.OrderId == operation.OrderId);

				if (log_entry != null)
				{
					// The kept entry takes the highest log id and its timestamp, and that log id
					// is what GetOperationsLogResult later reports back.
					if (operation.OrderOperationsLogId > log_entry.OrderOperationsLogId)
					{
						log_entry.Timestamp = operation.Timestamp;
						log_entry.OrderOperationsLogId = operation.OrderOperationsLogId;
					}

					if (operation.Operation == scSoapApiOperationType.DELETE)
					{
						if (log_entry.Operation == scSoapApiOperationType.INSERT)
						{
							// mark as deleted right away, don't process any further...
							// (this is a special case where ObviZa crashes or there's some communication/timeframe problem)
							// however, we still need to add it to the catalog...
							list.Remove(log_entry);
							Order order = new Order();
							order.ObviZaId = operation.OrderId;
							order.OperationsLogId = operation.OrderOperationsLogId;
							order.State = (EntityState.NewInObviZa | EntityState.DeletedInObviZa);
							catalog.Orders.Add(order);
						}
						else
						{
							// A DELETE overrides an earlier UPDATE. Only DELETE changes the kept
							// operation, so a later UPDATE never replaces an INSERT or a DELETE.
							log_entry.Operation = scSoapApiOperationType.DELETE;
						}
					}
				}
				else
				{
					list.Add(operation);
				}
			}

			// The kept entries are objects from the caller's array, edited in place. The list
			// handed in is refilled, so the caller continues with the consolidated log.
			log.Clear();
			log.AddRange(list);
			int[] orderSelector = list.Select(e => e.OrderId).ToArray();
			return new scSoapApiGetRequest { OrderSelector = orderSelector };
		}

		#endregion
	}
}
