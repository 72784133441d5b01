' Helpers shared by the VB test projects: settings in the Mono registry store (the test command
' points MONO_REGISTRY_PATH at a scratch folder), databases built from database/*.sql, and queries.
Imports MySql.Data.MySqlClient

Public Module TestSupport

    Public Const Servidor As String = "server=127.0.0.1;uid=mps;pwd=mps;"

    Public ReadOnly Raiz As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))

    ' Sets values under HKLM\SOFTWARE\<chave> (e.g. "ALBEBEX\MPS"), pairs of name and value.
    Public Sub Registro(chave As String, ParamArray pares() As String)
        For i As Integer = 0 To pares.Length - 1 Step 2
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\" & chave, pares(i), pares(i + 1))
        Next
    End Sub

    ' The database settings every part reads, pointed at the local MariaDB.
    Public Sub RegistroBanco(chave As String)
        Registro(chave, "DatabaseServer", "127.0.0.1", "DatabaseUser", "mps", "DatabasePass", "mps")
    End Sub

    ' Drops and creates database "nome" from database/<arquivo>.
    Public Sub NovoBanco(nome As String, Optional arquivo As String = "revenda.sql")
        Executa("", "DROP DATABASE IF EXISTS `" & nome & "`; CREATE DATABASE `" & nome & "`")
        Using c As New MySqlConnection(Servidor & "database=" & nome)
            c.Open()
            Dim s As New MySqlScript(c, IO.File.ReadAllText(IO.Path.Combine(Raiz, "database", arquivo)))
            s.Execute()
        End Using
    End Sub

    Public Function Executa(banco As String, sql As String) As Integer
        Using c As New MySqlConnection(Servidor & If(banco = "", "", "database=" & banco))
            c.Open()
            Return New MySqlCommand(sql, c).ExecuteNonQuery()
        End Using
    End Function

    Public Function Escalar(banco As String, sql As String) As Object
        Using c As New MySqlConnection(Servidor & "database=" & banco)
            c.Open()
            Return New MySqlCommand(sql, c).ExecuteScalar()
        End Using
    End Function

    ' A fresh empty folder under the system's temp folder.
    Public Function NovaPasta(nome As String) As String
        Dim p As String = IO.Path.Combine(IO.Path.GetTempPath(), "mps-tests", nome)
        If IO.Directory.Exists(p) Then IO.Directory.Delete(p, True)
        IO.Directory.CreateDirectory(p)
        Return p
    End Function

End Module
