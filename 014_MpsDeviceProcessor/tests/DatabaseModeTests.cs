/*
 * Integration tests for each queue job in database reader mode. Each test resets the databases
 * with Setup, inserts queue rows and passes what the matching Db reader returns to the service's
 * Process. It then checks the partner tables and that the queue table is empty. The count Process
 * returns is expected to include every inserted row, even those for an unknown partner, client or
 * device that are removed without being written. Two tests stand alone: one checks
 * CalculateCoverage directly, and one checks where Log writes under each LogMode.
 */
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Services;
using MpsDeviceProcessor.Models;
using Xunit;
using static MpsDeviceProcessor.Tests.TestSupport;

namespace MpsDeviceProcessor.Tests;

/// <summary>
/// Each job as the Worker's database loops run it: the Db reader's queue rows into the service's
/// Process.
/// </summary>
public class DatabaseModeTests
{
    /// <summary>
    /// {0} takes the queue table name, so mps_queue_supply and mps_queue_supply_volume share one
    /// column list.
    /// </summary>
    private const string Rows = "INSERT INTO {0} (partner, customer, reading_at, device_serial, supply_type, supply_color, supply_page_counter, supply_load, thread) VALUES ";

    [Fact]
    public void Agents_AddOrUpdate_UnknownPartnerOrClientDeletedUnwritten()
    {
        Setup();
        // Gives PC0 an existing agent row, so its queue row must update the os instead of adding a
        // row.
        Execute(Partner, "INSERT INTO agentes (cliente, hostname, os) VALUES ('ACME', 'PC0', 'Old')");
        // PC1 appears twice; the later reading (Win11) must win. NOBODY is an unknown client and
        // t014_none an unknown partner; both are only removed from the queue.
        Execute(Queue, "INSERT INTO mps_queue_agents (partner, customer, reading_at, host, os, ip) VALUES "
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'PC0', 'Linux', '10.0.0.9'), ('t014_rev', 'ACME', '2024-05-02 10:00', 'PC1', 'Win', '10.0.0.5'),"
            + "('t014_rev', 'ACME', '2024-05-02 11:00', 'PC1', 'Win11', '10.0.0.6'), ('t014_rev', 'NOBODY', '2024-05-02 10:00', 'PC2', 'Win', ''), ('t014_none', 'ACME', '2024-05-02 10:00', 'PC3', 'Win', '')");

        Assert.Equal(5, new SrvAgent().Process(new DbAgent().GetQueueList(Config.agentRegistriesToProcess)));

        Assert.Equal("PC0 Linux,PC1 Win11", Scalar(Partner, "SELECT GROUP_CONCAT(hostname, ' ', os ORDER BY hostname) FROM agentes"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_agents"));
    }

    [Fact]
    public void Inventory_NewSerialAdded_NewerReadingUpdatesWithIpChange_StaleReadingDeleted()
    {
        Setup();
        // SER9 is a new serial and must be added with its brand and model. SER1 gets a newer
        // reading that changes its address and an older one that must be dropped.
        Execute(Queue, "INSERT INTO mps_queue_inventory (partner, customer, reading_at, brand, model, device_serial, address) VALUES "
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'Brother', 'Brother HL-1', 'SER9', '10.0.0.9'),"
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'HP', 'M400', 'SER1', '10.0.0.3'),"
            + "('t014_rev', 'ACME', '2024-04-01 10:00', 'HP', 'M400', 'SER1', '10.0.0.4')");

        Assert.Equal(3, new SrvInventory().Process(new DbInventory().GetQueueInventoryList()));

