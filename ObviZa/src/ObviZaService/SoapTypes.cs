// The ObviZa SOAP API types that the generated client (Reference*.cs, Service.cs, schemas.cs,
// ScProduction.cs, SoapApiServiceReference.cs) uses but doesn't hold, written from their callers:
// for each kind of entity its SyncInfo, SyncInfoResult, Operation and OperationResult, the keys,
// the headers, the get/operations-log types and the startSyncTransaction/getSync message contracts.
namespace ObviZa.SynchronizationService.ObviZaService
{
    using System;
    using System.ServiceModel;
    using System.Xml.Serialization;

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiManufacturerSyncInfo
    {
        /// <summary>
        /// Its name matches the string choice of scSoapApiManufacturerKey, which lets a reference
        /// name a manufacturer by this string in place of the numeric ManufacturerId.
        /// </summary>
        public string ManufacturerSyncId { get; set; }
        /// <summary>
        /// Kept as text rather than a number; a null value produces no HashCode element.
        /// </summary>
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiManufacturerSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// On deserialization ManufacturerIdSpecified is set only when the element was present;
        /// otherwise ManufacturerId stays 0, so test the flag before using the id.
        /// </summary>
        public int ManufacturerId { get; set; }
        [XmlIgnore] public bool ManufacturerIdSpecified { get; set; }
        /// <summary>
        /// Alongside ManufacturerId, this string lets a reply entry be matched to a local
        /// manufacturer even when no numeric id came back.
        /// </summary>
        public string ManufacturerSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiManufacturerOperationResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// Status of one operation on one manufacturer; the message is free text and stays null
        /// when no element arrives.
        /// </summary>
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        /// <summary>
        /// Same presence rule as in the sync-info result: read ManufacturerIdSpecified before
        /// trusting the id.
        /// </summary>
        public int ManufacturerId { get; set; }
        [XmlIgnore] public bool ManufacturerIdSpecified { get; set; }
        public string ManufacturerSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiManufacturer
    {
        /// <summary>
        /// On output the id is written only when ManufacturerIdSpecified is true: ManufacturerId =
        /// 42 with the flag left false sends no ManufacturerId element at all.
        /// </summary>
        public int ManufacturerId { get; set; }
        [XmlIgnore] public bool ManufacturerIdSpecified { get; set; }
        /// <summary>
        /// XmlElement on an array writes one ManufacturerName element per entry with no wrapping
        /// element, so two languages give two sibling ManufacturerName elements and a null array
        /// gives none.
        /// </summary>
        [XmlElement("ManufacturerName")] public scSoapApiMultilanguageText[] ManufacturerName { get; set; }
        [XmlElement("ManufacturerDescription")] public scSoapApiMultilanguageText[] ManufacturerDescription { get; set; }
        /// <summary>
        /// A null image is left out of the XML entirely.
        /// </summary>
        public scSoapApiImage ManufacturerImage { get; set; }
        /// <summary>
        /// Sort is written only with ManufacturerSortSpecified set; a sort of 0 still needs the
        /// flag, since the int alone cannot tell 0 from unset.
        /// </summary>
        public int ManufacturerSort { get; set; }
        [XmlIgnore] public bool ManufacturerSortSpecified { get; set; }
        /// <summary>
        /// Custom data travels as one opaque string.
        /// </summary>
        public string ManufacturerCustomData { get; set; }
        /// <summary>
        /// Nested sync info goes out as its own child element and is omitted when null.
        /// </summary>
        public scSoapApiManufacturerSyncInfo ManufacturerSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategorySyncInfo
    {
        /// <summary>
        /// CategorySyncId matches the string choice of scSoapApiCategoryKey, the form a key can
        /// carry instead of CategoryId.
        /// </summary>
        public string CategorySyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategorySyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// CategoryId counts only when deserialization set CategoryIdSpecified.
        /// </summary>
        public int CategoryId { get; set; }
        [XmlIgnore] public bool CategoryIdSpecified { get; set; }
        public string CategorySyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategoryOperation
    {
        /// <summary>
        /// Pairs an operation with the category it applies to; Category is a full
        /// scSoapApiCategory, sync info included.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiCategory Category { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategoryOperationResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// Reports how the operation on one category ended, with an optional message.
        /// </summary>
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int CategoryId { get; set; }
        [XmlIgnore] public bool CategoryIdSpecified { get; set; }
        public string CategorySyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategory
    {
        /// <summary>
        /// As for manufacturers, CategoryIdSpecified decides whether the id is written.
        /// </summary>
        public int CategoryId { get; set; }
        [XmlIgnore] public bool CategoryIdSpecified { get; set; }
        /// <summary>
        /// The parent is given through a key, so it can be named by numeric id or by sync id; a
        /// null key writes no CategoryParentKey element.
        /// </summary>
        public scSoapApiCategoryKey CategoryParentKey { get; set; }
        [XmlElement("CategoryName")] public scSoapApiMultilanguageText[] CategoryName { get; set; }
        [XmlElement("CategoryDescription")] public scSoapApiMultilanguageText[] CategoryDescription { get; set; }
        public scSoapApiImage CategoryImage { get; set; }
        /// <summary>
        /// A bool with a Specified flag: with the flag false nothing is written, with it true the
        /// value is written even when false, so false can be sent on purpose.
        /// </summary>
        public bool CategoryIncludeProductsFromSubs { get; set; }
        [XmlIgnore] public bool CategoryIncludeProductsFromSubsSpecified { get; set; }
        /// <summary>
        /// CategorySort follows the same flag rule as ManufacturerSort.
        /// </summary>
        public int CategorySort { get; set; }
        [XmlIgnore] public bool CategorySortSpecified { get; set; }
        public string CategoryCustomData { get; set; }
        public scSoapApiCategorySyncInfo CategorySyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerGroupSyncInfo
    {
        /// <summary>
        /// CustomerGroupSyncId matches the string choice of scSoapApiCustomerGroupKey, the key that
        /// customers and wholesale prices use to name a group.
        /// </summary>
        public string CustomerGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerGroupSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// The numeric id is valid only with CustomerGroupIdSpecified true.
        /// </summary>
        public int CustomerGroupId { get; set; }
        [XmlIgnore] public bool CustomerGroupIdSpecified { get; set; }
        public string CustomerGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerGroupOperation
    {
        /// <summary>
        /// Operation plus the customer group it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiCustomerGroup CustomerGroup { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerGroup
    {
        /// <summary>
        /// The id is written only with CustomerGroupIdSpecified; name entries repeat as sibling
        /// CustomerGroupName elements.
        /// </summary>
        public int CustomerGroupId { get; set; }
        [XmlIgnore] public bool CustomerGroupIdSpecified { get; set; }
        [XmlElement("CustomerGroupName")] public scSoapApiMultilanguageText[] CustomerGroupName { get; set; }
        /// <summary>
        /// Sort is sent only when CustomerGroupSortSpecified is true.
        /// </summary>
        public int CustomerGroupSort { get; set; }
        [XmlIgnore] public bool CustomerGroupSortSpecified { get; set; }
        public string CustomerGroupCustomData { get; set; }
        public scSoapApiCustomerGroupSyncInfo CustomerGroupSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerSyncInfo
    {
        /// <summary>
        /// CustomerSyncId is one of the two forms of scSoapApiCustomerKey, used both for address
        /// owners and for referrers.
        /// </summary>
        public string CustomerSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// CustomerId from a reply is valid only when CustomerIdSpecified is true.
        /// </summary>
        public int CustomerId { get; set; }
        [XmlIgnore] public bool CustomerIdSpecified { get; set; }
        public string CustomerSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerOperation
    {
        /// <summary>
        /// Operation and the customer it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiCustomer Customer { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomer
    {
        /// <summary>
        /// Same id rule as the other entities: no element unless CustomerIdSpecified is true.
        /// </summary>
        public int CustomerId { get; set; }
        [XmlIgnore] public bool CustomerIdSpecified { get; set; }
        /// <summary>
        /// Email and password are plain string elements, left out when null.
        /// </summary>
        public string CustomerEmail { get; set; }
        public string CustomerPassword { get; set; }
        /// <summary>
        /// Group membership is a key, so the group can be named by numeric id or by sync id.
        /// </summary>
        public scSoapApiCustomerGroupKey CustomerGroupKey { get; set; }
        /// <summary>
        /// The referrer is another customer, pointed to with the same key type that addresses use
        /// for their owner.
        /// </summary>
        public scSoapApiCustomerKey CustomerReferrerKey { get; set; }
        /// <summary>
        /// Status is written only when CustomerStatusSpecified is true.
        /// </summary>
        public scSoapApiCustomerStatus CustomerStatus { get; set; }
        [XmlIgnore] public bool CustomerStatusSpecified { get; set; }
        /// <summary>
        /// Bonus points follow the same flag rule; with the flag set, 0 points is sent as 0.
        /// </summary>
        public int CustomerBonusPoints { get; set; }
        [XmlIgnore] public bool CustomerBonusPointsSpecified { get; set; }
        public string CustomerCustomData { get; set; }
        public scSoapApiCustomerSyncInfo CustomerSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerAddressSyncInfo
    {
        /// <summary>
        /// Address sync info: CustomerAddressSyncId and HashCode travel inside the address.
        /// </summary>
        public string CustomerAddressSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerAddressSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// CustomerAddressId from a reply counts only with its Specified flag true.
        /// </summary>
        public int CustomerAddressId { get; set; }
        [XmlIgnore] public bool CustomerAddressIdSpecified { get; set; }
        public string CustomerAddressSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerAddressOperation
    {
        /// <summary>
        /// Operation and the address it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiCustomerAddress CustomerAddress { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerAddress
    {
        /// <summary>
        /// The id is sent only with CustomerAddressIdSpecified.
        /// </summary>
        public int CustomerAddressId { get; set; }
        [XmlIgnore] public bool CustomerAddressIdSpecified { get; set; }
        /// <summary>
        /// Owner customer, named through the key by id or by sync id.
        /// </summary>
        public scSoapApiCustomerKey CustomerKey { get; set; }
        public string CustomerAddressFirstName { get; set; }
        public string CustomerAddressLastName { get; set; }
        public string CustomerAddressCompany { get; set; }
        public string CustomerAddressPhone { get; set; }
        public string CustomerAddressFax { get; set; }
        /// <summary>
        /// Two free-text street lines, each omitted when null.
        /// </summary>
        public string CustomerAddressLine1 { get; set; }
        public string CustomerAddressLine2 { get; set; }
        public string CustomerAddressCity { get; set; }
        public string CustomerAddressStateCode { get; set; }
        public string CustomerAddressCountryCode { get; set; }
        public string CustomerAddressVatNumber { get; set; }
        /// <summary>
        /// Default-billing and default-shipping flags are written only when their Specified flags
        /// are true, so either default can be left out or sent as false explicitly.
        /// </summary>
        public bool CustomerAddressIsDefaultBilling { get; set; }
        [XmlIgnore] public bool CustomerAddressIsDefaultBillingSpecified { get; set; }
        public bool CustomerAddressIsDefaultShipping { get; set; }
        [XmlIgnore] public bool CustomerAddressIsDefaultShippingSpecified { get; set; }
        public string CustomerAddressCustomData { get; set; }
        public scSoapApiCustomerAddressSyncInfo CustomerAddressSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroupSyncInfo
    {
        /// <summary>
        /// The string id matches the sync-id choice of scSoapApiOptionGroupKey, which options and
        /// products use to point at a group.
        /// </summary>
        public string OptionGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroupSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// OptionGroupId from a reply is valid only with OptionGroupIdSpecified.
        /// </summary>
        public int OptionGroupId { get; set; }
        [XmlIgnore] public bool OptionGroupIdSpecified { get; set; }
        public string OptionGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroupOperation
    {
        /// <summary>
        /// Operation and the option group it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOptionGroup OptionGroup { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroupOperationResult
    {
        /// <summary>
        /// Outcome of one option-group operation, with its optional message.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int OptionGroupId { get; set; }
        [XmlIgnore] public bool OptionGroupIdSpecified { get; set; }
        public string OptionGroupSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroup
    {
        /// <summary>
        /// The id is written only with OptionGroupIdSpecified.
        /// </summary>
        public int OptionGroupId { get; set; }
        [XmlIgnore] public bool OptionGroupIdSpecified { get; set; }
        [XmlElement("OptionGroupName")] public scSoapApiMultilanguageText[] OptionGroupName { get; set; }
        /// <summary>
        /// The group type is written only when OptionGroupTypeSpecified is true.
        /// </summary>
        public scSoapApiOptionGroupType OptionGroupType { get; set; }
        [XmlIgnore] public bool OptionGroupTypeSpecified { get; set; }
        public string OptionGroupCustomData { get; set; }
        public scSoapApiOptionGroupSyncInfo OptionGroupSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionSyncInfo
    {
        /// <summary>
        /// OptionSyncId matches the string choice of scSoapApiOptionKey, the key variants list in
        /// OptionKey.
        /// </summary>
        public string OptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// OptionId from a reply is valid only with OptionIdSpecified.
        /// </summary>
        public int OptionId { get; set; }
        [XmlIgnore] public bool OptionIdSpecified { get; set; }
        public string OptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionOperation
    {
        /// <summary>
        /// Operation plus the option it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOption Option { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionOperationResult
    {
        /// <summary>
        /// Outcome of one option operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int OptionId { get; set; }
        [XmlIgnore] public bool OptionIdSpecified { get; set; }
        public string OptionSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOption
    {
        /// <summary>
        /// The id is written only with OptionIdSpecified.
        /// </summary>
        public int OptionId { get; set; }
        [XmlIgnore] public bool OptionIdSpecified { get; set; }
        /// <summary>
        /// Parent group given as a key, by id or by sync id.
        /// </summary>
        public scSoapApiOptionGroupKey OptionGroupKey { get; set; }
        [XmlElement("OptionName")] public scSoapApiMultilanguageText[] OptionName { get; set; }
        /// <summary>
        /// Price modifier type and value each have their own flag, so one can be sent without the
        /// other; a value of 0 needs OptionPriceModValueSpecified to be written.
        /// </summary>
        public scSoapApiOptionPriceModType OptionPriceModType { get; set; }
        [XmlIgnore] public bool OptionPriceModTypeSpecified { get; set; }
        public decimal OptionPriceModValue { get; set; }
        [XmlIgnore] public bool OptionPriceModValueSpecified { get; set; }
        /// <summary>
        /// Required and sort follow the same rule: a false or a 0 is sent only when its flag is
        /// true.
        /// </summary>
        public bool OptionRequired { get; set; }
        [XmlIgnore] public bool OptionRequiredSpecified { get; set; }
        public int OptionSort { get; set; }
        [XmlIgnore] public bool OptionSortSpecified { get; set; }
        public string OptionCustomData { get; set; }
        public scSoapApiOptionSyncInfo OptionSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductClassSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// ProductClassId is valid only when ProductClassIdSpecified is true; ProductClassSyncId is
        /// the string choice of scSoapApiProductClassKey.
        /// </summary>
        public int ProductClassId { get; set; }
        [XmlIgnore] public bool ProductClassIdSpecified { get; set; }
        public string ProductClassSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductClassOperationResult
    {
        /// <summary>
        /// Outcome of one product-class operation: status, optional message and the ids.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductClassId { get; set; }
        [XmlIgnore] public bool ProductClassIdSpecified { get; set; }
        public string ProductClassSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// AttributeId counts only with AttributeIdSpecified; AttributeSyncId is the string form
        /// scSoapApiAttributeKey carries.
        /// </summary>
        public int AttributeId { get; set; }
        [XmlIgnore] public bool AttributeIdSpecified { get; set; }
        public string AttributeSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOperation
    {
        /// <summary>
        /// Operation paired with the attribute it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiAttribute Attribute { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOperationResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// Outcome of one attribute operation.
        /// </summary>
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int AttributeId { get; set; }
        [XmlIgnore] public bool AttributeIdSpecified { get; set; }
        public string AttributeSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOptionSyncInfo
    {
        /// <summary>
        /// The sync id is the string choice of scSoapApiAttributeOptionKey, which product attribute
        /// values use.
        /// </summary>
        public string AttributeOptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOptionSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// AttributeOptionId is valid only with its Specified flag.
        /// </summary>
        public int AttributeOptionId { get; set; }
        [XmlIgnore] public bool AttributeOptionIdSpecified { get; set; }
        public string AttributeOptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOptionOperation
    {
        /// <summary>
        /// Operation and the attribute option it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiAttributeOption AttributeOption { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOptionOperationResult
    {
        /// <summary>
        /// Outcome of one attribute-option operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int AttributeOptionId { get; set; }
        [XmlIgnore] public bool AttributeOptionIdSpecified { get; set; }
        public string AttributeOptionSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOption
    {
        /// <summary>
        /// The id is written only with AttributeOptionIdSpecified.
        /// </summary>
        public int AttributeOptionId { get; set; }
        [XmlIgnore] public bool AttributeOptionIdSpecified { get; set; }
        /// <summary>
        /// Owning attribute given by key, by id or by sync id.
        /// </summary>
        public scSoapApiAttributeKey AttributeKey { get; set; }
        /// <summary>
        /// Display text repeats per language as sibling AttributeOptionDisplayText elements.
        /// </summary>
        [XmlElement("AttributeOptionDisplayText")] public scSoapApiMultilanguageText[] AttributeOptionDisplayText { get; set; }
        public int AttributeOptionSort { get; set; }
        [XmlIgnore] public bool AttributeOptionSortSpecified { get; set; }
        public string AttributeOptionCustomData { get; set; }
        public scSoapApiAttributeOptionSyncInfo AttributeOptionSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeIntervalSyncInfo
    {
        /// <summary>
        /// Interval sync info: its string id and hash.
        /// </summary>
        public string AttributeIntervalSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeIntervalSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// AttributeIntervalId is valid only with its Specified flag.
        /// </summary>
        public int AttributeIntervalId { get; set; }
        [XmlIgnore] public bool AttributeIntervalIdSpecified { get; set; }
        public string AttributeIntervalSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeIntervalOperation
    {
        /// <summary>
        /// Operation paired with the interval it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiAttributeInterval AttributeInterval { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeIntervalOperationResult
    {
        /// <summary>
        /// Outcome of one interval operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int AttributeIntervalId { get; set; }
        [XmlIgnore] public bool AttributeIntervalIdSpecified { get; set; }
        public string AttributeIntervalSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeInterval
    {
        /// <summary>
        /// The id is written only with AttributeIntervalIdSpecified.
        /// </summary>
        public int AttributeIntervalId { get; set; }
        [XmlIgnore] public bool AttributeIntervalIdSpecified { get; set; }
        public scSoapApiAttributeKey AttributeKey { get; set; }
        [XmlElement("AttributeIntervalName")] public scSoapApiMultilanguageText[] AttributeIntervalName { get; set; }
        /// <summary>
        /// Each bound has its own flag, so one can be sent alone: From = 10 with
        /// AttributeIntervalFromSpecified true and the To flag false writes an
        /// AttributeIntervalFrom of 10 and no AttributeIntervalTo.
        /// </summary>
        public decimal AttributeIntervalFrom { get; set; }
        [XmlIgnore] public bool AttributeIntervalFromSpecified { get; set; }
        public decimal AttributeIntervalTo { get; set; }
        [XmlIgnore] public bool AttributeIntervalToSpecified { get; set; }
        /// <summary>
        /// Sort is sent only when AttributeIntervalSortSpecified is true.
        /// </summary>
        public int AttributeIntervalSort { get; set; }
        [XmlIgnore] public bool AttributeIntervalSortSpecified { get; set; }
        public string AttributeIntervalCustomData { get; set; }
        public scSoapApiAttributeIntervalSyncInfo AttributeIntervalSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductClassXAttributeSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// The id is valid only with ProductClassXAttributeIdSpecified; the sync id is the string
        /// by which the entry itself is known.
        /// </summary>
        public int ProductClassXAttributeId { get; set; }
        [XmlIgnore] public bool ProductClassXAttributeIdSpecified { get; set; }
        public string ProductClassXAttributeSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductClassXAttributeOperationResult
    {
        /// <summary>
        /// Outcome of one ProductClassXAttribute operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductClassXAttributeId { get; set; }
        [XmlIgnore] public bool ProductClassXAttributeIdSpecified { get; set; }
        public string ProductClassXAttributeSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductSyncInfo
    {
        /// <summary>
        /// ProductSyncId is the string choice of scSoapApiProductKey, the key that attribute
        /// values, images, files, variants, bundles and local option groups use to name their
        /// product.
        /// </summary>
        public string ProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// ProductId is valid only with ProductIdSpecified.
        /// </summary>
        public int ProductId { get; set; }
        [XmlIgnore] public bool ProductIdSpecified { get; set; }
        public string ProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductOperation
    {
        /// <summary>
        /// Operation and the product it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiProduct Product { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductOperationResult
    {
        /// <summary>
        /// Outcome of one product operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductId { get; set; }
        [XmlIgnore] public bool ProductIdSpecified { get; set; }
        public string ProductSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProduct
    {
        /// <summary>
        /// The id is written only with ProductIdSpecified.
        /// </summary>
        public int ProductId { get; set; }
        [XmlIgnore] public bool ProductIdSpecified { get; set; }
        /// <summary>
        /// Class, category and manufacturer are each named by key, by numeric id or by sync id, and
        /// a null key writes no element.
        /// </summary>
        public scSoapApiProductClassKey ProductClassKey { get; set; }
        public scSoapApiCategoryKey CategoryKey { get; set; }
        public scSoapApiManufacturerKey ManufacturerKey { get; set; }
        /// <summary>
        /// Product code is a plain string element, omitted when null.
        /// </summary>
        public string ProductCode { get; set; }
        [XmlElement("ProductName")] public scSoapApiMultilanguageText[] ProductName { get; set; }
        [XmlElement("ProductDescription")] public scSoapApiMultilanguageText[] ProductDescription { get; set; }
        /// <summary>
        /// Active flag, price, weight and quantity each go out only with their Specified flag; with
        /// ProductPriceSpecified false no ProductPrice element is sent.
        /// </summary>
        public bool ProductIsActive { get; set; }
        [XmlIgnore] public bool ProductIsActiveSpecified { get; set; }
        public decimal ProductPrice { get; set; }
        [XmlIgnore] public bool ProductPriceSpecified { get; set; }
        public decimal ProductWeight { get; set; }
        [XmlIgnore] public bool ProductWeightSpecified { get; set; }
        /// <summary>
        /// Quantity is a decimal, so a fractional stock such as 2.5 fits.
        /// </summary>
        public decimal ProductQuantity { get; set; }
        [XmlIgnore] public bool ProductQuantitySpecified { get; set; }
        /// <summary>
        /// Option groups repeat as sibling OptionGroupKey elements, each a key of its own.
        /// </summary>
        [XmlElement("OptionGroupKey")] public scSoapApiOptionGroupKey[] OptionGroupKey { get; set; }
        /// <summary>
        /// Wholesale prices repeat as sibling ProductWholesalePrice elements.
        /// </summary>
        [XmlElement("ProductWholesalePrice")] public scSoapApiWholesalePrice[] ProductWholesalePrice { get; set; }
        public string ProductCustomData { get; set; }
        public scSoapApiProductSyncInfo ProductSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductAttributeValueSyncInfo
    {
        /// <summary>
        /// Attribute-value sync info: its string id and hash.
        /// </summary>
        public string ProductAttributeValueSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductAttributeValueSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// The id is valid only with ProductAttributeValueIdSpecified.
        /// </summary>
        public int ProductAttributeValueId { get; set; }
        [XmlIgnore] public bool ProductAttributeValueIdSpecified { get; set; }
        public string ProductAttributeValueSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductAttributeValueOperation
    {
        /// <summary>
        /// Operation and the attribute value it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiProductAttributeValue ProductAttributeValue { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductAttributeValueOperationResult
    {
        /// <summary>
        /// Outcome of one attribute-value operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductAttributeValueId { get; set; }
        [XmlIgnore] public bool ProductAttributeValueIdSpecified { get; set; }
        public string ProductAttributeValueSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductAttributeValue
    {
        /// <summary>
        /// The id is written only with its Specified flag.
        /// </summary>
        public int ProductAttributeValueId { get; set; }
        [XmlIgnore] public bool ProductAttributeValueIdSpecified { get; set; }
        /// <summary>
        /// A value ties a product to an attribute and optionally to one of that attribute's
        /// options, each named by key.
        /// </summary>
        public scSoapApiProductKey ProductKey { get; set; }
        public scSoapApiAttributeKey AttributeKey { get; set; }
        public scSoapApiAttributeOptionKey AttributeOptionKey { get; set; }
        /// <summary>
        /// A value can be given as plain text or as per-language entries repeated as sibling
        /// elements; each is omitted when null.
        /// </summary>
        public string ProductAttributeValueText { get; set; }
        [XmlElement("ProductAttributeValueMultilanguageText")] public scSoapApiMultilanguageText[] ProductAttributeValueMultilanguageText { get; set; }
        public string ProductAttributeValueCustomData { get; set; }
        public scSoapApiProductAttributeValueSyncInfo ProductAttributeValueSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductImageSyncInfo
    {
        /// <summary>
        /// Product-image sync info: its string id and hash.
        /// </summary>
        public string ProductImageSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductImageSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// ProductImageId is valid only with its Specified flag.
        /// </summary>
        public int ProductImageId { get; set; }
        [XmlIgnore] public bool ProductImageIdSpecified { get; set; }
        public string ProductImageSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductImageOperation
    {
        /// <summary>
        /// Operation and the image it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiProductImage ProductImage { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductImageOperationResult
    {
        /// <summary>
        /// Outcome of one image operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductImageId { get; set; }
        [XmlIgnore] public bool ProductImageIdSpecified { get; set; }
        public string ProductImageSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductImage
    {
        /// <summary>
        /// The id is written only with ProductImageIdSpecified.
        /// </summary>
        public int ProductImageId { get; set; }
        [XmlIgnore] public bool ProductImageIdSpecified { get; set; }
        public scSoapApiProductKey ProductKey { get; set; }
        /// <summary>
        /// The picture travels as a nested scSoapApiImage element named ProductImageOriginal.
        /// </summary>
        public scSoapApiImage ProductImageOriginal { get; set; }
        /// <summary>
        /// Default flag and sort go out only with their Specified flags.
        /// </summary>
        public bool ProductImageIsDefault { get; set; }
        [XmlIgnore] public bool ProductImageIsDefaultSpecified { get; set; }
        public int ProductImageSort { get; set; }
        [XmlIgnore] public bool ProductImageSortSpecified { get; set; }
        public string ProductImageCustomData { get; set; }
        public scSoapApiProductImageSyncInfo ProductImageSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductFileSyncInfo
    {
        /// <summary>
        /// Product-file sync info: its string id and hash.
        /// </summary>
        public string ProductFileSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductFileSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// ProductFileId is valid only with its Specified flag.
        /// </summary>
        public int ProductFileId { get; set; }
        [XmlIgnore] public bool ProductFileIdSpecified { get; set; }
        public string ProductFileSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductFileOperation
    {
        /// <summary>
        /// Operation and the file it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiProductFile ProductFile { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductFileOperationResult
    {
        /// <summary>
        /// Outcome of one file operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductFileId { get; set; }
        [XmlIgnore] public bool ProductFileIdSpecified { get; set; }
        public string ProductFileSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductFile
    {
        /// <summary>
        /// The id is written only with ProductFileIdSpecified.
        /// </summary>
        public int ProductFileId { get; set; }
        [XmlIgnore] public bool ProductFileIdSpecified { get; set; }
        public scSoapApiProductKey ProductKey { get; set; }
        /// <summary>
        /// The file is described by URI, original name and extension strings, with display names
        /// repeated per language.
        /// </summary>
        public string ProductFileUri { get; set; }
        public string ProductFileOriginalName { get; set; }
        [XmlElement("ProductFileDisplayName")] public scSoapApiMultilanguageText[] ProductFileDisplayName { get; set; }
        /// <summary>
        /// Size and sort go out only when their flags are true.
        /// </summary>
        public int ProductFileSize { get; set; }
        [XmlIgnore] public bool ProductFileSizeSpecified { get; set; }
        public string ProductFileExtension { get; set; }
        public int ProductFileSort { get; set; }
        [XmlIgnore] public bool ProductFileSortSpecified { get; set; }
        public string ProductFileCustomData { get; set; }
        public scSoapApiProductFileSyncInfo ProductFileSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductVariantSyncInfo
    {
        /// <summary>
        /// Variant sync info: its string id and hash.
        /// </summary>
        public string ProductVariantSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductVariantSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// ProductVariantId is valid only with its Specified flag.
        /// </summary>
        public int ProductVariantId { get; set; }
        [XmlIgnore] public bool ProductVariantIdSpecified { get; set; }
        public string ProductVariantSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductVariantOperation
    {
        /// <summary>
        /// Operation and the variant it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiProductVariant ProductVariant { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductVariantOperationResult
    {
        /// <summary>
        /// Outcome of one variant operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int ProductVariantId { get; set; }
        [XmlIgnore] public bool ProductVariantIdSpecified { get; set; }
        public string ProductVariantSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductVariant
    {
        /// <summary>
        /// The id is written only with ProductVariantIdSpecified.
        /// </summary>
        public int ProductVariantId { get; set; }
        [XmlIgnore] public bool ProductVariantIdSpecified { get; set; }
        /// <summary>
        /// Owning product, named by key.
        /// </summary>
        public scSoapApiProductKey ProductKey { get; set; }
        public string ProductVariantCode { get; set; }
        /// <summary>
        /// Price, weight, quantity and the default flag each need their Specified flag to be
        /// written.
        /// </summary>
        public decimal ProductVariantPrice { get; set; }
        [XmlIgnore] public bool ProductVariantPriceSpecified { get; set; }
        public decimal ProductVariantWeight { get; set; }
        [XmlIgnore] public bool ProductVariantWeightSpecified { get; set; }
        public decimal ProductVariantQuantity { get; set; }
        [XmlIgnore] public bool ProductVariantQuantitySpecified { get; set; }
        public bool ProductVariantIsDefault { get; set; }
        [XmlIgnore] public bool ProductVariantIsDefaultSpecified { get; set; }
        /// <summary>
        /// The variant's picture goes as a nested ProductVariantImageOriginal element.
        /// </summary>
        public scSoapApiImage ProductVariantImageOriginal { get; set; }
        /// <summary>
        /// Options and local options repeat as sibling OptionKey and LocalOptionKey elements, one
        /// key each.
        /// </summary>
        [XmlElement("OptionKey")] public scSoapApiOptionKey[] OptionKey { get; set; }
        [XmlElement("LocalOptionKey")] public scSoapApiLocalOptionKey[] LocalOptionKey { get; set; }
        /// <summary>
        /// Variant wholesale prices repeat as sibling ProductVariantWholesalePrice elements.
        /// </summary>
        [XmlElement("ProductVariantWholesalePrice")] public scSoapApiWholesalePrice[] ProductVariantWholesalePrice { get; set; }
        public string ProductVariantCustomData { get; set; }
        public scSoapApiProductVariantSyncInfo ProductVariantSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiRelatedProductSyncInfo
    {
        /// <summary>
        /// Related-product sync info: its string id and hash.
        /// </summary>
        public string RelatedProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiRelatedProductSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// The numeric id here is RelatedProductRecordId, not RelatedProductId, and is valid only
        /// with its Specified flag.
        /// </summary>
        public int RelatedProductRecordId { get; set; }
        [XmlIgnore] public bool RelatedProductRecordIdSpecified { get; set; }
        public string RelatedProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiRelatedProductOperationResult
    {
        /// <summary>
        /// Outcome of one related-product operation, identified by RelatedProductRecordId and the
        /// sync id.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int RelatedProductRecordId { get; set; }
        [XmlIgnore] public bool RelatedProductRecordIdSpecified { get; set; }
        public string RelatedProductSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiBundleProductSyncInfo
    {
        /// <summary>
        /// Bundle sync info: its string id and hash.
        /// </summary>
        public string BundleProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiBundleProductSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// BundleProductId is valid only with its Specified flag.
        /// </summary>
        public int BundleProductId { get; set; }
        [XmlIgnore] public bool BundleProductIdSpecified { get; set; }
        public string BundleProductSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiBundleProductOperation
    {
        /// <summary>
        /// Operation and the bundle entry it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiBundleProduct BundleProduct { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiBundleProductOperationResult
    {
        /// <summary>
        /// Outcome of one bundle operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int BundleProductId { get; set; }
        [XmlIgnore] public bool BundleProductIdSpecified { get; set; }
        public string BundleProductSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiBundleProduct
    {
        /// <summary>
        /// The id is written only with BundleProductIdSpecified.
        /// </summary>
        public int BundleProductId { get; set; }
        [XmlIgnore] public bool BundleProductIdSpecified { get; set; }
        /// <summary>
        /// Two product keys, ProductKey and SubProductKey, each naming a product by id or by sync
        /// id.
        /// </summary>
        public scSoapApiProductKey ProductKey { get; set; }
        public scSoapApiProductKey SubProductKey { get; set; }
        /// <summary>
        /// Quantity is an int, written only with BundleProductQuantitySpecified.
        /// </summary>
        public int BundleProductQuantity { get; set; }
        [XmlIgnore] public bool BundleProductQuantitySpecified { get; set; }
        public string BundleProductCustomData { get; set; }
        public scSoapApiBundleProductSyncInfo BundleProductSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroupSyncInfo
    {
        /// <summary>
        /// Local-option-group sync info: its string id and hash.
        /// </summary>
        public string LocalOptionGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroupSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// LocalOptionGroupId is valid only with its Specified flag.
        /// </summary>
        public int LocalOptionGroupId { get; set; }
        [XmlIgnore] public bool LocalOptionGroupIdSpecified { get; set; }
        public string LocalOptionGroupSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroupOperation
    {
        /// <summary>
        /// Operation and the local option group it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiLocalOptionGroup LocalOptionGroup { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroupOperationResult
    {
        /// <summary>
        /// Outcome of one local-option-group operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int LocalOptionGroupId { get; set; }
        [XmlIgnore] public bool LocalOptionGroupIdSpecified { get; set; }
        public string LocalOptionGroupSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroup
    {
        /// <summary>
        /// The id is written only with LocalOptionGroupIdSpecified.
        /// </summary>
        public int LocalOptionGroupId { get; set; }
        [XmlIgnore] public bool LocalOptionGroupIdSpecified { get; set; }
        /// <summary>
        /// A local group belongs to one product, named by key; option groups carry no product key.
        /// </summary>
        public scSoapApiProductKey ProductKey { get; set; }
        [XmlElement("LocalOptionGroupName")] public scSoapApiMultilanguageText[] LocalOptionGroupName { get; set; }
        /// <summary>
        /// Group type is written only when LocalOptionGroupTypeSpecified is true.
        /// </summary>
        public scSoapApiLocalOptionGroupType LocalOptionGroupType { get; set; }
        [XmlIgnore] public bool LocalOptionGroupTypeSpecified { get; set; }
        /// <summary>
        /// Sort is sent only with LocalOptionGroupSortSpecified.
        /// </summary>
        public int LocalOptionGroupSort { get; set; }
        [XmlIgnore] public bool LocalOptionGroupSortSpecified { get; set; }
        public string LocalOptionGroupCustomData { get; set; }
        public scSoapApiLocalOptionGroupSyncInfo LocalOptionGroupSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionSyncInfo
    {
        /// <summary>
        /// LocalOptionSyncId is the string choice of scSoapApiLocalOptionKey, which variants list
        /// in LocalOptionKey.
        /// </summary>
        public string LocalOptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionSyncInfoResult
    {
        public scSoapApiOperationType Operation { get; set; }
        /// <summary>
        /// LocalOptionId is valid only with its Specified flag.
        /// </summary>
        public int LocalOptionId { get; set; }
        [XmlIgnore] public bool LocalOptionIdSpecified { get; set; }
        public string LocalOptionSyncId { get; set; }
        public string HashCode { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionOperation
    {
        /// <summary>
        /// Operation and the local option it acts on.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiLocalOption LocalOption { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionOperationResult
    {
        /// <summary>
        /// Outcome of one local-option operation.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int LocalOptionId { get; set; }
        [XmlIgnore] public bool LocalOptionIdSpecified { get; set; }
        public string LocalOptionSyncId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOption
    {
        /// <summary>
        /// The id is written only with LocalOptionIdSpecified.
        /// </summary>
        public int LocalOptionId { get; set; }
        [XmlIgnore] public bool LocalOptionIdSpecified { get; set; }
        /// <summary>
        /// Parent local group, named by key.
        /// </summary>
        public scSoapApiLocalOptionGroupKey LocalOptionGroupKey { get; set; }
        [XmlElement("LocalOptionName")] public scSoapApiMultilanguageText[] LocalOptionName { get; set; }
        /// <summary>
        /// Modifier type and value have separate flags; a value of 0 is written only when
        /// LocalOptionPriceModValueSpecified is true.
        /// </summary>
        public scSoapApiLocalOptionPriceModType LocalOptionPriceModType { get; set; }
        [XmlIgnore] public bool LocalOptionPriceModTypeSpecified { get; set; }
        public decimal LocalOptionPriceModValue { get; set; }
        [XmlIgnore] public bool LocalOptionPriceModValueSpecified { get; set; }
        /// <summary>
        /// Required and sort each go out only with their own flag.
        /// </summary>
        public bool LocalOptionRequired { get; set; }
        [XmlIgnore] public bool LocalOptionRequiredSpecified { get; set; }
        public int LocalOptionSort { get; set; }
        [XmlIgnore] public bool LocalOptionSortSpecified { get; set; }
        public string LocalOptionCustomData { get; set; }
        public scSoapApiLocalOptionSyncInfo LocalOptionSyncInfo { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiManufacturerKey
    {
        /// <summary>
        /// A choice of two elements: the runtime type of Item picks the element, so int 7 is
        /// written as ManufacturerId 7 and string "M7" as ManufacturerSyncId "M7"; on reading, the
        /// element name decides which type Item holds, and any other type makes serialization fail.
        /// </summary>
        [XmlElement("ManufacturerId", typeof(int))]
        [XmlElement("ManufacturerSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCategoryKey
    {
        /// <summary>
        /// Same choice for categories: an int Item means CategoryId, a string means CategorySyncId.
        /// </summary>
        [XmlElement("CategoryId", typeof(int))]
        [XmlElement("CategorySyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerGroupKey
    {
        /// <summary>
        /// An int Item is written as CustomerGroupId, a string as CustomerGroupSyncId.
        /// </summary>
        [XmlElement("CustomerGroupId", typeof(int))]
        [XmlElement("CustomerGroupSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerKey
    {
        /// <summary>
        /// An int Item is written as CustomerId, a string as CustomerSyncId.
        /// </summary>
        [XmlElement("CustomerId", typeof(int))]
        [XmlElement("CustomerSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionGroupKey
    {
        /// <summary>
        /// An int Item is written as OptionGroupId, a string as OptionGroupSyncId.
        /// </summary>
        [XmlElement("OptionGroupId", typeof(int))]
        [XmlElement("OptionGroupSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOptionKey
    {
        /// <summary>
        /// An int Item is written as OptionId, a string as OptionSyncId.
        /// </summary>
        [XmlElement("OptionId", typeof(int))]
        [XmlElement("OptionSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductClassKey
    {
        /// <summary>
        /// An int Item is written as ProductClassId, a string as ProductClassSyncId.
        /// </summary>
        [XmlElement("ProductClassId", typeof(int))]
        [XmlElement("ProductClassSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeKey
    {
        /// <summary>
        /// An int Item is written as AttributeId, a string as AttributeSyncId.
        /// </summary>
        [XmlElement("AttributeId", typeof(int))]
        [XmlElement("AttributeSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiAttributeOptionKey
    {
        /// <summary>
        /// An int Item is written as AttributeOptionId, a string as AttributeOptionSyncId.
        /// </summary>
        [XmlElement("AttributeOptionId", typeof(int))]
        [XmlElement("AttributeOptionSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiProductKey
    {
        /// <summary>
        /// An int Item is written as ProductId, a string as ProductSyncId; a boxed long such as 7L
        /// matches neither type and fails.
        /// </summary>
        [XmlElement("ProductId", typeof(int))]
        [XmlElement("ProductSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionGroupKey
    {
        /// <summary>
        /// An int Item is written as LocalOptionGroupId, a string as LocalOptionGroupSyncId.
        /// </summary>
        [XmlElement("LocalOptionGroupId", typeof(int))]
        [XmlElement("LocalOptionGroupSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiLocalOptionKey
    {
        /// <summary>
        /// An int Item is written as LocalOptionId, a string as LocalOptionSyncId.
        /// </summary>
        [XmlElement("LocalOptionId", typeof(int))]
        [XmlElement("LocalOptionSyncId", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiWholesalePrice
    {
        /// <summary>
        /// The customer group is named by key; Quantity is written only with QuantitySpecified.
        /// </summary>
        public scSoapApiCustomerGroupKey CustomerGroupKey { get; set; }
        public int Quantity { get; set; }
        [XmlIgnore] public bool QuantitySpecified { get; set; }
        /// <summary>
        /// Price has no Specified flag, so it is always written, as 0 when never set.
        /// </summary>
        public decimal Price { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOrderOperationResult
    {
        /// <summary>
        /// OrderId has no Specified flag, so it is always written and reads as 0 when the element
        /// is absent.
        /// </summary>
        public scSoapApiOperationType Operation { get; set; }
        public scSoapApiOperationStatusCode OperationStatusCode { get; set; }
        public string OperationStatusMessage { get; set; }
        public int OrderId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiMultilanguageText
    {
        /// <summary>
        /// The language goes in a lang attribute and the text becomes the element's content, so
        /// each entry is one element holding the text with lang on it.
        /// </summary>
        [XmlAttribute] public string lang { get; set; }
        [XmlText] public string Value { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiImage
    {
        /// <summary>
        /// Name, URI and encoded content are separate strings, each left out when null.
        /// </summary>
        public string ImageName { get; set; }
        public string ImageUri { get; set; }
        public string ImageEncoded { get; set; }
        /// <summary>
        /// The delete flag is written only with ImageDeleteSpecified true.
        /// </summary>
        public bool ImageDelete { get; set; }
        [XmlIgnore] public bool ImageDeleteSpecified { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Runtime.Serialization.DataContract(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiRequestHeader
    {
        /// <summary>
        /// Credentials sent in the SOAP header; DataMember Order puts Username before Password when
        /// the DataContract serializer writes them, and XmlType covers the XmlSerializer path.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Order = 0)] public string Username { get; set; }
        [System.Runtime.Serialization.DataMember(Order = 1)] public string Password { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Runtime.Serialization.DataContract(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiResponseHeader
    {
        /// <summary>
        /// Single message text carried in the reply header.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Order = 0)] public string Message { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiException
    {
        /// <summary>
        /// Fault detail text.
        /// </summary>
        public string ExceptionMessage { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiStartSyncTransactionRequest
    {

    }

    [XmlType(AnonymousType = true, Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiStartSyncTransactionResponse
    {
        /// <summary>
        /// Transaction id returned by startSyncTransaction; with no Specified flag it reads as 0
        /// when the element is absent.
        /// </summary>
        public int SyncTransactionId { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiSyncResponse
    {

    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerSelector
    {
        /// <summary>
        /// Selects customers by email and by id; both arrays repeat as sibling elements, and either
        /// may be null to send none.
        /// </summary>
        [XmlElement("CustomerEmail")] public string[] CustomerEmail { get; set; }
        [XmlElement("CustomerId")] public int[] CustomerId { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiCustomerAddressSelector
    {
        /// <summary>
        /// Addresses are selected only by numeric id.
        /// </summary>
        [XmlElement("CustomerAddressId")] public int[] CustomerAddressId { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiGetRequest
    {
        /// <summary>
        /// Order ids repeat as sibling OrderSelector elements; the three selectors can be combined
        /// in one get request.
        /// </summary>
        [XmlElement("OrderSelector")] public int[] OrderSelector { get; set; }
        public scSoapApiCustomerSelector CustomerSelector { get; set; }
        public scSoapApiCustomerAddressSelector CustomerAddressSelector { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiGetResponse
    {
        /// <summary>
        /// Results come back as sibling Order, Customer and CustomerAddress elements, one array per
        /// kind.
        /// </summary>
        [XmlElement("Order")] public scSoapApiOrder[] Order { get; set; }
        [XmlElement("Customer")] public scSoapApiCustomer[] Customer { get; set; }
        [XmlElement("CustomerAddress")] public scSoapApiCustomerAddress[] CustomerAddress { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOperationsLogOrder
    {
        /// <summary>
        /// One log entry per order operation: log id, order, operation and time; none has a
        /// Specified flag, so an absent element reads as the type's default value.
        /// </summary>
        public int OrderOperationsLogId { get; set; }
        public int OrderId { get; set; }
        public scSoapApiOperationType Operation { get; set; }
        public DateTime Timestamp { get; set; }
    }

    [XmlType(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiOperationsLogSyncedOrder
    {
        /// <summary>
        /// Pairs an order with a log id; both ints are always written.
        /// </summary>
        public int OrderId { get; set; }
        public int OrderOperationsLogId { get; set; }
    }

    [MessageContract(IsWrapped = false)]
    public partial class startSyncTransactionRequest
    {
        /// <summary>
        /// MessageHeader puts the credentials block in the SOAP Header under the schema namespace,
        /// not in the body.
        /// </summary>
        [MessageHeader(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;

        /// <summary>
        /// IsWrapped false leaves no wrapper around the body, so this empty request element is the
        /// only child of the SOAP Body.
        /// </summary>
        [MessageBodyMember(Namespace = "http://schemas.obviza.com/api/soap/v1/", Order = 0)]
        public scSoapApiStartSyncTransactionRequest scSoapApiStartSyncTransactionRequest;
    }

    [MessageContract(IsWrapped = false)]
    public partial class startSyncTransactionResponse
    {
        /// <summary>
        /// The reply header carries scSoapApiResponseHeader and its message.
        /// </summary>
        [MessageHeader(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;

        /// <summary>
        /// Unwrapped body: the element holding SyncTransactionId sits directly in the SOAP Body.
        /// </summary>
        [MessageBodyMember(Namespace = "http://schemas.obviza.com/api/soap/v1/", Order = 0)]
        public scSoapApiStartSyncTransactionResponse scSoapApiStartSyncTransactionResponse;
    }

    [MessageContract(IsWrapped = false)]
    public partial class getSyncRequest
    {
        /// <summary>
        /// Same header layout as startSyncTransaction.
        /// </summary>
        [MessageHeader(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;

        /// <summary>
        /// The body is the scSoapApiSyncRequest element alone, unwrapped.
        /// </summary>
        [MessageBodyMember(Namespace = "http://schemas.obviza.com/api/soap/v1/", Order = 0)]
        public scSoapApiSyncRequest scSoapApiSyncRequest;
    }

    [MessageContract(IsWrapped = false)]
    public partial class getSyncResponse
    {
        /// <summary>
        /// Reply header with its message.
        /// </summary>
        [MessageHeader(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;

        /// <summary>
        /// The body is the empty scSoapApiSyncResponse element, unwrapped.
        /// </summary>
        [MessageBodyMember(Namespace = "http://schemas.obviza.com/api/soap/v1/", Order = 0)]
        public scSoapApiSyncResponse scSoapApiSyncResponse;
    }
}
