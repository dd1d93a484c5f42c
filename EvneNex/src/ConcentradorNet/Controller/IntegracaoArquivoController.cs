/*
 * Tracks files exchanged between local folders and a remote side, using the tables
 * integracao_arquivos (integration types with extensions), integracao_arquivos_diretorios (folders
 * per branch and direction) and integracao_arquivos_itens (one row per file). On the sending side,
 * AdicionarArquivosTransmissaoparaApi scans Transmissao folders, reads and hashes each matching
 * file, registers it and returns those registered. MoverArquivosTransmissaoServidor then moves
 * files marked "ok" into an Enviados subfolder and writes the final status back through
 * AtualizaStatusArquivos. On the receiving side, SalvaArquivosnoServidor registers incoming items
 * and writes their bytes into the Recepcao folders. Throughout, each item's Erro field carries its
 * state: empty, then "salvo" once registered, then "ok" or an error message.
 */
using MideZo.Models.ConcentradorNet;
using EvneNex.ConcentradorNet.Interface;
using EvneNex.Controller;
using EvneNex.DB;
using EvneNex.Interface;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using static EvneNex.Data.Map;

namespace EvneNex.ConcentradorNet.Controller
{
    public class IntegracaoArquivoController : IIntegracaoArquivoController
    {
        /// <summary>
        /// Shared by Salvar and SalvarItem, which both build a field list on it before saving, so
        /// it holds state between calls on the same instance.
        /// </summary>
        private readonly IMapController _mapController;
        private readonly IDBHelperController _helperController;
        private readonly IDalController _dalController;
        private readonly IFuncoesMonitorController _funcoesController;

        /// <summary>
        /// All four dependencies come from ServiceInjector, so it must have them registered before
        /// any instance is created.
        /// </summary>
        public IntegracaoArquivoController()
        {
            _mapController = ServiceInjector.RecuperaServico<IMapController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _funcoesController = ServiceInjector.RecuperaServico<IFuncoesMonitorController>();
        }

