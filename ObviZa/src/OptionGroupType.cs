namespace ObviZa.SynchronizationService
{
    /// <summary>
    /// Option group kinds start at one, so zero matches no named member.
    /// </summary>
    public enum OptionGroupType
    {
        PriceModifier = 1,
        UserImage = 2,
        UserText = 3,
        Variant = 4
    }
}
