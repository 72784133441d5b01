/*
 * Moves counter readings out of two MySQL queue tables, mps_queue_counters and
 * mps_queue_delay_counters, and writes them into per-partner tables: contador, contador_prod,
 * contador_resumo, contador_reset, notificacao and notificacao_contador. Queue rows are fetched
 * either fresh (queue_status 0 for one thread) or for reprocessing (queue_status above 0), then
 * deleted by id or have queue_status incremented, and old reprocess rows are purged by creation
 * day. Queue methods get their connection from DbAccess.DataConnect; partner methods call
 * DbAccess.PartnerConnect with a Counter's partner or an explicit database string. Every write
 * runs in a loop that retries only on deadlocks, for up to Config.dbConfigErrorRetries attempts
 * with a sleep between them, while reads make a single attempt. Exceptions from building and
 * running statements are caught and logged through the shared Log, and surface as false, 0, an
 * empty or partial list, or default values.
 */
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using MySql.Data.MySqlClient;

namespace MpsDeviceProcessor.Database
{
    /// <summary>
    /// Holds no state besides its logger, so each call stands alone: it builds its own DbAccess,
    /// command and connection and disposes the command and connection before returning.
    /// </summary>
    public class DbCounter
    {
        /// <summary>
        /// One Log for the whole instance; every catch block writes to it with the method's own
        /// name as the last argument, so each entry shows which statement failed.
        /// </summary>
        private readonly Log log = new Log();

