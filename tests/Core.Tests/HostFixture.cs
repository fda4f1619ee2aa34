using Shared;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// Starts the host once, as UtilityCenter.exe does: GlobalData.Instance reads the .config beside the
    /// working folder and registers the plug-ins of bin/DeviceDrivers (the tests run from bin/). The
    /// start and PumpUntil are in tests/Shared/Host.cs.
    /// </summary>
    public class HostFixture : HostStart
    {
    }

    [CollectionDefinition("Host")]
    public class HostCollection : ICollectionFixture<HostFixture>
    {
    }
}
