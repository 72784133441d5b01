/*
 * Takes agent readings, either received from an SQS queue and mapped from JSON or passed in as a
 * list, and stores them per partner. Process groups readings by partner. For each partner it
 * checks readings against cached client names and existing database records, bulk-inserts new
 * hosts, updates known ones, and removes the handled ids from the queue table. ReadSqsMessages,
 * DeserializeSqsMessages and DeleteSqsMessages cover receiving, mapping and removing SQS messages.
 * DeleteSqsMessages needs the receipt handles from the Message list that ReadSqsMessages returns.
 * Exceptions are logged and swallowed throughout, so callers get partial or empty results instead
 * of errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Models;
using Amazon.SQS.Model;
using Newtonsoft.Json;

namespace MpsDeviceProcessor.Services
{
    public class SrvAgent
    {
        /// <summary>
        /// Shared by Process, Validate and DeleteSqsMessages; the other two SQS methods create
        /// their own local Log.
        /// </summary>
        private readonly Log log = new Log();

        /// <summary>
        /// Returns only the number of ids deleted from the queue table. In any reader mode other
        /// than database it returns 0, even when records were written. For example, 3 inserts plus
        /// 2 updates whose delete succeeds give 5.
        /// </summary>
        public int Process(List<Agent> dataList)
        {
            int processedCount = 0;

            try
            {
                // Sorting by key makes partners run in a fixed order.
                var groupByPartner = dataList.GroupBy(x => x.partner).OrderBy(x => x.Key);

                foreach (var partner in groupByPartner)
                {
                    List<Agent> addList = new List<Agent>();
                    List<Agent> updateList = new List<Agent>();
                    // Collects every id that counts as finished: validation errors, unknown
                    // clients, inserted readings and updated readings.
                    List<int> processIdList = new List<int>();
                    List<int> deleteIdList = new List<int>();

                    DbAgent dbAgent = new DbAgent();
                    DbCache dbCache = new DbCache();

                    // validate against the cached clients only for partners with a cache database
                    if (Global.Config.databaseCache.Contains(partner.Key))
                    {
                        // Loaded once per partner and reused for every reading's client check.
                        List<CacheClientData> clientCache = dbCache.GetAllClientData(partner.Key);

                        // Oldest first, so the earliest reading of a new host is inserted and
                        // later ones are queued as updates. The update loop then applies them in
                        // time order.
                        foreach (Agent data in partner.OrderBy(x => x.lastCollectTime))
                        {
                            try
                            {
                                ValidateResult validateResult = Validate(data, clientCache);

                                // Errors are marked finished as well, so a reading that failed
                                // validation leaves the queue table instead of being retried.
                                if (validateResult == ValidateResult.error)
                                    processIdList.Add(data.id);
                                else if (validateResult == ValidateResult.add)
                                {
                                    // A host already queued for insert in this batch is applied as an update
                                    if (addList.Any(x => x.client == data.client && x.host == data.host))
                                        updateList.Add(data);
                                    else
                                        addList.Add(data);
                                }
                                else if (validateResult == ValidateResult.update)
                                    updateList.Add(data);
                                else if (validateResult == ValidateResult.delete)
                                    processIdList.Add(data.id);
                            }
                            catch (Exception ex)
                            {
                                // An exception here puts the id in no list, so it stays in the
                                // queue table.
                                log.Add(LogType.error, ex.Message, "Process");
                            }
                        }
                    }
                    else
                    {
                        // Partners without a cache database have all their ids marked finished
                        // without writing anything.
                        processIdList.AddRange(partner.Select(x => x.id));
                    }

                    // Bulk insert for new records
                    if (addList.Count > 0)
                    {
                        // If this throws, the outer catch ends the whole loop. No ids from this or
                        // later partners are removed.
                        dbAgent.AddList(addList, partner.Key);
                        // Ids are added only after AddList returns, so a failed insert never
                        // reaches the queue delete.
                        processIdList.AddRange(addList.Select(x => x.id));
                    }

                    // Updates (individual)
                    if (updateList.Count > 0)
                    {
                        foreach (var data in updateList)
                        {
                            try
                            {
                                // Each update runs on its own. One failure keeps only that id out
                                // of processIdList, and the rest continue.
                                dbAgent.Update(data);
                                processIdList.Add(data.id);
                            }
                            catch (Exception e)
                            {
                                log.Add(LogType.error, $"Erro ao adicionar - Parceiro: {data.partner}, Cliente: {data.client}, Host: {data.host}, Ip: {data.ip}, Leitura: {data.lastCollectTime}, ErrorMessage: {e.Message}", "Process");
                            }
                        }
                    }

                    // Remove processed items from the queue table (bulk)
                    if (processIdList.Count > 0 && Global.Config.queueReaderMode == Global.ReaderMode.database &&
                        dbAgent.DeleteQueueAgentList(processIdList))
                    {
                        // If DeleteQueueAgentList returns false, the count is left unchanged for
                        // this partner.
                        processedCount += processIdList.Count;
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "Process");
            }

            return processedCount;
        }

        /// <summary>
        /// Returns delete when no cached client name matches exactly. Otherwise it returns update
        /// if the database already holds the client, host and partner, and add if not. Any
        /// exception gives error. Pending inserts from the current batch are invisible here because
        /// AddList runs after all validation.
        /// </summary>
        private ValidateResult Validate(Agent data, List<CacheClientData> clientCache)
        {
            ValidateResult result;

            try
            {
                // check if client exists
                if (!clientCache.Any(x => x.name == data.client))
                {
                    result = ValidateResult.delete;
                }
                else
                {
                    DbAgent dbAgent = new DbAgent();

                    // Existence is checked once per entry against the database, not against this
                    // batch; Process routes later readings of a new host to the update list.
                    if (dbAgent.Exists(data.client, data.host, data.partner))
                        result = ValidateResult.update;
                    else
                        result = ValidateResult.add;
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, "Erro ao validar: " + e.Message, "Validate");
                result = ValidateResult.error;
            }

            return result;
        }

        /// <summary>
        /// Makes one receive call, long-polling up to the configured wait, and returns at most the
        /// configured number of messages. No messages or a failure both yield an empty list.
        /// </summary>
        public async Task<List<Message>> ReadSqsMessages()
        {
            Log log = new Log();
            List<Message> result = new List<Message>();

            try
            {
                var reqmessages = new ReceiveMessageRequest
                {
                    QueueUrl = Global.Config.sqsReaderAgentUrl,
                    MaxNumberOfMessages = Global.Config.sqsReaderMaxNumberOfMessages,
                    WaitTimeSeconds = Global.Config.sqsReaderSecondsToWaitMessages,
                    MessageSystemAttributeNames = ["MessageGroupId"]
                };

                var response = await Global.Config.sqsReaderSqsClient.ReceiveMessageAsync(reqmessages);

                if (response != null && response.Messages != null && response.Messages.Count > 0)
                {
                    // The response's list is returned directly rather than copied into result.
                    result = response.Messages;
                }
            }
            catch (Exception e)
            {
               log.Add(LogType.error, e.Message, "ReadSqsMessages");
            }

            return result;
        }

        /// <summary>
        /// Contains no await, so it completes synchronously. Messages with an empty body or JSON
        /// that fails to map are skipped, so the result can be shorter than the input and its
        /// indices need not match messageList.
        /// </summary>
        public async Task<List<Agent>> DeserializeSqsMessages(List<Message> messageList)
        {
            Log log = new Log();
            List<Agent> result = new List<Agent>();

            foreach (var message in messageList)
            {
                try
                {
                    if (!string.IsNullOrEmpty(message.Body))
                    {
                        // A body such as "null" deserializes to null. The field reads below then
                        // throw, and the catch logs it.
                        SqsAgentData sqsData = JsonConvert.DeserializeObject<SqsAgentData>(message.Body);
                        // Renames the queue's field names to Agent's, e.g. customer to client,
                        // reading_at to lastCollectTime and main_version to version.
                        Agent data = new Agent
                        {
                            id = sqsData.id,
                            partner = sqsData.partner,
                            client = sqsData.customer,
                            lastCollectTime = sqsData.reading_at,
                            host = sqsData.host,
                            operatingSystem = sqsData.os,
                            ip = sqsData.ip,
                            domain = sqsData.domain,
                            version = sqsData.main_version
                        };

                        result.Add(data);
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeserializeSqsMessages");
                }
            }

            return result;
        }

        /// <summary>
        /// Deletes every given message in one batch call, matched by receipt handle.
        /// </summary>
        public async Task DeleteSqsMessages(List<Message> messageList)
        {
            var deleteBatchRequest = new DeleteMessageBatchRequest
            {
                QueueUrl = Global.Config.sqsReaderAgentUrl,
                Entries = messageList.Select((msg, idx) => new DeleteMessageBatchRequestEntry
                {
                    Id = idx.ToString(),
                    ReceiptHandle = msg.ReceiptHandle
                }).ToList()
            };

            try
            {
                // The batch response is not inspected, and a thrown error is only logged, so the
                // caller is never told whether messages were removed.
                await Global.Config.sqsReaderSqsClient.DeleteMessageBatchAsync(deleteBatchRequest);
            }
            catch (Exception e)
            {
                this.log.Add(LogType.error, "Erro ao deletar mensagens da fila SQS - " + e.Message, "DeleteSqsMessages");
            }
        }
    }
}
