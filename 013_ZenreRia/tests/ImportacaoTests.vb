''' <summary>
''' Runs the shared ImportacaoBase checks for T013_REV through ZenreRia's Module1.Executar("PROC").
''' </summary>
Public Class ImportacaoTests
    Inherits ImportacaoBase

    Public Sub New()
        MyBase.New("T013_REV")
    End Sub

    Protected Overrides Sub Executar()
        Global.ZenreRia.Module1.Executar("PROC")
    End Sub

End Class
