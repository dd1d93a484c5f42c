/*
 * Static helpers, grouped in a partial Util class, that validate Brazilian document numbers,
 * postal codes, e-mail shape and EAN barcodes, trim strings, and convert numbers between dot and
 * comma formats. Other helpers work out a tax benefit value for an item and check or search NFC-e
 * numbering. They do this by querying monthly log tables and the inutilization range table through
 * DBHelper and BaseModel. The remaining helpers create, copy, write and delete files and folders
 * and drop database tables by name. The methods keep no shared state of their own: each opens what
 * it needs, and most turn exceptions into a logged message or a neutral return value.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using System.Data.SqlClient;
using EvneNex.Model;
using EvneNex.DB;
using System.Net.Sockets;
using System.Text;

namespace EvneNex
{
    public static partial class Util
    {
        /// <summary>
        /// Remove os acentos, caso haja, do texto informado, porém apenas os catacteres informados em outro parametro. Caso querira passar todas as letras
        /// Não deve-se utilizar este metodo.
        /// </summary>
        private static String RemoverAcentos(String Texto, String[] valores, String replacement)
        {
            // Starts from the original text so each replacement below works on the result of the
            // previous one; the order of valores therefore matters when one entry contains
            // another.
            string textoProcessado = Texto;
            try
            {
                foreach (var item in valores)
                {
                    // A null entry in valores makes item.ToString() throw, which lands in the
                    // catch and returns the untouched input.
                    textoProcessado = textoProcessado.Replace(item.ToString(), replacement);
                }

                return textoProcessado;
            }
            catch (Exception ex)
            {
                // On any failure the error is logged and the caller gets the original text back
                // rather than a partially replaced one.
                clsGeralBM.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "RemoverAcentos");
                return Texto;
            }
        }

        /// <summary>
        /// Extension that keeps at most iMaxLength characters from the start, e.g. "123456".Left(4)
        /// gives "1234"; null, empty and whitespace-only input all come back as an empty string.
        /// </summary>
        public static String Left(this string sValue, int iMaxLength)
        {
            if (string.IsNullOrEmpty(sValue))
                sValue = string.Empty;
            else if (string.IsNullOrWhiteSpace(sValue))
                sValue = string.Empty;
            else if (sValue.Length >= iMaxLength)
                sValue = sValue.Substring(0, iMaxLength);

            return sValue;
        }

        /// <summary>
        /// Extension that keeps the last iMaxLength characters, e.g. "123456".Right(4) gives
        /// "3456"; unlike Left, a whitespace-only string is returned unchanged.
        /// </summary>
        public static String Right(this string sValue, int iMaxLength)
        {
            //Check if the value is valid
            if (string.IsNullOrEmpty(sValue))
                sValue = string.Empty;
            else if (sValue.Length > iMaxLength)
                //Make the string no longer than the max length
                sValue = sValue.Substring(sValue.Length - iMaxLength, iMaxLength);

            //Return the string
            return sValue;
        }

        /// <summary>
        /// Chamada do método passando pelo BLL para calcular digito verificador da chave nfe informada
        /// </summary>
        /// <param name="chavenfe">Chave da Nuemração nfe</param>
        /// <returns></returns>
        public static int Calcula_DV(string chavenfe = "")
        {
            try
            {

                // Delegates the check-digit calculation to VelleTo.mdlGeral; any exception there
                // is swallowed and reported as 0, so callers cannot tell a failure from a real
                // digit 0.
                return VelleTo.mdlGeral.Calcula_DV(chavenfe);
            }
            catch (Exception ex)
            {
                return 0;
            }
        }

        /// <summary>
        /// Validates a CPF by stripping dots and dashes and recomputing both check digits with
        /// modulo 11; a null argument or any remaining non-digit character throws, since there is
        /// no catch here.
        /// </summary>
        public static bool ValidaCPF(string vrCPF)
        {
            string valor = vrCPF.Replace(".", "");
            valor = valor.Replace("-", "");

            // Only exactly eleven characters are accepted after stripping, so an unformatted
            // number or one with other separators left in fails here.
            if (valor.Length != 11)
                return false;

            bool igual = true;

            // Detects numbers made of one repeated digit, which would otherwise pass the
            // arithmetic below.
            for (int i = 1; i < 11 && igual; i++)
                if (valor[i] != valor[0])
                    igual = false;

            // The repeated-digit case and this one literal value are rejected before any
            // calculation.
            if (igual || valor == "12345678909")
            {
                return false;
            }


            int[] numeros = new int[11];

            for (int i = 0; i < 11; i++)
                numeros[i] =
                    int.Parse(
                        valor[i].ToString());

            int soma = 0;

            // First check digit: the nine base digits get weights 10 down to 2. For 111.444.777-35
            // the sum is 162, and 162 % 11 = 8, so the expected digit is 11 - 8 = 3.
            for (int i = 0; i < 9; i++)
                soma += (10 - i) * numeros[i];

            int resultado = soma % 11;

            // A remainder of 0 or 1 demands a check digit of 0; any other remainder demands 11
            // minus the remainder.
            if (resultado == 1 || resultado == 0)
            {
                if (numeros[9] != 0)
                {
                    return false;
                }

            }
            else if (numeros[9] != 11 - resultado)
            {
                return false;

            }


            soma = 0;

            // Second check digit: the first ten digits, now including the first check digit, get
            // weights 11 down to 2. In the same example the sum is 204, the remainder 6, and the
            // expected last digit 5.
            for (int i = 0; i < 10; i++)
                soma += (11 - i) * numeros[i];

            resultado = soma % 11;

            if (resultado == 1 || resultado == 0)
            {
                if (numeros[10] != 0)
                {
                    return false;
                }

            }
            else
            {
                if (numeros[10] != 11 - resultado)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Validates a CNPJ by stripping dots, slash and dash and recomputing both check digits
        /// with modulo 11; any parse or length problem is caught and returns false.
        /// </summary>
        public static bool ValidaCNPJ(string vrCNPJ)
        {
            string CNPJ = vrCNPJ.Replace(".", "");
            CNPJ = CNPJ.Replace("/", "");
            CNPJ = CNPJ.Replace("-", "");

            int[] digitos, soma, resultado;
            int nrDig;
            // Weight table read with two offsets: the first sum uses positions 1 to 12 of this
            // string, the second sum uses positions 0 to 12.
            string ftmt = "6543298765432";
            digitos = new int[14];
            soma = new int[2];
            soma[0] = 0;
            soma[1] = 0;
            resultado = new int[2];
            resultado[0] = 0;
            resultado[1] = 0;
            bool[] CNPJOk = new bool[2];
            CNPJOk[0] = false;
            CNPJOk[1] = false;

            try
            {
                // Only the first 14 characters are read; a shorter string makes Substring throw
                // into the catch, and characters after the fourteenth are never examined.
                for (nrDig = 0; nrDig < 14; nrDig++)
                {
                    digitos[nrDig] = int.Parse(CNPJ.Substring(nrDig, 1));
                    // Digits 0 to 11 feed the first sum and digits 0 to 12 feed the second, so the
                    // first check digit takes part in computing the second.
                    if (nrDig <= 11)
                        soma[0] += (digitos[nrDig] *
                        int.Parse(ftmt.Substring(nrDig + 1, 1)));
                    if (nrDig <= 12)
                        soma[1] += (digitos[nrDig] *
                        int.Parse(ftmt.Substring(nrDig, 1)));
                }

                // Same rule as the CPF check: a remainder of 0 or 1 requires 0 at position 12 or
                // 13, otherwise 11 minus the remainder.
                for (nrDig = 0; nrDig < 2; nrDig++)
                {
                    resultado[nrDig] = (soma[nrDig] % 11);

                    if ((resultado[nrDig] == 0) || (resultado[nrDig] == 1))
                        CNPJOk[nrDig] = (digitos[12 + nrDig] == 0);
                    else
                        CNPJOk[nrDig] = (
                        digitos[12 + nrDig] == (11 - resultado[nrDig]));
                }

                return (CNPJOk[0] && CNPJOk[1]);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The cep argument is passed by ref, so the caller's variable receives the value returned
        /// by RemoveTelefone even when validation fails.
        /// </summary>
        public static Boolean ValidaCEP(ref String cep)
        {

            cep = RemoveTelefone(cep);

            // After that call exactly eight characters are required.
            if (cep.Length != 8)
                return false;


            // An all-zero code is rejected explicitly, since it would satisfy the digit pattern
            // below.
            if (cep == "00000000")
                return false;

            // The pattern is not anchored, but with the length already fixed at eight it can only
            // match when all eight characters are digits.
            return Regex.IsMatch(cep, @"[0-9]{5}[0-9]{3}");
        }

        public static Boolean ValidaEmail(String email)
        {
            // Only checks for at least one non-@ character, an @, and at least one more character
            // anywhere in the string; a null argument makes Regex.IsMatch throw.
            return Regex.IsMatch(email, @"(?<user>[^@]+)@(?<host>.+)");
        }

        /// <summary>
        /// Calcula o código de barras EAN conforme parâmetro informado, retornando booleano se é válido ou não
        /// </summary>
        /// <param name="codigoBarra"></param>
        /// <returns></returns>
        public static Boolean CalculaEAN(string codigoBarra)
        {
            // Checks the last character of codigoBarra as a check digit over all the preceding
            // characters, reading each character as its code minus 48.
            int i, total;
            int totalParImpar = 0;
            int totalImpar = 0;


            for (i = 0; i < codigoBarra.Length - 1; i++)
            {
                // Positions are counted from 1, so characters at even positions (index 1, 3, ...)
                // are weighted by 3 and those at odd positions by 1. For "12345678" the odd total
                // is 1+3+5+7 = 16 and the weighted total is 6+12+18 = 36, giving 52.
                if (((i + 1) % 2) == 0)
                {
                    totalParImpar = totalParImpar + (((int)codigoBarra[i] - 48) * 3);
                }
                else
                {
                    totalImpar = totalImpar + ((int)codigoBarra[i] - 48);
                }
            }
            total = totalParImpar + totalImpar;


            int digitoVerificador;

            // Rounds the total up to the next multiple of ten, expressed in tens: 52 gives 6, so
            // the expected digit is 60 - 52 = 8 and "12345678" passes.
            if (((total % 10) != 0) && (total > 10))
            {
                digitoVerificador = (total / 10) + 1;
            }
            else if (total < 10)
            {
                // Totals below ten use one ten, so the expected digit is 10 minus the total; a
                // total of 0 expects 10, which no single digit can match.
                digitoVerificador = 1;
            }
            else
            {
                // A total that is already a multiple of ten, including exactly 10, expects a check
                // digit of 0.
                digitoVerificador = total / 10;
            }
            if (((((digitoVerificador * 10) - total)) != ((int)codigoBarra[codigoBarra.Length - 1]) - 48))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Formata número no padrão ABNT
        /// </summary>
        /// <param name="Valor">Valor a ser formatado</param>
        /// <returns></returns>
        public static decimal FormatABNT(string Valor)
        {
            // Convert.ToDecimal parses with the current culture, and decimal.Round without a mode
            // rounds midpoints to even, so 2.345 becomes 2.34 and 2.355 becomes 2.36.
            return decimal.Round(Convert.ToDecimal(Valor), 2);
        }

        /// <summary>
        /// Faz o truncamento do valor informado
        /// </summary>
        /// <param name="valor2">valor 2 casas</param>
        /// <returns></returns>
        public static String Truncar(string valor2)
        {
            // Parses before the try, so an unparsable string throws to the caller; the parsed
            // value is then cut, not rounded, to two decimals, e.g. 1.239 becomes 1.23.
            double valor = Convert.ToDouble(valor2);
            try
            {
                valor = valor * 100;
                valor = Math.Truncate(valor);
                valor = valor / 100;
            }
            catch (Exception e)
            {
            }
            // The result is formatted with the current culture, so the decimal separator of the
            // returned text follows the machine settings.
            return valor2 = valor.ToString();
        }

        /// <summary>
        /// Faz a substituição de pontuação para padrão XML e REPORT
        /// </summary>
        /// <param name="Entrada">string de entrada(texto ou valor)</param>
        /// <param name="Invert">FALSE para parar XML / TRUE para retornar Moeda</param>
        /// <returns></returns>
        public static String gVgPt(string Entrada, Boolean Invert = false)
        {
            // Empty input and the literal "0.00" both return an empty string before any swapping.
            if ((Entrada == "") || (Entrada == "0.00"))
                return "";

            // With Invert, commas become the character code 0 and dots become commas, e.g.
            // "1,234.56" becomes "1", then char 0, then "234,56"; without Invert the roles of dot
            // and comma are reversed. The old separator is replaced by that character, not
            // removed.
            if (Invert)
                return (Entrada.Replace(',', Chr(0)).Replace('.', ','));
            else
                return (Entrada.Replace('.', Chr(0)).Replace(',', '.'));
        }
        /// <summary>
        /// Keeps only digit characters, dots and commas, e.g. "R$ 1.234,56" becomes "1.234,56";
        /// char.IsDigit also accepts non-ASCII decimal digits, and a null argument throws.
        /// </summary>
        public static string RemoverLetras(string self)
        {
            return new string(self.Where(c => char.IsDigit(c) || c == '.' || c == ',').ToArray());
        }

        /// <summary>
        /// Converter formato para padrão XML
        /// </summary>
        /// <param name="Entrada">Valor em decimal</param>
        /// <param name="Invert">false para XML / true para moeda</param>
        /// <returns></returns>
        public static decimal gVgPt(decimal Entrada, Boolean Invert = false)
        {
            // Formats the value with the current culture, swaps separators in the text, and parses
            // it back with the current culture, so the result depends on the machine's number
            // format.
            string Temp = Convert.ToString(Entrada);
            if (Invert)
            {
                Temp.Replace(',', Chr(0));
                Entrada = Convert.ToDecimal(Temp.Replace('.', ','));
                return Entrada;
            }
            else
            {
                // Dots are first turned into character code 0 so that the following comma-to-dot
                // swap does not collide with them.
                Entrada = Convert.ToDecimal(Temp.Replace('.', Chr(0)).Replace(',', '.'));
                return Entrada;
            }
        }

        /// <summary>
        /// Converter formato para padrão XML
        /// </summary>
        /// <param name="Entrada">Valor em Double</param>
        /// <param name="Invert">false para XML / true para moeda</param>
        /// <returns></returns>
        public static Double gVgPt(Double Entrada, Boolean Invert = true)
        {
            // Same conversion as the decimal overload, but Invert defaults to true here, so a call
            // without the flag takes the comma branch.
            string Temp = Convert.ToString(Entrada);
            if (Invert)
            {
                Temp.Replace(',', Chr(0));
                Entrada = Convert.ToDouble(Temp.Replace('.', ','));
                return Entrada;
            }
            else
            {
                Entrada = Convert.ToDouble(Temp.Replace('.', Chr(0)).Replace(',', '.'));
                return Entrada;
            }
        }

        /// <summary>
        /// Casts a numeric code straight to a char; the cast keeps only the low 16 bits of the int.
        /// </summary>
        public static Char Chr(int codigo)
        {
            return (Char)codigo;
        }

        public static int Asc(String letra)
        {
            // Convert.ToChar(string) throws unless the string has exactly one character; the char
            // widens implicitly to its code as an int.
            return Convert.ToChar(letra);
        }

        /// <summary>
        /// Retorna valor de beneficio conforme CST
        /// </summary>
        /// <param name="sCST">CST</param>
        /// <param name="cTotalItem">Valor total do item</param>
        /// <param name="cRedBase">Valor da redução de base adquirido do CFOP</param>
        /// <param name="cAliq">Valor da Alíquota adquirido do CFOP</param>
        /// <param name="iES1_COD">Código do Item de venda</param>
        /// <param name="empresa">Código da filial</param>
        /// <returns></returns>
        public static decimal Valor_Beneficio(string sCST, decimal cTotalItem, decimal cRedBase, decimal cAliq, long iES1_COD, int empresa)
        {
            // Any exception, including a failed lookup or a division by zero, is swallowed and
            // yields zero.
            try
            {
                decimal aliq = new decimal(), Temp = new decimal();
                // CST values other than the ones listed reach the default branch and return zero.
                switch (sCST)
                {
                    // Ao informar o CST = 30,40,41,50,90 informar também o Valor do campo ICMS desonerado que igualmente deve bater com cálculo do resultado da conta. 
                    // Exemplo: Valor dos Itens que não tem a tributação normal do ICMS pela Operação ou atividade do Vendedor = NF-e; (Alíquota da Operação)/100 = Beneficio
                    //          Beneficio x Valor dos Itens (Componenetes da Venda) - Frete e Despesas Acessórias / [1-alíquota da Operação] = Desoneração do ICMS (vICMSDeson)
                    //          Valor dos Itens = Fórmula cTotalItem/(1- Beneficio)
                    case "30":
                    case "40":
                    case "41":
                    case "50":
                    case "90":
                    // For these CST values the rate comes from the database, not from the cAliq
                    // argument: the ICMS value tied to the item's entry code for that company.
                    using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        aliq = Convert.ToDecimal(DBHelper.LerNome("es1 inner join icms on es1.es1_icmsent = icms.codigo", "es1_cod = " + iES1_COD.ToString() + " and es1.es1_empresa = " + empresa.ToString(), "valor", "N", "", "", conn));

                        // A zero or missing rate leaves Temp at zero. With rate 18 and an item
                        // total of 100, 100 / (1 - 0.18) * 0.18 is about 21.95 before Util.Moeda.
                        if (aliq > 0)
                        {
                            
                            aliq = aliq / 100;
                            Temp = Util.Moeda(cTotalItem / (1 - aliq) * aliq, 2);
                        }
                        break;
                    }

                    //Regras antigos onde utilizava aliquota e%redução
                    case "20": case "70":
                        // Only runs when both the reduction and the rate taken from the CFOP are
                        // positive; otherwise the benefit stays zero.
                        if (cRedBase > 0 && cAliq > 0)
                        {
                            cRedBase = cRedBase / 100;
                            cAliq = cAliq / 100;
                            // Gross-up of the reduced tax: with total 100, reduction 40% and rate
                            // 18%, 100 * (1 - 0.18 * 0.6) / 0.82 - 100 is about 8.78.
                            Temp = Util.Moeda(cTotalItem * (1 - (cAliq * (1 - cRedBase))) / (1 - cAliq) - cTotalItem, 2);
                        }
                        break;
                    default:
                        break;
                }
                // A final two-place rounding with midpoints away from zero is applied whatever
                // Util.Moeda returned.
                return decimal.Round(Temp, 2, MidpointRounding.AwayFromZero);
            }
            catch (Exception ex)
            {
                return decimal.Zero;
            }
        }

        /// <summary>
        /// The same document without its xml declaration node.
        /// </summary>
        public static XmlDocument RemoveXMLDeclaration(XmlDocument xmlDoc)
        {
            // Only a declaration that is the first child is removed; a null document passes
            // through and is returned as null.
            if (xmlDoc?.FirstChild is XmlDeclaration declaracao)
                xmlDoc.RemoveChild(declaracao);
            return xmlDoc;
        }

        /// <summary>
        /// Parses the text, drops declaration nodes among the top-level children and returns the
        /// rest as a string; empty input and any parse failure both return an empty string.
        /// </summary>
        public static string RemoveXMLDeclaration(string strXML)
        {

            try
            {
                if (String.IsNullOrEmpty(strXML))
                    return "";

                var xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(strXML);
                // Remove the xml declaration
                // node, if it exists
                foreach (XmlNode node in xmlDoc)
                {
                    if (node.NodeType == XmlNodeType.XmlDeclaration)
                    {
                        xmlDoc.RemoveChild(node);
                    }
                }
                // InnerXml serializes the document without the removed declaration, so the output
                // starts at the next top-level node.
                return xmlDoc.InnerXml;
            }
            catch (Exception ex)
            {
                return "";
            }
        }

        /// <summary>
        /// Faz a validação da numeração informada para inutilização
        /// </summary>
        /// <param name="iFilial">Filial da inutilização</param>
        /// <param name="iSerie">Número da serie da inutilização</param>
        /// <param name="lFaixaIni">Número inicial da inutilização</param>
        /// <param name="lFaixaFinal">Faixa Final validada da inutilização</param>
        /// <returns></returns>
        public static Boolean ValidaFaixaNumeracao(int iFilial, int iSerie, int iCaixa, Int64 lFaixaIni, ref Int64 lFaixaFinal, Boolean ExibirMensagem = true)
        {
            // Searches up to three monthly log tables, starting with the current month, for the
            // highest number sold on this series and till, and compares it with the requested
            // range. lFaixaFinal is by ref and may be lowered to that number.
            try
            {
                string sErro = "";
                Int64 valorFinal = 0;
                bool localizado = false;
                int iContador = 1;
                var dtReferencia = Convert.ToDateTime(DateTime.Now);
                while (!localizado)
                {
                    // The counter reaches 4 only after three months were tried without ending the
                    // search, which aborts with an optional message.
                    if (iContador == 4)
                    {
                        sErro = "Não foi possível localizar nas tabelas do WSLinear dos últimos três meses, registro de numeração da respectiva série/caixa.";
                        sErro += "\nNão será possível continuar o processo de inutilização.";
                        if (ExibirMensagem)
                            MessageBox.Show(sErro, "WSLinear");
                        return false;
                    }
                    else
                    {
                        // The table name joins the store code padded to three digits with the
                        // reference month as yyMM. A query result that cannot be parsed leaves
                        // valorFinal at 0, which counts as nothing found for that month.
                        Int64.TryParse(DBHelper.LerNome("log" + string.Format("{0:D3}", iFilial) + "cfe" + dtReferencia.ToString("yyMM"), "serie = '" + iSerie.ToString() + "' and caixa = " + string.Format("{0:D3}", iCaixa), "max(num_cfe) as numero"), out valorFinal);
                        // The requested end lies beyond the highest number sold, so the user is
                        // asked to lower it to that number; without a message box this case is
                        // simply refused.
                        if (valorFinal > 0 && lFaixaFinal > valorFinal)
                        {
                            localizado = true;
                            sErro = "Atenção a numeração final (" + lFaixaFinal.ToString() + ") está maior que ";
                            sErro += "a maior numeração vendida registrada (" + valorFinal.ToString() + ").\n\nPara continuar, ";
                            sErro += "será necessário utilizar a numeração final de inutilização como " + valorFinal.ToString() + ". Confirma alteração?";

                            if (ExibirMensagem)
                            {
                                if (MessageBox.Show(sErro, "WSLinear", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                                {
                                    return false;
                                }
                                else
                                {
                                    lFaixaFinal = valorFinal;
                                    // localizado is already true, so continue goes back to the
                                    // loop test, leaves the loop and returns true with the lowered
                                    // end; the range-size check below is not reached on this path.
                                    continue;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }

                        // The range may span at most 1000 numbers: start 100 with end 1100 passes,
                        // while end 1101 is refused.
                        if (lFaixaFinal - lFaixaIni > 1000)
                        {
                            if (ExibirMensagem)
                            {
                                MessageBox.Show("Atenção, a faixa numeração não pode conter mais de 1000 (mil) numerações a inutilizar!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                MessageBox.Show("Inutilize a faixa por intervalos menores manualmente!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            }
                            localizado = false;
                            return false;
                        }
                        else
                        {
                            // Only a highest number strictly greater than the requested end ends
                            // the search; an equal or zero value moves the search one month back.
                            if (valorFinal > 0 && valorFinal > lFaixaFinal)
                                localizado = true;
                            else
                            {
                                iContador++;
                                dtReferencia = dtReferencia.AddMonths(-1);
                                continue;
                            }
                        }
                    }
                }
                return true;

            }
            catch (Exception ex)
            {
                // Rethrows unchanged, so database errors reach the caller instead of becoming
                // false.
                throw;
            }
        }

        /// <summary>
        /// Builds a list of numbering gaps for one month in one of two ways, chosen by ExibeProt.
        /// With ExibeProt set it lists the ranges already recorded in wslinear_fxinut. Otherwise it
        /// walks the numbers of each series, till and store in NomeTabela and collects the runs of
        /// missing numbers.
        /// </summary>
        public static List<Model.WSLacuna> PesquisarSaltosNumeracao_old(string NomeTabela, int iFilialLacuna, Boolean ExibeProt, DateTime datames)
        {
            try
            {
                WSLacuna salto;
                string wQuery = "";
                Int64 iInicial = 0;
                // Start and end of the gap currently being built; a start of 0 means no gap is
                // open.
                Int64 iNumSaltoIni = 0;
                Int64 iNumSaltoFim = 0;
                string subC = "";
                string dataSaltoFinal = "";
                bool okData = false;

                List<Model.WSLacuna> retorno = new List<Model.WSLacuna>();

                using (var bd = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {

                    // subC is appended after an existing WHERE, while dataSaltoFinal starts its
                    // own WHERE; the store column is filial in the range table and loja in the
                    // emission table.
                    if (iFilialLacuna > 0)
                    {
                        if (ExibeProt)
                        {
                            subC = " AND filial = " + iFilialLacuna.ToString();
                            dataSaltoFinal = " Where filial = " + iFilialLacuna.ToString();
                        }
                        else
                        {
                            subC = " and loja = " + iFilialLacuna.ToString();
                            dataSaltoFinal = " Where loja = " + iFilialLacuna.ToString();
                        }

                        subC = subC + " AND YEAR(DATA) = " + datames.ToString("yyyy") + " AND MONTH(DATA) = " + datames.ToString("MM");
                        dataSaltoFinal = dataSaltoFinal + " AND YEAR(DATA) = " + datames.ToString("yyyy") + " AND MONTH(DATA) = " + datames.ToString("MM");
                    }
                    else
                    {
                        // With no store given, only the year and month filter is applied, so every
                        // store is included.
                        subC = subC + " AND YEAR(DATA) = " + datames.ToString("yyyy") + " AND MONTH(DATA) = " + datames.ToString("MM");
                        dataSaltoFinal = " Where YEAR(DATA) = " + datames.ToString("yyyy") + " AND MONTH(DATA) = " + datames.ToString("MM");
                    }

                    if (ExibeProt)
                    {
                        // Lists ranges that have either a protocol or an inutilization XML stored,
                        // filtered by store and month through subC.
                        wQuery = "SELECT * FROM wslinear_fxinut where (nProt != '' or XMLNFCE_INUT !='')" + subC + " ORDER BY filial, caixa, serie";
                        DataTable dtlegenda = BaseModel.ExecutaQueryDT(wQuery, bd);
                        foreach (DataRow ds in dtlegenda.Rows)
                        {
                            salto = new Model.WSLacuna();
                            salto.iSerieNFCe = Convert.ToInt32(ds["serie"]);
                            salto.nCaixa = Convert.ToInt32(ds["caixa"]);
                            salto.nLojaNFCe = Convert.ToInt32(ds["filial"]);
                            salto.lNumNFCeIni = Convert.ToInt32(ds["numini"]);
                            salto.lNumNFCeFin = Convert.ToInt32(ds["numfim"]);
                            if (ds["nProt"].ToString() != "")
                                salto.protocolo = ds["nProt"].ToString();
                            else if (ds["XMLNFCE_INUT"].ToString() != "")
                                salto.protocolo = "123"; //Utilizado para fazer carregar da tabela de prorrogação
                            retorno.Add(salto);
                        }
                        dtlegenda.Dispose();
                    }
                    else
                    {
                        // One row per series, till and store combination, giving the lowest and
                        // highest number emitted in the month; each group is scanned separately
                        // below.
                        wQuery = "SELECT ws.serie, ws.caixa, ws.loja, MIN(ws.num_nfce) AS menor,Max(ws.num_nfce) AS maior FROM " + NomeTabela + " ws " + dataSaltoFinal + " GROUP BY ws.serie, ws.caixa, ws.loja ORDER BY serie, num_nfce";
                        DataTable Serie = BaseModel.ExecutaQueryDT(wQuery, bd);
                        foreach (DataRow dtlegenda in Serie.Rows)
                        {
                            ////busca conforme subtituição acima a numeração inicial e final nfce do xml emitido
                            wQuery = "select serie, caixa, loja, num_nfce from " + NomeTabela + " ws Where serie = " + dtlegenda["serie"] + " and caixa = " + dtlegenda["caixa"] + " and loja = " + dtlegenda["loja"] + subC + " ORDER BY num_nfce";
                            DataTable dtNumerosEmitidos = BaseModel.ExecutaQueryDT(wQuery, bd);

                            ////se exitir algo executa salto
                            if (dtNumerosEmitidos != null && dtNumerosEmitidos.Rows.Count > 0)
                            {
                                //inicia busca de salto na sequencia, do número inicial até o número final válido
                                iInicial = Convert.ToInt64(dtlegenda["menor"]);

                                // Scans every number from the group's lowest to its highest; one
                                // extra query runs for each missing number, so wide ranges with
                                // many gaps cost many round trips.
                                for (; iInicial <= Convert.ToInt64(dtlegenda["maior"]); iInicial++)
                                {
                                    //caso ele localize quantidade dentro da faixa filtrada acima execute o if
                                    if (dtNumerosEmitidos.Select("num_nfce = " + iInicial.ToString()).Count() == 0)
                                    {
                                        //Buscando nos dados de código inutilizados, caso não retornar analisa proximo passo no else
                                        wQuery = "select serie, caixa, loja, nprot, numini, numfim from wslinear_fxinut where caixa = " + Convert.ToInt32(dtlegenda["caixa"]) + " and serie = " + Convert.ToInt32(dtlegenda["serie"]) + " and filial = " + Convert.ToInt32(dtlegenda["loja"]) + " and " + iInicial.ToString() + " between NUMINI and NUMFIM";
                                        DataTable dtProt = BaseModel.ExecutaQueryDT(wQuery, bd);

                                        //verifica se obteve dados
                                        if (dtProt.Rows.Count > 0)
                                        {
                                            //buscando numero salto anterior e adicionando na lista
                                            if (iNumSaltoIni > 0 && iNumSaltoFim > 0)
                                            {
                                                salto = new Model.WSLacuna();
                                                salto.iSerieNFCe = Convert.ToInt32(dtlegenda["serie"]);
                                                salto.nCaixa = Convert.ToInt32(dtlegenda["caixa"]);
                                                salto.nLojaNFCe = Convert.ToInt32(dtlegenda["loja"]);
                                                salto.lNumNFCeIni = iNumSaltoIni;
                                                salto.lNumNFCeFin = iNumSaltoFim;
                                                salto.protocolo = "";
                                                if (!retorno.Contains(salto))
                                                {
                                                    // Find compares range, till, store and series, so
                                                    // the same gap for the same group is added once even
                                                    // when Contains does not match another instance.
                                                    if (retorno.Find(x => x.lNumNFCeIni == salto.lNumNFCeIni &&
                                                                          x.lNumNFCeFin == salto.lNumNFCeFin &&
                                                                          x.nCaixa == salto.nCaixa &&
                                                                          x.nLojaNFCe == salto.nLojaNFCe &&
                                                                          x.iSerieNFCe == salto.iSerieNFCe) == null)
                                                        retorno.Add(salto);
                                                }
                                                iNumSaltoIni = 0;
                                                iNumSaltoFim = 0;
                                            }
                                            else
                                            {
                                                if (ExibeProt)
                                                {
                                                    okData = false;
                                                    //caso queira exibir protocolo adiciona na lista
                                                    foreach (DataRow ds in dtProt.Rows)
                                                    {
                                                        if (string.IsNullOrEmpty(ds["nProt"].ToString()) == false)
                                                        {
                                                            salto = new Model.WSLacuna();
                                                            salto.iSerieNFCe = Convert.ToInt32(dtlegenda["serie"]);
                                                            salto.nCaixa = Convert.ToInt32(dtlegenda["caixa"]);
                                                            salto.nLojaNFCe = Convert.ToInt32(dtlegenda["loja"]);
                                                            salto.lNumNFCeIni = Convert.ToInt64(ds["numini"]);
                                                            salto.lNumNFCeFin = Convert.ToInt64(ds["numfim"]);
                                                            salto.protocolo = ds["nProt"].ToString();
                                                            if (!retorno.Contains(salto))
                                                            {
                                                                if (retorno.Find(x => x.lNumNFCeIni == salto.lNumNFCeIni &&
                                                                                      x.lNumNFCeFin == salto.lNumNFCeFin &&
                                                                                      x.nCaixa == salto.nCaixa &&
                                                                                      x.nLojaNFCe == salto.nLojaNFCe &&
                                                                                      x.iSerieNFCe == salto.iSerieNFCe) == null)
                                                                    retorno.Add(salto);
                                                            }
                                                            iNumSaltoIni = 0;
                                                            iNumSaltoFim = 0;
                                                            okData = true;
                                                        }

                                                    }
                                                    if (okData == false)
                                                        iNumSaltoFim++;
                                                }
                                                else
                                                {
                                                    ////incrementa o próximo número
                                                    iNumSaltoFim++;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            //Buscando nos dados de código inutilizados, caso não retornar analisa proximo passo no else
                                            dtProt = BaseModel.ExecutaQueryDT(wQuery, bd);

                                            if (dtProt.Rows.Count > 0)
                                            {
                                                if (iNumSaltoIni > 0 && iNumSaltoFim > 0)
                                                {
                                                    salto = new Model.WSLacuna();
                                                    salto.iSerieNFCe = Convert.ToInt32(dtlegenda["serie"]);
                                                    salto.nCaixa = Convert.ToInt32(dtlegenda["caixa"]);
                                                    salto.nLojaNFCe = Convert.ToInt32(dtlegenda["loja"]);
                                                    salto.lNumNFCeIni = iNumSaltoIni;
                                                    salto.lNumNFCeFin = iNumSaltoFim;
                                                    salto.protocolo = "";
                                                    if (!retorno.Contains(salto))
                                                    {
                                                        if (retorno.Find(x => x.lNumNFCeIni == salto.lNumNFCeIni &&
                                                                              x.lNumNFCeFin == salto.lNumNFCeFin &&
                                                                              x.nCaixa == salto.nCaixa &&
                                                                              x.nLojaNFCe == salto.nLojaNFCe &&
                                                                              x.iSerieNFCe == salto.iSerieNFCe) == null)
                                                            retorno.Add(salto);
                                                    }
                                                    iNumSaltoIni = 0;
                                                    iNumSaltoFim = 0;
                                                }
                                            }
                                            //caso não retornar analisa o salto posterior a este. Caso exista salto e queira mostrar protocolo executar
                                            else
                                            {
                                                // First missing number not covered by any recorded
                                                // range: the gap opens and closes at this number.
                                                if (iNumSaltoIni == 0)
                                                {
                                                    iNumSaltoIni = iInicial;
                                                    iNumSaltoFim = iInicial;
                                                }
                                                else
                                                {
                                                    // A gap that has grown to 1000 numbers or more from
                                                    // its start is closed at the current number and
                                                    // emitted, so gaps are split into chunks. Otherwise
                                                    // the end moves up by one.
                                                    if ((iNumSaltoIni > 0 && iNumSaltoFim > 0) && (iInicial - iNumSaltoIni >= 1000))
                                                    {
                                                        salto = new Model.WSLacuna();
                                                        salto.iSerieNFCe = Convert.ToInt32(dtlegenda["serie"]);
                                                        salto.nCaixa = Convert.ToInt32(dtlegenda["caixa"]);
                                                        salto.nLojaNFCe = Convert.ToInt32(dtlegenda["loja"]);
                                                        salto.lNumNFCeIni = iNumSaltoIni;
                                                        salto.lNumNFCeFin = iInicial;
                                                        salto.protocolo = "";

                                                        if (!retorno.Contains(salto))
                                                        {
                                                            if (retorno.Find(x => x.lNumNFCeIni == salto.lNumNFCeIni &&
                                                                                  x.lNumNFCeFin == salto.lNumNFCeFin &&
                                                                                  x.nCaixa == salto.nCaixa &&
                                                                                  x.nLojaNFCe == salto.nLojaNFCe &&
                                                                                  x.iSerieNFCe == salto.iSerieNFCe) == null)
                                                                retorno.Add(salto);
                                                        }

                                                        iNumSaltoIni = 0;
                                                        iNumSaltoFim = 0;
                                                    }
                                                    else
                                                        iNumSaltoFim++;
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Reaching an emitted number closes the open gap. With 1,
                                        // 2, 5 and 6 emitted, numbers 3 and 4 form a gap that is
                                        // closed here when 5 is reached.
                                        if (iNumSaltoIni != 0 && iNumSaltoFim != 0)
                                        {
                                            salto = new Model.WSLacuna();
                                            salto.iSerieNFCe = Convert.ToInt32(dtlegenda["serie"]);
                                            salto.nCaixa = Convert.ToInt32(dtlegenda["caixa"]);
                                            salto.nLojaNFCe = Convert.ToInt32(dtlegenda["loja"]);
                                            salto.lNumNFCeIni = iNumSaltoIni;
                                            salto.lNumNFCeFin = iNumSaltoFim;
                                            // Checks for a recorded range with exactly the same
                                            // start and end; a gap with no such match is added
                                            // with an empty protocol.
                                            wQuery = "select nProt from wslinear_fxinut where caixa = " + salto.nCaixa + " and serie = " + salto.iSerieNFCe + " and filial = " + salto.nLojaNFCe + " and numini = " + salto.lNumNFCeIni + " and numfim = " + salto.lNumNFCeFin;
                                            DataTable dtProt = BaseModel.ExecutaQueryDT(wQuery, bd);
                                            if (dtProt.Rows.Count == 0)
                                            {
                                                salto.protocolo = "";
                                                retorno.Add(salto);
                                            }
                                            else
                                            {
                                                foreach (DataRow ds in dtProt.Rows)
                                                {
                                                    if (string.IsNullOrEmpty(ds["nProt"].ToString()) == false)
                                                    {
                                                        if (ExibeProt)
                                                        {
                                                            salto.protocolo = ds["nProt"].ToString();
                                                            retorno.Add(salto);
                                                        }
                                                    }
                                                }

                                            }
                                        }
                                        // The gap markers are cleared after every emitted number,
                                        // whether or not a gap was open.
                                        iNumSaltoIni = 0;
                                        iNumSaltoFim = 0;
                                    }
                                }
                            }
                            if (dtNumerosEmitidos != null)
                                dtNumerosEmitidos.Dispose();
                        }
                        Serie.Dispose();
                    }
                }
                // Gaps still open when a group's scan reaches its highest number are not added;
                // the markers carry over to the next group.
                return retorno;

            }


            catch (Exception ex)
            {
                // Failures are logged and return null rather than an empty list, so callers must
                // check for null.
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "PesquisarSaltosNumeracao");
                return null;
            }
        }

        /// <summary>
        /// Remove tabelas temporárias
        /// </summary>
        /// <param name="nomeTabela">Nome da tabela temporária</param>
        /// <returns></returns>
        public static Boolean RemoverTabelaTemporaria(String nomeTabela)
        {
            try
            {
                // Loads the connection configuration first when the database name is not yet
                // known, since the query below filters on it.
                if (String.IsNullOrEmpty(Repositorio.Ini.NomeBanco))
                {
                    DBHelper.CarregaConfiguracoes();
                }

                // Finds tables in the configured schema whose names contain nomeTabela, with the
                // fragment escaped by MySqlHelper.EscapeString; each match is dropped below.
                string sSQLs = "select table_name from information_schema.tables where table_schema = '" + Repositorio.Ini.NomeBanco + "' and table_name like '%" + MySql.Data.MySqlClient.MySqlHelper.EscapeString(nomeTabela ?? "") + "%'";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rdr = DBHelper.RecuperaReader(sSQLs, conn))
                    {
                        while (rdr.Read())
                        {
                            // Each matching table is dropped in turn; a failure on any one goes to
                            // the catch, leaving earlier drops done and returning false.
                            DBHelper.ExecutaInstrucaoSQL("drop table if exists " + rdr["table_name"]);
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                CriarLog("Erro ao remover tabela: " + nomeTabela + " erro: " + e.Message + " / " + e.StackTrace, "Util", "RemoverTabelaTemporaria");
                return false;
            }


        }

        /// <summary>
        /// Copies a file into the RX folder of the store, creating that folder first; an existing
        /// file with the same name is overwritten.
        /// </summary>
        public static void EnviarArquivoRX(int loja, FileInfo arquivo)
        {
            try
            {
                String caminhoRX = GetPathPastaRX(loja);

                if (!Directory.Exists(caminhoRX))
                {
                    Directory.CreateDirectory(caminhoRX);
                }

                // Creates the source folder when it is absent; in that case the file cannot exist,
                // so the method falls through to the log below and copies nothing.
                if (!Directory.Exists(arquivo.DirectoryName))
                {
                    Directory.CreateDirectory(arquivo.DirectoryName);
                }

                string arquivoRx = caminhoRX + @"\" + arquivo.Name;

                if (File.Exists(arquivo.FullName))
                {
                    File.Copy(arquivo.FullName, arquivoRx, true);
                }
                else
                {
                    CriarLog("Arquivo não encontrado no diretório " + arquivo.FullName + ", não será enviado ao RX", "Util", "EnviarArquivoRX");
                }

            }
            catch (Exception e)
            {
                CriarLog("Erro ao enviar arquivo: " + e.Message + " / " + e.StackTrace, "Util", "EnviarArquivoRX");
                // Errors are logged and then rethrown, so callers still see the exception.
                throw;
            }
        }

        public static Boolean VerificarProtocoloXML(Model.WSStatus _status, XmlDocument _xml, CodigoModelo _modelo = CodigoModelo.NFCe)
        {
            try
            {
                // Delegates to Model.ValidacaoXML with an empty string as the third argument;
                // exceptions there are logged and reported as false.
                return Model.ValidacaoXML.VerificarProtocoloXML(_status, _xml, "", _modelo);
            }

            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "VerificarProtocoloXML", false, true);

                return false;
            }

        }

        /// <summary>
        /// Reports a till as active when its last record in wslinear_cxlive is dated today and its
        /// time falls within the last 1800 seconds (thirty minutes) up to now.
        /// </summary>
        public static bool ValidaCaixaAtivo(int caixa, int filial)
        {
            try
            {
                var _ip = Dns.GetHostEntry(Environment.MachineName).AddressList;

                DataTable dtc;

                bool resultCaixa = false;
                // Both flags are computed in SQL as 1 or 0, so the check uses the database
                // server's clock, not the local one.
                string SQLstr = "SELECT ws.ipcaixa, c.caixa,c.filial, IF(CURRENT_DATE()= DATE(datahora),1,0) AS okData, IF (TIME(datahora) BETWEEN SEC_TO_TIME(TIME_TO_SEC(CURRENT_TIME())-1800) AND CURRENT_TIME(),1,0) AS okHora ";
                SQLstr = SQLstr + "FROM cadecf c ";
                SQLstr = SQLstr + "LEFT OUTER ";
                // The left join still returns the till row when it has no live record, but then
                // both flags come out as 0 and the till is not active.
                SQLstr = SQLstr + "JOIN wslinear_cxlive ws ON ws.caixa = c.caixa ";
                SQLstr = SQLstr + "WHERE c.caixa = " + caixa + " AND c.filial = " + filial + "";
                dtc = BaseModel.ExecutaQueryDT(SQLstr);
                if (dtc != null)
                {
                    if (dtc.Rows.Count != 0)
                    {
                        foreach (DataRow ds in dtc.Rows)
                        {
                            // One row with both flags set is enough; the loop stops there.
                            if (Convert.ToInt32(ds["okhora"]) == 1 && Convert.ToInt32(ds["okdata"]) == 1)
                            {
                                resultCaixa = true;
                                break;
                            }
                            resultCaixa = false;

                        }
                    }
                }
                dtc.Dispose();
                return resultCaixa;

            }
            catch (Exception ex)
            {
                // Any failure, including a database error, reports the till as inactive.
                return false;
            }
        }

        public static string RetornarDiretorioPendenteProcessamento(int _loja)
        {
            // The base directory is concatenated without adding a separator, so the path is only
            // well formed if the base already ends with one.
            string diretorio = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento";
            // The store code is padded to three digits, so store 7 gives a folder named LJ007
            // under NFCe\PendenteProcessamento; the folder is created when missing.
            diretorio = string.Format(diretorio + "\\LJ{0}", string.Format("{0:000}", _loja));

            if (!Directory.Exists(diretorio))
            {
                Directory.CreateDirectory(diretorio);
            }

            return diretorio;

        }

        /// <summary>
        /// Maps a file type to the suffix added to its XML file name; each suffix ends with a
        /// period, so whatever the caller appends follows it, and unlisted types get an empty
        /// string.
        /// </summary>
        public static string RetornarSufixoXML(TipoArquivo _tipoArquivo)
        {
            string sufixo = "";

            switch (_tipoArquivo)
            {
                case TipoArquivo.Autorizacao:
                    sufixo = "-procNFe.xml.";
                    break;
                case TipoArquivo.Contingencia:
                    sufixo = "-ContOff.xml.";
                    break;
                case TipoArquivo.Pendente:
                    sufixo = "-Pendente.xml.";
                    break;
                case TipoArquivo.Cancelamento:
                    sufixo = "-CancNFe.xml.";
                    break;
                default:
                    break;
            }

            return sufixo;
        }

        /// <summary>
        /// Returns true whether or not the file existed; any IO or permission error is rethrown to
        /// the caller.
        /// </summary>
        public static bool RemoverArquivo(string caminhoArquivo)
        {
            try
            {
                if (File.Exists(caminhoArquivo))
                {
                    File.Delete(caminhoArquivo);
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Refuses empty content with false before touching the disk; otherwise it replaces any
        /// existing file with the given content.
        /// </summary>
        public static bool SalvarArquivo(string caminhoArquivo, string conteudoArquivo)
        {
            try
            {
                if (String.IsNullOrEmpty(conteudoArquivo))
                {
                    return false;
                }

                // Runs ValidaPath on the target folder before writing.
                ValidaPath(Path.GetDirectoryName(caminhoArquivo));

                if (File.Exists(caminhoArquivo))
                {
                    // The old file is deleted first, so if the write below then fails the previous
                    // content is already gone.
                    File.Delete(caminhoArquivo);
                }

                // O uso do comando ansi gera uma inconsistência no padrão do XML, por isso da escolha pela usabilidade de UTF8//
                var enc = new System.Text.UTF8Encoding(false);

                // The false argument to UTF8Encoding turns off the byte order mark, so the file
                // starts directly with the content.
                File.WriteAllText(caminhoArquivo, conteudoArquivo, enc);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
