using System;
using System.IO;
using EvneNex.Interface;

namespace EvneNex.Controller
{
    public class FuncoesMonitorController : IFuncoesMonitorController
    {
        /// <summary>
        /// Converte array de bytes para um arquivo.
        /// </summary>
        /// <param name="fileName">diretório e nome do arquivo</param>
        /// <param name="byteArray">array de bytes do arquivo</param>
        /// <returns>Erro se aplicável</returns>
        public string ByteArrayparaArquivo(string fileName, byte[] byteArray)
        {
            string retorno = null;
            if (string.IsNullOrWhiteSpace(fileName))
                return retorno;

            if (byteArray == null || byteArray.Length == 0)
                return retorno;

            try
            {
                if (File.Exists(fileName))
                    File.Delete(fileName);

                using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                {
                    fs.Write(byteArray, 0, byteArray.Length);
                    fs.Close();
                    fs.Dispose();
                }
            }
            catch (Exception ex)
            {
                retorno = string.Format("{0}-{1}", "Rotina: ByteArrayparaArquivo: (LinearMonitor)",
                    (ex.InnerException ?? ex).Message);
            }

            return retorno;
        }

        /// <summary>
        /// Converte um arquivo para um array de bytes.
        /// </summary>
        /// <param name="fileName">Diretorio e nome do arquivo</param>
        /// <returns>Array de bytes do arquivo.</returns>
        public byte[] ArquivoparaByte(string fileName)
        {
            byte[] retorno = null;
            try
            {
                using (FileStream fs = File.OpenRead(fileName))
                {
                    using (BinaryReader binaryReader = new BinaryReader(fs))
                    {
                        retorno = binaryReader.ReadBytes((int)fs.Length);
                        fs.Close();
                        fs.Dispose();
                    }
                }
            }
            catch
            {
                throw;
            }

            return retorno;
        }
    }
}
