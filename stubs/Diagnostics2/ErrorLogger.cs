// Stand-in for the maker's logging library (Diagnostics2): writes the run's log file where Initialize points.
namespace Diagnostics2
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Threading;

    /// <summary>
    /// The one logger of a run. Initialize opens the run's log file and writes the configuration
    /// as its header; every Write call appends one timestamped line. Lines written before
    /// Initialize (or after DisposeLoggingService) are dropped.
    /// </summary>
    public sealed class ErrorLogger
    {
        static readonly ErrorLogger _logger = new ErrorLogger();
        static readonly object _sync = new object();
        static readonly List<Action> _onStart = new List<Action>();
        static StreamWriter _writer;
        static SynchronizationContext _uiContext;

        ErrorLogger() { }

        /// <summary>When true (Manager sets it from its general settings), the actions handed to Trace run; otherwise they are skipped.</summary>
        public static bool VerboseLoggingEnabled { get; set; }

        /// <summary>
        /// Opens a new log file in the folder, named after the task type and the start time, and
        /// writes the configuration entries as its header.
        /// </summary>
        public static void Initialize(string logFolderPath, string taskType, IDictionary<string, string> configuration)
        {
            List<Action> pending;
            lock (_sync)
            {
                CloseWriter();
                Directory.CreateDirectory(logFolderPath);
                var path = Path.Combine(logFolderPath, $"{taskType}_{DateTime.Now:yyyyMMdd_HHmmss_fff}.log");
                var stream = new FileStream(path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                _writer = new StreamWriter(stream) { AutoFlush = true };
                _uiContext = SynchronizationContext.Current;

                _writer.WriteLine($"Task: {taskType}");
                _writer.WriteLine($"Started: {DateTime.Now:yyyy-MM-dd HH:mm:ss}");
                if (configuration != null)
                {
                    foreach (var entry in configuration)
                        _writer.WriteLine($"{entry.Key}: {entry.Value}");
                }
                _writer.WriteLine(new string('-', 60));

                pending = new List<Action>(_onStart);
                _onStart.Clear();
            }
            foreach (var action in pending)
                Try(action);
        }

        /// <summary>Flushes and closes the log file.</summary>
        public static void DisposeLoggingService()
        {
            lock (_sync)
            {
                CloseWriter();
            }
        }

        static void CloseWriter()
        {
            if (_writer == null)
                return;
            _writer.Flush();
            _writer.Dispose();
            _writer = null;
        }

        // The names under which callers reach the one logger.
        public static ErrorLogger GetInstance() => _logger;
        public static ErrorLogger Instance() => _logger;
        public static ErrorLogger GetLogger() => _logger;
        public static ErrorLogger CreateLogger() => _logger;
        public static ErrorLogger CreateHandler() => _logger;
        public static ErrorLogger CreateInstance() => _logger;
        public static ErrorLogger ConfiguredLogger() => _logger;
        public static ErrorLogger DiagnosticsC() => _logger;
        public static ErrorLogger GetCurrentSession() => _logger;
        public static ErrorLogger GetLog() => _logger;
        public static ErrorLogger Create() => _logger;

        public void WriteError(Guid jobId, string className, string methodName, params string[] messages)
            => Write("ERROR", jobId, className, methodName, messages);

        public void WriteWarning(Guid jobId, string className, string methodName, params string[] messages)
            => Write("WARNING", jobId, className, methodName, messages);

        public void WriteLine(Guid jobId, string className, string methodName, params string[] messages)
            => Write("INFO", jobId, className, methodName, messages);

        static void Write(string level, Guid jobId, string className, string methodName, string[] messages)
        {
            var text = messages == null ? string.Empty : string.Join(" | ", messages);
            var line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}\t{level}\t{jobId:D}\t{className}\t{methodName}\t{text}";
            lock (_sync)
            {
                _writer?.WriteLine(line);
            }
        }

        /// <summary>Runs the action; an exception it throws is logged, not passed on.</summary>
        public static void Try(Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex)
            {
                _logger.WriteError(Guid.Empty, nameof(ErrorLogger), nameof(Try), ex.Message);
            }
        }

        /// <summary>Runs the action as Try does.</summary>
        public static void Execute(Action action) => Try(action);

        /// <summary>Runs the action only when verbose logging is on.</summary>
        public static void Trace(Action action)
        {
            if (VerboseLoggingEnabled)
                Try(action);
        }

        /// <summary>Runs the action once the log is open: now if it is, else when Initialize opens it.</summary>
        public static void InvokeOnStart(Action action)
        {
            lock (_sync)
            {
                if (_writer == null)
                {
                    _onStart.Add(action);
                    return;
                }
            }
            Try(action);
        }

        /// <summary>
        /// Runs the action on the thread that called Initialize when that thread had a
        /// synchronization context (the UI thread); otherwise runs it here.
        /// </summary>
        public static void RunOnUiThread(Action action)
        {
            var context = _uiContext;
            if (context == null || context == SynchronizationContext.Current)
                Try(action);
            else
                context.Post(_ => Try(action), null);
        }
    }

    /// <summary>Logs an exception caught by the caller: ex.Trace().</summary>
    public static class ExceptionLogging
    {
        public static void Trace(this Exception ex)
        {
            var site = ex.TargetSite;
            ErrorLogger.GetLogger().WriteError(Guid.Empty, site?.DeclaringType?.Name, site?.Name, ex.Message);
        }
    }
}