        Assert.Equal("Brother HL-1", Scalar(Partner, "SELECT CONCAT(f.fabricante, ' ', m.modelo) FROM equipamento e JOIN modelo m ON m.id = e.id_modelo JOIN fabricante f ON f.id_fabricante = m.id_fabricante WHERE e.numero_serie = 'SER9'"));
        Assert.Equal("10.0.0.3 2024-05-02", Scalar(Partner, "SELECT CONCAT(endereco, ' ', DATE(atualizacao)) FROM equipamento WHERE id_equipamento = 1"));
        // The ip_change row records the move from the address Setup seeded for SER1 to the newer
        // reading's address.
        Assert.Equal("10.0.0.1>10.0.0.3", Scalar(Partner, "SELECT GROUP_CONCAT(endereco_old, '>', endereco_new) FROM ip_change"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_inventory"));
    }

    [Fact]
    public void Supply_FirstReadingThenUpdateThenCartridgeChangeDebitsStock()
    {
        Setup();
        // Level falls 80 to 60, then jumps to 100 at count 1600, which the test expects to be
        // handled as a cartridge change. The NOBODY row is only removed.
        Execute(Queue, string.Format(Rows, "mps_queue_supply") + "('t014_rev', 'ACME', '2024-05-02 08:00', 'SER1', 'toner', 'BLACK', 1000, 80, 1),"
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'SER1', 'toner', 'BLACK', 1500, 60, 1), ('t014_rev', 'ACME', '2024-05-02 12:00', 'SER1', 'toner', 'BLACK', 1600, 100, 1),"
            + "('t014_rev', 'NOBODY', '2024-05-02 12:00', 'SER1', 'toner', 'BLACK', 1600, 100, 1)");

        Assert.Equal(4, new SrvSupply().Process(new DbSupply().GetQueueList(1, Config.supplyRegistriesToProcess, false), false));

        Assert.Equal("80,60,100", Scalar(Partner, "SELECT GROUP_CONCAT(spl_level ORDER BY id) FROM spl_view WHERE id_equipamento = 1"));
        Assert.Equal("1 100 1600", Scalar(Partner, "SELECT CONCAT(COUNT(*), ' ', MAX(spl_level), ' ', MAX(spl_first_count)) FROM spl_compare"));
        Assert.Equal("1 100", Scalar(Partner, "SELECT CONCAT(COUNT(*), ' ', MAX(spl_level)) FROM spl_prod"));
        // The change debits one unit of stock, taking it from 3 to 2, as the next line also
        // checks.
        Assert.Equal("sim 3>2", Scalar(Partner, "SELECT CONCAT(origem, ' ', pre_debito, '>', pos_debito) FROM spl_change"));
        Assert.Equal("2", Scalar(Partner, "SELECT quantidade FROM estoque_suprimento"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_supply"));
    }

    [Fact]
    public void Supply_ReadingAfterViewOnly_KeepsTheViewsCoverage_BlendsTheHistoryDaysIntoTheEndDate()
    {
        Setup();
        // The history gives 10 average days per cartridge for this device's black toner.
        Execute(Partner, "INSERT INTO spl_history (id_equipamento, qtd_troca, tipo_material, cor_material, producao_total, media_material, media_cobertura, media_dias, paginas_hora) "
            + "VALUES (1, 1, 'toner', 'black', 3000, 3000, 5, 10, 10)");
        // An existing view row with coverage 12.5, whose coverage the new reading must keep.
        Execute(Partner, "INSERT INTO spl_view (id_cliente, spl_control_id, id_equipamento, spl_first_date, spl_last_date, spl_date_end, spl_first_count, spl_last_count, spl_coverage, spl_level_in, spl_level, spl_id_item) "
            + "VALUES (1, 5, 1, '2024-05-01 08:00', '2024-05-01 08:00', '2024-06-01', 1000, 2000, 12.5, 80, 50, 1)");
        Execute(Queue, string.Format(Rows, "mps_queue_supply") + "('t014_rev', 'ACME', '2024-05-02 10:00', 'SER1', 'toner', 'black', 2500, 50, 1)");

        new SrvSupply().Process(new DbSupply().GetQueueList(1, Config.supplyRegistriesToProcess, false), false);

        // 600 pages left at 57 pages/h give 10 h; the history ends 10 days after the first date,
        // 214 h after the reading; the 50/50 blend gives 112 h.
        Assert.Equal("12.5 2024-05-07 02:00:00", Scalar(Partner, "SELECT CONCAT(spl_coverage, ' ', spl_date_end) FROM spl_compare"));
    }

    // 2.5 per level over 10 levels is 1.25 g over 400 pages.
    [Fact]
    public void Supply_Coverage_KeepsTheFractionOfTheCapacityPerLevel()
    {
        var data = new SupplyData();
        data.receivedSupply.capacity = 250;
        data.receivedSupply.levelIn = 80;
        data.receivedSupply.level = 70;
        data.receivedSupply.firstCount = 1000;
        data.receivedSupply.lastCount = 1400;
        data.lastSupply.level = 80;
        // 1.25 / 400 × 100 = 0.3125, expected as 0.31.
        Assert.Equal(0.31, new SrvSupply().CalculateCoverage(data));
    }

    [Fact]
    public void SupplyVolume_OnlyDevicesWithVolumetria()
    {
        Setup();
        // SER2 and SER1 send the same reading, but only device 2 may reach the spl tables. Both
        // queue rows must still be removed.
        Execute(Queue, string.Format(Rows, "mps_queue_supply_volume") + "('t014_rev', 'ACME', '2024-05-02 08:00', 'SER2', 'toner', 'black', 1000, 80, 1),"
            + "('t014_rev', 'ACME', '2024-05-02 08:00', 'SER1', 'toner', 'black', 1000, 80, 1)");

        Assert.Equal(2, new SrvSupply().Process(new DbSupply().GetVolumeQueueList(1, Config.supplyRegistriesToProcess, false), true));

        Assert.Equal("2", Scalar(Partner, "SELECT GROUP_CONCAT(DISTINCT id_equipamento) FROM (SELECT id_equipamento FROM spl_view UNION ALL SELECT id_equipamento FROM spl_compare UNION ALL SELECT id_equipamento FROM spl_prod) s"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_supply_volume"));
    }

    [Fact]
    public void PrinterEvents_ReplaceTheDevicesEvents()
    {
        Setup();
        // An old event, code 99, that must be replaced by the reading's events.
        Execute(Partner, "INSERT INTO eventos (id_cliente, id_equipamento, code, data_proc) VALUES (1, 1, 99, NOW())");
        // SER8 is not a known device, so its row is removed without writing an event.
        Execute(Queue, "INSERT INTO mps_queue_events (partner, customer, reading_at, device_serial, event_info) VALUES "
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'SER1', '{\"events\":[{\"code\":10,\"group\":2,\"severity\":3,\"duration\":\"01:00:00\",\"description\":\"Paper jam\"}]}'),"
            + "('t014_rev', 'ACME', '2024-05-02 10:00', 'SER8', '{\"events\":[{\"code\":11}]}')");

        Assert.Equal(2, new SrvPrinterEvent().Process(new DbPrinterEvent().GetQueueList(Config.printerEventRegistriesToProcess)));

        Assert.Equal("1 10 2 3 01:00:00 Paper jam", Scalar(Partner, "SELECT GROUP_CONCAT(id_equipamento, ' ', code, ' ', group_evt, ' ', severity, ' ', time_evt, ' ', descr) FROM eventos"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_events"));
    }

    [Fact]
    public async Task Logging_ToTheLogTableAndFile()
    {
        Setup();
        // Config.logMode is static, so switching it changes where each later Log.Add writes.
        Config.logMode = LogMode.database;
        new Log().Add(LogType.error, "to table");
        Config.logMode = LogMode.file;
        new Log().Add(LogType.error, "to file");

        // The message is prefixed with the calling method's name in brackets.
        Assert.Equal("error [Logging_ToTheLogTableAndFile] : to table", Scalar(Queue, "SELECT CONCAT(type, ' ', message) FROM mps_logs"));
        // Polls up to 20 times at 100 ms, since the file line may appear after Add returns.
        for (int i = 0; i < 20 && !(File.Exists(Config.logFilePath) && File.ReadAllText(Config.logFilePath).Contains("to file")); i++)
            await Task.Delay(100);
        Assert.Contains("error - [Logging_ToTheLogTableAndFile]: to file", File.ReadAllText(Config.logFilePath));
    }
}
