/*
 * Loads reference data from MySQL databases into in-memory collections for caching. Every method
 * follows the same pattern: it creates a new DbAccess, gets a connection from PartnerConnect (or
 * CacheDatabaseConnect when listing databases), runs one fixed query with
 * Config.dbConfigCommandTimeout, and maps each row into a model. Null columns become 0 or an empty
 * string. Any exception is caught and logged through the shared log field under the method's name,
 * and the method still returns whatever it collected before the failure, which may be nothing. The
 * methods share no state except that log, so they can be called in any order and repeatedly.
 */
using System.Collections.Concurrent;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Models;

namespace MpsDeviceProcessor.Database;

/// <summary>
/// Each public method opens and disposes its own command, connection and reader, so one instance
/// can be reused across partners and databases.
/// </summary>
public class DbCache
{
    /// <summary>
    /// Only written to from the catch blocks; a failed query surfaces here and as a short or empty
    /// result, never as an exception to the caller.
    /// </summary>
    private readonly Log log = new();

    /// <summary>
    /// Returns active clients (status 'a') sorted by name, each with its id and name; the list is
    /// empty if the query fails or no client is active.
    /// </summary>
    public List<CacheClientData> GetAllClientData(string partner)
    {
        var data = new List<CacheClientData>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            // The \t after SELECT is only whitespace to MySQL; the aliases idCliente and
            // nomeCliente are the names the reader looks up below.
            command.CommandText = "SELECT\tid_cliente AS idCliente, nome AS nomeCliente FROM cliente WHERE status = 'a' ORDER BY nome";
            // C# disposes using declarations in reverse order at the end of the try block: first
            // the reader, then the connection, then the command.
            using var connection = command.Connection = dbAccess.PartnerConnect(partner);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                // A null id becomes 0. The name uses `as string`, so a null, or any value the
                // driver returns as a non-string type, becomes an empty string.
                var clientData = new CacheClientData
                {
                    id = reader["idCliente"] == DBNull.Value ? 0 : Convert.ToInt32(reader["idCliente"]),
                    name = reader["nomeCliente"] as string ?? string.Empty
                };
                data.Add(clientData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllClientData");
        }

        return data;
    }

    /// <summary>
    /// The LEFT JOIN keeps clients that have no devices. Such a client yields one row whose device
    /// fields come from the IFNULL defaults: idDevice 0 and "-" for the serial, status, update,
    /// deleted flag and address. A client with three devices yields three rows, sorted by client
    /// name and then by serial.
    /// </summary>
    public List<CacheInventoryData> GetAllInventoryData(string partner)
    {
        var data = new List<CacheInventoryData>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            // upper(database()) puts the current schema name, uppercased, on every row, so each
            // entry records which partner database it came from.
            command.CommandText = "SELECT c.id_cliente AS idCliente, c.nome AS nomeCliente, c.status AS statusCliente, IFNULL(e.numero_serie, '-') AS numeroSerie, IFNULL(e.id_equipamento, 0) AS idEquipamento, IFNULL(e.ativa, '-') AS statusEquipamento, IFNULL(e.atualizacao, '-') AS atualizacaoEquipamento, IFNULL(e.excluido, '-') AS statusExcluido, IFNULL(e.endereco, '-') AS enderecoIp, upper(database()) as nomeBancoParceiro FROM cliente c LEFT JOIN equipamento e ON c.id_cliente = e.cliente_id_cliente WHERE c.status = 'a' ORDER BY c.nome, e.numero_serie";
            using var connection = command.Connection = dbAccess.PartnerConnect(partner);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                // statusClient uses ToString() instead of `as string`, so it converts whatever
                // type the column has; DBNull.ToString() gives an empty string. The other text
                // fields use `as string` and end up empty for any non-string value.
                var clientData = new CacheInventoryData
                {
                    idDevice = reader["idEquipamento"] == DBNull.Value ? 0 : Convert.ToInt32(reader["idEquipamento"]),
                    idClient = reader["idCliente"] == DBNull.Value ? 0 : Convert.ToInt32(reader["idCliente"]),
                    nameClient = reader["nomeCliente"] as string ?? string.Empty,
                    statusClient = reader["statusCliente"].ToString() ?? string.Empty,
                    databasePartner = reader["nomeBancoParceiro"] as string ?? string.Empty,
                    serialDevice = reader["numeroSerie"] as string ?? string.Empty,
                    statusDevice = reader["statusEquipamento"] as string ?? string.Empty,
                    lastUpdateDevice = reader["atualizacaoEquipamento"] as string ?? string.Empty,
                    deletedStatusDevice = reader["statusExcluido"] as string ?? string.Empty,
                    ipDevice = reader["enderecoIp"] as string ?? string.Empty
                };
                data.Add(clientData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllInventoryData");
        }

        return data;
    }

