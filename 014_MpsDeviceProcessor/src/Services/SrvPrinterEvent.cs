/*
 * Stores printer event lists from an SQS queue or a database queue in each partner's database. It
 * follows the same path as the inventory service: ReadSqsMessages and DeserializeSqsMessages
 * produce PrinterEvent objects, and Process groups them by partner. For each reading, Process
 * calls Validate, which resolves the client and device ids from a cache keyed by client and serial
 * and parses the event JSON. For every reading classified add, the device's stored events are
 * deleted and replaced by the new list. Queue rows are removed only in database reader mode.
 */
using Amazon.SQS.Model;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MpsDeviceProcessor.Services
{
    public class SrvPrinterEvent
    {
        private readonly Log log = new();
        /// <summary>
        /// Returns the count for the last partner group whose database-queue deletion succeeded,
        /// because each group assigns rowCounter. The result is 0 in SQS mode.
        /// </summary>
        public int Process(List<PrinterEvent> dataList)
        {
            var rowCounter = 0;

            try
            {
                var groupedByPartner = dataList
                    .GroupBy(x => x.partner)
                    .OrderBy(x => x.Key);

                foreach (var printerEventGroup in groupedByPartner)
                {
                    var queueListToDelete = new List<int>();

                    var dbPrinterEvent = new DbPrinterEvent();
                    var dbCache = new DbCache();

                    // Partners missing from Config.databaseCache are not validated, and all of
                    // their ids are queued for deletion.
                    if (Config.databaseCache.Contains(printerEventGroup.Key))
                    {
                        // Loads one dictionary per partner, keyed by (client, serial), which
                        // Validate uses to resolve the ids.
                        var cachePrinterEvent = dbCache.LoadPrinterEventCache(printerEventGroup.Key);
                        // Readings run oldest first, so each newer reading of a device replaces
                        // the events written by an earlier one. What is left stored is the newest
                        // reading's list.
                        var dataListOrdered = printerEventGroup.OrderBy(x => x.readAt);

                        foreach (var data in dataListOrdered)
                        {
                            try
                            {
                                // Every dot is removed before Validate, because the cache key uses
                                // the exact serial: "X1." becomes "X1".
                                if (data.deviceSerial.EndsWith('.'))
                                {
                                    data.deviceSerial = data.deviceSerial.Replace(".", "");
                                }

                                var printerEventData = new PrinterEventData();
                                printerEventData.printerEvent = data;

                                printerEventData = Validate(printerEventData, cachePrinterEvent);

                                // Only an add result writes anything. An unknown device, an empty
                                // list or an error falls through and the id is still queued, so
                                // that reading is dropped.
                                if (printerEventData.result == ValidateResult.add)
                                {
                                    // Deleting first gives replace behaviour: the device keeps
                                    // only the events of this reading.
                                    dbPrinterEvent.DeleteByDevice(printerEventData.printerEvent);

                                    if (printerEventData.printerEvent.eventInfoList.Count > 0)
                                    {
                                        // When the bulk insert fails, each event is inserted on
                                        // its own with the reading's ids, time and partner.
                                        if (!dbPrinterEvent.AddList(printerEventData.printerEvent))
                                        {
                                            foreach (var printerEventInfo in printerEventData.printerEvent.eventInfoList)
                                            {
                                                dbPrinterEvent.Add
                                                (
                                                    printerEventInfo,
                                                    printerEventData.printerEvent.idClient,
                                                    printerEventData.printerEvent.idDevice,
                                                    printerEventData.printerEvent.readAt,
                                                    printerEventData.printerEvent.partner
                                                );
                                            }
                                        }
                                    }
                                }

                                // This line is reached for every result; only an exception inside
                                // this try leaves the id in the queue.
                                queueListToDelete.Add(data.id);
                            }
                            catch (Exception ex)
                            {
                                log.Add(LogType.error, ex.Message, "Process");
                            }                             
                        }
                    }
                    else
                    {
                        queueListToDelete.AddRange(printerEventGroup.Select(x => x.id));
                    }

                    if (queueListToDelete.Count > 0)
                    {
                        // Because && short-circuits, DeleteQueuePrinterEventList runs only in
                        // database reader mode.
                        if
                        (
                            Config.queueReaderMode == ReaderMode.database &&
                            dbPrinterEvent.DeleteQueuePrinterEventList(queueListToDelete)
                        )
                        {
                            rowCounter = queueListToDelete.Count;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Process");
            }

            return rowCounter;
        }
        /// <summary>
        /// Sets add only when the device is in the cache and the "events" array holds at least one
        /// item; on those paths it also copies idClient and idDevice. An unknown device or an empty
        /// array returns the object with result as it was created. If "events" is missing,
        /// json["events"] is null, ToObject throws, and the catch returns error.
        /// </summary>
        private PrinterEventData Validate(PrinterEventData printerEventData, Dictionary<(string, string), CachePrinterEvent> cachePrinterEvent)
        {
            try
            {
                CachePrinterEvent cachedData;

                if (!cachePrinterEvent.TryGetValue((printerEventData.printerEvent.client, printerEventData.printerEvent.deviceSerial), out cachedData))
                {
                    return printerEventData;
                }

                JObject json = JObject.Parse(printerEventData.printerEvent.eventInfo);
                printerEventData.printerEvent.eventInfoList = json["events"].ToObject<List<PrinterEventInfo>>();

                if (printerEventData.printerEvent.eventInfoList.Count == 0)
                {
                    return printerEventData;
                }

                printerEventData.printerEvent.idClient = cachedData.idClient;
                printerEventData.printerEvent.idDevice = cachedData.idDevice;

                printerEventData.result = ValidateResult.add;

                return printerEventData;
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Validate");
                printerEventData.result = ValidateResult.error;
                return printerEventData;
            }
        }
        /// <summary>
        /// Same receive logic as for inventory, but on the printer-event queue URL.
        /// </summary>
        public async Task<List<Message>> ReadSqsMessages()
        {
            Log log = new();
            List<Message> messageList = new List<Message>();

            try
            {
                var request = new Amazon.SQS.Model.ReceiveMessageRequest
                {
                    QueueUrl = Config.sqsReaderPrinterEventUrl,
                    MaxNumberOfMessages = Config.sqsReaderMaxNumberOfMessages,
                    WaitTimeSeconds = Config.sqsReaderSecondsToWaitMessages
                };

                var messageResponse = await Config.sqsReaderSqsClient.ReceiveMessageAsync(request);

                if (messageResponse is not null && messageResponse.Messages is not null && messageResponse.Messages.Count > 0)
                {
                    messageList = messageResponse.Messages;
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "ReadSqsMessages");
            }

            return messageList;
        }
        /// <summary>
        /// Copies six fields from each message body. event_info stays a raw JSON string, which
        /// Validate parses later. Empty or failing bodies are skipped, so the output can be shorter
        /// than the input.
        /// </summary>
        public async Task<List<PrinterEvent>> DeserializeSqsMessages(List<Message> messageList)
        {
            Log log = new();
            List<PrinterEvent> deserializedPrinterEvent = new List<PrinterEvent>();

            foreach (var message in messageList)
            {
                try
                {
                    if (!string.IsNullOrEmpty(message.Body))
                    {
                        var sqsPrinterEventData = JsonConvert.DeserializeObject<SqsPrinterEventData>(message.Body);

                        var printerEvent = new PrinterEvent
                        {
                            id = sqsPrinterEventData.id,
                            partner = sqsPrinterEventData.partner,
                            client = sqsPrinterEventData.customer,
                            readAt = sqsPrinterEventData.reading_at,
                            deviceSerial = sqsPrinterEventData.device_serial,
                            eventInfo = sqsPrinterEventData.event_info
                        };

                        deserializedPrinterEvent.Add(printerEvent);
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "DeserializeSqsMessages");
                }
            }

            return deserializedPrinterEvent;
        }
        /// <summary>
        /// Batch-deletes the given messages by receipt handle, using the list index as each entry's
        /// unique Id; only exceptions are logged.
        /// </summary>
        public async Task DeleteSqsMessages(List<Message> messageList)
        {
            var deleteMessageRequest = new DeleteMessageBatchRequest
            {
                QueueUrl = Config.sqsReaderPrinterEventUrl,
                Entries = messageList.Select((msg, idx) => new DeleteMessageBatchRequestEntry
                {
                    Id = idx.ToString(),
                    ReceiptHandle = msg.ReceiptHandle
                }).ToList()
            };

            try 
            { 
                await Config.sqsReaderSqsClient.DeleteMessageBatchAsync(deleteMessageRequest); 
            } 
            catch (Exception ex) 
            { 
                log.Add(LogType.error, "Erro ao deletar mensagens da fila SQS - " + ex.Message, "DeleteSqsMessages");
            }
        }
    }
}
