/*
 * Writes timestamped trace lines to per-service text files under the application's
 * Logs\PrintJobAccounting folder, writes a small XML identification file per client host, and uses
 * a folder's existence as a marker so a print job is counted only once. TraceLog writes only when
 * goTrace is set, while TraceLogForce writes whatever that flag holds. Both delete a log that has
 * grown past about 4 MB before appending, so the file restarts empty instead of rolling over.
 * Identificador and JaFoiBilhetado first pass the paths they build through DentroDaPasta and do
 * nothing when a path falls outside its base folder. Every public method catches and discards its
 * own exceptions, so a caller sees no failure except the -1 from JaFoiBilhetado.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.Logging;
using DocPjaDataProc.My;
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;

namespace DocPjaDataProc
{
    public class Debug
    {
        /// <summary>
        /// Gate for TraceLog only. It starts false and is set by the owner from configuration, so
        /// until then TraceLog writes nothing.
        /// </summary>
        public bool goTrace;
        public Debug()
        {
        }
        public void TraceLog(string ServiceName, string TraceInfo)
        {
            string LogName;
            string linha;
            // One file per service name, so different callers log to separate files.
            LogName = ServiceName + ".txt";
            // The line is built even when tracing is off. The timestamp has millisecond precision,
            // with a colon before the milliseconds.
            linha = Strings.Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss:fff") + " - " + TraceInfo;
            if (goTrace.Equals(true))
            {
                try
                {
                    if (Directory.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting").Equals(false))
                        Directory.CreateDirectory(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting");
                    StreamWriter SW;
                    if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName).Equals(true))
                    {
                        var LogInfo = new FileInfo(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName);
                        // Size is in bytes. A file over 4,096,000 bytes is deleted outright and
                        // the next step recreates it empty, so older lines are lost rather than
                        // archived.
                        if (LogInfo.Length > 4096000L)
                            LogInfo.Delete();
                    }

                    // Cria o arquivo de log caso não exista
                    if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName).Equals(false))
                    {
                        // Opening and closing a writer without append creates an empty file, so
                        // the append step below always has a target.
                        SW = new StreamWriter(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName);
                        SW.Close();
                    }

                    // Grava dados no arquivo
                    if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName))
                    {
                        // Append mode adds one line per call. The writer is opened and closed each
                        // time, so the file is not held open between calls.
                        SW = new StreamWriter(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName, true);
                        SW.WriteLine(linha);
                        SW.Close();
                    }
                }

                // Caso ocorra algum erro
                catch (Exception ex)
                {
                    // Any error, such as missing permissions or a file in use, is recorded and
                    // cleared at once. Logging failures are dropped and never reach the caller.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Cria arquivo xml de identificação do host.
        /// </summary>
        /// <param name="Revenda">Revenda</param>
        /// <param name="Cliente">Cliente dono do documento</param>
        /// <param name="Host">Identificação do host</param>
        /// <param name="Leitura">QUANDO QUE O SERVIÇO LEU O REQUISITO</param>
        /// <param name="HostAddress">ENDEREÇO DE IP DO CLIENTE</param>
        public void Identificador(string Revenda, string Cliente, string Host, string Leitura, string HostAddress)
        {
            try
            {
                string pastaBase = MyProject.Application.Info.DirectoryPath + @"\Clientes_PJA";
                // Both the client folder and the XML file path are checked. If Cliente, Revenda or
                // Host holds segments such as '..' that resolve outside Clientes_PJA, the method
                // returns without writing anything.
                if (!DentroDaPasta(pastaBase, pastaBase + @"\" + Cliente + "_" + Revenda) ||
                    !DentroDaPasta(pastaBase, pastaBase + @"\" + Cliente + "_" + Revenda + @"\" + Host + ".xml"))
                    return;

                //CRIA PASTA CASO NÃO EXISTA Clientes_PJA\\Cliente_Revenda\\HOST.xml
                if (Directory.Exists(MyProject.Application.Info.DirectoryPath + @"\Clientes_PJA\" + Cliente + "_" + Revenda).Equals(false))
                    Directory.CreateDirectory(MyProject.Application.Info.DirectoryPath + @"\Clientes_PJA" + @"\" + Cliente + "_" + Revenda);

                // Criar XML

                XmlTextWriter Xml_Writer = new XmlTextWriter(MyProject.Application.Info.DirectoryPath + @"\Clientes_PJA" + @"\" + Cliente + "_" + Revenda +
                    @"\" + Host + ".xml", null);

                // The writer opened above replaces any existing Host.xml, so the file holds only
                // the latest reading and address.
                Xml_Writer.WriteStartDocument();
                Xml_Writer.Formatting = Formatting.Indented;

                // The resulting document is an INFO root with LEITURA and ENDERECO children
                // holding the given strings.
                Xml_Writer.WriteStartElement("INFO");

                Xml_Writer.WriteElementString("LEITURA", Leitura);
                Xml_Writer.WriteElementString("ENDERECO", HostAddress);
                Xml_Writer.WriteEndElement();
                Xml_Writer.Close();
            }
            catch (Exception ex)
            {
                // Errors are swallowed, and the caller gets no sign that the file was not written.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }


        /// <summary>
        /// Verifica se o job já foi bilhetado, criando a pasta de controle caso ainda não exista.
        /// </summary>
        /// <returns>
        /// 1 se já foi bilhetado, 0 se ainda não foi, -1 em caso de erro
        /// </returns>
        public int JaFoiBilhetado(string Revenda, string Cliente, string DataHora, string User, int JobId, string DeviceSerial, string Path)
        {
            try
            {
                // The marker path nests Revenda, Cliente, User, DeviceSerial, the date as
                // yyyy-MM-dd, the time as HHmmss, and then JobId. The same job id at a different
                // second or on another device therefore gets its own marker. Conversions.ToDate
                // throws on text it cannot parse, which lands in the catch and yields -1.
                string fullpath = Path + @"\" + Revenda + @"\" + Cliente + @"\" + User + @"\" + DeviceSerial + @"\" + Strings.Format(Conversions.ToDate(DataHora), "yyyy-MM-dd") + @"\" + Strings.Format(Conversions.ToDate(DataHora), "HHmmss") + @"\" + JobId;

                // A path that resolves outside Path, or equals it, is treated like an error.
                if (!DentroDaPasta(Path, fullpath))
                    return -1;

                // An existing folder means an earlier call already created it for this job.
                if (Directory.Exists(fullpath))
                {
                    return +1; //Bilhetado Já:Já Foi bilhetado
                }
                else
                {
                    // Creating the folder is what marks the job. The first call for a given job
                    // returns 0, and later calls return 1.
                    Directory.CreateDirectory(fullpath);
                    return 0;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
                return -1;
            }
        }

        /// <summary>
        /// Returns true only when caminho, after GetFullPath resolves relative and '..' segments,
        /// lies strictly below pastaBase. For example, with base C:\App\Clientes_PJA, the path
        /// C:\App\Clientes_PJA\..\x resolves to C:\App\x. That does not start with the base root,
        /// so the result is false.
        /// </summary>
        private static bool DentroDaPasta(string pastaBase, string caminho)
        {
            // Appending a separator before resolving makes the prefix test match whole folder
            // names. A sibling such as Clientes_PJA2 therefore does not pass as inside
            // Clientes_PJA.
            string raiz = System.IO.Path.GetFullPath(pastaBase + @"\");
            if (!raiz.EndsWith(@"\") && !raiz.EndsWith("/"))
                raiz += @"\";
            string completo = System.IO.Path.GetFullPath(caminho);
            // The length test rejects the base folder itself. The comparison ignores case, as
            // Windows paths do.
            return completo.Length > raiz.Length && completo.StartsWith(raiz, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Escreve a string no arquivo de Log mesmo que o flag de debug não esteja ligado
        /// </summary>
        public void TraceLogForce(string ServiceName, string TraceInfo)
        {
            string LogName;
            string linha;
            LogName = ServiceName + ".txt";
            linha = Strings.Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss:fff") + " - " + TraceInfo;
            // These are the same steps as TraceLog but with no goTrace check, so the line is
            // written whatever the trace setting is.
            try
            {
                if (Directory.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting").Equals(false))
                    Directory.CreateDirectory(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting");
                StreamWriter sw;
                if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName).Equals(true))
                {
                    var LogInfo = new FileInfo(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName);
                    // This is the same 4,096,000-byte limit as TraceLog. Both methods write to the
                    // same file when given the same service name.
                    if (LogInfo.Length > 4096000L)
                        LogInfo.Delete();
                }

                // Cria o arquivo de log caso não exista
                if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName).Equals(false))
                {
                    sw = new StreamWriter(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName);
                    sw.Close();
                }

                // Grava dados no arquivo
                if (File.Exists(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName))
                {
                    sw = new StreamWriter(MyProject.Application.Info.DirectoryPath + @"\Logs\PrintJobAccounting\" + LogName, true);
                    sw.WriteLine(linha);
                    sw.Close();
                }
            }

            // Caso ocorra algum erro
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

    }
}
