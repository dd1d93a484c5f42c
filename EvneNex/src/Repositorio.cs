/*
 * Holds process-wide settings (server, database, port, engine, paths) in a lazily created shared
 * instance, plus a lazily loaded security library object. Ini creates the instance on first read
 * and can be replaced. LinearSeguranca builds a path under the repository folder and loads the
 * library once. It reports failures in a warning dialog instead of throwing.
 */
using System;
using System.IO;
using EvneNex.DB;
using System.Windows.Forms;

namespace EvneNex
{
    public class Repositorio
    {
       

        /// <summary>
        /// Backing store for Ini; stays null until the first read or assignment.
        /// </summary>
        private static Repositorio _ini;

        public String AppPath { get; set; } = string.Empty;

        public String Servidor { get; set; } = string.Empty;

        public String NomeBanco { get; set; } = string.Empty;

        public String PortaBanco { get; set; } = "3306";

        public String NomeBancoRepositorio { get; set; } = "mysql";

        public String NomeServicoMonitor = "LinearMonitor";

        public String CaminhoMonitor { get; set; } = string.Empty;

        public String CaminhoPainelWs { get; set; } = string.Empty;

        public String Engine { get; set; } = "myisam";

        /// <summary>
        /// Instancia do primeiro acesso ao repositório
        /// </summary>
        public static Repositorio Ini
        {
            get
            {
                if (_ini == null)
                    _ini = new Repositorio();

                return _ini;
            }
            set { _ini = value; }
        }

        /// <summary>
        /// Cached result of the library load; once it is non-null it is reused and the path is not
        /// checked again.
        /// </summary>
        private static dynamic _linearSeguranca;
        public static dynamic LinearSeguranca
        {
            get
            {
                try
                {
                    if (_linearSeguranca == null)
                    {
                        // The path is the repository folder text followed by the dll subfolder, so
                        // the folder value must end with a separator.
                        String caminho = VelriVelIni.CaminhoRepositorio() + @"dll\Linear.Seguranca.Net.dll";

                        if (String.IsNullOrEmpty(caminho))
                            return _linearSeguranca;

                        if (!File.Exists(caminho))
                            throw new Exception(@"Dll: Linear.Seguranca.Net.dll não encontrada no local:" + caminho + "dll, o sistema não pode ser inicializado sem a mesma!.");

                        // Loads the assembly from that file and asks for the named type; the
                        // result is stored for later reads.
                        _linearSeguranca = DBHelper.RecuperaAssembly(caminho, "Pelrivio.Seguranca.Net.Library");                            
                    }

                    // Turns a null result from the load into the exception that leads to the
                    // warning below.
                    if (_linearSeguranca == null)
                        throw new Exception(@"Dll: Linear.Seguranca.Net.dll não inicializada, verifique!");
                }
                catch (Exception exception)
                {
                    // Every error ends here: the user sees the message and the getter returns the
                    // cached value, which can still be null, so callers must check it.
                    MessageBox.Show(exception.Message, "Atenção - Fornecedor - 2", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                return _linearSeguranca;
            }
            set { _linearSeguranca = value; }
        }

        public Boolean LinearCloud { get; set; }

        public Boolean AmbienteDesenvolvimento { get; set; }

        public Boolean AmbienteValidacao { get; set; }

        /// <summary>
        /// Static, so it is shared by all instances, including any instance assigned to Ini.
        /// </summary>
        public static Boolean ConfiguracoesCarregadas { get; set; }
    }
}
