/*
 * Holds the settings for the whole process as public static fields, and LoadAppSettings fills them
 * from appsettings.json. That method must run before the database, queue and log code reads them;
 * until then most strings are empty and most numbers are zero. Settings come from JSON sections:
 * partner database, queue reader (SQS or database), database command settings, logging, and one
 * block each for agents, inventory, counters, supplies and printer events. The class also creates
 * the shared SQS client and holds two concurrent collections that several threads can read and
 * write at once.
 */
using Amazon;
using Amazon.SQS;
using Microsoft.Extensions.Configuration;
using MpsDeviceProcessor.Database;
using Newtonsoft.Json;
using System.Collections.Concurrent;
using System.Reflection;

namespace MpsDeviceProcessor.Global
{
    /// <summary>
    /// The primary constructor takes no parameters and every member is static, so an instance
    /// carries no state of its own.
    /// </summary>
    public class Config()
    {
        /// <summary>
        /// Null when the executing assembly has no version; otherwise the full version string, such
        /// as 1.0.0.0.
        /// </summary>
        public static string? version = Assembly.GetExecutingAssembly().GetName().Version?.ToString();

        /// <summary>
        /// The log writer loop in Log checks this token on each pass to decide whether to keep
        /// running.
        /// </summary>
        public static CancellationToken GlobalCancellationToken = new CancellationToken();

        /// <summary>
        /// Host, port and credentials for the partner MySQL server. DbAccess uses them both for
        /// partner databases opened by name and for the cache database.
        /// </summary>
        public static string dbPartnerHost = string.Empty;
        public static string dbPartnerPort = string.Empty;
        public static string dbPartnerUser = string.Empty;
        public static string dbPartnerPass = string.Empty;

        /// <summary>
        /// Starts as database. LoadAppSettings replaces it with the enum parsed from the
        /// QueueReader:Mode string.
        /// </summary>
        public static ReaderMode queueReaderMode = ReaderMode.database;
        public static string sqsReaderAwsAccessKey = string.Empty;
        public static string sqsReaderAwsSecretAccessKey = string.Empty;
        /// <summary>
        /// LoadAppSettings creates this client for the US East 1 region whatever the reader mode.
        /// It is null before loading, or if loading throws before reaching it.
        /// </summary>
        public static IAmazonSQS? sqsReaderSqsClient;
        /// <summary>
        /// One queue URL and one thread count for each message kind. The same six kinds (agent,
        /// inventory, counter, supply, supply volume, printer event) appear in both groups.
        /// </summary>
        public static string sqsReaderAgentUrl = string.Empty;
        public static string sqsReaderInventoryUrl = string.Empty;
        public static string sqsReaderCounterUrl = string.Empty;
        public static string sqsReaderSupplyUrl = string.Empty;
        public static string sqsReaderSupplyVolumeUrl = string.Empty;
        public static string sqsReaderPrinterEventUrl = string.Empty;
        public static int sqsReaderAgentThreads = 0;
        public static int sqsReaderInventoryThreads = 0;
        public static int sqsReaderCounterThreads = 0;
        public static int sqsReaderSupplyThreads = 0;
        public static int sqsReaderSupplyVolumeThreads = 0;
        public static int sqsReaderPrinterEventThreads = 0;
        public static int sqsReaderSecondsToWaitProcess = 0;
        public static int sqsReaderMaxNumberOfMessages = 0;
        public static int sqsReaderSecondsToWaitMessages = 0;

        /// <summary>
        /// Connection settings for the queue database, read by DbAccess.DataConnect.
        /// </summary>
        public static string queueReaderDbHost = string.Empty;
        public static string queueReaderDbPort = string.Empty;
        public static string queueReaderDbName = string.Empty;
        public static string queueReaderDbUser = string.Empty;
        public static string queueReaderDbPass = string.Empty;

        /// <summary>
        /// The initial 30 only lasts until LoadAppSettings reads the CommandTimeout key.
        /// GetValue&lt;int&gt; yields 0 when a key is missing, so a file without that key leaves 0
        /// here.
        /// </summary>
        public static int dbConfigCommandTimeout = 30;
        public static int dbConfigErrorRetries = 0;
        public static int dbConfigErrorSecondsToWait = 0;

