/*
 * Reads and writes supply-tracking records in MySQL. One group of methods pulls pending rows from
 * two queue tables over the connection from DbAccess.DataConnect, and later deletes those rows or
 * raises their status. The other methods run against a per-partner database chosen by
 * DbAccess.PartnerConnect(partner). Lookups resolve a queued Supply to its device, client, model,
 * standard or exception item, material type, stock and weights; writers then insert or update
 * spl_prod, spl_view and spl_compare rows and record changes in spl_change and quantities in
 * estoque_suprimento. Each method builds its own command and connection and disposes both before
 * returning, so only the Log and DbAccess fields are shared between calls.
 */
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using MySql.Data.MySqlClient;
using System.Data.Common;

namespace MpsDeviceProcessor.Database
{
    // Compare, Prod and View
    public class DbSupply
    {
        /// <summary>
        /// Shared logger used by every catch block; the third argument is the method name, so each
        /// entry can be traced back to the call that failed.
        /// </summary>
        private readonly Log log = new Log();
        /// <summary>
        /// Shared DbAccess used by the queue methods, the writers and the existence checks; most
        /// lookup methods create a local DbAccess instead, so this field is not the only source of
        /// connections in the class.
        /// </summary>
        private readonly DbAccess dba = new DbAccess();

        #region MPS_QUEUE_SUPPLY METHODS

