Imports Xunit

Public Class CicloTests

    <Fact>
    Public Sub CicloCriaPastasDeTrabalho()
        Dim raizServico As String = NovaPasta("001-ciclo")
        RegistroBanco("ALBEBEX\MPS")
        ' TorneRoServiceRoot points at a fresh folder, so the assertions see only what this one
        ' cycle created.
        Registro("ALBEBEX\MPS", "TorneRoServiceRoot", raizServico, "TorneRoServiceApont", NovaPasta("001-apont"), "TorneRoServiceDebug", "False")
        Dim servico As New Global.TorneRoService.TorneRoService
        ' A single cycle, called with Nothing for both arguments, must leave PROC and INCONSIST
        ' under that root.
        servico.Executar(Nothing, Nothing)
        Assert.True(IO.Directory.Exists(IO.Path.Combine(raizServico, "PROC")))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(raizServico, "INCONSIST")))
    End Sub

End Class