        /// <summary>
        /// Exactly one output target is used, chosen in Log.Add: console, file or database. Each of
        /// the five flags below enables one LogType, and all start off.
        /// </summary>
        public static LogMode logMode = LogMode.console;
        public static bool logSuccess = false;
        public static bool logInfo = false;
        public static bool logWarning = false;
        public static bool logError = false;
        public static bool logStatistic = false;
        public static string logFolderName = string.Empty;
        /// <summary>
        /// Filled in LoadAppSettings rather than read from the JSON.
        /// </summary>
        public static string logFolderPath = string.Empty;
        public static string logFileName = string.Empty;
        public static string logFilePath = string.Empty;

        /// <summary>
        /// Each processing block follows the same pattern: an enable switch, a batch size and pause
        /// seconds. Each value stays false or 0 unless the JSON sets it.
        /// </summary>
        public static bool agentEnableProcess = false;
        public static int agentRegistriesToProcess = 0;
        public static int agentSecondsToWaitProcess = 0;

        public static bool inventoryEnableProcess = false;
        public static int inventoryRegistriesToProcess = 0;
        public static int inventorySecondsToWaitProcess = 0;
        public static bool inventoryDistributorPortalProcess = false;

        public static bool counterEnableProcess = false;
        /// <summary>
        /// The Counter section has six enable flags, each read independently, so any combination of
        /// them can be on.
        /// </summary>
        public static bool counterEnableDelayProcess = false;
        public static bool counterEnableReProcess = false;
        public static bool counterEnableDelayReProcess = false;
        public static bool counterEnableClearReProcess = false;
        public static bool counterEnableDelayClearReProcess = false;
        public static int counterRegistriesToProcess = 0;
        public static int counterSecondsToWaitProcess = 0;
        public static int counterSecondsToWaitReProcess = 0;
        public static int counterDaysToKeepReProcess = 0;
        public static int counterMinutesToClearReProcess = 0;
        public static int counterRegistriesToClearReProcess = 0;
        public static int counterBreakCounterPercent = 0;
        public static int counterThreads = 0;
        public static int delayCounterThreads = 0;

        public static bool supplyEnableProcess = false;
        public static bool supplyVolumeEnableProcess = false;
        public static int supplyRegistriesToProcess = 0;
        public static int supplySecondsToWaitProcess = 0;
        public static int supplySecondsToWaitReProcess = 0;
        public static int supplyDaysToKeepReProcess = 0;
        public static int supplyMinutesToClearReProcess = 0;
        public static int supplyRegistriesToClearReProcess = 0;
        public static int supplyThreads = 0;
        public static int supplyVolumeThreads = 0;

        public static bool printerEventEnableProcess = false;
        public static int printerEventRegistriesToProcess = 0;
        public static int printerEventSecondsToWaitProcess = 0;
        public static int printerEventThreads = 0;

        public static int cacheDatabaseTimeInterval = 0;
        public static string cacheDatabaseName = string.Empty;
        /// <summary>
        /// Starts false, and LoadAppSettings never changes it.
        /// </summary>
        public static bool cacheDatabaseLoaded = false;
        /// <summary>
        /// ConcurrentQueue lets several threads enqueue and dequeue without external locking.
        /// </summary>
        public static ConcurrentQueue<string> databaseCache = new ConcurrentQueue<string>();

        /// <summary>
        /// Maps a key made of two ints and a string to a DateTime. ConcurrentDictionary allows
        /// lookups and updates from several threads without external locks.
        /// </summary>
        public static ConcurrentDictionary<(int, int, string), DateTime> counterCache = new ConcurrentDictionary<(int, int, string), DateTime>();

