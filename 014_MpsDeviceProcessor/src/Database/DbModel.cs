/*
 * Looks up and inserts rows of the modelo table in a partner database, which is chosen by name
 * through DbAccess.PartnerConnect, and returns the model id or 0. Add retries on MySQL deadlocks
 * and waits between tries, while Get makes a single attempt. Both methods report failures through
 * the shared Log instance instead of throwing.
 */
namespace MpsDeviceProcessor.Database
{
    using MpsDeviceProcessor.Global;
    using MySql.Data.MySqlClient;

    public class DbModel()
    {
        private readonly Log log = new();

        /// <summary>
        /// Returns the new id, or 0 when every try deadlocked or another error stopped it. As
        /// elsewhere in this layer, only error 1213 loops, for up to dbConfigErrorRetries tries.
        /// </summary>
        public int Add(string model, int idBrand, string database)
        {
            int idModel = 0;
            int errorCount = 0;
            while (errorCount < Global.Config.dbConfigErrorRetries)
            {
                try
                {
                    DbAccess dba = new();
                    using var command = new MySqlCommand();
                    command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                    // The INSERT and SELECT LAST_INSERT_ID() run as one command on one connection,
                    // which LAST_INSERT_ID needs because its value is kept per connection. The
                    // INSERT returns no result set, so ExecuteScalar reads the generated id.
                    command.CommandText = "INSERT INTO modelo (id_fabricante, modelo, imagem) " +
                                            "VALUES (@idBrand, @model, @image); SELECT LAST_INSERT_ID();";
                    command.Parameters.AddWithValue("@idBrand", idBrand);
                    command.Parameters.AddWithValue("@model", model);
                    // The image column always gets the literal text imagem.
                    command.Parameters.AddWithValue("@image", "imagem");
                    using var connection = command.Connection = dba.PartnerConnect(database);
                    idModel = Convert.ToInt32(command.ExecuteScalar());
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
            return idModel;
        }

        /// <summary>
        /// Compares the model name as the column's collation does and takes the first row read.
        /// With no ORDER BY, which of several matching rows wins is not fixed. A result of 0 means
        /// no match, a null id, or a logged error.
        /// </summary>
        public int Get(string data, string database)
        {
            int idModel = 0;
            try
            {
                DbAccess dba = new();
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                command.CommandText = "SELECT id FROM modelo WHERE modelo = @model";
                command.Parameters.AddWithValue("@model", data);
                using var connection = command.Connection = dba.PartnerConnect(database);
                using var reader = command.ExecuteReader();
                if (reader.Read())
                {
                    idModel = reader["id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id"]);
                }
            }
            catch (Exception ex)
            {
                log.Add(LogType.error, ex.Message, nameof(Get));
            }
            return idModel;
        }
    }
}
