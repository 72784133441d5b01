/*
 * Writes collected device inventory into the equipamento table of a caller-chosen partner database
 * and records address changes in ip_change. Inserts come in single and batch forms, and in a
 * default and a Distributor Portal flavor that differ only in the ativa value ('a' versus 'i').
 * All inserts use INSERT IGNORE, so rows clashing with an existing key are skipped silently.
 * Inserts and ChangeIp retry on MySQL deadlocks with a pause, while both Update methods and
 * GetOldIp run once and only log failures. GetOldIp reads one device's stored address, and
 * ChangeIp inserts an old/new address pair with a timestamp.
 */
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using MySql.Data.MySqlClient;

namespace MpsDeviceProcessor.Database
{
    public class DbDevice
    {
        /// <summary>
        /// Shared by every method of the class to log deadlock warnings and errors under the
        /// method's name.
        /// </summary>
        private readonly Log log = new();

        /// <summary>
        /// Adiciona uma lista de registros do inventário/equipamentos coletados terminalPRO
        /// </summary>
        /// <param name="dataList"></param>
        /// <returns></returns>
        public bool AddList(List<Inventory> dataList, string database)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            // Retry loop: a success breaks out, a deadlock increments errorCount and sleeps unless
            // the limit is reached, and any other error breaks after logging. With a limit of 2,
            // two deadlocks in a row end the loop and return false.
            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // INSERT IGNORE turns duplicate-key errors into warnings. A batch where
                        // some devices already exist still inserts the rest, and the method
                        // returns true even if no row was added.
                        cmd.CommandText = "" +
                            "INSERT IGNORE INTO equipamento " +
                            "(nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, " +
                            "modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " +
                            "VALUES ";

                        List<string> valuesPlaceHolders = new();

                        // Adds one group of 18 placeholders per device, suffixed with its list
                        // index. Two devices give @nomeEquip_0 … @entrada_0 and @nomeEquip_1 …
                        // @entrada_1, 36 parameters in all.
                        for (int i = 0; i < dataList.Count; i++)
                        {
                            valuesPlaceHolders.Add(
                                $"(@nomeEquip_{i}, @serialEquip_{i}, @endereco_{i}, @ativa_{i}, @contrato_{i}, @status_{i}, " +
                                $"@powerUp_{i}, @fabricante_{i}, @modelo_{i}, @fw_{i}, @atualizacao_{i}, @host_{i}, " +
                            $"@cor_{i}, @tipo_{i}, @idCliente_{i}, @tipoCad_{i}, @idModelo_{i}, @entrada_{i})"
                            );
                        }

                        cmd.CommandText += string.Join(", ", valuesPlaceHolders);

                        // Must walk the list in the same index order as the placeholder loop so
                        // each suffix binds to the right device.
                        for (int i = 0; i < dataList.Count; i++)
                        {
                            // nome_equipamento is filled with the model, the same value that goes
                            // into modelo.
                            cmd.Parameters.AddWithValue($"@nomeEquip_{i}", dataList[i].model);
                            cmd.Parameters.AddWithValue($"@serialEquip_{i}", dataList[i].serial);
                            cmd.Parameters.AddWithValue($"@endereco_{i}", dataList[i].ip);
                            // These flags are constants rather than inventory data: ativa and
                            // contrato are 'a', and tipo_cad below is 'auto'. The Distributor
                            // Portal methods store ativa as 'i' instead.
                            cmd.Parameters.AddWithValue($"@ativa_{i}", "a");
                            cmd.Parameters.AddWithValue($"@contrato_{i}", "a");
                            cmd.Parameters.AddWithValue($"@status_{i}", dataList[i].status);
                            cmd.Parameters.AddWithValue($"@powerUp_{i}", dataList[i].uptime);
                            cmd.Parameters.AddWithValue($"@fabricante_{i}", dataList[i].brand);
                            cmd.Parameters.AddWithValue($"@modelo_{i}", dataList[i].model);
                            cmd.Parameters.AddWithValue($"@fw_{i}", dataList[i].firmware);
                            // The update time and the entry date both come from lastCollectTime,
                            // so a newly inserted row starts with the two equal.
                            cmd.Parameters.AddWithValue($"@atualizacao_{i}", dataList[i].lastCollectTime);
                            cmd.Parameters.AddWithValue($"@host_{i}", dataList[i].host);
                            cmd.Parameters.AddWithValue($"@cor_{i}", dataList[i].color);
                            cmd.Parameters.AddWithValue($"@tipo_{i}", dataList[i].type);
                            cmd.Parameters.AddWithValue($"@idCliente_{i}", dataList[i].idClient);
                            cmd.Parameters.AddWithValue($"@tipoCad_{i}", "auto");
                            cmd.Parameters.AddWithValue($"@idModelo_{i}", dataList[i].idModel);
                            cmd.Parameters.AddWithValue($"@entrada_{i}", dataList[i].lastCollectTime);
                        }

