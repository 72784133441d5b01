/*
 * Background service that loads settings and fills a shared database cache. It then runs
 * long-lived loops that take agent, inventory, counter, supply, supply-by-volume and printer-event
 * records, either from database queues or from SQS messages, and hand each batch to the matching
 * Srv service. ExecuteAsync stores the host's cancellation token in Config before anything else,
 * because every loop reads it from there. The readers start only after the cache manager reports
 * at least one loaded database. Each starter checks its Config enable flag and launches a fixed or
 * configured number of tasks, numbered from 1, each owning its own service and data-access
 * objects. Most loops catch and log errors per pass and keep going until the token is cancelled.
 */
using Amazon.SQS.Model;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using MpsDeviceProcessor.Services;
using System.Diagnostics;

namespace MpsDeviceProcessor
{
    /// <summary>
    /// Hosted through BackgroundService, so the host calls ExecuteAsync once at startup and signals
    /// the token passed to it when the application stops.
    /// </summary>
    public class Worker : BackgroundService
    {
        /// <summary>
        /// One Log instance is shared by the main flow and by every reader task started from this
        /// class, so all their messages go through the same object from many threads at once.
        /// </summary>
        private readonly Log log = new ();
        /// <summary>
        /// Kept so the service can end the whole host process when settings fail to load, the
        /// reader mode is unknown or startup throws.
        /// </summary>
        private readonly IHostApplicationLifetime hostApplicationLifetime;

        /// <summary>
        /// Rejects a null lifetime at construction with ArgumentNullException, so the later
        /// StopApplication calls can rely on the field being set.
        /// </summary>
        public Worker(IHostApplicationLifetime _hostApplicationLifetime)
        {
            hostApplicationLifetime = _hostApplicationLifetime ?? throw new ArgumentNullException(nameof(_hostApplicationLifetime));
        }

        /// <summary>
        /// Runs startup in a fixed order: publish the token, load settings, wait for the database
        /// cache, then start every reader for the chosen mode and wait on them. Any exception that
        /// escapes this sequence is swallowed by the outer catch, which stops the host instead of
        /// letting the task fault.
        /// </summary>
        protected override async Task ExecuteAsync(CancellationToken cancellationToken)
        {
            try
            {
                // Must come first: every loop in this class, including the cache manager, tests
                // Config.GlobalCancellationToken and passes it to Task.Delay, so starting a reader
                // before this assignment would leave it on the default token, which is never
                // cancelled.
                Config.GlobalCancellationToken = cancellationToken;

                // All enable flags, thread counts, batch sizes and wait intervals read below come
                // from Config, so nothing may start if loading fails; the host is stopped and
                // ExecuteAsync returns at once.
                if (!Config.LoadAppSettings())
                {
                    log.Add(LogType.error, "Erro ao tentar carregar o cache principal", nameof(ExecuteAsync));
                    log.Add(LogType.error, "Serviço finalizado", nameof(ExecuteAsync));
                    hostApplicationLifetime.StopApplication();
                    return;
                }

                // This flag is only reported here; this class does not read it again, so its
                // effect lies in whatever code consults Config.inventoryDistributorPortalProcess.
                if (Config.inventoryDistributorPortalProcess)
                    log.Add(LogType.info, "Processamento de inventário para o portal do distribuidor: habilitado", nameof(ExecuteAsync));
                else
                    log.Add(LogType.info, "Processamento de inventário para o portal do distribuidor: desabilitado", nameof(ExecuteAsync));

                // Awaited before any reader starts, so Config.databaseCache already holds at least
                // one entry when the first batch is processed; if the token is cancelled while
                // waiting, Task.Delay throws and control goes to the catch below.
                await DatabaseCacheStarter();

                if (Config.queueReaderMode == ReaderMode.database) // Leitura da origem database
                {
                    log.Add(LogType.info, "Modo de leitura selecionado: database", nameof(ExecuteAsync));

                    // Each starter starts running as soon as it is called while the list is built;
                    // a starter whose enable flag is off logs and returns a completed task, so a
                    // disabled kind adds nothing to the wait.
                    List<Task> tasks = new List<Task>
                        {
                            AgentDbStarter()
                            ,InventoryDbStarter()
                            ,CounterDbStarter()
                            ,CounterDbReprocessStarter()
                            ,CounterDbClearReprocessStarter()
                            ,DelayCounterDbStarter()
                            ,DelayCounterDbReprocessStarter()
                            ,DelayCounterDbClearReprocessStarter()
                            ,SupplyDbStarter()                            
                            ,SupplyVolumeDbStarter()
                            ,PrinterEventDbStarter()
                        };

                    // Keeps ExecuteAsync pending for as long as any database starter is still
                    // awaiting its manager loops, which run until cancellation.
                    await Task.WhenAll(tasks);
                } // leitura database
                else if (Config.queueReaderMode == ReaderMode.SQS) // Leitura da origem SQS
                {
                    log.Add(LogType.info, "Modo de leitura selecionado: SQS", nameof(ExecuteAsync));

                    // The SQS mode runs six kinds of reader, against eleven in the database mode:
                    // SQS has no reprocess, delayed-counter or clean-up loops.
                    List<Task> tasks = new List<Task>
                        {
                             AgentSqsStarter()
                            ,InventorySqsStarter()
                            ,CounterSqsStarter()
                            ,SupplySqsStarter()
                            ,SupplyVolumeSqsStarter()
                            ,PrinterEventSqsStarter()
                        };

                    // Returns once every SQS starter's own task has completed.
                    await Task.WhenAll(tasks);
                } // leitura SQS
                else
                {
                    // Reached when the loaded reader mode is neither database nor SQS; the host is
                    // stopped and nothing else follows in the method, so no reader is started.
                    log.Add(LogType.error, "Modo de leitura inválido", nameof(ExecuteAsync));
                    log.Add(LogType.error, "Serviço finalizado", nameof(ExecuteAsync));
                    hostApplicationLifetime.StopApplication();
                }
            }
            catch
            {
                // Catches anything thrown during startup, for example the cancellation raised by
                // Task.Delay while waiting for the database cache, and turns it into a host
                // shutdown without logging the exception.
                hostApplicationLifetime.StopApplication();
            }
        } // ExecuteAsync

