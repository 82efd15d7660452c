using System;
using System.Globalization;
using System.IO;
using System.Linq;

namespace JaldaRel.Log
{
    /// <summary>
    /// Plain text log: one line per entry, "yyyy-MM-dd HH:mm:ss LEVEL message", appended to the file
    /// that <see cref="Configure"/> names. Debug lines go to a second file once
    /// <see cref="ConfigureDebug"/> is called, and the server log is a file in the folder that the
    /// ServerLogPath setting names. No member throws.
    /// </summary>
    public static class FTLog
    {
        private const string TimeFormat = "yyyy-MM-dd HH:mm:ss";

        /// <summary>
        /// Number of consecutive errors after which <see cref="ConsecutiveErrCountReached"/> turns True.
        /// </summary>
        private const int ConsecutiveErrLimit = 3;

        private static readonly object _lock = new object();
        private static string _logFolder = string.Empty;
        private static string _logName = "FTLog";
        private static string _logFile;
        private static string _debugFile;
        private static string _serverFolder;
        private static string _serverName = "Server";
        private static bool _serverAllErrors;
        private static int _errorCount;
        private static int _consecutiveErrors;

        /// <summary>
        /// The folder given to <see cref="Configure"/>.
        /// </summary>
        public static string LogFolder => _logFolder;

        /// <summary>
        /// Errors logged since the last reset; setting it also resets the consecutive error count.
        /// </summary>
        public static int ErrorCount
        {
            get { return _errorCount; }
            set
            {
                _errorCount = value;
                _consecutiveErrors = 0;
            }
        }

        /// <summary>
        /// True once <see cref="ConsecutiveErrLimit"/> (3) errors were logged one after another. An
        /// <see cref="Information"/> line or setting <see cref="ErrorCount"/> (done at the start of each
        /// run) starts the count again.
        /// </summary>
        public static bool ConsecutiveErrCountReached => _consecutiveErrors >= ConsecutiveErrLimit;

        /// <summary>
        /// Sends the log to &lt;logFolder&gt;\&lt;logName&gt;.log, creating the folder.
        /// </summary>
        public static void Configure(string logFolder, string logName)
        {
            try
            {
                Directory.CreateDirectory(logFolder);
                _logFolder = logFolder;
                _logName = logName;
                _logFile = Path.Combine(logFolder, logName + ".log");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Turns on debug lines, written to &lt;logFolder&gt;\&lt;logName&gt;_Debug.log.
        /// </summary>
        public static void ConfigureDebug(string logFolder)
        {
            try
            {
                Directory.CreateDirectory(logFolder);
                _debugFile = Path.Combine(logFolder, _logName + "_Debug.log");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Sets the server log: &lt;serverFolder&gt;\&lt;productShortName&gt;_Server.log. An empty folder turns
        /// it off. With allErrors every error line goes there too, else only <see cref="ServerError"/>.
        /// </summary>
        public static void ConfigureServerListener(string serverFolder, string productShortName, bool allErrors)
        {
            _serverFolder = string.IsNullOrWhiteSpace(serverFolder) ? null : serverFolder;
            _serverName = string.IsNullOrEmpty(productShortName) ? "Server" : productShortName + "_Server";
            _serverAllErrors = allErrors;
        }

        public static void Error(string message)
        {
            lock (_lock)
            {
                _errorCount++;
                _consecutiveErrors++;
            }
            Write(_logFile, "ERROR", message);
            if (_serverAllErrors)
            {
                Write(ServerFile(_serverFolder), "ERROR", message);
            }
        }

        /// <summary>
        /// An error with the source line it came from (VB's Erl).
        /// </summary>
        public static void Error(string message, int line)
        {
            Error(string.Format(CultureInfo.InvariantCulture, "{0} (line {1})", message, line));
        }

        public static void Information(string message)
        {
            _consecutiveErrors = 0;
            Write(_logFile, "INFO", message);
        }

        /// <summary>
        /// Written only after <see cref="ConfigureDebug"/>.
        /// </summary>
        public static void Debug(string message)
        {
            Write(_debugFile, "DEBUG", message);
        }

        /// <summary>
        /// Writes an error line, marked scheduled or manual, to the server log in serverFolder.
        /// </summary>
        public static void ServerError(string message, string serverFolder, bool scheduled)
        {
            Write(ServerFile(serverFolder), "ERROR", (scheduled ? "[scheduled] " : "[manual] ") + message);
        }

        /// <summary>
        /// Each .log file in folder bigger than maxSize megabytes keeps only the lines of the last
        /// daysCount days (counted from today's date). A maxSize of 0 or less leaves the logs as
        /// they are.
        /// </summary>
        public static void TruncateLogs(string folder, long daysCount, long maxSize)
        {
            if (maxSize <= 0 || string.IsNullOrEmpty(folder))
            {
                return;
            }
            DateTime cutoff = DateTime.Today.AddDays(-daysCount);
            lock (_lock)
            {
                try
                {
                    foreach (string file in Directory.GetFiles(folder, "*.log"))
                    {
                        if (new FileInfo(file).Length <= maxSize * 1024 * 1024)
                        {
                            continue;
                        }
                        // Lines without a date (the rest of a multi-line entry) go with the line above.
                        string[] lines = File.ReadAllLines(file);
                        int first = Array.FindIndex(lines, l => LineDate(l) >= cutoff);
                        File.WriteAllLines(file, first < 0 ? new string[0] : lines.Skip(first));
                    }
                }
                catch
                {
                }
            }
        }

        private static DateTime LineDate(string line)
        {
            DateTime date;
            if (line.Length >= TimeFormat.Length &&
                DateTime.TryParseExact(line.Substring(0, TimeFormat.Length), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                return date;
            }
            return DateTime.MinValue;
        }

        private static string ServerFile(string folder)
        {
            return string.IsNullOrWhiteSpace(folder) ? null : Path.Combine(folder, _serverName + ".log");
        }

        private static void Write(string file, string level, string message)
        {
            if (file == null)
            {
                return;
            }
            lock (_lock)
            {
                try
                {
                    File.AppendAllText(file, DateTime.Now.ToString(TimeFormat, CultureInfo.InvariantCulture) + " " + level + " " + message + Environment.NewLine);
                }
                catch
                {
                }
            }
        }
    }
}
