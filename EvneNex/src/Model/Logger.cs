/*
 * Gathers the log lines of one routine into a block and appends that block in one piece to a daily
 * log file. The titled constructor starts sequential mode. In that mode each line is added in
 * memory and the whole block so far is rewritten to a temporary file, so an interrupted run leaves
 * its text behind. The next logger of the same type appends such leftover files to the log and
 * deletes them. GravarArquivo or Dispose closes the block; after that, the instance takes no more
 * block lines. The parameterless constructor skips all of this and sends each line straight to
 * Util.CriarLog.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace EvneNex.Model
{
    public class Logger :IDisposable
    {
        private readonly string _tituloRotina;
        private readonly string _fileLogs;
        /// <summary>
        /// Text of the current block. It starts as null and is reset to empty between recovered
        /// files.
        /// </summary>
        private string _textoGravado;
        private List<string> _ordemExecucao = new List<string>();
        /// <summary>
        /// Set once a normal write has appended the block to the log; later block lines are
        /// refused.
        /// </summary>
        private bool _gravado;
        private readonly string _metodoPrincipal = "";
        private readonly string _classePrincipal = "";
        /// <summary>
        /// True only after the parameterless constructor. In that mode no block, header or
        /// temporary file is used.
        /// </summary>
        private readonly bool _naoSequencial;
        private readonly TipoLog _tipoLog;
        /// <summary>
        /// Initial day folder under the base from clsGeralBM, used by the constructor for the Temp
        /// folder and the temporary file path. ResolverPathLog later replaces it with a path under
        /// Util.BuscarCaminhoLogsBase and the current date.
        /// </summary>
        private string _pathLogs = clsGeralBM.RetornaDiretorioBase()+ "Logs\\"+ DateTime.Now.Year.ToString("0000") + "\\" + DateTime.Now.Month.ToString("00") + "\\" + DateTime.Now.Day.ToString("00");
        private string _tempArq = "";
        /// <summary>
        /// Names of the temporary files owned by sequential loggers in this process that are still
        /// open. The set is shared by all instances and locked on itself. Recovery skips these
        /// names, so it does not pick up a file another instance is still writing. Names compare
        /// case-insensitively.
        /// </summary>
        private static readonly HashSet<string> _tempAtivos = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public Logger(TipoLog tipoLog = TipoLog.WSlinear)
        {
            _tipoLog = tipoLog;
            _naoSequencial = true;
        }

        public Logger(string tituloRotina, TipoLog tipoLog = TipoLog.WSlinear)
        {
            _tipoLog = tipoLog;

            if (!System.IO.Directory.Exists(_pathLogs + "\\Temp"))
            {
                System.IO.Directory.CreateDirectory(_pathLogs + "\\Temp");
            }

            try
            {
                // Frame 1 is the code that created the logger. Its method and class names label
                // the header and footer lines and the lines sent to the general log. If the lookup
                // fails, "Indefinido" fills whichever name is still empty.
                this._metodoPrincipal = new System.Diagnostics.StackTrace().GetFrame(1).GetMethod().Name;
                this._classePrincipal = new System.Diagnostics.StackTrace().GetFrame(1).GetMethod().DeclaringType.Name;
            }
            catch (Exception)
            {
                if (this._metodoPrincipal == "")
                {
                    this._metodoPrincipal = "Indefinido";
                }

                if (this._classePrincipal == "")
                {
                    this._classePrincipal = "Indefinido";
                }

            }
            
            _tituloRotina = tituloRotina;
            // The log file name joins the log type and the construction day, in the pattern
            // \<type>dd-MM-yyyy.log.
            _fileLogs = "\\" + $"{tipoLog}" + DateTime.Now.ToString("dd-MM-yyyy") + ".log";
            // The temporary file path is fixed here from the initial day folder, the log type and
            // a time stamp in the ddMyhms format.
            _tempArq = $"{_pathLogs}\\Temp\\" + tipoLog + DateTime.Now.ToString("ddMyhms") + ".tmp";
            // Registering the name before recovery stops CarregarArqTemporarios from treating this
            // instance's own file as a leftover.
            lock (_tempAtivos) _tempAtivos.Add(Path.GetFileName(_tempArq));
            // Leftovers are flushed before this block's header is written, so they reach the log
            // ahead of it.
            CarregarArqTemporarios();

            var texto = "\n" + Util.Repete(' ', 10) + "\t----------------" + " " +
                DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " - >>> Iniciando " +
                " (" + _tituloRotina + ")" + " " + "<" + this._classePrincipal + " " + this._metodoPrincipal + ">" +
                "<<<---------------------\n";

            GravarTexto(texto);
        }

        public void CriarLog(String texto, Boolean TrataErro = false, Boolean Rejeicao = false, Boolean LogSG = false, Boolean inLogInterno = true)
        {
            try
            {
                // inLogInterno false: the line goes straight to the general log, not into the block.
                if (this._naoSequencial || !inLogInterno)
                {
                    // The names passed are the ones captured by the titled constructor. After the
                    // parameterless constructor they are empty strings.
                    Util.CriarLog(texto, this._classePrincipal, this._metodoPrincipal, false, TrataErro, Rejeicao, LogSG, _tipoLog);
                    return;
                }

                if (_gravado)
                {
                    // The outer catch below swallows this throw. Once the block has been written,
                    // later lines are dropped without any error reaching the caller.
                    throw new Exception("Arquivo já gravado, instancie um novo objeto para gravar outro bloco");
                }

                String metodoOrigem = "";
                String classeOrigem = "";
                Boolean logArquivo = false;

                try
                {
                    try
                    {
                        // Frame 1 here is the direct caller of CriarLog, not the code that created
                        // the logger.
                        metodoOrigem = new System.Diagnostics.StackTrace().GetFrame(1).GetMethod().Name;
                        classeOrigem = new System.Diagnostics.StackTrace().GetFrame(1).GetMethod().DeclaringType.Name;
                    }
                    catch
                    {
                        if (metodoOrigem == "") metodoOrigem = "Indefinido";
                        if (classeOrigem == "") classeOrigem = "Indefinido";
                    }

                    int tam = 5;
                    String msg = "";

                    // An empty string writes nothing and leaves the block unchanged.
                    if (texto != "")
                    {
                        if (classeOrigem != "" && metodoOrigem != "")
                        {
                            // Each line starts with five '>' characters and the timestamp, then
                            // the caller's class and method, as in ">>>>> <timestamp> \t< <class>
                            // <method> - text >".
                            texto = Util.Repete('>', tam) + " " +
                       DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                       Util.Repete(' ', 1) + "\t<" +
                       " " +
                       classeOrigem + " " +
                       metodoOrigem + " - " +
                       texto +
                       " >";
                        }
                        else if (classeOrigem != "" && metodoOrigem == "")
                        {
                            texto = Util.Repete('>', tam) + " " +
                       DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                       Util.Repete(' ', 1) + "\t<" +
                       " " +
                       classeOrigem + " - " +
                       texto +
                       " >";
                        }
                        else if (classeOrigem == "" && metodoOrigem == "")
                        {
                            texto = Util.Repete('>', tam) + " " +
                       DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                       Util.Repete(' ', 1) + "\t<" +
                       " " +
                       metodoOrigem + " - " +
                       texto +
                       " >";
                        }
                        else
                        {
                            texto = Util.Repete('>', tam) + " " +
                       DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                       Util.Repete(' ', 1) + "\t<" +
                       " " +
                       texto +
                       " >";
                        }



                        if (Rejeicao)
                        {
                            // A rejection keeps the formatted line and then repeats it inside a
                            // REJEICAO banner below it.
                            msg = texto;
                            texto = texto + "\n" +
                      Util.Repete(' ', 24) + "\t----------------------" + " " + "- " +
                     "*** REJEICAO ***" + "-" +
                      "---------------------------\n";
                            texto = texto + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                            Util.Repete(' ', 1) +
                            "\t" +
                            Util.Repete(' ', 1) +
                            msg +
                           "\n";

                            texto = texto + Util.Repete(' ', 24) + "\t---------------------------------------------------------------\n";
                        }
                        if (TrataErro)
                        {
                            // An error replaces the text with an ERRO banner that wraps everything
                            // built so far. When Rejeicao is also set, the whole rejection section
                            // ends up inside the error banner.
                            msg = texto;
                            texto = "\n" +
                      Util.Repete(' ', 24) + "\t-----------------------" +
                     "***  ERRO ***" +
                      "---------------------------\n";
                            texto = texto + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") +
                            Util.Repete(' ', 1) +
                            "\t" +
                            Util.Repete(' ', 1) +
                            msg +
                           "\n";

                            texto = texto + Util.Repete(' ', 24) + "\t---------------------------------------------------------------\n";

                        }
                        // GravarTexto also rewrites the temporary file, so the line survives a
                        // crash that happens before the block is written.
                        GravarTexto(texto);
                        logArquivo = true;
                    }
                }
                catch (Exception)
                {
                    // Only a line that never reached the block falls back to the general log.
                    if (!logArquivo)
                    {
                        try
                        {
                            Util.CriarLog(texto, this._classePrincipal, this._metodoPrincipal, false, TrataErro, Rejeicao, LogSG, _tipoLog);
                        }
                        catch (Exception)
                        {
                        }
                    }
                    return;
                }
            }
            catch (Exception)
            {


            }

        }

        public void GravarArquivo(bool fromTmp = false)
        {
            try
            {
                // The folder is recomputed from Util.BuscarCaminhoLogsBase and the current date,
                // while _fileLogs keeps the construction date. A block closed after midnight
                // therefore goes to the new day's folder under the old day's file name.
                ResolverPathLog();

                // In non-sequential mode there is nothing to flush.
                if (!this._naoSequencial)
                {
                    var dirTemp = _pathLogs + "\\Temp";
                    var texto = "\n" + Util.Repete(' ', 10) + "\t----------------" + " " +
                        DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " - >>> " + this._classePrincipal + " " + this._metodoPrincipal + " : " + "Finalizado " +
                        " (" + _tituloRotina + ")" + " " + "<<<---------------------\n";

                    // The footer is added to the block before the append, and it is also written
                    // to the temporary file.
                    GravarTexto(texto);

                    if (!System.IO.Directory.Exists(_pathLogs))
                    {
                        System.IO.Directory.CreateDirectory(_pathLogs);
                    }

                    if (!System.IO.File.Exists(_pathLogs + _fileLogs))
                    {
                        System.IO.File.CreateText(_pathLogs + _fileLogs).Close();
                    }

                    // The writer opens in append mode, so the whole block lands after any earlier
                    // blocks in the day's file.
                    using (System.IO.StreamWriter tw =
                        new System.IO.StreamWriter(
                            _pathLogs + _fileLogs, true))
                        tw.WriteLine(_textoGravado);

                    // fromTmp is true only while a recovered file is flushed. The instance then
                    // stays open for its own block and keeps its name registered.
                    if (!fromTmp)
                    {
                        this._gravado = true;
                        lock (_tempAtivos) _tempAtivos.Remove(Path.GetFileName(_tempArq));
                    }

                    // Deletes this instance's own temporary file. During recovery that file holds
                    // the recovered text that the footer write has just rewritten.
                    if (System.IO.File.Exists(_tempArq))
                    {
                        System.IO.File.Delete(_tempArq);
                    }

                    // The Temp folder is removed once it holds no files.
                    if (System.IO.Directory.Exists(dirTemp) && System.IO.Directory.GetFiles(dirTemp).Length == 0)
                        System.IO.Directory.Delete(dirTemp);
                }

            }
            catch (Exception)
            {

            }
        }

        private void ResolverPathLog()
        {
            var pathLog = Util.BuscarCaminhoLogsBase();
            this._pathLogs =
            pathLog + "Logs\\" + DateTime.Now.Year.ToString("0000") + "\\" +
            DateTime.Now.Month.ToString("00") + "\\" +
            DateTime.Now.Day.ToString("00");
        }

        public void Dispose()
        {
            // Disposing a sequential logger that has not been written closes and appends its
            // block, so a using statement is enough to save it. The removal below also covers
            // blocks that were already written.
            if (!this._naoSequencial && !_gravado)
            {
                this.GravarArquivo(false);
            }
            lock (_tempAtivos) _tempAtivos.Remove(Path.GetFileName(_tempArq));
        }

        private void GravarTexto(string texto)
        {
            try
            {
                // A null block also passes this test, so the first piece written by the
                // constructor gets a leading line break.
                if (_textoGravado != "")
                {
                    _textoGravado += "\n";
                }

                _textoGravado += texto;
                ResolverPathLog();
                var dirTemp = _pathLogs + "\\Temp";

                if (!System.IO.Directory.Exists(dirTemp))
                {
                    System.IO.Directory.CreateDirectory(dirTemp);
                }

                // The whole accumulated block is rewritten on each call, not appended, so the
                // temporary file always mirrors _textoGravado. I/O errors are ignored, and the
                // text stays in memory.
                System.IO.File.WriteAllText(_tempArq, _textoGravado);
            }
            catch (Exception)
            {


            }

        }

        private void CarregarArqTemporarios()
        {
            try
            {
                ResolverPathLog();
                var dirTemp = _pathLogs + "\\Temp";

                if (System.IO.Directory.Exists(dirTemp))
                {
                    var d = new DirectoryInfo(dirTemp);
                    var Files = d.GetFileSystemInfos();
                    string[] ativos;
                    lock (_tempAtivos) ativos = _tempAtivos.ToArray();
                    // Leftovers are the files whose names contain this log type and are not owned
                    // by an open logger. They are taken oldest first, so they enter the log in
                    // creation order.
                    var filteredFiles =
                        from file in Files
                        where file.Name.Contains(_tipoLog.ToString()) && !ativos.Contains(file.Name, StringComparer.OrdinalIgnoreCase)
                        orderby file.CreationTime
                        select file;

                    if (filteredFiles.Count() > 0)
                    {
                        foreach (System.IO.FileSystemInfo file in filteredFiles)
                        {
                            // Each leftover is loaded as the block text and flushed through
                            // GravarArquivo(true), which adds a footer carrying this instance's
                            // title and caller names. The block is then cleared and the leftover
                            // file deleted.
                            var arqSalvo = System.IO.File.ReadAllText(file.FullName);
                            _textoGravado = arqSalvo;
                            GravarArquivo(true);
                            _textoGravado = "";
                            System.IO.File.Delete(file.FullName);
                        }
                    }
                    else if (Files.Count() == 0)
                        System.IO.Directory.Delete(dirTemp, true);
                }
            }
            catch (Exception)
            {


            }
        }

    }

}
