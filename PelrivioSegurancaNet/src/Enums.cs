/*
 * Declares nested enums that give fixed integer codes to applications, connection targets, the
 * direction of an encryption operation and the kind of value a return is handled as, so that
 * callers can pass these codes as plain ints.
 */
namespace Pelrivio.Seguranca.Net
{
    public class Enums
    {
        public enum Aplicacao
        {
            /// <summary>
            /// Null sits far below every other member, so it cannot collide with a real code,
            /// including the negative ones.
            /// </summary>
            Null = -9999,
            InternoAdminLinear = -99,
            /// <summary>
            /// Values from zero upward are consecutive with no gaps, while the members below zero
            /// are spaced apart.
            /// </summary>
            InternoRoot = -1,
            VelriVel = 0,
            PDVBeltaro = 1,
            SGRLinear = 2,
            Linearbkp = 3,
            BeltaroLive = 4,
            LinearColetor = 5,
            Leitorcotacao = 6,
            BeltaroOS = 7,
            NFeLinear = 8,
            NFSeLinear = 9,
            LinearTools = 10,
            linearimportacao = 11,
            LinearMessage = 12,
            LinearIntegVipCommerce = 13,
            LinearDOTZ = 14,
            LinearIntegraVendas = 15,
            LinearMonitor = 16,
            CentralNegocios = 17,
            LinearUtilitarios = 18,
            Crystal = 19,
            Seguranca = 20,
            SGColetorRFwms = 21,
            SGCleanUP = 22,
            ConciliadorLinearWeb = 23,
            BackuDump = 24,
            AlterarCodigoEmpresa = 25,
            SGSupervisor = 26,
            WSLinear = 27,
            ExecucaoProcedures = 28
        }


        /// <summary>
        /// The members here and in the enums below start at zero, so a default-initialised field of
        /// any of these types holds the first member.
        /// </summary>
        public enum BancoConexao
        {
            mysql = 0,
            velrivel = 1,
            repositorio = 2
        }


        public enum OperacaoCriptografia
        {
            Criptografa = 0,
            Descriptografa = 1
        }

        public enum TrataRetorno
        {
            retString = 0,
            retInteiro = 1
        }
    }
}