        /// <summary>
        /// Retorna uma lista com dados da tabela mps_queue_counters
        /// </summary>
        public List<Counter> GetQueueCounterList(int thread, int maxRows, bool reprocess)
        {
            // Rows are appended as they are read, so an exception partway through leaves the
            // earlier rows in the list and that partial list is returned. A counter_value too
            // large for Int32 is one such exception.
            List<Counter> dataList = [];
            try
            {
                // Created inside the try, so a failure to build it is logged like any query error;
                // DataConnect on it supplies the queue-side connection.
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    // CommandTimeout is in seconds; every statement in this class uses the same
                    // configured value.
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Normal mode picks rows nobody has touched yet (queue_status 0) that belong
                    // to this worker thread, lowest ids first. Reprocess mode, in the else branch,
                    // takes any row whose status was raised by UpdateQueueStatusList.
                    if (!reprocess)
                    {
                        // maxRows goes into LIMIT as its decimal text, e.g. 500 gives LIMIT 500;
                        // only the thread number is bound as a parameter.
                        oCommand.CommandText = "SELECT id, partner, customer, reading_at, device_serial, counter_type, counter_name, counter_value, updated_at FROM mps_queue_counters WHERE queue_status = 0 AND thread = @thread ORDER BY id LIMIT " + maxRows.ToString();
                        // @thread is bound only in this branch. The reprocess query ignores
                        // thread, so a reprocess call can return rows from every thread, ordered
                        // by queue_status so rows incremented fewer times come first.
                        oCommand.Parameters.AddWithValue("@thread", thread);
                    }
                    else
                        oCommand.CommandText = "SELECT id, partner, customer, reading_at, device_serial, counter_type, counter_name, counter_value, updated_at FROM mps_queue_counters WHERE queue_status > 0 ORDER BY queue_status LIMIT " + maxRows.ToString();
                    // Disposing the connection here closes it as soon as the reader finishes, so
                    // nothing stays open between calls.
                    using (oCommand.Connection = oDbAccess.DataConnect())
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                // Database nulls become neutral values: strings become empty, id
                                // and counter_value become 0, and timestamps become
                                // DateTime.MinValue. customer fills client, reading_at fills
                                // lastCollectTime and updated_at fills lastUpdateTime; idClient
                                // and idDevice are not set here.
                                dataList.Add(new Counter
                                {
                                    id = (dr["id"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id"]),
                                    partner = dr["partner"] as string ?? string.Empty,
                                    client = dr["customer"] as string ?? string.Empty,
                                    lastCollectTime = (dr["reading_at"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["reading_at"]),
                                    serial = dr["device_serial"] as string ?? string.Empty,
                                    type = dr["counter_type"] as string ?? string.Empty,
                                    name = dr["counter_name"] as string ?? string.Empty,
                                    value = (dr["counter_value"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["counter_value"]),
                                    lastUpdateTime = dr["updated_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["updated_at"])
                                });
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Logged once with no retry, even for a deadlock; the caller only sees a shorter
                // or empty list.
                log.Add(LogType.error, e.Message, "GetQueueCounterList");
            }

            // An empty list therefore means either no pending rows or a failure before the first
            // row was read.
            return dataList;
        }

        /// <summary>
        /// Retorna uma lista com dados da tabela mps_queue_delay_counters
        /// </summary>
        public List<Counter> GetDelayQueueCounterList(int thread, int maxRows, bool reprocess)
        {
            // Same logic as GetQueueCounterList, against mps_queue_delay_counters, filling Counter
            // identically.
            List<Counter> dataList = [];
            try
            {
                // A new DbAccess per call, inside the try so its failures are logged too.
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Normal mode wants status 0 for one thread; reprocess mode wants every row
                    // with status above 0, whatever its thread.
                    if (!reprocess)
                    {
                        // Lowest ids first, at most maxRows rows, e.g. maxRows 200 gives LIMIT
                        // 200.
                        oCommand.CommandText = "SELECT id, partner, customer, reading_at, device_serial, counter_type, counter_name, counter_value, updated_at FROM mps_queue_delay_counters WHERE queue_status = 0 AND thread = @thread ORDER BY id LIMIT " + maxRows.ToString();
                        // Bound only for normal mode; the reprocess text has no @thread
                        // placeholder.
                        oCommand.Parameters.AddWithValue("@thread", thread);
                    }
                    else
                        oCommand.CommandText = "SELECT id, partner, customer, reading_at, device_serial, counter_type, counter_name, counter_value, updated_at FROM mps_queue_delay_counters WHERE queue_status > 0 ORDER BY queue_status LIMIT " + maxRows.ToString();
                    // The connection is disposed once the reader is done.
                    using (oCommand.Connection = oDbAccess.DataConnect())
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                // Same null mapping as the main queue: empty strings, 0 for
                                // numbers, DateTime.MinValue for timestamps; idClient and idDevice
                                // stay unset.
                                dataList.Add(new Counter
                                {
                                    id = (dr["id"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id"]),
                                    partner = dr["partner"] as string ?? string.Empty,
                                    client = dr["customer"] as string ?? string.Empty,
                                    lastCollectTime = (dr["reading_at"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["reading_at"]),
                                    serial = dr["device_serial"] as string ?? string.Empty,
                                    type = dr["counter_type"] as string ?? string.Empty,
                                    name = dr["counter_name"] as string ?? string.Empty,
                                    value = (dr["counter_value"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["counter_value"]),
                                    lastUpdateTime = dr["updated_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["updated_at"])
                                });
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Any failure ends the read; rows read before it are still returned.
                log.Add(LogType.error, e.Message, "GetDelayQueueCounterList");
            }

            return dataList;
        }

        /// <summary>
        /// Remove registros em reprocessamento criados antes da data limite
        /// <para>Retorna a quantidade de linhas afetadas</para>
        /// </summary>
        public int ClearReprocessCounterList(DateTime limitDate, int maxRows)
        {
            // Stays 0 unless the DELETE completes, so a failed or exhausted run reports no rows
            // removed.
            int retVar = 0;
            // Counts failed attempts only; with dbConfigErrorRetries = 3 the statement runs at
            // most three times.
            int retryCount = 0;

            // If dbConfigErrorRetries is 0 or less the body never runs and 0 is returned without
            // touching the database.
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    // DbAccess and command are rebuilt on each attempt, so a retry starts with
                    // fresh parameters and a fresh connection.
                    DbAccess oDbAccess = new();
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Both sides go through DATE(), so only the calendar day of limitDate
                        // matters: rows created on any earlier day qualify, rows created on that
                        // same day do not. Only rows already in reprocess (queue_status above 0)
                        // are removed, and LIMIT caps one call at maxRows rows, so a larger
                        // backlog takes several calls.
                        oCommand.CommandText = "DELETE FROM mps_queue_counters WHERE queue_status > 0 AND DATE(created_at) < DATE(@created_at) LIMIT " + maxRows.ToString();
                        // limitDate's time of day has no effect, because of the DATE() around the
                        // parameter.
                        oCommand.Parameters.AddWithValue("@created_at", limitDate);
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // ExecuteNonQuery returns the number of deleted rows, which becomes
                            // the return value; a result below maxRows means nothing older was
                            // left.
                            retVar = oCommand.ExecuteNonQuery();
                        }
                    }
                    // Success must leave the loop: retryCount only grows on errors, so without
                    // this break the DELETE would repeat indefinitely.
                    break;
                }
                catch (MySqlException e)
                {
                    // Incremented before the check, so the attempt number shown in the warning
                    // starts at 1.
                    retryCount++;
                    // MySQL error 1213 is a deadlock, where the server rolled the statement back.
                    // Only this error is retried; every other MySqlException breaks out at once.
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "ClearReprocessCounterList");
                        // Trace with 3 retries: deadlocks on attempts 1 and 2 sleep and loop, and
                        // a deadlock on attempt 3 logs this error. The while test 3 < 3 then ends
                        // the loop, so there is no sleep after the final try.
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "ClearReprocessCounterList");
                        }
                        else
                        {
                            // Configured seconds times 1000 gives milliseconds, e.g. 2 becomes
                            // 2000 ms; the calling thread blocks for that long.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock database errors (syntax, constraint, connection) are logged
                        // once and end the loop with retVar still 0.
                        log.Add(LogType.error, e.Message, "ClearReprocessCounterList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Exceptions that are not MySqlException are never retried; they are logged
                    // and the method returns 0.
                    log.Add(LogType.error, e.Message, "ClearReprocessCounterList");
                    break;
                }
            }

            // The row count from the successful attempt, or 0.
            return retVar;
        }

        /// <summary>
        /// Remove registros em reprocessamento criados antes da data limite
        /// <para>Retorna a quantidade de linhas afetadas</para>
        /// </summary>
        public int ClearDelayReprocessCounterList(DateTime limitDate, int maxRows)
        {
            // 0 unless the DELETE succeeds.
            int retVar = 0;
            // Failed attempts so far; at most dbConfigErrorRetries executions are made.
            int retryCount = 0;

            // Same deadlock retry loop as ClearReprocessCounterList, applied to the delay queue.
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    // Rebuilt per attempt, together with the command, so nothing from a failed
                    // attempt carries over.
                    DbAccess oDbAccess = new();
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Deletes reprocess rows of the delay queue created on days strictly
                        // before limitDate's day. LIMIT caps the batch, e.g. maxRows 1000 with
                        // 2500 old rows needs three calls: 1000, 1000, then 500.
                        oCommand.CommandText = "DELETE FROM mps_queue_delay_counters WHERE queue_status > 0 AND DATE(created_at) < DATE(@created_at) LIMIT " + maxRows.ToString();
                        oCommand.Parameters.AddWithValue("@created_at", limitDate);
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // Affected rows become the return value.
                            retVar = oCommand.ExecuteNonQuery();
                        }
                    }
                    // Required to stop the loop after success, since retryCount is not advanced
                    // there.
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;
                    // Deadlock: retried after a pause while attempts remain.
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "ClearDelayReprocessCounterList");
                        // On the last permitted attempt only the error is logged; the loop
                        // condition then fails and 0 is returned.
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "ClearDelayReprocessCounterList");
                        }
                        else
                        {
                            // Pause of dbConfigErrorSecondsToWait seconds before the next attempt.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors are reported once and end the loop.
                        log.Add(LogType.error, e.Message, "ClearDelayReprocessCounterList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Non-MySQL failures end the loop as well.
                    log.Add(LogType.error, e.Message, "ClearDelayReprocessCounterList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Remove uma lista de contadores da tabela mps_queue_counters
        /// </summary>
        public bool DeleteQueueCounterList(List<int> dataList)
        {
            // Stays false after exhausted deadlock retries or any other error; becomes true only
            // when the DELETE returns normally.
            bool retVar = false;
            int retryCount = 0;
            // Built once outside the try and reused by every attempt; each attempt still asks it
            // for a new connection. Because it sits outside the try, an exception from
            // constructing it is not caught here.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Ids are joined into the text, e.g. [5, 9, 12] gives IN (5,9,12). An
                        // empty list leaves IN (), which the server rejects, so the call logs the
                        // error and returns false.
                        oCommand.CommandText = "DELETE FROM mps_queue_counters WHERE id IN (" + string.Join(",", dataList) + ");";
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // The affected-row count is ignored, so ids that no longer exist still
                            // yield true.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    // Ends the loop after success.
                    break;
                }
                catch (MySqlException e)
                {
                    // Only MySQL errors reach the deadlock check; the attempt counter is advanced
                    // first.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteQueueCounterList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteQueueCounterList");
                        }
                        else
                        {
                            // Waits before repeating the same DELETE on a new connection.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Any other MySQL error is logged and gives false without retry.
                        log.Add(LogType.error, e.Message, "DeleteQueueCounterList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteQueueCounterList");
                    break;
                }
            }

            // true only if some attempt completed its DELETE.
            return retVar;
        }

        /// <summary>
        /// Remove uma lista de contadores da tabela mps_queue_delay_counters
        /// </summary>
        public bool DeleteDelayQueueCounterList(List<int> dataList)
        {
            // false until the DELETE completes on some attempt.
            bool retVar = false;
            int retryCount = 0;
            // One DbAccess is shared by all attempts of this call.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Same id-list DELETE as DeleteQueueCounterList, for the delay queue; the
                        // list must hold at least one id, or the statement text ends in IN () and
                        // fails.
                        oCommand.CommandText = "DELETE FROM mps_queue_delay_counters WHERE id IN (" + string.Join(",", dataList) + ");";
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // Row count not checked: deleting ids that are already gone still
                            // counts as success.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Attempt counter advanced on every MySQL error, deadlock or not.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteDelayQueueCounterList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteDelayQueueCounterList");
                        }
                        else
                        {
                            // The deadlock retry sleeps the configured number of seconds.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock error: logged and false returned.
                        log.Add(LogType.error, e.Message, "DeleteDelayQueueCounterList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteDelayQueueCounterList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Remove um contador da tabela mps_queue_counters
        /// </summary>
        public bool DeleteQueueCounter(int data)
        {
            // Turns true once the single-row DELETE finishes without throwing.
            bool retVar = false;
            int retryCount = 0;
            // Shared by all attempts; each attempt opens its own connection through it.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Single id bound as a parameter; an id that matches no row deletes
                        // nothing and the method still returns true.
                        oCommand.CommandText = "DELETE FROM mps_queue_counters WHERE id = @id;";
                        oCommand.Parameters.AddWithValue("@id", data);
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // No check on the affected-row count.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // The count includes this failure before it is compared with the limit.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteQueueCounter");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteQueueCounter");
                        }
                        else
                        {
                            // Waits before the next attempt.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock errors end the loop with false.
                        log.Add(LogType.error, e.Message, "DeleteQueueCounter");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteQueueCounter");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Remove um contador da tabela mps_queue_delay_counters
        /// </summary>
        public bool DeleteDelayQueueCounter(int data)
        {
            // false until the DELETE succeeds.
            bool retVar = false;
            int retryCount = 0;
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // One-row delete from the delay queue by id, same pattern as
                        // DeleteQueueCounter.
                        oCommand.CommandText = "DELETE FROM mps_queue_delay_counters WHERE id = @id;";
                        oCommand.Parameters.AddWithValue("@id", data);
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // Success regardless of whether a row matched.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Failed attempt recorded.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteDelayQueueCounter");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteDelayQueueCounter");
                        }
                        else
                        {
                            // Deadlock pause before retrying.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other database errors are not retried.
                        log.Add(LogType.error, e.Message, "DeleteDelayQueueCounter");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteDelayQueueCounter");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Atualiza a lista de registros com ID informado da tabela mps_queue_counters
        /// </summary>
        public bool UpdateQueueStatusList(List<int> idList)
        {
            // true only after the UPDATE completes.
            bool retVar = false;
            int retryCount = 0;
            // One DbAccess for all attempts of this call.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Increments rather than sets. A row read in normal mode with status 0
                        // becomes 1, which drops it from the normal query and places it in the
                        // reprocess query. A row failing again during reprocessing goes from 1 to
                        // 2 and sorts later under ORDER BY queue_status. An empty idList gives IN
                        // () and the call returns false.
                        oCommand.CommandText = "UPDATE mps_queue_counters SET queue_status = queue_status + 1 WHERE id IN (" + string.Join(",", idList) + ");";
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // Affected rows are not checked.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    // Leaves the loop after success; otherwise the increment would be applied
                    // again.
                    break;
                }
                catch (MySqlException e)
                {
                    // Counts the failure before deciding whether to retry.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "UpdateQueueStatusList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateQueueStatusList");
                        }
                        else
                        {
                            // Deadlock pause; the whole UPDATE is sent again afterwards.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors are logged and the method returns false.
                        log.Add(LogType.error, e.Message, "UpdateQueueStatusList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateQueueStatusList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Atualiza a lista de registros com ID informado da tabela mps_queue_delay_counters
        /// </summary>
        public bool UpdateDelayQueueStatusList(List<int> idList)
        {
            // false until the UPDATE succeeds.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess for all attempts.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Raises queue_status by one for each listed delay-queue row, moving
                        // status-0 rows into GetDelayQueueCounterList's reprocess set. A deadlock
                        // retry re-runs the same UPDATE, which is possible only because the failed
                        // attempt was rolled back.
                        oCommand.CommandText = "UPDATE mps_queue_delay_counters SET queue_status = queue_status + 1 WHERE id IN (" + string.Join(",", idList) + ");";
                        using (oCommand.Connection = oDbAccess.DataConnect())
                        {
                            // Result count ignored.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Failed attempt recorded before the deadlock test.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "UpdateDelayQueueStatusList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateDelayQueueStatusList");
                        }
                        else
                        {
                            // Sleeps before the next attempt.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock errors end the loop.
                        log.Add(LogType.error, e.Message, "UpdateDelayQueueStatusList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateDelayQueueStatusList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Adiciona uma lista de dados na tabela contador
        /// </summary>
        public bool AddList(List<Counter> dataList, string database)
        {
            // true only when the whole batch INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // One DbAccess serves every attempt; the command itself is rebuilt inside the try each
            // time.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using MySqlCommand oCommand = new();
                    // The command is a using declaration inside the try, so each attempt gets a
                    // new command with an empty parameter set and disposes it when the try block
                    // exits.
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // INSERT IGNORE makes MySQL skip rows that would break a unique key instead of
                    // failing the statement, and skipped rows are not reported back. All counters
                    // go in as one statement on one connection.
                    oCommand.CommandText = "INSERT IGNORE INTO contador (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento, numero_serie) VALUES ";

                    // Constrói a string de valores
                    var valuesList = new List<string>();
                    // Each row gets its own numbered placeholders. With two counters the text ends
                    // (@tipo_0, …, @numero_serie_0), (@tipo_1, …, @numero_serie_1), and seven
                    // parameters per row, 14 in all, are bound below. An empty list leaves the
                    // text ending in VALUES, which the server rejects, so the call returns false.
                    for (int i = 0; i < dataList.Count; i++)
                    {
                        valuesList.Add($"(@tipo_{i}, @descricao_{i}, @contador_{i}, @data_{i}, @cliente_id_cliente_{i}, @equipamento_id_equipamento_{i}, @numero_serie_{i})");
                    }
                    // Rows are separated by ", " so the statement stays a single multi-row INSERT.
                    oCommand.CommandText += string.Join(", ", valuesList);

                    // Adiciona os parâmetros com nomes únicos para cada registro
                    for (int i = 0; i < dataList.Count; i++)
                    {
                        // Indexes must match the placeholders built above: type goes to tipo, name
                        // to descricao, value to contador and lastCollectTime to data.
                        oCommand.Parameters.AddWithValue($"@tipo_{i}", dataList[i].type);
                        oCommand.Parameters.AddWithValue($"@descricao_{i}", dataList[i].name);
                        oCommand.Parameters.AddWithValue($"@contador_{i}", dataList[i].value);
                        oCommand.Parameters.AddWithValue($"@data_{i}", dataList[i].lastCollectTime);
                        // idClient and idDevice are not filled by the queue reads in this class,
                        // so each Counter needs them set before it reaches this call.
                        oCommand.Parameters.AddWithValue($"@cliente_id_cliente_{i}", dataList[i].idClient);
                        oCommand.Parameters.AddWithValue($"@equipamento_id_equipamento_{i}", dataList[i].idDevice);
                        oCommand.Parameters.AddWithValue($"@numero_serie_{i}", dataList[i].serial);
                    }

                    // The database argument picks the partner connection, so every counter in the
                    // list is written to that one partner; the partner field of each Counter is
                    // not consulted.
                    using (oCommand.Connection = oDbAccess.PartnerConnect(database))
                    {
                        oCommand.ExecuteNonQuery();
                    }
                    // Set only after ExecuteNonQuery returns, so true means the statement ran,
                    // even if IGNORE dropped some rows.
                    retVar = true;
                    // Ends the retry loop after success.
                    break;
                }
                catch (MySqlException e)
                {
                    // Attempt counted before the deadlock test.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddList");
                        }
                        else
                        {
                            // Waits, then rebuilds the command and sends the whole batch again.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors are logged and false is returned for the whole batch.
                        log.Add(LogType.error, e.Message, "AddList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Grava dados na tabela contador_prod
        /// </summary>
        public bool AddProd(Counter data)
        {
            // false until the single INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // One DbAccess for all attempts.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Single-row INSERT IGNORE into contador_prod with the same columns as
                        // AddList, so a reading that collides with a unique key is skipped without
                        // error.
                        oCommand.CommandText = "INSERT IGNORE INTO contador_prod (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento, numero_serie) VALUES (@tipo, @descricao, @contador, @data, @cliente_id_cliente, @equipamento_id_equipamento, @numero_serie);";
                        oCommand.Parameters.AddWithValue("@tipo", data.type);
                        oCommand.Parameters.AddWithValue("@descricao", data.name);
                        oCommand.Parameters.AddWithValue("@contador", data.value);
                        oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                        oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                        oCommand.Parameters.AddWithValue("@numero_serie", data.serial);
                        // The connection comes from data.partner here, not from a separate
                        // database argument.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }

                        // true even when IGNORE skipped the row.
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Failed attempt counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddProd");
                        }
                        else
                        {
                            // Deadlock pause before retrying.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors end the loop with false.
                        log.Add(LogType.error, e.Message, "AddProd");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddProd");
                    break;
                }
            }
            return retVar;
        }

        /// <summary>
        /// Retorna uma lista contendo o contador a partir da tabela contador_prod
        /// </summary>
        public List<Counter> GetProdList(Counter data)
        {
            // Returned empty on no match or on failure.
            List<Counter> dataList = [];
            try
            {
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Matches every row for this client, device and counter name with no date
                    // filter, so several rows can come back.
                    oCommand.CommandText = "SELECT id_contador, data, contador FROM contador_prod WHERE cliente_id_cliente = @cliente_id_cliente AND equipamento_id_equipamento = @equipamento_id_equipamento AND descricao = @descricao;";
                    // idClient, idDevice and name identify the counter; partner picks the
                    // database.
                    oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                    oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                    oCommand.Parameters.AddWithValue("@descricao", data.name);
                    using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                // Only id, lastCollectTime and value are filled; the other fields
                                // of each returned Counter stay at their defaults. Nulls become 0
                                // or DateTime.MinValue.
                                Counter returnData = new()
                                {
                                    id = (dr["id_contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id_contador"]),
                                    lastCollectTime = (dr["data"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["data"]),
                                    value = (dr["contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["contador"])
                                };
                                dataList.Add(returnData);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Logged without retry; rows read before the error stay in the list.
                log.Add(LogType.error, e.Message, "GetProdList");
            }

            return dataList;
        }

        /// <summary>
        /// Atualiza um registro da tabela contador_prod para um cliente
        /// </summary>
        public bool UpdateProd(int id, Counter data)
        {
            // true once the UPDATE finishes.
            bool retVar = false;
            int retryCount = 0;
            // Shared by all attempts.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Only contador and data change; the row is found by id_contador, which
                        // callers take from GetProdList's id. An id that matches nothing updates
                        // no row and still returns true.
                        oCommand.CommandText = "UPDATE contador_prod SET contador = @contador, data = @data WHERE id_contador = @id_contador;";
                        oCommand.Parameters.AddWithValue("@id_contador", id);
                        oCommand.Parameters.AddWithValue("@contador", data.value);
                        oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                        // The Counter's partner must be the one that owns the row, since it
                        // selects the database.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }

                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Failed attempt recorded.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "UpdateProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateProd");
                        }
                        else
                        {
                            // Deadlock pause before the next try.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock errors are logged and false is returned.
                        log.Add(LogType.error, e.Message, "UpdateProd");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateProd");
                    break;
                }
            }
            return retVar;
        }

        /// <summary>
        /// Remove uma lista de contadores da tabela contador_prod
        /// </summary>
        public bool DeleteProdList(List<int> idList, string database)
        {
            // true when the DELETE completes.
            bool retVar = false;
            int retryCount = 0;
            // One DbAccess for every attempt.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // ids come from contador_prod's id_contador, e.g. [3, 8] gives IN (3,8).
                        // An empty list gives IN () and the call fails with false.
                        oCommand.CommandText = "DELETE FROM contador_prod WHERE id_contador IN (" + string.Join(",", idList) + ");";
                        // database names the partner whose contador_prod is cleaned.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(database))
                        {
                            // The number of removed rows is not checked.
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Attempt counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteProdList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteProdList");
                        }
                        else
                        {
                            // Sleeps before retrying.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock errors are not retried.
                        log.Add(LogType.error, e.Message, "DeleteProdList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteProdList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Retorna uma lista contendo o contador a partir da tabela contador_resumo
        /// </summary>
        public List<Counter> GetSummaryList(Counter data)
        {
            // Empty on no match or error.
            List<Counter> dataList = [];
            try
            {
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Both sides pass through DATE(), so a lastCollectTime at any hour matches
                    // every summary row whose data falls on that same calendar day, whatever its
                    // time.
                    oCommand.CommandText = "SELECT id_contador, data, contador FROM contador_resumo WHERE cliente_id_cliente = @cliente_id_cliente AND equipamento_id_equipamento = @equipamento_id_equipamento AND DATE(data) = DATE(@data) AND descricao = @descricao;"; // Retorna apenas registro por dia
                    oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                    oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                    // The full timestamp is bound, but only its date part takes part in the
                    // comparison.
                    oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                    oCommand.Parameters.AddWithValue("@descricao", data.name);
                    using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                // Only id, lastCollectTime and value are read; nulls become 0 or
                                // DateTime.MinValue.
                                Counter returnData = new()
                                {
                                    id = (dr["id_contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id_contador"]),
                                    lastCollectTime = (dr["data"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["data"]),
                                    value = (dr["contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["contador"])
                                };
                                dataList.Add(returnData);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Single attempt; a failure yields an empty or partial list.
                log.Add(LogType.error, e.Message, "GetSummaryList");
            }

            return dataList;
        }

        /// <summary>
        /// Grava dados na tabela contador_resumo
        /// </summary>
        public bool AddSummary(Counter data)
        {
            // true once the INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Plain INSERT, unlike AddList and AddProd, so a key conflict is not
                        // skipped: the server raises a MySqlException that is logged, and false is
                        // returned.
                        oCommand.CommandText = "INSERT INTO contador_resumo (tipo, descricao, data, contador, cliente_id_cliente, equipamento_id_equipamento, data_ref, data_update) VALUES (@tipo, @descricao, @data, @contador, @cliente_id_cliente, @equipamento_id_equipamento, @data_ref, @data_update);";
                        oCommand.Parameters.AddWithValue("@tipo", data.type);
                        oCommand.Parameters.AddWithValue("@descricao", data.name);
                        oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@contador", data.value);
                        oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                        oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                        // data_ref keeps only the day of the reading, e.g. a reading taken at
                        // 14:37 is stored as that day at 00:00.
                        oCommand.Parameters.AddWithValue("@data_ref", data.lastCollectTime.Date);
                        // data_update takes this machine's local clock at the time of the call,
                        // not the reading time.
                        oCommand.Parameters.AddWithValue("@data_update", DateTime.Now);
                        // Routed by data.partner.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }

                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted before the deadlock test.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddSummary");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddSummary");
                        }
                        else
                        {
                            // Deadlock pause.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors end the loop.
                        log.Add(LogType.error, e.Message, "AddSummary");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddSummary");
                    break;
                }
            }
            return retVar;
        }

        /// <summary>
        /// Atualiza um registro da tabela contador_resumo para um cliente
        /// </summary>
        public bool UpdateSummary(int id, Counter data)
        {
            // false until the UPDATE returns.
            bool retVar = false;
            int retryCount = 0;
            // Shared by all attempts.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Rewrites every column of the row found by id_contador, including client
                        // and device, so the Counter passed in replaces the stored row wholesale.
                        oCommand.CommandText = "UPDATE contador_resumo SET tipo = @tipo, descricao = @descricao, data = @data, contador = @contador, cliente_id_cliente = @cliente_id_cliente, equipamento_id_equipamento = @equipamento_id_equipamento, data_ref = @data_ref, data_update = @data_update WHERE id_contador = @id_contador;";
                        oCommand.Parameters.AddWithValue("@id_contador", id);
                        oCommand.Parameters.AddWithValue("@tipo", data.type);
                        oCommand.Parameters.AddWithValue("@descricao", data.name);
                        oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@contador", data.value);
                        oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                        oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                        // Derived exactly as in AddSummary: the reading's date at midnight, then
                        // the current local time for data_update.
                        oCommand.Parameters.AddWithValue("@data_ref", data.lastCollectTime.Date);
                        oCommand.Parameters.AddWithValue("@data_update", DateTime.Now);
                        // The Counter's partner must own the row being updated.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }

                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Failed attempt counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "UpdateSummary");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateSummary");
                        }
                        else
                        {
                            // Waits, then repeats the full UPDATE.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Not retried.
                        log.Add(LogType.error, e.Message, "UpdateSummary");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateSummary");
                    break;
                }
            }
            return retVar;
        }

        /// <summary>
        /// Remove uma lista de contadores da tabela contador_resumo
        /// </summary>
        public bool DeleteSummaryList(List<int> idList, string database)
        {
            // true once the DELETE completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Hard delete of contador_resumo rows by id_contador, e.g. [21, 22] gives
                        // IN (21,22). An empty list yields IN () and the call returns false.
                        oCommand.CommandText = "DELETE FROM contador_resumo WHERE id_contador IN (" + string.Join(",", idList) + ");";
                        // database selects the partner.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(database))
                        {
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteSummaryList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteSummaryList");
                        }
                        else
                        {
                            // Deadlock pause.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors stop the loop.
                        log.Add(LogType.error, e.Message, "DeleteSummaryList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteSummaryList");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Retorna o valor do último contador a partir da tabela contador_resumo
        /// </summary>
        public Counter GetLastCounterValueSummary(Counter data)
        {
            // Returned untouched when no row matches or the query fails, so the caller gets a
            // freshly constructed Counter in both cases.
            Counter retVar = new();
            try
            {
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Newest row by data for this client, device and counter name, with no upper
                    // date bound. GetLastCounterValueSummaryByDate, by contrast, stops at the
                    // reading's time.
                    oCommand.CommandText = "SELECT * FROM contador_resumo WHERE cliente_id_cliente = @cliente_id_cliente AND equipamento_id_equipamento = @equipamento_id_equipamento AND descricao = @descricao ORDER BY data DESC LIMIT 1";
                    oCommand.Parameters.AddWithValue("@descricao", data.name);
                    oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                    oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                    using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            // LIMIT 1 allows at most one row, so a single Read is enough.
                            if (dr.Read())
                            {
                                // partner, serial and lastUpdateTime are not set on the result;
                                // only the columns read here are copied.
                                retVar.id = (dr["id_contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id_contador"]);
                                retVar.type = dr["tipo"] as string ?? string.Empty;
                                retVar.name = dr["descricao"] as string ?? string.Empty;
                                retVar.value = (dr["contador"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["contador"]);
                                retVar.lastCollectTime = (dr["data"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["data"]);
                                retVar.idClient = (dr["cliente_id_cliente"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["cliente_id_cliente"]);
                                retVar.idDevice = (dr["equipamento_id_equipamento"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["equipamento_id_equipamento"]);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Logged without retry; the Counter may be partly filled if the failure came
                // midway through the field reads.
                log.Add(LogType.error, e.Message, "GetLastCounterValueSummary");
            }
            return retVar;
        }

        /// <summary>
        /// Retorna a data do último contador antes da data informada a partir da tabela contador_resumo
        /// </summary>
        public DateTime GetLastCounterValueSummaryByDate(Counter data)
        {
            // Stays DateTime.MinValue when no earlier row exists or the query fails; the caller
            // cannot tell these two cases apart.
            DateTime dataRet = DateTime.MinValue;
            try
            {
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    // data <= @data is inclusive, so a summary row stamped at exactly
                    // lastCollectTime is itself the answer.
                    oCommand.CommandText = "SELECT data FROM contador_resumo WHERE cliente_id_cliente = @cliente_id_cliente AND equipamento_id_equipamento = @equipamento_id_equipamento AND descricao = @descricao AND data <= @data ORDER BY data DESC LIMIT 1";
                    oCommand.Parameters.AddWithValue("@descricao", data.name);
                    oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                    oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                    // The full timestamp is bound, not only its date, unlike GetSummaryList.
                    oCommand.Parameters.AddWithValue("@data", data.lastCollectTime);
                    using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            if (dr.Read())
                            {
                                // Only the date column is read; a null there also gives
                                // DateTime.MinValue.
                                dataRet = (dr["data"] == DBNull.Value) ? DateTime.MinValue : Convert.ToDateTime(dr["data"]);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Single attempt; the error is logged and MinValue is returned.
                log.Add(LogType.error, e.Message, "GetLastCounterValueSummaryByDate");
            }
            return dataRet;
        }

        /// <summary>
        /// Collects the ids of contador_reset rows for this client, device and counter name that
        /// are still open (deleted = 0). Rows flagged by DeleteCounterResetList or written by
        /// FinishCounterReset are left out; the list is empty on no match or on error.
        /// </summary>
        public List<int> GetCounterResetIdList(Counter data)
        {
            List<int> retVar = [];
            try
            {
                DbAccess oDbAccess = new();
                using (MySqlCommand oCommand = new())
                {
                    oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                    oCommand.CommandText = "SELECT id FROM contador_reset WHERE cliente_id_cliente = @cliente_id_cliente AND equipamento_id_equipamento = @equipamento_id_equipamento AND descricao = @descricao AND deleted = 0;";
                    oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                    oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                    oCommand.Parameters.AddWithValue("@descricao", data.name);
                    using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                    {
                        using (var dr = oCommand.ExecuteReader())
                        {
                            while (dr.Read())
                            {
                                // A null id is added as 0 instead of being skipped.
                                retVar.Add((dr["id"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id"]));
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetCounterResetIdList");
            }

            return retVar;
        }

        /// <summary>
        /// Marca como removida uma lista de contadores da tabela contador_reset
        /// </summary>
        public bool DeleteCounterResetList(List<int> dataList, string database)
        {
            // true once the UPDATE completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Soft delete: rows stay in contador_reset with deleted = 1, which drops
                        // them from GetCounterResetIdList. Every row flagged by one call gets the
                        // same deleted_at, and an empty list yields IN () and returns false.
                        oCommand.CommandText = "UPDATE contador_reset SET deleted = 1, deleted_at = @deleted_at WHERE id IN (" + string.Join(",", dataList) + ");";
                        // The local clock is read once per attempt and bound to every row of the
                        // batch.
                        oCommand.Parameters.AddWithValue("@deleted_at", DateTime.Now);
                        // database picks the partner whose reset rows are flagged.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(database))
                        {
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "DeleteCounterResetList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteCounterResetList");
                        }
                        else
                        {
                            // Deadlock pause.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors are not retried.
                        log.Add(LogType.error, e.Message, "DeleteCounterResetList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteCounterResetList");
                    break;
                }
            }
            return retVar;
        }

        /// <summary>
        /// Registra um reset de contador na tabela contador_reset
        /// </summary>
        public bool AddCounterReset(Counter data, int lastCounterValue, string notes = "")
        {
            // true once the INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Records one reset: lastCounterValue goes to contador_antigo and
                        // data.value to contador_novo. deleted is left out of the column list, and
                        // GetCounterResetIdList returns the row only if the table gives it deleted
                        // = 0.
                        oCommand.CommandText = "INSERT INTO contador_reset (cliente_id_cliente, equipamento_id_equipamento, descricao, contador_antigo, contador_novo, created_at, notes) VALUES (@cliente_id_cliente, @equipamento_id_equipamento, @descricao, @contador_antigo, @contador_novo, @created_at, @notes);";
                        oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                        oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                        oCommand.Parameters.AddWithValue("@descricao", data.name);
                        oCommand.Parameters.AddWithValue("@contador_antigo", lastCounterValue);
                        oCommand.Parameters.AddWithValue("@contador_novo", data.value);
                        // created_at is this machine's local time at insertion, not the reading
                        // time.
                        oCommand.Parameters.AddWithValue("@created_at", DateTime.Now);
                        // notes defaults to an empty string when the caller gives none.
                        oCommand.Parameters.AddWithValue("@notes", notes);
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted before the deadlock test.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddCounterReset");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddCounterReset");
                        }
                        else
                        {
                            // Waits before retrying the INSERT.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors are logged and false is returned.
                        log.Add(LogType.error, e.Message, "AddCounterReset");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddCounterReset");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Registra um reset de contador já marcado como removido na tabela contador_reset
        /// </summary>
        public bool FinishCounterReset(Counter data, int lastCounterValue, string notes = "")
        {
            // true once the INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Same row as AddCounterReset, but already flagged deleted with a
                        // deleted_at, so GetCounterResetIdList never returns it.
                        oCommand.CommandText = "INSERT INTO contador_reset (cliente_id_cliente, equipamento_id_equipamento, descricao, contador_antigo, contador_novo, created_at, deleted, deleted_at, notes) VALUES (@cliente_id_cliente, @equipamento_id_equipamento, @descricao, @contador_antigo, @contador_novo, @created_at, @deleted, @deleted_at, @notes);";
                        oCommand.Parameters.AddWithValue("@cliente_id_cliente", data.idClient);
                        oCommand.Parameters.AddWithValue("@equipamento_id_equipamento", data.idDevice);
                        oCommand.Parameters.AddWithValue("@descricao", data.name);
                        oCommand.Parameters.AddWithValue("@contador_antigo", lastCounterValue);
                        oCommand.Parameters.AddWithValue("@contador_novo", data.value);
                        // created_at and deleted_at each read DateTime.Now separately, so the two
                        // can differ by a tiny amount.
                        oCommand.Parameters.AddWithValue("@created_at", DateTime.Now);
                        oCommand.Parameters.AddWithValue("@deleted", "1");
                        oCommand.Parameters.AddWithValue("@deleted_at", DateTime.Now);
                        oCommand.Parameters.AddWithValue("@notes", notes);
                        // Routed by data.partner.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "FinishCounterReset");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "FinishCounterReset");
                        }
                        else
                        {
                            // Deadlock pause.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors are not retried.
                        log.Add(LogType.error, e.Message, "FinishCounterReset");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "FinishCounterReset");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Inserts one notificacao row of type "Queda de Contador" for the client and returns its
        /// generated id. It returns 0 when the insert fails or the deadlock retries run out, and
        /// that id is meant to be passed to AddResetNotificationCounter.
        /// </summary>
        public int AddResetNotification(Counter data, Counter lastCounter)
        {
            // 0 stands for failure, since no id is generated in that case.
            int retVar = 0;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();

            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        // The INSERT and SELECT LAST_INSERT_ID() run as one command on one
                        // connection. LAST_INSERT_ID is tracked per connection, so splitting them
                        // across two connections would not return this insert's id. visto and
                        // desabilitar are fixed to 'nao'.
                        oCommand.CommandText = "INSERT INTO notificacao (tipo, data_notificacao, id_cliente, visto, desabilitar) VALUES (@tipo, @data_notificacao, @id_cliente, 'nao', 'nao'); SELECT LAST_INSERT_ID();";
                        oCommand.Parameters.AddWithValue("@tipo", "Queda de Contador");
                        // The notification is dated with the reading time, not the current time.
                        oCommand.Parameters.AddWithValue("@data_notificacao", data.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@id_cliente", data.idClient);
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            // Executa o comando de inserção e obtém o ID gerado
                            retVar = Convert.ToInt32(oCommand.ExecuteScalar());
                        }
                    }
                    // Leaves after the id has been read; a deadlock retry would otherwise insert a
                    // second notification.
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddResetNotification");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddResetNotification");
                        }
                        else
                        {
                            // Deadlock pause before the combined statement is sent again.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors leave retVar at 0.
                        log.Add(LogType.error, e.Message, "AddResetNotification");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddResetNotification");
                    break;
                }
            }

            return retVar;
        }

        /// <summary>
        /// Writes the detail row for a notification made by AddResetNotification. lastCounter
        /// supplies the earlier date and value (data_anterior, contador_anterior) and data supplies
        /// the later ones (data_posterior, contador_posterior). It has to run after
        /// AddResetNotification, since it needs the id that call returns.
        /// </summary>
        public bool AddResetNotificationCounter(Counter data, Counter lastCounter, int idNotification)
        {
            // true once the INSERT completes.
            bool retVar = false;
            int retryCount = 0;
            // Shared DbAccess.
            var oDbAccess = new DbAccess();

            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand oCommand = new())
                    {
                        oCommand.CommandTimeout = Config.dbConfigCommandTimeout;
                        oCommand.CommandText = "INSERT INTO notificacao_contador (id_notificacao, id_equipamento, descricao, data_anterior, contador_anterior, data_posterior, contador_posterior, id_cliente) VALUES (@IdNotifica, @DeviceId, @Descr, @DtaA, @ContA, @DtaP, @ContP, @CliId);";
                        // idNotification is stored as given; a 0 from a failed
                        // AddResetNotification is not checked here.
                        oCommand.Parameters.AddWithValue("@IdNotifica", idNotification);
                        oCommand.Parameters.AddWithValue("@DeviceId", data.idDevice);
                        oCommand.Parameters.AddWithValue("@Descr", data.name);
                        oCommand.Parameters.AddWithValue("@DtaA", lastCounter.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@ContA", lastCounter.value);
                        oCommand.Parameters.AddWithValue("@DtaP", data.lastCollectTime);
                        oCommand.Parameters.AddWithValue("@ContP", data.value);
                        oCommand.Parameters.AddWithValue("@CliId", data.idClient);
                        // Uses the same partner database as the notification, via data.partner.
                        using (oCommand.Connection = oDbAccess.PartnerConnect(data.partner))
                        {
                            oCommand.ExecuteNonQuery();
                        }
                        retVar = true;
                    }
                    break;
                }
                catch (MySqlException e)
                {
                    // Counted.
                    retryCount++;
                    if (e.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({retryCount}/{Config.dbConfigErrorRetries})", "AddResetNotificationCounter");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddResetNotificationCounter");
                        }
                        else
                        {
                            // Deadlock pause.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other errors are logged and false is returned.
                        log.Add(LogType.error, e.Message, "AddResetNotificationCounter");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddResetNotificationCounter");
                    break;
                }
            }

            return retVar;
        }
    }
}
