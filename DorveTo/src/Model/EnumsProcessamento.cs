using System.ComponentModel;

namespace DorveTo.Model
{
    /// <summary>status_arq of a wslinearMMyy_arqs row read from a pending file (values of EvneNex.Model.WSStatus).</summary>
    public enum StatusArquivoMonitor
    {
        AUTORIZADO = 1,
        CANCELADO = 2,
        INUTILIZADO = 4,
        /// <summary>Any other return code: stored as rejected.</summary>
        OUTRO = 5,
        DENEGADO = 10
    }

    /// <summary>Parameter NFCE_APLICACAO_PROCESSA_XML: which application processes the XMLs (0 is taken as NFCE).</summary>
    public enum TipoProcSistema
    {
        OUTROS = 1,
        NFCE = 3
    }

    /// <summary>Database of a connection, with the values of EvneNex.DB.BancoConexao.</summary>
    public enum TipoBanco
    {
        MySQL = 0
    }
}

namespace DorveTo.Model.Processamentos
{
    /// <summary>status_arq of a wslinearMMyy_arqs row as the maintenance jobs read it (values of EvneNex.Model.WSStatus).</summary>
    public enum tiporeg
    {
        Capturado = 1,
        Cancelado = 2,
        Pendente = 3,
        Inutilizado = 4,
        Rejeitado = 5,
        Contingencia = 9,
        Denegado = 10
    }

    /// <summary>tipo_arq of a wslinearMMyy_arqs row: 2 is an NFC-e received in contingency.</summary>
    public enum TipoArq
    {
        ArqNFCe = 2
    }

    /// <summary>status_arq of a wslinearMMyy_arqs row: 9 is an NFC-e sent in contingency with success.</summary>
    public enum staLinearWS
    {
        EnviadoSucessoContingencia = 9
    }
}

namespace DorveTo.Model.Processamentos.ProcessamentoRegistros
{
    /// <summary>wslinear_processamento_dados.processamento_executado.</summary>
    public enum ProcessamentoStatus
    {
        ProcessamentoConcluido = 1,
        ProcessamentoCancelado = 2,
        ProcessamentoIniciado = 3
    }
}

namespace DorveTo.Model.Integracoes
{
    /// <summary>Integracao_Logs.status.</summary>
    public enum Integracao_logs_status
    {
        NaoEnviado = 0,
        Enviado = 1
    }
}

namespace DorveTo.Model.AnaliseNFCe
{
    /// <summary>Table a row of the NFC-e analysis comes from.</summary>
    public enum enuTipoTabela
    {
        enuTipoTabelaWS,
        enuTipoTabelaInutilizacao
    }
}

namespace DorveTo.RenneTra
{
    /// <summary>Kind of document sent to the GED.</summary>
    public enum TipoEventoGED
    {
        Autorizacao,
        Cancelamento,
        Inutilizacao,
        Contingencia
    }
}

namespace DorveTo.Seguranca
{
    /// <summary>Codes of wslinear_permissoes, granted per user in wslinear_usuario_permissoes.</summary>
    public enum Permissoes
    {
        [Description("Linear Monitor")]
        LinearMonitor = 1,
        [Description("Scudra")]
        Scudra = 3
    }
}