                        // The assignment yields the connection, so the using block disposes it as
                        // soon as the batch statement finishes.
                        using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                        {
                            cmd.ExecuteNonQuery();
                        }

                        status = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    errorCount++;

                    // MySQL error 1213 is a deadlock, the only error retried; the whole batch
                    // statement is resent on the next pass.
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "AddList");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "AddList");
                        }
                        else
                        {
                            // Sleeps dbConfigErrorSecondsToWait seconds (3 becomes 3000 ms) on the
                            // calling thread before the next attempt.
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, "AddList");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "AddList");
                    break;
                }
            }

            return status;
        }
        /// <summary>
        /// Single-device form of AddList with the same column values and retry rules. A device
        /// whose key already exists is ignored and still counts as success.
        /// </summary>
        public bool Add(Inventory data, string database)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        cmd.CommandText = "" +
                            "INSERT IGNORE INTO equipamento " +
                            "(nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, " +
                            "modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " +
                            "VALUES (@nomeEquip, @serialEquip, @endereco, @ativa, @contrato, @status, @powerUp, @fabricante, " +
                            "@modelo, @fw, @atualizacao, @host, " +
                            "@cor, @tipo, @idCliente, @tipoCad, @idModelo, @entrada)";

                        // As in the batch, the model doubles as the equipment name.
                        cmd.Parameters.AddWithValue("@nomeEquip", data.model);
                        cmd.Parameters.AddWithValue("@serialEquip", data.serial);
                        cmd.Parameters.AddWithValue("@endereco", data.ip);
                        cmd.Parameters.AddWithValue("@ativa", "a");
                        cmd.Parameters.AddWithValue("@contrato", "a");
                        cmd.Parameters.AddWithValue("@status", data.status);
                        cmd.Parameters.AddWithValue("@powerUp", data.uptime);
                        cmd.Parameters.AddWithValue("@fabricante", data.brand);
                        cmd.Parameters.AddWithValue("@modelo", data.model);
                        cmd.Parameters.AddWithValue("@fw", data.firmware);
                        cmd.Parameters.AddWithValue("@atualizacao", data.lastCollectTime);
                        cmd.Parameters.AddWithValue("@host", data.host);
                        cmd.Parameters.AddWithValue("@cor", data.color);
                        cmd.Parameters.AddWithValue("@tipo", data.type);
                        cmd.Parameters.AddWithValue("@idCliente", data.idClient);
                        cmd.Parameters.AddWithValue("@tipoCad", "auto");
                        cmd.Parameters.AddWithValue("@idModelo", data.idModel);
                        cmd.Parameters.AddWithValue("@entrada", data.lastCollectTime);

                        using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                        {
                            cmd.ExecuteNonQuery();
                        }

                        status = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    errorCount++;

                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "Add");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "Add");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, "Add");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "Add");
                    break;
                }
            }

            return status;
        }
        /// <summary>
        /// Refreshes an existing row by id_equipamento with the latest collected values, clears
        /// excluido to NULL and sets ativa to 'a'. It runs once, with no deadlock retry and no
        /// CommandTimeout set, so the driver default timeout applies. It returns true whenever the
        /// statement runs, even if no row has the given id.
        /// </summary>
        public bool Update(Inventory data, string database)
        {
            bool status = false;
            DbAccess dbAccess = new();

            try
            {
                using (MySqlCommand cmd = new())
                {
                    // Serial, brand, model, client and model id are left untouched; only the
                    // listed columns change.
                    cmd.CommandText = "UPDATE equipamento SET " +
                        "atualizacao = @leitura, " +
                        "firmware = @firmware, " +
                        "powerup = @uptime, " +
                        "status = @status, " +
                        "endereco = @endereco, " +
                        "hostname = @host, " +
                        "cor = @color, " +
                        "tipo = @tipo, " +
                        "excluido = NULL, " +
                        "ativa = 'a' " +
                        "WHERE id_equipamento = @idEquip ";

                    cmd.Parameters.AddWithValue("@leitura", data.lastCollectTime);
                    cmd.Parameters.AddWithValue("@firmware", data.firmware);
                    cmd.Parameters.AddWithValue("@uptime", data.uptime);
                    cmd.Parameters.AddWithValue("@status", data.status);
                    cmd.Parameters.AddWithValue("@endereco", data.ip);
                    cmd.Parameters.AddWithValue("@host", data.host);
                    cmd.Parameters.AddWithValue("@color", data.color);
                    cmd.Parameters.AddWithValue("@tipo", data.type);
                    // Matches on the stored row key, so data.idDevice must already hold the
                    // id_equipamento of the target row.
                    cmd.Parameters.AddWithValue("@idEquip", data.idDevice);

                    using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                    {
                        cmd.ExecuteNonQuery();
                    }

                    status = true;
                }
            }
            catch (Exception ex)
            {
                // Every failure, a deadlock included, is logged once and reported as false.
                log.Add(LogType.error, ex.Message, "Update");
            }

            return status;
        }

        /// <summary>
        /// Adiciona uma lista de registros do inventário/equipamentos coletados Distributor Portal
        /// </summary>
        /// <param name="dataList"></param>
        /// <returns></returns>
        public bool AddList_DistributorPortal(List<Inventory> dataList, string database)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Batch insert identical to AddList apart from ativa. Because of INSERT
                        // IGNORE, devices whose key already exists keep their stored row,
                        // including its ativa value.
                        cmd.CommandText = "" +
                            "INSERT IGNORE INTO equipamento " +
                            "(nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, " +
                            "modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " +
                            "VALUES ";

                        List<string> valuesPlaceHolders = new();

                        for (int i = 0; i < dataList.Count; i++)
                        {
                            valuesPlaceHolders.Add(
                                $"(@nomeEquip_{i}, @serialEquip_{i}, @endereco_{i}, @ativa_{i}, @contrato_{i}, @status_{i}, " +
                                $"@powerUp_{i}, @fabricante_{i}, @modelo_{i}, @fw_{i}, @atualizacao_{i}, @host_{i}, " +
                            $"@cor_{i}, @tipo_{i}, @idCliente_{i}, @tipoCad_{i}, @idModelo_{i}, @entrada_{i})"
                            );
                        }

                        cmd.CommandText += string.Join(", ", valuesPlaceHolders);

                        for (int i = 0; i < dataList.Count; i++)
                        {
                            cmd.Parameters.AddWithValue($"@nomeEquip_{i}", dataList[i].model);
                            cmd.Parameters.AddWithValue($"@serialEquip_{i}", dataList[i].serial);
                            cmd.Parameters.AddWithValue($"@endereco_{i}", dataList[i].ip);
                            // The only difference from AddList: devices enter with ativa 'i'
                            // instead of 'a', while contrato stays 'a'.
                            cmd.Parameters.AddWithValue($"@ativa_{i}", "i");
                            cmd.Parameters.AddWithValue($"@contrato_{i}", "a");
                            cmd.Parameters.AddWithValue($"@status_{i}", dataList[i].status);
                            cmd.Parameters.AddWithValue($"@powerUp_{i}", dataList[i].uptime);
                            cmd.Parameters.AddWithValue($"@fabricante_{i}", dataList[i].brand);
                            cmd.Parameters.AddWithValue($"@modelo_{i}", dataList[i].model);
                            cmd.Parameters.AddWithValue($"@fw_{i}", dataList[i].firmware);
                            cmd.Parameters.AddWithValue($"@atualizacao_{i}", dataList[i].lastCollectTime);
                            cmd.Parameters.AddWithValue($"@host_{i}", dataList[i].host);
                            cmd.Parameters.AddWithValue($"@cor_{i}", dataList[i].color);
                            cmd.Parameters.AddWithValue($"@tipo_{i}", dataList[i].type);
                            cmd.Parameters.AddWithValue($"@idCliente_{i}", dataList[i].idClient);
                            cmd.Parameters.AddWithValue($"@tipoCad_{i}", "auto");
                            cmd.Parameters.AddWithValue($"@idModelo_{i}", dataList[i].idModel);
                            cmd.Parameters.AddWithValue($"@entrada_{i}", dataList[i].lastCollectTime);
                        }

                        // Opens the caller-chosen partner database and closes the connection after
                        // the single batch statement.
                        using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                        {
                            cmd.ExecuteNonQuery();
                        }

                        status = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    errorCount++;

                    // Same deadlock handling as AddList: retried with a pause until
                    // dbConfigErrorRetries is reached.
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "AddList_DistributorPortal");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "AddList_DistributorPortal");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, "AddList_DistributorPortal");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "AddList_DistributorPortal");
                    break;
                }
            }

            return status;
        }
        /// <summary>
        /// Single-device counterpart of AddList_DistributorPortal. It uses the same INSERT IGNORE,
        /// stores ativa as 'i' and follows the same deadlock retry rule.
        /// </summary>
        public bool Add_DistributorPortal(Inventory data, string database)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        cmd.CommandText = "" +
                            "INSERT IGNORE INTO equipamento " +
                            "(nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, " +
                            "modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " +
                            "VALUES (@nomeEquip, @serialEquip, @endereco, @ativa, @contrato, @status, @powerUp, @fabricante, " +
                            "@modelo, @fw, @atualizacao, @host, " +
                            "@cor, @tipo, @idCliente, @tipoCad, @idModelo, @entrada)";

                        cmd.Parameters.AddWithValue("@nomeEquip", data.model);
                        cmd.Parameters.AddWithValue("@serialEquip", data.serial);
                        cmd.Parameters.AddWithValue("@endereco", data.ip);
                        // Stored as 'i' here, unlike Add, which stores 'a'.
                        cmd.Parameters.AddWithValue("@ativa", "i");
                        cmd.Parameters.AddWithValue("@contrato", "a");
                        cmd.Parameters.AddWithValue("@status", data.status);
                        cmd.Parameters.AddWithValue("@powerUp", data.uptime);
                        cmd.Parameters.AddWithValue("@fabricante", data.brand);
                        cmd.Parameters.AddWithValue("@modelo", data.model);
                        cmd.Parameters.AddWithValue("@fw", data.firmware);
                        cmd.Parameters.AddWithValue("@atualizacao", data.lastCollectTime);
                        cmd.Parameters.AddWithValue("@host", data.host);
                        cmd.Parameters.AddWithValue("@cor", data.color);
                        cmd.Parameters.AddWithValue("@tipo", data.type);
                        cmd.Parameters.AddWithValue("@idCliente", data.idClient);
                        cmd.Parameters.AddWithValue("@tipoCad", "auto");
                        cmd.Parameters.AddWithValue("@idModelo", data.idModel);
                        cmd.Parameters.AddWithValue("@entrada", data.lastCollectTime);

                        using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                        {
                            cmd.ExecuteNonQuery();
                        }

                        status = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    errorCount++;

                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "Add_DistributorPortal");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "Add_DistributorPortal");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, "Add_DistributorPortal");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "Add_DistributorPortal");
                    break;
                }
            }

            return status;
        }
        /// <summary>
        /// Same refresh as Update, but ativa is left unchanged, so a row stored with 'i' keeps it.
        /// excluido is still cleared, and the call runs once without retry or a command timeout.
        /// </summary>
        public bool Update_DistributorPortal(Inventory data, string database)
        {
            bool status = false;
            DbAccess dbAccess = new();

            try
            {
                using (MySqlCommand cmd = new())
                {
                    cmd.CommandText = "UPDATE equipamento SET " +
                        "atualizacao = @leitura, " +
                        "firmware = @firmware, " +
                        "powerup = @uptime, " +
                        "status = @status, " +
                        "endereco = @endereco, " +
                        "hostname = @host, " +
                        "cor = @color, " +
                        "tipo = @tipo, " +
                        "excluido = NULL " +
                        "WHERE id_equipamento = @idEquip ";

                    cmd.Parameters.AddWithValue("@leitura", data.lastCollectTime);
                    cmd.Parameters.AddWithValue("@firmware", data.firmware);
                    cmd.Parameters.AddWithValue("@uptime", data.uptime);
                    cmd.Parameters.AddWithValue("@status", data.status);
                    cmd.Parameters.AddWithValue("@endereco", data.ip);
                    cmd.Parameters.AddWithValue("@host", data.host);
                    cmd.Parameters.AddWithValue("@color", data.color);
                    cmd.Parameters.AddWithValue("@tipo", data.type);
                    // The row is found by idDevice alone; no row matching still returns true.
                    cmd.Parameters.AddWithValue("@idEquip", data.idDevice);

                    using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                    {
                        cmd.ExecuteNonQuery();
                    }

                    status = true;
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Update_DistributorPortal");
            }

            return status;
        }
        /// <summary>
        /// Reads the stored endereco of one device by id. It returns an empty string when no row
        /// matches, the column is NULL or not a string, or the query fails, and only the failure is
        /// logged. Callers cannot tell these cases apart from a stored empty address.
        /// </summary>
        public string GetOldIp(int data, string database)
        {
            string ip = string.Empty;
            try
            {
                DbAccess dbAccess = new();
                using (MySqlCommand cmd = new())
                {
                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    cmd.CommandText = "SELECT endereco FROM equipamento WHERE id_equipamento = @id_equipamento;";
                    cmd.Parameters.AddWithValue("@id_equipamento", data);
                
                    // Stacked usings dispose the reader first and then the connection when the
                    // block ends.
                    using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                    using (var rdr = cmd.ExecuteReader())
                    {
                        // Only the first returned row is read.
                        if (rdr.Read())
                        {
                            // The as cast yields null for DBNull, which the ?? operator turns into
                            // an empty string.
                            ip = rdr["endereco"] as string ?? string.Empty;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "GetOldIp");
            }
            return ip;
        }
        /// <summary>
        /// Records one address change for a device as a new ip_change row with the old address, the
        /// new address and the update time. This is a plain INSERT, so a key clash raises a
        /// non-deadlock error, which is logged and returns false without retry. Deadlocks retry the
        /// same way as the inserts.
        /// </summary>
        public bool ChangeIp(ChangeIpData data, string database)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        cmd.CommandText = "INSERT INTO ip_change (id_equipamento, " +
                                                                "endereco_old, " +
                                                                "endereco_new, " +
                                                            "data_change" +
                                                            ") " +
                            "VALUES (@deviceId, @ipOld, @ipNew, @leitura);";

                        cmd.Parameters.AddWithValue("@deviceId", data.idDevice);
                        cmd.Parameters.AddWithValue("@ipOld", data.ipOld);
                        cmd.Parameters.AddWithValue("@ipNew", data.ipNew);
                        // data_change takes the change record's lastUpdateTime, not the current
                        // clock.
                        cmd.Parameters.AddWithValue("@leitura", data.lastUpdateTime);

                        using ((cmd.Connection = dbAccess.PartnerConnect(database))!)
                        {
                            cmd.ExecuteNonQuery();
                        }

                        status = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    errorCount++;

                    // Deadlock: the insert is retried after the configured pause until the retry
                    // limit is reached.
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "ChangeIp");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "ChangeIp");
                        }
                        else
                        {
                            Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Any other MySQL error, such as a key clash, is logged and ends the loop
                        // with status false.
                        log.Add(LogType.error, ex.Message, "ChangeIp");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "ChangeIp");
                    break;
                }
            }

            return status;
        }
        public void GetDeviceInformation()
        {

        }
    }
}
