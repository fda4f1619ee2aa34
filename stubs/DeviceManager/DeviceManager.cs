// Stand-in for the vendor's Device Manager library (namespace DeviceManager), which can't be had.
// ScalesModule only declares fields of these two types and never uses them, so they are empty.
namespace DeviceManager
{
    public class FPDeviceItem
    {
    }

    public class FPMain
    {
    }
}
