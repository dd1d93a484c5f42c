using System;
using System.Reflection;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    internal class ControllerLog
    {
        [ThreadStatic]
        private static bool _gravando;

        /// <summary>
        /// Grava a exceção na tabela logerro. Uma falha ao gravar (sem banco) não é repetida nem
        /// relançada.
        /// </summary>
        public static void Excecao(Exception ex_, MethodBase metodo_, string observacao_ = null)
        {
            if (ex_ == null || _gravando) return;

            _gravando = true;
            try
            {
                var numero = ex_ is MySql.Data.MySqlClient.MySqlException mex ? mex.Number.ToString() : ex_.HResult.ToString();
                var versao = (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName().Version.ToString();

                ControllerHelper.SalvarLogErro(numero, ex_.Message, metodo_?.DeclaringType?.Name ?? string.Empty, metodo_?.Name ?? string.Empty,
                    0, versao, observacao_ ?? string.Empty, ex_.StackTrace ?? string.Empty);
            }
            catch
            {
                // ignored
            }
            finally
            {
                _gravando = false;
            }
        }
    }
}
