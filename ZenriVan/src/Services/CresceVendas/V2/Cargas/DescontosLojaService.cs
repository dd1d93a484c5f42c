/*
 * Sends a branch's store discounts to CresceVendas one by one, tracking progress in a control
 * record. ProcessarPromocoes loads the promotions between the last control date and now, along
 * with the version "2" token credentials used as the admin user. ExportarPromocoes maps each
 * promotion with those credentials into a DTO, posts it and waits for the result. Each success
 * moves the control to that promotion's DataCadastro. The first failure flags the control with the
 * last successful date and stops the loop.
 */
using AutoMapper;
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class DescontosLojaService : BaseCresceVendasService, IPromocoesService
    {
        private readonly IMapper _mapper;
        private readonly IIntegracaoRepository _integracaoRepository;
        private readonly IDescontosLojaRepository _descontosRepository;
        private readonly IControleRepository _controleRepository;
        private const string NOME_CONTROLE = "crescevendas_controle_descontos";

        public DescontosLojaService(IMapper mapper, IIntegracaoRepository integracaoRepository, IDescontosLojaRepository descontosRepository, IControleRepository controleRepository) : base(integracaoRepository)
        {
            _mapper = mapper;
            _integracaoRepository = integracaoRepository;
            _descontosRepository = descontosRepository;
            _controleRepository = controleRepository;
            _controleRepository.CriarControle(NOME_CONTROLE);
        }

        public bool ProcessarPromocoes(int filial) 
        {
            DateTime dataEnvioCorrente = DateTime.Now;

            DateTime? dataUltimoEnvio = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial);
            var promocoes = _descontosRepository.BuscarPromocoes(filial,dataUltimoEnvio,  dataEnvioCorrente);

            // Loaded before the null check, so the credentials are fetched even when no promotions
            // come back.
            var integracao = _integracaoRepository.CarregarIntegracao<IntegracaoTokenClientIdCredentials>(TipoIntegracao.CRESCEVENDAS, filial, "2");
            var dadosAdmin = new Dictionary<string, string>()
            {
                { "email", integracao.Credentials.ClientId},
                { "token", integracao.Credentials.Token}
            };

            if (promocoes == null)
                return true;

            return ExportarPromocoes(promocoes, dadosAdmin, filial);
        }

        private bool ExportarPromocoes(List<Promocao> promocoes, Dictionary<string, string> dadosAdmin, int filial)
        {
            // Without a saved date this is DateTime.MinValue, and an error before any success
            // writes that value back.
            DateTime dataUltimoEnvio = _controleRepository.BuscarDataUlitimaExportacaoControle(NOME_CONTROLE, filial).GetValueOrDefault();

            foreach (var p in promocoes)
            {
                var dataCadastro = p.DataCadastro;
                var promocao = new DescontosLoja { Promocao = p, AdminUser = dadosAdmin };
                var promocaoDto = _mapper.Map<DescontosLojaDto>(promocao);

                // Blocks on .Result until the continuation has run, so promotions are sent
                // strictly one after another in list order.
                var foiSucesso = ExportarDesconto(promocaoDto, filial)
                    .ContinueWith(t =>
                    {
                        // A fault passes the AggregateException's inner exception. A false result
                        // has no exception, so the error entry is written with empty bodies.
                        if (t.IsFaulted || !t.Result)
                        {
                            TrataErroEnvio(dataUltimoEnvio, t.Exception?.InnerException, filial);
                            return false;
                        }

                        TrataSucessoEnvio(dataCadastro, filial);
                        // Kept locally so that a later failure records the date of the last
                        // success, not the date read at the start.
                        dataUltimoEnvio = dataCadastro;
                        return true;
                    }).Result;

                if (!foiSucesso)
                {
                    // Stops at the first failure; the remaining promotions are not sent in this
                    // run.
                    return false;
                }
            }
            return true;
        }

        private async Task<bool> ExportarDesconto(DescontosLojaDto desconto, int filial)
        {
            return await ExecutePost(desconto, "admin/reports/v2/discount_stores", filial) == HttpStatusCode.OK;
        }

        private void TrataErroEnvio(DateTime dataUltimaExportacao, Exception ex, int filial)
        {
            // Stores the request body and raw response together with the error flag.
            if (ex is HttpPostException httpPostException)
            {
                _controleRepository.AtualizaControle(NOME_CONTROLE,
                   Controle.Construir(
                   filial, dataUltimaExportacao, true, httpPostException.GenericResponse.RequestBody,
                   httpPostException.GenericResponse.JsonResponse));
                return;
            }

            _controleRepository.AtualizaControle(NOME_CONTROLE,
               Controle.Construir(filial, dataUltimaExportacao, true, "", ""));
        }

        private void TrataSucessoEnvio(DateTime dataEnvio, int filial)
        {
             // Writes the promotion's date with the error flag cleared.
             _controleRepository.AtualizaControle(NOME_CONTROLE,
                    Controle.Construir(
                    filial, dataEnvio, false,
                    "", ""));
        }

    }
}
