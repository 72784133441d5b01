/*
 * Turns printer inventory readings into device rows in each partner's database, where the readings
 * come from an SQS queue or a database queue. ReadSqsMessages fetches raw messages and
 * DeserializeSqsMessages maps their JSON bodies to Inventory objects. Process groups the readings
 * by partner and classifies each one through ValidateInventory against per-partner caches. It then
 * bulk-inserts new devices, updates known ones, and records IP changes before the update. Process
 * deletes consumed rows only from the database queue, and only in database reader mode; removing
 * SQS messages is the job of DeleteSqsMessages. Failures are logged through Log and are not thrown
 * to the caller.
 */
using Amazon.SQS.Model;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using Newtonsoft.Json;
using System.Net;

namespace MpsDeviceProcessor.Services
{
    public class SrvInventory
    {
        private readonly Log log = new();
        /// <summary>
        /// Returns the number of queue rows deleted for the last partner group whose database-queue
        /// deletion succeeded, because each group assigns rowCounter instead of adding to it. The
        /// result is 0 in SQS mode or when nothing was deleted. An exception that escapes a group
        /// reaches the outer catch, which ends processing of the remaining groups.
        /// </summary>
        public int Process(List<Inventory> dataList)
        {
            var rowCounter = 0;

            try
            {
                // Partners are handled in key order, and each group gets its own database helpers
                // and caches.
                var groupedByPartner = dataList
                    .GroupBy(x => x.partner)
                    .OrderBy(x => x.Key);

                foreach (var inventoryGroup in groupedByPartner)
                {
                    var dataListToAdd = new List<Inventory>();
                    var dataListToUpdate = new List<Inventory>();
                    // Collects the queue ids that are finished with, whether discarded, invalid,
                    // added or updated. A reading whose processing throws is never added here, so
                    // its queue row stays for a later pass.
                    var queueListToDelete = new List<int>();

                    var dbInventory = new DbInventory();
                    var dbDevice = new DbDevice();
                    var dbBrand = new DbBrand();
                    var dbModel = new DbModel();
                    var dbCache = new DbCache();

                    // Partners missing from Config.databaseCache get no cache and no validation;
                    // the else branch queues all of their ids for deletion.
                    if (Config.databaseCache.Contains(inventoryGroup.Key))
                    {
                        // The caches are loaded once per partner and are not refreshed inside the
                        // loop. If one batch holds two readings of the same unknown serial, both
                        // are classified as add.
                        var partnerInventoryCache = dbCache.GetAllInventoryData(inventoryGroup.Key);
                        var clientCache = dbCache.GetAllClientData(inventoryGroup.Key);
                        var partnerBrandCache = dbCache.GetAllBrandData(inventoryGroup.Key);
                        var brandModelCache = dbCache.GetAllModelData(inventoryGroup.Key);

                        // Oldest first, so several readings of one device are updated in
                        // collection order and the last write carries the newest data.
                        var dataListOrdered = inventoryGroup.OrderBy(x => x.lastCollectTime);

                        foreach (var data in dataListOrdered)
                        {
                            try
                            {
                                // Replace removes every dot, not only the trailing one: "AB.C."
                                // becomes "ABC". This runs before validation so that the cache
                                // lookup uses the cleaned serial.
                                if (data.serial.EndsWith('.'))
                                {
                                    data.serial = data.serial.Replace(".", "");
                                }

                                // Both error and delete only queue the id. Add and update fill the
                                // lists that are written after the loop.
                                var validateResult = ValidateInventory(data, partnerInventoryCache, clientCache);

                                if (validateResult == ValidateResult.error)
                                {
                                    queueListToDelete.Add(data.id);
                                }
                                else if (validateResult == ValidateResult.add)
                                {
                                    var idBrand = 0;
                                    var idModel = 0;

                                    // Strips the brand prefix from the model name. With brand
                                    // "HP", the model "HP LaserJet 400" becomes "LaserJet 400".
                                    // The match is case-sensitive and removes every occurrence.
                                    data.model = data.model.Replace(data.brand + " ", "");

                                    // Resolves the brand in this order: a cache match that ignores
                                    // case through ToUpper, then dbBrand.Get, then dbBrand.Add. If
                                    // none of these gives a positive id, the brand warning is
                                    // logged and the reading is neither added nor queued.
                                    idBrand = partnerBrandCache.FirstOrDefault(x => x.name.ToUpper() == data.brand.ToUpper())?.id ?? 0;
                                    if (idBrand == 0)
                                    {
                                        idBrand = dbBrand.Get(data.brand, data.partner);
                                        if (idBrand == 0)
                                        {
                                            idBrand = dbBrand.Add(data.brand, data.partner);
                                        }
                                    }

                                    if (idBrand > 0)
                                    {
                                        // The model is resolved in the same order. The cache
                                        // comparison uses the model name alone and does not filter
                                        // by idBrand; only Add links the new model to idBrand.
                                        idModel = brandModelCache.FirstOrDefault(x => x.name.ToUpper() == data.model.ToUpper())?.id ?? 0;
                                        if (idModel == 0)
                                        {
                                            idModel = dbModel.Get(data.model, data.partner);
                                            if (idModel == 0)
                                            {
                                                idModel = dbModel.Add(data.model, idBrand, data.partner);
                                            }
                                        }

                                        if (idModel > 0)
                                        {
                                            data.idModel = idModel;
                                            // ValidateInventory returns add only after finding a
                                            // cache row for this client, so this lookup uses the
                                            // same nameClient match.
                                            data.idClient = partnerInventoryCache.FirstOrDefault(x => x.nameClient == data.client)?.idClient ?? 0;
                                            dataListToAdd.Add(data);
                                        }
                                        else
                                        {
                                            // The reading is not queued for deletion, so its queue
                                            // row is kept.
                                            log.Add(LogType.warning, $"Erro ao tentar localizar ou adicionar o model - Partner: {data.partner}, Client: {data.client}, Serial: {data.serial}, Brand: {data.brand}, Model: {data.model}, Host: {data.host}", "Process");
                                        }
                                    }
                                    else
                                    {
                                        log.Add(LogType.warning, $"Erro ao tentar localizar ou adicionar o brand - Partner: {data.partner}, Client: {data.client}, Serial: {data.serial}, Brand: {data.brand}, Model: {data.model}, Host: {data.host}", "Process");
                                    }
                                }
                                else if (validateResult == ValidateResult.update)
                                {
                                    // Uses the same client-plus-serial key with which
                                    // ValidateInventory chose update.
                                    data.idDevice = partnerInventoryCache.FirstOrDefault(x => x.nameClient == data.client && x.serialDevice == data.serial)?.idDevice ?? 0;
                                    dataListToUpdate.Add(data);
                                }
                                else if (validateResult == ValidateResult.delete)
                                {
                                    queueListToDelete.Add(data.id);
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Add(LogType.error, $"Erro - Partner: {data.partner}, Client: {data.client}, Serial: {data.serial}, Brand: {data.brand}, Model: {data.model}, Host: {data.host}, ErrorMessage: {ex.Message}", "Process");
                            }
                        }
                    }
                    else
                    {
                        queueListToDelete.AddRange(inventoryGroup.Select(x => x.id));
                    }

                    if (dataListToAdd.Count > 0)
                    {
                        if (Config.inventoryDistributorPortalProcess)
                        {
                            // When the bulk insert reports failure, each item is inserted on its
                            // own. The ids of the whole batch are queued for deletion either way,
                            // because the single-item Add results are not checked.
                            if (!dbDevice.AddList_DistributorPortal(dataListToAdd, inventoryGroup.Key))
                            {
                                foreach (var data in dataListToAdd)
                                {
                                    dbDevice.Add_DistributorPortal(data, inventoryGroup.Key);
                                }
                            }
                        }
                        else
                        {
                            if (!dbDevice.AddList(dataListToAdd, inventoryGroup.Key))
                            {
                                foreach (var data in dataListToAdd)
                                {
                                    dbDevice.Add(data, inventoryGroup.Key);
                                }
                            }
                        }

                        queueListToDelete.AddRange(dataListToAdd.Select(x => x.id));
                    }

                    if (dataListToUpdate.Count > 0)
                    {
                        foreach (var data in dataListToUpdate)
                        {
                            // Partner "FENDANIX" skips IP tracking. For other partners, the stored
                            // IP is read before Update runs, so it is compared with the value from
                            // before this reading.
                            if (data.partner != "FENDANIX")
                            {
                                var oldIp = dbDevice.GetOldIp(data.idDevice, inventoryGroup.Key);

                                if (IsIP(oldIp) && IsIP(data.ip) && oldIp != data.ip)
                                {
                                    var changeIpData = new ChangeIpData
                                    {
                                        idDevice = data.idDevice,
                                        ipOld = oldIp,
                                        ipNew = data.ip,
                                        lastUpdateTime = data.lastCollectTime
                                    };

                                    dbDevice.ChangeIp(changeIpData, inventoryGroup.Key);
                                }
                            }

                            // The same Config flag that chose the insert method chooses between
                            // the distributor-portal update and the standard update.
                            if (Config.inventoryDistributorPortalProcess)
                            {
                                dbDevice.Update_DistributorPortal(data, inventoryGroup.Key);
                            }
                            else
                            {
                                dbDevice.Update(data, inventoryGroup.Key);
                            }

                            queueListToDelete.Add(data.id);
                        }
                    }

                    if (queueListToDelete.Count > 0)
                    {
                        // Because && short-circuits, DeleteQueueInventoryList is called only in
                        // database reader mode; otherwise nothing is deleted and rowCounter is
                        // left as it was.
                        if
                        (
                            Config.queueReaderMode == ReaderMode.database &&
                            dbInventory.DeleteQueueInventoryList(queueListToDelete)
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
        /// Classifies one reading. It returns delete for readings to discard, update for a known
        /// serial, add for a new serial under a known client, and error when an exception is
        /// raised. The checks run in this order: client existence, collector error text, then the
        /// inventory cache lookup.
        /// </summary>
        private ValidateResult ValidateInventory(Inventory data, List<CacheInventoryData> partnerInventoryCache, List<CacheClientData> clientCache)
        {
            try
            {
                // The client must exist in clientCache by exact, case-sensitive name.
                var clientExists = clientCache.Any(x => x.name == data.client);

                if (!clientExists) { return ValidateResult.delete; }

                // Collector failure text is compared upper-cased, so "Error" and "ERROR" both lead
                // to delete.
                if
                (
                    data.serial.ToUpper().Contains("ERROR") ||
                    data.serial.ToUpper().Contains("SNMP NO-SUCH-OBJECT") ||
                    data.model.ToUpper().Contains("ERROR") ||
                    data.model.ToUpper().Contains("SNMP NO-SUCH-OBJECT") ||
                    data.brand.ToUpper().Contains("ERROR")
                )
                {
                    return ValidateResult.delete;
                }

                // The device key is the exact client name plus the cleaned serial.
                var cacheInventoryData = partnerInventoryCache.FirstOrDefault(x => x.nameClient == data.client && x.serialDevice == data.serial);

                if (cacheInventoryData != null)
                {
                    // The partner stored in the cache must match the reading's partner, ignoring
                    // case; otherwise the reading is deleted as an integrity failure.
                    if (cacheInventoryData.databasePartner.ToUpper() == data.partner.ToUpper())
                    {
                        // Deleted status "P" with status "i" always discards the reading. The "-"
                        // with "i" case below discards only when distributor-portal processing is
                        // off.
                        if
                        (
                            cacheInventoryData.deletedStatusDevice == "P" &&
                            cacheInventoryData.statusDevice == "i"
                        )
                        {
                            log.Add(LogType.warning, $"Serial desativado - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                            return ValidateResult.delete;
                        }
                        else if
                        (
                            (!Config.inventoryDistributorPortalProcess) &&
                            cacheInventoryData.deletedStatusDevice == "-" &&
                            cacheInventoryData.statusDevice == "i"
                        )
                        {
                            log.Add(LogType.warning, $"Serial desativado - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                            return ValidateResult.delete;
                        }
                        else if
                        (
                            cacheInventoryData.lastUpdateDevice != "-" &&
                            data.lastCollectTime <= Convert.ToDateTime(cacheInventoryData.lastUpdateDevice)
                        )
                        {
                            log.Add(LogType.warning, $"Data de coleta inferior à existente no banco - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                            return ValidateResult.delete;
                        }
                        else
                        {
                            return ValidateResult.update;
                        }
                    }
                    else
                    {
                        log.Add(LogType.warning, $"Falha ao validar a integridade do banco - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                        return ValidateResult.delete;
                    }
                }
                else
                {
                    // The serial is unknown, so the first cache row for the client decides whether
                    // the device may be added, through its partner.
                    cacheInventoryData = partnerInventoryCache.FirstOrDefault(x => x.nameClient == data.client);

                    if (cacheInventoryData != null)
                    {
                        if (cacheInventoryData.databasePartner.ToUpper() == data.partner.ToUpper())
                        {
                            return ValidateResult.add;
                        }
                        else
                        {
                            log.Add(LogType.warning, $"Falha ao validar a integridade do banco - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                            return ValidateResult.delete;
                        }
                    }
                    else
                    {
                        // The client exists in clientCache but has no inventory cache row, so the
                        // reading is discarded.
                        log.Add(LogType.warning, $"Cliente desativado ou inexistente - Parceiro: {data.partner}, Cliente: {data.idClient}, Device: {data.idDevice}, Data da coleta: {data.lastCollectTime}", "ValidateInventory");
                        return ValidateResult.delete;
                    }
                }
            }
            catch (Exception ex)
            {
                // Process treats error like delete and queues the id.
                log.Add(LogType.error, $"Erro - Parceiro: {data.partner}, Cliente: {data.client}, Brand: {data.brand}, Model: {data.model} Host: {data.host}, Ip: {data.ip}, Leitura: {data.lastCollectTime}, ErrorMessage: {ex.Message}", "ValidateInventory");
                return ValidateResult.error;
            }
        }
        /// <summary>
        /// Returns true only when IPAddress.TryParse accepts the text; null or empty input gives
        /// false.
        /// </summary>
        private bool IsIP(string ip)
        {
            try
            {
                IPAddress ipAddress;
                return IPAddress.TryParse(ip, out ipAddress);
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Makes one receive call on the inventory queue, using the batch size and long-poll wait
        /// set in Config. It returns an empty list when no messages arrive or when the call fails,
        /// and logs through a local Log instead of the field.
        /// </summary>
        public async Task<List<Message>> ReadSqsMessages()
        {
            Log log = new();
            List<Message> messageList = new List<Message>();

            try
            {
                var request = new Amazon.SQS.Model.ReceiveMessageRequest
                {
                    QueueUrl = Config.sqsReaderInventoryUrl,
                    MaxNumberOfMessages = Config.sqsReaderMaxNumberOfMessages,
                    WaitTimeSeconds = Config.sqsReaderSecondsToWaitMessages
                };

                var messageResponse = await Config.sqsReaderSqsClient.ReceiveMessageAsync(request);

                // Guards against a response, or its message list, that is null.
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
        /// Maps the snake_case JSON fields onto Inventory, taking the queue id from the body. Empty
        /// bodies are skipped, and bodies that fail are skipped with a logged error. The result can
        /// therefore be shorter than messageList and cannot be paired with it by index.
        /// </summary>
        public async Task<List<Inventory>> DeserializeSqsMessages(List<Message> messageList)
        {
            Log log = new();
            List<Inventory> deserializedInventory = new List<Inventory>();

            foreach (var message in messageList)
            {
                try
                {
                    if (!string.IsNullOrEmpty(message.Body))
                    {
                        var sqsInventoryData = JsonConvert.DeserializeObject<SqsInventoryData>(message.Body);

                        var inventory = new Inventory
                        {
                            id = sqsInventoryData.id,
                            partner = sqsInventoryData.partner,
                            client = sqsInventoryData.customer,
                            lastCollectTime = sqsInventoryData.reading_at,
                            brand = sqsInventoryData.brand,
                            model = sqsInventoryData.model,
                            serial = sqsInventoryData.device_serial,
                            firmware = sqsInventoryData.firmware,
                            uptime = sqsInventoryData.uptime,
                            status = sqsInventoryData.device_status,
                            local = sqsInventoryData.location,
                            contact = sqsInventoryData.contact,
                            ip = sqsInventoryData.address,
                            host = sqsInventoryData.device_host,
                            color = sqsInventoryData.color,
                            type = sqsInventoryData.device_type,
                            mac = sqsInventoryData.mac_address
                        };

                        deserializedInventory.Add(inventory);
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "DeserializeSqsMessages");
                }
            }

            return deserializedInventory;
        }
        /// <summary>
        /// Sends one batch delete for every message passed in, using each message's receipt handle.
        /// An entry Id only has to be unique within the request, so the list index serves as the
        /// Id.
        /// </summary>
        public async Task DeleteSqsMessages(List<Message> messageList)
        {
            var deleteMessageRequest = new DeleteMessageBatchRequest
            {
                QueueUrl = Config.sqsReaderInventoryUrl,
                Entries = messageList.Select((msg, idx) => new DeleteMessageBatchRequestEntry
                {
                    Id = idx.ToString(),
                    ReceiptHandle = msg.ReceiptHandle
                }).ToList()
            };

            try
            {
                // Only exceptions are logged; per-entry results in the response are not read.
                await Config.sqsReaderSqsClient.DeleteMessageBatchAsync(deleteMessageRequest);
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, "Erro ao deletar mensagens da fila SQS - " + ex.Message, "DeleteSqsMessages");
            }
        }
    }
}
