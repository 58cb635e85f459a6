using System.Configuration;

namespace OfficeCommand.Properties
{
    /// <summary>
    /// The program's settings, read from OfficeCommand.exe.config (App.config).
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [ApplicationScopedSetting]
        [DefaultSettingValue("Trace")]
        public string LogLevel => (string)this["LogLevel"];
    }
}
