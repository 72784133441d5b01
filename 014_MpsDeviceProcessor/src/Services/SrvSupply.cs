/*
 * Turns supply readings into stored supply records. SQS messages are read, mapped to Supply
 * objects and deleted in batches. Process groups a list of readings by partner and sends each
 * reading of a partner listed in Config.databaseCache, oldest first, through Validate. Validate
 * looks up the device, material, item and last stored record, and its result picks ProcessAdd for
 * a first reading, ProcessPair when only a last view record exists, or ProcessUpdate when a last
 * compare record exists. Those writers either start a new life-control cycle or carry the cycle
 * forward, computing CalculateCoverage before CalculateDateEnd because the latter reads the
 * coverage just set.
 */
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using Amazon.SQS.Model;
using Amazon.SQS;
using Newtonsoft.Json;

namespace MpsDeviceProcessor.Services
{
    /// <summary>
    /// Keeps no state besides a logger; every method creates its own DbSupply instead of sharing
    /// one.
    /// </summary>
    public class SrvSupply
    {
        private readonly Log log = new();

        /// <summary>
        /// Returns the size of the id list deleted for the last partner group whose queue delete
        /// succeeded, because processed is reassigned per group rather than summed; it stays 0
        /// unless queueReaderMode is database. volumeControl picks the volume queue table and is
        /// passed to Validate, which turns away devices whose volume flag differs from it.
        /// </summary>
        public int Process(List<Supply> dataList, bool volumeControl = false)
        {
            int processed = 0;

            try
            {
                DbSupply dbSupply = new();

                // GroupBy accepts a null partner as a key and OrderBy sorts it first; that group
                // then fails the check below and is only marked for deletion.
                var groupPartner = dataList.GroupBy(x => x.partner).OrderBy(x => x.Key);

                foreach (var partnerGroup in groupPartner)
                {
                    List<int> deleteIdList = new();

                    // Only a non-empty partner found in Config.databaseCache is processed; any
                    // other group has all its rows deleted from the queue without being read.
                    if (!String.IsNullOrEmpty(partnerGroup.Key) && Config.databaseCache.Contains(partnerGroup.Key))
                    {
                        // The weight is loaded once per partner and passed down to
                        // CalculateDateEnd through ProcessPair and ProcessUpdate.
                        var weight = dbSupply.GetSupplyWeight(partnerGroup.Key);

                        // Oldest first, so each reading is compared with the record written for
                        // the reading before it; Validate gives a reading no newer than the stored
                        // one the delete result.
                        var supplyOrder = partnerGroup.OrderBy(x => x.lastDate);

                        foreach (var supply in supplyOrder)
                        {
                            try
                            {
                                SupplyData supplyData = new();

                                supplyData.receivedSupply = supply;

                                // Validate fills in and returns the same SupplyData; a result
                                // other than add, pair or update dispatches nothing here.
                                supplyData = Validate(supplyData, volumeControl);

                                if (supplyData.result == ValidateResult.add)
                                {
                                    ProcessAdd(supplyData, partnerGroup.Key);
                                }
                                else if (supplyData.result == ValidateResult.pair)
                                {
                                    ProcessPair(supplyData, weight, partnerGroup.Key);
                                }
                                else if (supplyData.result == ValidateResult.update)
                                {
                                    ProcessUpdate(supplyData, weight, partnerGroup.Key);
                                }

                                // The id is queued for deletion whatever the result, including
                                // delete, error or no result at all. Validate catches its own
                                // exceptions, so only an exception from a Process* method skips
                                // this line and leaves the row in the queue for a later run.
                                deleteIdList.Add(supplyData.receivedSupply.id);
                            }
                            catch (Exception ex)
                            {
                                log.Add(LogType.error, $"Erro - Parceiro: {supply.partner}, Cliente: {supply.client}, IdDevice: {supply.idDevice}, ErrorMessage: {ex.Message}", "Process");
                            }
                        }
                    }
                    else
                    {
                        // Rows of a partner that is empty or not in Config.databaseCache are
                        // dropped unprocessed.
                        deleteIdList.AddRange(partnerGroup.Select(x => x.id));
                    }

                    // Queue rows are deleted only when queueReaderMode is database; in other modes
                    // the queue is left as it is.
                    if (deleteIdList.Count > 0 && Config.queueReaderMode == ReaderMode.database)
                    {
                        if (volumeControl)
                        {
                            // The delete runs once per partner group, after all its readings have
                            // been handled.
                            if (dbSupply.DeleteQueueVolumeList(deleteIdList))
                            {
                                processed = deleteIdList.Count;
                            }
                        }
                        else
                        {
                            if (dbSupply.DeleteQueueList(deleteIdList))
                            {
                                processed = deleteIdList.Count;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception outside the per-reading catch, for example from GetSupplyWeight,
                // stops the remaining partner groups; groups already deleted stay counted.
                log.Add(LogType.error, ex.Message, "Process");
            }

            return processed;
        }

        /// <summary>
        /// Handles the first reading of a supply, when no compare or view record exists.
        /// </summary>
        private void ProcessAdd(SupplyData supplyData, string partner)
        {
            DbSupply dbSupply = new();

            // A zero level writes nothing, so the next reading for this supply is classed add
            // again.
            if (supplyData.receivedSupply.level == 0)
            {
                return;
            }

            // Starting values of a new cycle: the reading is both first and last point, so
            // printedPages is 0, coverage takes the default 5 and the end date is lastDate plus 35
            // days until a later reading gives a counter span.
            supplyData.receivedSupply.idLifeControl = GenerateLifeControl(partner);
            supplyData.receivedSupply.firstDate = supplyData.receivedSupply.lastDate;
            supplyData.receivedSupply.firstCount = supplyData.receivedSupply.lastCount;
            supplyData.receivedSupply.coverage = 5;
            supplyData.receivedSupply.dateEnd = supplyData.receivedSupply.lastDate.AddDays(35);
            supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
            supplyData.receivedSupply.printedPages = 0;

            // The same reading is written as view, compare and prod record, in that order.
            dbSupply.AddView(supplyData.receivedSupply);
            dbSupply.AddCompare(supplyData.receivedSupply);
            dbSupply.AddProd(supplyData.receivedSupply);
        }

        /// <summary>
        /// Used when no compare record exists yet but a view record does, so the compare record is
        /// added, not updated. Three cases: a zero level keeps the cycle and writes only prod; a
        /// level jump of more than 2 points starts a new cycle and books a supply change; any other
        /// reading continues the cycle.
        /// </summary>
        private void ProcessPair(SupplyData supplyData, SupplyWeight supplyWeight, string partner)
        {
            DbSupply dbSupply = new();
            string processResult = string.Empty;

            // Zero-level case: the cycle's first date, first count and life-control id are carried
            // over from the last record.
            if (supplyData.receivedSupply.level == 0)
            {
                supplyData.receivedSupply.firstDate = supplyData.lastSupply.firstDate;
                supplyData.receivedSupply.firstCount = supplyData.lastSupply.firstCount;
                supplyData.receivedSupply.idLifeControl = supplyData.lastSupply.idLifeControl;
                // Taken before the counter check below, so a counter that went back gives a
                // negative figure: first count 1000 and received 900 give -100, and it is not
                // recomputed after lastCount is raised.
                supplyData.receivedSupply.printedPages = supplyData.receivedSupply.lastCount - supplyData.lastSupply.firstCount;

                // A last levelIn of 0 or less means no starting level was kept, so the current
                // level is used instead.
                if (supplyData.lastSupply.levelIn <= 0)
                {
                    supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                }
                else
                {
                    supplyData.receivedSupply.levelIn = supplyData.lastSupply.levelIn;
                }

                // A counter lower than the stored one keeps the stored counter, coverage and end
                // date instead of computing from a shrinking page count.
                if (supplyData.receivedSupply.lastCount < supplyData.lastSupply.lastCount)
                {
                    supplyData.receivedSupply.lastCount = supplyData.lastSupply.lastCount;
                    supplyData.receivedSupply.coverage = supplyData.lastSupply.coverage;
                    supplyData.receivedSupply.dateEnd = supplyData.lastSupply.dateEnd;
                }
                else
                {
                    // Coverage must be set before CalculateDateEnd, which divides by it.
                    // CalculateCoverage also raises a level below 1 to 1 on this reading, so the
                    // zero-level record is saved with level 1 on this path.
                    supplyData.receivedSupply.coverage = CalculateCoverage(supplyData);
                    supplyData.receivedSupply.dateEnd = CalculateDateEnd(supplyData, supplyWeight);
                }

                processResult = "zero-level";
            }
            else if (supplyData.receivedSupply.level > supplyData.lastSupply.level && (supplyData.receivedSupply.level - supplyData.lastSupply.level) > 2)
            {
                // The last view record and stock are read before any write, so the change record
                // holds the state before this reading.
                Supply viewBefore = dbSupply.GetLastView(supplyData.receivedSupply);
                SupplyStock stockBefore = dbSupply.GetSupplyStock(supplyData.receivedSupply);

                // One unit is debited only when a stock row exists with quantity above 0: qtd 3
                // gives preDebit 3 and posDebit 2. origin is set to "sim" only when the stock
                // update reports success.
                if (stockBefore.id > 0 && stockBefore.qtd > 0)
                {
                    stockBefore.preDebit = stockBefore.qtd;
                    stockBefore.posDebit = stockBefore.qtd - 1;

                    if (dbSupply.UpdateSupplyStock(supplyData.receivedSupply, stockBefore))
                    {
                        stockBefore.origin = "sim";
                    }
                }

                // A failed change record is only logged as a warning; the new cycle below still
                // starts.
                if (!dbSupply.AddChangeSupply(supplyData.receivedSupply, viewBefore, stockBefore))
                {
                    log.Add(LogType.warning, "Erro ao tentar realizar a troca do suprimento", "ProcessPair");
                }

                // Same starting values as ProcessAdd, with a fresh life-control id for the new
                // cycle.
                supplyData.receivedSupply.idLifeControl = GenerateLifeControl(partner);
                supplyData.receivedSupply.firstDate = supplyData.receivedSupply.lastDate;
                supplyData.receivedSupply.firstCount = supplyData.receivedSupply.lastCount;
                supplyData.receivedSupply.coverage = 5;
                supplyData.receivedSupply.dateEnd = supplyData.receivedSupply.lastDate.AddDays(35);
                supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                supplyData.receivedSupply.printedPages = 0;

                processResult = "change";
            }
            else
            {
                // Plain pair case: same carry-over and counter handling as the zero-level branch,
                // with a non-zero level.
                supplyData.receivedSupply.firstDate = supplyData.lastSupply.firstDate;
                supplyData.receivedSupply.firstCount = supplyData.lastSupply.firstCount;
                supplyData.receivedSupply.idLifeControl = supplyData.lastSupply.idLifeControl;
                supplyData.receivedSupply.printedPages = supplyData.receivedSupply.lastCount - supplyData.lastSupply.firstCount;

                if (supplyData.lastSupply.levelIn <= 0)
                {
                    supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                }
                else
                {
                    supplyData.receivedSupply.levelIn = supplyData.lastSupply.levelIn;
                }

                if (supplyData.receivedSupply.lastCount < supplyData.lastSupply.lastCount)
                {
                    supplyData.receivedSupply.lastCount = supplyData.lastSupply.lastCount;
                    supplyData.receivedSupply.coverage = supplyData.lastSupply.coverage;
                    supplyData.receivedSupply.dateEnd = supplyData.lastSupply.dateEnd;
                }
                else
                {
                    supplyData.receivedSupply.coverage = CalculateCoverage(supplyData);
                    supplyData.receivedSupply.dateEnd = CalculateDateEnd(supplyData, supplyWeight);
                }

                processResult = "pair";
            }

            // Change and pair both add the compare record, which did not exist, and insert or
            // update the prod record depending on whether it exists.
            if (processResult == "change" || processResult == "pair")
            {
                dbSupply.AddCompare(supplyData.receivedSupply);

                if (!dbSupply.ProdExists(supplyData.receivedSupply))
                {
                    dbSupply.AddProd(supplyData.receivedSupply);
                }
                else
                {
                    dbSupply.UpdateProd(supplyData.receivedSupply);
                }

                // A view record is added only when the level moved, so repeated readings at the
                // same level add no view rows.
                if (supplyData.receivedSupply.level != supplyData.lastSupply.level)
                {
                    dbSupply.AddView(supplyData.receivedSupply);
                }
            }
            else if (processResult == "zero-level")
            {
                if (!dbSupply.ProdExists(supplyData.receivedSupply))
                {
                    dbSupply.AddProd(supplyData.receivedSupply);
                }
                else
                {
                    dbSupply.UpdateProd(supplyData.receivedSupply);
                }
            }
        }

        /// <summary>
        /// Same three cases and carry-over rules as ProcessPair, used when a compare record already
        /// exists; the compare record is therefore updated, not added, and the plain case is named
        /// update.
        /// </summary>
        private void ProcessUpdate(SupplyData supplyData, SupplyWeight supplyWeight, string partner)
        {
            DbSupply dbSupply = new();
            string processResult = string.Empty;

            // Zero-level case: the cycle is kept and, further down, only the prod record is
            // written.
            if (supplyData.receivedSupply.level == 0)
            {
                supplyData.receivedSupply.firstDate = supplyData.lastSupply.firstDate;
                supplyData.receivedSupply.firstCount = supplyData.lastSupply.firstCount;
                supplyData.receivedSupply.idLifeControl = supplyData.lastSupply.idLifeControl;
                supplyData.receivedSupply.printedPages = supplyData.receivedSupply.lastCount - supplyData.lastSupply.firstCount;

                if (supplyData.lastSupply.levelIn <= 0)
                {
                    supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                }
                else
                {
                    supplyData.receivedSupply.levelIn = supplyData.lastSupply.levelIn;
                }

                if (supplyData.receivedSupply.lastCount < supplyData.lastSupply.lastCount)
                {
                    supplyData.receivedSupply.lastCount = supplyData.lastSupply.lastCount;
                    supplyData.receivedSupply.coverage = supplyData.lastSupply.coverage;
                    supplyData.receivedSupply.dateEnd = supplyData.lastSupply.dateEnd;
                }
                else
                {
                    supplyData.receivedSupply.coverage = CalculateCoverage(supplyData);
                    supplyData.receivedSupply.dateEnd = CalculateDateEnd(supplyData, supplyWeight);
                }

                processResult = "zero-level";
            }
            else if (supplyData.receivedSupply.level > supplyData.lastSupply.level && (supplyData.receivedSupply.level - supplyData.lastSupply.level) > 2)
            {
                Supply viewBefore = dbSupply.GetLastView(supplyData.receivedSupply);
                SupplyStock stockBefore = dbSupply.GetSupplyStock(supplyData.receivedSupply);

                // One stock unit is debited only when a stock row with quantity above 0 exists;
                // origin becomes "sim" only if that update succeeds.
                if (stockBefore.id > 0 && stockBefore.qtd > 0)
                {
                    stockBefore.preDebit = stockBefore.qtd;
                    stockBefore.posDebit = stockBefore.qtd - 1;

                    if (dbSupply.UpdateSupplyStock(supplyData.receivedSupply, stockBefore))
                    {
                        stockBefore.origin = "sim";
                    }
                }

                if (!dbSupply.AddChangeSupply(supplyData.receivedSupply, viewBefore, stockBefore))
                {
                    log.Add(LogType.warning, "Erro ao tentar realizar a troca do suprimento", "ProcessUpdate");
                }

                supplyData.receivedSupply.idLifeControl = GenerateLifeControl(partner);
                supplyData.receivedSupply.firstDate = supplyData.receivedSupply.lastDate;
                supplyData.receivedSupply.firstCount = supplyData.receivedSupply.lastCount;
                supplyData.receivedSupply.coverage = 5;
                supplyData.receivedSupply.dateEnd = supplyData.receivedSupply.lastDate.AddDays(35);
                supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                supplyData.receivedSupply.printedPages = 0;

                processResult = "change";
            }
            else
            {
                // Plain update case: the cycle's first date, first count and life-control id come
                // from the last record.
                supplyData.receivedSupply.firstDate = supplyData.lastSupply.firstDate;
                supplyData.receivedSupply.firstCount = supplyData.lastSupply.firstCount;
                supplyData.receivedSupply.idLifeControl = supplyData.lastSupply.idLifeControl;
                supplyData.receivedSupply.printedPages = supplyData.receivedSupply.lastCount - supplyData.lastSupply.firstCount;

                if (supplyData.lastSupply.levelIn <= 0)
                {
                    supplyData.receivedSupply.levelIn = supplyData.receivedSupply.level;
                }
                else
                {
                    supplyData.receivedSupply.levelIn = supplyData.lastSupply.levelIn;
                }

                // A counter lower than the stored one keeps the stored counter, coverage and end
                // date; otherwise coverage is computed first because CalculateDateEnd divides by
                // it.
                if (supplyData.receivedSupply.lastCount < supplyData.lastSupply.lastCount)
                {
                    supplyData.receivedSupply.lastCount = supplyData.lastSupply.lastCount;
                    supplyData.receivedSupply.coverage = supplyData.lastSupply.coverage;
                    supplyData.receivedSupply.dateEnd = supplyData.lastSupply.dateEnd;
                }
                else
                {
                    supplyData.receivedSupply.coverage = CalculateCoverage(supplyData);
                    supplyData.receivedSupply.dateEnd = CalculateDateEnd(supplyData, supplyWeight);
                }

                processResult = "update";
            }

            // Change and update both overwrite the existing compare record and insert or update
            // the prod record.
            if (processResult == "change" || processResult == "update")
            {
                dbSupply.UpdateCompare(supplyData.receivedSupply);

                if (!dbSupply.ProdExists(supplyData.receivedSupply))
                {
                    dbSupply.AddProd(supplyData.receivedSupply);
                }
                else
                {
                    dbSupply.UpdateProd(supplyData.receivedSupply);
                }

                // A view record is added only when the level changed from the last one.
                if (supplyData.receivedSupply.level != supplyData.lastSupply.level)
                {
                    dbSupply.AddView(supplyData.receivedSupply);
                }
            }
            else if (processResult == "zero-level")
            {
                if (!dbSupply.ProdExists(supplyData.receivedSupply))
                {
                    dbSupply.AddProd(supplyData.receivedSupply);
                }
                else
                {
                    dbSupply.UpdateProd(supplyData.receivedSupply);
                }
            }
        }

        /// <summary>
        /// Fills the reading with ids, material type, item and capacity, then sets the result from
        /// the last stored record. When any lookup fails it returns without setting a result;
        /// Process then dispatches nothing but still deletes the queue row.
        /// </summary>
        private SupplyData Validate(SupplyData supplyData, bool volumeControl)
        {
            try
            {
                DbSupply dbSupply = new();

                SupplyDeviceData deviceData = dbSupply.GetSupplyDeviceData(supplyData.receivedSupply);

                // The device must be found with non-zero ids, both client and device status must
                // equal "a", and the device's volume flag must match volumeControl, so normal and
                // volume readings are handled by separate calls.
                if (deviceData == null || deviceData.idDevice == 0 || deviceData.idClient == 0 ||
                   deviceData.clientStatus != "a" || deviceData.deviceStatus != "a" || deviceData.deviceVolumeControl != volumeControl)
                {
                    return supplyData;
                }

                // The ids are copied onto the reading before the next lookups, which take the
                // reading as their key.
                supplyData.receivedSupply.idClient = deviceData.idClient;
                supplyData.receivedSupply.idDevice = deviceData.idDevice;
                supplyData.receivedSupply.idDeviceModel = deviceData.deviceIdModel;
                supplyData.receivedSupply.idStock = deviceData.deviceIdStock;

                MaterialType material = dbSupply.GetMaterialType(supplyData.receivedSupply);

                if (material.id <= 0)
                {
                    return supplyData;
                }

                supplyData.receivedSupply.idType = material.id;

                // A per-item exception takes precedence over the standard item; a standard item is
                // looked up only when no exception row is found.
                ItemStandardException standardException = dbSupply.GetItemStandardException(supplyData.receivedSupply);

                if (standardException.id <= 0)
                {
                    ItemStandard standard = dbSupply.GetItemStandard(supplyData.receivedSupply);

                    if (standard.id <= 0)
                    {
                        return supplyData;
                    }

                    supplyData.receivedSupply.idItem = standard.idItem;
                }
                else
                {
                    supplyData.receivedSupply.idItem = standardException.idItem;
                }

                Item item = dbSupply.GetItem(supplyData.receivedSupply);

                if (item.id <= 0)
                {
                    return supplyData;
                }

                // Capacity feeds both CalculateCoverage and CalculateDateEnd.
                supplyData.receivedSupply.capacity = item.capacity;

                // The compare record is tried first and the view record second; which one is found
                // decides between update and pair.
                supplyData.lastSupply = dbSupply.GetLastCompare(supplyData.receivedSupply);

                if (supplyData.lastSupply.id == 0)
                {
                    supplyData.lastSupply = dbSupply.GetLastView(supplyData.receivedSupply);

                    if (supplyData.lastSupply.id == 0)
                    {
                        supplyData.result = ValidateResult.add;
                        return supplyData;
                    }

                    // Both delete branches together require a reading more than 30 minutes newer
                    // than the stored one: stored 10:00 with received 10:25 is deleted, while
                    // 10:31 gives pair.
                    if (supplyData.receivedSupply.lastDate <= supplyData.lastSupply.lastDate)
                    {
                        supplyData.result = ValidateResult.delete;
                    }
                    else if (supplyData.receivedSupply.lastDate <= supplyData.lastSupply.lastDate.AddMinutes(30))
                    {
                        supplyData.result = ValidateResult.delete;
                    }
                    else
                    {
                        supplyData.result = ValidateResult.pair;
                    }

                    return supplyData;
                }

                // Same 30-minute rule against the compare record; a newer reading gives update.
                if (supplyData.receivedSupply.lastDate <= supplyData.lastSupply.lastDate)
                {
                    supplyData.result = ValidateResult.delete;
                }
                else if (supplyData.receivedSupply.lastDate <= supplyData.lastSupply.lastDate.AddMinutes(30))
                {
                    supplyData.result = ValidateResult.delete;
                }
                else
                {
                    supplyData.result = ValidateResult.update;
                }
            }
            catch (Exception ex)
            {
                // Any exception from the lookups marks the reading error, which Process dispatches
                // to no writer.
                log.Add(LogType.error, $"Erro ao tentar realizar a validação - Parceiro: {supplyData.receivedSupply.partner}, Cliente: {supplyData.receivedSupply.client}, Serial: {supplyData.receivedSupply.deviceSerial}, ErrorMessage: {ex.Message} ", "Validate");
                supplyData.result = ValidateResult.error;
            }

            return supplyData;
        }

        /// <summary>
        /// Draws random ids until one is unused for the partner. Random.Next excludes its upper
        /// bound, so ids lie from 1000000000 to 1999999999, inside the int range. A new Random is
        /// created on each attempt.
        /// </summary>
        private int GenerateLifeControl(string partner)
        {
            int result = 0;

            DbSupply dbSupply = new();

            do
            {
                Random random = new();
                result = random.Next(1000000000, 2000000000);

            } while (dbSupply.LifeControlExists(result, partner));

            return result;
        }

        /// <summary>
        /// Estimates coverage as the percentage of the supply used per printed page, based on the
        /// level drop and counter span since the cycle started. It falls back to the last record's
        /// coverage, and to 5 only if reading that record throws. The result is capped at 100 and
        /// rounded to 2 decimals.
        /// </summary>
        public double CalculateCoverage(SupplyData supplyData)
        {
            double result = 5;
        
            try
            {
                result = supplyData.lastSupply.coverage;
        
                // Raises a level below 1 to 1 on the reading itself, so the change persists in
                // what the caller saves. A received 0 against a last level of 1 then counts as an
                // unchanged level.
                if (supplyData.receivedSupply.level < 1)
                {
                    supplyData.receivedSupply.level = 1;
                }
        
                // A result is computed only when the level dropped since levelIn and the counter
                // advanced since firstCount; otherwise the last coverage stands.
                if ((supplyData.receivedSupply.levelIn - supplyData.receivedSupply.level) > 0 &&
                    ((supplyData.receivedSupply.lastCount - supplyData.receivedSupply.firstCount) > 0))
                {
                    // An unchanged level keeps the previous coverage rather than spreading the
                    // same drop over more pages.
                    if (supplyData.receivedSupply.level == supplyData.lastSupply.level)
                    {
                        return Math.Round(result, 2);
                    }
        
                    // Example: capacity 10000, levelIn 100 and level 60 give 100 * 40 = 4000 used,
                    // 4000 * 0.05 = 200, and over a counter span of 4000 pages 200 / 4000 * 100 =
                    // 5.0.
                    double onePercent = supplyData.receivedSupply.capacity / 100.0;
                    double energyUsed = onePercent * (supplyData.receivedSupply.levelIn - supplyData.receivedSupply.level);
                    double pagesSpent = energyUsed * 0.05;
        
                    result = (pagesSpent / (supplyData.receivedSupply.lastCount - supplyData.receivedSupply.firstCount)) * 100.0;
                }
        
                // Only the upper bound is enforced; values below 100 are kept as they are.
                if (result >= 100.0)
                {
                    result = 100.0;
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "CalculateCoverage");
            }

            return Math.Round(result, 2);
        }

        /// <summary>
        /// Predicts when the supply runs out from the pages printed per hour and the pages the
        /// remaining level allows. When a history average in days is known, the result is blended
        /// with it using the partner's prod and history weights. When no rate can be measured it
        /// keeps the last record's end date.
        /// </summary>
        public DateTime CalculateDateEnd(SupplyData supplyData, SupplyWeight supplyWeight)
        {
            DateTime result = DateTime.MinValue;

            try
            {
                DbSupply dbSupply = new();

                // Truncated to whole hours: a span of 1 hour 59 minutes counts as 1.
                int hours = (int)(supplyData.receivedSupply.lastDate - supplyData.receivedSupply.firstDate).TotalHours;
                int averageDays = dbSupply.GetAverageDays(supplyData.receivedSupply);

                // Under one hour of cycle or no printed pages gives no usable rate, so the last
                // end date is kept.
                if (hours >= 1 && supplyData.receivedSupply.printedPages > 0)
                {
                    // Integer division, raised to at least 1: 30 pages over 48 hours gives 0, then
                    // 1.
                    int pagesPerHour = supplyData.receivedSupply.printedPages / hours;

                    if (pagesPerHour <= 0)
                    {
                        pagesPerHour = 1;
                    }

                    // Example: capacity 10000 at level 50 gives 5000, then 250, and with coverage
                    // 5 it gives 250 / 0.05 = 5000 pages still available.
                    int energyLeft = (int)(supplyData.receivedSupply.capacity * (supplyData.receivedSupply.level / 100.0));
                    double pagesLeft = energyLeft * 0.05;
                    int pagesMaxAvailable = (int)(pagesLeft / (supplyData.receivedSupply.coverage / 100));

                    // With 5000 pages available at 50 pages per hour, 100 hours remain. If fewer
                    // pages are left than one hour's use, the end is set one hour after the last
                    // record's date.
                    if (pagesMaxAvailable >= pagesPerHour)
                    {
                        int prodHoursRemaining = pagesMaxAvailable / pagesPerHour;

                        result = supplyData.receivedSupply.lastDate.AddHours(prodHoursRemaining);

                        if (averageDays > 0)
                        {
                            // Expected end from history: cycle start plus the average days.
                            // historyHours goes negative once the cycle is older than that
                            // average.
                            DateTime firstTime = supplyData.receivedSupply.firstDate.AddDays(averageDays);

                            int historyHours = (int)(firstTime - supplyData.receivedSupply.lastDate).TotalHours;

                            // Weighted integer average: prod 100 and history 672 with weights 1
                            // and 1 give 386 hours. If the two weights sum to 0 the division
                            // throws and the catch keeps the last end date.
                            int hoursWeight = ((prodHoursRemaining * supplyWeight.prod) + (historyHours * supplyWeight.history)) / (supplyWeight.prod + supplyWeight.history);

                            result = supplyData.receivedSupply.lastDate.AddHours(hoursWeight);

                            // A weighted result before the reading's date falls back to the
                            // production-only estimate.
                            if (DateTime.Compare(result, supplyData.receivedSupply.lastDate) < 0)
                            {
                                result = supplyData.receivedSupply.lastDate.AddHours(prodHoursRemaining);
                            }
                        }
                        else
                        {
                            result = supplyData.receivedSupply.lastDate.AddHours(prodHoursRemaining);
                        }
                    }
                    else
                    {
                        // This uses the last record's date, not the received reading's date.
                        result = supplyData.lastSupply.lastDate.AddHours(1);
                    }
                }
                else
                {
                    result = supplyData.lastSupply.dateEnd;
                }
            }
            catch (Exception)
            {
                // Any failure, such as a division by zero, keeps the last record's end date.
                result = supplyData.lastSupply.dateEnd;
            }

            return result;
        }

        /// <summary>
        /// Receives one batch from the volume or normal supply queue, with the size and long-poll
        /// wait from Config. It returns an empty list when nothing arrives or the call fails; the
        /// failure is only logged.
        /// </summary>
        public async Task<List<Amazon.SQS.Model.Message>> ReadSqsMessages(bool volumeControl = false)
        {
            Log log = new Log();
            var result = new List<Amazon.SQS.Model.Message> ();

            try
            {
                // Configura a requisição para a fila SQS

                var request = new ReceiveMessageRequest
                {
                    QueueUrl = volumeControl ? Config.sqsReaderSupplyVolumeUrl : Config.sqsReaderSupplyUrl,
                    MaxNumberOfMessages = Config.sqsReaderMaxNumberOfMessages,  // Quantidade de mensagens a processar por vez
                    WaitTimeSeconds = Config.sqsReaderSecondsToWaitMessages  // Tempo de espera para polling longo
                };

                // Recebe as mensagens da fila

                var response = await Config.sqsReaderSqsClient.ReceiveMessageAsync(request);

                if (response != null && response.Messages != null && response.Messages.Count > 0)
                {
                    result = response.Messages;
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "ReadSqsMessages");
            }

            return result;
        }

        /// <summary>
        /// Maps each non-empty JSON body to a Supply. A message whose body is empty or fails to
        /// parse is skipped (a parse failure is logged), so the result can be shorter than the
        /// input and its positions need not match the messages.
        /// </summary>
        public async Task<List<Supply>> DeserializeSqsMessages(List<Amazon.SQS.Model.Message> messageList)
        {
            Log log = new Log();
            List<Supply> result = new List<Supply>();

            foreach (var message in messageList)
            {
                try
                {
                    if (String.IsNullOrEmpty(message.Body) == false)
                    {
                        // Converte o corpo da mensagem (JSON) para um objeto C#

                        var data = JsonConvert.DeserializeObject<SqsSupplyData>(message.Body);

                        // The JSON fields are renamed onto Supply: customer becomes client,
                        // supply_load becomes level, supply_page_counter becomes lastCount and
                        // reading_at becomes lastDate. All other Supply fields keep their defaults
                        // until Validate and the Process* methods fill them.
                        Supply supply = new Supply()
                        {
                            id = data.id,
                            partner = data.partner,
                            client = data.customer,
                            deviceSerial = data.device_serial,
                            type = data.supply_type,
                            color = data.supply_color,
                            lastCount = data.supply_page_counter,
                            serial = data.supply_serial,
                            level = data.supply_load,
                            lastDate = data.reading_at,

                        };

                        result.Add(supply);
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "DeserializeSqsMessages");
                }
            }

            return result;
        }

        /// <summary>
        /// Deletes every message handle it is given from the volume or normal queue in a single
        /// batch, whether or not its reading was stored. Entry ids are the list positions, which
        /// keeps them unique within the batch. SQS accepts at most ten entries per batch.
        /// </summary>
        public async Task DeleteSqsMessages(List<Amazon.SQS.Model.Message> messageList, bool volumeControl = false)
        {
            Log log = new Log();

            var request = new DeleteMessageBatchRequest
            {
                QueueUrl = volumeControl ? Config.sqsReaderSupplyVolumeUrl : Config.sqsReaderSupplyUrl,
                Entries = messageList.Select((msg, idx) => new DeleteMessageBatchRequestEntry
                {
                    Id = idx.ToString(),
                    ReceiptHandle = msg.ReceiptHandle
                }).ToList()
            };

            // Only a thrown exception is logged here; the response is not read.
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
