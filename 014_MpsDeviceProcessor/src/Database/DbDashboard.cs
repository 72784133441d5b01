/*
 * Queues dashboard refresh requests by writing rows to the dashboard_update table of a partner
 * database, either one row or a batch in a single statement. Both methods follow one pattern. They
 * build a parameterized MySQL command, open a connection through DbAccess.PartnerConnect and
 * execute it. They retry only on deadlocks, pausing between tries. The result is true only when
 * the statement ran, and every other failure is logged and ends the attempt at once.
 */
using MpsDeviceProcessor.Models;
using MySql.Data.MySqlClient;
using MpsDeviceProcessor.Global;

namespace MpsDeviceProcessor.Database
{
    public class DbDashboard
    {
        /// <summary>
        /// Shared by both methods to record deadlock warnings and failures, each tagged with the
        /// calling method's name.
        /// </summary>
        private readonly Log log = new();

        /// <summary>
        /// Adiciona um registro para o agente gerar dados de dashboard/gráficos
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public bool Add(Counter data)
        {
            bool status = false;
            int errorCount = 0;
            DbAccess dbAccess = new();

            // Runs at most dbConfigErrorRetries attempts, and success breaks out, so the counter
            // grows only on MySQL errors. With a limit of 3 and repeated deadlocks, tries 1 and 2
            // log a warning and sleep, and try 3 logs the final error. The loop then ends with
            // status still false. A limit of zero or less skips the loop and returns false without
            // touching the database.
            while (errorCount < Config.dbConfigErrorRetries)
            {
                try
                {
                    using (MySqlCommand cmd = new())
                    {
                        cmd.CommandTimeout = Config.dbConfigCommandTimeout;
                        // Each row is written with status 'N'. If the insert hits an existing
                        // unique key, ON DUPLICATE KEY UPDATE resets that row's status to 'N' and
                        // its day instead of failing, so repeated calls for the same key raise no
                        // duplicate errors.
                        cmd.CommandText = "" +
                            "INSERT INTO dashboard_update " +
                            "(status, dia)" +
                            "VALUES " +
                            "(@status, @dia) " +
                            "ON DUPLICATE KEY UPDATE " +
                            "status = VALUES(status), " +
                            "dia = VALUES(dia); ";

                        cmd.Parameters.AddWithValue("@status", 'N');
                        // Only the calendar day is kept: a collect time of 14:30 is stored as
                        // midnight of the same day, so every collection on one day yields the same
                        // value.
                        cmd.Parameters.AddWithValue("@dia", data.lastCollectTime.Date);

                        // The assignment expression yields the new connection, so the using block
                        // closes it right after the command runs. The database name comes from the
                        // counter's partner field.
                        using ((cmd.Connection = dbAccess.PartnerConnect(data.partner))!)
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

                    // 1213 is MySQL's deadlock error and the only case treated as transient and
                    // retried; any other server error stops at once.
                    if (ex.Number == 1213)
                    {
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "Add");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "Add");
                        }
                        else
                        {
                            // Pauses between deadlock retries, converting seconds to milliseconds
                            // (5 becomes 5000). This blocks the calling thread.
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
        /// Adiciona uma lista de registros para o agente gerar dados de dashboard/gráficos
        /// </summary>
        /// <param name="dataList"></param>
        /// <returns></returns>
        public bool AddList(List<Counter> dataList, string database)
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
                        // Builds one multi-row INSERT so the whole list is sent as a single
                        // statement. For two counters the text becomes VALUES (@status_0, @dia_0),
                        // (@status_1, @dia_1).
                        cmd.CommandText = "INSERT INTO dashboard_update (status, dia) VALUES ";

                        List<string> valuesPlaceHolders = new();

                        for (int i = 0; i < dataList.Count; i++)
                        {
                            valuesPlaceHolders.Add($"(@status_{i}, @dia_{i})");
                        }

                        cmd.CommandText += string.Join(", ", valuesPlaceHolders);
                        cmd.CommandText += @" ON DUPLICATE KEY UPDATE 
                          status = VALUES(status), 
                          dia = VALUES(dia);";

                        // Parameter names must match the placeholders built above by the same
                        // index i, two per counter.
                        for (int i = 0; i < dataList.Count; i++)
                        {
                            cmd.Parameters.AddWithValue($"@status_{i}", 'N');
                            cmd.Parameters.AddWithValue($"@dia_{i}", dataList[i].lastCollectTime.Date);
                        }

                        // Unlike Add, the target database comes from the caller rather than from
                        // each counter.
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
                        log.Add(LogType.warning, $"Deadlock detectado, tentando novamente ({errorCount}/{Config.dbConfigErrorRetries})", "AddList");
                        if (errorCount >= Config.dbConfigErrorRetries)
                        {
                            log.Add(LogType.error, $"Número máximo de tentativas atingido. Operação falhou - " + ex.Message, "AddList");
                        }
                        else
                        {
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
    }
}
