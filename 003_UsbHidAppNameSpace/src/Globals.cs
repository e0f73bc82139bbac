/// <summary>
/// Holds one process-wide reference to a UsbHidApp form in a static field.
/// </summary>
public static class Globals
{
    // Fields
    public static UsbHidAppNameSpace.UsbHidApp g_GlobalUsbHidApp;

}
