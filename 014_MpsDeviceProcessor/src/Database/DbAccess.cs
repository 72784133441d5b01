/*
 * Opens MySQL connections from the static settings in Config: one to the queue database, one to a
 * partner database chosen by name, and one to the cache database on the partner server. Each
 * method returns a connection that is already open, so the caller owns it and must dispose it.
 * With pooling on, disposing hands it back to a pool of at most 100.
 */
using MpsDeviceProcessor.Global;
using MySql.Data.MySqlClient;

namespace MpsDeviceProcessor.Database
{
    public class DbAccess
    {
        public MySqlConnection DataConnect()
        {
            // No Port is set here, so the connector's default port is used for the queue database.
            var connectionString = string.Format("Server={0};Database={1};User ID={2};Password={3};Persist Security Info=True;Pooling=true;Max Pool Size=100;", Config.queueReaderDbHost, Config.queueReaderDbName, Config.queueReaderDbUser, Config.queueReaderDbPass);
            var con = new MySqlConnection(connectionString);
            con.Open();
            return con;
        }

        public MySqlConnection PartnerConnect(string dbName)
        {
            var connectionString = string.Empty;
            connectionString = string.Format("Server={0};Port={1};Database={2};User ID={3};Password={4};Persist Security Info=True;Pooling=true;Max Pool Size=100;", Config.dbPartnerHost, Config.dbPartnerPort, dbName, Config.dbPartnerUser, Config.dbPartnerPass);
            var con = new MySqlConnection(connectionString);
            con.Open();
            return con;
        }

        public MySqlConnection CacheDatabaseConnect()
        {
            var connectionString = string.Empty;
            // The cache database name is lowercased. Host, port and credentials are the same ones
            // PartnerConnect uses.
            connectionString = string.Format("Server={0};Port={1};Database={2};User ID={3};Password={4};Persist Security Info=True;Pooling=true;Max Pool Size=100;", Config.dbPartnerHost, Config.dbPartnerPort, Config.cacheDatabaseName.ToLower(), Config.dbPartnerUser, Config.dbPartnerPass);
            var con = new MySqlConnection(connectionString);
            con.Open();
            return con;
        }
    }
}