        /// <summary>
        /// Doubles backslashes and single quotes so a value can sit inside a single-quoted SQL
        /// literal built by string interpolation; null becomes an empty string. Example: O'k\x
        /// becomes O''k\\x.
        /// </summary>
        private static string EscapaTexto(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        public IList<MIntegracaoArquivo> RecuperaListaIntegracaoArquivos(string criterioQuery)
        {
            // Blocks on the asynchronous DAL call through Result and returns the rows of
            // integracao_arquivos matching the given criterion.
            return _dalController.RecuperaListaAsync<MIntegracaoArquivo>("integracao_arquivos", criterioQuery).Result;
        }

        /// <summary>
        /// Returns only folders whose integration is active for the given branch, ordered by
        /// integration id; on any exception it logs and returns null. The loop swaps each stored
        /// placeholder character back to a backslash.
        /// </summary>
        public IList<MIntegracaoArquivoDiretorio> RecuperaListaIntegracaoDiretorios(int filial)
        {
            IList<MIntegracaoArquivoDiretorio> listaDiretorios = null;

            try
            {
                StringBuilder sCriterio = new StringBuilder("select b.* from integracao_arquivos a ");
                sCriterio.Append("inner join integracao_arquivos_diretorios b on a.id = b.id_integracao_arquivos ");
                sCriterio.Append($"where a.ativo = 1 and b.filial = {filial} ");
                sCriterio.Append("order by b.id_integracao_arquivos ");

                FiltrosController oFiltros = new FiltrosController();
                oFiltros.SelectQuery(sCriterio.ToString());
                listaDiretorios = _dalController.RecuperaListaAsync<MIntegracaoArquivoDiretorio>(oFiltros).Result;

                if (listaDiretorios != null)
                {
                    foreach (var item in listaDiretorios)
                    {
                        //Deve-se ajustar o formato que o diretório é gravado no bd, a barra, dentro do sql não consegue gravar, no C# funciona normalmente.
                        item.Diretorio = item.Diretorio.Replace("ø", "\\");
                    }
                }
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return listaDiretorios;
        }

        public IList<MIntegracaoArquivoItem> RecuperaListaIntegracaoArquivosItens(string criterioQuery)
        {
            return _dalController.RecuperaListaAsync<MIntegracaoArquivoItem>("integracao_arquivos_itens", criterioQuery).Result;
        }

        /// <summary>
        /// Registers the fields on the shared map with Id as the auto-increment key, saves, and
        /// copies LastId back into the model. On failure the error is logged and the model is
        /// returned with its Id unchanged.
        /// </summary>
        public MIntegracaoArquivo Salvar(MIntegracaoArquivo modelo)
        {
            try
            {
                _mapController.Add("Id", modelo.Id, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
                _mapController.Add("Descricao", modelo.Descricao, TipoDadoX.auto_);
                _mapController.Add("Extensao", modelo.Extensao, TipoDadoX.auto_);
                _mapController.Add("Ativo", modelo.Ativo, TipoDadoX.auto_);

                modelo.Id = (int)_mapController.Salvar("integracao_arquivos", "Cadastro integração Arquivos", $"Descrição: {modelo.Descricao}").LastId;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return modelo;
        }

        /// <summary>
        /// Deletion is allowed only when no row in integracao_arquivos_itens still points at this
        /// integration.
        /// </summary>
        public bool ValidaExclusao(int id)
        {
            return (_helperController.RecuperaQuantidadeRegistroTabela("integracao_arquivos_itens", $"id_integracao_arquivos = {id}") == 0);
        }

        /// <summary>
        /// Returns false if the delete reports failure or throws; the exception is logged rather
        /// than propagated.
        /// </summary>
        public bool Excluir(long id)
        {
            bool bRetorno = false;

            try
            {
                var criterio = $"delete from integracao_arquivos where id = {id}";

                bRetorno = _helperController.ExecutaInstrucaoSQL(criterio.ToString()).ExecutadocomExito;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return bRetorno;
        }

        /// <summary>
        /// Works in two phases on one connection. Every item whose Erro is not "ok" gets its own
        /// update that stores its message and sets status 0. All "ok" items, compared without
        /// regard to case, are set to status 1 in a single IN statement. Both phases match rows by
        /// hash and by the given directory type. It returns true even when an exception was caught
        /// and logged.
        /// </summary>
        public bool AtualizaStatusArquivos(IList<MIntegracaoArquivoItem> lista, EnumTipoDiretorio tipoDiretorio)
        {
            try
            {
                using (IDbConnection conexao = _helperController.ConexaoBD(BancoConexao.velrivel))
                {
                    var sHashFalhas = lista.Where(p => !string.Equals(p.Erro, "ok", StringComparison.OrdinalIgnoreCase));

                    foreach (var objHash in sHashFalhas)
                    {
                        _helperController.ExecutaInstrucaoSQL($"update integracao_arquivos_itens set erro = '{EscapaTexto(objHash.Erro)}',status = 0 where hasharquivo = '{EscapaTexto(objHash.HashArquivo)}' and tipodiretorio = {(int)tipoDiretorio}", conexao);
                    }

                    // Joins the escaped hashes with ',' so the surrounding quotes in the query
                    // complete the list. Example: hashes A and B give in('A','B').
                    var sHashOk = string.Join("','", 
                        lista
                            .Where(p => string.Equals(p.Erro, "ok", StringComparison.OrdinalIgnoreCase))
                            .Select(p => EscapaTexto(p.HashArquivo))
                            .ToList());

                    // With no "ok" items the joined string is empty, and the statement is skipped
                    // rather than run with in('').
                    if (!string.IsNullOrWhiteSpace(sHashOk))
                        _helperController.ExecutaInstrucaoSQL($"update integracao_arquivos_itens set erro = 'ok',status = 1 where hasharquivo in('{sHashOk}') and tipodiretorio = {(int)tipoDiretorio}", conexao);
                }
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }
            return true;
        }

        /// <summary>
        /// Looks up an existing item by hash, directory type and branch, and returns its id. It
        /// returns 0 when there is no match. SalvarItem passes this value as the key field.
        /// </summary>
        private long RecuperaId(MIntegracaoArquivoItem modelo)
        {
            long lRetorno = 0;

            using (FiltrosController oFilter = new FiltrosController())
            {
                oFilter.SelectCampos("id");
                oFilter.Tabela("integracao_arquivos_itens");
                oFilter.Where($"hasharquivo = '{EscapaTexto(modelo.HashArquivo)}' and tipodiretorio = {(int)modelo.TipoDiretorio} and filial = {modelo.Filial}");

                var objItem = _dalController.RecuperaObjeto<MIntegracaoArquivoItem>(oFilter);

                if (objItem != null)
                {
                    lRetorno = objItem.Id;
                }
            }

            return lRetorno;
        }

        public bool SalvarItem(MIntegracaoArquivoItem modelo, IDbConnection conexao)
        {
            bool bRetorno = false;

            try
            {
                long id = RecuperaId(modelo);

                // Clears the shared map first so that fields added by an earlier Salvar or
                // SalvarItem call do not carry into this save.
                _mapController.Clear();
                _mapController.Add("Id", id, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
                _mapController.Add("Filial", modelo.Filial);
                _mapController.Add("Id_Integracao_Arquivos", modelo.Id_Integracao_Arquivos);
                _mapController.Add("NomeArquivo", modelo.NomeArquivo, TipoDadoX.auto_);
                _mapController.Add("TipoDiretorio", (int)modelo.TipoDiretorio, TipoDadoX.auto_);
                _mapController.Add("HashArquivo", modelo.HashArquivo, TipoDadoX.auto_);
                // The log timestamp is taken at save time, not from the file.
                _mapController.Add("datahoralog", DateTime.Now, TipoDadoX.datetime_);
                _mapController.Add("Erro", modelo.Erro, TipoDadoX.auto_);

                // Saves on the caller's connection with no description or log text, and reports
                // only whether the save succeeded; exceptions are logged and yield false.
                bRetorno = _mapController.Salvar("integracao_arquivos_itens", null, null, conexao).ExecutadocomExito;
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return bRetorno;
        }

        /// <summary>
        /// Builds an identifier from the first 20 characters of the file's SHA-256 string plus its
        /// creation time of day with ':' and '.' removed. Example: creation at 14:05:09.1234567
        /// adds 1405091234567. A missing file gives "", and a hash shorter than 20 characters
        /// contributes nothing.
        /// </summary>
        private string RecuperaHash(string fileName)
        {
            FileInfo _fileInfo = new FileInfo(fileName);
            if (!_fileInfo.Exists)
                return "";

            var bHash = _helperController.RecuperaHashSHA256Arquivo(fileName);
            //20 digitos de hash + hora minuto segundo do arquivo...

            StringBuilder sHash = new StringBuilder();

            if (bHash.Length >= 20)
                sHash.Append(bHash.Substring(0, 20));

            sHash.Append(_fileInfo.CreationTime.TimeOfDay.ToString().Replace(":", "").Replace(".", ""));

            return sHash.ToString();
        }

        /// <summary>
        /// Collects files from the active Transmissao folders of one integration and branch,
        /// registers each as an item and returns only those whose registration succeeded. Items
        /// keep their full path and file bytes for the later upload and move.
        /// </summary>
        public IList<MIntegracaoArquivoItem> AdicionarArquivosTransmissaoparaApi(int filial, int idIntegracao)
        {
            List<MIntegracaoArquivoItem> listaArquivos = new List<MIntegracaoArquivoItem>();
            try
            {
                //Recupero os diretorios que devem ser enviados...
                StringBuilder sCriterio = new StringBuilder("select a.extensao,b.* from integracao_arquivos a ");
                sCriterio.Append("inner join integracao_arquivos_diretorios b on a.id = b.id_integracao_arquivos ");
                sCriterio.Append($"where a.ativo = 1 and b.filial = {filial} and b.tipodiretorio = {(int)EnumTipoDiretorio.Transmissao} and a.id = {idIntegracao}");

                IList<MIntegracaoArquivoDiretorio> listaDiretorios = null;
                using (FiltrosController oFiltros = new FiltrosController())
                {
                    oFiltros.SelectQuery(sCriterio.ToString());
                    listaDiretorios = _dalController.RecuperaListaAsync<MIntegracaoArquivoDiretorio>(oFiltros).Result;
                }

                // A null folder list ends the method early with an empty list.
                if (listaDiretorios == null)
                    return listaArquivos;

                foreach (var diretorio in listaDiretorios)
                {
                    //Deve-se ajustar o formato que o diretório é gravado no bd, a barra, dentro do sql não consegue gravar, no C# funciona normalmente.
                    diretorio.Diretorio = diretorio.Diretorio.Replace("ø", "\\");

                    // Folders that do not exist on disk are skipped silently.
                    DirectoryInfo _directoryInfo = new DirectoryInfo(diretorio.Diretorio);
                    if (!_directoryInfo.Exists)
                        continue;

                    // The configured extensions are trimmed, stripped of dots and split on ';'.
                    // Example: "xml;.txt" gives xml and txt.
                    var listaExtensao = diretorio.Extensao.Trim().Replace(".", "").Split(';');

                    for (int i = 0; i < listaExtensao.Count(); i++)
                    {
                        // Matching is a case-insensitive substring test on the file's extension,
                        // and the folder is listed again for each entry. A file that matches two
                        // entries is therefore added once per entry.
                        FileInfo[] lista = _directoryInfo.GetFiles().Where(f => f.Extension.ToLower().Contains(listaExtensao[i].ToLower())).ToArray();

                        if (lista == null || lista.Count() == 0)
                            continue;

                        foreach (var file in lista)
                        {
                            // New items start with Id 0, empty Erro and Status false, and are
                            // typed as Recepcao even though they come from a Transmissao folder.
                            MIntegracaoArquivoItem arquivoItem = new MIntegracaoArquivoItem()
                            {
                                Id = 0,
                                Filial = filial,
                                Id_Integracao_Arquivos = diretorio.Id_Integracao_Arquivos,
                                NomeArquivo = file.FullName,
                                TipoDiretorio = EnumTipoDiretorio.Recepcao,
                                HashArquivo = RecuperaHash(file.FullName),
                                Erro = "",
                                Arquivo = File.ReadAllBytes(file.FullName),
                                Status = false
                            };

                            listaArquivos.Add(arquivoItem);
                        }
                    }
                }

                //Caso exista arquivos, definido para deletar da pasta..
                if (listaArquivos.Count != 0)
                {
                    //Salvar a lista de arquivos dentro da lista Para acompanhamento...
                    using (IDbConnection conexao = _helperController.ConexaoBD(BancoConexao.velrivel))
                    {
                        // Each item is saved with only its file name, then given its full path
                        // back. The move step later opens the file by that full path.
                        foreach (var item in listaArquivos)
                        {
                            //Tratrar o Nome do Arquivo...
                            FileInfo _file = new FileInfo(item.NomeArquivo);
                            item.NomeArquivo = _file.Name;

                            //Salva os arquivos na Lista...
                            //O status sera marcado como Ok com base no JSon retornado pela API
                            if (SalvarItem(item, conexao))
                                item.Erro = "salvo";

                            item.NomeArquivo = _file.FullName;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }


            // Only items marked "salvo" are returned. If an exception stops the loop, the items
            // saved before it are still returned.
            return listaArquivos.Where(p => string.Equals(p.Erro, "salvo", StringComparison.OrdinalIgnoreCase)).ToList();
        }

        /// <summary>
        /// Registers incoming items, then writes the bytes of each successfully registered item
        /// into the Recepcao folders of the first item's integration. It returns null for empty
        /// input or when the folder query yields null, and otherwise returns the same list with
        /// Erro updated.
        /// </summary>
        public IList<MIntegracaoArquivoItem> SalvaArquivosnoServidor(int filial, IList<MIntegracaoArquivoItem> listaItens)
        {
            if (listaItens == null || listaItens.Count == 0)
                return null;

            try
            {
                using (IDbConnection conexao = _helperController.ConexaoBD(BancoConexao.velrivel))
                {
                    foreach (var item in listaItens)
                    {
                        //Tratrar o Nome do Arquivo...
                        var file = new FileInfo(item.NomeArquivo);
                        item.NomeArquivo = file.Name;

                        //Salva os arquivos na Lista...
                        if (SalvarItem(item, conexao))
                            item.Erro = "salvo";

                        item.NomeArquivo = file.FullName;
                    }
                }

                // The integration id of the first item is used for the whole batch.
                int id_Integracao_Arquivo = listaItens.FirstOrDefault().Id_Integracao_Arquivos;

                //Recupero o diretorio de entrada para salvar o arquivo...
                StringBuilder sCriterio = new StringBuilder("select b.* from integracao_arquivos a ");
                sCriterio.Append("inner join integracao_arquivos_diretorios b on a.id = b.id_integracao_arquivos ");
                // Unlike the sending side, this query does not filter on the integration being
                // active.
                sCriterio.Append($"where b.filial = {filial} and b.tipodiretorio = {(int)EnumTipoDiretorio.Recepcao} and a.id = {id_Integracao_Arquivo}");

                IList<MIntegracaoArquivoDiretorio> listaDiretorios = null;
                using (FiltrosController oFiltros = new FiltrosController())
                {
                    oFiltros.SelectQuery(sCriterio.ToString());
                    listaDiretorios = _dalController.RecuperaListaAsync<MIntegracaoArquivoDiretorio>(oFiltros).Result;
                }

                if (listaDiretorios == null)
                    return null;

                // The "salvo" filter below runs again for each folder. Once an item is marked "ok"
                // in one folder it is left out of later folders, so later folders only receive
                // items that failed earlier.
                foreach (var diretorio in listaDiretorios)
                {
                    //Deve-se ajustar o formato que o diretório é gravado no bd, a barra, dentro do sql não consegue gravar, no C# funciona normalmente.
                    diretorio.Diretorio = diretorio.Diretorio.Replace("ø", "\\");

                    //Salva os arquivos dentro do diretorio de destino...
                    if (!Directory.Exists(diretorio.Diretorio))
                        continue;

                    //Salva somente os que não tiveram erro...
                    foreach (var item in listaItens.Where(p => string.Equals(p.Erro, "salvo", StringComparison.OrdinalIgnoreCase)))
                    {
                        try
                        {
                            FileInfo file = new FileInfo(item.NomeArquivo);

                            // The destination keeps the original file name inside the Recepcao
                            // folder.
                            var sArquivo = Path.Combine(diretorio.Diretorio, file.Name);

                            // A blank return from ByteArrayparaArquivo counts as success. Any
                            // other return leaves the item at "salvo".
                            if (string.IsNullOrWhiteSpace(_funcoesController.ByteArrayparaArquivo(sArquivo, item.Arquivo)))
                                item.Erro = "ok";
                        }
                        catch (Exception ex)
                        {
                            // A write failure stores the innermost available message on that item
                            // only, and the loop continues with the next one.
                            item.Erro = (ex.InnerException ?? ex).Message;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }

            return listaItens;
        }

        /// <summary>
        /// Moves each "ok" item's file into an Enviados folder beside it, then records the statuses
        /// as Recepcao. It returns true in every path, including empty input and logged exceptions.
        /// </summary>
        public bool MoverArquivosTransmissaoServidor(IList<MIntegracaoArquivoItem> listaItens)
        {
            try
            {
                if (listaItens == null || listaItens.Count() == 0)
                    return true;

                //Foreach para mover dentro da pasta de transmissão os arquivos transmitidos com sucesso...
                foreach (var item in listaItens.Where(p => string.Equals(p.Erro, "ok", StringComparison.OrdinalIgnoreCase)))
                {
                    // If a move fails, the item's Erro is replaced by a message.
                    // AtualizaStatusArquivos then stores that item with status 0 instead of 1.
                    try
                    {
                        System.IO.FileInfo oArquivo = new System.IO.FileInfo(item.NomeArquivo);

                        // Enviados is created next to the file's own folder, so every source
                        // folder gets its own Enviados subfolder.
                        string sPastaEnviados = Path.Combine(oArquivo.DirectoryName, "Enviados");

                        if (!Directory.Exists(sPastaEnviados))
                        {
                            System.IO.Directory.CreateDirectory(sPastaEnviados);
                        }

                        // A file that is no longer on disk is skipped without changing its Erro,
                        // so it is still recorded as "ok".
                        if (oArquivo.Exists)
                        {
                            // An earlier copy with the same name is deleted first, because
                            // FileInfo.MoveTo throws when the destination already exists.
                            if (System.IO.File.Exists(Path.Combine(sPastaEnviados, oArquivo.Name)))
                                System.IO.File.Delete(Path.Combine(sPastaEnviados, oArquivo.Name));

                            oArquivo.MoveTo(Path.Combine(sPastaEnviados, oArquivo.Name));
                        }
                    }
                    catch (Exception ex)
                    {
                        //Deu erro, mas eu sei que os arquivos salvos foram enviados, portanto eu não posso retornar erro
                        item.Erro = $"{"Rotina: MoverArquivosTransmissaoServidor(): "}-{(ex.InnerException ?? ex).Message}-{"LinearMonitor"}";

                    }
                }

                //Atualiza os Status dentro do Banco dos arquivos enviados para API...
                AtualizaStatusArquivos(listaItens, EnumTipoDiretorio.Recepcao);
            }
            catch (Exception ex)
            {
                _helperController.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            }
            return true;
        }
    }
}
