using Amazon.SQS.Model;
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MySql.Data.MySqlClient;
using Newtonsoft.Json;
using Xunit;

// The tests share Config's static settings, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MpsDeviceProcessor.Tests;

/// <summary>
/// Helpers of the 014 tests: the shipped settings, databases built from database/*.sql, queries,
/// and queues on the local SQS server that AWS_ENDPOINT_URL_SQS names.
/// </summary>
public static class TestSupport
{
    public const string Server = "server=127.0.0.1;uid=mps;pwd=mps;";
    public const string Partner = "t014_rev", Queue = "t014_queue";
    public static readonly string Root = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."));

    /// <summary>
    /// Loads appsettings.json as the Worker does, points the queue database at Queue, fills the
    /// database cache as the Worker does, and builds Partner with client ACME, model HP M400,
    /// devices SER1 (stock 7, 10.0.0.1) and SER2 (volumetria), toner black item 1 with 3 in stock.
    /// </summary>
    public static void Setup(ReaderMode mode = ReaderMode.database)
    {
        Assert.True(Config.LoadAppSettings());
        Config.queueReaderMode = mode;
        Config.queueReaderDbName = Config.cacheDatabaseName = Queue;
        NewDatabase(Queue, "mps_queue.sql");
        NewDatabase(Partner);
        Config.databaseCache = new DbCache().GetAllDatabases();
        Execute(Partner, "INSERT INTO cliente (id_cliente, nome) VALUES (1, 'ACME'); INSERT INTO config () VALUES ();"
            + "INSERT INTO fabricante VALUES (1, 'HP'); INSERT INTO modelo (id, id_fabricante, modelo) VALUES (1, 1, 'M400');"
            + "INSERT INTO equipamento (id_equipamento, numero_serie, endereco, cliente_id_cliente, id_modelo, id_estoque, volumetria, atualizacao) VALUES "
            + "(1, 'SER1', '10.0.0.1', 1, 1, 7, 0, '2024-05-01 10:00'), (2, 'SER2', '10.0.0.2', 1, 1, 7, 1, '2024-05-01 10:00');"
            + "INSERT INTO tipo_material (id_tipo_material, tipo) VALUES (1, 'toner'); INSERT INTO item (id_item, id_tipo_material, capacidade) VALUES (1, 1, 3000);"
            + "INSERT INTO item_padrao (id_tipo_item, id_item, id_modelo, cor) VALUES (1, 1, 1, 'black');"
            + "INSERT INTO estoque_suprimento (id_estoque, id_item, quantidade) VALUES (7, 1, 3);");
    }

    /// <summary>Drops and creates database "name" from database/[file].</summary>
    public static void NewDatabase(string name, string file = "revenda.sql")
    {
        Execute("", $"DROP DATABASE IF EXISTS `{name}`; CREATE DATABASE `{name}`");
        using var connection = new MySqlConnection(Server + "database=" + name);
        connection.Open();
        new MySqlScript(connection, File.ReadAllText(Path.Combine(Root, "database", file))).Execute();
    }

    public static int Execute(string db, string sql)
    {
        using var connection = new MySqlConnection(Server + (db == "" ? "" : "database=" + db));
        connection.Open();
        return new MySqlCommand(sql, connection).ExecuteNonQuery();
    }

    public static string Scalar(string db, string sql)
    {
        using var connection = new MySqlConnection(Server + "database=" + db);
        connection.Open();
        return Convert.ToString(new MySqlCommand(sql, connection).ExecuteScalar()) ?? "";
    }

    /// <summary>A new queue on the local SQS server holding the given bodies (objects go as JSON).</summary>
    public static async Task<string> NewSqsQueue(params object[] bodies)
    {
        var url = (await Config.sqsReaderSqsClient!.CreateQueueAsync("t014-" + Guid.NewGuid().ToString("N"))).QueueUrl;
        foreach (var body in bodies)
            await Config.sqsReaderSqsClient.SendMessageAsync(url, body as string ?? JsonConvert.SerializeObject(body));
        return url;
    }

    /// <summary>Messages still in the queue, visible or not.</summary>
    public static async Task<int> SqsLeft(string url)
    {
        var attributes = await Config.sqsReaderSqsClient!.GetQueueAttributesAsync(url, ["All"]);
        return attributes.ApproximateNumberOfMessages + attributes.ApproximateNumberOfMessagesNotVisible;
    }

    /// <summary>One pass of a Worker SQS loop: read, deserialize, process, delete.</summary>
    public static async Task<int> SqsRoundTrip<T>(Func<Task<List<Message>>> read, Func<List<Message>, Task<List<T>>> deserialize, Action<List<T>> process, Func<List<Message>, Task> delete)
    {
        var messages = await read();
        var list = await deserialize(messages);
        if (list.Count > 0)
            process(list);
        await delete(messages);
        return list.Count;
    }
}
