using Amazon.SQS.Model;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using Newtonsoft.Json;

namespace MpsDeviceProcessor.Services
{
    /// <summary>
    /// Writes counter readings into each partner database (contador, contador_prod,
    /// contador_resumo, dashboard_update), records counter resets, and clears or retries the queue
    /// rows, one partner at a time.
    /// </summary>
    public class SrvCounter
    {
        private readonly Log log = new();

        /// <summary>
        /// delayed is true for rows read from mps_queue_delay_counters, so their rows are deleted
        /// or retried there. Returns the number of queue rows deleted or marked to retry.
        /// </summary>
        public int Process(List<Counter> dataList, bool delayed)
        {
            int processed = 0;

            try
            {
                var groupPartner = dataList.GroupBy(x => x.partner).OrderBy(x => x.Key);

                foreach (var partnerGroup in groupPartner)
                {
                    List<int> deleteIdList = new();
                    List<int> retryIdList = new();
                    List<Counter> writeList = new();

                    DbCounter dbCounter = new();
                    DbDashboard dbDashboard = new();
                    DbCache dbCache = new();

                    if (Config.databaseCache.Contains(partnerGroup.Key))
                    {
                        List<CacheClientData> clientCache = dbCache.GetAllClientData(partnerGroup.Key);
                        var deviceCache = dbCache.LoadPrinterEventCache(partnerGroup.Key);

                        // Readings are handled oldest first, so each one is compared with the
                        // reading written just before it.
                        foreach (var data in partnerGroup.OrderBy(x => x.lastCollectTime))
                        {
                            try
                            {
                                ValidateResult validateResult = Validate(data, clientCache, deviceCache);

                                // An unknown client is dropped; an unknown or inactive device is
                                // retried, as it may be registered later (queue_status + 1 moves
                                // the row to the reprocess loop, and the clear loop deletes it
                                // after Counter:DaysToKeepReProcess days).
                                if (validateResult == ValidateResult.delete)
                                    deleteIdList.Add(data.id);
                                else if (validateResult == ValidateResult.reprocess)
                                    retryIdList.Add(data.id);
                                else if (ProcessAdd(data, dbCounter))
                                    writeList.Add(data);
                                else
                                    deleteIdList.Add(data.id);
                            }
                            catch (Exception ex)
                            {
                                log.Add(LogType.error, $"Erro - Parceiro: {data.partner}, Cliente: {data.client}, Serial: {data.serial}, Contador: {data.name}, ErrorMessage: {ex.Message}", "Process");
                                retryIdList.Add(data.id);
                            }
                        }
                    }
                    else
                    {
                        deleteIdList.AddRange(partnerGroup.Select(x => x.id));
                    }

                    // Every reading goes to contador and marks its day in dashboard_update; if the
                    // insert fails, its rows are retried.
                    if (writeList.Count > 0)
                    {
                        if (dbCounter.AddList(writeList, partnerGroup.Key))
                        {
                            dbDashboard.AddList(writeList, partnerGroup.Key);
                            deleteIdList.AddRange(writeList.Select(x => x.id));
                        }
                        else
                            retryIdList.AddRange(writeList.Select(x => x.id));
                    }

                    if (Config.queueReaderMode == ReaderMode.database)
                    {
                        if (deleteIdList.Count > 0 && (delayed ? dbCounter.DeleteDelayQueueCounterList(deleteIdList) : dbCounter.DeleteQueueCounterList(deleteIdList)))
                            processed += deleteIdList.Count;

                        if (retryIdList.Count > 0 && (delayed ? dbCounter.UpdateDelayQueueStatusList(retryIdList) : dbCounter.UpdateQueueStatusList(retryIdList)))
                            processed += retryIdList.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Process");
            }

            return processed;
        }

        /// <summary>
        /// Writes contador_prod, contador_resumo and any counter reset for one reading. Returns
        /// false for a reading already stored, which is then only removed from the queue.
        /// </summary>
        private bool ProcessAdd(Counter data, DbCounter dbCounter)
        {
            Counter lastCounter = dbCounter.GetLastCounterValueSummary(data);

            if (data.lastCollectTime <= lastCounter.lastCollectTime)
            {
                // A late reading (not newer than the last one stored) that is itself stored
                // already is skipped. Otherwise it only fills contador and its own day in
                // contador_resumo: it never replaces the newer value in contador_prod and is not
                // compared for a counter reset.
                if (dbCounter.GetLastCounterValueSummaryByDate(data) == data.lastCollectTime)
                    return false;

                SaveSummary(data, dbCounter);
                return true;
            }

            // Counter reset rule (001's 'Queda de Contador'): a reading newer than the last one
            // stored, whose value is below a last value above 0, is a reset when the new value as
            // a whole percentage of the last (rounded as 001 does) is below
            // Counter:BreakCounterPercent (001 used 71): 1000 -> 700 is 70% and a reset, 1000 ->
            // 710 is 71% and not. A reset closes the counter's open resets, opens a new one and
            // notifies the client; a smaller drop is only recorded as an already closed reset.
            if (lastCounter.value > 0 && data.value < lastCounter.value)
            {
                int percent = (int)Math.Round((double)data.value / lastCounter.value * 100);
                string notes = $"O contador atual representa {percent}% em relação ao ultimo contador";

                if (percent < Config.counterBreakCounterPercent)
                {
                    List<int> openResetIdList = dbCounter.GetCounterResetIdList(data);

                    if (openResetIdList.Count > 0)
                        dbCounter.DeleteCounterResetList(openResetIdList, data.partner);

                    dbCounter.AddCounterReset(data, lastCounter.value, notes);

                    int idNotification = dbCounter.AddResetNotification(data, lastCounter);

                    if (idNotification > 0)
                        dbCounter.AddResetNotificationCounter(data, lastCounter, idNotification);
                }
                else
                    dbCounter.FinishCounterReset(data, lastCounter.value, notes);
            }

            // contador_prod holds one row per client, device and counter with the newest reading.
            List<Counter> prodList = dbCounter.GetProdList(data);

            if (prodList.Count == 0)
                dbCounter.AddProd(data);
            else
            {
                if (prodList.Count > 1)
                    dbCounter.DeleteProdList(prodList.Skip(1).Select(x => x.id).ToList(), data.partner);

                dbCounter.UpdateProd(prodList[0].id, data);
            }

            SaveSummary(data, dbCounter);
            return true;
        }

        /// <summary>
        /// contador_resumo holds one row per day with that day's newest reading.
        /// </summary>
        private void SaveSummary(Counter data, DbCounter dbCounter)
        {
            List<Counter> summaryList = dbCounter.GetSummaryList(data);

            if (summaryList.Count == 0)
                dbCounter.AddSummary(data);
            else
            {
                if (summaryList.Count > 1)
                    dbCounter.DeleteSummaryList(summaryList.Skip(1).Select(x => x.id).ToList(), data.partner);

                if (data.lastCollectTime > summaryList[0].lastCollectTime)
                    dbCounter.UpdateSummary(summaryList[0].id, data);
            }
        }

        /// <summary>
        /// Fills the client and device ids from the active clients and devices of the partner.
        /// </summary>
        private ValidateResult Validate(Counter data, List<CacheClientData> clientCache, Dictionary<(string ClientName, string DeviceSerial), CachePrinterEvent> deviceCache)
        {
            if (!clientCache.Any(x => x.name == data.client))
                return ValidateResult.delete;

            if (!deviceCache.TryGetValue((data.client, data.serial), out CachePrinterEvent? device))
                return ValidateResult.reprocess;

            data.idClient = device.idClient;
            data.idDevice = device.idDevice;

            return ValidateResult.add;
        }

        public async Task<List<Message>> ReadSqsMessages()
        {
            List<Message> messageList = new();

            try
            {
                var request = new ReceiveMessageRequest
                {
                    QueueUrl = Config.sqsReaderCounterUrl,
                    MaxNumberOfMessages = Config.sqsReaderMaxNumberOfMessages,
                    WaitTimeSeconds = Config.sqsReaderSecondsToWaitMessages
                };

                var response = await Config.sqsReaderSqsClient.ReceiveMessageAsync(request);

                if (response != null && response.Messages != null && response.Messages.Count > 0)
                    messageList = response.Messages;
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "ReadSqsMessages");
            }

            return messageList;
        }

        public async Task<List<Counter>> DeserializeSqsMessages(List<Message> messageList)
        {
            List<Counter> counterList = new();

            foreach (var message in messageList)
            {
                try
                {
                    if (!string.IsNullOrEmpty(message.Body))
                    {
                        SqsCounterData sqsData = JsonConvert.DeserializeObject<SqsCounterData>(message.Body);

                        counterList.Add(new Counter
                        {
                            id = sqsData.id,
                            partner = sqsData.partner,
                            client = sqsData.customer,
                            lastCollectTime = sqsData.reading_at,
                            serial = sqsData.device_serial,
                            type = sqsData.counter_type,
                            name = sqsData.counter_name,
                            value = sqsData.counter_value,
                            lastUpdateTime = sqsData.updated_at
                        });
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "DeserializeSqsMessages");
                }
            }

            return counterList;
        }

        public async Task DeleteSqsMessages(List<Message> messageList)
        {
            var request = new DeleteMessageBatchRequest
            {
                QueueUrl = Config.sqsReaderCounterUrl,
                Entries = messageList.Select((msg, idx) => new DeleteMessageBatchRequestEntry
                {
                    Id = idx.ToString(),
                    ReceiptHandle = msg.ReceiptHandle
                }).ToList()
            };

            try
            {
                await Config.sqsReaderSqsClient.DeleteMessageBatchAsync(request);
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, "Erro ao deletar mensagens da fila SQS - " + ex.Message, "DeleteSqsMessages");
            }
        }
    }
}
