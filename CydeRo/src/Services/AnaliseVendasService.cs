using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo.Interfaces;
using CydeRo.Model.AnaliseVendas;
using EvneNex.Model;

namespace CydeRo.Services
{
    /// <summary>
    /// Serviço para operações de análise de vendas
    /// Implementa regras de negócio e validações
    /// </summary>
    public class AnaliseVendasService
    {
        private readonly IAnaliseVendasRepository _repository;

        /// <summary>
        /// Construtor do serviço
        /// </summary>
        /// <param name="repository">Repositório de análise de vendas</param>
        public AnaliseVendasService(IAnaliseVendasRepository repository)
        {
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
        }

        /// <summary>
        /// Obtem filiais disponíveis para seleção
        /// </summary>
        /// <returns>Lista de filiais disponíveis</returns>
        public async Task<IEnumerable<Filial>> ObterFiliaisParaSelecaoAsync()
        {
            try
            {
                // Log da operação
                LogOperacao("Iniciando obtenção de filiais");

                var filiais = await _repository.ObterFiliaisAtivasAsync();

                if (!filiais.Any())
                {
                    LogOperacao("Nenhuma filial encontrada");
                    return Enumerable.Empty<Filial>();
                }

                // Filtrar apenas filiais válidas
                var filiaisValidas = filiais.Where(f => f.IsValid()).OrderBy(f => f.Codigo);

                LogOperacao($"Encontradas {filiais.Count()} filiais");
                return filiaisValidas;
            }
            catch (Exception ex)
            {
                LogErro("Erro ao obter filiais", ex);
                throw;
            }
        }

        /// <summary>
        /// Obtém caixas disponíveis para uma filial
        /// </summary>
        /// <param name="codigoFilial">Código da filial</param>
        /// <returns>Lista de caixas disponíveis</returns>
        public async Task<IEnumerable<Caixa>> ObterCaixasParaSelecaoAsync(int codigoFilial)
        {
            try
            {
                ValidarCodigoFilial(codigoFilial);

                LogOperacao($"Iniciando obtenção de caixas para filial {codigoFilial}");

                var caixas = await _repository.ObterCaixasPorFilialAsync(codigoFilial);

                if (!caixas.Any())
                {
                    LogOperacao($"Nenhum caixa encontrado para filial {codigoFilial}");
                    return Enumerable.Empty<Caixa>();
                }

                // Filtrar apenas caixas válidos para análise
                var caixasValidos = caixas.Where(c => c.IsAvailableForAnalysis()).OrderBy(c => c.Numero);

                LogOperacao($"Encontrados {caixas.Count()} caixas para filial {codigoFilial}");
                return caixasValidos;
            }
            catch (Exception ex)
            {
                LogErro($"Erro ao obter caixas para filial {codigoFilial}", ex);
                throw;
            }
        }

        /// <summary>
        /// Executa análise de vendas com validações
        /// </summary>
        /// <param name="parametros">Parâmetros da análise</param>
        /// <param name="progress">Barra de progresso</param>
        /// <param name="lblQtd">Label de quantidade</param>
        /// <returns>Resultado da análise</returns>
        public async Task<ResultadoAnaliseVendas> ExecutarAnaliseAsync(
            ParametrosAnaliseVendas parametros,
            ProgressBar progress,
            Label lblQtd)
        {
            try
            {
                // Validar parâmetros
                ValidarParametrosAnalise(parametros);

                LogOperacao($"Iniciando análise de vendas - Filial: {parametros.CodigoFilial}, " +
                           $"Período: {parametros.DataInicio:dd/MM/yyyy} a {parametros.DataFim:dd/MM/yyyy}");

                // Executar análise
                var resultados = await _repository.ExecutarAnaliseVendasAsync(
                    parametros.DataInicio,
                    parametros.DataFim,
                    parametros.CodigoFilial,
                    parametros.CaixasSelecionados,
                    parametros.ApenasManutencaoPendente,
                    progress,
                    lblQtd);

                // Calcular totalizadores
                var totalizadores = await _repository.CalcularTotalizadoresAsync(resultados);

                var resultado = new ResultadoAnaliseVendas
                {
                    Resultados = resultados.ToList(),
                    Totalizadores = totalizadores,
                    ParametrosUtilizados = parametros
                };

                LogOperacao($"Análise concluída - {resultado.Resultados.Count} registros processados");
                return resultado;
            }
            catch (Exception ex)
            {
                LogErro("Erro ao executar análise de vendas", ex);
                throw;
            }
        }

