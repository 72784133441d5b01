/*
 * Counter readings follow the Worker's counter path. Rows are inserted into the queue database's
 * normal or delay table, DbCounter reads them back, and SrvCounter.Process gets them once their
 * partner is lower-cased. The tests then check the partner database's history, current, daily
 * summary, reset and notification tables. SetupCounters starts each test, because Setup rebuilds
 * both databases. Pass returns Process's count, and that count includes readings that write
 * nothing.
 */
using MpsDeviceProcessor.Database;
using MpsDeviceProcessor.Global;
using MpsDeviceProcessor.Services;
using Xunit;
using static MpsDeviceProcessor.Tests.TestSupport;

namespace MpsDeviceProcessor.Tests;

/// <summary>
/// The counter jobs as the Worker's counter loops run them: the Db reader's queue rows into
/// SrvCounter.Process; then the rules those jobs rest on.
/// </summary>
public class SrvCounterTests
{
    /// <summary>Setup, with 001's drop threshold (the new value below 71% of the last).</summary>
    private static void SetupCounters()
    {
        Setup();
        // This is set after Setup has loaded the settings. From a last value of 1000, a new value
        // of 700 is below 71%, and 710 is not.
        Config.counterBreakCounterPercent = 71;
    }

    /// <summary>Queues readings (serial, reading time, value, customer) of counter 'Total'.</summary>
    private static void Enqueue(string table, params (string serial, string at, int value, string customer)[] rows)
        => Execute(Queue, $"INSERT INTO {table} (partner, customer, reading_at, device_serial, counter_type, counter_name, counter_value, thread) VALUES "
            + string.Join(",", rows.Select(r => $"('{Partner.ToUpper()}', '{r.customer}', '{r.at}', '{r.serial}', 'total', 'Total', {r.value}, 1)")));

    /// <summary>One pass of a Worker counter loop: read, lower-case the partner, Process.</summary>
    private static int Pass(bool delayed, bool reprocess = false)
    {
        var dbCounter = new DbCounter();
        // A normal pass gives 1 as the first argument and a reprocess pass gives 0, together with
        // the reprocess flag.
        var list = delayed ? dbCounter.GetDelayQueueCounterList(reprocess ? 0 : 1, Config.counterRegistriesToProcess, reprocess)
            : dbCounter.GetQueueCounterList(reprocess ? 0 : 1, Config.counterRegistriesToProcess, reprocess);
        // Enqueue stores the partner upper-cased, but the partner database's name is lower-case.
        list.ForEach(x => x.partner = x.partner.ToLower());
        return new SrvCounter().Process(list, delayed);
    }

