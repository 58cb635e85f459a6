// Stand-in for the DeviceAPI library that the TWAIN bridge's DeviceCache names (not served by any
// registry): only the types that DeviceCache uses.
namespace DeviceAPI.Classes
{
    /// <summary>Outcome of a device query that answers a list of values.</summary>
    public class ResultStringArray
    {
    }

    /// <summary>Outcome of a device query that answers yes or no.</summary>
    public class ResultBool
    {
    }

    public enum StatusType
    {
        FAILED
    }
}

namespace DeviceAPI.Components
{
    // DeviceCache imports this namespace; the stand-in needs nothing from it.
    internal static class ComponentsNamespace
    {
    }
}
