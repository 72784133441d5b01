' Log class shared by the VB parts: each part compiles this one file into its own root namespace.
' When the flag is True a line "yyyy-MM-dd HH:mm:ss:fff - text" is appended to <name>.txt in the
' Logs folder beside the program; a file past 4096000 bytes is deleted and started again. Every
' error is swallowed, since a throw would stop a service's timer for good.
Public Class Debug

    Private Shared ReadOnly Trava As New Object

    Sub TraceLog(ServiceName As String, TraceInfo As String, TraceWrite As Boolean)
        If TraceWrite.Equals(True) Then
            Gravar(ServiceName, Format$(Date.Now, "yyyy-MM-dd HH:mm:ss:fff") & " - " & TraceInfo)
        End If
    End Sub

    ' One log per device, named "<cliente>\<serial>": a folder per client.
    Sub TraceLogTrack(ServiceName As String, TraceInfo As String, TraceWrite As Boolean)
        TraceLog("Track\" & ServiceName, TraceInfo, TraceWrite)
    End Sub

    ' One line per accepted supply reading, in a log per reseller.
    Sub TraceLeituras(Revenda As String, Cliente As String, DeviceSerial As String, SupplyType As String, SupplyColor As String,
                      SupplyLoad As Integer, Leitura As String, SupplyPageCounter As Integer)
        TraceLog("Leituras\" & Revenda, Cliente & ";" & DeviceSerial & ";" & SupplyType & ";" & SupplyColor & ";" &
                 SupplyLoad & ";" & Leitura & ";" & SupplyPageCounter, True)
    End Sub

    Private Sub Gravar(ServiceName As String, Linha As String)
        Dim Arquivo As String = My.Application.Info.DirectoryPath & "\Logs\" & ServiceName & ".txt"
        SyncLock Trava
            Try
                IO.Directory.CreateDirectory(Left(Arquivo, InStrRev(Arquivo, "\") - 1))
                If IO.File.Exists(Arquivo) AndAlso New IO.FileInfo(Arquivo).Length > 4096000 Then
                    IO.File.Delete(Arquivo)
                End If
                IO.File.AppendAllText(Arquivo, Linha & vbCrLf)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

End Class
