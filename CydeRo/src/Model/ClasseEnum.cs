namespace EvneNex.Enum
{
    /// <summary>
    /// Códigos lidos pelo monitor e pela manutenção de registros do painel (FrmPainel.ManutencaoRegistrosPesquisa).
    /// </summary>
    public static class ClasseEnum
    {
        /// <summary>
        /// NFCe*: status_arq da NFC-e (mesmos valores de WSStatus; Salva e Impressa não são
        /// gravados em status_arq). Registro*: status das linhas de wslinear_processamento.
        /// </summary>
        public enum Status
        {
            NFCeRegistrada = 1,
            NFCeCancelada = 2,
            NFCePendente = 3,
            NFCeRejeitada = 5,
            NFCeContigencia = 9,
            NFCeNaoAutorizada = 10,
            NFCeSalva = 11,
            NFCeImpressa = 12,

            RegistroNaoCorrigido = 0,
            RegistroCorrigido = 1,
            RegistroPendente = 2
        }

        /// <summary>tipo_arq da NFC-e (lista "Tipo Arquivo" do monitor).</summary>
        public enum TipoArq
        {
            Normal = 1,
            Contingencia = 2,
            Pendente = 3,
            CancelamentoContingencia = 4
        }
    }
}
