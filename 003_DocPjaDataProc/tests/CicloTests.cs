/*
 * Integration tests that run the service's private cycle against a local MySQL server and the
 * registry key it reads its settings from. Each test instance rewrites those settings, recreates
 * the reseller database from database/revenda.sql and seeds one active client and one inactive
 * client. The tests cover: settings reread each cycle with the password masked in the log, host
 * registration, billing each job once, and the logs that are not billed.
 */
using MySql.Data.MySqlClient;
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using Xunit;
using Servico = global::DocPjaDataProc.DocPjaDataProc;

namespace DocPjaDataProc.Tests
{
    public class CicloTests
    {
        /// <summary>
        /// The server part of the connection string; each helper appends the database itself.
        /// </summary>
        const string Servidor = "server=127.0.0.1;uid=mps;pwd=mps;";
        /// <summary>
        /// Lower-case, matching the database that Conexao derives from REVENDA T003_REVENDA.
        /// </summary>
        const string Banco = "t003_revenda";
        /// <summary>
        /// The service's Logs and Clientes_PJA folders are expected beside its assembly.
        /// </summary>
        static readonly string Programa = Path.GetDirectoryName(typeof(Servico).Assembly.Location);
        /// <summary>
        /// These are created per test instance, and NovaPasta wipes any leftover contents first.
        /// </summary>
        readonly string Trabalho = NovaPasta("003-work");
        readonly string Apont = NovaPasta("003-apont");