        /// <summary>
        /// Aplica filtros na memória nos resultados da análise
        /// </summary>
        /// <param name="resultados">Resultados da análise</param>
        /// <param name="filtros">Filtros a serem aplicados</param>
        /// <returns>Resultados filtrados</returns>
        public IEnumerable<AnaliseVendasResultado> AplicarFiltros(
            IEnumerable<AnaliseVendasResultado> resultados,
            FiltrosAnaliseVendas filtros)
        {
            try
            {
                if (resultados == null || !resultados.Any())
                    return Enumerable.Empty<AnaliseVendasResultado>();

                ValidarFiltros(filtros);

                var resultadoFiltrado = resultados.AsEnumerable();

                // Filtro por divergência
                if (filtros.ApenasComDivergencia)
                {
                    resultadoFiltrado = resultadoFiltrado.Where(r => r.HasDivergencia());
                }

                if (filtros.ApenasSemDivergencia)
                {
                    resultadoFiltrado = resultadoFiltrado.Where(r => !r.HasDivergencia());
                }

                // Filtro por caixas específicos
                if (filtros.CaixasEspecificos?.Any() == true)
                {
                    resultadoFiltrado = resultadoFiltrado.Where(r => filtros.CaixasEspecificos.Contains(r.Caixa));
                }

                LogOperacao($"Filtros aplicados - {resultadoFiltrado.Count()} registros após filtros");
                return resultadoFiltrado.ToList();
            }
            catch (Exception ex)
            {
                LogErro("Erro ao aplicar filtros", ex);
                throw;
            }
        }

        /// <summary>
        /// Obtém detalhe da análise para um registro específico
        /// </summary>
        /// <param name="data">Data da análise</param>
        /// <param name="codigoFilial">Código da filial</param>
        /// <param name="caixa">Número do caixa</param>
        /// <returns>Detalhes da análise</returns>
        public async Task<IEnumerable<DetalheCFeVsRvResultado>> ObterDetalheAnaliseAsync(
            DateTime data,
            int codigoFilial,
            int caixa)
        {
            try
            {
                if (caixa <= 0)
                    throw new ArgumentException("Caixa deve ser maior que zero", nameof(caixa));

                ValidarCodigoFilial(codigoFilial);

                LogOperacao($"Obtendo detalhe da análise - Data: {data:dd/MM/yyyy}, Filial: {codigoFilial}, Caixa: {caixa}");

                var detalhes = await _repository.ObterDetalheAnaliseAsync(data, codigoFilial, caixa);

                LogOperacao($"Detalhe obtido - {detalhes.Count()} registros");
                return detalhes;
            }
            catch (Exception ex)
            {
                LogErro("Erro ao obter detalhe da análise", ex);
                throw;
            }
        }

        #region Métodos de Validação

        /// <summary>
        /// Valida código de filial
        /// </summary>
        /// <param name="codigoFilial">Código a ser validado</param>
        private static void ValidarCodigoFilial(int codigoFilial)
        {
            if (codigoFilial <= 0)
                throw new ArgumentException("Código da filial deve ser maior que zero", nameof(codigoFilial));
        }

        /// <summary>
        /// Valida parâmetros da análise
        /// </summary>
        /// <param name="parametros">Parâmetros a serem validados</param>
        private static void ValidarParametrosAnalise(ParametrosAnaliseVendas parametros)
        {
            if (parametros == null)
                throw new ArgumentNullException(nameof(parametros));

            if (parametros.DataInicio > parametros.DataFim)
                throw new ArgumentException("Data de início deve ser menor ou igual à data de fim");

            ValidarCodigoFilial(parametros.CodigoFilial);

            if (parametros.CaixasSelecionados == null || !parametros.CaixasSelecionados.Any())
                throw new ArgumentException("Pelo menos um caixa deve ser selecionado");
        }