        #region DatabaseCache

        /// <summary>
        /// Starts the cache refresh loop in the background and returns only once that loop has
        /// loaded a non-empty cache. It polls every 100 ms, so a cache that never loads holds
        /// startup here until the token is cancelled.
        /// </summary>
        private async Task DatabaseCacheStarter()
        {
            // Not awaited, because the manager loops until cancellation; awaiting it would never
            // return and the readers would never start.
            Task.Run(DatabaseCacheManager);

            // Polls the flag set by DatabaseCacheManager; with cancellation this Task.Delay
            // throws, which ends the wait and propagates to ExecuteAsync.
            while (!Config.cacheDatabaseLoaded)
                await Task.Delay(TimeSpan.FromMilliseconds(100), Config.GlobalCancellationToken);
        } // DatabaseCacheStarter

        /// <summary>
        /// Reloads the full database list into the shared Config.databaseCache on a fixed interval
        /// until cancellation. The readers use this cache while it is being replaced.
        /// </summary>
        private async Task DatabaseCacheManager()
        {
            // A single DbCache is reused for every refresh in this loop.
            DbCache dbCache = new DbCache();

            while (!Config.GlobalCancellationToken.IsCancellationRequested)
            {
                // Replaces the whole list reference in Config on each pass, so a new list becomes
                // visible to other threads as one assignment, not by growing the old list in
                // place.
                Config.databaseCache = dbCache.GetAllDatabases();

                // The flag is raised only by a non-empty result, and this loop never sets it back
                // to false, so a later empty refresh does not block anything already started.
                if (Config.databaseCache.Count > 0)
                    Config.cacheDatabaseLoaded = true;

                // The interval is in minutes, for example cacheDatabaseTimeInterval = 10 gives a
                // refresh every 10 minutes; cancellation makes this delay throw, which ends the
                // loop and the background task.
                await Task.Delay(TimeSpan.FromMinutes(Config.cacheDatabaseTimeInterval), Config.GlobalCancellationToken);
            }
        } // DatabaseCacheManager

        #endregion DatabaseCache

        #region SQS Reader

        #region Agent

