/*
 * Moves monitoring-agent records from a shared MySQL queue table into per-partner `agentes`
 * tables. `GetQueueList` reads queued agents in id order from the main connection. `Add`,
 * `AddList`, `Update` and `Exists` write to or query the partner database chosen through
 * `DbAccess.PartnerConnect`. `DeleteQueueAgentList` removes handled ids from the queue. Each write
 * method opens its own connection per attempt and retries only on MySQL deadlocks (error 1213),
 * waiting between tries. Every other error is logged and ends the call with a false or empty
 * result instead of throwing.
 */
using System.Collections.Generic;
using MySql.Data.MySqlClient;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;
using System;

namespace MpsDeviceProcessor.Database
{
    public class DbAgent
    {
        /// <summary>
        /// Shared by all methods; errors and deadlock warnings go here instead of being thrown to
        /// the caller.
        /// </summary>
        private readonly Log log = new Log();

        /// <summary>
        /// Returns at most maxRows queued agents, lowest id first; on any failure it logs and
        /// returns whatever rows were read before the error, possibly none.
        /// </summary>
        public List<Agent> GetQueueList(int maxRows)
        {
            List<Agent> data = new List<Agent>();

            try
            {
                DbAccess access = new DbAccess();

                using (MySqlCommand cmd = new MySqlCommand())
                {
                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    // maxRows is an int, so only its digits enter the SQL; ordering by id makes
                    // repeated calls take the oldest queue entries first.
                    cmd.CommandText = "SELECT * FROM mps_queue_agents ORDER BY id LIMIT " + maxRows.ToString();
                    // Assigning inside using disposes the connection when reading ends, even if a
                    // row conversion throws.
                    using (cmd.Connection = access.DataConnect())
                    using (var reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // NULL columns become 0, empty strings or DateTime.MinValue, so
                            // callers never see null fields; note the queue column customer maps
                            // to client and main_version to version.
                            Agent agent = new Agent()
                            {
                                id = reader["id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id"]),
                                partner = reader["partner"] as string ?? string.Empty,
                                client = reader["customer"] as string ?? string.Empty,
                                lastCollectTime = reader["reading_at"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["reading_at"]),
                                host = reader["host"] as string ?? string.Empty,
                                operatingSystem = reader["os"] as string ?? string.Empty,
                                ip = reader["ip"] as string ?? string.Empty,
                                domain = reader["domain"] as string ?? string.Empty,
                                version = reader["main_version"] as string ?? string.Empty
                            };
                            data.Add(agent);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "GetQueueList");
            }

            return data;
        }

