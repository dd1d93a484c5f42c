/*
 * Loads one row of settings from the cydero_configuracoes table into properties when an instance
 * is built, and writes them back through Gravar. All instances share one INI file handle, opened
 * by the first instance. When the database holds no value for one of the two folder paths, that
 * path is read from the INI's CYDERO section and saved to the table at once. Folders are read back
 * with doubled backslashes collapsed and are written with forward slashes. RetornarConfiguracao
 * lets callers fetch either folder or the processing flag by enum, filling the folders from the
 * INI on demand.
 */
using System;
using System.Reflection;
using EvneNex.DB;

namespace EvneNex.Model
{
    public class ConfiguracaoWSLinear : BaseModel
    {
        /// <summary>
        /// Static, so later instances reuse the handle and skip the path lookup below.
        /// </summary>
        private static ArquivoIni INIFile;

        public string BaseUrl { set; get; }
        public bool Habilitado { set; get; }
        public bool PortaLiberadaNoFirewall { set; get; }
        public bool PossuiErro { set; get; }
        public string MensagemErro { set; get; }
        public bool LogServidorHabilitado { set; get; }
        public int LogServidorDias { set; get; }
        public string PastaCONT { set; get; }
        public string PastaPEND { set; get; }
        /// <summary>
        /// After construction from a row this is 1 whenever the column was null or 0, since both
        /// cases are replaced by 1.
        /// </summary>
        public int ProcessarCONTPEND { set; get; }