        /// <summary>
        /// Reads appsettings.json and overwrites the fields above in section order. Returns true
        /// only if every read succeeds. Any exception is swallowed and the method returns false;
        /// fields assigned before the failure keep their new values and the rest keep their old
        /// ones. A second call rereads the file and replaces the SQS client.
        /// </summary>
        public static bool LoadAppSettings()
        {
            var returnValue = false;

            try
            {
                // The file is not marked optional, so a missing or malformed appsettings.json
                // throws at Build and the method returns false before any field changes.
                IConfiguration configuration = new ConfigurationBuilder()
                    .AddJsonFile("appsettings.json")
                    .Build();

                // GetValue<string> gives null for a missing key, so each string falls back to
                // empty instead of null.
                dbPartnerHost = configuration.GetValue<string>("DatabasePartner:Host") ?? string.Empty;
                dbPartnerPort = configuration.GetValue<string>("DatabasePartner:Port") ?? string.Empty;
                dbPartnerUser = configuration.GetValue<string>("DatabasePartner:User") ?? string.Empty;
                dbPartnerPass = configuration.GetValue<string>("DatabasePartner:Pass") ?? string.Empty;

                // The enum is converted from its name in the JSON, such as "database". A missing
                // key yields the enum's default value, while an unrecognised name throws and stops
                // loading.
                queueReaderMode = configuration.GetValue<ReaderMode>("QueueReader:Mode");
                sqsReaderAwsAccessKey = configuration.GetValue<string>("QueueReader:AwsAccessKey") ?? string.Empty;
                sqsReaderAwsSecretAccessKey = configuration.GetValue<string>("QueueReader:AwsSecretAccessKey") ?? string.Empty;
                // The client is built from the two keys just read, with the region fixed to US
                // East 1.
                sqsReaderSqsClient = new AmazonSQSClient(sqsReaderAwsAccessKey, sqsReaderAwsSecretAccessKey, RegionEndpoint.USEast1);
                sqsReaderAgentUrl = configuration.GetValue<string>("QueueReader:AgentUrl") ?? string.Empty;
                sqsReaderInventoryUrl = configuration.GetValue<string>("QueueReader:InventoryUrl") ?? string.Empty;
                sqsReaderCounterUrl = configuration.GetValue<string>("QueueReader:CounterUrl") ?? string.Empty;
                sqsReaderSupplyUrl = configuration.GetValue<string>("QueueReader:SupplyUrl") ?? string.Empty;
                sqsReaderSupplyVolumeUrl = configuration.GetValue<string>("QueueReader:SupplyVolumeUrl") ?? string.Empty;
                sqsReaderPrinterEventUrl = configuration.GetValue<string>("QueueReader:PrinterEventUrl") ?? string.Empty;
                // A missing integer key comes back as 0. A non-numeric value throws and aborts the
                // rest of loading, leaving later sections untouched.
                sqsReaderAgentThreads = configuration.GetValue<int>("QueueReader:AgentThreads");
                sqsReaderInventoryThreads = configuration.GetValue<int>("QueueReader:InventoryThreads");
                sqsReaderCounterThreads = configuration.GetValue<int>("QueueReader:CounterThreads");
                sqsReaderSupplyThreads = configuration.GetValue<int>("QueueReader:SupplyThreads");
                sqsReaderSupplyVolumeThreads = configuration.GetValue<int>("QueueReader:SupplyVolumeThreads");
                sqsReaderPrinterEventThreads = configuration.GetValue<int>("QueueReader:PrinterEventThreads");
                sqsReaderSecondsToWaitProcess = configuration.GetValue<int>("QueueReader:SecondsToWaitProcess");
                sqsReaderMaxNumberOfMessages = configuration.GetValue<int>("QueueReader:MaxNumberOfMessages");
                sqsReaderSecondsToWaitMessages = configuration.GetValue<int>("QueueReader:SecondsToWaitMessages");

                queueReaderDbHost = configuration.GetValue<string>("QueueReader:QueueDbHost") ?? string.Empty;
                queueReaderDbPort = configuration.GetValue<string>("QueueReader:QueueDbPort") ?? string.Empty;
                queueReaderDbName = configuration.GetValue<string>("QueueReader:QueueDbName") ?? string.Empty;
                queueReaderDbUser = configuration.GetValue<string>("QueueReader:QueueDbUser") ?? string.Empty;
                queueReaderDbPass = configuration.GetValue<string>("QueueReader:QueueDbPass") ?? string.Empty;

                dbConfigCommandTimeout = configuration.GetValue<int>("DatabaseConfigurations:CommandTimeout");
                dbConfigErrorRetries = configuration.GetValue<int>("DatabaseConfigurations:Retries");
                dbConfigErrorSecondsToWait = configuration.GetValue<int>("DatabaseConfigurations:SecondsToWait");

                logMode = configuration.GetValue<LogMode>("Log:Mode");
                logSuccess = configuration.GetValue<bool>("Log:Success");
                logInfo = configuration.GetValue<bool>("Log:Info");
                logWarning = configuration.GetValue<bool>("Log:Warning");
                logError = configuration.GetValue<bool>("Log:Error");
                logStatistic = configuration.GetValue<bool>("Log:Statistic");
                // The folder sits next to the executing assembly. For example, a binary in /app
                // gives /app/logs, and with the file name below, /app/logs/logs.txt.
                logFolderName = "logs";
                logFolderPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)!, logFolderName);
                logFileName = "logs.txt";
                logFilePath = Path.Combine(logFolderPath, logFileName);

