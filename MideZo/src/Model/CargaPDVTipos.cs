/*
 * Gives the integer codes stored in carga_pdv.tipo_carga and maps a terminal's return file name to
 * one of them. CargaPDVStatus uses that mapping to find the latest load a return file belongs to
 * when the file's control number cannot be read.
 */
using RenveLio;

namespace MideZo.Model
{
	/// <summary>
	/// Load type codes stored in carga_pdv.tipo_carga.
	/// </summary>
	public class CargaPDVTipos
	{
		public const int PRODUTO_TOTAL              = 1;
		public const int PRODUTO_ALTERADO           = 2;
		public const int FINALIZADORA               = 3;
		public const int OPERADOR                   = 4;
		public const int CLIENTE                    = 5;
		public const int PROMOCAO                   = 6;
		public const int BALANCA                    = 7;
		public const int TERMINAL_CONSULTA          = 8;
		public const int PDV_ATUALIZACAO            = 9;
		public const int PDV_LOGO                   = 10;
		public const int CERTIFICADO                = 11;
		public const int PLANOS                     = 12;
		public const int ETIQUETA_OPTICON           = 13;
		public const int Tipo_Seal                  = 14;
		public const int Tipo_SoluM                 = 15;
		/// <summary>
		/// Each name here maps to a nonzero type in TipoPorArquivoRetorno. Types 7, 8 and 13 to 15
		/// have no return file name there.
		/// </summary>
		public static string[] ARQUIVOS_RETORNOS_ESPERADOS = { "PRPRD", "PRALT", "PRFIN", "PROPR", "PRCLI", "CERTA1", "PRPROMO", "UPTPDV", "LOGOCLIPDV", "PLANOS" };


        #region Métodos Estáticos

        /// <summary>
        /// Exact, case-sensitive match on the return file name. Any other name returns 0, which
        /// matches no type here.
        /// </summary>
        public static int TipoPorArquivoRetorno(string nomeArquivo)
		{
			switch (nomeArquivo)
			{
				case "PRPRD":
					return PRODUTO_TOTAL;
				case "PRALT":
					return PRODUTO_ALTERADO;
				case "PRFIN":
					return FINALIZADORA;
				case "PROPR":
					return OPERADOR;
				// Two spellings map to CLIENTE, but only PRCLI is in the expected list.
				case "CLIENTES":
				case "PRCLI":
					return CLIENTE;
				case "PRPROMO":
					return PROMOCAO;
				// Both casings are accepted here, though the expected list holds only UPTPDV.
				case "UptPDV":
				case "UPTPDV":
					return PDV_ATUALIZACAO;
				case "LOGOCLIPDV":
					return PDV_LOGO;
				case "CERTA1":
					return CERTIFICADO;
				case "PLANOS":
					return PLANOS;
				default:
					return 0;
			}
		}
		#endregion
	}
}
