namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// How an option changes price: not at all, by an amount, or by a percent.
    /// </summary>
    public enum OptionPriceModifierType
    {
        None = 0,
        Amount = 1,
        Percent = 2
    }
}