        public CicloTests()
        {
            Registro("PrintJobAccountingDatabase", "127.0.0.1", "PrintJobAccountingDatabaseUser", "mps", "PrintJobAccountingDatabasePass", "mps",
                     "PrintJobAccountingApont", Apont, "PrintJobAccountingWorkPath", Trabalho, "PrintJobAccountingDebug", "False");
            // An empty database name connects without one, so the database can be dropped and
            // created.
            Executa("", "DROP DATABASE IF EXISTS " + Banco + "; CREATE DATABASE " + Banco);
            using (var c = new MySqlConnection(Servidor + "database=" + Banco))
            {
                c.Open();
                // Climbs five levels from the test output folder to the repository's database
                // folder.
                new MySqlScript(c, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "database", "revenda.sql"))).Execute();
            }
            // Client 7 is active ('a', the status Carregar_Clientes loads) and client 8 is not.
            Executa(Banco, "INSERT INTO cliente (id_cliente, nome, status) VALUES (7, 'ATIVO', 'a'), (8, 'INATIVO', 'n')");
        }

        [Fact]
        public void CicloRecarregaConfiguracaoSemMostrarSenha()
        {
            // A single service runs both cycles, so the new WORKPATH in the log proves settings
            // are reread on every cycle.
            var servico = new Servico();
            Registro("PrintJobAccountingDatabasePass", "segredo003");
            Ciclo(servico);
            string outra = NovaPasta("003-work2");
            Registro("PrintJobAccountingWorkPath", outra);
            Ciclo(servico);
            string log = File.ReadAllText(Path.Combine(Programa, "Logs", "PrintJobAccounting", "DocPjaDataProc.txt"));
            Assert.Contains("WORKPATH: " + outra, log);
            Assert.Contains("USERPASS: ********", log);
            Assert.DoesNotContain("segredo003", log);
        }

        [Fact]
        public void CicloRegistraHostDoCliente()
        {
            // The host file is named after the client as written in the log (lower-case ativo) and
            // the reseller. It is deleted first so the assertions prove this cycle wrote it.
            string host = Path.Combine(Programa, "Clientes_PJA", "ativo_T003_REVENDA", "PC-003.xml");
            File.Delete(host);
            // A log with no jobs still registers its host.
            Pja("PJA_1.xml", "ativo", "");
            Ciclo(new Servico());
            var xml = new XmlDocument();
            xml.Load(host);
            Assert.Equal("15/12/2025 14:05:09", xml.SelectSingleNode("INFO/LEITURA").InnerText);
            Assert.Equal("10.0.0.5", xml.SelectSingleNode("INFO/ENDERECO").InnerText);
        }

        [Fact]
        public void CicloBilhetaCadaJobUmaVez()
        {
            Pja("PJA_1.xml", "ATIVO", Job("37", "15/12/2025 14:00:05", 3) + Job("38", "15/12/2025 14:01:00", 1));
            Ciclo(new Servico());
            Assert.False(File.Exists(Path.Combine(Trabalho, "PJA_1.xml")));
            // The marker folder path is reseller, client, user, serial, date, time and job id.
            Assert.True(Directory.Exists(Path.Combine(Apont, "T003_REVENDA", "ATIVO", "maria", "SN1", "2025-12-15", "140005", "37")));
            Assert.Equal("7|PC-003|10.0.0.5|maria|37|SN1|2025-12-15 14:00:05|3",
                Escalar("SELECT CONCAT_WS('|', cliente_id_cliente, hostname, endereco, usuario, job_id, numero_serie, data_job, paginas) FROM bilhetagem WHERE job_id = 37"));
            // The same log again, with one new job: only the new one is billed.
            Pja("PJA_2.xml", "ATIVO", Job("37", "15/12/2025 14:00:05", 3) + Job("39", "15/12/2025 14:02:00", 2));
            Ciclo(new Servico());
            Assert.False(File.Exists(Path.Combine(Trabalho, "PJA_2.xml")));
            Assert.Equal("37,38,39", Escalar("SELECT GROUP_CONCAT(job_id ORDER BY job_id) FROM bilhetagem"));
        }

        [Fact]
        public void LogsQueNaoSeBilhetam()
        {
            // Truncated XML, so the file is moved to INCONSIST.
            File.WriteAllText(Path.Combine(Trabalho, "PJA_1.xml"), "<MPS><REVENDA>T003_REVENDA");
            Pja("PJA_2.xml", "INATIVO", Job("40", "15/12/2025 14:00:05", 3));
            // A DATAHORA that is not a date fails only that job; the log is still deleted.
            Pja("PJA_3.xml", "ATIVO", Job("41", "ontem", 3));
            // A reseller with no database gets a null client map, so the log is left in place.
            File.WriteAllText(Path.Combine(Trabalho, "PJA_4.xml"), File.ReadAllText(Path.Combine(Trabalho, "PJA_2.xml")).Replace("T003_REVENDA", "T003_SEMBANCO"));
            Ciclo(new Servico());
            Assert.True(File.Exists(Path.Combine(Trabalho, "INCONSIST", "PJA_1.xml")));
            Assert.False(File.Exists(Path.Combine(Trabalho, "PJA_2.xml")));
            Assert.False(File.Exists(Path.Combine(Trabalho, "PJA_3.xml")));
            Assert.True(File.Exists(Path.Combine(Trabalho, "PJA_4.xml")));
            Assert.Equal("0", Escalar("SELECT COUNT(*) FROM bilhetagem"));
        }

        static void Ciclo(Servico servico)
        {
            // Rotina has a timer-handler signature, so null sender and arguments are passed.
            typeof(Servico).GetMethod("Rotina", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(servico, new object[] { null, null });
        }

        static string Job(string id, string dataHora, int paginas)
        {
            return "<JOB><DATAHORA>" + dataHora + "</DATAHORA><USER>maria</USER><JOBID>" + id + "</JOBID><DEVICESERIAL>SN1</DEVICESERIAL><PAGINAS>" + paginas + "</PAGINAS></JOB>";
        }

        void Pja(string arquivo, string cliente, string jobs)
        {
            File.WriteAllText(Path.Combine(Trabalho, arquivo), "<MPS><REVENDA>T003_REVENDA</REVENDA><CLIENTE>" + cliente +
                "</CLIENTE><HOST>PC-003</HOST><ENDERECO>10.0.0.5</ENDERECO><LEITURA>15/12/2025 14:05:09</LEITURA>" + jobs + "</MPS>");
        }

        static void Registro(params string[] pares)
        {
            // The arguments are name and value pairs, written in order under the service's
            // registry key.
            for (int i = 0; i < pares.Length; i += 2)
                Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", pares[i], pares[i + 1]);
        }

        static void Executa(string banco, string sql)
        {
            using (var c = new MySqlConnection(Servidor + (banco == "" ? "" : "database=" + banco)))
            {
                c.Open();
                new MySqlCommand(sql, c).ExecuteNonQuery();
            }
        }

        static string Escalar(string sql)
        {
            using (var c = new MySqlConnection(Servidor + "database=" + Banco))
            {
                c.Open();
                // A COUNT of zero comes back as the string 0.
                return Convert.ToString(new MySqlCommand(sql, c).ExecuteScalar());
            }
        }

        static string NovaPasta(string nome)
        {
            // Uses a fixed temp subfolder per name, recreated empty on every call.
            string p = Path.Combine(Path.GetTempPath(), "mps-tests", nome);
            if (Directory.Exists(p))
                Directory.Delete(p, true);
            Directory.CreateDirectory(p);
            return p;
        }
    }
}
