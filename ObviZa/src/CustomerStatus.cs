/*
 * Two customer states; Active is zero, so it is the default value.
 */
namespace ObviZa.SynchronizationService
{
    public enum CustomerStatus
    {
        Active = 0,
        Disabled = 1
    }
}
