/*
 * Lists the filter controls an attribute can use, each with an explicit number so stored values
 * keep their meaning.
 */
namespace ObviZa.SynchronizationService
{
    public enum AttributeFilterWidget
    {
        /// <summary>
        /// Zero is None, so a field left at its default value names no widget.
        /// </summary>
        None = 0,
        ManuallySetIntervals = 1,
        AutomaticIntervals = 2,
        DrilldownAutomaticIntervals = 3,
        SliderInterval = 4,
        Select = 5,
        Links = 6,
        CheckboxesSingleSelection = 7,
        CheckboxesMultipleSelection = 8,
        Text = 9,
        Category = 10,
        Manufacturer = 11,
        Checkbox = 12,
        Color = 13,
        LinksCompact = 14
    }
}
