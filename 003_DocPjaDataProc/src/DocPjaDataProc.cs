/*
 * Windows service that, once started, runs a processing cycle every 10 seconds on a
 * System.Timers.Timer. Each cycle turns the timer off and rereads the database settings, work
 * paths and debug flag from the registry into the SqlPja worker and the Debug logger. It then runs
 * the worker's client load and job processing and turns the timer back on. Start, stop and
 * configuration messages go to the DocPjaDataProc log through TraceLogForce, so they are written
 * even when the debug flag is off.
 */
using Microsoft.VisualBasic.CompilerServices;
using DocPjaDataProc.My;
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.ServiceProcess;
using System.Timers;

namespace DocPjaDataProc
{
    [DesignerGenerated()]
    public class DocPjaDataProc : System.ServiceProcess.ServiceBase
    {

        // Declara Objeto
        public System.Timers.Timer Ciclo;
        /// <summary>
        /// Shared logger whose goTrace is reset from the registry on every cycle.
        /// </summary>
        private Debug Log;
        /// <summary>
        /// Worker whose settings LoadConfig refills before each pair of calls in Rotina.
        /// </summary>
        private SqlPja Work;
        private IContainer components;
        public DocPjaDataProc()
        {
            Ciclo = new System.Timers.Timer();
            Log = new Debug();
            Work = new SqlPja();

            // Chama o procedimento para incializar os componentes
            InitializeComponent();
        }

        protected override void OnStart(string[] args)
        {
            // Comandos a serem executados durante a inicialização do serviço
            Log.TraceLogForce("DocPjaDataProc", "Iniciando DocPjaDataProc...");

            // Inicia o Timer
            Ciclo.Interval = (double)10000f;
            // Elapsed fires on a thread-pool thread, not on the service's own thread. The handler
            // is attached here, and with Interval at 10,000 ms the first cycle runs 10 seconds
            // after start, not at once.
            Ciclo.Elapsed += new System.Timers.ElapsedEventHandler(Rotina);
            Ciclo.Enabled = true;
            Ciclo.Start();

            Log.TraceLog("DocPjaDataProc", "DocPjaDataProc iniciado!");
        }

        protected override void OnStop()
        {
            // Comandos a serem executados durante o encerramento do serviço
            Log.TraceLogForce("DocPjaDataProc", "Finalizando DocPjaDataProc...");

            // Desativa e fecha o timer
            Ciclo.Enabled = false;
            Ciclo.Close();

            Log.TraceLogForce("DocPjaDataProc", "DocPjaDataProc finalizado!");
        }

        // Carrega as configurações do registro.
        private void LoadConfig()
        {
            try
            {
                Log.TraceLogForce("DocPjaDataProc", "Carregando arquivo de configuração...");

                // Lê dados do registro
                Work.Server = Conversions.ToString(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingDatabase", "0"));
                // A missing registry value comes back as the string "0" rather than as empty. The
                // same holds for the other string settings read here.
                Work.UserName = Conversions.ToString(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingDatabaseUser", "0"));
                // The password is read like the others but is logged only as asterisks below.
                Work.UserPass = Conversions.ToString(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingDatabasePass", "0"));
                Work.PathValidaJob = Conversions.ToString(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingApont", "0"));
                // The debug flag defaults to false when absent. A value that cannot convert to
                // boolean throws and jumps to the catch before WorkPath is read, so WorkPath keeps
                // its value from the previous cycle.
                Log.goTrace = Conversions.ToBoolean(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingDebug", false));

                Work.WorkPath = Conversions.ToString(MyProject.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\DOCSERVICE\\MPS", "PrintJobAccountingWorkPath", "0"));

                Log.TraceLogForce("DocPjaDataProc", "SERVER: " + Work.Server);
                Log.TraceLogForce("DocPjaDataProc", "USERNAME: " + Work.UserName);
                Log.TraceLogForce("DocPjaDataProc", "USERPASS: ********");
                Log.TraceLogForce("DocPjaDataProc", "PATHVALIDAJOB: " + Work.PathValidaJob);
                Log.TraceLogForce("DocPjaDataProc", "WORKPATH: " + Work.WorkPath);
                Log.TraceLogForce("DocPjaDataProc", "DEBUG: " + Conversions.ToString(Log.goTrace));
            }

            // Caso ocorra algum erro na leitura dos dados do registro
            catch (Exception ex)
            {
                // On failure only the three database settings are blanked. PathValidaJob and
                // WorkPath keep whatever they last held.
                ProjectData.SetProjectError(ex);
                Work.Server = "";
                Work.UserPass = "";
                Work.UserName = "";
                Log.TraceLogForce("DocPjaDataProc", "Falha ao carregar arquivo de configuração");
                Log.TraceLogForce("DocPjaDataProc", ex.Message);
                ProjectData.ClearProjectError();
            }
        }

        /// Rotina de chamada das acoes do PJA_SERVICE.
        private void Rotina(object sender, ElapsedEventArgs e)
        {
            // Desativa o timer
            Ciclo.Enabled = false;

            // Recarrega o arquivo de configuração
            LoadConfig();

            // Efetua verificações
            Work.Carregar_Clientes();
            // The timer stays off until this call returns, so the next cycle starts 10 seconds
            // after this one ends, and cycles never overlap.
            Work.Processa_Jobs();

            // Ativa o timer
            Ciclo.Enabled = true;
        }

        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // components is only the designer container. The timer, logger and worker are not
                // added to it.
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }



        // NOTE: The following procedure is required by the Component Designer
        // It can be modified using the Component Designer.
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.ServiceName = "Service1";
        }

        [MTAThread()]
        [DebuggerNonUserCode()]
        public static void Main()
        {
            // ServiceBase.Run blocks and hands control to the service control manager, which then
            // calls OnStart and OnStop on this instance.
            System.ServiceProcess.ServiceBase[] ServicesToRun = new System.ServiceProcess.ServiceBase[] { new DocPjaDataProc() };
            System.ServiceProcess.ServiceBase.Run(ServicesToRun);
        }
    }
}
