Imports Xunit

''' <summary>
''' Runs the shared import tests against TorneRoService with reseller T001_REV, so its database and
''' folder are t001_rev.
''' </summary>
Public Class ImportacaoTests
    Inherits ImportacaoBase

    Public Sub New()
        MyBase.New("T001_REV")
    End Sub

    Protected Overrides Sub Executar()
        Call New Global.TorneRoService.TorneRoService().Executar(Nothing, Nothing)
    End Sub

    ' Heartbeat: each cycle ends by writing its time and "-" under ALBEBEX\TorneRoService.
    <Fact>
    Public Sub CicloGravaUltimaChamada()
        ' Both values are blanked before the cycle, so what is asserted below can only have been
        ' written by it.
        Registro("ALBEBEX\TorneRoService", "TorneRoServiceLastCall", "", "TorneRoServiceParceiro", "")
        Executar()
        Dim chave As String = "HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\TorneRoService"
        Assert.Equal("-", Microsoft.Win32.Registry.GetValue(chave, "TorneRoServiceParceiro", Nothing))
        Assert.StartsWith(Format(Now, "yyyy-MM-dd"), Microsoft.Win32.Registry.GetValue(chave, "TorneRoServiceLastCall", Nothing))
    End Sub

End Class
