Imports Xunit

Public Class SplHistoryTests

    Const Banco As String = "t004_rev"

    Private Function Servico() As Global.TorneRoMestricaSpl.TorneRoMetricaSpl
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "TorneRoMetricaSplDebug", "False")
        NovoBanco(Banco)
        Executa(Banco, "DROP TABLE spl_history; DROP TABLE spl_last_change;
INSERT INTO equipamento (id_equipamento, numero_serie, cliente_id_cliente, ativa) VALUES (1, 'S1', 1, 'a'), (2, 'S2', 1, 'a'), (3, 'S3', 1, 'i'), (4, 'S4', 1, 'a');
INSERT INTO tipo_material (id_tipo_material, tipo) VALUES (1, 'TONER');
INSERT INTO item (id_item, id_tipo_material, cor) VALUES (1, 1, 'BLACK');
INSERT INTO spl_view (id, id_cliente, id_equipamento, spl_first_date, spl_last_date, spl_date_end, spl_coverage, spl_printed_pages, spl_id_item) VALUES
 (1, 1, 1, '2026-01-01', '2026-01-11', '2026-02-01', 4, 1000, 1),
 (2, 1, 1, '2026-01-11', '2026-01-31', '2026-03-01', 6, 2000, 1),
 (3, 1, 2, '2026-01-01', '2026-01-11', '2026-02-01', 5, 4800, 1),
 (4, 1, 2, '2026-01-11', '2026-01-21', '2026-02-01', 5, 9000, 1),
 (5, 1, 2, '2026-01-21', '2026-01-31', '2026-02-01', 150, 9000, 1),
 (6, 1, 3, '2026-01-01', '2026-01-11', '2026-02-01', 5, 9000, 1),
 (7, 1, 4, '2026-01-05', '2026-01-05', '2026-02-01', 12.5, 480, 1);
INSERT INTO spl_change (id_change, date_change, status) VALUES
 (1, '2026-01-11', NULL), (2, '2026-01-31', NULL), (3, '2026-01-11', NULL), (4, '2026-01-21', 'x'), (5, '2026-01-31', NULL), (6, '2026-01-11', NULL), (7, '2026-01-05', NULL)")
        Return New Global.TorneRoMestricaSpl.TorneRoMetricaSpl
    End Function

    <Fact>
    Public Sub RotinaCriaTabelasEReconstroiHistorico()
        Dim s = Servico()
        s.Rotina()
        Assert.Equal(2L, Escalar(Banco, "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema='" & Banco & "' AND table_name IN ('spl_history', 'spl_last_change')"))
        ' Device 1: two changes, 3000 pages, coverage (4+6)/2, 10 and 20 days.
        Assert.Equal("2|3000|1500|5.00|15|5", Escalar(Banco, "SELECT CONCAT_WS('|', qtd_troca, producao_total, media_material, media_cobertura, media_dias, paginas_hora) FROM spl_history WHERE id_equipamento=1"))
        ' Device 2: the change with a status and the one with coverage past 100 don't count.
        Assert.Equal("1|4800", Escalar(Banco, "SELECT CONCAT_WS('|', qtd_troca, producao_total) FROM spl_history WHERE id_equipamento=2"))
        ' Device 4: coverage past 10, changed on its first day, so its 480 pages count over one day.
        Assert.Equal("1|12.50|0|20", Escalar(Banco, "SELECT CONCAT_WS('|', qtd_troca, media_cobertura, media_dias, paginas_hora) FROM spl_history WHERE id_equipamento=4"))
        ' Device 3 is inactive.
        Assert.Equal(3L, Escalar(Banco, "SELECT COUNT(*) FROM spl_history"))
        ' The pass leaves the connection closed, so the next pass can list the databases again.
        Assert.True(s.BuscarBancosMps())
    End Sub

End Class