                agentEnableProcess = configuration.GetValue<bool>("Agent:EnableProcess");
                agentRegistriesToProcess = configuration.GetValue<int>("Agent:RegistriesToProcess");
                agentSecondsToWaitProcess = configuration.GetValue<int>("Agent:SecondsToWaitProcess");

                inventoryEnableProcess = configuration.GetValue<bool>("Inventory:EnableProcess");
                inventoryRegistriesToProcess = configuration.GetValue<int>("Inventory:RegistriesToProcess");
                inventorySecondsToWaitProcess = configuration.GetValue<int>("Inventory:SecondsToWaitProcess");
                inventoryDistributorPortalProcess = configuration.GetValue<bool>("Inventory:DistributorPortalProcess");

                counterEnableProcess = configuration.GetValue<bool>("Counter:EnableProcess");
                counterEnableDelayProcess = configuration.GetValue<bool>("Counter:EnableDelayProcess");
                counterEnableReProcess = configuration.GetValue<bool>("Counter:EnableReProcess");
                counterEnableDelayReProcess = configuration.GetValue<bool>("Counter:EnableDelayReProcess");
                counterEnableClearReProcess = configuration.GetValue<bool>("Counter:EnableClearReProcess");
                counterEnableDelayClearReProcess = configuration.GetValue<bool>("Counter:EnableDelayClearReProcess");
                counterRegistriesToProcess = configuration.GetValue<int>("Counter:RegistriesToProcess");
                counterSecondsToWaitProcess = configuration.GetValue<int>("Counter:SecondsToWaitProcess");
                counterSecondsToWaitReProcess = configuration.GetValue<int>("Counter:SecondsToWaitReProcess");
                counterDaysToKeepReProcess = configuration.GetValue<int>("Counter:DaysToKeepReProcess");
                counterMinutesToClearReProcess = configuration.GetValue<int>("Counter:MinutesToClearReProcess");
                counterRegistriesToClearReProcess = configuration.GetValue<int>("Counter:RegistriesToClearReProcess");
                counterBreakCounterPercent = configuration.GetValue<int>("Counter:BreakCounterPercent");
                counterThreads = configuration.GetValue<int>("Counter:Threads");
                delayCounterThreads = configuration.GetValue<int>("Counter:DelayThreads");

                supplyEnableProcess = configuration.GetValue<bool>("Supply:EnableProcess");
                supplyVolumeEnableProcess = configuration.GetValue<bool>("Supply:VolumeEnableProcess");
                supplyRegistriesToProcess = configuration.GetValue<int>("Supply:RegistriesToProcess");
                supplySecondsToWaitProcess = configuration.GetValue<int>("Supply:SecondsToWaitProcess");
                supplySecondsToWaitReProcess = configuration.GetValue<int>("Supply:SecondsToWaitReProcess");
                supplyDaysToKeepReProcess = configuration.GetValue<int>("Supply:DaysToKeepReProcess");
                supplyMinutesToClearReProcess = configuration.GetValue<int>("Supply:MinutesToClearReProcess");
                supplyRegistriesToClearReProcess = configuration.GetValue<int>("Supply:RegistriesToClearReProcess");
                supplyThreads = configuration.GetValue<int>("Supply:Threads");
                supplyVolumeThreads = configuration.GetValue<int>("Supply:VolumeThreads");

                printerEventEnableProcess = configuration.GetValue<bool>("PrinterEvent:EnableProcess");
                printerEventRegistriesToProcess = configuration.GetValue<int>("PrinterEvent:RegistriesToProcess");
                printerEventSecondsToWaitProcess = configuration.GetValue<int>("PrinterEvent:SecondsToWaitProcess");
                printerEventThreads = configuration.GetValue<int>("PrinterEvent:Threads");

                // The cache database name is stored as written here; DbAccess.CacheDatabaseConnect
                // lowercases it when connecting.
                cacheDatabaseTimeInterval = configuration.GetValue<int>("DatabaseCache:CacheDatabaseTimeInterval");
                cacheDatabaseName = configuration.GetValue<string>("DatabaseCache:CacheDatabaseName") ?? string.Empty;

                // Reached only if every read above completed without throwing.
                returnValue = true;
            }
            catch
            {
            }
            
            return returnValue;
        }
    }
}
