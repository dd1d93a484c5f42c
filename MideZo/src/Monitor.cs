/*
 * Runs as a Windows service. Construction loads the database settings and takes the service name
 * from them. OnStart reloads the settings, logs the start and gives GerenciaProcessos a callback.
 * That callback runs the pending migrations, starts the one-second background timer and sets
 * running to 0 on every monitor_processamentos row. TesteMonitor repeats this start path without
 * the service host or its error handling. OnStop stops those processes and logs the start time,
 * stop time and uptime. If OnStart hits any exception, it logs the error, calls OnStop and exits
 * with code 1.
 */
using MideZo.Core;
using System;
using System.Net.Http;
using System.ServiceProcess;
using System.Threading;
using System.Timers;
using EvneNex;
using EvneNex.DB;

namespace MideZo
{
    public partial class Monitor : ServiceBase
    {
        GerenciaProcessos process;

        private System.ComponentModel.IContainer components;

        public Monitor()
        {           
            InitializeComponent();
            
            DBHelper.CarregaConfiguracoes();
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                DBHelper.CarregaConfiguracoes();
                
                LinearMonitorCommons.TrataErro.EscreverLog("\r\nInicialização do Processo");
                process = new GerenciaProcessos();
                process.IniciarProcessos(() =>
                {
                    Migration.Executar();
                    Migration.ExecutarTimers();
                    LinearMonitorCommons.Model.BaseModel.ExecutaQuery("update monitor_processamentos set running = 0");
                });
            }
            catch(Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
                OnStop();
                Environment.Exit(1);
            }
        }

        public void TesteMonitor()
        {
            DBHelper.CarregaConfiguracoes();

            process = new GerenciaProcessos();
            process.IniciarProcessos(() =>
            {
                Migration.Executar();
                Migration.ExecutarTimers();
                LinearMonitorCommons.Model.BaseModel.ExecutaQuery("update monitor_processamentos set running = 0");
            });
        }

        protected override void OnStop()
        {
            try
            {
                process.PararProcessos();
                LinearMonitorCommons.TrataErro.EscreverLog($"\r\nInterrupção do Processo\r\n" +
                            $"Iniciado Em: {LinearMonitorCommons.Helper.DataHoraStart}\r\n" +
                            $"Parado Em: {DateTime.Now}\r\n"+
                            $"Uptime: {DateTime.Now - LinearMonitorCommons.Helper.DataHoraStart}\r\n"
                );
            }
            catch (Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
                
            }
        }

        protected override void OnShutdown()
        {
            try
            {
                LinearMonitorCommons.TrataErro.EscreverLog($"\r\nOnShutdown");
            }
            catch (Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This runs before the constructor loads the settings itself, so the settings must load
        /// here first for the service name to be read.
        /// </summary>
        private void InitializeComponent()
        {
            DBHelper.CarregaConfiguracoes();
            ServiceName = DBHelper.RecuperaNomeServicoMonitor();
        }
    }
}