        /// <summary>
        /// Returns true only after the DELETE ran; it does not check how many rows were removed.
        /// </summary>
        public bool DeleteQueueAgentList(List<int> idList)
        {
            bool ok = false;
            int count = 0;
            var access = new DbAccess();
            // Worked example with dbConfigErrorRetries = 3 and dbConfigErrorSecondsToWait = 2:
            // deadlocks on tries 1 and 2 each sleep 2 s, and a third deadlock logs the final error
            // and ends the loop, so there are at most 3 attempts and 4 s of waiting. A value of 0
            // or less means no attempt at all and a false result.
            while (count < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new MySqlCommand())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // The ids are ints, so the joined text holds only numbers and commas, e.g.
                        // [4, 7, 9] gives IN (4,7,9).
                        cmd.CommandText = "DELETE FROM mps_queue_agents WHERE id IN (" + string.Join(",", idList) + ");";
                        using (cmd.Connection = access.DataConnect())
                        { cmd.ExecuteNonQuery(); }
                        ok = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    count++;
                    // Only a deadlock is worth retrying because the whole statement was rolled
                    // back; count rises for every MySqlException, but other errors break out right
                    // away.
                    if (ex.Number == 1213) // Deadlock found when trying to get lock; try restarting transaction
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({count}/{Config.dbConfigErrorRetries})", "DeleteQueueAgentList");
                        if (count >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "DeleteQueueAgentList");
                        }
                        else
                        {
                            // Blocks the calling thread; the command is rebuilt on the next pass
                            // because it is created inside the loop.
                            System.Threading.Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        // Non-deadlock database errors such as syntax or connection failures would
                        // fail again, so the loop stops and ok stays false.
                        log.Add(LogType.error, ex.Message, "DeleteQueueAgentList");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    // Non-MySQL exceptions, e.g. a failure inside DbAccess, are not retried
                    // either.
                    log.Add(LogType.error, ex.Message, "DeleteQueueAgentList");
                    break;
                }
            }
            return ok;
        }

        /// <summary>
        /// Inserts one agent into the partner database named by data.partner; partner itself is not
        /// stored as a column.
        /// </summary>
        public bool Add(Agent data)
        {
            bool ok = false;
            int count = 0;
            var access = new DbAccess();
            while (count < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new MySqlCommand())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // INSERT IGNORE turns a duplicate-key row into a no-op without an
                        // exception, so ok is still true when nothing was inserted.
                        cmd.CommandText = "INSERT IGNORE INTO agentes (cliente, leitura, hostname, os, dominio, endereco, mainver) VALUES (@cliente, @leitura, @hostname, @os, @dominio, @endereco, @mainver)";
                        cmd.Parameters.AddWithValue("@cliente", data.client);
                        cmd.Parameters.AddWithValue("@leitura", data.lastCollectTime);
                        cmd.Parameters.AddWithValue("@hostname", data.host);
                        cmd.Parameters.AddWithValue("@os", data.operatingSystem);
                        cmd.Parameters.AddWithValue("@dominio", data.domain);
                        cmd.Parameters.AddWithValue("@endereco", data.ip);
                        cmd.Parameters.AddWithValue("@mainver", data.version);
                        // PartnerConnect picks the target database per call, so each partner's
                        // agents land in that partner's own agentes table.
                        using (cmd.Connection = access.PartnerConnect(data.partner))
                        { cmd.ExecuteNonQuery(); }
                        ok = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    count++;
                    if (ex.Number == 1213) // Deadlock found when trying to get lock; try restarting transaction
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({count}/{Config.dbConfigErrorRetries})", "Add");
                        if (count >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "Add");
                        }
                        else
                        {
                            System.Threading.Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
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
            return ok;
        }

        /// <summary>
        /// Same insert as Add, but all agents go into one multi-row statement against the given
        /// database; either the whole statement runs or the retry logic handles it as one unit.
        /// </summary>
        public bool AddList(List<Agent> dataList, string database)
        {
            bool ok = false;
            int count = 0;
            var access = new DbAccess();
            while (count < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new MySqlCommand())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        cmd.CommandText = "INSERT IGNORE INTO agentes (cliente, leitura, hostname, os, dominio, endereco, mainver) VALUES ";
                        var valuesList = new List<string>();
                        for (int i = 0; i < dataList.Count; i++)
                        {
                            // Index-suffixed names keep parameters distinct per row, e.g. two
                            // agents give (@cliente_0, ...), (@cliente_1, ...).
                            valuesList.Add($"(@cliente_{i}, @leitura_{i}, @hostname_{i}, @os_{i}, @dominio_{i}, @endereco_{i}, @mainver_{i})");
                        }
                        cmd.CommandText += string.Join(", ", valuesList);
                        // Must add the same i-suffixed names used in the text above, or the
                        // statement would reference undefined parameters.
                        for (int i = 0; i < dataList.Count; i++)
                        {
                            cmd.Parameters.AddWithValue($"@cliente_{i}", dataList[i].client);
                            cmd.Parameters.AddWithValue($"@leitura_{i}", dataList[i].lastCollectTime);
                            cmd.Parameters.AddWithValue($"@hostname_{i}", dataList[i].host);
                            cmd.Parameters.AddWithValue($"@os_{i}", dataList[i].operatingSystem);
                            cmd.Parameters.AddWithValue($"@dominio_{i}", dataList[i].domain);
                            cmd.Parameters.AddWithValue($"@endereco_{i}", dataList[i].ip);
                            cmd.Parameters.AddWithValue($"@mainver_{i}", dataList[i].version);
                        }
                        // The database argument, not each agent's partner field, decides where the
                        // whole batch is written.
                        using (cmd.Connection = access.PartnerConnect(database))
                        { cmd.ExecuteNonQuery(); }
                        ok = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    count++;
                    if (ex.Number == 1213) // Deadlock found when trying to get lock; try restarting transaction
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({count}/{Config.dbConfigErrorRetries})", "AddList");
                        if (count >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "AddList");
                        }
                        else
                        {
                            System.Threading.Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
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
            return ok;
        }

        /// <summary>
        /// Overwrites reading time, OS, domain, IP and version for the row keyed by client and
        /// hostname; returns true even if no row matched, since the affected count is ignored.
        /// </summary>
        public bool Update(Agent data)
        {
            bool ok = false;
            int count = 0;
            var access = new DbAccess();
            while (count < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new MySqlCommand())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // client and hostname form the lookup key here, the same pair Exists
                        // checks, so a caller can pick Update or Add from that result.
                        cmd.CommandText = "UPDATE agentes SET leitura = @leitura, os = @os, dominio = @dominio, endereco = @endereco, mainver = @mainver WHERE cliente = @cliente AND hostname = @hostname;";
                        cmd.Parameters.AddWithValue("@leitura", data.lastCollectTime);
                        cmd.Parameters.AddWithValue("@os", data.operatingSystem);
                        cmd.Parameters.AddWithValue("@dominio", data.domain);
                        cmd.Parameters.AddWithValue("@endereco", data.ip);
                        cmd.Parameters.AddWithValue("@mainver", data.version);
                        cmd.Parameters.AddWithValue("@cliente", data.client);
                        cmd.Parameters.AddWithValue("@hostname", data.host);
                        using (cmd.Connection = access.PartnerConnect(data.partner))
                        { cmd.ExecuteNonQuery(); }
                        ok = true;
                        break;
                    }
                }
                catch (MySqlException ex)
                {
                    count++;
                    if (ex.Number == 1213) // Deadlock found when trying to get lock; try restarting transaction
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({count}/{Config.dbConfigErrorRetries})", "Update");
                        if (count >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, "Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "Update");
                        }
                        else
                        {
                            System.Threading.Thread.Sleep(Config.dbConfigErrorSecondsToWait * 1000);
                        }
                    }
                    else
                    {
                        log.Add(LogType.error, ex.Message, "Update");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Add(LogType.error, ex.Message, "Update");
                    break;
                }
            }
            return ok;
        }

        /// <summary>
        /// No retry loop: any error is logged and reported as false, which callers cannot tell
        /// apart from "no such agent".
        /// </summary>
        public bool Exists(string client, string hostname, string database)
        {
            bool ok = false;
            int count = 0;
            try
            {
                DbAccess access = new DbAccess();
                using (MySqlCommand cmd = new MySqlCommand())
                {
                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    cmd.CommandText = "SELECT COUNT(id) FROM agentes WHERE cliente = @cliente AND hostname = @hostname;";
                    cmd.Parameters.AddWithValue("@cliente", client);
                    cmd.Parameters.AddWithValue("@hostname", hostname);
                    using (cmd.Connection = access.PartnerConnect(database))
                    { count = Convert.ToInt32(cmd.ExecuteScalar()); }
                    // More than one matching row still counts as existing.
                    if (count > 0)
                    { ok = true; }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Exists");
            }
            return ok;
        }

    }
}
