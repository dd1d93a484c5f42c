/*
 * Exports I2 e-commerce files. For each company configuration it appends ENVIO to the configured
 * directory, then uploads every file found there for each I2 file type in a fixed order:
 * customers, discount rules, products, categories, returns and order PDFs. Processar drives the
 * pass. Each Enviar method lists one file type with Directory.GetFiles and passes every match to
 * Request. The senders share only the changed config.DiretorioArquivos, so the suffix must be
 * appended before any sender runs. Any exception stops the remaining senders and configurations
 * and reaches the caller.
 */
using MideZo.Model.I2;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.IO;

namespace MideZo.Modules.Processamentos.I2
{
    public sealed class ExportarCadastros : MideZo.Modules.Processamentos.Ecommerce.BaseEcommerce
    {
        /// <summary>
        /// Caps the number of files sent per file type in one call. Each sender checks its counter
        /// after the send, so the 1001st file is sent before the exception is raised.
        /// </summary>
        private const int QuantidadeMaxIteracoes = 1000;

        public override int Id()
        {
            return 56;
        }

        public override string Descricao()
        {
            return "Integração Ecommerce - Exportação de Cadastros I2";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.I2Ecommerce;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        /// <summary>
        /// The job starts disabled, not continuous and configurable, and its first run is scheduled
        /// one day after configuration.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            base.Intervalo = 900;
            base.IntervaloErro = 0;
            base.PrevisaoExecucao = DateTime.Now.AddDays(1.0);
        }

        /// <summary>
        /// Sends only when ECOMMERCE_COMPACTAR_ARQUIVO is 0; any other value raises an alert-type
        /// MonitorException and nothing is sent. Returns true once every sender has finished
        /// without throwing.
        /// </summary>
        public override bool Processar()
        {
            try
            {
                if (Helper.RecuperarParametro<int>("ECOMMERCE_COMPACTAR_ARQUIVO") == 0)
                {
                    // Chama API I2 e envia cadastro do cliente
                    foreach (Configuracao config in Configuracao.RecuperaTodasPorEmpresa())
                    {
                        // Enviar Arquivo Clientes/*ENVIO/214*/ CLIENTES_197_20221115_170030.xml
                        config.DiretorioArquivos += "ENVIO";
                        // ENVIO is appended just above with no separator, so every sender below
                        // searches that combined path. If the directory is missing,
                        // Directory.GetFiles throws and the whole run stops. The senders run in
                        // the order shown, and a failure in one skips every sender after it.
                        this.EnviarClientes(config);
                        // Enviar Arquivo Clientes/*ENVIO/214* / REGRASPRECOS_197_20221115_170030.xml
                        this.EnviarDescontos(config);
                        // Enviar Arquivo Produtos/* ENVIO/214* / PRODUTOS_197_20221115_170030.xml
                        this.EnviarProdutos(config);
                        // Enviar Arquivo Produtos/* ENVIO/214* / CLASSIF_MERCADOLOGICA_197_20221115_170030.xml
                        this.EnviarCategorias(config);
                        // Enviar Arquivo Pedidos/* ENVIO/214* / RETORNO_197_20221115_170030.xml
                        this.EnviarRetornos(config);
                        // Enviar Arquivo Pedidos/* ENVIO/214/*Vendas/ DAV_197_20221115_170030.pdf
                        this.EnviarPedidos(config);
                    }
                }
                else
                {
                    throw new MonitorException("Parâmetro ECOMMERCE_COMPACTAR_ARQUIVO diferente de 0", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        /// <summary>
        /// Uploads each file in the directory that matches the customer search pattern, as the
        /// cliente entity. Only the top directory is searched, and an empty match list sends
        /// nothing.
        /// </summary>
        private void EnviarClientes(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string xmlCliente in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.CLIENTE))
                {
                    Request.EnviarArquivo(xmlCliente, Request.Entidade.cliente, config);
                    qtdIterarInfinita++;
                    // Counts the files already sent. Going past QuantidadeMaxIteracoes ends the
                    // call with a message that names the directory, and the files still listed are
                    // not sent in this call.
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same loop and cap as EnviarClientes, for discount-rule files, sent as the desconto
        /// entity.
        /// </summary>
        private void EnviarDescontos(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string xmlDescontos in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.DESCONTO))
                {
                    Request.EnviarArquivo(xmlDescontos, Request.Entidade.desconto, config);
                    qtdIterarInfinita++;
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Same loop and cap as EnviarClientes, for product files, sent as the produto entity.
        /// </summary>
        private void EnviarProdutos(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string xmlProduto in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.PRODUTO))
                {
                    Request.EnviarArquivo(xmlProduto, Request.Entidade.produto, config);
                    qtdIterarInfinita++;
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same loop and cap as EnviarClientes, for category files, sent as the categoria entity.
        /// </summary>
        private void EnviarCategorias(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string xmlProduto in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.CATEGORIA))
                {
                    Request.EnviarArquivo(xmlProduto, Request.Entidade.categoria, config);
                    qtdIterarInfinita++;
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same loop and cap as EnviarClientes, for return files, sent as the retorno entity.
        /// </summary>
        private void EnviarRetornos(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string xmlRetorno in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.RETORNO))
                {
                    Request.EnviarArquivo(xmlRetorno, Request.Entidade.retorno, config);
                    qtdIterarInfinita++;
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sends each order PDF with EnviarPDF instead of EnviarArquivo and adds the order number
        /// that RecuperaNumeroPedidoI2 takes from the file name. The cap is the same as in the
        /// other senders.
        /// </summary>
        private void EnviarPedidos(Configuracao config)
        {
            try
            {
                Int32 qtdIterarInfinita = 0;
                foreach (string pdfDAV in System.IO.Directory.GetFiles(config.DiretorioArquivos, TipoArquivoI2.PEDIDO))
                {
                    // The number is parsed from the file name only, so the directory part is ignored.
                    Request.EnviarPDF(pdfDAV, Request.Entidade.dav, config, RecuperaNumeroPedidoI2("/" + Path.GetFileName(pdfDAV)));
                    qtdIterarInfinita++;
                    if (qtdIterarInfinita > QuantidadeMaxIteracoes)
                    {
                        throw new Exception(String.Format("Foram feitas {0} tentativas de transmissão dos arquivos. Verifique os arquivos do diretório {1}, pois, algum arquivo ou falha pode estar gerando loop infinito.", QuantidadeMaxIteracoes, config.DiretorioArquivos));
                    };
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Keeps what follows the second underscore and drops the last four characters, which are
        /// the dot and extension. Example: "/DAV_7_12345.pdf" becomes "7_12345.pdf", then
        /// "12345.pdf", then "12345". When an underscore is missing, IndexOf returns -1 and that
        /// cut keeps the whole string. If fewer than four characters remain, Substring throws.
        /// </summary>
        private string RecuperaNumeroPedidoI2(string path)
        {
            try
            {
                string subPath = path.Substring(path.IndexOf('_') + 1);
                subPath = subPath.Substring(subPath.IndexOf('_') + 1);
                subPath = subPath.Substring(0, subPath.Length - 4);
                return subPath;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
