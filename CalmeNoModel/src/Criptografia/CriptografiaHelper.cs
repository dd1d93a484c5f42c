using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CalmeNo.Criptografia
{
    /// <summary>
    /// AES-256 of the stored tokens. Key and IV come from the password and salt of the settings
    /// CALMENO_CRIPTOGRAFIA_SENHA and CALMENO_CRIPTOGRAFIA_SALT (environment): the first 32 derived
    /// bytes are the key, the next 16 the IV; the text is UTF-16 and travels as Base64.
    /// </summary>
    public static class CriptografiaHelper
    {
        public static string Criptografar(string texto)
        {
            if (String.IsNullOrWhiteSpace(texto)) return "";

            using (Aes aes = CriarAes())
            using (MemoryStream ms = new MemoryStream())
            {
                byte[] dados = Encoding.Unicode.GetBytes(texto);
                using (CryptoStream cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    cs.Write(dados, 0, dados.Length);
                }
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        public static string Descriptografar(string texto)
        {
            if (String.IsNullOrWhiteSpace(texto)) return "";

            using (Aes aes = CriarAes())
            using (MemoryStream ms = new MemoryStream())
            {
                byte[] dados = Convert.FromBase64String(texto.Replace(" ", "+"));
                using (CryptoStream cs = new CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Write))
                {
                    cs.Write(dados, 0, dados.Length);
                }
                return Encoding.Unicode.GetString(ms.ToArray());
            }
        }

        private static Aes CriarAes()
        {
            string senha = Environment.GetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SENHA");
            string salt = Environment.GetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SALT");
            if (String.IsNullOrEmpty(senha) || String.IsNullOrEmpty(salt))
                throw new InvalidOperationException("Configure CALMENO_CRIPTOGRAFIA_SENHA e CALMENO_CRIPTOGRAFIA_SALT para gravar os tokens.");

            using (Rfc2898DeriveBytes deriveBytes = new Rfc2898DeriveBytes(senha, Encoding.ASCII.GetBytes(salt)))
            {
                Aes aes = Aes.Create();
                aes.Key = deriveBytes.GetBytes(32);
                aes.IV = deriveBytes.GetBytes(16);
                return aes;
            }
        }
    }
}