    [Fact]
    public void Counters_WriteHistoryCurrentDailyAndDashboard()
    {
        SetupCounters();
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 10:00", 1000, "ACME"), ("SER1", "2024-05-03 10:00", 1500, "ACME"), ("SER2", "2024-05-02 11:00", 300, "ACME"));

        Assert.Equal(3, Pass(false));

        Assert.Equal("1:1000,1:1500,2:300", Scalar(Partner, "SELECT GROUP_CONCAT(equipamento_id_equipamento, ':', contador ORDER BY equipamento_id_equipamento, data) FROM contador"));
        // The current table keeps only each device's newest reading, so SER1 holds 1500.
        Assert.Equal("1:1500,2:300", Scalar(Partner, "SELECT GROUP_CONCAT(equipamento_id_equipamento, ':', contador ORDER BY equipamento_id_equipamento) FROM contador_prod"));
        // There is one summary row per device and day: SER1 on the 2nd and 3rd, and SER2 on the
        // 2nd.
        Assert.Equal("3", Scalar(Partner, "SELECT COUNT(*) FROM contador_resumo"));
        Assert.Equal("2024-05-02 N,2024-05-03 N", Scalar(Partner, "SELECT GROUP_CONCAT(dia, ' ', status ORDER BY dia) FROM dashboard_update"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_counters"));
    }

    [Fact]
    public void CounterReprocess_UnknownDeviceRetriedUntilRegistered_ThenClearedAfterTheDaysToKeep()
    {
        SetupCounters();
        Enqueue("mps_queue_counters", ("SER9", "2024-05-02 10:00", 700, "ACME"), ("SER8", "2024-05-02 10:00", 800, "ACME"));

        // SER9 and SER8 are not devices in Partner. Both are counted, yet both stay queued.
        Assert.Equal(2, Pass(false));
        Assert.Equal(2, Pass(false, reprocess: true));
        Assert.Equal("2,2", Scalar(Queue, "SELECT GROUP_CONCAT(queue_status) FROM mps_queue_counters"));

        Execute(Partner, "INSERT INTO equipamento (id_equipamento, numero_serie, cliente_id_cliente, id_modelo) VALUES (9, 'SER9', 1, 1)");
        // Both rows are read again. SER9 now resolves to device 9 and is written, while SER8 keeps
        // waiting.
        Assert.Equal(2, Pass(false, reprocess: true));
        Assert.Equal("9:700", Scalar(Partner, "SELECT GROUP_CONCAT(equipamento_id_equipamento, ':', contador) FROM contador"));

        Execute(Queue, "UPDATE mps_queue_counters SET created_at = NOW() - INTERVAL 8 DAY");
        // Eight days back should fall outside counterDaysToKeepReProcess, so the clear removes the
        // one row that is left.
        Assert.Equal(1, new DbCounter().ClearReprocessCounterList(DateTime.Now.AddDays(-Config.counterDaysToKeepReProcess), Config.counterRegistriesToClearReProcess));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_counters"));
    }

    [Fact]
    public void DelayedCounters_WrittenFromTheDelayQueue_UnknownDeviceRetriedThereAndCleared()
    {
        SetupCounters();
        Enqueue("mps_queue_delay_counters", ("SER1", "2024-05-02 10:00", 1000, "ACME"), ("SER9", "2024-05-02 10:00", 700, "ACME"));

        Assert.Equal(2, Pass(true));
        Assert.Equal("1:1000", Scalar(Partner, "SELECT GROUP_CONCAT(equipamento_id_equipamento, ':', contador) FROM contador_prod"));
        // Unlike the normal queue, the delay queue keeps the unknown reading at status 1 after the
        // first pass.
        Assert.Equal("SER9 1", Scalar(Queue, "SELECT GROUP_CONCAT(device_serial, ' ', queue_status) FROM mps_queue_delay_counters"));

        Assert.Equal(1, Pass(true, reprocess: true));
        Execute(Queue, "UPDATE mps_queue_delay_counters SET created_at = NOW() - INTERVAL 8 DAY");
        Assert.Equal(1, new DbCounter().ClearDelayReprocessCounterList(DateTime.Now.AddDays(-Config.counterDaysToKeepReProcess), Config.counterRegistriesToClearReProcess));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_delay_counters"));
    }

    [Fact]
    public void UnknownClient_DeletedUnwritten()
    {
        SetupCounters();
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 10:00", 1000, "NOBODY"));

        // The reading counts as handled, but it writes neither history nor a summary.
        Assert.Equal(1, Pass(false));

        Assert.Equal("0 0", Scalar(Partner, "SELECT CONCAT((SELECT COUNT(*) FROM contador), ' ', (SELECT COUNT(*) FROM contador_resumo))"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_counters"));
    }

    [Fact]
    public void SecondReadingSameDay_UpdatesTheDaysSummaryAndCurrentValue()
    {
        SetupCounters();
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 08:00", 1000, "ACME"));
        Pass(false);
        // A second pass lets the later reading meet the summary and current rows that the first
        // pass wrote.
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 17:30", 1200, "ACME"));
        Pass(false);

        // The day keeps one summary row, moved to the later time and value, while data_ref stays
        // at midnight.
        Assert.Equal("2024-05-02 17:30:00 1200 2024-05-02 00:00:00", Scalar(Partner, "SELECT GROUP_CONCAT(data, ' ', contador, ' ', data_ref) FROM contador_resumo"));
        Assert.Equal("1200", Scalar(Partner, "SELECT GROUP_CONCAT(contador) FROM contador_prod"));
        Assert.Equal("2", Scalar(Partner, "SELECT COUNT(*) FROM contador"));
    }

    [Fact]
    public void DropPastTheThreshold_RecordsTheResetAndNotifies_SmallerDropOnlyAClosedRecord()
    {
        SetupCounters();
        // 710 is exactly 71% of 1000, not below it, so that drop leaves only a closed reset
        // (deleted 1). 700 is 70%, so it opens a reset (deleted 0) and a notification.
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 10:00", 1000, "ACME"), ("SER1", "2024-05-03 10:00", 710, "ACME"),
            ("SER1", "2024-05-04 10:00", 1000, "ACME"), ("SER1", "2024-05-05 10:00", 700, "ACME"));

        Assert.Equal(4, Pass(false));

        Assert.Equal("1000>710 1,1000>700 0", Scalar(Partner, "SELECT GROUP_CONCAT(contador_antigo, '>', contador_novo, ' ', deleted ORDER BY id) FROM contador_reset"));
        Assert.Equal("Queda de Contador 2024-05-05 10:00:00 1", Scalar(Partner, "SELECT GROUP_CONCAT(tipo, ' ', data_notificacao, ' ', id_cliente) FROM notificacao"));
        Assert.Equal("1 Total 2024-05-04 10:00:00 1000 2024-05-05 10:00:00 700", Scalar(Partner, "SELECT GROUP_CONCAT(id_equipamento, ' ', descricao, ' ', data_anterior, ' ', contador_anterior, ' ', data_posterior, ' ', contador_posterior) FROM notificacao_contador"));
        Assert.Equal("700", Scalar(Partner, "SELECT contador FROM contador_prod"));

        // a second reset closes the open one
        Enqueue("mps_queue_counters", ("SER1", "2024-05-06 10:00", 5000, "ACME"), ("SER1", "2024-05-07 10:00", 100, "ACME"));
        // 100 is 2% of 5000, which is well past the threshold.
        Pass(false);
        Assert.Equal("1,1,0", Scalar(Partner, "SELECT GROUP_CONCAT(deleted ORDER BY id) FROM contador_reset"));
    }

    [Fact]
    public void LateReading_FillsItsDayButNeverOverwritesANewerReadingNorCountsAsADrop()
    {
        SetupCounters();
        Enqueue("mps_queue_counters", ("SER1", "2024-05-02 12:00", 2000, "ACME"), ("SER1", "2024-05-03 12:00", 3000, "ACME"));
        Pass(false);
        // These are a reading for a day with no summary yet, an earlier reading on a day that
        // already has a later one, and a repeat of the stored 3000.
        Enqueue("mps_queue_delay_counters", ("SER1", "2024-05-01 12:00", 500, "ACME"), ("SER1", "2024-05-02 09:00", 1900, "ACME"), ("SER1", "2024-05-03 12:00", 3000, "ACME"));

        Assert.Equal(3, Pass(true));

        Assert.Equal("3000", Scalar(Partner, "SELECT contador FROM contador_prod"));
        // The 1st is filled with 500, and the 2nd keeps its 12:00 value of 2000 rather than 1900
        // from 09:00.
        Assert.Equal("2024-05-01:500,2024-05-02:2000,2024-05-03:3000", Scalar(Partner, "SELECT GROUP_CONCAT(DATE(data), ':', contador ORDER BY data) FROM contador_resumo"));
        // The two first readings plus the late ones for the 1st and 2nd make four rows, and the
        // repeated 3000 adds none.
        Assert.Equal("4", Scalar(Partner, "SELECT COUNT(*) FROM contador"));
        // 500 after 3000 is far below 71%, yet these late readings record no reset.
        Assert.Equal("0 0", Scalar(Partner, "SELECT CONCAT((SELECT COUNT(*) FROM contador_reset), ' ', (SELECT COUNT(*) FROM notificacao))"));
        Assert.Equal("0", Scalar(Queue, "SELECT COUNT(*) FROM mps_queue_delay_counters"));
    }
}
