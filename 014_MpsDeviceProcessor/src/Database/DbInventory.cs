/*
 * Reads a batch of pending rows from the mps_queue_inventory table into Inventory objects, and
 * removes processed rows from that queue either by a list of ids or by a single id. Each call gets
 * its own connection from DbAccess.DataConnect, and the command, connection and reader are
 * disposed when the try block ends. The read logs any error and returns the rows it had already
 * mapped. Both deletes retry only on MySQL deadlocks, sleep between tries, and report success as a
 * bool.
 */
namespace MpsDeviceProcessor.Database
{
    using MpsDeviceProcessor.Global;
    using MpsDeviceProcessor.Models;
    using MySql.Data.MySqlClient;

    public class DbInventory
    {
        private readonly Log log = new();

        /// <summary>
        /// Returns at most Config.inventoryRegistriesToProcess rows, lowest ids first. On any
        /// exception it logs and returns the rows mapped before the failure, so the result can be
        /// partial or empty but is never null.
        /// </summary>
        public List<Inventory> GetQueueInventoryList()
        {
            List<Inventory> inventoryList = [];

            try
            {
                DbAccess dba = new();
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                // The row limit is appended as text from the config value, so a setting of 500
                // produces LIMIT 500.
                command.CommandText = @"SELECT id, partner, customer, reading_at, brand, model, device_serial, firmware, uptime, device_status, location, contact, address, device_host, color, device_type, mac_address 
                                        FROM mps_queue_inventory
                                        ORDER BY id
                                        LIMIT " + Global.Config.inventoryRegistriesToProcess.ToString();
                // Declaring and assigning in one statement gives the command its connection and
                // ties the connection's disposal to this scope. The reader is declared after it,
                // so it is disposed first.
                using var connection = command.Connection = dba.DataConnect();
                using var reader = command.ExecuteReader();
                while (reader.Read())
                {
                    var data = new Inventory();
                    {
                        // Null columns map to defaults instead of throwing: a null id becomes 0, a
                        // null reading_at becomes DateTime.MinValue, and null text becomes an
                        // empty string, so callers must treat these values as missing.
                        data.id = reader["id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id"]);
                        data.partner = reader["partner"] as string ?? string.Empty;
                        // Some columns land in properties with other names: customer goes to
                        // client, location to local, and address to ip.
                        data.client = reader["customer"] as string ?? string.Empty;
                        data.lastCollectTime = reader["reading_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["reading_at"]);
                        data.brand = reader["brand"] as string ?? string.Empty;
                        data.model = reader["model"] as string ?? string.Empty;
                        data.serial = reader["device_serial"] as string ?? string.Empty;
                        data.firmware = reader["firmware"] as string ?? string.Empty;
                        data.uptime = reader["uptime"] as string ?? string.Empty;
                        data.status = reader["device_status"] as string ?? string.Empty;
                        data.local = reader["location"] as string ?? string.Empty;
                        data.contact = reader["contact"] as string ?? string.Empty;
                        data.ip = reader["address"] as string ?? string.Empty;
                        data.host = reader["device_host"] as string ?? string.Empty;
                        data.color = reader["color"] as string ?? string.Empty;
                        data.type = reader["device_type"] as string ?? string.Empty;
                        data.mac = reader["mac_address"] as string ?? string.Empty;
                    }
                    inventoryList.Add(data);
                }
            }
            catch(Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(GetQueueInventoryList));
            }

            return inventoryList;
        }

        /// <summary>
        /// Deletes every queue row whose id is in dataList, using one statement built from the
        /// joined ids; for example, [4, 7, 9] gives WHERE id IN (4,7,9). An empty list gives IN (),
        /// which MySQL rejects, so the call logs the error and returns false.
        /// </summary>
        public bool DeleteQueueInventoryList(List<int> dataList)
        {
            bool result = false;
            int errorCount = 0;
            DbAccess dba = new();

            // Only a deadlock (MySQL error 1213) loops again. With dbConfigErrorRetries = 3,
            // deadlocks on tries 1 and 2 each sleep dbConfigErrorSecondsToWait seconds, and a
            // third deadlock logs the final error and returns false. A retry setting of 0 or less
            // never runs the delete.
            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    command.CommandText = "DELETE FROM mps_queue_inventory WHERE id IN (" + string.Join(",",dataList) + ");";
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
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(DeleteQueueInventoryList));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(DeleteQueueInventoryList));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Any other MySQL error is logged once and not retried.
                        log.Add(LogType.error, ex.Message, nameof(DeleteQueueInventoryList));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(DeleteQueueInventoryList));
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Single-id form of DeleteQueueInventoryList, with the id bound as a parameter. It follows
        /// the same deadlock retry rules and returns true once the statement runs, even if no row
        /// had that id, because the affected-row count is not checked.
        /// </summary>
        public bool DeleteQueueInventory(int data)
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
                    command.CommandText = "DELETE FROM mps_queue_inventory WHERE id = @id;";
                    command.Parameters.AddWithValue("@id", data);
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
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Global.Config.dbConfigErrorRetries})", nameof(DeleteQueueInventory));
                        if (errorCount >= Global.Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, nameof(DeleteQueueInventory));
                        }
                        else
                        {
                            Thread.Sleep(Global.Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, nameof(DeleteQueueInventory));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, nameof(DeleteQueueInventory));
                    break;
                }
            }
            return result;
        }
    }
}
