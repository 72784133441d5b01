/*
 * Writes, counts and trims rows of the mps_logs table, and each method opens its own DbAccess data
 * connection. Every method swallows its own exceptions without retrying, so a failure shows only
 * as the default return value.
 */
namespace MpsDeviceProcessor.Database
{
    using MpsDeviceProcessor.Global;
    using MySql.Data.MySqlClient;
    using System.Runtime.CompilerServices;

    public class DbLog()
    {
        /// <summary>
        /// Stores the local time as formatted text, the fixed source 'device-processor', the type
        /// name, and the message prefixed with the caller's member name, which the compiler fills
        /// in when the argument is omitted. For example, Add(LogType.error, "timeout") called from
        /// Run stores "[Run] : timeout".
        /// </summary>
        public void Add(LogType type, string message, [CallerMemberName] string callerMethod = "")
        {
            DbAccess dba = new();
            try
            {
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                command.CommandText = "INSERT INTO mps_logs (creation_date, source, type, message) VALUES (@creationDate, 'device-processor', @type, @message);";
                command.Parameters.AddWithValue("@creationDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                command.Parameters.AddWithValue("@type", type.ToString());
                command.Parameters.AddWithValue("@message", "["+ callerMethod + "] : " + message);
                using var connection = command.Connection = dba.DataConnect();
                command.ExecuteNonQuery();
            }
            catch (Exception)
            {
                // se teve erro eu evito log pra nao entrar em loop
            }
        }

        /// <summary>
        /// Returns 0 both for an empty table and for a failed query, so a caller cannot tell the
        /// two apart.
        /// </summary>
        public int Count()
        {
            int count = 0;
            DbAccess dba = new();
            try
            {
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                command.CommandText = "SELECT COUNT(id) FROM mps_logs;";
                using var connection = command.Connection = dba.DataConnect();
                count = Convert.ToInt32(command.ExecuteScalar());
            }
            catch (Exception)
            {
                // se teve erro eu evito log pra nao entrar em loop
            }
            return count;
        }
        /// <summary>
        /// Removes the qtd rows with the lowest ids. A qtd of 0 deletes nothing, and a negative
        /// value makes the LIMIT invalid, so the catch leaves the result false.
        /// </summary>
        public bool Delete(int qtd)
        {
            bool result = false;
            DbAccess dba = new();
            try
            {
                using var command = new MySqlCommand();
                command.CommandTimeout = Global.Config.dbConfigCommandTimeout;
                command.CommandText = $"DELETE FROM mps_logs ORDER BY id LIMIT {qtd};";
                using var connection = command.Connection = dba.DataConnect();
                command.ExecuteNonQuery();
                result = true;
            }
            catch (Exception)
            {
                // se teve erro eu evito log pra nao entrar em loop

            }
            return result;
        }
    }
}
