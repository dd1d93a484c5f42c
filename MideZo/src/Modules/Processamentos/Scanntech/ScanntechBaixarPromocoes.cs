/*
 * Pulls Scanntech promotions for every active store location and mirrors them into the local
 * promotion tables. Processar checks the SCANNTECH_HABILITADO parameter, loads config 0 and the
 * active locations, then calls Sincronizar once per status. Each call asks ScanntechPromocaoLote
 * for that status's promotions per location. Accepted promotions of the handled types are written
 * with their payment forms, while rejected and pending ones of those types are cancelled.
 */
using System;
using System.Collections.Generic;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Model;
using MideZo.Model.Scanntech;

namespace MideZo.Modules.Processamentos.Scanntech
{
    public sealed class ScanntechBaixarPromocoes : BaseProcessamento
    {
        public override int Id() { return 20; }

        public override string Descricao() { return "Integração Scanntech - Sincronização de Promoções"; }

        public override GrupoProcessamento Grupo() { return GrupoProcessamento.Scanntech; }

        public override bool ExecutaEmParalelo() { return true; }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            Configuravel = false;

            // With a Segundos periodicity the interval is 1800, and the first run is due ten
            // minutes after configuration.
            Intervalo = 1800;
            IntervaloErro = 0;

            PrevisaoExecucao = DateTime.Now.AddMinutes(10);
        }

        /// <summary>
        /// Only the six listed promotion types are acted on; any other type in a batch is neither
        /// written nor cancelled.
        /// </summary>
        private void Sincronizar(ScanntechConfig config, List<ScanntechLocal> locais, string status)
        {
            try
            {
                foreach (ScanntechLocal loc in locais)
                {
                    ScanntechPromocaoLote lote = ScanntechPromocaoLote.SincronizarPendentes(config, loc, status, TipoPromoScanntech.promociones);

                    foreach (ScanntechPromocao promo in lote.Promocoes)
                    {
                        // The company code comes from the location, so the promotion is written or
                        // cancelled under the store it was fetched for.
                        promo.EmpresaCodigo = loc.EmpresaCodigo;
                        string promoScanntechTipo = promo.Tipo;

                        if (promoScanntechTipo == "PRECIO_FIJO" ||
                            promoScanntechTipo == "DESCUENTO_FIJO" ||
                            promoScanntechTipo == "ADICIONAL_REGALO" ||
                            promoScanntechTipo == "LLEVA_PAGA" ||
                            promoScanntechTipo == "DESCUENTO_VARIABLE" ||
                            promoScanntechTipo == "ADICIONAL_DESCUENTO")
                        {
                            // Any status other than ACEPTADA, which here means RECHAZADA or
                            // PENDIENTE, cancels the promotion.
                            if (status == "ACEPTADA")
                                GravarTabelaPromocao(promo);
                            else
                                Promocao.Cancelar(promo);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes the promotion row before its payment-form row, both built from the same Scanntech
        /// promotion.
        /// </summary>
        private void GravarTabelaPromocao(ScanntechPromocao scanntechPromocao)
        {
            try
            {
                //Grava na tabela de promoções
                Promocao promocao = new Promocao(scanntechPromocao);
                promocao.Gravar();

                //Grava a forma de pagamento
                PromocaoFormasPago pfp = new PromocaoFormasPago(scanntechPromocao);
                pfp.Gravar();
            }
            catch(Exception)
            {
                throw;
            }
        }

        public override bool Processar()
        {
            int scanHabilitado = Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");
            // A zero parameter aborts the run with a MonitorException before any call to
            // Scanntech.
            if (scanHabilitado == 0)
                throw new MonitorException($"Parâmetro SCANNTECH_HABILITADO = {scanHabilitado}");

            ScanntechConfig config = new ScanntechConfig(0);
            List<ScanntechLocal> locais = ScanntechLocal.Ativos();
            // Sincronizar rethrows, so an exception while handling one status stops the statuses
            // after it.
            Sincronizar(config, locais, "ACEPTADA");
            Sincronizar(config, locais, "RECHAZADA");
            Sincronizar(config, locais, "PENDIENTE");
            return true;
        }
    }
}
