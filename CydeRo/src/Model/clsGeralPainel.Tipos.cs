namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        /// <summary>Leiautes da grade de mensagens (MsgBoxGrid).</summary>
        public enum Tipo_Mensagem_Grid
        {
            PadraoWSLinear,
            ErrorXML,
            Registros_Nao_Exportados
        }

        /// <summary>Aviso exibido pelo ícone de alerta do painel.</summary>
        public enum OptionsWarning
        {
            Nenhum,
            Regionaloptions
        }
    }
}
