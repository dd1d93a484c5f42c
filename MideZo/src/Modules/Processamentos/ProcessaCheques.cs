/*
 * Daily job that settles cheques in accounts receivable when FIN_CHEQUES_BAIXAAUTO is "SIM". It
 * overrides Executar rather than the parameterless Processar. Executar holds a marker file open
 * for the run, then calls the private Processar for each company from Empresa.Todas. That method
 * updates each cheque returned for the company and writes a matching CaixaBanco entry. Any
 * exception raised during the run is recorded on the Processamento instead of being thrown.
 */
using System;
using MideZo.Core.Model;
using MideZo.Core;
using MideZo.Core.Modules.Processamentos;
using System.IO;
using LinearMonitorCommons.Model;
using LinearMonitorCommons;
using MideZo.Model;

namespace MideZo.Modules.Processamentos
{
    public sealed class ProcessaCheques : BaseProcessamento
    {
        public override int Id()
        {
            return 12;
        }

        public override string Descricao()
        {
            return "Processa Cheques";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Manutencao;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = true;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 1, 0, 0);
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                // File.Create opens the file with no sharing, and DeleteOnClose removes it when
                // the using block ends. A second run that reaches this line while the file is held
                // gets an IOException, which the catch records.
                using (File.Create(Pid.Path(GetType().Name.ToLower()), 1, FileOptions.DeleteOnClose))
                {
                    // The comparison is exact and case-sensitive; any other value, including null,
                    // takes the exception branch.
                    if (Helper.RecuperarParametro<string>("FIN_CHEQUES_BAIXAAUTO") == "SIM")
                    {
                        foreach (Empresa empresa in MideZo.Model.Empresa.Todas())
                        {
                            Processar(empresa);
                        }
                        // Atualiza runs only after every company finishes. An exception in any
                        // company skips it, but cheques already settled stay saved.
                        processamento.Atualiza();
                    }
                    else
                    {
                        throw new MonitorException("Parâmetro FIN_CHEQUES_BAIXAAUTO = NAO");
                    }
                }
            }
            catch (Exception e)
            {
                processamento.RegistraFalha(e);
            }
        }

        private static bool Processar(Empresa empresa)
        {
            try
            {
                // FIN_CHEQUES_BANCO is looked up with the company code, while FIN_CHEQUES_CARENCIA
                // is read without one; both reads repeat for each company.
                int Banco = Helper.RecuperarParametro<int>("FIN_CHEQUES_BANCO", empresa.Codigo);
                int Carencia = Helper.RecuperarParametro<int>("FIN_CHEQUES_CARENCIA");

                foreach (var cheque in ContasReceber.ChequesParaProcessamento(empresa.Codigo, Carencia))
                {
                    cheque.Databaixa = Helper.DataSistema();
                    cheque.BancoCodigo = Banco;
                    cheque.NumeroCheque = "";
                    cheque.Juros = 0;
                    cheque.Motivo = "Baixa automática de cheques pelo LinearMonitor";
                    cheque.Multa = 0;
                    cheque.Recto = "0";
                    cheque.DataCheque = Helper.DataSistema();
                    cheque.Desconto = 0;
                    cheque.DataDevolucaoCheque = null;

                    // The cheque is saved before its cash entry. If the CaixaBanco write throws,
                    // this cheque keeps its settlement without the entry, and the remaining
                    // cheques and companies are not processed.
                    cheque.Gravar();

                    new CaixaBanco
                    {
                        BancoCodigo = Banco,
                        Documento = cheque.Documento,
                        Data = Helper.DataSistema(),
                        RecPag = 'E',
                        Historico = "Baixa automática de cheques pelo LinearMonitor",
                        Valor = cheque.ValorLiquido,
                        NaturezaCodigo = cheque.NaturezaCodigo,
                        TipoMovimentacao = "4",
                        DataDocumento = Helper.DataSistema(),
                        ContasReceberNumero = cheque.Numero,
                        ContasReceberParcela = cheque.Parcela,
                        EmpresaCodigo = cheque.EmpresaCodigo,
                        CentroCustoCodigo = cheque.CentroCustoCodigo,
                        DataDigitacao = Helper.DataSistema()
                    }.Gravar();
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        public override bool Processar()
        {
            // Work for this job goes through Executar; calling this overload throws.
            throw new NotSupportedException();
        }
    }
}