    /// <summary>
    /// The database argument goes to PartnerConnect just like the partner argument in the client
    /// methods, so brands are read per partner schema.
    /// </summary>
    public List<Brand> GetAllBrandData(string database)
    {
        var data = new List<Brand>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            // Rows come back ordered by id_fabricante; a null id would be stored as 0.
            command.CommandText = "SELECT id_fabricante, fabricante FROM fabricante ORDER BY id_fabricante";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var manufacturerData = new Brand
                {
                    id = reader["id_fabricante"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_fabricante"]),
                    name = reader["fabricante"] as string ?? string.Empty
                };
                data.Add(manufacturerData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllBrandData");
        }

        return data;
    }

    /// <summary>
    /// Reads the modelo table in id order into Model objects; a null model name becomes an empty
    /// string.
    /// </summary>
    public List<Model> GetAllModelData(string database)
    {
        var data = new List<Model>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT id, modelo FROM modelo ORDER BY id";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var modelData = new Model
                {
                    id = reader["id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id"]),
                    name = reader["modelo"] as string ?? string.Empty
                };
                data.Add(modelData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllModelData");
        }

        return data;
    }

    /// <summary>
    /// Lists every schema visible on the cache connection, enqueued in the order SHOW DATABASES
    /// returns them. Nothing is filtered here, so MySQL's own system schemas are included if the
    /// connection can see them.
    /// </summary>
    public ConcurrentQueue<string> GetAllDatabases()
    {
        var data = new ConcurrentQueue<string>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SHOW DATABASES";
            // This is the only method that uses CacheDatabaseConnect instead of a partner
            // connection, because no partner schema is selected yet.
            using var connection = command.Connection = dbAccess.CacheDatabaseConnect();

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                // SHOW DATABASES returns a single column named Database; a null there would
                // enqueue an empty string.
                data.Enqueue(reader["Database"] as string ?? string.Empty);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllDatabases");
        }