        /// <summary>
        /// Fetches up to maxRows rows from mps_queue_supply into Supply objects. Normal mode takes
        /// only this thread's rows with queue_status 0, lowest id first. Reprocess mode ignores
        /// thread, takes rows with queue_status above 0 and orders them by that status, so rows
        /// whose status UpdateQueryStatusQueueList raised fewer times come first. Errors are logged
        /// and swallowed, so an empty list can mean either an empty queue or a failed query.
        /// </summary>
        public List<Supply> GetQueueList(int thread, int maxRows, bool reprocess)
        {
            // Filled row by row; if reading fails partway, the rows already added are still
            // returned.
            var list = new List<Supply>();
            try
            {
                using MySqlCommand cmd = new MySqlCommand();
                // Timeout in seconds for the command; every query in this class takes the same
                // value from Config.
                cmd.CommandTimeout = Config.dbConfigCommandTimeout;

                // Example: thread 2, maxRows 100 and reprocess false select at most 100 status-0
                // rows assigned to thread 2; with reprocess true the thread argument is not bound
                // at all.
                if (!reprocess)
                {
                    cmd.CommandText = "SELECT * FROM mps_queue_supply WHERE queue_status = 0 AND thread = @thread ORDER BY id LIMIT @maxRows;";
                    // @thread is bound only in this branch because the reprocess query has no
                    // thread placeholder.
                    cmd.Parameters.AddWithValue("@thread", thread);
                }
                else
                {
                    // Rows from every thread are eligible here, so two workers running in
                    // reprocess mode can read the same rows.
                    cmd.CommandText = "SELECT * FROM mps_queue_supply WHERE queue_status > 0 ORDER BY queue_status LIMIT @maxRows;";
                }
                // @maxRows is bound in both branches and fills the LIMIT clause.
                cmd.Parameters.AddWithValue("@maxRows", maxRows);
                using MySqlConnection conn = cmd.Connection = dba.DataConnect();

                // The reader is disposed first; the connection and command, declared with using
                // earlier in the block, are disposed in reverse order of declaration when the try
                // block ends.
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        // NULL columns become 0, DateTime.MinValue or an empty string, so the
                        // Supply carries no nulls. Partner and color are lowercased here, so later
                        // partner connections and color-keyed lookups receive lowercase values.
                        // The id fields used by the writers (idClient, idDevice, idItem and
                        // others) are not set by this mapping.
                        var data = new Supply
                        {
                            id = dr["id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id"]),
                            partner = (dr["partner"] as string)?.ToLower() ?? string.Empty,
                            client = dr["customer"] as string ?? string.Empty,
                            lastDate = dr["reading_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["reading_at"]),
                            model = dr["model"] as string ?? string.Empty,
                            brand = dr["brand"] as string ?? string.Empty,
                            deviceSerial = dr["device_serial"] as string ?? string.Empty,
                            type = dr["supply_type"] as string ?? string.Empty,
                            color = (dr["supply_color"] as string)?.ToLower() ?? string.Empty,
                            lastCount = dr["supply_page_counter"] == DBNull.Value ? 0 : Convert.ToInt32(dr["supply_page_counter"]),
                            serial = dr["supply_serial"] as string ?? string.Empty,
                            level = dr["supply_load"] == DBNull.Value ? 0 : Convert.ToInt32(dr["supply_load"]),
                        };
                        // Rows are kept in query order.
                        list.Add(data);
                    }
                }
            }
            catch (Exception e)
            {
                // Only the message is logged; the exception is not rethrown.
                log.Add(LogType.error, e.Message, "GetQueueList");
            }
            return list;
        }

        /// <summary>
        /// Same selection rules as GetQueueList, applied to mps_queue_supply_volume. FOR UPDATE
        /// SKIP LOCKED is appended, so rows locked by another session are skipped rather than
        /// waited on. The mapping omits model and brand, which stay at their Supply defaults.
        /// </summary>
        public List<Supply> GetVolumeQueueList(int thread, int maxRows, bool reprocess)
        {
            // Returned as filled so far when an error interrupts the read.
            var list = new List<Supply>();
            try
            {
                using MySqlCommand cmd = new MySqlCommand();
                cmd.CommandTimeout = Config.dbConfigCommandTimeout;

                if (!reprocess)
                {
                    // In normal mode only this thread's status-0 rows are read, lowest id first.
                    cmd.CommandText = "SELECT * FROM mps_queue_supply_volume WHERE queue_status = 0 AND thread = @thread ORDER BY id LIMIT @maxRows FOR UPDATE SKIP LOCKED;";
                    cmd.Parameters.AddWithValue("@thread", thread);
                }
                else
                {
                    // Reprocess mode again drops the thread filter and orders by queue_status.
                    cmd.CommandText = "SELECT * FROM mps_queue_supply_volume WHERE queue_status > 0 ORDER BY queue_status LIMIT @maxRows FOR UPDATE SKIP LOCKED;";
                }
                cmd.Parameters.AddWithValue("@maxRows", maxRows);
                using MySqlConnection conn = cmd.Connection = dba.DataConnect();

                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        // Ten columns are mapped; model and brand are not read from this table.
                        var data = new Supply
                        {
                            id = dr["id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id"]),
                            partner = (dr["partner"] as string)?.ToLower() ?? string.Empty,
                            client = dr["customer"] as string ?? string.Empty,
                            lastDate = dr["reading_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["reading_at"]),
                            deviceSerial = dr["device_serial"] as string ?? string.Empty,
                            type = dr["supply_type"] as string ?? string.Empty,
                            color = (dr["supply_color"] as string)?.ToLower() ?? string.Empty,
                            lastCount = dr["supply_page_counter"] == DBNull.Value ? 0 : Convert.ToInt32(dr["supply_page_counter"]),
                            serial = dr["supply_serial"] as string ?? string.Empty,
                            level = dr["supply_load"] == DBNull.Value ? 0 : Convert.ToInt32(dr["supply_load"]),
                        };
                        list.Add(data);
                    }
                }
            }
            catch (Exception e)
            {
                // The error is logged and whatever was read is returned.
                log.Add(LogType.error, e.Message, "GetVolumeQueueList");
            }
            return list;
        }

        /// <summary>
        /// Deletes the given ids from mps_queue_supply in one statement and retries only on MySQL
        /// error 1213, the deadlock code. Returns true once the DELETE runs; true does not mean any
        /// row existed. Example with dbConfigErrorRetries 3: deadlocks on attempts one and two each
        /// wait dbConfigErrorSecondsToWait seconds; a third deadlock logs the final error, the loop
        /// ends and false is returned.
        /// </summary>
        public bool DeleteQueueList(List<int> idList)
        {
            // Set to true only after ExecuteNonQuery completes.
            bool flag = false;

            int retryCount = 0;
            // If dbConfigErrorRetries is zero or negative the body is skipped and false is
            // returned without touching the database.
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // The ids are joined into the IN list, so [4, 9, 12] becomes IN (4,9,12). An
                    // empty list yields IN (), which MySQL rejects as a syntax error; that error
                    // takes the non-deadlock branch, is logged once and the method returns false.
                    cmd.CommandText = "DELETE FROM mps_queue_supply WHERE id IN (" + String.Join(",", idList) + ");";
                    using MySqlConnection conn = cmd.Connection = dba.DataConnect();
                    cmd.ExecuteNonQuery();
                    flag = true;
                    // Leaves the retry loop after the first success.
                    break;
                }
                catch (MySqlException e)
                {
                    // Incremented before logging, so the messages show 1-based attempt numbers.
                    retryCount++;

                    // 1213 is MySQL's deadlock error; only this code is treated as worth another
                    // attempt.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "DeleteQueueList");
                        // After the last allowed attempt no wait is done, because the while
                        // condition ends the loop next.
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteQueueList");
                        }
                        else
                        {
                            // Blocks the calling thread; with dbConfigErrorSecondsToWait set to 5
                            // this waits 5000 ms before the next attempt.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Any other MySQL error is logged once and not retried.
                        log.Add(LogType.error, e.Message, "DeleteQueueList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Exceptions that are not MySqlException also stop the loop after one log
                    // entry.
                    log.Add(LogType.error, e.Message, "DeleteQueueList");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Same delete routine and deadlock-only retry as DeleteQueueList, applied to
        /// mps_queue_supply_volume, the table GetVolumeQueueList reads.
        /// </summary>
        public bool DeleteQueueVolumeList(List<int> idList)
        {
            bool flag = false;

            int retryCount = 0;
            // A non-positive retry setting skips the loop and returns false.
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // The ids are joined with commas exactly as in DeleteQueueList, with the same
                    // outcome for an empty list.
                    cmd.CommandText = "DELETE FROM mps_queue_supply_volume WHERE id IN (" + String.Join(",", idList) + ");";
                    using MySqlConnection conn = cmd.Connection = dba.DataConnect();
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Only deadlocks lead to a wait and another attempt; the other branches break
                    // out.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "DeleteQueueVolumeList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteQueueVolumeList");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "DeleteQueueVolumeList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteQueueVolumeList");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Single-id form of DeleteQueueList on mps_queue_supply, with the same retry rules;
        /// returns true once the statement runs.
        /// </summary>
        public bool DeleteQueue(int id)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // With one int argument String.Join just formats that value, so id 7 gives IN
                    // (7).
                    cmd.CommandText = "DELETE FROM mps_queue_supply WHERE id IN (" + String.Join(",", id) + ");";
                    using MySqlConnection conn = cmd.Connection = dba.DataConnect();
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlock handling is the same as in the list version: warning, wait, try
                    // again until the retry limit.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "DeleteQueue");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "DeleteQueue");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "DeleteQueue");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "DeleteQueue");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Adds one to queue_status for each listed id in mps_queue_supply, which moves those rows
        /// out of the normal queue (status 0) and into GetQueueList's reprocess selection. Example:
        /// a row at 0 goes to 1; a second call takes it to 2, placing it behind rows at 1. The
        /// retry rules match DeleteQueueList.
        /// </summary>
        public int UpdateQueryStatusQueueList(List<int> idList)
        {
            int ret = 0;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // The increment is evaluated in SQL, so two concurrent calls on the same row
                    // each add one instead of both writing the same value read earlier.
                    cmd.CommandText = "UPDATE mps_queue_supply SET queue_status = queue_status + 1 WHERE id IN (" + String.Join(",", idList) + ");";
                    using MySqlConnection conn = cmd.Connection = dba.DataConnect();
                    cmd.ExecuteNonQuery();
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;
                    // Deadlocks are retried after a wait; any other error ends the loop.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "UpdateQueryStatusQueueList");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateQueryStatusQueueList");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "UpdateQueryStatusQueueList");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateQueryStatusQueueList");
                    break;
                }
            }
            return ret;
        }
        #endregion

        #region SPL_PROD METHODS

        /// <summary>
        /// Inserts a new spl_prod row for a device, supply type text and color. Unlike the queue
        /// and view methods, it retries every failure: deadlocks, other MySQL errors and any other
        /// exception, up to dbConfigErrorRetries attempts with a wait between them. It returns
        /// false only when all attempts fail, and all three kinds of failure are logged at error
        /// level.
        /// </summary>
        public bool AddProd(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Sixteen columns map to sixteen parameters; the VALUES order must follow the
                    // column order.
                    cmd.CommandText = "INSERT INTO spl_prod (id_cliente, spl_control_id, id_equipamento, "
                        + "spl_serial, spl_first_date, spl_last_date, "
                        + "spl_first_count, spl_last_count, spl_coverage, "
                        + "spl_date_end, spl_level_in, spl_level, "
                        + "spl_printed_pages, spl_id_item, tipo, "
                        + "cor) VALUES "
                        + "(@ClienteID, @Spl_Control_ID, @EquipamentoID, "
                        + "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, "
                        + "@Spl_First_Count, @Spl_Last_Count, @Spl_Coverage, "
                        + "@Spl_Date_End, @Spl_Level_In, @Spl_Level, "
                        + "@Spl_Printed_Pages, @SuprimentoItemID, @SupplyType, "
                        + "@SupplyColor) ";
                    // idClient, idDevice, idLifeControl and idItem are not set by the queue
                    // readers; unless the caller fills them first, their default values are
                    // inserted.
                    cmd.Parameters.AddWithValue("@ClienteID", data.idClient);
                    cmd.Parameters.AddWithValue("@Spl_Control_ID", data.idLifeControl);
                    cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                    cmd.Parameters.AddWithValue("@Spl_Serial", data.serial);
                    // A new row starts with first and last date both equal to the reading's
                    // lastDate; data.firstDate is not used by this insert.
                    cmd.Parameters.AddWithValue("@Spl_First_Date", data.lastDate);
                    cmd.Parameters.AddWithValue("@Spl_Last_Date", data.lastDate);
                    // firstCount comes from data, while lastCount is the counter read from the
                    // queue row.
                    cmd.Parameters.AddWithValue("@Spl_First_Count", data.firstCount);
                    cmd.Parameters.AddWithValue("@Spl_Last_Count", data.lastCount);
                    // Coverage is written as the constant 5 for a new row, not taken from
                    // data.coverage.
                    cmd.Parameters.AddWithValue("@Spl_Coverage", 5);
                    cmd.Parameters.AddWithValue("@Spl_Date_End", data.dateEnd);
                    // level_in and level both receive the current load, so a new row starts with
                    // its initial level equal to its current level.
                    cmd.Parameters.AddWithValue("@Spl_Level_In", data.level);
                    cmd.Parameters.AddWithValue("@Spl_Level", data.level);
                    // Printed pages start at 0 for a new row.
                    cmd.Parameters.AddWithValue("@Spl_Printed_Pages", 0);
                    cmd.Parameters.AddWithValue("@SuprimentoItemID", data.idItem);
                    cmd.Parameters.AddWithValue("@SupplyType", data.type);
                    cmd.Parameters.AddWithValue("@SupplyColor", data.color);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlocks are logged at error level here, while the queue and view methods
                    // log them as warnings.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddProd");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors also use up an attempt and are retried after the same
                        // wait.
                        const string msg = "Erro do MySql ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddProd");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }

                }
                catch (Exception e)
                {
                    // Any other exception is retried too. A failure that repeats on each attempt
                    // therefore costs (retries − 1) waits before false is returned: 3 retries and
                    // 5 seconds give 10 seconds of sleeping.
                    retryCount++;

                    const string msg = "Erro ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage:  {errorMessage}";
                    log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddProd");
                    if (retryCount >= Config.dbConfigErrorRetries)
                    {
                        log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddProd");
                    }
                    else
                    {
                        Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                    }
                }
            }
            return flag;
        }

        /// <summary>
        /// Overwrites every column of the spl_prod rows that match idDevice, type and color, the
        /// same key that ProdExists checks. Unlike AddProd, it writes data.firstDate,
        /// data.coverage, data.levelIn and data.printedPages as given. Failures are retried exactly
        /// as in AddProd. It returns true after the first successful run even if no row matched.
        /// </summary>
        public bool UpdateProd(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // The key columns appear in both SET and WHERE with the same parameters, so
                    // they are rewritten with identical values; if several rows share the key, all
                    // of them get the same values.
                    cmd.CommandText = "UPDATE spl_prod SET id_cliente = @ClienteID, spl_control_id = @Spl_Control_ID, id_equipamento = @EquipamentoID, "
                        + "spl_serial = @Spl_Serial, spl_first_date = @Spl_First_Date, spl_last_date = @Spl_Last_Date, "
                        + "spl_first_count = @Spl_First_Count, spl_last_count = @Spl_Last_Count, "
                        + "spl_coverage=@Spl_Coverage, spl_date_end=@Spl_Date_End, spl_level_in=@Spl_Level_In, "
                        + "spl_level=@Spl_Level, spl_printed_pages=@Spl_Printed_Pages, spl_id_item=@SuprimentoItemID, "
                        + "tipo=@SupplyType, cor=@SupplyColor WHERE id_equipamento=@EquipamentoID AND tipo=@SupplyType AND cor=@SupplyColor";
                    cmd.Parameters.AddWithValue("@ClienteID", data.idClient);
                    cmd.Parameters.AddWithValue("@Spl_Control_ID", data.idLifeControl);
                    cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                    cmd.Parameters.AddWithValue("@Spl_Serial", data.serial);
                    // Unlike the insert, the stored first date comes from data.firstDate, so the
                    // caller must carry it forward from the existing row.
                    cmd.Parameters.AddWithValue("@Spl_First_Date", data.firstDate);
                    cmd.Parameters.AddWithValue("@Spl_Last_Date", data.lastDate);
                    cmd.Parameters.AddWithValue("@Spl_First_Count", data.firstCount);
                    cmd.Parameters.AddWithValue("@Spl_Last_Count", data.lastCount);
                    // Coverage, levelIn and printedPages come from data here, not from the fixed
                    // starting values AddProd uses.
                    cmd.Parameters.AddWithValue("@Spl_Coverage", data.coverage);
                    cmd.Parameters.AddWithValue("@Spl_Date_End", data.dateEnd);
                    cmd.Parameters.AddWithValue("@Spl_Level_In", data.levelIn);
                    cmd.Parameters.AddWithValue("@Spl_Level", data.level);
                    cmd.Parameters.AddWithValue("@Spl_Printed_Pages", data.printedPages);
                    cmd.Parameters.AddWithValue("@SuprimentoItemID", data.idItem);
                    cmd.Parameters.AddWithValue("@SupplyType", data.type);
                    cmd.Parameters.AddWithValue("@SupplyColor", data.color);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // A deadlock is retried after a wait until the limit, then logged as final.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "UpdateProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateProd");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock MySQL errors are retried here as well, unlike in the queue
                        // methods.
                        const string msg = "Erro do MySql ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "UpdateProd");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateProd");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Exceptions of any other type also count as an attempt and are retried.
                    retryCount++;

                    const string msg = "Erro ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage:  {errorMessage}";
                    log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "UpdateProd");
                    if (retryCount >= Config.dbConfigErrorRetries)
                    {
                        log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateProd");
                    }
                    else
                    {
                        Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                    }
                }
            }
            return flag;
        }

        /// <summary>
        /// Counts the spl_prod rows with the given device, type and color and returns true if there
        /// is at least one. There is no retry: any error is logged and reported as false, which
        /// cannot be told apart from "no matching row".
        /// </summary>
        public bool ProdExists(Supply data)
        {
            bool flag = false;

            try
            {
                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT COUNT(id) FROM spl_prod WHERE "
                    + "id_equipamento=@EquipamentoID AND "
                    + "tipo=@SupplyType AND "
                    + "cor=@SupplyColor";
                cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                cmd.Parameters.AddWithValue("@SupplyType", data.type);
                cmd.Parameters.AddWithValue("@SupplyColor", data.color);
                using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                // COUNT always returns one row, so ExecuteScalar yields a number: 2 matches give
                // true, 0 gives false.
                if (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
                    flag = true;
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "ProdExists");
            }
            return flag;
        }

        #endregion

        #region SPL_VIEW METHODS

        /// <summary>
        /// Inserts a spl_view row from the fields of data. Unlike spl_prod and spl_compare, no type
        /// or color column is written; GetLastView instead finds rows by device and item id. Only
        /// deadlocks are retried; any other error logs once and returns false.
        /// </summary>
        public bool AddView(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while (retryCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Fourteen columns map to fourteen parameters in the same order.
                    cmd.CommandText = "INSERT INTO spl_view (id_cliente, spl_control_id, id_equipamento, "
                        + "spl_serial, spl_first_date, spl_last_date, "
                        + "spl_first_count, spl_last_count, spl_coverage, "
                        + "spl_date_end, spl_level_in, spl_level, "
                        + "spl_printed_pages, spl_id_item) VALUES "
                        + "(@ClienteID, @Spl_Control_ID, @EquipamentoID, "
                        + "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, "
                        + "@Spl_First_Count, @Spl_Last_Count, @Spl_Coverage, "
                        + "@Spl_Date_End, @Spl_Level_In, @Spl_Level, "
                        + "@Spl_Printed_Pages, @SuprimentoItemID)";
                    // All values are taken from data as given; nothing is defaulted here as it is
                    // in AddProd.
                    cmd.Parameters.AddWithValue("@ClienteID", data.idClient);
                    cmd.Parameters.AddWithValue("@Spl_Control_ID", data.idLifeControl);
                    cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                    cmd.Parameters.AddWithValue("@Spl_Serial", data.serial);
                    cmd.Parameters.AddWithValue("@Spl_First_Date", data.firstDate);
                    cmd.Parameters.AddWithValue("@Spl_Last_Date", data.lastDate);
                    cmd.Parameters.AddWithValue("@Spl_First_Count", data.firstCount);
                    cmd.Parameters.AddWithValue("@Spl_Last_Count", data.lastCount);
                    cmd.Parameters.AddWithValue("@Spl_Coverage", data.coverage);
                    cmd.Parameters.AddWithValue("@Spl_Date_End", data.dateEnd);
                    cmd.Parameters.AddWithValue("@Spl_Level_In", data.levelIn);
                    cmd.Parameters.AddWithValue("@Spl_Level", data.level);
                    cmd.Parameters.AddWithValue("@Spl_Printed_Pages", data.printedPages);
                    cmd.Parameters.AddWithValue("@SuprimentoItemID", data.idItem);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlocks wait and try again; the else branch gives up at once.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "AddView");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddView");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // A non-deadlock MySQL error ends the attempts and leaves flag false.
                        log.Add(LogType.error, e.Message, "AddView");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddView");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Updates one spl_view row by its id, setting the latest date, counter, coverage, end date
        /// and printed pages; client, device, serial, first values and levels are left as stored.
        /// data.id must hold the spl_view row id, such as the one GetLastView returns. True means
        /// the statement ran, not that a row changed.
        /// </summary>
        public bool Updateiew(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Only five columns change and the row is found by primary id, so other rows
                    // for the same device and item are not touched.
                    cmd.CommandText = "UPDATE spl_view SET spl_last_date=@LastDate, spl_last_count=@LastCount, spl_coverage=@Cover, spl_date_end=@DateEnd, spl_printed_pages=@Pages WHERE id=@LastID";
                    // The id bound here is the spl_view id, not a queue id, so a Supply straight
                    // from the queue readers would target the wrong row.
                    cmd.Parameters.AddWithValue("@LastID", data.id);
                    cmd.Parameters.AddWithValue("@LastDate", data.lastDate);
                    cmd.Parameters.AddWithValue("@LastCount", data.lastCount);
                    cmd.Parameters.AddWithValue("@Cover", data.coverage);
                    cmd.Parameters.AddWithValue("@DateEnd", data.dateEnd);
                    cmd.Parameters.AddWithValue("@Pages", data.printedPages);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Same deadlock-only retry rule as AddView.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "Updateiew");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "Updateiew");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "Updateiew");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "Updateiew");
                    break;
                }
            }
            return flag;
        }

        #endregion

        #region SPL_COMPARE METHODS

        /// <summary>
        /// Inserts a spl_compare row. The supply type is keyed by the numeric data.idType in
        /// spl_id_tipo and by spl_color, whereas spl_prod stores the type text. Only deadlocks are
        /// retried; other errors log once and return false.
        /// </summary>
        public bool AddCompare(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Sixteen columns and sixteen parameters; the parameter order must follow the
                    // column list.
                    cmd.CommandText = "INSERT INTO spl_compare(id_cliente, spl_control_id, id_equipamento, "
                        + "spl_serial, spl_first_date, spl_last_date, "
                        + "spl_first_count, spl_last_count, spl_coverage, "
                        + "spl_date_end, spl_level_in, spl_level, "
                        + "spl_printed_pages, spl_id_item, spl_id_tipo, "
                        + "spl_color) VALUES "
                        + "(@ClienteID, @Spl_Control_ID, @EquipamentoID, "
                        + "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, "
                        + "@Spl_First_Count, @Spl_Last_Count, @Spl_Coverage, "
                        + "@Spl_Date_End, @Spl_Level_In, @Spl_Level, "
                        + "@Spl_Printed_Pages, @SuprimentoItemID, @SuprimentoTipoID, "
                        + "@SupplyColor)";
                    cmd.Parameters.AddWithValue("@ClienteID", data.idClient);
                    cmd.Parameters.AddWithValue("@Spl_Control_ID", data.idLifeControl);
                    cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                    cmd.Parameters.AddWithValue("@Spl_Serial", data.serial);
                    cmd.Parameters.AddWithValue("@Spl_First_Date", data.firstDate);
                    cmd.Parameters.AddWithValue("@Spl_Last_Date", data.lastDate);
                    cmd.Parameters.AddWithValue("@Spl_First_Count", data.firstCount);
                    cmd.Parameters.AddWithValue("@Spl_Last_Count", data.lastCount);
                    cmd.Parameters.AddWithValue("@Spl_Coverage", data.coverage);
                    cmd.Parameters.AddWithValue("@Spl_Date_End", data.dateEnd);
                    cmd.Parameters.AddWithValue("@Spl_Level_In", data.levelIn);
                    cmd.Parameters.AddWithValue("@Spl_Level", data.level);
                    cmd.Parameters.AddWithValue("@Spl_Printed_Pages", data.printedPages);
                    cmd.Parameters.AddWithValue("@SuprimentoItemID", data.idItem);
                    // idType is not filled by the queue readers and has to be set before this
                    // insert, otherwise its default is stored.
                    cmd.Parameters.AddWithValue("@SuprimentoTipoID", data.idType);
                    cmd.Parameters.AddWithValue("@SupplyColor", data.color);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // A deadlock costs an attempt and a wait; other errors stop the loop.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "AddCompare");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddCompare");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "AddCompare");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "AddCompare");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Rewrites all columns of the spl_compare rows matching idDevice, idType and color, the
        /// key GetLastCompare reads by. If several rows share that key, all of them are
        /// overwritten, while GetLastCompare returns only the one with the highest id. Only
        /// deadlocks are retried.
        /// </summary>
        public bool UpdateCompare(Supply data)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // The key columns are assigned the same values they are matched on, so the
                    // WHERE key itself never changes through this update.
                    cmd.CommandText = "UPDATE spl_compare SET id_cliente=@ClienteID, spl_control_id=@Spl_Control_ID, id_equipamento=@EquipamentoID, "
                        + "spl_serial=@Spl_Serial, spl_first_date=@Spl_First_Date, spl_last_date=@Spl_Last_Date, "
                        + "spl_first_count=@Spl_First_Count, spl_last_count=@Spl_Last_Count, spl_coverage=@Spl_Coverage, "
                        + "spl_date_end=@Spl_Date_End, spl_level_in=@Spl_Level_In, spl_level=@Spl_Level, "
                        + "spl_printed_pages=@Spl_Printed_Pages, spl_id_item=@SuprimentoItemID, spl_id_tipo=@SuprimentoTipoID, "
                        + "spl_color=@SupplyColor WHERE "
                        + "id_equipamento=@EquipamentoID AND spl_id_tipo=@SuprimentoTipoID AND spl_color=@SupplyColor";
                    cmd.Parameters.AddWithValue("@ClienteID", data.idClient);
                    cmd.Parameters.AddWithValue("@Spl_Control_ID", data.idLifeControl);
                    cmd.Parameters.AddWithValue("@EquipamentoID", data.idDevice);
                    cmd.Parameters.AddWithValue("@Spl_Serial", data.serial);
                    cmd.Parameters.AddWithValue("@Spl_First_Date", data.firstDate);
                    cmd.Parameters.AddWithValue("@Spl_Last_Date", data.lastDate);
                    cmd.Parameters.AddWithValue("@Spl_First_Count", data.firstCount);
                    cmd.Parameters.AddWithValue("@Spl_Last_Count", data.lastCount);
                    cmd.Parameters.AddWithValue("@Spl_Coverage", data.coverage);
                    cmd.Parameters.AddWithValue("@Spl_Date_End", data.dateEnd);
                    cmd.Parameters.AddWithValue("@Spl_Level_In", data.levelIn);
                    cmd.Parameters.AddWithValue("@Spl_Level", data.level);
                    cmd.Parameters.AddWithValue("@Spl_Printed_Pages", data.printedPages);
                    cmd.Parameters.AddWithValue("@SuprimentoItemID", data.idItem);
                    cmd.Parameters.AddWithValue("@SuprimentoTipoID", data.idType);
                    cmd.Parameters.AddWithValue("@SupplyColor", data.color);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(data.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlocks are logged as warnings and retried after the configured wait.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "UpdateCompare");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateCompare");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "UpdateCompare");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateCompare");
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Returns the spl_compare row with the highest id for the device, type id and color,
        /// mapped into a new Supply. When nothing matches or the query fails, the Supply is
        /// returned with none of its fields set by this method. Only id and the spl_ columns are
        /// copied; partner, idDevice, idType, color and the other identity fields keep their
        /// defaults in the result.
        /// </summary>
        public Supply GetLastCompare(Supply data)
        {
            Supply dataSupply = new Supply();
            try
            {
                // Uses a local DbAccess rather than the shared dba field.
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM spl_compare WHERE "
                    + "id_equipamento = @idDevice AND spl_id_tipo = @idSupplyType AND spl_color = @color "
                    + "ORDER BY id DESC LIMIT 1";
                cmd.Parameters.AddWithValue("@idDevice", data.idDevice);
                cmd.Parameters.AddWithValue("@idSupplyType", data.idType);
                cmd.Parameters.AddWithValue("@color", data.color);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    // At most one row is read; a query with no row leaves dataSupply untouched.
                    if (dr.Read())
                    {
                        dataSupply.id = dr["id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id"]);
                        dataSupply.idLifeControl = dr["spl_control_id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_control_id"]);
                        dataSupply.serial = dr["spl_serial"] as string ?? string.Empty;
                        dataSupply.firstDate = dr["spl_first_date"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_first_date"]);
                        dataSupply.lastDate = dr["spl_last_date"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_last_date"]);
                        dataSupply.dateEnd = dr["spl_date_end"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_date_end"]);
                        dataSupply.firstCount = dr["spl_first_count"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_first_count"]);
                        dataSupply.lastCount = dr["spl_last_count"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_last_count"]);
                        // Coverage is converted through its string form, so any numeric column
                        // type ends up as a double: a stored 5 becomes 5.0.
                        dataSupply.coverage = dr["spl_coverage"] == DBNull.Value ? 0.0 : double.Parse(dr["spl_coverage"].ToString() ?? "0");
                        dataSupply.levelIn = dr["spl_level_in"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_level_in"]);
                        dataSupply.level = dr["spl_level"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_level"]);
                        dataSupply.printedPages = dr["spl_printed_pages"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_printed_pages"]);
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetLastCompare");
            }
            return dataSupply;
        }

        /// <summary>
        /// Finds the spl_view rows for the device and item whose spl_last_date equals the latest
        /// one for that pair, and maps the first row read. The query has no ORDER BY, so when two
        /// rows share that date, which one is read is not fixed. With no rows the subquery's MAX is
        /// NULL, the IN matches nothing and a default Supply is returned.
        /// </summary>
        public Supply GetLastView(Supply data)
        {
            Supply supply = new Supply();
            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;

                // The subquery repeats the device and item filter, so the maximum is taken per
                // device and item rather than over the whole table.
                cmd.CommandText = "SELECT * FROM spl_view "
                    + "WHERE spl_last_date IN (SELECT MAX(spl_last_date) FROM spl_view WHERE id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID) "
                    + "AND id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID";

                cmd.Parameters.AddWithValue("@idEquipamento", data.idDevice);
                cmd.Parameters.AddWithValue("@supplyItemID", data.idItem);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        // This is the spl_view row id that Updateiew uses as its key and that
                        // AddChangeSupply records as id_change.
                        supply.id = dr["id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id"]);
                        supply.idLifeControl = dr["spl_control_id"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_control_id"]);
                        supply.serial = dr["spl_serial"] as string ?? string.Empty;
                        supply.firstDate = dr["spl_first_date"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_first_date"]);
                        supply.lastDate = dr["spl_last_date"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_last_date"]);
                        supply.dateEnd = dr["spl_date_end"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(dr["spl_date_end"]);
                        supply.firstCount = dr["spl_first_count"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_first_count"]);
                        supply.lastCount = dr["spl_last_count"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_last_count"]);
                        // Parsed through the string form, the same as in GetLastCompare.
                        supply.coverage = dr["spl_coverage"] == DBNull.Value ? 0.0 : double.Parse(dr["spl_coverage"].ToString() ?? "0");
                        supply.levelIn = dr["spl_level_in"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_level_in"]);
                        supply.level = dr["spl_level"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_level"]);
                        supply.printedPages = dr["spl_printed_pages"] == DBNull.Value ? 0 : Convert.ToInt32(dr["spl_printed_pages"]);
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetLastView");
            }
            return supply;
        }
        #endregion

        #region SPL_HISTORY METHODS

        /// <summary>
        /// Reads media_dias from spl_history for the device, type text and color. ExecuteScalar
        /// returns null when no row matches, and Convert.ToInt32(null) gives 0, so missing history
        /// reads as 0 days. A NULL column value arrives as DBNull, which Convert.ToInt32 rejects;
        /// that case is logged and also returns 0. If several rows match, the first one returned is
        /// used.
        /// </summary>
        public int GetAverageDays(Supply data)
        {
            int retorno = 0;
            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT media_dias FROM spl_history WHERE "
                    + "id_equipamento=@idEquip AND tipo_material=@SplTipo AND cor_material=@Cor";
                cmd.Parameters.AddWithValue("@idEquip", data.idDevice);
                cmd.Parameters.AddWithValue("@SplTipo", data.type);
                cmd.Parameters.AddWithValue("@Cor", data.color);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                // Only the first column of the first row is read.
                retorno = Convert.ToInt32(cmd.ExecuteScalar());
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetAverageDays");
            }
            return retorno;
        }

        #endregion

        #region SPL_CONTROL_ID METHODS

        /// <summary>
        /// Checks spl_control_id for a row whose spl_id equals data, in the database named by the
        /// second argument. The scalar is the spl_id itself: a found id 42 gives 42 &gt; 0 and
        /// true, while no row gives null, which converts to 0, and false. A found id of 0 or less
        /// would also read as false.
        /// </summary>
        public bool LifeControlExists(int data, string database)
        {
            bool flag = false;

            try
            {
                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT spl_id FROM spl_control_id WHERE spl_id = @data";
                cmd.Parameters.AddWithValue("@data", data);
                using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(database);
                if (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
                    flag = true;
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "LifeControlExists");
            }
            return flag;
        }

        #endregion

        #region TIPO_MATERIAL METHODS

        public bool MaterialTypeExists(Supply data)
        {
            bool flag = false;

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM tipo_material";
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        var materialType = new MaterialType
                        {
                            id = dr["id_tipo_material"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_tipo_material"]),
                            type = dr["tipo"] as string ?? string.Empty,
                            group = dr["grupo"] as string ?? string.Empty,
                            kb = dr["kb"] as string ?? string.Empty
                        };
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "MaterialTypeExists");
            }
            return flag;
        }

        #endregion

        #region ITEM_PADRAO_EXCECAO METHODS

        /// <summary>
        /// Looks up an item_padrao_excecao row matching the device model, client, supply type id
        /// and color, and maps the first row read into an ItemStandardException. This is the
        /// client-specific counterpart of GetItemStandard, which has no client filter. With no
        /// match or on error, a new ItemStandardException is returned with no fields set by this
        /// method.
        /// </summary>
        public ItemStandardException GetItemStandardException(Supply data)
        {
            var itemException = new ItemStandardException();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();
                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM item_padrao_excecao WHERE "
                    + "id_modelo = @modelID AND id_cliente = @clienteID AND id_tipo_item = @supplyTypeID AND cor = @color";
                // idDeviceModel, idClient and idType are not set by the queue readers, so they
                // must be filled before this call; otherwise their defaults are matched.
                cmd.Parameters.AddWithValue("@modelID", data.idDeviceModel);
                cmd.Parameters.AddWithValue("@clienteID", data.idClient);
                cmd.Parameters.AddWithValue("@supplyTypeID", data.idType);
                // Color is compared as held in the Supply, which is lowercase when it came from
                // the queue readers; whether the comparison ignores case depends on the column's
                // collation.
                cmd.Parameters.AddWithValue("@color", data.color);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        itemException.id = dr["id_padrao_excecao"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_padrao_excecao"]);
                        itemException.idItem = dr["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_item"]);
                        itemException.idModel = dr["id_modelo"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_modelo"]);
                        itemException.idItemType = dr["id_tipo_item"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_tipo_item"]);
                        itemException.idClient = dr["id_cliente"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_cliente"]);
                        itemException.nameTypeMaterial = dr["nome_tipo_material"] as string ?? string.Empty;
                        itemException.color = dr["cor"] as string ?? string.Empty;
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetItemStandardException");
            }
            return itemException;
        }

        #endregion

        #region ITEM_PADRAO METHODS

        /// <summary>
        /// Looks up the standard item for a model, supply type id and color in item_padrao, with no
        /// client filter. The first matching row fills an ItemStandard; when nothing matches or an
        /// error occurs, the object is returned as newly constructed.
        /// </summary>
        public ItemStandard GetItemStandard(Supply data)
        {
            var itemStandard = new ItemStandard();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();
                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM item_padrao WHERE "
                    + "id_modelo=@modelID AND id_tipo_item=@supplyTypeID AND cor=@color";
                // Same model, type id and color values as GetItemStandardException, minus the
                // client id.
                cmd.Parameters.AddWithValue("@modelID", data.idDeviceModel);
                cmd.Parameters.AddWithValue("@supplyTypeID", data.idType);
                cmd.Parameters.AddWithValue("@color", data.color);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        itemStandard.id = dr["id_item_padrao"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_item_padrao"]);
                        itemStandard.idItem = dr["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_item"]);
                        itemStandard.idModel = dr["id_modelo"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_modelo"]);
                        itemStandard.idItemType = dr["id_tipo_item"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_tipo_item"]);
                        itemStandard.nameTypeMaterial = dr["nome_tipo_material"] as string ?? string.Empty;
                        itemStandard.color = dr["cor"] as string ?? string.Empty;
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetItemStandard");
            }
            return itemStandard;
        }

        /// <summary>
        /// Finds a tipo_material row whose tipo equals data.type, the supply type text from the
        /// queue, and maps its id, type, group and kb. Only the first match is read, and a fresh
        /// MaterialType comes back when none exists or the query fails.
        /// </summary>
        public MaterialType GetMaterialType(Supply data)
        {
            var materialType = new MaterialType();
            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM tipo_material where tipo = @type";
                cmd.Parameters.AddWithValue("@type", data.type);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        // A NULL id becomes 0, like the numeric columns elsewhere in the class.
                        materialType.id = (dr["id_tipo_material"] == DBNull.Value) ? 0 : Convert.ToInt32(dr["id_tipo_material"]);
                        materialType.type = dr["tipo"] as string ?? string.Empty;
                        materialType.group = dr["grupo"] as string ?? string.Empty;
                        materialType.kb = dr["kb"] as string ?? string.Empty;
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetMaterialType");
            }
            return materialType;
        }

        #endregion

        #region ITEM METHODS


        /// <summary>
        /// Loads the item row for data.idItem into an Item; NULL numbers become 0, and NULL or
        /// non-text values become empty strings. With idItem unset or unknown, a freshly
        /// constructed Item is returned.
        /// </summary>
        public Item GetItem(Supply data)
        {
            var item = new Item();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM item WHERE id_item=@itemID";
                // idItem is the only filter; the partner database decides which catalogue is
                // searched.
                cmd.Parameters.AddWithValue("@itemID", data.idItem);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(data.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        item.id = dr["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_item"]);
                        item.idMaterialType = dr["id_tipo_material"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_tipo_material"]);
                        item.material = dr["material"] as string ?? string.Empty;
                        item.color = dr["cor"] as string ?? string.Empty;
                        item.partNumber = dr["part_number"] as string ?? string.Empty;
                        // If the column holds a decimal value, Convert.ToInt32 rounds it to the
                        // nearest integer with ties to even, so 2.5 becomes 2.
                        item.capacity = dr["capacidade"] == DBNull.Value ? 0 : Convert.ToInt32(dr["capacidade"]);
                        item.idManufacturer = dr["id_fabricante"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_fabricante"]);
                        item.description = dr["descricao"] as string ?? string.Empty;
                        item.internalCode = dr["cod_interno"] as string ?? string.Empty;
                        // add_manual, qualidade and confianca are read with as string, so a column
                        // that is not text ends up as an empty string rather than failing.
                        item.addManual = dr["add_manual"] as string ?? string.Empty;
                        item.quality = dr["qualidade"] as string ?? string.Empty;
                        item.trust = dr["confianca"] as string ?? string.Empty;
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetItem");
            }
            return item;
        }

        #endregion

        #region ITEM_PESO METHODS

        /// <summary>
        /// Reads peso_hist and peso_prod from the partner's config table into a SupplyWeight. Only
        /// the first row read is used, and with no row both values stay at their defaults.
        /// </summary>
        public SupplyWeight GetSupplyWeight(string partner)
        {
            var supplyWeight = new SupplyWeight();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT peso_hist, peso_prod FROM config";
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        // NULL weights become 0.
                        supplyWeight.history = dr["peso_hist"] == DBNull.Value ? 0 : Convert.ToInt32(dr["peso_hist"]);
                        supplyWeight.prod = dr["peso_prod"] == DBNull.Value ? 0 : Convert.ToInt32(dr["peso_prod"]);
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetSupplyWeight");
            }
            return supplyWeight;
        }

        #endregion

        #region SPL_CHANGE METHODS

        /// <summary>
        /// Inserts a spl_change record. It links the last spl_view row (supplyLastView.id) to the
        /// reading date from supply.lastDate, the item, and the stock row with its before and after
        /// quantities from supplyStock. date_proc is DateTime.Now, the local clock of this process
        /// at insert time. Like AddProd, it retries every kind of failure up to
        /// dbConfigErrorRetries and returns true after the first success.
        /// </summary>
        public bool AddChangeSupply(Supply supply, Supply supplyLastView, SupplyStock supplyStock)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();
                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // Eight columns map to eight parameters in matching order.
                    cmd.CommandText = "INSERT INTO spl_change (id_change, date_change, origem, id_estoque, id_item, pre_debito, pos_debito, date_proc) VALUES (@idChange, @dateChange, @origem, @idEstoque, @idItem, @pre, @pos, @proc);";
                    cmd.Parameters.AddWithValue("@idChange", supplyLastView.id);
                    cmd.Parameters.AddWithValue("@dateChange", supply.lastDate);
                    cmd.Parameters.AddWithValue("@origem", supplyStock.origin);
                    // supplyStock.id is the estoque_suprimento row id, as GetSupplyStock fills it.
                    cmd.Parameters.AddWithValue("@idEstoque", supplyStock.id);
                    cmd.Parameters.AddWithValue("@idItem", supply.idItem);
                    cmd.Parameters.AddWithValue("@pre", supplyStock.preDebit);
                    cmd.Parameters.AddWithValue("@pos", supplyStock.posDebit);
                    // Local time is used, not UTC.
                    cmd.Parameters.AddWithValue("@proc", DateTime.Now);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(supply.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlocks are logged at error level and retried after a wait.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddChangeSupply");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddChangeSupply");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Other MySQL errors are retried as well, matching AddProd.
                        const string msg = "Erro do MySql ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage: {errorMessage}";
                        log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddChangeSupply");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddChangeSupply");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }

                }
                catch (Exception e)
                {
                    // Any other exception also uses up an attempt and is retried.
                    retryCount++;

                    const string msg = "Erro ao tentar executar o comando. Tentando novamente ({currentRetry}/{maxRetries})... ErrorMessage:  {errorMessage}";
                    log.Add(LogType.error, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()).Replace("{errorMessage}", e.Message), "AddChangeSupply");
                    if (retryCount >= Config.dbConfigErrorRetries)
                    {
                        log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "AddChangeSupply");
                    }
                    else
                    {
                        Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                    }
                }
            }
            return flag;
        }

        #endregion

        #region ESTOQUE_SUPRIMENTO METHODS

        /// <summary>
        /// Finds the estoque_suprimento row for supply.idItem in stock supply.idStock and returns
        /// its row id and quantity; origin, preDebit and posDebit are not set here. A default
        /// SupplyStock comes back when there is no row or the query fails.
        /// </summary>
        public SupplyStock GetSupplyStock(Supply supply)
        {
            SupplyStock stock = new SupplyStock();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                cmd.CommandText = "SELECT * FROM estoque_suprimento WHERE id_item=@idMaterial AND id_estoque=@idEstoque";
                cmd.Parameters.AddWithValue("@idMaterial", supply.idItem);
                // idStock is not set by the queue readers and has to be filled before this call.
                cmd.Parameters.AddWithValue("@idEstoque", supply.idStock);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(supply.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        // The row id read here is the key UpdateSupplyStock later writes to.
                        stock.id = dr["id_estoque_suprimento"] == DBNull.Value ? 0 : Convert.ToInt32(dr["id_estoque_suprimento"]);
                        stock.qtd = dr["quantidade"] == DBNull.Value ? 0 : Convert.ToInt32(dr["quantidade"]);
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetSupplyStock");
            }
            return stock;
        }

        /// <summary>
        /// Writes supplyStock.posDebit as the new quantidade of the estoque_suprimento row with id
        /// supplyStock.id. The value is assigned, not subtracted in SQL: with a stock of 10 and a
        /// posDebit of 9, the row holds 9 afterwards whatever it held just before. Only deadlocks
        /// are retried, and true means the statement ran.
        /// </summary>
        public bool UpdateSupplyStock(Supply supply, SupplyStock supplyStock)
        {
            bool flag = false;

            int retryCount = 0;
            while ((retryCount < Config.dbConfigErrorRetries))
            {
                try
                {
                    using MySqlCommand cmd = new MySqlCommand();

                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    cmd.CommandText = "UPDATE estoque_suprimento SET quantidade = @Saldo WHERE id_estoque_suprimento = @IdReg;";
                    cmd.Parameters.AddWithValue("@Saldo", supplyStock.posDebit);
                    // The key is the estoque_suprimento row id, not the item or stock id.
                    cmd.Parameters.AddWithValue("@IdReg", supplyStock.id);
                    using MySqlConnection conn = cmd.Connection = dba.PartnerConnect(supply.partner);
                    cmd.ExecuteNonQuery();
                    flag = true;
                    break;
                }
                catch (MySqlException e)
                {
                    retryCount++;

                    // Deadlock-only retry, as in the queue and view methods.
                    if (e.Number == 1213)
                    {
                        const string msg = "Deadlock detectado, tentando novamente ({currentRetry}/{maxRetries})";
                        log.Add(LogType.warning, msg.Replace("{currentRetry}", retryCount.ToString()).Replace("{maxRetries}", Config.dbConfigErrorRetries.ToString()), "UpdateSupplyStock");
                        if (retryCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + e.Message, "UpdateSupplyStock");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, e.Message, "UpdateSupplyStock");
                        break;
                    }
                }
                catch (Exception e)
                {
                    log.Add(LogType.error, e.Message, "UpdateSupplyStock");
                    break;
                }
            }
            return flag;
        }
        #endregion

        #region EQUIPAMENTO / CLIENTE METHODS

        /// <summary>
        /// Resolves a queued supply to its device and client. It joins equipamento and cliente on
        /// the client id and matches the device serial number and the exact client name. It returns
        /// the device id, active flag, stock id, model id and volume-control flag, plus the client
        /// id and status. With no match the SupplyDeviceData keeps its defaults; if several rows
        /// match, only the first one read is used.
        /// </summary>
        public SupplyDeviceData GetSupplyDeviceData(Supply supply)
        {
            SupplyDeviceData supplyDeviceData = new SupplyDeviceData();

            try
            {
                var dbAccess = new DbAccess();

                using MySqlCommand cmd = new MySqlCommand();

                cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                // The comma join with the id equality in WHERE acts as an inner join, so a device
                // with no matching client row is not found.
                cmd.CommandText = "SELECT equipamento.id_equipamento as EquipamentoID, equipamento.ativa as EquipamentoStatus, equipamento.id_estoque as EstoqueID, equipamento.id_modelo as ModeloID, equipamento.volumetria as SplVolControl, "
                    + "cliente.id_cliente as ClienteID, cliente.status as ClienteStatus "
                    + "FROM equipamento, cliente "
                    + "WHERE equipamento.numero_serie=@DeviceSerial AND cliente.nome=@Cliente AND cliente.id_cliente=equipamento.cliente_id_cliente";
                cmd.Parameters.AddWithValue("@DeviceSerial", supply.deviceSerial);
                // supply.client is the customer text from the queue row, compared against
                // cliente.nome.
                cmd.Parameters.AddWithValue("@Cliente", supply.client);
                using MySqlConnection conn = cmd.Connection = dbAccess.PartnerConnect(supply.partner);
                using (DbDataReader dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                    {
                        supplyDeviceData.idDevice = dr["EquipamentoID"] == DBNull.Value ? 0 : Convert.ToInt32(dr["EquipamentoID"]);
                        // ativa and status are read with as string; a column of non-text type
                        // yields an empty string instead of its value.
                        supplyDeviceData.deviceStatus = dr["EquipamentoStatus"] as string ?? string.Empty;
                        supplyDeviceData.deviceIdStock = dr["EstoqueID"] == DBNull.Value ? 0 : Convert.ToInt32(dr["EstoqueID"]);
                        supplyDeviceData.deviceIdModel = dr["ModeloID"] == DBNull.Value ? 0 : Convert.ToInt32(dr["ModeloID"]);
                        supplyDeviceData.idClient = dr["ClienteID"] == DBNull.Value ? 0 : Convert.ToInt32(dr["ClienteID"]);
                        supplyDeviceData.clientStatus = dr["ClienteStatus"] as string ?? string.Empty;

                        // volumetria is clamped to 0 or 1 before conversion: 1 gives true, while
                        // 0, NULL, negative values and anything above 1, such as 2, give false.
                        int splVolumeControl = dr["SplVolControl"] == DBNull.Value ? 0 : Convert.ToInt32(dr["SplVolControl"]);
                        if (splVolumeControl < 0 || splVolumeControl > 1)
                        { splVolumeControl = 0; }
                        supplyDeviceData.deviceVolumeControl = Convert.ToBoolean(splVolumeControl);
                    }
                }
            }
            catch (Exception e)
            {
                log.Add(LogType.error, e.Message, "GetSupplyDeviceData");
            }
            return supplyDeviceData;
        }
        #endregion
    }
}