        public ConfiguracaoWSLinear()
        {
            try
            {
                NomeTabela = "cydero_configuracoes";
                IdAutoIncrement = true;
                NomeCampoId = "id";
                var iniFilePath = "";
                // Path choice: when Repositorio.Ini exists, its AppPath is used, after
                // VelriVelIni.Start() if AppPath is empty; otherwise velrivel.ini in the base INI
                // directory.
                if (INIFile == null)
                {
                    if (Repositorio.Ini != null)
                    {
                        if (string.IsNullOrEmpty(Repositorio.Ini.AppPath))
                        {
                            VelriVelIni.Start();
                        }
                        iniFilePath = Repositorio.Ini.AppPath;
                    }
                    else
                    {
                        iniFilePath = $"{clsGeralBM.RetornaDiretorioBaseINI()}velrivel.ini";
                    }
                    INIFile = new ArquivoIni(iniFilePath);
                }

                // Without the table no row is read, and every property keeps its default, Id
                // included.
                if (TabelaExiste(NomeTabela))
                {
                    // Only the first row returned is used, with no ordering, so the table is
                    // expected to hold a single settings row.
                    var strSQL = $"select * from {NomeTabela} limit 1";

                    using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (var reader = DBHelper.RecuperaReader(strSQL, conn))
                        {
                            if (reader.Read())
                            {
                                Habilitado = (reader.GetInt32(reader.GetOrdinal("habilitado")) == 1);
                                LogServidorHabilitado = (reader.GetInt32(reader.GetOrdinal("log_servidor_habilitado")) == 1);
                                LogServidorDias = reader.GetInt32(reader.GetOrdinal("log_servidor_dias"));
                                BaseUrl = reader.GetString(reader.GetOrdinal("base_url"));
                                if (!BaseUrl.EndsWith("/") && !string.IsNullOrEmpty(BaseUrl))
                                {
                                    BaseUrl += "/";
                                }
                                Id = reader.GetInt32(reader.GetOrdinal("id"));
                                ProcessarCONTPEND = 1;
                                if (!reader.IsDBNull(reader.GetOrdinal("PROCESSARCONTPEND")))
                                {
                                    ProcessarCONTPEND = reader.GetInt32(reader.GetOrdinal("PROCESSARCONTPEND"));
                                }
                                if (ProcessarCONTPEND == 0)
                                {
                                    // The correction is written to every row of the table, then
                                    // mirrored in memory.
                                    ExecutaQuery($"update cydero_configuracoes set processarcontpend = 1");
                                    this.ProcessarCONTPEND = 1;
                                }

                                PortaLiberadaNoFirewall = (reader.GetInt32(reader.GetOrdinal("porta_liberada_no_firewall")) == 1);
                                PossuiErro = (reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1);
                                MensagemErro = "";
                                if (!reader.IsDBNull(reader.GetOrdinal("mensagem_erro")))
                                {
                                    MensagemErro = reader.GetString(reader.GetOrdinal("mensagem_erro"));
                                }


                                // In a new instance PastaCONT is still unset here, so the branch
                                // follows whether the column is null. In the fallback, PASTAPEND
                                // is loaded first because RetornarConfiguracao_PASTACONT calls
                                // Gravar, which also writes PASTAPEND; this way the stored value
                                // is saved rather than an empty one.
                                if (!reader.IsDBNull(reader.GetOrdinal("PASTACONT")) || !string.IsNullOrEmpty(PastaCONT))
                                {
                                    // The pattern is two backslashes, so a stored C:\\dados\\cont
                                    // becomes C:\dados\cont.
                                    this.PastaCONT = reader.GetString(reader.GetOrdinal("PASTACONT")).Replace("\\\\", "\\");
                                }
                                else
                                {
                                    if (!reader.IsDBNull(reader.GetOrdinal("PASTAPEND")))
                                    {
                                        this.PastaPEND = reader.GetString(reader.GetOrdinal("PASTAPEND")).Replace("\\\\", "\\");
                                    }
                                    PastaCONT = RetornarConfiguracao_PASTACONT();
                                }

                                if (!reader.IsDBNull(reader.GetOrdinal("PASTAPEND")) || !string.IsNullOrEmpty(PastaPEND))
                                {
                                    this.PastaPEND = reader.GetString(reader.GetOrdinal("PASTAPEND")).Replace("\\\\", "\\");
                                }
                                else
                                {
                                    PastaPEND = RetornarConfiguracao_PASTAPEND();
                                }


                                // Runs while the reader is still positioned on the loaded row.
                                AlimentaValoresCorrentes(reader);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                // Logs with the constructor as context, then rethrows so the caller still sees the
                // failure.
                throw;
            }
        }

        public bool Gravar()
        {
            try
            {
                return Gravar(null);
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Converts backslashes to forward slashes in place, so the instance's own properties
        /// change too. For example, C:\dados\cont is saved and kept as C:/dados/cont. Habilitado is
        /// turned into 1 or 0 explicitly, while the other flags are passed as bool with type
        /// "Integer". The ping time column is sent only when a value is given, so Gravar() leaves
        /// it out of the save.
        /// </summary>
        public bool Gravar(DateTime? dataHoraUltimoPing)
        {
            try
            {
                if (!string.IsNullOrEmpty(PastaCONT))
                {
                    this.PastaCONT = this.PastaCONT.Replace("\\", "/");
                }

                if (!string.IsNullOrEmpty(PastaPEND))
                {
                    this.PastaPEND = this.PastaPEND.Replace("\\", "/");
                }

                campos.Add(new Campo("id", Id, "Integer"));
                campos.Add(new Campo("base_url", BaseUrl, "String"));
                campos.Add(new Campo("habilitado", (Habilitado== true ? 1 : 0), "Integer"));
                campos.Add(new Campo("porta_liberada_no_firewall", PortaLiberadaNoFirewall, "Integer"));
                campos.Add(new Campo("possui_erro", PossuiErro, "Integer"));
                campos.Add(new Campo("mensagem_erro", MensagemErro, "String"));
                campos.Add(new Campo("log_servidor_habilitado", LogServidorHabilitado, "Integer"));
                campos.Add(new Campo("log_servidor_dias", LogServidorDias, "Integer"));
                if (dataHoraUltimoPing != null)
                {
                    campos.Add(new Campo("data_hora_ultimo_ping", dataHoraUltimoPing, "DateTime"));
                }

                campos.Add(new Campo("PASTACONT", PastaCONT, "String"));
                campos.Add(new Campo("PASTAPEND", PastaPEND, "String"));
                campos.Add(new Campo("PROCESSARCONTPEND", ProcessarCONTPEND, "Integer"));

                // The row is matched by the current Id, and the save counts as successful when
                // Salvar reports more than zero.
                return (Salvar(this, $"id = {Id}") > 0);
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// An enum value not handled below yields an empty string.
        /// </summary>
        public string RetornarConfiguracao(tipoParametroConfiguracao tipoParametro)
        {
            try
            {
                string retorno = "";
                switch (tipoParametro)
                {
                    case tipoParametroConfiguracao.PASTACONT:
                        retorno = RetornarConfiguracao_PASTACONT();
                        break;
                    case tipoParametroConfiguracao.PASTAPEND:
                        retorno = RetornarConfiguracao_PASTAPEND();
                        break;
                    case tipoParametroConfiguracao.PROCESSARCONTPEND:
                        retorno = RetornarConfiguracao_PROCESSARCONTPEND().ToString();
                        break;
                    default:
                        break;
                }
                return retorno;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// When PastaPEND is empty, it is read from key PASTAPEND in section CYDERO with an empty
        /// default, and the whole record is saved. If the INI also lacks the key, the property
        /// stays empty and every later call reads and saves again.
        /// </summary>
        private string RetornarConfiguracao_PASTAPEND()
        {
            try
            {
                if (string.IsNullOrEmpty(this.PastaPEND))
                {
                    this.PastaPEND = INIFile.Read("PASTAPEND", "CYDERO", "");
                    this.Gravar();
                }
                return this.PastaPEND;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same lazy fill as for PASTAPEND, using key PASTACONT. The save also writes the current
        /// PastaPEND, so during construction that value must already be loaded.
        /// </summary>
        private string RetornarConfiguracao_PASTACONT()
        {
            try
            {
                if (string.IsNullOrEmpty(this.PastaCONT))
                {
                    this.PastaCONT = INIFile.Read("PASTACONT", "CYDERO", "");
                    this.Gravar();
                }
                return this.PastaCONT;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the value loaded or corrected in the constructor, with no INI fallback.
        /// </summary>
        private int RetornarConfiguracao_PROCESSARCONTPEND()
        {
            try
            {
                return this.ProcessarCONTPEND;
            }
            catch (Exception)
            {
                throw;
            }
        }

    }

}
