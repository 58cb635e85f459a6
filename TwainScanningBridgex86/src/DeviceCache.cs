/*
 * Holds one set of results for a scanning device: its identifier, the capability values read from
 * it as string lists or on/off flags, and an overall status with warning and error text. It
 * carries no behaviour, and every result property starts null until assigned.
 */
#region Imports

using DeviceAPI.Classes;
using DeviceAPI.Components;

#endregion

namespace TwainScanning.Bridgex86
{
    internal class DeviceCache
    {
        internal string Device { get; set; } = null;

        /// <summary>
        /// Stays null until assigned, so reading its members first would throw.
        /// </summary>
        internal ResultStringArray AllSupportedCapabilities { get; set; } = null;

        internal ResultStringArray TransferMechanism { get; set; } = null;
        internal ResultBool DuplexEnabled { get; set; } = null;
        internal ResultStringArray Resolution { get; set; } = null;
        internal ResultStringArray PageSize { get; set; } = null;
        internal ResultBool AutoFeed { get; set; } = null;
        internal ResultStringArray ColorMode { get; set; } = null;
        internal ResultStringArray Rotation { get; set; } = null;
        internal ResultBool AutomaticBorderDetection { get; set; } = null;
        internal ResultStringArray Threshold { get; set; } = null;
        internal ResultStringArray Contrast { get; set; } = null;
        internal ResultStringArray Brightness { get; set; } = null;
        internal ResultStringArray ImageCount { get; set; } = null;
        internal ResultStringArray IgnoreBlankPages { get; set; } = null;

        /// <summary>
        /// Starts as FAILED, so an instance whose status is never set reports failure rather than
        /// success.
        /// </summary>
        internal StatusType Status { get; set; } = StatusType.FAILED;
        /// <summary>
        /// Starts empty rather than null, so the text can be read or appended without a null check.
        /// </summary>
        internal string WarningMessages { get; set; } = "";
        internal string ErrorMessages { get; set; } = "";
    }
}
