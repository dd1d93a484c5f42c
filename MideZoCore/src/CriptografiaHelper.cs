using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace MideZo.Core
{
    /// <summary>
    /// Both methods derive key and IV from the same fixed password and salt. Text encrypted here
    /// decrypts only with those same values.
    /// </summary>
    public static class CriptografiaHelper
    {
        public static string Criptografar(string texto)
        {
            // Null, empty or whitespace input returns an empty string instead of ciphertext.
            if (String.IsNullOrWhiteSpace(texto)) return "";
            
            // Key is taken before IV because Rfc2898DeriveBytes continues one output stream: the
            // first 32 bytes form the key and the next 16 the IV. Descriptografar must keep this
            // order.
            string senha = "CRYPTO_PASSWORD_PLACEHOLDER";

            //pass: uma senha qualquer para criar a chave de criptografia
            //salt: cada letra ira corresponder ao numero em ASCII de um array de bytes 
            using (Rfc2898DeriveBytes deriveBytes = new Rfc2898DeriveBytes(senha,
                           Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")))
            {
                //transforma o texto em um array de bytes
                byte[] encryptedData = Encoding.Unicode.GetBytes(texto);

                //cria uma instancia do algoritimo de criptografia AES
                using (Aes aes = Aes.Create())
                {
                    //define o tamanho da chave de 256 bits (32 bytes * 8 bits)
                    aes.Key = deriveBytes.GetBytes(32);

                    //define o tamanho do bloco de criptografia de 128 bits (16 bytes * 8 bits)
                    aes.IV = deriveBytes.GetBytes(16);

                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (CryptoStream cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                        {
                            // The text is UTF-16, so 5 characters become 10 bytes. With the
                            // default PKCS7 padding these fill one 16-byte block, which becomes 24
                            // Base64 characters.
                            cs.Write(encryptedData, 0, encryptedData.Length);
                            // Closing flushes the final padded block into ms. Reading ms before
                            // this would lose it.
                            cs.Close();
                        }
                        texto = Convert.ToBase64String(ms.ToArray());
                    }
                }
            }

            return texto;
        }

        public static string Descriptografar(string texto)
        {
            if (String.IsNullOrWhiteSpace(texto)) return "";
            
            string senha = "CRYPTO_PASSWORD_PLACEHOLDER";

            //pass: uma senha qualquer para criar a chave de criptografia
            //salt: cada letra ira corresponder ao numero em ASCII de um array de bytes 
            using (Rfc2898DeriveBytes deriveBytes = new Rfc2898DeriveBytes(senha,
                        Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")))
            {
                // Spaces are turned back into '+', for input where a Base64 '+' was decoded as a
                // space.
                texto = texto.Replace(" ", "+");
                // Bad Base64 throws FormatException here. A wrong key or damaged data throws
                // CryptographicException when the stream closes.
                byte[] encryptedData = Convert.FromBase64String(texto);

                //cria uma instancia do algoritimo de criptografia AES
                using (Aes aes = Aes.Create())
                {
                    //define o tamanho da chave de 256 bits (32 bytes * 8 bits)
                    aes.Key = deriveBytes.GetBytes(32);

                    //define o tamanho do bloco de criptografia de 128 bits (16 bytes * 8 bits)
                    aes.IV = deriveBytes.GetBytes(16);

                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (CryptoStream cs = new CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Write))
                        {
                            cs.Write(encryptedData, 0, encryptedData.Length);
                            cs.Close();
                        }
                        // Decoded as UTF-16 to match Criptografar.
                        texto = Encoding.Unicode.GetString(ms.ToArray());
                    }
                }
            }

            return texto;
        }
    }
}