        /// <summary>
        /// Starts sqsReaderAgentThreads agent readers and waits on all of them, or logs and returns
        /// at once when agent processing is disabled.
        /// </summary>
        private async Task AgentSqsStarter()
        {
            if (!Config.agentEnableProcess)
            {
                log.Add(LogType.info, "Processamento de agentes desabilitado", nameof(AgentSqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // A thread count of 0 or less starts no readers, and the WhenAll below completes
            // immediately on the empty list.
            for (int index = 0; index < Config.sqsReaderAgentThreads; index++)
            {
                // Copies the number per iteration because a lambda in a for loop captures the
                // single loop variable; reading index + 1 inside the lambda could give every
                // reader the value reached after the loop, such as 4 for three readers.
                int thread = index + 1;
                // Task.Run moves each reader onto the thread pool, and the returned tasks are
                // collected for the WhenAll below.
                tasks.Add(Task.Run(() => AgentSqsProcessor(thread)));
            }

            // Completes only when every agent reader has left its loop, which happens on
            // cancellation or after an error outside the per-batch handling.
            await Task.WhenAll(tasks);
        } // AgentSqsStarter

        /// <summary>
        /// One SQS agent reader: read a batch, deserialize it, process it, delete the messages, log
        /// the timing, and repeat until cancellation. The thread number only labels log lines.
        /// </summary>
        private async Task AgentSqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"AgentThread: {thread:D2} iniciada", nameof(AgentSqsProcessor));

                // Each reader has its own SrvAgent, so no service instance is shared between
                // reader tasks.
                SrvAgent srvAgent = new ();

                // Cancellation is checked once per pass, so a batch already being processed runs
                // to the end before the loop stops.
                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Reads through the service; the queue details and batch size are inside
                        // SrvAgent.
                        List<Message> messageList = await srvAgent.ReadSqsMessages();
                        // A null or empty read is treated as an idle queue: wait
                        // sqsReaderSecondsToWaitMessages seconds, for example 5, and read again
                        // without processing or deleting anything.
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            // If cancellation comes during this wait, Task.Delay throws; the inner
                            // catch logs it and the loop condition then ends the reader.
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        // Timing starts after the read, so the logged seconds cover
                        // deserialization, processing and deletion but not the wait for messages.
                        Stopwatch stopwatch = Stopwatch.StartNew();
                        // The result may hold fewer items than messages read; the log below
                        // reports this count, not the number of messages.
                        List<Agent> agentList = await srvAgent.DeserializeSqsMessages(messageList);

                        // An empty deserialized list skips processing, but the flow still reaches
                        // the delete, so messages that yielded no agents are removed anyway.
                        if (agentList.Count > 0)
                            srvAgent.Process(agentList);

                        // Deletion comes after processing; if Process or deserialization throws,
                        // control jumps to the catch and this batch's messages are not deleted in
                        // this pass.
                        await srvAgent.DeleteSqsMessages(messageList);

                        stopwatch.Stop();
                        // ElapsedMilliseconds / 1000 is integer division, so 1999 ms is logged as
                        // 1 seg and anything under a second as 0.
                        log.Add(LogType.statistic, $"AgentThread: {thread:D2} processou {agentList.Count} agentes em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(AgentSqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        // Catches failures of a single pass, including the cancellation thrown by
                        // Task.Delay, logs them with the thread number, and lets the while loop
                        // decide whether to continue.
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(AgentSqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached only if something outside the per-pass try throws, such as creating
                // SrvAgent; the reader then ends.
                log.Add(LogType.error, ex.Message, nameof(AgentSqsProcessor));
            }
        } // AgentSqsProcessor

        #endregion Agent

        #region Inventory

        /// <summary>
        /// Entry point for the SQS inventory readers, gated by inventoryEnableProcess and sized by
        /// sqsReaderInventoryThreads.
        /// </summary>
        private async Task InventorySqsStarter()
        {
            if (!Config.inventoryEnableProcess)
            {
                log.Add(LogType.info, "Processamento de inventário desabilitado", nameof(InventorySqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // Each iteration copies its own 1-based number into thread before the lambda captures
            // it, as in the agent starter.
            for (int index = 0; index < Config.sqsReaderInventoryThreads; index++)
            {
                int thread = index + 1;
                _ = Task.Run(() => InventorySqsProcessor(thread));
            }

            await Task.WhenAll(tasks);
        } // InventorySqsStarter

        /// <summary>
        /// SQS inventory reader with the same read, deserialize, process, delete and log cycle as
        /// the agent reader, using its own SrvInventory.
        /// </summary>
        private async Task InventorySqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"InventoryThread: {thread:D2} iniciada", nameof(InventorySqsProcessor));

                SrvInventory srvInventory = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // A null or empty list sends the reader into the
                        // sqsReaderSecondsToWaitMessages wait before the next read.
                        List<Message> messageList = await srvInventory.ReadSqsMessages();
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        List<Inventory> inventoryList = await srvInventory.DeserializeSqsMessages(messageList);

                        // Process takes only the list here; an empty list skips it but still
                        // reaches the delete.
                        if (inventoryList.Count > 0)
                            srvInventory.Process(inventoryList);

                        // Placed after Process, so a processing exception leaves these messages
                        // undeleted by this pass.
                        await srvInventory.DeleteSqsMessages(messageList);

                        stopwatch.Stop();
                        // Logs the number of deserialized items with whole seconds from integer
                        // division, for example 2500 ms shows as 2.
                        log.Add(LogType.statistic, $"InventoryThread: {thread:D2} processou {inventoryList.Count} equipamentos em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(InventorySqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(InventorySqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(InventorySqsProcessor));
            }
        } // InventorySqsProcessor

        #endregion Inventory

        #region Counter

        /// <summary>
        /// Entry point for the SQS counter readers, gated by counterEnableProcess and sized by
        /// sqsReaderCounterThreads.
        /// </summary>
        private async Task CounterSqsStarter()
        {
            if (!Config.counterEnableProcess)
            {
                log.Add(LogType.info, "Processamento de contadores desabilitado", nameof(CounterSqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // A count of 0 starts no counter readers.
            for (int index = 0; index < Config.sqsReaderCounterThreads; index++)
            {
                int thread = index + 1;
                _ = Task.Run(() => CounterSqsProcessor(thread));
            }

            await Task.WhenAll(tasks);
        } // CounterSqsStarter

        /// <summary>
        /// SQS counter reader that follows the same cycle as the other SQS readers, using its own
        /// SrvCounter.
        /// </summary>
        private async Task CounterSqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"CounterThread: {thread:D2} iniciada", nameof(CounterSqsProcessor));

                SrvCounter srvCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // An empty or null read goes to the idle wait, so a quiet queue costs one
                        // read per wait interval.
                        List<Message> messageList = await srvCounter.ReadSqsMessages();
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        List<Counter> counterList = await srvCounter.DeserializeSqsMessages(messageList);

                        if (counterList.Count > 0)
                            srvCounter.Process(counterList, false);

                        // Runs even when deserialization produced no counters, so unreadable
                        // messages are still removed.
                        await srvCounter.DeleteSqsMessages(messageList);

                        stopwatch.Stop();
                        // The count is of deserialized counters, and the seconds come from integer
                        // division.
                        log.Add(LogType.statistic, $"CounterThread: {thread:D2} processou {counterList.Count} contadores em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(CounterSqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(CounterSqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(CounterSqsProcessor));
            }
        } // CounterSqsProcessor

        #endregion Counter

        #region Supply

        /// <summary>
        /// Entry point for the SQS supply readers, gated by supplyEnableProcess and sized by
        /// sqsReaderSupplyThreads.
        /// </summary>
        private async Task SupplySqsStarter()
        {
            if (!Config.supplyEnableProcess)
            {
                log.Add(LogType.info, "Processamento de suprimentos desabilitado", nameof(SupplySqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // Thread numbers run from 1 to sqsReaderSupplyThreads, and each reader receives its
            // own copy.
            for (int index = 0; index < Config.sqsReaderSupplyThreads; index++)
            {
                int thread = index + 1;
                _ = Task.Run(() => SupplySqsProcessor(thread));
            }

            await Task.WhenAll(tasks);
        } // SupplySqsStarter

        /// <summary>
        /// SQS supply reader: reads with no argument and processes with false, which sets it apart
        /// from the supply-by-volume reader built on the same SrvSupply type.
        /// </summary>
        private async Task SupplySqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"SupplyThread: {thread:D2} iniciada", nameof(SupplySqsProcessor));

                SrvSupply srvSupply = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Calls ReadSqsMessages without the flag that SupplyVolumeSqsProcessor
                        // passes, so the two readers' reads are kept apart by that argument.
                        List<Message> messageList = await srvSupply.ReadSqsMessages();
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        List<Supply> supplyList = await srvSupply.DeserializeSqsMessages(messageList);

                        // The false argument matches SupplyDbManager; the volume paths pass true.
                        if (supplyList.Count > 0)
                            srvSupply.Process(supplyList, false);

                        // Deletes without the volume flag, matching the read above; these two
                        // calls must stay in step so the delete acts on the same source as the
                        // read.
                        await srvSupply.DeleteSqsMessages(messageList);

                        stopwatch.Stop();
                        // Reports the deserialized supply count and whole seconds.
                        log.Add(LogType.statistic, $"SupplyThread: {thread:D2} processou {supplyList.Count} contadores em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(SupplySqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(SupplySqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(SupplySqsProcessor));
            }
        } // SupplySqsProcessor

        #endregion Supply

        #region SupplyVolume

        /// <summary>
        /// Entry point for the SQS supply-by-volume readers, gated by supplyVolumeEnableProcess and
        /// sized by sqsReaderSupplyVolumeThreads.
        /// </summary>
        private async Task SupplyVolumeSqsStarter()
        {
            if (!Config.supplyVolumeEnableProcess)
            {
                log.Add(LogType.info, "Processamento de suprimentos por volume desabilitado", nameof(SupplyVolumeSqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // Each reader is labelled 1 to N in its log lines through its own copied number.
            for (int index = 0; index < Config.sqsReaderSupplyVolumeThreads; index++)
            {
                int thread = index + 1;
                _ = Task.Run(() => SupplyVolumeSqsProcessor(thread));
            }

            await Task.WhenAll(tasks);
        } // SupplyVolumeSqsStarter

        /// <summary>
        /// Same cycle as SupplySqsProcessor, but it passes true to the read, to Process and to the
        /// delete. Changing one of these three without the others would mix the volume and
        /// non-volume flows.
        /// </summary>
        private async Task SupplyVolumeSqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"SupplyVolumeThread: {thread:D2} iniciada", nameof(SupplyVolumeSqsProcessor));

                // A separate SrvSupply instance from any used by the plain supply readers, created
                // once per reader.
                SrvSupply srvSupply = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // The true argument is what makes this reader read volume messages instead
                        // of plain supply messages.
                        List<Message> messageList = await srvSupply.ReadSqsMessages(true);
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        List<Supply> supplyList = await srvSupply.DeserializeSqsMessages(messageList);

                        // Processes with true, the same value SupplyVolumeDbManager uses for
                        // database-sourced volume records.
                        if (supplyList.Count > 0)
                            srvSupply.Process(supplyList, true);

                        // The true flag here must match the read above, so the delete acts on the
                        // same source the messages came from.
                        await srvSupply.DeleteSqsMessages(messageList, true);

                        stopwatch.Stop();
                        // Logs the deserialized count with whole seconds, for example 999 ms shows
                        // as 0.
                        log.Add(LogType.statistic, $"SupplyVolumeThread: {thread:D2} processou {supplyList.Count} suprimentos por volume em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(SupplyVolumeSqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(SupplyVolumeSqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(SupplyVolumeSqsProcessor));
            }
        } // SupplyVolumeSqsProcessor

        #endregion SupplyVolume

        #region PrinterEvent

        /// <summary>
        /// Entry point for the SQS printer-event readers, gated by printerEventEnableProcess and
        /// sized by sqsReaderPrinterEventThreads.
        /// </summary>
        private async Task PrinterEventSqsStarter()
        {
            if (!Config.printerEventEnableProcess)
            {
                log.Add(LogType.info, "Processamento de eventos desabilitado", nameof(PrinterEventSqsStarter));
                return;
            }

            List<Task> tasks = new List<Task>();
            // A non-positive count starts no printer-event readers.
            for (int index = 0; index < Config.sqsReaderPrinterEventThreads; index++)
            {
                int thread = index + 1;
                _ = Task.Run(() => PrinterEventSqsProcessor(thread));
            }

            await Task.WhenAll(tasks);
        } // PrinterEventSqsStarter

        /// <summary>
        /// SQS printer-event reader with the same read, deserialize, process, delete and log cycle,
        /// using its own SrvPrinterEvent.
        /// </summary>
        private async Task PrinterEventSqsProcessor(int thread)
        {
            try
            {
                log.Add(LogType.info, $"PrinterEventThread: {thread:D2} iniciada", nameof(PrinterEventSqsProcessor));

                SrvPrinterEvent srvPrinterEvent = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // A null or empty result leads to the idle wait before the next read.
                        List<Message> messageList = await srvPrinterEvent.ReadSqsMessages();
                        if ((messageList == null) || (messageList.Count == 0))
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.sqsReaderSecondsToWaitMessages), Config.GlobalCancellationToken);
                            continue;
                        }

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        List<PrinterEvent> printerEventList = await srvPrinterEvent.DeserializeSqsMessages(messageList);

                        // Process takes only the list; an empty deserialized list skips it but the
                        // messages are still deleted.
                        if (printerEventList.Count > 0)
                            srvPrinterEvent.Process(printerEventList);

                        // Placed after Process, so a processing exception leaves these messages
                        // undeleted by this pass.
                        await srvPrinterEvent.DeleteSqsMessages(messageList);

                        stopwatch.Stop();
                        // Logs the deserialized event count with integer-division seconds.
                        log.Add(LogType.statistic, $"PrinterEventThread: {thread:D2} processou {printerEventList.Count} eventos em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(PrinterEventSqsProcessor));
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, $"Erro interno na thread {thread}: {ex.Message}", nameof(PrinterEventSqsProcessor));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(PrinterEventSqsProcessor));
            }
        } // PrinterEventSqsProcessor

        #endregion PrinterEvent

        #endregion SQS Reader

        #region Database Reader

        #region Agent

        /// <summary>
        /// Starts exactly one agent database manager when agent processing is enabled, otherwise
        /// logs and returns.
        /// </summary>
        private async Task AgentDbStarter()
        {
            if (Config.agentEnableProcess)
            {
                log.Add(LogType.info, "Processamento de agentes iniciado", nameof(AgentDbStarter));

                List<Task> tasks = new List<Task>();
                // The bound is fixed at 1, so there is a single agent manager numbered 1
                // regardless of configuration.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => AgentDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de agentes desabilitado", nameof(AgentDbStarter));

                return;
            }
        } // AgentDbStarter

        /// <summary>
        /// Polls the agent database queue in batches of agentRegistriesToProcess, lower-cases each
        /// partner and processes the batch; it sleeps only when the queue is empty.
        /// </summary>
        private async Task AgentDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(AgentDbManager));

                SrvAgent srvAgent = new ();
                // Data access and processing objects live for the whole loop and are used only by
                // this task.
                DbAgent dbAgent = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Takes no thread number, unlike the counter and supply queries, and
                        // receives only the batch size.
                        List<Agent> agentList = dbAgent.GetQueueList(Config.agentRegistriesToProcess);

                        // The <= 0 test behaves like == 0 for a list count; an empty queue waits
                        // agentSecondsToWaitProcess seconds, while a full batch loops again at
                        // once with no pause.
                        if (agentList.Count <= 0)
                        {
                            await Task.Delay(TimeSpan.FromSeconds(Config.agentSecondsToWaitProcess), Config.GlobalCancellationToken);
                            continue;
                        }
                        else
                        {
                            // Lower-cases partner on every record before processing; a record with
                            // a null partner throws here, and the catch below skips the whole
                            // batch.
                            agentList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // The returned count is used only to decide whether to log; a zero
                            // result leaves nothing in the log even though the batch was fetched.
                            int result = srvAgent.Process(agentList);

                            stopwatch.Stop();

                            // Only results above zero are logged, and the message reports the
                            // fetched batch size, not the returned count.
                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {agentList.Count} agentes processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(AgentDbManager));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logs the failure and continues with the next pass; cancellation thrown
                        // from the wait also lands here before the loop condition ends the
                        // manager.
                        log.Add(LogType.error, ex.Message, nameof(AgentDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(AgentDbManager));
            }
        } // AgentDbManager

