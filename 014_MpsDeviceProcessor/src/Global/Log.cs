/*
 * Filters log messages by type and writes them according to the mode set in Config. Add drops any
 * message whose type is switched off, stamps the rest with local time, then sends them to the
 * console, a file queue or DbLog according to Config.logMode. File output is asynchronous:
 * SaveToFile only enqueues, and one background task, started when the Log type is first used,
 * drains the queue into the log file. That task reads the folder and file paths once at start, so
 * Config must be loaded before then.
 */
using MpsDeviceProcessor.Database;
using System.Collections.Concurrent;
using System.Runtime.CompilerServices;

namespace MpsDeviceProcessor.Global
{
    public class Log()
    {
        private static readonly ConcurrentQueue<string> logQueue = new ConcurrentQueue<string>();
        /// <summary>
        /// This static initializer runs once, when Log is first used, in every log mode. The
        /// discarded Task keeps running in the background.
        /// </summary>
        private static readonly Task _ = Task.Run(ProcessLogQueue);

        /// <summary>
        /// The compiler fills callerMethod with the calling member's name unless it is passed
        /// explicitly. A type other than the five checked below is never filtered, and a mode other
        /// than the three below writes nothing.
        /// </summary>
        public void Add(LogType type, string message, [CallerMemberName] string callerMethod = "")
        {
            if (type == LogType.success && !Config.logSuccess)
                return;

            if (type == LogType.info && !Config.logInfo)
                return;

            if (type == LogType.warning && !Config.logWarning)
                return;

            if (type == LogType.error && !Config.logError)
                return;

            if (type == LogType.statistic && !Config.logStatistic)
                return;
            

            var logDate = DateTime.Now;
            var logTime = logDate.ToString("yyyy-MM-dd HH:mm:ss");

            if (Config.logMode == LogMode.console)
            {
                SaveToConsole(callerMethod, logTime, type, message);
            }
            else if (Config.logMode == LogMode.file)
            {
                SaveToFile(callerMethod, logTime, type, message);
            }
            else if (Config.logMode == LogMode.database)
            {
                SaveToDatabase(callerMethod, logTime, type, message);
            }
        }

        private void SaveToConsole(string callerMethod, string logTime, LogType type, string message)
        {
            // The console line puts the caller before the type, while the file line puts the type
            // first.
            Console.WriteLine($"{logTime} - [{callerMethod}]: {type} - {message}");
        }

        public void SaveToFile(string callerMethod, string logTime, LogType type, string message)
        {
            string logMessage = $"{logTime} - {type} - [{callerMethod}]: {message}";
            logQueue.Enqueue(logMessage); // Add message to queue
        }

        private static async Task ProcessLogQueue()
        {
            if (!Directory.Exists(Config.logFolderPath))
            {
                Directory.CreateDirectory(Config.logFolderPath);
            }

            if (!File.Exists(Config.logFilePath))
            {
                // File.Create returns an open stream. Disposing it at once releases the handle so
                // AppendAllText can open the file later.
                File.Create(Config.logFilePath).Dispose(); // Create the file
            }

            while (!Config.GlobalCancellationToken.IsCancellationRequested)
            {
                // Drains everything queued before sleeping. A failed append drops that one message
                // and moves on to the next.
                while (logQueue.TryDequeue(out var logMessage))
                {
                    try
                    {
                        File.AppendAllText(Config.logFilePath, logMessage + Environment.NewLine);
                    }
                    catch
                    {
                        // Ignore
                    }
                }

                await Task.Delay(100); // Avoid busy-waiting
            }
        }

        private void SaveToDatabase(string callerMethod, string logTime, LogType type, string message)
        {
            // A new DbLog is created for every database log message.
            var dbLog = new DbLog();
            dbLog.Add(type, message, callerMethod);
        }
    }
}
