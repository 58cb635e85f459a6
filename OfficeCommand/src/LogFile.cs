/*
 * Writes timestamped, categorised lines to a log file beside the executing assembly, and drops any
 * message below a threshold level. The threshold is read once from the application settings on
 * first use. The file path is fixed on the first write, so every later write in the process
 * appends to that same file. Each message opens the file and closes it again.
 */
using System;
using System.IO;
using System.Reflection;

namespace OfficeCommand {
    internal class LogFile {
        public LogFile(string logFileBaseName) {
            _logFileBaseName = logFileBaseName ?? throw new ArgumentNullException(nameof(logFileBaseName));
        }

        public void LogTrace(string message) {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            // A null message throws before the level check, so a bad call fails even when tracing
            // is off.
            if (!MeetsLogLevel(LogLevel.Trace)) {
                return;
            }

            WriteLine(message, "Trace");
        }

        public void LogInfo(string message) {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            if (!MeetsLogLevel(LogLevel.Info)) {
                return;
            }

            WriteLine(message, "Info");
        }

        public void LogWarning(string message) {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            if (!MeetsLogLevel(LogLevel.Warning)) {
                return;
            }

            WriteLine(message, "Warning");
        }

        public void LogError(string message) {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            if (!MeetsLogLevel(LogLevel.Error)) {
                return;
            }

            WriteLine(message, "Error");
        }

        /// <summary>
        /// Exceptions share the Error threshold but are tagged "Exception" and logged with
        /// ToString, which includes the stack trace.
        /// </summary>
        public void LogException(Exception exception) {
            if (exception == null)
                throw new ArgumentNullException(nameof(exception));

            if (!MeetsLogLevel(LogLevel.Error)) {
                return;
            }

            WriteLine(exception.ToString(), "Exception");
        }

        private void WriteLine(string message, string category) {
            // Opening in append mode on each call means no file handle is held between messages.
            using (var writer = new StreamWriter(GetLogFilePath(), append: true)) {
                writer.WriteLine($"{DateTime.Now:yyyy/MM/dd HH:mm:ss.ffff} [{category}]: {message}");
            }
        }
        
        private bool MeetsLogLevel(LogLevel logLevel) {
            // Compares the enum values, so a message passes when its level is at or above the
            // configured one.
            return logLevel >= this.CurrentLogLevel;
        }
        
        private LogLevel GetLogLevel() {
            // A missing or unparsable setting falls back to Info; Enum.TryParse also accepts a
            // numeric string.
            if (Enum.TryParse<LogLevel>(Properties.Settings.Default.LogLevel, out LogLevel logLevel)) {
                return logLevel;
            }
            
            return LogLevel.Info;
        }

        private string GetLogFilePath() {
            if (_logFilePath != null) {
                return _logFilePath;
            }

            var logFilePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The timestamp is taken at the first write, giving a name shaped like "<yyyy-MM-dd
            // HH-mm-ss> log.log".
            var logFileName = $"{DateTime.Now:yyyy-MM-dd HH-mm-ss} {_logFileBaseName}.log";
            _logFilePath = Path.Combine(logFilePath, logFileName);

            return _logFilePath;
        }

        private readonly string _logFileBaseName;
        private string _logFilePath;
        /// <summary>
        /// Null until the level is first needed; CurrentLogLevel fills and caches it.
        /// </summary>
        private LogLevel? _logLevel;

        private LogLevel CurrentLogLevel {
            get {
                if (!_logLevel.HasValue) {
                    _logLevel = GetLogLevel();
                }
                
                return _logLevel.Value;
            }
        }
    }
}
