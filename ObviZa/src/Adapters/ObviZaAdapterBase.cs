/*
 * Pushes selected parts of a local catalog to the ObviZa SOAP service and reads order changes
 * back, handing each entity type to its own synchronization strategy. An outbound run first
 * restamps forced entities. It then builds sync info from the catalog, sends it in chunks inside
 * one sync transaction, and pages through the transaction results, applying them to the catalog.
 * Only if there was sync info to send does it build modify operations, split them into chunks
 * (product images separately) and apply each chunk's response. Inbound, order entries are read
 * from the shop's operations log and applied; MarkOperationsLogSynced then reports them back as a
 * separate call. Every stage creates its own client proxy from EndpointName and a header with the
 * configured credentials, and logs request sizes at Debug and full dumps at Trace.
 */
using System;
using System.Linq;

namespace ObviZa.SynchronizationService.Adapters {
    /// <summary>
    /// Each public entry point works on a Catalog and a CatalogContents flag set. The flags decide
    /// which entity types are put into requests, while result handling passes each response array
    /// to its strategy whatever the flags. Most steps are protected virtual so a subclass can
    /// change one stage, and the strategy properties are settable so a strategy can be swapped
    /// after construction.
    /// </summary>
    public class ObviZaAdapterBase : IObviZaAdapter {
        /// <summary>
        /// Passed to the generated SOAP client's constructor in CreateObviZaServiceProxy, where a
        /// single string argument names an endpoint configuration.
        /// </summary>
        private string endpointName;
        private ObviZaAdapterSyncMode syncMode;
        /// <summary>
        /// Both credentials are copied into a new request header by CreateRequestHeader at the
        /// start of every stage.
        /// </summary>
        private string requestHeaderUsername;
        private string requestHeaderPassword;
        /// <summary>
        /// Record count per addSyncInfo chunk and per getSyncTransactionResults page; 0 turns both
        /// the splitting and the paging off.
        /// </summary>
        private int getSyncChunkSize;
        /// <summary>
        /// Record count per modify() chunk; 0 sends the whole modify request, product images
        /// included, in one call.
        /// </summary>
        private int modifyChunkSize;
        private IDataAdapter dataAdapter;
        /// <summary>
        /// Flag set of entity types whose already synchronized entities get a new timestamp at the
        /// start of each outbound run; None skips that step.
        /// </summary>
        private CatalogContents forceSynchronize;
        /// <summary>
        /// One strategy per entity type, all created by the constructor. Every one of them builds
        /// modify operations and applies modify results; all but the orders strategy also take part
        /// in the sync transaction.
        /// </summary>
        private ObviZa.SynchronizationService.Strategies.ManufacturersSynchronizationStrategy manufacturersStrategy;
        private ObviZa.SynchronizationService.Strategies.CategoriesSynchronizationStrategy categoriesStrategy;
        private ObviZa.SynchronizationService.Strategies.CustomerGroupsSynchronizationStrategy customerGroupsStrategy;
        private ObviZa.SynchronizationService.Strategies.CustomersSynchronizationStrategy customersStrategy;
        private ObviZa.SynchronizationService.Strategies.CustomerAddressesSynchronizationStrategy customerAddressesStrategy;
        private ObviZa.SynchronizationService.Strategies.OptionGroupsSynchronizationStrategy optionGroupsStrategy;
        private ObviZa.SynchronizationService.Strategies.OptionsSynchronizationStrategy optionsStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductClassesSynchronizationStrategy productClassesStrategy;
        private ObviZa.SynchronizationService.Strategies.AttributesSynchronizationStrategy attributesStrategy;
        private ObviZa.SynchronizationService.Strategies.AttributeOptionsSynchronizationStrategy attributeOptionsStrategy;
        private ObviZa.SynchronizationService.Strategies.AttributeIntervalsSynchronizationStrategy attributeIntervalsStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductClassXAttributesSynchronizationStrategy productClassXAttributesStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductsSynchronizationStrategy productsStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductAttributeValuesSynchronizationStrategy productAttributeValuesStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductImagesSynchronizationStrategy productImagesStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductFilesSynchronizationStrategy productFilesStrategy;
        private ObviZa.SynchronizationService.Strategies.ProductVariantsSynchronizationStrategy productVariantsStrategy;
        private ObviZa.SynchronizationService.Strategies.RelatedProductsSynchronizationStrategy relatedProductsStrategy;
        private ObviZa.SynchronizationService.Strategies.BundleProductsSynchronizationStrategy bundleProductsStrategy;
        private ObviZa.SynchronizationService.Strategies.LocalOptionGroupsSynchronizationStrategy localOptionGroupsStrategy;
        private ObviZa.SynchronizationService.Strategies.LocalOptionsSynchronizationStrategy localOptionsStrategy;
        private ObviZa.SynchronizationService.Strategies.OrdersSynchronizationStrategy ordersStrategy;
        /// <summary>
        /// GetCurrentClassLogger names the logger after ObviZaAdapterBase, so subclasses writing
        /// through Log log under this class's name.
        /// </summary>
        protected static NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Protected, so an adapter is only obtained through a subclass constructor.
        /// </summary>
        protected ObviZaAdapterBase(){
            // Only the orders strategy receives this factory.
            ObviZaEntityFactory entityFactory = new ObviZaEntityFactory();
            // Every strategy receives this adapter while it is still being constructed, so
            // endpoint, credentials and chunk sizes are still unset at this point.
            this.ManufacturersStrategy = new ObviZa.SynchronizationService.Strategies.ManufacturersSynchronizationStrategy(this);
            this.CategoriesStrategy = new ObviZa.SynchronizationService.Strategies.CategoriesSynchronizationStrategy(this);
            this.CustomerGroupsStrategy = new ObviZa.SynchronizationService.Strategies.CustomerGroupsSynchronizationStrategy(this);
            this.CustomersStrategy = new ObviZa.SynchronizationService.Strategies.CustomersSynchronizationStrategy(this);
            this.CustomerAddressesStrategy = new ObviZa.SynchronizationService.Strategies.CustomerAddressesSynchronizationStrategy(this);
            this.OptionGroupsStrategy = new ObviZa.SynchronizationService.Strategies.OptionGroupsSynchronizationStrategy(this);
            this.OptionsStrategy = new ObviZa.SynchronizationService.Strategies.OptionsSynchronizationStrategy(this);
            this.ProductClassesStrategy = new ObviZa.SynchronizationService.Strategies.ProductClassesSynchronizationStrategy(this);
            this.AttributesStrategy = new ObviZa.SynchronizationService.Strategies.AttributesSynchronizationStrategy(this);
            this.AttributeOptionsStrategy = new ObviZa.SynchronizationService.Strategies.AttributeOptionsSynchronizationStrategy(this);
            this.AttributeIntervalsStrategy = new ObviZa.SynchronizationService.Strategies.AttributeIntervalsSynchronizationStrategy(this);
            this.ProductClassXAttributesStrategy = new ObviZa.SynchronizationService.Strategies.ProductClassXAttributesSynchronizationStrategy(this);
            this.ProductsStrategy = new ObviZa.SynchronizationService.Strategies.ProductsSynchronizationStrategy(this);
            this.ProductAttributeValuesStrategy = new ObviZa.SynchronizationService.Strategies.ProductAttributeValuesSynchronizationStrategy(this);
            this.ProductImagesStrategy = new ObviZa.SynchronizationService.Strategies.ProductImagesSynchronizationStrategy(this);
            this.ProductFilesStrategy = new ObviZa.SynchronizationService.Strategies.ProductFilesSynchronizationStrategy(this);
            this.ProductVariantsStrategy = new ObviZa.SynchronizationService.Strategies.ProductVariantsSynchronizationStrategy(this);
            this.RelatedProductsStrategy = new ObviZa.SynchronizationService.Strategies.RelatedProductsSynchronizationStrategy(this);
            this.BundleProductsStrategy = new ObviZa.SynchronizationService.Strategies.BundleProductsSynchronizationStrategy(this);
            this.LocalOptionGroupsStrategy = new ObviZa.SynchronizationService.Strategies.LocalOptionGroupsSynchronizationStrategy(this);
            this.LocalOptionsStrategy = new ObviZa.SynchronizationService.Strategies.LocalOptionsSynchronizationStrategy(this);
            this.OrdersStrategy = new ObviZa.SynchronizationService.Strategies.OrdersSynchronizationStrategy(this, entityFactory);
        }
        /// <summary>
        /// Outbound run for the types selected in contents: forced restamping, the sync
        /// transaction, then modify() in chunks. Each chunk's response updates the catalog through
        /// the strategies before the next chunk is sent.
        /// </summary>
        public virtual void UpdateObviZaFromCatalog(Catalog catalog, CatalogContents contents){
            // Restamping runs before any request is built so that CreateAddSyncInfoRequest already
            // sees the new timestamps.
            this.PrepareForcedSynchronization(catalog, contents);
            // False means the catalog produced no sync info for the selected types, and then no
            // modify() call is made. Orders have no sync info, so a run whose contents select only
            // Orders never reaches modify().
            if ((this.ApplySyncInfoToCatalog(catalog, contents) == false))  {
                return;
            }
            // A new proxy for this stage; ApplySyncInfoToCatalog created its own for the
            // transaction.
            ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient obviZaService = this.CreateObviZaServiceProxy();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader requestHeader = this.CreateRequestHeader();
            ObviZaAdapterBase.Log.Debug("Preparing modify() request...");
            // Built only after the sync results were applied, so the strategies build their
            // operations from the catalog as the sync transaction left it.
            ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest request = this.CreateModifyRequest(catalog, contents);
            // Even after a sync transaction the modify stage can be empty when no strategy
            // produced operations; then nothing is sent and neither hook runs.
            if (this.ObjectArraysAreEmpty(request))  {
                ObviZaAdapterBase.Log.Debug("There is no data to modify.");
            }
            else {
                this.DebugModifyRequest(request, "Full modify() request: ");
                // With a non-zero chunk size the chunks come back in send order: mixed-type chunks
                // first, then the product image deletions, then one request per other image
                // operation.
                ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest[] splittedRequest = this.SplitModifyRequest(request, this.ModifyChunkSize);
                int chunkNumber = 0;
                // Each chunk is sent and its results applied before the next one. If a call
                // throws, the chunks already processed stay applied to the catalog and the later
                // ones are never sent.
                for (; (chunkNumber < splittedRequest.Length); chunkNumber = (chunkNumber + 1)) {
                    ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest chunkRequest = splittedRequest[chunkNumber];
                    this.OnBeforeModify(catalog, chunkRequest);
                    ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyResponse chunkResponse;
                    // The 'x N records' figure is the configured ModifyChunkSize, not this chunk's
                    // actual count; the last mixed chunk and the image requests can hold fewer.
                    string s = string.Format("modify() {0}/{1} batches x {2} records: ", (chunkNumber + 1), splittedRequest.Length, this.ModifyChunkSize);
                    this.DebugModifyRequest(chunkRequest, s);
                    this.TraceObject(chunkRequest, s);
                    // The header built once above is reused for every chunk of this run.
                    obviZaService.modify(requestHeader, chunkRequest, out chunkResponse);
                    this.TraceObject(chunkResponse, "modify() response:");
                    // The subclass hook sees the raw response before the strategies update the
                    // catalog from it.
                    this.OnAfterModify(catalog, chunkRequest, chunkResponse);
                    ObviZaAdapterBase.Log.Debug("Applying modify() results to catalog...");
                    this.ApplyModifyResults(catalog, chunkResponse);
                }
            }
        }

