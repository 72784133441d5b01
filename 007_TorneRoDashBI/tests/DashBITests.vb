Imports Xunit

''' <summary>
''' Checks that Rotina builds one dash_bi row per device only for days whose dashboard_update status
''' is not 'S', then marks those days 'S'. The counters are cumulative readings, so each column is a
''' difference between two readings.
''' </summary>
Public Class DashBITests

    Const Banco As String = "t007_rev"

    <Fact>
    Public Sub RotinaCalculaDiaPendenteEMarcaProcessado()
        RegistroBanco("ALBEBEX\MPS")
        ' Sets a database timeout of 60 alongside the debug flag.
        Registro("ALBEBEX\MPS", "TorneRoDashBI", "False", "DatabaseTimeOut", "60")
        NovoBanco(Banco)
        Executa(Banco, "INSERT INTO cliente (id_cliente, nome, status) VALUES (1, 'CLI', 'a');
INSERT INTO equipamento (id_equipamento, numero_serie, cliente_id_cliente) VALUES (1, 'S1', 1), (2, 'S2', 1);
INSERT INTO dashboard_update (dia, status) VALUES ('2026-03-09', 'S'), ('2026-03-10', 'N');
INSERT INTO contador_resumo (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES
 ('t', 'life', 1000, '2026-03-09 18:00', 1, 1), ('t', 'copy', 100, '2026-03-09 18:00', 1, 1), ('t', 'totalcolor', 200, '2026-03-09 18:00', 1, 1),
 ('t', 'life', 1100, '2026-03-10 08:00', 1, 1), ('t', 'copy', 100, '2026-03-10 08:00', 1, 1), ('t', 'totalcolor', 200, '2026-03-10 08:00', 1, 1),
 ('t', 'life', 1300, '2026-03-10 18:00', 1, 1), ('t', 'copy', 150, '2026-03-10 18:00', 1, 1), ('t', 'totalcolor', 260, '2026-03-10 18:00', 1, 1),
 ('t', 'life', 500, '2026-03-10 08:00', 1, 2), ('t', 'life', 540, '2026-03-10 18:00', 1, 2)")

        Dim s As New Global.TorneRoDashBI.TorneRoDashBI
        s.Rotina()

        ' Device 1 counts from the previous day's last reading; device 2, with none, from its first of the day.
        Assert.Equal("300|50|250|60|240", Escalar(Banco, "SELECT CONCAT_WS('|', total, copia, impressao, color, mono) FROM dash_bi WHERE id_equipamento=1 AND periodo='2026-03-10'"))
        ' Device 2 has life readings only, on 2026-03-10 from 500 to 540, so total, impressao and
        ' mono are 40 while copia and color, with no counters, are 0. For device 1, from
        ' 1000/100/200 on the 9th to 1300/150/260: total 300, copy 50, print 300-50=250, color 60,
        ' mono 300-60=240.
        Assert.Equal("40|0|40|0|40", Escalar(Banco, "SELECT CONCAT_WS('|', total, copia, impressao, color, mono) FROM dash_bi WHERE id_equipamento=2 AND periodo='2026-03-10'"))
        ' 2026-03-09 was already 'S', so it produces no rows, only the two for the 10th.
        Assert.Equal(2L, Escalar(Banco, "SELECT COUNT(*) FROM dash_bi"))
        Assert.Equal(0L, Escalar(Banco, "SELECT COUNT(*) FROM dashboard_update WHERE status <> 'S'"))
    End Sub

End Class
