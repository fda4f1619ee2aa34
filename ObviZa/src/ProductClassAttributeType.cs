namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Product class attribute type enum.
    /// </summary>
    public enum ProductClassAttributeType
    {
        /// <summary>
        /// Product class attribute text.
        /// </summary>
        Text,

        /// <summary>
        /// Product class attribute select.
        /// </summary>
        Select,

        /// <summary>
        /// Product class attribute multiple select.
        /// </summary>
        MultipleSelect
    }
}