        /// <summary>
        /// Valida filtros de análise
        /// </summary>
        /// <param name="filtros">Filtros a serem validados</param>
        private static void ValidarFiltros(FiltrosAnaliseVendas filtros)
        {
            if (filtros == null)
                throw new ArgumentNullException(nameof(filtros));

            if (filtros.ApenasComDivergencia && filtros.ApenasSemDivergencia)
                throw new ArgumentException("Não é possível filtrar por 'com divergência' e 'sem divergência' simultaneamente");
        }

        /// <summary>
        /// Registra log de operação
        /// </summary>
        /// <param name="mensagem">Mensagem do log</param>
        private void LogOperacao(string mensagem)
        {
            EvneNex.Util.CriarLog(mensagem, "AnaliseVendasService", "", true, false, false, false, default(TipoLog));
        }

        /// <summary>
        /// Registra log de erro
        /// </summary>
        /// <param name="mensagem">Mensagem do log</param>
        /// <param name="ex">Exceção</param>
        private void LogErro(string mensagem, Exception ex)
        {
            EvneNex.Util.CriarLog($"{mensagem}: {ex.Message}", "AnaliseVendasService", "", false, true, false, false, default(TipoLog));
        }

        #endregion
    }

    #region Classes de Serviço

    /// <summary>
    /// Parâmetros para análise de vendas
    /// </summary>
    public class ParametrosAnaliseVendas
    {
        /// <summary>
        /// Data inicial do período
        /// </summary>
        public DateTime DataInicio { get; set; }

        /// <summary>
        /// Data final do período
        /// </summary>
        public DateTime DataFim { get; set; }

        /// <summary>
        /// Código da filial
        /// </summary>
        public int CodigoFilial { get; set; }

        /// <summary>
        /// Lista de caixas selecionados
        /// </summary>
        public IEnumerable<int> CaixasSelecionados { get; set; }

        /// <summary>
        /// Se deve processar apenas registros com manutenção pendente
        /// </summary>
        public bool ApenasManutencaoPendente { get; set; }

        /// <summary>
        /// Construtor com valores padrão
        /// </summary>
        public ParametrosAnaliseVendas()
        {
            DataInicio = DateTime.Today;
            DataFim = DateTime.Today;
            CaixasSelecionados = Enumerable.Empty<int>();
        }
    }

    /// <summary>
    /// Resultado da análise de vendas
    /// </summary>
    public class ResultadoAnaliseVendas
    {
        /// <summary>
        /// Lista de resultados da análise
        /// </summary>
        public List<AnaliseVendasResultado> Resultados { get; set; }

        /// <summary>
        /// Totalizadores da análise
        /// </summary>
        public TotalizadoresAnalise Totalizadores { get; set; }

        /// <summary>
        /// Parâmetros que foram utilizados na análise
        /// </summary>
        public ParametrosAnaliseVendas ParametrosUtilizados { get; set; }

        /// <summary>
        /// Construtor padrão
        /// </summary>
        public ResultadoAnaliseVendas()
        {
            Resultados = new List<AnaliseVendasResultado>();
            Totalizadores = new TotalizadoresAnalise();
        }
    }

    /// <summary>
    /// Filtros para análise de vendas
    /// </summary>
    public class FiltrosAnaliseVendas
    {
        /// <summary>
        /// Se deve mostrar apenas itens com divergência
        /// </summary>
        public bool ApenasComDivergencia { get; set; }

        /// <summary>
        /// Se deve mostrar apenas itens sem divergência
        /// </summary>
        public bool ApenasSemDivergencia { get; set; }

        /// <summary>
        /// Caixas específicos para filtrar
        /// </summary>
        public IEnumerable<int> CaixasEspecificos { get; set; }

        /// <summary>
        /// Construtor padrão
        /// </summary>
        public FiltrosAnaliseVendas()
        {
            ApenasComDivergencia = false;
            ApenasSemDivergencia = false;
            CaixasEspecificos = Enumerable.Empty<int>();
        }
    }

    #endregion
}