        #endregion Agent

        #region Inventory

        /// <summary>
        /// Starts exactly one inventory database manager when inventory processing is enabled.
        /// </summary>
        private async Task InventoryDbStarter()
        {
            if (Config.inventoryEnableProcess)
            {
                log.Add(LogType.info, "Processamento de inventário iniciado", nameof(InventoryDbStarter));

                List<Task> tasks = new List<Task>();
                // Fixed at a single manager numbered 1.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => InventoryDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de inventário desabilitado", nameof(InventoryDbStarter));

                return;
            }
        } // InventoryDbStarter

        /// <summary>
        /// Polls the inventory database queue, lower-cases each partner and processes the batch,
        /// waiting inventorySecondsToWaitProcess seconds when the queue is empty.
        /// </summary>
        private async Task InventoryDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(InventoryDbManager));

                SrvInventory srvInventory = new ();
                DbInventory dbInventory = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    // The query takes no batch size or thread number, so the batch size is decided
                    // entirely inside DbInventory.
                    List<Inventory> inventoryList = dbInventory.GetQueueInventoryList();

                    // This loop has no try of its own; any exception here, including a null
                    // partner or the cancellation from the wait, goes to the outer catch and ends
                    // this manager after logging.
                    if (inventoryList.Count > 0)
                    {
                        inventoryList.ForEach(x =>
                        {
                            x.partner = x.partner.ToLower();
                        });

                        Stopwatch stopwatch = Stopwatch.StartNew();
                        // The result only gates the statistics log line below.
                        int result = srvInventory.Process(inventoryList);

                        stopwatch.Stop();

                        // Logs the fetched record count when Process reports more than zero.
                        if (result > 0)
                            log.Add(LogType.statistic, $"Thread: {thread}: {inventoryList.Count} equipamentos processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(InventoryDbManager));
                    }
                    else
                        await Task.Delay(TimeSpan.FromSeconds(Config.inventorySecondsToWaitProcess), Config.GlobalCancellationToken);
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(InventoryDbManager));
            }
        } // InventoryDbManager

        #endregion Inventory

        #region Counter

        /// <summary>
        /// Starts counterThreads counter managers, each passing its own 1-based number to the queue
        /// query.
        /// </summary>
        private async Task CounterDbStarter()
        {
            if (Config.counterEnableProcess)
            {
                log.Add(LogType.info, "Processamento de contadores iniciado", nameof(CounterDbStarter));

                List<Task> tasks = new List<Task>();
                // With counterThreads = 3 the managers are numbered 1, 2 and 3; 0 starts none.
                for (int index = 0; index < Config.counterThreads; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => CounterDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de contadores desabilitado", nameof(CounterDbStarter));

                return;
            }
        } // CounterDbStarter

        /// <summary>
        /// Polls the counter queue for this thread's number in batches of
        /// counterRegistriesToProcess and processes each batch with the non-delay flag.
        /// </summary>
        private async Task CounterDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(CounterDbManager));

                SrvCounter srvCounter = new ();
                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Passes this manager's own number, the batch size and false;
                        // CounterDbReprocessManager makes the same call with 0 and true.
                        List<Counter> counterList = dbCounter.GetQueueCounterList(thread, Config.counterRegistriesToProcess, false);

                        if (counterList.Count > 0)
                        {

                            // Partners are lower-cased in place before processing; a null partner
                            // throws and the whole batch is skipped by the catch.
                            counterList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // Processed with false, the non-delay mode shared with the SQS counter
                            // reader.
                            int result = srvCounter.Process(counterList, false);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {counterList.Count} contadores processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(CounterDbManager));
                        }
                        else
                            await Task.Delay(TimeSpan.FromSeconds(Config.counterSecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Per-pass errors are logged and the loop goes on until cancellation.
                        log.Add(LogType.error, ex.Message, nameof(CounterDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(CounterDbManager));
            }
        } // CounterDbManager

        /// <summary>
        /// Starts a single counter reprocess manager when counterEnableReProcess is set.
        /// </summary>
        private async Task CounterDbReprocessStarter()
        {
            if (Config.counterEnableReProcess)
            {
                log.Add(LogType.info, "Reprocessamento de contadores iniciado", nameof(CounterDbReprocessStarter));

                List<Task> tasks = new List<Task>();
                // Fixed at one manager, labelled thread 1 in its log lines.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => CounterDbReprocessManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Reprocessamento de contadores desabilitado", nameof(CounterDbReprocessStarter));

                return;
            }
        } // CounterDbReprocessStarter

        /// <summary>
        /// Fetches counters marked for reprocessing and runs them through the same non-delay
        /// Process as fresh counters, pausing counterSecondsToWaitReProcess seconds after every
        /// pass.
        /// </summary>
        private async Task CounterDbReprocessManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(CounterDbReprocessManager));

                SrvCounter srvCounter = new ();
                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Passes 0 in place of a thread number and true as the last argument; the
                        // 0 is a fixed value here, not this manager's own number.
                        List<Counter> counterList = dbCounter.GetQueueCounterList(0, Config.counterRegistriesToProcess, true);

                        if (counterList.Count > 0)
                        {
                            counterList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // Same false mode as CounterDbManager; only the query differs between
                            // fresh and reprocessed counters.
                            int result = srvCounter.Process(counterList, false);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {counterList.Count} contadores reprocessados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(CounterDbReprocessManager));
                        }


                        // Outside the if, so this manager sleeps after every pass, full or empty;
                        // with counterSecondsToWaitReProcess = 60 it handles at most one batch a
                        // minute.
                        await Task.Delay(TimeSpan.FromSeconds(Config.counterSecondsToWaitReProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, ex.Message, nameof(CounterDbReprocessManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(CounterDbReprocessManager));
            }
        } // CounterDbReprocessManager

        /// <summary>
        /// Starts a single clean-up manager for reprocessed counters when
        /// counterEnableClearReProcess is set.
        /// </summary>
        private async Task CounterDbClearReprocessStarter()
        {
            if (Config.counterEnableClearReProcess)
            {
                log.Add(LogType.info, "Limpeza de contadores reprocessados iniciado", nameof(CounterDbClearReprocessStarter));

                List<Task> tasks = new List<Task>();
                // Fixed at one clean-up manager.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => CounterDbClearReprocessManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Limpeza de contadores reprocessados desabilitado", nameof(CounterDbClearReprocessStarter));

                return;
            }
        } // CounterDbClearReprocessStarter

        /// <summary>
        /// Deletes reprocessed counter records older than counterDaysToKeepReProcess days in
        /// batches until none remain, then sleeps counterMinutesToClearReProcess minutes.
        /// </summary>
        private async Task CounterDbClearReprocessManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(CounterDbClearReprocessManager));

                // Needs only DbCounter, since this loop deletes records and does not process them.
                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // The cutoff is taken once per pass from local time, so every batch in one
                        // pass uses the same date; with 30 days it is DateTime.Now minus 30 days.
                        DateTime date = DateTime.Now.AddDays(-Config.counterDaysToKeepReProcess);

                        int result = 0;

                        // Repeats while the call returns a positive count; for example returns of
                        // 1000, 1000, 500 and then 0 mean four calls and three log lines in one
                        // pass.
                        do
                        {
                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // counterRegistriesToClearReProcess caps each call, which keeps each
                            // deletion in bounded batches rather than one large call.
                            result = dbCounter.ClearReprocessCounterList(date, Config.counterRegistriesToClearReProcess);
                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {result} contadores reprocessados excluídos em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(CounterDbClearReprocessManager));
                        }
                        while (result > 0);

                        // The sleep is in minutes, for example 60 runs a clean-up pass each hour;
                        // cancellation here throws, is logged by the catch, and ends the loop.
                        await Task.Delay(TimeSpan.FromMinutes(Config.counterMinutesToClearReProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // A failing clean-up call is logged, and the loop runs again at once with
                        // a fresh cutoff instead of waiting the interval.
                        log.Add(LogType.error, ex.Message, nameof(CounterDbClearReprocessManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(CounterDbClearReprocessManager));
            }
        } // CounterDbClearReprocessManager

        /// <summary>
        /// Starts delayCounterThreads delayed-counter managers, each numbered from 1.
        /// </summary>
        private async Task DelayCounterDbStarter()
        {
            if (Config.counterEnableDelayProcess)
            {
                log.Add(LogType.info, "Processamento de contadores em atraso iniciado", nameof(DelayCounterDbStarter));

                List<Task> tasks = new List<Task>();
                // Sized by its own thread count, separate from counterThreads.
                for (int index = 0; index < Config.delayCounterThreads; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => DelayCounterDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de contadores em atraso desabilitado", nameof(DelayCounterDbStarter));

                return;
            }
        } // DelayCounterDbStarter

        /// <summary>
        /// Polls the delayed-counter queue for this thread's number and processes each batch with
        /// the delay flag set to true.
        /// </summary>
        private async Task DelayCounterDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(DelayCounterDbManager));

                SrvCounter srvCounter = new ();
                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Same batch size as the normal counter managers, but a separate delayed
                        // query with the reprocess argument false.
                        List<Counter> counterList = dbCounter.GetDelayQueueCounterList(thread, Config.counterRegistriesToProcess, false);

                        if (counterList.Count > 0)
                        {

                            counterList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // true selects delay processing in SrvCounter, and every
                            // delayed-counter path uses it.
                            int result = srvCounter.Process(counterList, true);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {counterList.Count} contadores em atraso processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(DelayCounterDbManager));
                        }
                        else
                            await Task.Delay(TimeSpan.FromSeconds(Config.counterSecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Per-pass errors, including a null partner or the cancellation from the
                        // wait, are logged and the loop continues.
                        log.Add(LogType.error, ex.Message, nameof(DelayCounterDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(DelayCounterDbManager));
            }
        } // DelayCounterDbManager

        /// <summary>
        /// Starts a single delayed-counter reprocess manager when counterEnableDelayReProcess is
        /// set.
        /// </summary>
        private async Task DelayCounterDbReprocessStarter()
        {
            if (Config.counterEnableDelayReProcess)
            {
                log.Add(LogType.info, "Reprocessamento de contadores em atraso iniciado", nameof(DelayCounterDbReprocessStarter));

                List<Task> tasks = new List<Task>();
                // Fixed at one manager numbered 1.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => DelayCounterDbReprocessManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Reprocessamento de contadores em atraso desabilitado", nameof(DelayCounterDbReprocessStarter));

                return;
            }
        } // DelayCounterDbReprocessStarter

        /// <summary>
        /// Fetches delayed counters marked for reprocessing and processes them with the delay flag,
        /// pausing after every pass.
        /// </summary>
        private async Task DelayCounterDbReprocessManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(DelayCounterDbReprocessManager));

                SrvCounter srvCounter = new ();
                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Unlike CounterDbReprocessManager it passes its own thread number, which
                        // is always 1 here, rather than 0.
                        List<Counter> counterList = dbCounter.GetDelayQueueCounterList(thread, Config.counterRegistriesToProcess, true);

                        if (counterList.Count > 0)
                        {
                            counterList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // Processed with true, the same mode as DelayCounterDbManager.
                            int result = srvCounter.Process(counterList, true);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {counterList.Count} contadores em atraso reprocessados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(DelayCounterDbReprocessManager));
                        }

                        // Always waits after each pass, using counterSecondsToWaitProcess rather
                        // than the reprocess interval used by CounterDbReprocessManager.
                        await Task.Delay(TimeSpan.FromSeconds(Config.counterSecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        log.Add(LogType.error, ex.Message, nameof(DelayCounterDbReprocessManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(DelayCounterDbReprocessManager));
            }
        } // DelayCounterDbReprocessManager

        /// <summary>
        /// Starts a single clean-up manager for reprocessed delayed counters when
        /// counterEnableDelayClearReProcess is set.
        /// </summary>
        private async Task DelayCounterDbClearReprocessStarter()
        {
            if (Config.counterEnableDelayClearReProcess)
            {
                log.Add(LogType.info, "Limpeza contadores em atraso reprocessados iniciado", nameof(DelayCounterDbClearReprocessStarter));

                List<Task> tasks = new List<Task>();
                // Fixed at one manager.
                for (int index = 0; index < 1; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => DelayCounterDbClearReprocessManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Limpeza contadores em atraso reprocessados desabilitado", nameof(DelayCounterDbClearReprocessStarter));

                return;
            }
        } // DelayCounterDbClearReprocessStarter

        /// <summary>
        /// Batch-deletes old reprocessed delayed counters in the same way as
        /// CounterDbClearReprocessManager, sharing its retention days, batch size and sleep
        /// interval.
        /// </summary>
        private async Task DelayCounterDbClearReprocessManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(DelayCounterDbClearReprocessManager));

                DbCounter dbCounter = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Uses the same counterDaysToKeepReProcess as the non-delay clean-up, so
                        // both kinds keep records for the same number of days.
                        DateTime date = DateTime.Now.AddDays(-Config.counterDaysToKeepReProcess);

                        int result = 0;

                        do
                        {
                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // The batch loop continues while this returns a positive count and
                            // stops on the first 0.
                            result = dbCounter.ClearDelayReprocessCounterList(date, Config.counterRegistriesToClearReProcess);
                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {result} contadores reprocessados excluídos em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(DelayCounterDbClearReprocessManager));
                        }
                        while (result > 0);

                        // Shares counterMinutesToClearReProcess with the non-delay clean-up, so
                        // both passes run on the same interval.
                        await Task.Delay(TimeSpan.FromMinutes(Config.counterMinutesToClearReProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Errors are logged and the next pass starts without the minute-long
                        // sleep.
                        log.Add(LogType.error, ex.Message, nameof(DelayCounterDbClearReprocessManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(DelayCounterDbClearReprocessManager));
            }
        } // DelayCounterDbClearReprocessManager

        #endregion Counter

        #region Supply

        /// <summary>
        /// Starts supplyThreads supply managers, each passing its 1-based number to the queue
        /// query.
        /// </summary>
        private async Task SupplyDbStarter()
        {
            if (Config.supplyEnableProcess)
            {
                log.Add(LogType.info, "Processamento de suprimentos iniciado", nameof(SupplyDbStarter));

                List<Task> tasks = new List<Task>();
                // A supplyThreads value of 0 or less starts no supply managers.
                for (int index = 0; index < Config.supplyThreads; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => SupplyDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de suprimentos desabilitado", nameof(SupplyDbStarter));

                return;
            }
        } // SupplyDbStarter

        /// <summary>
        /// Polls the supply database queue for this thread's number, lower-cases partners and
        /// processes each batch in non-volume mode.
        /// </summary>
        private async Task SupplyDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(SupplyDbManager));

                SrvSupply srvSupply = new ();
                DbSupply dbSupply = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // The batch size comes from counterRegistriesToProcess, the same setting
                        // the counter managers use, and the last argument is false.
                        List<Supply> supplyList = dbSupply.GetQueueList(thread, Config.counterRegistriesToProcess, false);

                        if (supplyList.Count > 0)
                        {
                            supplyList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // false keeps this on the non-volume supply path, the same as
                            // SupplySqsProcessor.
                            int result = srvSupply.Process(supplyList, false);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {supplyList.Count} suprimentos processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(SupplyDbManager));
                        }
                        else
                            await Task.Delay(TimeSpan.FromSeconds(Config.supplySecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Per-pass failures are logged and the next pass follows.
                        log.Add(LogType.error, ex.Message, nameof(SupplyDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(SupplyDbManager));
            }
        } // SupplyDbManager

        #endregion Supply

        #region SupplyVolume

        /// <summary>
        /// Starts supplyVolumeThreads supply-by-volume managers, numbered from 1.
        /// </summary>
        private async Task SupplyVolumeDbStarter()
        {
            if (Config.supplyVolumeEnableProcess)
            {
                log.Add(LogType.info, "Processamento de suprimentos por volume iniciado", nameof(SupplyVolumeDbStarter));

                List<Task> tasks = new List<Task>();
                // Sized separately from the plain supply managers through supplyVolumeThreads.
                for (int index = 0; index < Config.supplyVolumeThreads; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => SupplyVolumeDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de suprimentos por volume desabilitado", nameof(SupplyVolumeDbStarter));

                return;
            }
        } // SupplyVolumeDbStarter

        /// <summary>
        /// Polls the supply-by-volume queue for this thread's number and processes each batch in
        /// volume mode.
        /// </summary>
        private async Task SupplyVolumeDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(SupplyVolumeDbManager));

                SrvSupply srvSupply = new ();
                DbSupply dbSupply = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // A separate volume query, again sized by counterRegistriesToProcess, with
                        // false as the last argument.
                        List<Supply> supplyList = dbSupply.GetVolumeQueueList(thread, Config.counterRegistriesToProcess, false);

                        if (supplyList.Count > 0)
                        {
                            supplyList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // true selects volume processing, the same as the SQS volume reader.
                            int result = srvSupply.Process(supplyList, true);

                            stopwatch.Stop();

                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread}: {supplyList.Count} suprimentos por volume processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(SupplyVolumeDbManager));
                        }
                        else
                            await Task.Delay(TimeSpan.FromSeconds(Config.supplySecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Logs the error and continues; cancellation from the wait is logged here
                        // before the loop ends.
                        log.Add(LogType.error, ex.Message, nameof(SupplyVolumeDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(SupplyVolumeDbManager));
            }
        } // SupplyVolumeDbManager

        #endregion SupplyVolume

        #region PrinterEvent

        /// <summary>
        /// Starts printerEventThreads printer-event managers when event processing is enabled.
        /// </summary>
        private async Task PrinterEventDbStarter()
        {
            if (Config.printerEventEnableProcess)
            {
                log.Add(LogType.info, "Processamento de eventos iniciado", nameof(PrinterEventDbStarter));

                List<Task> tasks = new List<Task>();
                // Numbered 1 to printerEventThreads, although the number is used only in log lines
                // because the queue query below does not take it.
                for (int index = 0; index < Config.printerEventThreads; index++)
                {
                    int thread = index + 1;
                    tasks.Add(Task.Run(() => PrinterEventDbManager(thread)));
                }

                await Task.WhenAll(tasks);
            }
            else
            {
                log.Add(LogType.info, "Processamento de eventos desabilitado", nameof(PrinterEventDbStarter));

                return;
            }
        } // PrinterEventDbStarter

        /// <summary>
        /// Polls the printer-event database queue in batches of printerEventRegistriesToProcess,
        /// lower-cases partners and processes each batch.
        /// </summary>
        private async Task PrinterEventDbManager(int thread)
        {
            try
            {
                log.Add(LogType.info, $"Thread {thread:D2} iniciada", nameof(PrinterEventDbManager));

                SrvPrinterEvent srvPrinterEvent = new ();
                DbPrinterEvent dbPrinterEvent = new ();

                while (!Config.GlobalCancellationToken.IsCancellationRequested)
                {
                    try
                    {
                        // Receives only the batch size, so with several managers every one of them
                        // calls the same query with the same arguments.
                        List<PrinterEvent> printerEventList = dbPrinterEvent.GetQueueList(Config.printerEventRegistriesToProcess);

                        if (printerEventList.Count > 0)
                        {
                            printerEventList.ForEach(x =>
                            {
                                x.partner = x.partner.ToLower();
                            });

                            Stopwatch stopwatch = Stopwatch.StartNew();
                            // The returned count only decides whether the statistics line is
                            // written.
                            int result = srvPrinterEvent.Process(printerEventList);

                            stopwatch.Stop();

                            // Formats the thread as two digits, for example 01, unlike the other
                            // database managers' statistics lines.
                            if (result > 0)
                                log.Add(LogType.statistic, $"Thread: {thread:D2}: {printerEventList.Count} eventos processados em {stopwatch.ElapsedMilliseconds / 1000} seg", nameof(PrinterEventDbManager));
                        }
                        else
                            await Task.Delay(TimeSpan.FromSeconds(Config.printerEventSecondsToWaitProcess), Config.GlobalCancellationToken);
                    }
                    catch (Exception ex)
                    {
                        // Per-pass errors are logged and polling continues until the token is
                        // cancelled.
                        log.Add(LogType.error, ex.Message, nameof(PrinterEventDbManager));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(PrinterEventDbManager));
            }
        } // PrinterEventDbManager

        #endregion PrinterEvent

        #endregion Database Reader
    } // Worker
} // MpsDeviceProcessor
