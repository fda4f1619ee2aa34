namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Product class attribute validator enum.
    /// </summary>
    public enum ProductClassAttributeValidator
    {
        /// <summary>
        /// No validator.
        /// </summary>
        None,

        /// <summary>
        /// Number validator.
        /// </summary>
        Number
    }
}