        /// <summary>
        /// Inbound run that only concerns orders: it fetches the order entries of the shop's
        /// operations log and lets the orders strategy apply them to the catalog.
        /// </summary>
        public virtual void UpdateCatalogFromObviZa(Catalog catalog, CatalogContents contents){
            // Without the Orders flag no proxy is created and no service call is made.
            if (((contents & CatalogContents.Orders) == CatalogContents.None)) {
                return;
            }
            ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient obviZaService = this.CreateObviZaServiceProxy();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader requestHeader = this.CreateRequestHeader();
            ObviZaAdapterBase.Log.Debug("Preparing getOperationsLog() request...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiGetOperationsLogRequest operationsLogRequest = new ObviZa.SynchronizationService.ObviZaService.scSoapApiGetOperationsLogRequest();
            // Only order operations are requested from the log.
            operationsLogRequest.GetOrderOperations = true;
            ObviZaAdapterBase.Log.Debug("Calling getOperationsLog()...");
            this.TraceObject(operationsLogRequest, "getOperationsLog() request:");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogOrder[] operationsLogResponse;
            obviZaService.getOperationsLog(requestHeader, operationsLogRequest, out operationsLogResponse);
            this.DebugOperationsLogResponse(operationsLogResponse, "getOperationsLog() response: ");
            this.TraceObject(operationsLogResponse, "getOperationsLog() response:");
            ObviZaAdapterBase.Log.Debug("Applying getOperationsLog() response to catalog...");
            // The entries are applied to the catalog here but are not marked as synced on the shop
            // side; that needs the separate MarkOperationsLogSynced call.
            this.ApplyOperationsLog(catalog, operationsLogResponse);
        }

        /// <summary>
        /// Tells the shop which order log entries were taken over. The orders strategy builds the
        /// list from the catalogue state, so this belongs after UpdateCatalogFromObviZa has
        /// applied the log. It also returns at once without the Orders flag.
        /// </summary>
        public virtual void MarkOperationsLogSynced(Catalog catalog, CatalogContents contents){
            if (((contents & CatalogContents.Orders) == CatalogContents.None)) {
                return;
            }
            ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient obviZaService = this.CreateObviZaServiceProxy();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader requestHeader = this.CreateRequestHeader();
            ObviZaAdapterBase.Log.Debug("Preparing markOperationsLogSynced() request...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogSyncedOrder[] markOperationsLogSyncedRequest = this.OrdersStrategy.GetOperationsLogResult(catalog);
            this.DebugMarkOperationsLogSyncedRequest(markOperationsLogSyncedRequest, "markOperationsLogSynced() request: ");
            this.TraceObject(markOperationsLogSyncedRequest, "markOperationsLogSynced() request:");
            ObviZaAdapterBase.Log.Debug("Calling markOperationsLogSynced()...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiMarkOperationsLogSyncedResponse markOperationsLogSyncedResponse;
            // The response is received into a local variable and not read further.
            obviZaService.markOperationsLogSynced(requestHeader, markOperationsLogSyncedRequest, out markOperationsLogSyncedResponse);
        }

        /// <summary>
        /// Passes the request straight to the service's get() call with the adapter's endpoint and
        /// credentials and returns the response as received. A null request returns null without
        /// creating a proxy or contacting the service.
        /// </summary>
        public virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiGetResponse Get(ObviZa.SynchronizationService.ObviZaService.scSoapApiGetRequest request){
            if ((request == null)) {
                return null;
            }
            ObviZa.SynchronizationService.ObviZaService.scSoapApiGetResponse response = null;
            ObviZaAdapterBase.Log.Debug("Preparing get() request...");
            ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient obviZaService = this.CreateObviZaServiceProxy();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader requestHeader = this.CreateRequestHeader();
            ObviZaAdapterBase.Log.Debug("Calling get()...");
            this.TraceObject(request, "get() request:");
            obviZaService.get(requestHeader, request, out response);
            this.TraceObject(response, "get() response:");
            return response;
        }

        public string EndpointName {
            get {
                return this.endpointName;
            }
            set {
                this.endpointName = value;
            }
        }

        /// <summary>
        /// Only the ReturnNonSynced value changes behaviour: it sets ReturnNonSynced to true on the
        /// performSyncTransaction request, and every other mode sends false.
        /// </summary>
        public ObviZaAdapterSyncMode SyncMode {
            get {
                return this.syncMode;
            }
            set {
                this.syncMode = value;
            }
        }

        public string RequestHeaderUsername {
            get {
                return this.requestHeaderUsername;
            }
            set {
                this.requestHeaderUsername = value;
            }
        }

        public string RequestHeaderPassword {
            get {
                return this.requestHeaderPassword;
            }
            set {
                this.requestHeaderPassword = value;
            }
        }

        public int GetSyncChunkSize {
            get {
                return this.getSyncChunkSize;
            }
            set {
                this.getSyncChunkSize = value;
            }
        }

        public int ModifyChunkSize {
            get {
                return this.modifyChunkSize;
            }
            set {
                this.modifyChunkSize = value;
            }
        }

        public IDataAdapter DataAdapter {
            get {
                return this.dataAdapter;
            }
            set {
                this.dataAdapter = value;
            }
        }

        public CatalogContents ForceSynchronize {
            get {
                return this.forceSynchronize;
            }
            set {
                this.forceSynchronize = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ManufacturersSynchronizationStrategy ManufacturersStrategy {
            get {
                return this.manufacturersStrategy;
            }
            set {
                this.manufacturersStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.CategoriesSynchronizationStrategy CategoriesStrategy {
            get {
                return this.categoriesStrategy;
            }
            set {
                this.categoriesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.CustomerGroupsSynchronizationStrategy CustomerGroupsStrategy {
            get {
                return this.customerGroupsStrategy;
            }
            set {
                this.customerGroupsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.CustomersSynchronizationStrategy CustomersStrategy {
            get {
                return this.customersStrategy;
            }
            set {
                this.customersStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.CustomerAddressesSynchronizationStrategy CustomerAddressesStrategy {
            get {
                return this.customerAddressesStrategy;
            }
            set {
                this.customerAddressesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.OptionGroupsSynchronizationStrategy OptionGroupsStrategy {
            get {
                return this.optionGroupsStrategy;
            }
            set {
                this.optionGroupsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.OptionsSynchronizationStrategy OptionsStrategy {
            get {
                return this.optionsStrategy;
            }
            set {
                this.optionsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductClassesSynchronizationStrategy ProductClassesStrategy {
            get {
                return this.productClassesStrategy;
            }
            set {
                this.productClassesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.AttributesSynchronizationStrategy AttributesStrategy {
            get {
                return this.attributesStrategy;
            }
            set {
                this.attributesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.AttributeOptionsSynchronizationStrategy AttributeOptionsStrategy {
            get {
                return this.attributeOptionsStrategy;
            }
            set {
                this.attributeOptionsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.AttributeIntervalsSynchronizationStrategy AttributeIntervalsStrategy {
            get {
                return this.attributeIntervalsStrategy;
            }
            set {
                this.attributeIntervalsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductClassXAttributesSynchronizationStrategy ProductClassXAttributesStrategy {
            get {
                return this.productClassXAttributesStrategy;
            }
            set {
                this.productClassXAttributesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductsSynchronizationStrategy ProductsStrategy {
            get {
                return this.productsStrategy;
            }
            set {
                this.productsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductAttributeValuesSynchronizationStrategy ProductAttributeValuesStrategy {
            get {
                return this.productAttributeValuesStrategy;
            }
            set {
                this.productAttributeValuesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductImagesSynchronizationStrategy ProductImagesStrategy {
            get {
                return this.productImagesStrategy;
            }
            set {
                this.productImagesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductFilesSynchronizationStrategy ProductFilesStrategy {
            get {
                return this.productFilesStrategy;
            }
            set {
                this.productFilesStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.ProductVariantsSynchronizationStrategy ProductVariantsStrategy {
            get {
                return this.productVariantsStrategy;
            }
            set {
                this.productVariantsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.RelatedProductsSynchronizationStrategy RelatedProductsStrategy {
            get {
                return this.relatedProductsStrategy;
            }
            set {
                this.relatedProductsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.BundleProductsSynchronizationStrategy BundleProductsStrategy {
            get {
                return this.bundleProductsStrategy;
            }
            set {
                this.bundleProductsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.LocalOptionGroupsSynchronizationStrategy LocalOptionGroupsStrategy {
            get {
                return this.localOptionGroupsStrategy;
            }
            set {
                this.localOptionGroupsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.LocalOptionsSynchronizationStrategy LocalOptionsStrategy {
            get {
                return this.localOptionsStrategy;
            }
            set {
                this.localOptionsStrategy = value;
            }
        }

        public ObviZa.SynchronizationService.Strategies.OrdersSynchronizationStrategy OrdersStrategy {
            get {
                return this.ordersStrategy;
            }
            set {
                this.ordersStrategy = value;
            }
        }

        /// <summary>
        /// Runs one complete sync transaction in this order: build the sync info, call
        /// startSyncTransaction, call addSyncInfo per chunk, call performSyncTransaction, then call
        /// getSyncTransactionResults page by page and apply each page to the catalog. It returns
        /// false only when the sync request is empty, which happens before a transaction is
        /// started.
        /// </summary>
        protected virtual bool ApplySyncInfoToCatalog(Catalog catalog, CatalogContents contents){
            ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient obviZaService = this.CreateObviZaServiceProxy();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader requestHeader = this.CreateRequestHeader();
            ObviZaAdapterBase.Log.Debug("Preparing sync request...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest syncRequest = this.CreateAddSyncInfoRequest(catalog, contents);
            // Checked before startSyncTransaction so that an empty run opens no transaction on the
            // server.
            if (this.ObjectArraysAreEmpty(syncRequest))  {
                ObviZaAdapterBase.Log.Debug("There is no data to sync.");
                return false;
            }
            this.DebugSyncRequest(syncRequest, "Full sync request: ");
            ObviZaAdapterBase.Log.Debug("Starting sync transaction...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiStartSyncTransactionRequest syncRequestParameters = new ObviZa.SynchronizationService.ObviZaService.scSoapApiStartSyncTransactionRequest();
            ObviZa.SynchronizationService.ObviZaService.scSoapApiStartSyncTransactionResponse syncTransactionResult;
            obviZaService.startSyncTransaction(requestHeader, syncRequestParameters, out syncTransactionResult);
            // The ID returned here ties the later addSyncInfo, performSyncTransaction and
            // getSyncTransactionResults calls to the same transaction.
            int syncTransactionId = syncTransactionResult.SyncTransactionId;
            syncRequest.SyncTransactionId = syncTransactionId;
            // The ID is set on the full request before splitting because SplitAddSyncInfoRequest
            // copies it from there into each chunk.
            ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest[] splittedRequest = this.SplitAddSyncInfoRequest(syncRequest, this.GetSyncChunkSize);
            int chunkNumber = 0;
            ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoResponse addSyncInfoResult;
            // Chunks are sent one after another within the same transaction; with GetSyncChunkSize
            // 0 there is exactly one.
            for (; (chunkNumber < splittedRequest.Length); chunkNumber = (chunkNumber + 1)) {
                string description = string.Format("Adding sync info {0}/{1} batches x {2} records: ", (chunkNumber + 1), splittedRequest.Length, this.GetSyncChunkSize);
                this.DebugSyncRequest(splittedRequest[chunkNumber], description);
                this.TraceObject(splittedRequest[chunkNumber], description);
                // The addSyncInfo response is overwritten on each pass and never read.
                obviZaService.addSyncInfo(requestHeader, splittedRequest[chunkNumber], out addSyncInfoResult);
            }
            ObviZaAdapterBase.Log.Debug("Performing sync transaction...");
            ObviZa.SynchronizationService.ObviZaService.scSoapApiPerformSyncTransactionRequest performSyncRequest = new ObviZa.SynchronizationService.ObviZaService.scSoapApiPerformSyncTransactionRequest();
            performSyncRequest.SyncTransactionId = syncTransactionId;
            performSyncRequest.ReturnNonSynced = (this.SyncMode == ObviZaAdapterSyncMode.ReturnNonSynced);
            ObviZa.SynchronizationService.ObviZaService.scSoapApiPerformSyncTransactionResponse performSyncResponse;
            // OperationsCount from this response drives the page count and, with chunk size 0, the
            // page size.
            obviZaService.performSyncTransaction(requestHeader, performSyncRequest, out performSyncResponse);
            // The number of result pages is the ceiling of OperationsCount divided by
            // GetSyncChunkSize. For example, 230 operations with a chunk size of 100 give 3 pages:
            // 100, 100 and 30. With 0 operations the loop below never runs. With a chunk size of 0
            // all operations are fetched as a single page.
            int chunskGet = ((this.GetSyncChunkSize == 0) ? ((performSyncResponse.OperationsCount > 0) ? 1 : 0) : ((int)(Math.Ceiling(((double)(performSyncResponse.OperationsCount) / ((double)(this.GetSyncChunkSize)))))));
            ObviZaAdapterBase.Log.Debug("Applying sync results to catalog...");
            // Pages are numbered from 1 up to the computed count.
            int chunkGet = 1;
            for (; (chunkGet <= chunskGet); chunkGet = (chunkGet + 1)) {
                ObviZa.SynchronizationService.ObviZaService.scSoapApiGetSyncTransactionResultsRequest transactionResultsRequest = new ObviZa.SynchronizationService.ObviZaService.scSoapApiGetSyncTransactionResultsRequest();
                transactionResultsRequest.SyncTransactionId = syncTransactionId;
                // With a chunk size of 0 the single page is asked to hold every operation; for
                // example, 230 operations give one page of 230.
                transactionResultsRequest.OperationsPerPage = ((this.GetSyncChunkSize == 0) ? performSyncResponse.OperationsCount : this.GetSyncChunkSize);
                transactionResultsRequest.PageNumber = chunkGet;
                this.TraceObject(transactionResultsRequest, string.Format("getSyncTransactionResults() request {0} of {1}: ", chunkGet, chunskGet));
                ObviZa.SynchronizationService.ObviZaService.scSoapApiGetSyncTransactionResultsResponse transactionResultsResponse;
                obviZaService.getSyncTransactionResults(requestHeader, transactionResultsRequest, out transactionResultsResponse);
                this.DebugSyncResponse(transactionResultsResponse, string.Format("getSyncTransactionResults() response {0} of {1}: ", chunkGet, chunskGet));
                this.TraceObject(transactionResultsResponse, string.Format("getSyncTransactionResults() response {0} of {1}: ", chunkGet, chunskGet));
                // A page whose result arrays are all null or empty ends the paging early, before
                // the computed page count is reached, and is not applied.
                if (this.ObjectArraysAreEmpty(transactionResultsResponse))  {
                    break;
                }
                // Each page is applied as it arrives, so the catalog already reflects earlier
                // pages when later ones are fetched.
                this.ApplyGetSyncResponse(catalog, transactionResultsResponse);
            }
            // True whenever sync info was sent, even if no result page was applied, so the caller
            // goes on to the modify stage.
            return true;
        }

        /// <summary>
        /// Asks the matching strategy for its sync info for each selected type. A type whose flag
        /// is clear keeps a null array, which ObjectArraysAreEmpty and GetChunk treat as empty.
        /// Orders have no branch here, so they never take part in the sync transaction.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest CreateAddSyncInfoRequest(Catalog catalog, CatalogContents contents){
            ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest request = new ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest();
            // A type counts as selected when ANDing its flag with contents leaves any bit set.
            if (((contents & CatalogContents.Manufacturers) > CatalogContents.None)) {
                request.ManufacturerSyncInfo = this.ManufacturersStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.Categories) > CatalogContents.None)) {
                request.CategorySyncInfo = this.CategoriesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.CustomerGroups) > CatalogContents.None)) {
                request.CustomerGroupSyncInfo = this.CustomerGroupsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.Customers) > CatalogContents.None)) {
                request.CustomerSyncInfo = this.CustomersStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.CustomerAddresses) > CatalogContents.None)) {
                request.CustomerAddressSyncInfo = this.CustomerAddressesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.OptionGroups) > CatalogContents.None)) {
                request.OptionGroupSyncInfo = this.OptionGroupsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.Options) > CatalogContents.None)) {
                request.OptionSyncInfo = this.OptionsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductClasses) > CatalogContents.None)) {
                request.ProductClassSyncInfo = this.ProductClassesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.Attributes) > CatalogContents.None)) {
                request.AttributeSyncInfo = this.AttributesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.AttributeOptions) > CatalogContents.None)) {
                request.AttributeOptionSyncInfo = this.AttributeOptionsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.AttributeIntervals) > CatalogContents.None)) {
                request.AttributeIntervalSyncInfo = this.AttributeIntervalsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductClassXAttributes) > CatalogContents.None)) {
                request.ProductClassXAttributeSyncInfo = this.ProductClassXAttributesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.Products) > CatalogContents.None)) {
                request.ProductSyncInfo = this.ProductsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductAttributeValues) > CatalogContents.None)) {
                request.ProductAttributeValueSyncInfo = this.ProductAttributeValuesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductImages) > CatalogContents.None)) {
                request.ProductImageSyncInfo = this.ProductImagesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductFiles) > CatalogContents.None)) {
                request.ProductFileSyncInfo = this.ProductFilesStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.ProductVariants) > CatalogContents.None)) {
                request.ProductVariantSyncInfo = this.ProductVariantsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.RelatedProducts) > CatalogContents.None)) {
                request.RelatedProductSyncInfo = this.RelatedProductsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.BundleProducts) > CatalogContents.None)) {
                request.BundleProductSyncInfo = this.BundleProductsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.LocalOptionGroups) > CatalogContents.None)) {
                request.LocalOptionGroupSyncInfo = this.LocalOptionGroupsStrategy.CreateSyncInfo(catalog);
            }
            if (((contents & CatalogContents.LocalOptions) > CatalogContents.None)) {
                request.LocalOptionSyncInfo = this.LocalOptionsStrategy.CreateSyncInfo(catalog);
            }
            return request;
        }

        /// <summary>
        /// Calls every strategy except orders for each result page, whether its type was selected
        /// or not. Each strategy gets whatever the page holds for its type, so what happens with a
        /// missing array is left to that strategy.
        /// </summary>
        protected virtual void ApplyGetSyncResponse(Catalog catalog, ObviZa.SynchronizationService.ObviZaService.scSoapApiGetSyncTransactionResultsResponse response){
            this.ManufacturersStrategy.ApplySyncResults(catalog, response.ManufacturerSyncInfoResult);
            this.CategoriesStrategy.ApplySyncResults(catalog, response.CategorySyncInfoResult);
            this.CustomerGroupsStrategy.ApplySyncResults(catalog, response.CustomerGroupSyncInfoResult);
            this.CustomersStrategy.ApplySyncResults(catalog, response.CustomerSyncInfoResult);
            this.CustomerAddressesStrategy.ApplySyncResults(catalog, response.CustomerAddressSyncInfoResult);
            this.OptionGroupsStrategy.ApplySyncResults(catalog, response.OptionGroupSyncInfoResult);
            this.OptionsStrategy.ApplySyncResults(catalog, response.OptionSyncInfoResult);
            this.ProductClassesStrategy.ApplySyncResults(catalog, response.ProductClassSyncInfoResult);
            this.AttributesStrategy.ApplySyncResults(catalog, response.AttributeSyncInfoResult);
            this.AttributeOptionsStrategy.ApplySyncResults(catalog, response.AttributeOptionSyncInfoResult);
            this.AttributeIntervalsStrategy.ApplySyncResults(catalog, response.AttributeIntervalSyncInfoResult);
            this.ProductClassXAttributesStrategy.ApplySyncResults(catalog, response.ProductClassXAttributeSyncInfoResult);
            this.ProductsStrategy.ApplySyncResults(catalog, response.ProductSyncInfoResult);
            this.ProductAttributeValuesStrategy.ApplySyncResults(catalog, response.ProductAttributeValueSyncInfoResult);
            this.ProductImagesStrategy.ApplySyncResults(catalog, response.ProductImageSyncInfoResult);
            this.ProductFilesStrategy.ApplySyncResults(catalog, response.ProductFileSyncInfoResult);
            this.ProductVariantsStrategy.ApplySyncResults(catalog, response.ProductVariantSyncInfoResult);
            this.RelatedProductsStrategy.ApplySyncResults(catalog, response.RelatedProductSyncInfoResult);
            this.BundleProductsStrategy.ApplySyncResults(catalog, response.BundleProductSyncInfoResult);
            this.LocalOptionGroupsStrategy.ApplySyncResults(catalog, response.LocalOptionGroupSyncInfoResult);
            this.LocalOptionsStrategy.ApplySyncResults(catalog, response.LocalOptionSyncInfoResult);
        }

        /// <summary>
        /// Uses the same flag-to-strategy mapping as CreateAddSyncInfoRequest, plus orders.
        /// AllowPartialSuccess is true on the full request. SplitModifyRequest copies that value to
        /// the mixed chunks and to the image deletion chunk, but sends each single non-deleting
        /// image operation with false.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest CreateModifyRequest(Catalog catalog, CatalogContents contents){
            ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest request = new ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest();
            request.AllowPartialSuccess = true;
            if (((contents & CatalogContents.Manufacturers) > CatalogContents.None)) {
                request.ManufacturerOperation = this.ManufacturersStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.Categories) > CatalogContents.None)) {
                request.CategoryOperation = this.CategoriesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.CustomerGroups) > CatalogContents.None)) {
                request.CustomerGroupOperation = this.CustomerGroupsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.Customers) > CatalogContents.None)) {
                request.CustomerOperation = this.CustomersStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.CustomerAddresses) > CatalogContents.None)) {
                request.CustomerAddressOperation = this.CustomerAddressesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.OptionGroups) > CatalogContents.None)) {
                request.OptionGroupOperation = this.OptionGroupsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.Options) > CatalogContents.None)) {
                request.OptionOperation = this.OptionsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductClasses) > CatalogContents.None)) {
                request.ProductClassOperation = this.ProductClassesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.Attributes) > CatalogContents.None)) {
                request.AttributeOperation = this.AttributesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.AttributeOptions) > CatalogContents.None)) {
                request.AttributeOptionOperation = this.AttributeOptionsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.AttributeIntervals) > CatalogContents.None)) {
                request.AttributeIntervalOperation = this.AttributeIntervalsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductClassXAttributes) > CatalogContents.None)) {
                request.ProductClassXAttributeOperation = this.ProductClassXAttributesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.Products) > CatalogContents.None)) {
                request.ProductOperation = this.ProductsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductAttributeValues) > CatalogContents.None)) {
                request.ProductAttributeValueOperation = this.ProductAttributeValuesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductImages) > CatalogContents.None)) {
                request.ProductImageOperation = this.ProductImagesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductFiles) > CatalogContents.None)) {
                request.ProductFileOperation = this.ProductFilesStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.ProductVariants) > CatalogContents.None)) {
                request.ProductVariantOperation = this.ProductVariantsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.RelatedProducts) > CatalogContents.None)) {
                request.RelatedProductOperation = this.RelatedProductsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.BundleProducts) > CatalogContents.None)) {
                request.BundleProductOperation = this.BundleProductsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.LocalOptionGroups) > CatalogContents.None)) {
                request.LocalOptionGroupOperation = this.LocalOptionGroupsStrategy.CreateModifyOperations(catalog);
            }
            if (((contents & CatalogContents.LocalOptions) > CatalogContents.None)) {
                request.LocalOptionOperation = this.LocalOptionsStrategy.CreateModifyOperations(catalog);
            }
            // Orders appear only here and not in the sync info, so order operations go to modify()
            // without a preceding sync entry.
            if (((contents & CatalogContents.Orders) > CatalogContents.None)) {
                request.OrderOperation = this.OrdersStrategy.CreateModifyOperations(catalog);
            }
            return request;
        }

        /// <summary>
        /// Runs after every modify chunk and calls all strategies, orders included, regardless of
        /// which types that chunk actually carried.
        /// </summary>
        protected virtual void ApplyModifyResults(Catalog catalog, ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyResponse response){
            this.ManufacturersStrategy.ApplyModifyResults(catalog, response.ManufacturerOperationResult);
            this.CategoriesStrategy.ApplyModifyResults(catalog, response.CategoryOperationResult);
            this.CustomerGroupsStrategy.ApplyModifyResults(catalog, response.CustomerGroupOperationResult);
            this.CustomersStrategy.ApplyModifyResults(catalog, response.CustomerOperationResult);
            this.CustomerAddressesStrategy.ApplyModifyResults(catalog, response.CustomerAddressOperationResult);
            this.OptionGroupsStrategy.ApplyModifyResults(catalog, response.OptionGroupOperationResult);
            this.OptionsStrategy.ApplyModifyResults(catalog, response.OptionOperationResult);
            this.ProductClassesStrategy.ApplyModifyResults(catalog, response.ProductClassOperationResult);
            this.AttributesStrategy.ApplyModifyResults(catalog, response.AttributeOperationResult);
            this.AttributeOptionsStrategy.ApplyModifyResults(catalog, response.AttributeOptionOperationResult);
            this.AttributeIntervalsStrategy.ApplyModifyResults(catalog, response.AttributeIntervalOperationResult);
            this.ProductClassXAttributesStrategy.ApplyModifyResults(catalog, response.ProductClassXAttributeOperationResult);
            this.ProductsStrategy.ApplyModifyResults(catalog, response.ProductOperationResult);
            this.ProductAttributeValuesStrategy.ApplyModifyResults(catalog, response.ProductAttributeValueOperationResult);
            this.ProductImagesStrategy.ApplyModifyResults(catalog, response.ProductImageOperationResult);
            this.ProductFilesStrategy.ApplyModifyResults(catalog, response.ProductFileOperationResult);
            this.ProductVariantsStrategy.ApplyModifyResults(catalog, response.ProductVariantOperationResult);
            this.RelatedProductsStrategy.ApplyModifyResults(catalog, response.RelatedProductOperationResult);
            this.BundleProductsStrategy.ApplyModifyResults(catalog, response.BundleProductOperationResult);
            this.LocalOptionGroupsStrategy.ApplyModifyResults(catalog, response.LocalOptionGroupOperationResult);
            this.LocalOptionsStrategy.ApplyModifyResults(catalog, response.LocalOptionOperationResult);
            this.OrdersStrategy.ApplyModifyResults(catalog, response.OrderOperationResult);
        }

        /// <summary>
        /// Orders are the only type read from the operations log, so the whole response goes to the
        /// orders strategy.
        /// </summary>
        protected virtual void ApplyOperationsLog(Catalog catalog, ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogOrder[] response){
            this.OrdersStrategy.ApplyOperationsLog(catalog, response);
        }

        /// <summary>
        /// Cuts every array of the request with the same index window, so chunk k carries items
        /// k*chunkSize up to (k+1)*chunkSize-1 of each type side by side. Example with chunkSize
        /// 100, 250 products and 40 categories: chunk 0 has 100 products and 40 categories, chunk 1
        /// has 100 products and chunk 2 has 50 products. At k=3 no array has items, so three chunks
        /// are returned.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest[] SplitAddSyncInfoRequest(ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest completeRequest, int chunkSize){
            // A chunk size of 0 returns the original request object itself as the only element,
            // not a copy.
            if ((chunkSize == 0)) {
                ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest[] resultRequests = new ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest[1];
                resultRequests[0] = completeRequest;
                return resultRequests;
            }
            System.Collections.Generic.List<ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest> result = new System.Collections.Generic.List<ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest>();
            bool hasData;
            int chunk = 0;
            // The loop ends at the first index where no array yields items. Item order within each
            // type is kept across the chunks.
            for (; true; chunk = (chunk + 1)) {
                hasData = false;
                ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest chunkData = new ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest();
                // Every chunk carries the transaction ID, so the caller has to set it on the full
                // request before this call.
                chunkData.SyncTransactionId = completeRequest.SyncTransactionId;
                chunkData.ManufacturerSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiManufacturerSyncInfo>(completeRequest.ManufacturerSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.CategorySyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCategorySyncInfo>(completeRequest.CategorySyncInfo, chunk, chunkSize, ref hasData);
                chunkData.CustomerGroupSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerGroupSyncInfo>(completeRequest.CustomerGroupSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.CustomerSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerSyncInfo>(completeRequest.CustomerSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.CustomerAddressSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerAddressSyncInfo>(completeRequest.CustomerAddressSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.OptionGroupSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiOptionGroupSyncInfo>(completeRequest.OptionGroupSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.OptionSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiOptionSyncInfo>(completeRequest.OptionSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductClassSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductClassSyncInfo>(completeRequest.ProductClassSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.AttributeSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeSyncInfo>(completeRequest.AttributeSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.AttributeOptionSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeOptionSyncInfo>(completeRequest.AttributeOptionSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.AttributeIntervalSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeIntervalSyncInfo>(completeRequest.AttributeIntervalSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductClassXAttributeSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductClassXAttributeSyncInfo>(completeRequest.ProductClassXAttributeSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductSyncInfo>(completeRequest.ProductSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductAttributeValueSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductAttributeValueSyncInfo>(completeRequest.ProductAttributeValueSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductImageSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductImageSyncInfo>(completeRequest.ProductImageSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductFileSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductFileSyncInfo>(completeRequest.ProductFileSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.ProductVariantSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductVariantSyncInfo>(completeRequest.ProductVariantSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.RelatedProductSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiRelatedProductSyncInfo>(completeRequest.RelatedProductSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.BundleProductSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiBundleProductSyncInfo>(completeRequest.BundleProductSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.LocalOptionGroupSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiLocalOptionGroupSyncInfo>(completeRequest.LocalOptionGroupSyncInfo, chunk, chunkSize, ref hasData);
                chunkData.LocalOptionSyncInfo = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiLocalOptionSyncInfo>(completeRequest.LocalOptionSyncInfo, chunk, chunkSize, ref hasData);
                // hasData is reset for each chunk and set by any GetChunk call that returned
                // items, so one non-empty type is enough to keep the chunk.
                if ((hasData == true))  {
                    result.Add(chunkData);
                    continue;
                }
                break;
            }
            return result.ToArray();
        }

        /// <summary>
        /// Splits like SplitAddSyncInfoRequest for every operation type except product images.
        /// Image operations are left out of the mixed chunks and appended afterwards: one request
        /// with all image deletions, then one request per remaining image operation. Example with
        /// chunkSize 100, 250 product operations, 3 image deletions and 2 image inserts: chunks of
        /// 100, 100 and 50 product operations, then the 3 deletions together, then 2 single-insert
        /// requests. That makes six requests in all.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest[] SplitModifyRequest(ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest completeRequest, int chunkSize){
            // With a chunk size of 0 the whole request, images included, is sent as one call, and
            // the image handling below does not apply.
            if ((chunkSize == 0)) {
                ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest[] resultRequests = new ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest[1];
                resultRequests[0] = completeRequest;
                return resultRequests;
            }
            System.Collections.Generic.List<ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest> result = new System.Collections.Generic.List<ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest>();
            bool hasData;
            int chunk = 0;
            ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest chunkData;
            for (; true; chunk = (chunk + 1)) {
                hasData = false;
                chunkData = new ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest();
                // Copied from the full request, which CreateModifyRequest sets to true.
                chunkData.AllowPartialSuccess = completeRequest.AllowPartialSuccess;
                chunkData.ManufacturerOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiManufacturerOperation>(completeRequest.ManufacturerOperation, chunk, chunkSize, ref hasData);
                chunkData.CategoryOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCategoryOperation>(completeRequest.CategoryOperation, chunk, chunkSize, ref hasData);
                chunkData.CustomerGroupOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerGroupOperation>(completeRequest.CustomerGroupOperation, chunk, chunkSize, ref hasData);
                chunkData.CustomerOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerOperation>(completeRequest.CustomerOperation, chunk, chunkSize, ref hasData);
                chunkData.CustomerAddressOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiCustomerAddressOperation>(completeRequest.CustomerAddressOperation, chunk, chunkSize, ref hasData);
                chunkData.OptionGroupOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiOptionGroupOperation>(completeRequest.OptionGroupOperation, chunk, chunkSize, ref hasData);
                chunkData.OptionOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiOptionOperation>(completeRequest.OptionOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductClassOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductClassOperation>(completeRequest.ProductClassOperation, chunk, chunkSize, ref hasData);
                chunkData.AttributeOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeOperation>(completeRequest.AttributeOperation, chunk, chunkSize, ref hasData);
                chunkData.AttributeOptionOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeOptionOperation>(completeRequest.AttributeOptionOperation, chunk, chunkSize, ref hasData);
                chunkData.AttributeIntervalOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiAttributeIntervalOperation>(completeRequest.AttributeIntervalOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductClassXAttributeOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductClassXAttributeOperation>(completeRequest.ProductClassXAttributeOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductOperation>(completeRequest.ProductOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductAttributeValueOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductAttributeValueOperation>(completeRequest.ProductAttributeValueOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductFileOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductFileOperation>(completeRequest.ProductFileOperation, chunk, chunkSize, ref hasData);
                chunkData.ProductVariantOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductVariantOperation>(completeRequest.ProductVariantOperation, chunk, chunkSize, ref hasData);
                chunkData.RelatedProductOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiRelatedProductOperation>(completeRequest.RelatedProductOperation, chunk, chunkSize, ref hasData);
                chunkData.BundleProductOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiBundleProductOperation>(completeRequest.BundleProductOperation, chunk, chunkSize, ref hasData);
                chunkData.LocalOptionGroupOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiLocalOptionGroupOperation>(completeRequest.LocalOptionGroupOperation, chunk, chunkSize, ref hasData);
                chunkData.LocalOptionOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiLocalOptionOperation>(completeRequest.LocalOptionOperation, chunk, chunkSize, ref hasData);
                // ProductImageOperation is not taken here; image operations are appended after the
                // loop.
                chunkData.OrderOperation = this.GetChunk<ObviZa.SynchronizationService.ObviZaService.scSoapApiOrderOperation>(completeRequest.OrderOperation, chunk, chunkSize, ref hasData);
                // When a request holds only image operations, this breaks on the first pass and
                // only the image requests below are returned.
                if ((hasData == false))  {
                    break;
                }
                result.Add(chunkData);
            }
            if ((completeRequest.ProductImageOperation != null))  {
                // Where is lazy, so both sequences are evaluated from the full request's array
                // only when they are counted or enumerated below.
                System.Collections.Generic.IEnumerable<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductImageOperation> deleteImages = completeRequest.ProductImageOperation.Where(op => op.Operation == ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.DELETE);
                System.Collections.Generic.IEnumerable<ObviZa.SynchronizationService.ObviZaService.scSoapApiProductImageOperation> otherImages = completeRequest.ProductImageOperation.Where(op => op.Operation != ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.DELETE);
                // Deletions are placed ahead of the other image operations, so they reach the
                // service before them in UpdateObviZaFromCatalog's loop.
                if ((deleteImages.Count() > 0))  {
                    chunkData = new ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest();
                    chunkData.AllowPartialSuccess = completeRequest.AllowPartialSuccess;
                    // All deletions go into this single request however many there are; chunkSize
                    // does not limit it.
                    chunkData.ProductImageOperation = deleteImages.ToArray();
                    result.Add(chunkData);
                }
                foreach (ObviZa.SynchronizationService.ObviZaService.scSoapApiProductImageOperation imageOperation in otherImages) {
                    chunkData = new ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest();
                    // Each non-deleting image operation travels alone, with AllowPartialSuccess
                    // false instead of the value copied from the full request.
                    chunkData.AllowPartialSuccess = false;
                    chunkData.ProductImageOperation = new ObviZa.SynchronizationService.ObviZaService.scSoapApiProductImageOperation[] {
                            imageOperation};
                    result.Add(chunkData);
                }
            }
            return result.ToArray();
        }

        /// <summary>
        /// Gives every already synchronized entity of the types that are both forced and selected
        /// one shared new timestamp before the outbound run reads the catalog. Entities in other
        /// states keep their timestamps, and types without an entity list in the catalog are
        /// skipped.
        /// </summary>
        protected virtual void PrepareForcedSynchronization(Catalog catalog, CatalogContents contents){
            if ((this.ForceSynchronize == CatalogContents.None)) {
                return;
            }
            // Taken once, as the current local time in ticks turned into a string, so every
            // restamped entity gets the same value.
            string newTimestamp = DateTime.Now.Ticks.ToString();
            // Iterates all values of the CatalogContents enum. None never passes the test, because
            // ANDing with it yields None.
            foreach (CatalogContents contentType in Enum.GetValues(typeof(CatalogContents))) {
                if (((((this.ForceSynchronize & contentType) 
                            > CatalogContents.None) 
                            && ((contents & contentType) > CatalogContents.None)) 
                            && (catalog.GetEntityList(contentType) != null)))  {
                    // Cast<IEntity> throws InvalidCastException when it reaches a list element
                    // that is not an IEntity.
                    foreach (IEntity entity in catalog.GetEntityList(contentType).Cast<IEntity>().Where(e => (e.State == EntityState.Synchronized)))  {
                        entity.Timestamp = newTimestamp;
                    }
                }
            }
        }

        /// <summary>
        /// Subclass hook called for each modify chunk, before that chunk is logged and sent; the
        /// base does nothing.
        /// </summary>
        protected virtual void OnBeforeModify(Catalog catalog, ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest request){
        }

        /// <summary>
        /// Subclass hook called after each chunk's modify() returns and before ApplyModifyResults;
        /// the base does nothing.
        /// </summary>
        protected virtual void OnAfterModify(Catalog catalog, ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest request, ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyResponse response){
        }

        /// <summary>
        /// Logs at Debug the element count of each non-empty array property, in the order
        /// GetProperties returns them. 'SyncInfo' in the property name is replaced by ': ', so a
        /// ProductSyncInfo with 250 items adds 'Product: 250, '. Non-array properties such as the
        /// transaction ID are skipped.
        /// </summary>
        protected virtual void DebugSyncRequest(ObviZa.SynchronizationService.ObviZaService.scSoapApiAddSyncInfoRequest request, string message){
            System.Text.StringBuilder logMessage = new System.Text.StringBuilder();
            logMessage.Append(message);
            if ((request != null))  {
                System.Reflection.PropertyInfo[] properties = request.GetType().GetProperties();
                int propertyIndex = 0;
                for (; (propertyIndex < properties.Length); propertyIndex = (propertyIndex + 1)) {
                    System.Reflection.PropertyInfo prop = properties[propertyIndex];
                    if (typeof(System.Array).IsAssignableFrom(prop.PropertyType))  {
                        System.Array array = ((System.Array)(prop.GetValue(request, null)));
                        if (((array != null) 
                                    && (array.Length > 0)))  {
                            logMessage.Append(prop.Name.Replace("SyncInfo", ": "));
                            logMessage.Append(array.Length);
                            logMessage.Append(", ");
                        }
                    }
                }
            }
            ObviZaAdapterBase.Log.Debug(logMessage.ToString());
        }

        /// <summary>
        /// For each non-empty array property, counts the elements by the value of their Operation
        /// property and appends only the non-zero counts. A ProductSyncInfoResult with 3 inserts
        /// and 2 updates adds 'Product: insert 3, update 2, '. Elements without an Operation
        /// property, and values other than INSERT, UPDATE and DELETE, are not counted.
        /// </summary>
        protected virtual void DebugSyncResponse(ObviZa.SynchronizationService.ObviZaService.scSoapApiGetSyncTransactionResultsResponse response, string message){
            System.Text.StringBuilder logMessage = new System.Text.StringBuilder();
            logMessage.Append(message);
            if ((response != null))  {
                System.Reflection.PropertyInfo[] properties = response.GetType().GetProperties();
                foreach (System.Reflection.PropertyInfo prop in properties) {
                    if (typeof(System.Array).IsAssignableFrom(prop.PropertyType))  {
                        System.Array array = ((System.Array)(prop.GetValue(response, null)));
                        if (((array == null) 
                                    || (array.Length == 0)))  {
                            continue;
                        }
                        // Only names containing 'SyncInfoResult' are shortened; any other array
                        // property name appears in full before its counts.
                        logMessage.Append(prop.Name.Replace("SyncInfoResult", ": "));
                        int cntInsert = 0;
                        int cntUpdate = 0;
                        int cntDelete = 0;
                        foreach (object elem in array) {
                            System.Reflection.PropertyInfo operationProperty = elem.GetType().GetProperty("Operation");
                            if ((operationProperty == null))  {
                                continue;
                            }
                            switch (((ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType)(operationProperty.GetValue(elem, null)))) {
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.INSERT:
                                    cntInsert = (cntInsert + 1);
                                    break;
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.UPDATE:
                                    cntUpdate = (cntUpdate + 1);
                                    break;
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.DELETE:
                                    cntDelete = (cntDelete + 1);
                                    break;
                            }
                        }
                        if ((cntInsert > 0))  {
                            logMessage.Append(("insert " 
                                        + (cntInsert + ", ")));
                        }
                        if ((cntUpdate > 0))  {
                            logMessage.Append(("update " 
                                        + (cntUpdate + ", ")));
                        }
                        if ((cntDelete > 0))  {
                            logMessage.Append(("delete " 
                                        + (cntDelete + ", ")));
                        }
                    }
                }
            }
            ObviZaAdapterBase.Log.Debug(logMessage.ToString());
        }

        /// <summary>
        /// Does the same counting as DebugSyncResponse for a modify request, stripping 'Operation'
        /// from property names, so ProductImageOperation becomes 'ProductImage: '. The boolean
        /// AllowPartialSuccess is skipped because only array properties are inspected.
        /// </summary>
        protected virtual void DebugModifyRequest(ObviZa.SynchronizationService.ObviZaService.scSoapApiModifyRequest request, string message){
            System.Text.StringBuilder logMessage = new System.Text.StringBuilder();
            logMessage.Append(message);
            if ((request != null))  {
                System.Reflection.PropertyInfo[] properties = request.GetType().GetProperties();
                foreach (System.Reflection.PropertyInfo prop in properties) {
                    if (typeof(System.Array).IsAssignableFrom(prop.PropertyType))  {
                        System.Array array = ((System.Array)(prop.GetValue(request, null)));
                        if (((array == null) 
                                    || (array.Length == 0)))  {
                            continue;
                        }
                        logMessage.Append(prop.Name.Replace("Operation", ": "));
                        int cntInsert = 0;
                        int cntUpdate = 0;
                        int cntDelete = 0;
                        foreach (object elem in array) {
                            System.Reflection.PropertyInfo operationProperty = elem.GetType().GetProperty("Operation");
                            if ((operationProperty == null))  {
                                continue;
                            }
                            switch (((ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType)(operationProperty.GetValue(elem, null)))) {
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.INSERT:
                                    cntInsert = (cntInsert + 1);
                                    break;
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.UPDATE:
                                    cntUpdate = (cntUpdate + 1);
                                    break;
                                case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.DELETE:
                                    cntDelete = (cntDelete + 1);
                                    break;
                            }
                        }
                        if ((cntInsert > 0))  {
                            logMessage.Append(("insert " 
                                        + (cntInsert + ", ")));
                        }
                        if ((cntUpdate > 0))  {
                            logMessage.Append(("update " 
                                        + (cntUpdate + ", ")));
                        }
                        if ((cntDelete > 0))  {
                            logMessage.Append(("delete " 
                                        + (cntDelete + ", ")));
                        }
                    }
                }
            }
            ObviZaAdapterBase.Log.Debug(logMessage.ToString());
        }

        /// <summary>
        /// Counts log entries per operation type. 'Order: ' is always appended, so a null or empty
        /// log still produces a Debug line, just without counts.
        /// </summary>
        protected virtual void DebugOperationsLogResponse(ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogOrder[] response, string message){
            System.Text.StringBuilder logMessage = new System.Text.StringBuilder();
            logMessage.Append(message);
            logMessage.Append("Order: ");
            if (((response != null) 
                        && (response.Length > 0)))  {
                int cntInsert = 0;
                int cntUpdate = 0;
                int cntDelete = 0;
                foreach (ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogOrder entry in response) {
                    switch (entry.Operation) {
                        case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.INSERT:
                            cntInsert = (cntInsert + 1);
                            break;
                        case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.UPDATE:
                            cntUpdate = (cntUpdate + 1);
                            break;
                        case ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationType.DELETE:
                            cntDelete = (cntDelete + 1);
                            break;
                    }
                }
                if ((cntInsert > 0))  {
                    logMessage.Append(("insert " 
                                + (cntInsert + ", ")));
                }
                if ((cntUpdate > 0))  {
                    logMessage.Append(("update " 
                                + (cntUpdate + ", ")));
                }
                if ((cntDelete > 0))  {
                    logMessage.Append(("delete " 
                                + (cntDelete + ", ")));
                }
            }
            ObviZaAdapterBase.Log.Debug(logMessage.ToString());
        }

        /// <summary>
        /// Logs nothing at all for a null or empty list, while the other Debug helpers always write
        /// their message.
        /// </summary>
        protected virtual void DebugMarkOperationsLogSyncedRequest(ObviZa.SynchronizationService.ObviZaService.scSoapApiOperationsLogSyncedOrder[] request, string message){
            if (((request == null) 
                        || (request.Length == 0)))  {
                return;
            }
            System.Text.StringBuilder logMessage = new System.Text.StringBuilder();
            logMessage.Append(message);
            logMessage.Append((request.Length + " operations should be marked synced."));
            ObviZaAdapterBase.Log.Debug(logMessage.ToString());
        }

        /// <summary>
        /// Writes the message followed by an ObjectDumper dump of the value, three levels deep, to
        /// the log at Trace level. It is called around every service call with the request and the
        /// response.
        /// </summary>
        protected virtual void TraceObject(object value, string message){
            System.IO.TextWriter output = new System.IO.StringWriter();
            output.WriteLine(message);
            ObjectDumper.Write(value, output, 3);
            ObviZaAdapterBase.Log.Trace(output.ToString());
        }

        /// <summary>
        /// A new client is created on every call, so each public operation and each sync stage
        /// works with its own proxy.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient CreateObviZaServiceProxy(){
            return new ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterfaceClient(this.EndpointName);
        }

        /// <summary>
        /// A new header is built per stage and reused for all calls within that stage.
        /// </summary>
        protected virtual ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader CreateRequestHeader(){
            ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader result = new ObviZa.SynchronizationService.ObviZaService.scSoapApiRequestHeader();
            result.Username = this.RequestHeaderUsername;
            result.Password = this.RequestHeaderPassword;
            return result;
        }

        /// <summary>
        /// Returns items chunk*chunkSize to (chunk+1)*chunkSize-1 of allItems, cut short at the
        /// array end, and sets hasData to true when it returns anything. It never sets hasData to
        /// false, so across the calls for one chunk the flag means that any type had items. Example
        /// with 250 items and chunkSize 100: chunk 2 copies indexes 200 to 249 (50 items); chunk 3
        /// starts at 300, which is at or beyond 250, so null comes back.
        /// </summary>
        protected virtual T[] GetChunk<T>(T[] allItems, int chunk, int chunkSize, ref bool hasData){
            // A start index equal to the length also returns null, as with 200 items, chunk 2 and
            // size 100.
            if (((allItems == null) 
                        || (allItems.Length <= (chunk * chunkSize))))  {
                return null;
            }
            System.Collections.Generic.List<T> tmp = new System.Collections.Generic.List<T>();
            hasData = true;
            int i = (chunk * chunkSize);
            // Math.Min stops the last chunk at the array end instead of running on to
            // (chunk+1)*chunkSize.
            for (; (i < Math.Min(allItems.Length, ((chunk + 1) * chunkSize))); i = (i + 1)) {
                tmp.Add(allItems[i]);
            }
            return tmp.ToArray();
        }

        /// <summary>
        /// Writes a dump of the object to a file of the given name under a Logs folder relative to
        /// the current directory. File.CreateText replaces an existing file and throws
        /// DirectoryNotFoundException when the folder is absent.
        /// </summary>
        protected virtual void LogObject(string fileName, object element){
            using (System.IO.StreamWriter objSW = System.IO.File.CreateText((".\\Logs\\" + fileName)))
            {
                ObjectDumper.Write(element, objSW, 0);
            }
        }

        /// <summary>
        /// Treats an object as empty when it is null or when every public array-typed property is
        /// null or has no elements. Scalar properties such as AllowPartialSuccess or a transaction
        /// ID are ignored. Because it relies only on reflection, it serves add-sync requests,
        /// modify requests and sync result pages alike.
        /// </summary>
        protected virtual bool ObjectArraysAreEmpty(object request){
            if ((request == null))  {
                return true;
            }
            System.Reflection.PropertyInfo[] properties = request.GetType().GetProperties();
            int propertyIndex = 0;
            for (; (propertyIndex < properties.Length); propertyIndex = (propertyIndex + 1)) {
                System.Reflection.PropertyInfo prop = properties[propertyIndex];
                // Stops at the first non-empty array, so the result is false as soon as any one
                // type has data.
                if (typeof(System.Array).IsAssignableFrom(prop.PropertyType))  {
                    if ((this.ArrayIsNullOrEmpty(((System.Array)(prop.GetValue(request, null)))) == false))  {
                        return false;
                    }
                }
            }
            return true;
        }

        protected bool ArrayIsNullOrEmpty(System.Array array){
            return (((array == null) 
                        || (array.Length == 0)));
        }
    }
}
