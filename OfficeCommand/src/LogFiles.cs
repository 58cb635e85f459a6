/*
 * Holds the single shared logger the program writes to, with base name "log".
 */
namespace OfficeCommand {
    internal static class LogFiles {
        public static readonly LogFile Log = new LogFile("log");
    }
}
