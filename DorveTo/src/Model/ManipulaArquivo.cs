/*
 * Appends values as lines to one text file and reads the whole file back, with the path fixed at
 * construction.
 */
using System.IO;
using System.Web;

namespace DorveTo.Model
{
    public class ManipulaArquivo
    {
        string arquivo;

        public ManipulaArquivo(string arquivo) 
        {
            this.arquivo = arquivo;
        }

        /// <summary>
        /// Each call opens the file in append mode, creating it if needed, writes the value's text
        /// plus a newline, and closes it.
        /// </summary>
        public void Escrever<T>(T conteudo)
        {
            StreamWriter sw;
            using (sw = new StreamWriter(arquivo, true))
            {
                sw.WriteLine(conteudo);
                sw.Close();
            }
        }
        public string Ler()
        {
            StreamReader sr;
            string conteudo = string.Empty;

            // A missing file gives an empty string instead of an exception.
            if (File.Exists(arquivo))
            {
                using (sr = new StreamReader(arquivo))
                {
                    conteudo = sr.ReadToEnd();
                    sr.Close();
                }
            }

            return conteudo;
        }
    }
}
