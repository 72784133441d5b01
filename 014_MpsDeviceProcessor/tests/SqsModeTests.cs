/*
 * Each test puts JSON bodies in a new, uniquely named SQS queue, stores its URL in Config, and
 * runs one read, deserialize, process and delete cycle of a service through SqsRoundTrip. It then
 * checks the rows in the partner database and how many messages remain in the queue. Setup runs
 * first in SQS mode, because it rebuilds the databases and the cache that Process reads.
 */
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Services;
using Xunit;
using static MpsDeviceProcessor.Tests.TestSupport;

namespace MpsDeviceProcessor.Tests;

/// <summary>
/// One pass of each Worker SQS loop against the local SQS server (moto_server, reached through
/// AWS_ENDPOINT_URL_SQS): the message ends as rows and leaves its queue.
/// </summary>
public class SqsModeTests
{
    /// <summary>
    /// Builds a supply reading with load 80 for the given serial. The volume test sends SER1 and
    /// SER2, so the device written (1 or 2 in Setup) shows which queue was read.
    /// </summary>
    private static object SupplyBody(string serial) => new { partner = Partner, customer = "ACME", reading_at = "2024-05-02T08:00:00", device_serial = serial, supply_type = "toner", supply_color = "black", supply_page_counter = 1000, supply_load = 80 };

    [Fact]
    public async Task Agents_UnknownClientDeletedUnwritten()
    {
        Setup(ReaderMode.SQS);
        // Setup never creates a client named NOBODY, so only PC1 should reach agentes.
        Config.sqsReaderAgentUrl = await NewSqsQueue(new { partner = Partner, customer = "ACME", reading_at = "2024-05-02T10:00:00", host = "PC1", os = "Win" },
            new { partner = Partner, customer = "NOBODY", reading_at = "2024-05-02T10:00:00", host = "PC2", os = "Win" });
        var srv = new SrvAgent();

        await SqsRoundTrip(srv.ReadSqsMessages, srv.DeserializeSqsMessages, list => srv.Process(list), srv.DeleteSqsMessages);

        Assert.Equal("PC1", Scalar(Partner, "SELECT GROUP_CONCAT(hostname) FROM agentes"));
        // SqsLeft also counts messages hidden by a receive, so a message that was read but never
        // deleted would still count here.
        Assert.Equal(0, await SqsLeft(Config.sqsReaderAgentUrl));
    }

    [Fact]
    public async Task Inventory()
    {
        Setup(ReaderMode.SQS);
        Config.sqsReaderInventoryUrl = await NewSqsQueue(new { partner = Partner, customer = "ACME", reading_at = "2024-05-02T10:00:00", brand = "HP", model = "M400", device_serial = "SER9", address = "10.0.0.9" });
        var srv = new SrvInventory();

        await SqsRoundTrip(srv.ReadSqsMessages, srv.DeserializeSqsMessages, list => srv.Process(list), srv.DeleteSqsMessages);

        Assert.Equal("10.0.0.9", Scalar(Partner, "SELECT endereco FROM equipamento WHERE numero_serie = 'SER9'"));
        Assert.Equal(0, await SqsLeft(Config.sqsReaderInventoryUrl));
    }

    [Fact]
    public async Task Counters()
    {
        Setup(ReaderMode.SQS);
        Config.sqsReaderCounterUrl = await NewSqsQueue(new { partner = Partner, customer = "ACME", reading_at = "2024-05-02T10:00:00", device_serial = "SER1", counter_type = "total", counter_name = "Total", counter_value = 1500 });
        var srv = new SrvCounter();

        // Process takes a second argument here, and false matches the non-delayed pass in the
        // counter tests.
        await SqsRoundTrip(srv.ReadSqsMessages, srv.DeserializeSqsMessages, list => srv.Process(list, false), srv.DeleteSqsMessages);

        Assert.Equal("1", Scalar(Partner, "SELECT COUNT(*) FROM contador"));
        Assert.Equal(0, await SqsLeft(Config.sqsReaderCounterUrl));
    }

    [Fact]
    public async Task Supply()
    {
        Setup(ReaderMode.SQS);
        Config.sqsReaderSupplyUrl = await NewSqsQueue(SupplyBody("SER1"));
        var srv = new SrvSupply();

        // Both calls leave out the extra argument that the volume test sets to true, so the plain
        // supply queue is read.
        await SqsRoundTrip(() => srv.ReadSqsMessages(), srv.DeserializeSqsMessages, list => srv.Process(list, false), list => srv.DeleteSqsMessages(list));

        // "1 80" means device 1 (SER1) with level 80 from supply_load.
        Assert.Equal("1 80", Scalar(Partner, "SELECT CONCAT(id_equipamento, ' ', spl_level) FROM spl_prod"));
        Assert.Equal(0, await SqsLeft(Config.sqsReaderSupplyUrl));
    }

    [Fact]
    public async Task SupplyVolume_ReadsTheVolumeQueue()
    {
        Setup(ReaderMode.SQS);
        Config.sqsReaderSupplyUrl = await NewSqsQueue(SupplyBody("SER1"));
        Config.sqsReaderSupplyVolumeUrl = await NewSqsQueue(SupplyBody("SER2"));
        var srv = new SrvSupply();

        // With true at each step, only the volume queue is read. Its SER2 reading becomes device
        // 2, and the plain supply queue keeps its one message.
        await SqsRoundTrip(() => srv.ReadSqsMessages(true), srv.DeserializeSqsMessages, list => srv.Process(list, true), list => srv.DeleteSqsMessages(list, true));

        Assert.Equal("2 80", Scalar(Partner, "SELECT CONCAT(id_equipamento, ' ', spl_level) FROM spl_prod"));
        Assert.Equal(0, await SqsLeft(Config.sqsReaderSupplyVolumeUrl));
        Assert.Equal(1, await SqsLeft(Config.sqsReaderSupplyUrl));
    }

    [Fact]
    public async Task PrinterEvents()
    {
        Setup(ReaderMode.SQS);
        // event_info is itself JSON, sent escaped inside the body, and its one event should land
        // in eventos.
        Config.sqsReaderPrinterEventUrl = await NewSqsQueue(new { partner = Partner, customer = "ACME", reading_at = "2024-05-02T10:00:00", device_serial = "SER1", event_info = "{\"events\":[{\"code\":10,\"description\":\"Paper jam\"}]}" });
        var srv = new SrvPrinterEvent();

        await SqsRoundTrip(srv.ReadSqsMessages, srv.DeserializeSqsMessages, list => srv.Process(list), srv.DeleteSqsMessages);

        Assert.Equal("10 Paper jam", Scalar(Partner, "SELECT CONCAT(code, ' ', descr) FROM eventos"));
        Assert.Equal(0, await SqsLeft(Config.sqsReaderPrinterEventUrl));
    }

    [Fact]
    public async Task BadBody_DeletedUnprocessed()
    {
        Setup(ReaderMode.SQS);
        // NewSqsQueue sends a string body unchanged, so this malformed JSON reaches the
        // deserializer as it is.
        Config.sqsReaderAgentUrl = await NewSqsQueue("{not json");
        var srv = new SrvAgent();

        // Deserializing yields no items, so SqsRoundTrip skips Process and returns 0 but still
        // deletes the message.
        Assert.Equal(0, await SqsRoundTrip(srv.ReadSqsMessages, srv.DeserializeSqsMessages, list => srv.Process(list), srv.DeleteSqsMessages));

        Assert.Equal(0, await SqsLeft(Config.sqsReaderAgentUrl));
    }
}
