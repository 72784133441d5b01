/*
 * Reads unprocessed rows of the mps_queue_events table into PrinterEvent objects and deletes
 * handled queue rows. It also writes event details into the eventos table of a partner database,
 * or clears that table for one client and device. The partner database is chosen per call by name
 * through DbAccess.PartnerConnect. Writes and deletes retry only on MySQL deadlocks, sleeping
 * between tries, and every method logs failures and returns a default value instead of throwing.
 */
namespace MpsDeviceProcessor.Database
{
    using MpsDeviceProcessor.Global;
    using MpsDeviceProcessor.Models;
    using MySql.Data.MySqlClient;

    public class DbPrinterEvent()
    {
        private readonly Log log = new();
        /// <summary>
        /// Only GetQueueList uses this instance; the other methods create their own DbAccess in a
        /// local variable of the same name.
        /// </summary>
        private readonly DbAccess dba = new();

        /// <summary>
        /// Reads up to maxRows rows with queue_status 0, lowest ids first. On failure it logs and
        /// returns the events mapped so far, which may be none.
        /// </summary>
        public List<PrinterEvent> GetQueueList(int maxRows)
        {
            List<PrinterEvent> data = [];
            try
            {
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                // With SELECT *, each lookup by column name throws if that column is absent, and
                // the catch then turns the read into a shortened list.
                command.CommandText = "SELECT * FROM mps_queue_events WHERE queue_status = 0 ORDER BY id LIMIT @maxRows;";
                command.Parameters.AddWithValue("@maxRows", maxRows);
                using var connection = command.Connection = dba.DataConnect();
                using var reader = command.ExecuteReader();
                while(reader.Read())
                {
                    // Only queue columns are filled here. idClient, idDevice and eventInfoList,
                    // which the write methods read, must be set on the object before those calls.
                    var printerEvent = new PrinterEvent();
                    {
                        printerEvent.id = reader["id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id"]);
                        // Events read here carry a lowercase partner, and that value is what
                        // DeleteByDevice and AddList pass to PartnerConnect.
                        printerEvent.partner = (reader["partner"] as string)?.ToLower() ?? string.Empty;
                        printerEvent.client = reader["customer"] as string ?? string.Empty;
                        // A null date becomes DateTime.MinValue; readAt is what AddList later
                        // stores as data_evento.
                        printerEvent.readAt = reader["reading_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["reading_at"]);
                        printerEvent.deviceSerial = reader["device_serial"] as string ?? string.Empty;
                        printerEvent.eventInfo = reader["event_info"] as string ?? string.Empty;
                        printerEvent.createdAt = reader["created_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["created_at"]);
                        printerEvent.updatedAt = reader["updated_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["updated_at"]);
                    }
                    data.Add(printerEvent);
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(GetQueueList));
                
            }
            return data;
        }

        /// <summary>
        /// Deletes the listed queue ids in one statement built from the joined ids; for example,
        /// [12, 15] gives IN (12,15). An empty list gives IN (), a syntax error that ends the call
        /// with false.
        /// </summary>
        public bool DeleteQueuePrinterEventList(List<int> idList)
        {
            bool result = false;
            int errorCount = 0;
            DbAccess dba = new();

            // With dbConfigErrorRetries = 2 and dbConfigErrorSecondsToWait = 5, a first deadlock
            // waits 5 seconds and a second one logs the final error. At most two tries run, and
            // the result is false.
            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    command.CommandText = "DELETE FROM mps_queue_events WHERE id IN (" + string.Join(",",idList) + ");";
                    using var connection = command.Connection = dba.DataConnect();
                    command.ExecuteNonQuery();
                    result = true;
                    break;
                }
                catch (MySqlException ex)
                {
                    errorCount++;
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(DeleteQueuePrinterEventList));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(DeleteQueuePrinterEventList));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // A MySQL error other than a deadlock is logged once and not retried.
                        log.Add(LogType.error, ex.Message, nameof(DeleteQueuePrinterEventList));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(DeleteQueuePrinterEventList));
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Removes every eventos row for the event's idClient and idDevice in its partner database,
        /// whatever the dates. True means the statement ran, even if it matched no rows.
        /// </summary>
        public bool DeleteByDevice(PrinterEvent printerEvent)
        {
            bool result = false;
            int errorCount = 0;
            DbAccess dba = new();

            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    command.CommandText = "DELETE FROM eventos WHERE id_cliente = @idClient AND id_equipamento = @idDevice";
                    command.Parameters.AddWithValue("@idClient", printerEvent.idClient);
                    command.Parameters.AddWithValue("@idDevice", printerEvent.idDevice);
                    // The connection is chosen per event from its partner name, so one instance
                    // can write to different partner databases.
                    using var connection = command.Connection = dba.PartnerConnect(printerEvent.partner);
                    command.ExecuteNonQuery();
                    result = true;
                    break;
                }
                catch (MySqlException ex)
                {
                    errorCount++;
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(DeleteByDevice));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(DeleteByDevice));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, nameof(DeleteByDevice));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(DeleteByDevice));
                    break;
                }
            }
            return result;
        }

        public bool AddList(PrinterEvent printerEvent)
        {
            bool result = false;
            int errorCount = 0;
            DbAccess dba = new();
            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    // An empty eventInfoList leaves nothing after VALUES, so MySQL rejects the
                    // statement and the call logs the error and returns false.
                    command.CommandText = "INSERT INTO eventos (id_cliente, id_equipamento, severity, code, group_evt, time_evt, descr, data_evento, data_proc) VALUES ";
                    List<string> valuesList = [];
                    // The placeholder text and the bound parameters are built in two passes over
                    // the same indexes, so the names in both loops must stay in step.
                    for(int i = 0; i < printerEvent.eventInfoList.Count; i++)
                    {
                        valuesList.Add($"(@clienteId_{i}, @deviceId_{i}, @severity_{i}, @code_{i}, @grupo_{i}, @time_{i}, @descr_{i}, @dataevt_{i}, @dataproc_{i})");
                    }
                    command.CommandText += string.Join(", ", valuesList);
                    for (int i = 0; i < printerEvent.eventInfoList.Count; i++)
                    {
                        command.Parameters.AddWithValue($"@clienteId_{i}", printerEvent.idClient);
                        command.Parameters.AddWithValue($"@deviceId_{i}", printerEvent.idDevice);
                        command.Parameters.AddWithValue($"@severity_{i}", printerEvent.eventInfoList[i].severity);
                        command.Parameters.AddWithValue($"@code_{i}", printerEvent.eventInfoList[i].code);
                        command.Parameters.AddWithValue($"@grupo_{i}", printerEvent.eventInfoList[i].group);
                        command.Parameters.AddWithValue($"@time_{i}", printerEvent.eventInfoList[i].duration);
                        command.Parameters.AddWithValue($"@descr_{i}", printerEvent.eventInfoList[i].description);
                        command.Parameters.AddWithValue($"@dataevt_{i}", printerEvent.readAt);
                        // data_proc takes the local time at the moment of binding. Each retry
                        // builds a new command, so the stored value is the time of the try that
                        // succeeded.
                        command.Parameters.AddWithValue($"@dataproc_{i}", DateTime.Now);
                    }
                    using var connection = command.Connection = dba.PartnerConnect(printerEvent.partner);
                    // All rows go in one statement, so a deadlock retries the whole batch rather
                    // than single rows.
                    command.ExecuteNonQuery();
                    result = true;
                    break;
                }
                catch (MySqlException ex)
                {
                    errorCount++;
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(AddList));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(AddList));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, nameof(AddList));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(AddList));
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Single-row form of AddList, with the client, device, read time and partner passed
        /// separately instead of taken from a PrinterEvent. It follows the same deadlock retry
        /// rules and returns true once the INSERT runs.
        /// </summary>
        public bool Add(PrinterEventInfo printerEventInfo, int idClient, int idDevice, DateTime readAt, string partner)
        {
            bool result = false;
            int errorCount = 0;
            DbAccess dba = new();
            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    command.CommandText = "INSERT INTO eventos (id_cliente, id_equipamento, severity, code, group_evt, time_evt, descr, data_evento, data_proc) " +
                                          "VALUES (@clienteId, @deviceId, @severity, @code, @grupo, @time, @descr, @dataevt, @dataproc);";
                    command.Parameters.AddWithValue("@clienteId", idClient);
                    command.Parameters.AddWithValue("@deviceId", idDevice);
                    command.Parameters.AddWithValue("@severity", printerEventInfo.severity);
                    command.Parameters.AddWithValue("@code", printerEventInfo.code);
                    command.Parameters.AddWithValue("@grupo", printerEventInfo.group);
                    command.Parameters.AddWithValue("@time", printerEventInfo.duration);
                    command.Parameters.AddWithValue("@descr", printerEventInfo.description);
                    command.Parameters.AddWithValue("@dataevt", readAt);
                    // data_proc records the local time of each attempt, while data_evento keeps
                    // the readAt that was passed in.
                    command.Parameters.AddWithValue("@dataproc", DateTime.Now);
                    using var connection = command.Connection = dba.PartnerConnect(partner);
                    command.ExecuteNonQuery();
                    result = true;
                    break;
                }
                catch (MySqlException ex)
                {
                    errorCount++;
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(Add));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(Add));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, nameof(Add));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(Add));
                    break;
                }
            }
            return result;
        }
    }
}
