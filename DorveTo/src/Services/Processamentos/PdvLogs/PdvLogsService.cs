/*
 * Collects log zip files for one processing request, bundles them into a single archive, emails it
 * to the request's recipient and records the result on the request row. AdicionarLogsWS loads the
 * row by numeric id and splits its pdv_logs_procs field on ';'. SelecionarArquivo then acts only
 * on entries equal to "15". For that entry the steps run in this order: copy the day's zip files
 * into a folder for the request, move the request's own zip into it, zip the folder and email it.
 * The path fields are instance state set by PreencherVariaiveis, and every step reads them, so
 * each call for a new request overwrites them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Threading;
using DorveTo.Model.Email;
using DorveTo.Model.Processamentos;
using DorveTo.Services.Email;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Services.Processamentos.PdvLogs
{
    public class PdvLogsService
    {
        /// <summary>
        /// These paths are null until PreencherVariaiveis runs. After that they always describe the
        /// last request passed to it.
        /// </summary>
        string baseCaminhoArquivoSalvo;
        string baseCaminhoLogs;
        string nomePastaLogsPDVPadrao;
        string nomePastaLogsPDV;
        string prefixoNomeArqFinal;

        /// <summary>
        /// Returns null when the id is not a whole number or the query fails, and an empty list
        /// when no row matches. The id goes into the query as the parsed number, not as the raw
        /// text.
        /// </summary>
        public static List<DorveTo.Model.Processamentos.RecriarArquivo_Dados> Retornar(string id)
        {
            try
            {
                long idNumerico;
                if (!long.TryParse(id, out idNumerico))
                    return null;

                List<DorveTo.Model.Processamentos.RecriarArquivo_Dados> _Proc = RecriarArquivo_Dados.LocalizarPorQuery("SELECT id, loja, caixa, serie, num_nfce, rv, data, tipoproc, status, situacao, pdv_logs_procs FROM wslinear_processamento wp WHERE id = " + idNumerico);
               
                return _Proc;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Sets status 1 and stores the message as situacao. Every error is logged and swallowed,
        /// including a non-numeric id, so the caller never learns whether the update happened.
        /// </summary>
        public void ConcluirRequisicao(string id, string mensagem)
        {
            try
            {
                long idNumerico;
                if (!long.TryParse(id, out idNumerico))
                    throw new ArgumentException("Id de processamento inválido: " + id, "id");

                using (IDbConnection conexao = DBHelper.ConexaoBD())
                using (IDbCommand command = conexao.CreateCommand())
                {
                    command.CommandText = "update wslinear_processamento set status = 1, situacao = @situacao where id = @id";
                    command.AddParameterWithValue("@situacao", mensagem);
                    command.AddParameterWithValue("@id", idNumerico);
                    command.ExecuteNonQuery();
                }
                
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " ----------- " + ex.StackTrace, "PdvLogsService.cs", "ConcluirRequisicao");
            }

        }

        /// <summary>
        /// Returns false only when the row is missing or something throws here. It still returns
        /// true if SelecionarArquivo fails, because that method handles its own errors.
        /// </summary>
        public bool AdicionarLogsWS(string id)
        {
            try
            {
                List<string> _arquivosUpar = new List<string>();
                List<DorveTo.Model.Processamentos.RecriarArquivo_Dados> _procs = Retornar(id);

                
                if (_procs == null || _procs.Count == 0)
                    return false;

                // "15;3" splits into ["15", "3"]. An empty field still gives one empty entry, so
                // the Count check below always passes. A null field throws and is logged, and the
                // method returns false.
                _arquivosUpar = _procs[0].pdv_logs_procs.Split(';').ToList();

                if (_arquivosUpar.Count > 0)
                    SelecionarArquivo(_arquivosUpar, _procs[0]);


                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " ----------- " + ex.StackTrace, "PdvLogsService.cs", "AdicionarLogsWS");
                return false;
            }

        }

        public void SelecionarArquivo(List<string> arquivos, DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo)
        {

            try
            {
                //preenche as variaveis de caminho com base na data e no id do arquivo
                PreencherVariaiveis(arquivo);

                //concluir requisicao
                ConcluirRequisicao(arquivo.id.ToString(), "Arquivo salvo com sucesso em: " + baseCaminhoArquivoSalvo);

                // The request has already been marked concluded at this point, before any file
                // work. If a later step throws, the catch overwrites situacao with the error. A
                // repeated "15" entry runs the steps again.
                foreach (var item in arquivos)
                {
                    //logs PDV
                    if (item == "15")
                    {
                        //salva arquivos zip que estão em Logs\[ano]\[mes]\[dia]
                        SalvarArquivosZipados(arquivo);

                        //move o arquivo PdvLogs\[id].zip para a pasta do arquivo
                        //Pasta -> PdvLogs\PdvWSLogs\[Data da criacao do processamento - ID DA FILA]\[id_fila.zip]
                        MoverArquivosPDV(arquivo);


                        //zipa a pasta pdvlogs
                        ZiparPastaPdvLogs(arquivo);
                    }

                }
                //deleta arquivos temporários cujo nome começa com BodyPart_
                LimparArquivosTemporarios();
            }
            catch (Exception ex)
            {
                // The stack trace, not the exception message, becomes the situacao stored on the
                // request.
                ConcluirRequisicao(arquivo.id.ToString(), "Erro ao salvar arquivo:" + ex.StackTrace);
                Util.CriarLog("Erro: " + ex.Message + " ----------- " + ex.StackTrace, "PdvLogsService.cs", "SelecionarArquivo");
            }
        }

        /// <summary>
        /// Copia os arquivos ZIP do diretorio Logs\\[ano]\\[mes]\\[dia] para \\PdvLogs\\PdvWSLogs\\NomePasta
        /// </summary>
        /// <param name="arquivo"></param>
        public void SalvarArquivosZipados(DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo)
        {
            // The paths are filled again here so that this method also works when called on its
            // own.
            PreencherVariaiveis(arquivo);

            // Cria a pasta onde será feita a copia dos arquivos
            Directory.CreateDirectory(nomePastaLogsPDV);

            // The target folder was created before this check, so it exists even when there are no
            // source logs. An empty folder is still zipped later.
            try
            {
                // Verifica se a pasta de origem existe, caso não, faça nada
                if (!Directory.Exists(baseCaminhoLogs))
                    return;
                //Busca os arquivos que estão na pasta de origem, caso não tenha nenhum arquivo, faça nada
                var files = Directory.GetFiles(baseCaminhoLogs, "*.zip");
                if (files.Length == 0)
                    return;

                //Copia arquivo por arquivo e substitui a copia caso exista
                foreach (string file in files)
                {
                    string destFile = System.IO.Path.Combine(nomePastaLogsPDV, System.IO.Path.GetFileName(file));

                    // FileShare.ReadWrite lets a file be read while another process still has it
                    // open for writing. FileMode.Create overwrites a copy already in the target
                    // folder.
                    using (FileStream sourceStream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    using (FileStream destinationStream = new FileStream(destFile, FileMode.Create, FileAccess.Write))
                    {
                        sourceStream.CopyTo(destinationStream);
                    }
                }
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// Move o arquivo PdvLogs\\[id].zip para \\PdvLogs\\PdvWSLogs\\NomePasta, caso ele ainda não esteja lá
        /// </summary>
        /// <param name="arquivo"></param>
        public void MoverArquivosPDV(DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo)
        {
            try
            {
                // When the zip is already in the request folder, the source is left alone. When
                // neither file exists, nothing happens.
                string arquivoCaminho = String.Format("{0}\\PdvLogs\\{1}.zip", Util.BuscarCaminhoLogsBase(), arquivo.id);
                string arquivoPDVCaminho = String.Format("{0}\\{1}.zip", nomePastaLogsPDV, arquivo.id);
                if (File.Exists(arquivoPDVCaminho))
                    return;

                if (File.Exists(arquivoCaminho))
                    File.Move(arquivoCaminho, arquivoPDVCaminho);
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// Antes de zipar tenta excluir o arquivo do servidor, caso ele exista, caso ele exista com arquivo em uso, irá dar erro
        /// </summary>
        /// <param name="arquivo"></param>
        public void ZiparPastaPdvLogs(DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo)
        {
            try
            {
                // The archive is placed in PdvLogs beside the PdvWSLogs folder and named after
                // prefixoNomeArqFinal. For example, id 42 gives "…PdvLogs\YYYY-MM-DD-42.zip".
                string arquivoCaminhoZipar = Util.BuscarCaminhoLogsBase() + "PdvLogs\\" + prefixoNomeArqFinal + ".zip";
                Thread.Sleep(200);

                // ZipFile.CreateFromDirectory throws when the target file already exists, which is
                // why an earlier archive is deleted first.
                if (File.Exists(arquivoCaminhoZipar))
                    File.Delete(arquivoCaminhoZipar);

                // includeBaseDirectory is true below, so the archive holds the request folder as
                // its top-level entry instead of loose files. The return value of the email call
                // is ignored.
                string pathDosLogs = Path.GetDirectoryName(arquivoCaminhoZipar);
                if (!Directory.Exists(pathDosLogs))
                    Directory.CreateDirectory(pathDosLogs);

                //A variavel nomePastaLogsPDV = é o nome da pasta que está esperando para ser zipada
                ZipFile.CreateFromDirectory(nomePastaLogsPDV, arquivoCaminhoZipar, CompressionLevel.Optimal, true);

                //Envia o email com o arquivo zipado
                EnviarArquivoLogsEmail(arquivo, arquivoCaminhoZipar);


            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// BuscarCaminhoLogsBase is joined to the rest by plain concatenation, so it must end with
        /// a separator. For a base B, a date of year YYYY, month MM, day DD and id 42, the source
        /// becomes B + "Logs\YYYY\MM\DD". The target folder becomes B +
        /// "PdvLogs\PdvWSLogs\YYYY-MM-DD-42".
        /// </summary>
        public void PreencherVariaiveis(DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo)
        {
            try
            {
                baseCaminhoArquivoSalvo = Util.BuscarCaminhoLogsBase() + "PdvLogs";
                baseCaminhoLogs = Util.BuscarCaminhoLogsBase() + "Logs\\" + arquivo.data.ToString("yyyy") + "\\" + arquivo.data.ToString("MM") + "\\" + arquivo.data.ToString("dd");
                nomePastaLogsPDVPadrao = baseCaminhoArquivoSalvo + "\\PdvWSLogs";
                prefixoNomeArqFinal = String.Format("{0}-{1}", arquivo.data.ToString("yyyy-MM-dd"), arquivo.id);
                nomePastaLogsPDV = nomePastaLogsPDVPadrao + "\\" + prefixoNomeArqFinal;
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// Reads email_destinatario from the request row. An empty value or "0" means no recipient,
        /// and the method returns false without sending. Otherwise it returns the result from
        /// EmailService.
        /// </summary>
        public bool EnviarArquivoLogsEmail(DorveTo.Model.Processamentos.RecriarArquivo_Dados arquivo, string caminhoArquivoZipada)
        {
            try
            {
                EmailModel email = new EmailModel();
                DorveTo.Services.Email.EmailService emailService = new EmailService();
                string destinatario = EvneNex.DB.DBHelper.LerNome("wslinear_processamento",
                        String.Format("id= {0}", arquivo.id),
                        "email_destinatario");


                if (destinatario == "" || destinatario == "0")
                    return false;

                email.Destinario = destinatario;
                email.CaminhoAnexo = caminhoArquivoZipada;
                email.Assunto = "ARQUIVOS PDV/WSLINEAR - CONTOSO";
                email.Body = "Segue em anexo o arquivo " + Path.GetFileName(caminhoArquivoZipada) + ".";
                return emailService.EnviarEmail(email);

            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " ----------- " + ex.StackTrace, "PdvLogsService.cs", "EnviarArquivoLogsEmail");
                return false;
            }
        }

        //casos os arquivos BodyPart não tenham sido removidos, forca a remoção do processamento
        public void LimparArquivosTemporarios()
        {
            // Only files directly under PdvLogs are matched. A file that cannot be deleted is
            // skipped so the rest are still removed. A missing PdvLogs folder throws here, and
            // SelecionarArquivo's catch handles it.
            string[] arquivos = Directory.GetFiles(baseCaminhoArquivoSalvo, "BodyPart_*");
            foreach (var arquivo in arquivos)
            {
                try
                {
                    File.Delete(arquivo);
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
