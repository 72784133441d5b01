/*
 * Runs one billing cycle in two steps on the same instance. Carregar_Clientes parses the logs and
 * caches each reseller's active clients in the shared Logs and Clientes dictionaries.
 * Processa_Jobs then walks those same dictionaries, inserts the jobs not yet billed and deletes
 * each log it finishes. The connection and path fields must be set first, and the two methods
 * called in that order each cycle. A bad file, reseller or job is logged and skipped, so it never
 * stops the rest of the cycle.
 */
using Microsoft.VisualBasic.CompilerServices;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace DocPjaDataProc
{
    /// <summary>
    /// Bills the print jobs of the clients' print-job logs: the PJA_*.xml files that the distributor
    /// decrypts into WorkPath. Each job goes once into the reseller database (lower-cased REVENDA),
    /// table bilhetagem; the marker folders under PathValidaJob tell a job already billed. Neither
    /// method throws, since a throw from the timer's handler would stop the cycle for good.
    /// </summary>
    public class SqlPja
    {
        /// <summary>
        /// Connection settings for Conexao. Server and UserName are lower-cased there; UserPass is
        /// used as given.
        /// </summary>
        public string Server;
        public string UserName;
        public string UserPass;
        /// <summary>
        /// Passed to JaFoiBilhetado as the root of the per-job marker folders.
        /// </summary>
        public string PathValidaJob;
        /// <summary>
        /// Scanned for PJA_*.xml each cycle. Unreadable logs go to its INCONSIST subfolder.
        /// </summary>
        public string WorkPath;
        /// <summary>
        /// Handles the host registration, the already-billed check and all trace output used below.
        /// </summary>
        private Debug Log;
        // Logs read by Carregar_Clientes, billed by Processa_Jobs.
        private Dictionary<string, XmlNode> Logs;
        // Active clients per reseller (NOME -> id_cliente); null when its database could not be read.
        private Dictionary<string, Dictionary<string, int>> Clientes;
        /// <summary>
        /// The public settings fields are not set here. Conexao calls ToLower on them, so they must
        /// be assigned before the first cycle.
        /// </summary>
        public SqlPja()
        {
            Log = new Debug();
            Logs = new Dictionary<string, XmlNode>();
            Clientes = new Dictionary<string, Dictionary<string, int>>();
        }

        /// <summary>
        /// The database is the lower-cased reseller name, so REVENDA T003_REVENDA connects to
        /// t003_revenda.
        /// </summary>
        private string Conexao(string Revenda)
        {
            return "server=" + Server.ToLower() + ";uid=" + UserName.ToLower() + ";pwd=" + UserPass + ";database=" + Revenda.ToLower();
        }

        /// <summary>
        /// Reads the logs in WorkPath, records each reporting host (Clientes_PJA) and loads the
        /// active clients of each log's reseller. A log that can't be read goes to WorkPath\INCONSIST;
        /// a log whose reseller database can't be read stays for the next cycle.
        /// </summary>
        public void Carregar_Clientes()
        {
            // Both caches start empty each cycle, so a reseller whose database failed last time is
            // tried again.
            Logs.Clear();
            Clientes.Clear();
            try
            {
                string[] Arquivos = Directory.GetFiles(WorkPath, "PJA_*.xml");
                // Logs are read in name order; note that PJA_10.xml sorts before PJA_2.xml.
                Array.Sort(Arquivos);
                foreach (string Arquivo in Arquivos)
                {
                    XmlNode Pja;
                    string Revenda;
                    try
                    {
                        XmlDocument Doc = new XmlDocument();
                        // A truncated or malformed file, or any missing element below, throws here
                        // and sends the log to the catch.
                        Doc.Load(Arquivo);
                        Pja = Doc.SelectSingleNode("MPS");
                        Revenda = Pja.SelectSingleNode("REVENDA").InnerText;
                        // Registers the reporting host before billing. This happens even for a log
                        // whose reseller later turns out unreadable.
                        Log.Identificador(Revenda, Pja.SelectSingleNode("CLIENTE").InnerText, Pja.SelectSingleNode("HOST").InnerText, Pja.SelectSingleNode("LEITURA").InnerText, Pja.SelectSingleNode("ENDERECO").InnerText);
                    }
                    catch (Exception ex)
                    {
                        // Sets and then clears VB's Err state around the handled exception.
                        ProjectData.SetProjectError(ex);
                        Log.TraceLogForce("DocPjaDataProc", "Falha ao ler o log " + Arquivo + ". " + ex.Message);
                        try
                        {
                            Directory.CreateDirectory(WorkPath + @"\INCONSIST");
                            // If the move fails, for example because a same-named file is already
                            // in INCONSIST, the failure is logged. The log then stays in WorkPath
                            // and is read again next cycle.
                            File.Move(Arquivo, WorkPath + @"\INCONSIST\" + Path.GetFileName(Arquivo));
                        }
                        catch (Exception ex3)
                        {
                            Log.TraceLogForce("DocPjaDataProc", "Falha ao mover o log " + Arquivo + ". " + ex3.Message);
                        }
                        ProjectData.ClearProjectError();
                        continue;
                    }

                    // Each reseller's database is queried at most once per cycle; the key is
                    // lower-cased, so T003_REVENDA and t003_revenda share one entry.
                    if (Clientes.ContainsKey(Revenda.ToLower()).Equals(false))
                    {
                        try
                        {
                            // Client names match regardless of case, so CLIENTE ativo finds client
                            // ATIVO. The indexer lets a later duplicate name overwrite an earlier
                            // one instead of throwing.
                            Dictionary<string, int> Ativos = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
                            using (MySqlConnection Conn = new MySqlConnection(Conexao(Revenda)))
                            {
                                Conn.Open();
                                MySqlCommand Command = new MySqlCommand("SELECT id_cliente, nome FROM cliente WHERE status = @Status", Conn);
                                Command.Parameters.AddWithValue("@Status", "a");
                                MySqlDataReader DataReader = Command.ExecuteReader();
                                while (DataReader.Read())
                                    Ativos[Conversions.ToString(DataReader["nome"])] = Conversions.ToInteger(DataReader["id_cliente"]);
                                DataReader.Close();
                            }
                            Clientes.Add(Revenda.ToLower(), Ativos);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            // Caching null marks the reseller as unreadable, so its other logs in
                            // this cycle are skipped without retrying the connection.
                            Clientes.Add(Revenda.ToLower(), null);
                            Log.TraceLogForce("DocPjaDataProc", "Falha ao carregar os clientes da revenda " + Revenda + ". " + ex.Message);
                            ProjectData.ClearProjectError();
                        }
                    }
                    // Logs of an unreadable reseller are neither queued nor moved, so they wait in
                    // WorkPath for the next cycle.
                    if (Clientes[Revenda.ToLower()] != null)
                        Logs.Add(Arquivo, Pja);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Log.TraceLogForce("DocPjaDataProc", "Falha ao listar os logs em " + WorkPath + ". " + ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Bills each job of each log loaded by Carregar_Clientes that belongs to an active client,
        /// once (JaFoiBilhetado), then deletes the log. A log whose database can't be opened stays.
        /// </summary>
        public void Processa_Jobs()
        {
            // Relies on Carregar_Clientes from this cycle. Every key here has a non-null client
            // map, so the lookup below cannot hit null.
            foreach (KeyValuePair<string, XmlNode> Item in Logs)
            {
                try
                {
                    XmlNode Pja = Item.Value;
                    string Revenda = Pja.SelectSingleNode("REVENDA").InnerText;
                    string Cliente = Pja.SelectSingleNode("CLIENTE").InnerText;
                    if (Clientes[Revenda.ToLower()].ContainsKey(Cliente))
                    {
                        // One connection serves all jobs of a log. If Open throws, the outer catch
                        // skips File.Delete and the log is retried next cycle.
                        using (MySqlConnection Conn = new MySqlConnection(Conexao(Revenda)))
                        {
                            Conn.Open();
                            foreach (XmlNode Job in Pja.SelectNodes("JOB"))
                            {
                                // A job with a missing element, a non-numeric JOBID or PAGINAS, an
                                // unparsable DATAHORA or a failed insert is logged. The remaining
                                // jobs still run, and the log is still deleted.
                                try
                                {
                                    string DataHora = Job.SelectSingleNode("DATAHORA").InnerText;
                                    string User = Job.SelectSingleNode("USER").InnerText;
                                    int JobId = Conversions.ToInteger(Job.SelectSingleNode("JOBID").InnerText);
                                    string DeviceSerial = Job.SelectSingleNode("DEVICESERIAL").InnerText;
                                    int Paginas = Conversions.ToInteger(Job.SelectSingleNode("PAGINAS").InnerText);
                                    // 0 means not yet billed and inserts the row; 1 only logs the
                                    // job as already billed; any other value logs a failed check
                                    // without inserting.
                                    switch (Log.JaFoiBilhetado(Revenda, Cliente, DataHora, User, JobId, DeviceSerial, PathValidaJob))
                                    {
                                        case 0:
                                            MySqlCommand Command = new MySqlCommand("INSERT INTO bilhetagem (cliente_id_cliente, hostname, endereco, usuario, job_id, numero_serie, data_job, paginas) VALUES (@Cliente, @Host, @Endereco, @User, @JobId, @Serial, @DataHora, @Paginas)", Conn);
                                            // The client id comes from the reseller's
                                            // active-client map loaded in the previous step.
                                            Command.Parameters.AddWithValue("@Cliente", Clientes[Revenda.ToLower()][Cliente]);
                                            Command.Parameters.AddWithValue("@Host", Pja.SelectSingleNode("HOST").InnerText);
                                            Command.Parameters.AddWithValue("@Endereco", Pja.SelectSingleNode("ENDERECO").InnerText);
                                            Command.Parameters.AddWithValue("@User", User);
                                            Command.Parameters.AddWithValue("@JobId", JobId);
                                            Command.Parameters.AddWithValue("@Serial", DeviceSerial);
                                            // A DATAHORA that is not a date throws here and lands
                                            // in the per-job catch.
                                            Command.Parameters.AddWithValue("@DataHora", Conversions.ToDate(DataHora));
                                            Command.Parameters.AddWithValue("@Paginas", Paginas);
                                            Command.ExecuteNonQuery();
                                            break;
                                        case 1:
                                            Log.TraceLogForce("DocPjaDataProc", "Job já bilhetado: " + Revenda + " " + Cliente + " " + User + " " + DeviceSerial + " " + DataHora + " " + Conversions.ToString(JobId));
                                            break;
                                        default:
                                            Log.TraceLogForce("DocPjaDataProc", "Falha ao verificar o job: " + Revenda + " " + Cliente + " " + User + " " + DeviceSerial + " " + DataHora + " " + Conversions.ToString(JobId));
                                            break;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    Log.TraceLogForce("DocPjaDataProc", "Falha ao bilhetar um job do log " + Item.Key + ". " + ex.Message);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }
                    else
                        Log.TraceLogForce("DocPjaDataProc", "Cliente " + Cliente + " não está ativo na revenda " + Revenda + "; log descartado: " + Item.Key);
                    // The log is deleted after billing and also when its client is inactive, so an
                    // inactive client's jobs are discarded.
                    File.Delete(Item.Key);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Log.TraceLogForce("DocPjaDataProc", "Falha ao processar o log " + Item.Key + ". " + ex.Message);
                    ProjectData.ClearProjectError();
                }
            }
            // Clearing stops the next call from revisiting logs that this pass already handled or
            // deleted.
            Logs.Clear();
        }
    }
}
