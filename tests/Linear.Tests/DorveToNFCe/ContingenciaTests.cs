using System;
using System.IO;
using System.Reflection;
using Microsoft.Owin.Hosting;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToNFCe
{
    /// <summary>
    /// NFC-e kept in contingency by a PDV, sent again through POST api/WsNFCe on store 968,
    /// with the SEFAZ of its state pointed at a local listener.
    /// </summary>
    public class ContingenciaTests : IDisposable
    {
        private const int Loja968 = 968;
        private const string Cnpj968 = "96860001000168";

        public void Dispose() => File.Delete(EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "\\file" + Cnpj968.Substring(0, 8) + ".pfx");

        [Fact]
        public void Recriar_ArquivoEmContingenciaETransmitidoERegistradoComoAutorizado_EReprocessarGravaONoLogDaLoja()
        {
            NaCulturaDaLoja(() =>
            {
                int numero = new Random().Next(100000, 999999);
                string chave = Chave(numero, Cnpj968);
                string pasta = EvneNex.Util.GetPathPastaCONT() + "\\LJ968";
                string arquivo = pasta + "\\NFe" + chave + "-ContOff.xml.001";
                Directory.CreateDirectory(pasta);
                File.WriteAllText(arquivo, NFCe(chave));

                using (var sefaz = new SefazLocal(p =>
                    "<retEnviNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" +
                    "<cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><protNFe versao=\"4.00\"><infProt><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><chNFe>" + chave + "</chNFe>" +
                    "<dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><nProt>113250000068968</nProt><digVal>AAAA</digVal><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></retEnviNFe>"))
                {
                    SemearLoja(sefaz.Url, Loja968, Cnpj968);
                    int porta = PortaLivre();
                    using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                    {
                        Enviar(porta, new { Loja = Loja968.ToString(), Caixa = "001", TipoArquivo = "XML_RECRIAR", ChaveNFCe = chave, SerieNFCe = "1", NumINI = numero.ToString(),
                                            iTipoArq = 1, strData = DateTime.Now.ToString("yyyy-MM-dd") });

                        string enviado = sefaz.Recebidos.Find(x => x.Contains("enviNFe"));
                        Assert.True(enviado != null, "nada enviado à SEFAZ");
                        Assert.Contains(chave, enviado);
                        Assert.Contains("<SignatureValue>", enviado);
                        Assert.Equal(1, Conta("select count(*) from wslinear" + DateTime.Now.ToString("MMyy") + "_arqs where chavenfe = @c and loja = 968 and status_arq = 1 and wscstat = 100 and wsNProt_trans = '113250000068968' and vlrnfce = 2.50", ("@c", chave)));
                        Assert.False(File.Exists(arquivo), "o arquivo continua na pasta de contingência");

                        // The authorized NFC-e goes to the store's log on a thread of its own; once there, the log row is
                        // dropped so that reprocessing, which recreates the NFC-e from the database, must write it again.
                        string logCfe = "log968cfe" + DateTime.Now.ToString("yyMM");
                        Assert.Equal(1, Linear.Tests.DorveToArquivos.UploadTests.Aguarda(() => Conta("select count(*) from " + logCfe + " where chv_cfe = @c", ("@c", chave))));
                        System.Threading.Thread.Sleep(1000);
                        Executa("delete from " + logCfe + " where chv_cfe = @c", ("@c", chave));

                        var r = Enviar(porta, new { Loja = Loja968.ToString(), Caixa = "001", TipoArquivo = "XML_REPROCESSAR", ChaveNFCe = chave, SerieNFCe = "1", NumINI = numero.ToString(),
                                                    iTipoArq = 1, strData = DateTime.Now.ToString("yyyy-MM-dd") });
                        Assert.True(Conta("select count(*) from " + logCfe + " where chv_cfe = @c and cod_sit = '00' and num_cfe = @n", ("@c", chave), ("@n", numero)) == 1, r.ToString());
                    }
                }
        
            });
        }

        [Fact]
        public void Recriar_TerceiraFalhaDaSefazHorasDepoisDaAnterior_NaoEncerraOProcessamento()
        {
            const BindingFlags estatico = BindingFlags.NonPublic | BindingFlags.Static;
            var monitor = typeof(DorveTo.Model.MonitorNFCe);
            monitor.GetField("iquantFalhaSefaz", estatico).SetValue(null, 2);
            monitor.GetField("dultimaFalhaSefaz", estatico).SetValue(null, DateTime.Now.AddHours(-3));

            Assert.Equal("", monitor.GetMethod("ValidaSefazContinuaProcessamento", estatico).Invoke(null, null));
        }

        [Fact]
        public void TransmitirContingencia_NotaAutorizadaSemCancelamentoNaFila_NaoDeixaCopiaEmPendentes()
        {
            NaCulturaDaLoja(() =>
            {
                string chave = Chave(new Random().Next(100000, 999999), Cnpj968);
                string pasta = EvneNex.Util.GetPathPastaCONT() + "\\LJ968";
                Directory.CreateDirectory(pasta);
                string arquivo = pasta + "\\NFe" + chave + "-ContOff.xml.001";
                File.WriteAllText(arquivo, NFCe(chave));

                using (var sefaz = new SefazLocal(p =>
                    "<retEnviNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" +
                    "<cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><protNFe versao=\"4.00\"><infProt><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><chNFe>" + chave + "</chNFe>" +
                    "<dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><nProt>113250000069968</nProt><digVal>AAAA</digVal><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></retEnviNFe>"))
                {
                    SemearLoja(sefaz.Url, Loja968, Cnpj968);

                    // The thread XML_TRANSMITIR_CONTINGENCIA starts, run here to its end.
                    DorveTo.Model.MonitorNFCe.TrEnviarContingencia(new System.Collections.Generic.Dictionary<string, object> { { "Filiais", "968" } });

                    Assert.Contains(sefaz.Recebidos, x => x.Contains(chave));
                    Assert.False(File.Exists(arquivo), "o arquivo continua na pasta de contingência");
                    Assert.Empty(Directory.GetFiles(EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "NFCe", "xNFe" + chave + "*", SearchOption.AllDirectories));
                }
            });
        }
    }
}
