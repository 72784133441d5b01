<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TorneRoSuprimentoPadrao
    Inherits System.ServiceProcess.ServiceBase

    'ServicoProjeto substitui o método Dispose para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneRoSuprimentoPadrao}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Private components As System.ComponentModel.IContainer

    ' O Designer de Componentes do Windows requer o seguinte procedimento
    'Pode ser modificado usando o Designer de Componentes do Windows.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ServiceName = "Service1"
    End Sub

End Class