        return data;
    }

    /// <summary>
    /// SELECT * returns every column, but the mapping reads columns by name. If a named column such
    /// as qualidade is missing, the indexer throws on the first row, so the method logs the error
    /// and returns an empty list.
    /// </summary>
    public List<Item> GetAllItems(string database)
    {
        var data = new List<Item>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT * FROM item";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                // Numeric nulls become 0, so a capacity of 0 looks the same as an unknown
                // capacity, and an idManufacturer of 0 matches no brand from GetAllBrandData.
                var itemData = new Item
                {
                    id = reader["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_item"]),
                    idMaterialType = reader["id_tipo_material"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_tipo_material"]),
                    material = reader["material"] as string ?? string.Empty,
                    color = reader["cor"] as string ?? string.Empty,
                    partNumber = reader["part_number"] as string ?? string.Empty,
                    capacity = reader["capacidade"] == DBNull.Value ? 0 : Convert.ToInt32(reader["capacidade"]),
                    idManufacturer = reader["id_fabricante"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_fabricante"]),
                    description = reader["descricao"] as string ?? string.Empty,
                    internalCode = reader["cod_interno"] as string ?? string.Empty,
                    addManual = reader["add_manual"] as string ?? string.Empty,
                    quality = reader["qualidade"] as string ?? string.Empty
                };
                data.Add(itemData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllItems");
        }

        return data;
    }

    /// <summary>
    /// Reads every row of item_padrao, linking an item id to a model id and item type, along with
    /// material type name and color. Rows come in no particular order because the query has no
    /// ORDER BY.
    /// </summary>
    public List<ItemStandard> GetAllItemStandard(string database)
    {
        var data = new List<ItemStandard>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT * FROM item_padrao";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                // id_padrao stays 0 when null; the trailing comma in the initializer is allowed by
                // C#.
                var itemStandardData = new ItemStandard
                {
                    id = reader["id_item_padrao"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_item_padrao"]),
                    idItemType = reader["id_tipo_item"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_tipo_item"]),
                    idItem = reader["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_item"]),
                    idModel = reader["id_modelo"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_modelo"]),
                    nameTypeMaterial = reader["nome_tipo_material"] as string ?? string.Empty,
                    color = reader["cor"] as string ?? string.Empty,
                };
                data.Add(itemStandardData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllItemStandard");
        }

        return data;
    }

    /// <summary>
    /// Same shape as GetAllItemStandard, with an extra id_cliente column, so each row is tied to
    /// one client; a null client id becomes 0.
    /// </summary>
    public List<ItemStandardException> GetAllItemStandardException(string database)
    {
        var data = new List<ItemStandardException>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT * FROM item_padrao_excecao";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var itemStandardException = new ItemStandardException
                {
                    id = reader["id_padrao_excecao"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_padrao_excecao"]),
                    idItem = reader["id_item"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_item"]),
                    idModel = reader["id_modelo"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_modelo"]),
                    idItemType = reader["id_tipo_item"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_tipo_item"]),
                    idClient = reader["id_cliente"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_cliente"]),
                    nameTypeMaterial = reader["nome_tipo_material"] as string ?? string.Empty,
                    color = reader["cor"] as string ?? string.Empty,
                };
                data.Add(itemStandardException);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllItemStandardException");
        }

        return data;
    }

    /// <summary>
    /// Reads every row of equipamento, with no status filter, keeping only the device id and model
    /// id. A device with a null model gets idModel 0.
    /// </summary>
    public List<Device> GetAllDevices(string database)
    {
        var data = new List<Device>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT id_equipamento, id_modelo FROM equipamento";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var deviceData = new Device
                {
                    id = reader["id_equipamento"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_equipamento"]),
                    idModel = reader["id_modelo"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_modelo"]),
                };
                data.Add(deviceData);
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllDevices");
        }
        return data;
    }

    /// <summary>
    /// Returns every spl_id in spl_control_id. Duplicates are kept, and null ids are added as 0, so
    /// the list can contain 0 even if that id is not stored.
    /// </summary>
    public List<int> GetAllLifeControl(string database)
    {
        var data = new List<int>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            command.CommandText = "SELECT spl_id FROM spl_control_id;";
            using var connection = command.Connection = dbAccess.PartnerConnect(database);

            using var reader = command.ExecuteReader();

            while (reader.Read())
            {
                data.Add(reader["spl_id"] == DBNull.Value ? 0 : Convert.ToInt32(reader["spl_id"]));
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "GetAllLifeControl");
        }
        return data;
    }

    /// <summary>
    /// Counts the rows matching lifeControl through a bound parameter. For example, if spl_id 42 is
    /// stored twice, COUNT gives 2 and the method returns true. Any error is logged and returns
    /// false, so the caller cannot tell a failure from the id being absent.
    /// </summary>
    public bool LifeControlExists(string database, int lifeControl)
    {
        int result = 0;
        bool exists = false;

        try
        {
            DbAccess dbAccess = new DbAccess();
            using (var command = new MySql.Data.MySqlClient.MySqlCommand())
            {
                command.CommandTimeout = Config.dbConfigCommandTimeout;
                command.CommandText = "SELECT COUNT(spl_id) FROM spl_control_id where spl_id = @lifeControl;";
                command.Parameters.AddWithValue("@lifeControl", lifeControl);
                // The using block disposes the connection right after ExecuteScalar; the count has
                // already been read, so the comparison below needs no open connection.
                using (command.Connection = dbAccess.PartnerConnect(database))
                {
                    // COUNT comes back as a 64-bit value; Convert.ToInt32 narrows it, which is
                    // fine for counts below int.MaxValue.
                    result = Convert.ToInt32(command.ExecuteScalar());
                }
                if (result > 0)
                {
                    exists = true;
                }
            }

        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "LifeControlExists");
        }
        return exists;
    }

    /// <summary>
    /// Builds a lookup from (client name, device serial) to the client and device ids, covering
    /// only active clients with active devices. A key with a null serial is stored under an empty
    /// string.
    /// </summary>
    public Dictionary<(string ClientName, string DeviceSerial), CachePrinterEvent> LoadPrinterEventCache(string partner)
    {
        var data = new Dictionary<(string ClientName, string DeviceSerial), CachePrinterEvent>();

        try
        {
            var dbAccess = new DbAccess();

            using var command = new MySql.Data.MySqlClient.MySqlCommand();
            command.CommandTimeout = Config.dbConfigCommandTimeout;
            // The comma join with the matching WHERE condition is an inner join, so clients
            // without devices are left out here, unlike in GetAllInventoryData.
            command.CommandText = "SELECT c.id_cliente as id_cliente, c.nome as nome_cliente, e.id_equipamento as id_equipamento, e.numero_serie as serial_cliente FROM cliente c, equipamento e WHERE e.cliente_id_cliente = c.id_cliente AND c.status='a' AND e.ativa='a';";
            using var connection = command.Connection = dbAccess.PartnerConnect(partner);

            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var cachePrinterEvent = new CachePrinterEvent
                {
                    idClient = reader["id_cliente"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_cliente"]),
                    idDevice = reader["id_equipamento"] == DBNull.Value ? 0 : Convert.ToInt32(reader["id_equipamento"]),
                    clientName = reader["nome_cliente"] as string ?? string.Empty,
                    deviceSerial = reader["serial_cliente"] as string ?? string.Empty
                };

                // Assigning through the indexer, rather than calling Add, means a duplicate key
                // does not throw: the later row replaces the earlier one. Example: two active
                // devices with serial S1 under two clients both named X leave only the last row
                // read. With no ORDER BY, which row that is depends on the order MySQL returns
                // them.
                data[(cachePrinterEvent.clientName, cachePrinterEvent.deviceSerial)] = cachePrinterEvent;
            }
        }
        catch (Exception ex)
        {
            log.Add(LogType.error, ex.Message, "LoadPrinterEventCache");
        }

        return data;
    }
}
