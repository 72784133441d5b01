/*
 * Resolves a brand name to its `id_fabricante` in a partner's `fabricante` table. `Get` looks up
 * an existing id, and `Add` inserts a new name and returns the id MySQL generated. Both return 0
 * when nothing is found or an error was logged, so 0 serves as the "no id" signal.
 */
using MySql.Data.MySqlClient;
using System;
using MpsDeviceProcessor.Global;

namespace MpsDeviceProcessor.Database
{
    public class DbBrand
    {
        private readonly Log log = new Log();

        /// <summary>
        /// Returns the new auto-increment id, or 0 if every attempt failed; deadlocks are retried
        /// like the agent writes.
        /// </summary>
        public int Add(string data, string database)
        {
            int id = 0;
            int count = 0;
            while (count < Config.dbConfigErrorRetries)
            {
                try
                {
                    DbAccess access = new DbAccess();
                    using (MySqlCommand cmd = new MySqlCommand())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Both statements run in one batch on the same connection, so
                        // LAST_INSERT_ID reports this insert's id and ExecuteScalar returns it.
                        cmd.CommandText = "INSERT INTO fabricante (fabricante) VALUES (@brand); SELECT LAST_INSERT_ID();";
                        cmd.Parameters.AddWithValue("@brand", data);
                        using (cmd.Connection = access.PartnerConnect(database))
                        { id = Convert.ToInt32(cmd.ExecuteScalar()); }
                        // Leaves the loop after the first success; id keeps the value read above.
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
            return id;
        }

        /// <summary>
        /// Only the first row read is used, so a duplicated brand name yields one of its ids; no
        /// match gives 0.
        /// </summary>
        public int Get(string data, string database)
        {
            int id = 0;
            try
            {
                DbAccess access = new DbAccess();
                using (MySqlCommand cmd = new MySqlCommand())
                {
                    cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                    cmd.CommandText = "SELECT id_fabricante FROM fabricante WHERE fabricante = @brand";
                    cmd.Parameters.AddWithValue("@brand", data);
                    using (cmd.Connection = access.PartnerConnect(database))
                    using (var reader = cmd.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            // A NULL id is treated like a missing brand and reported as 0.
                            id = reader["id_fabricante"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_fabricante"]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, "Get");
            }
            return id;
        }

    }
}
