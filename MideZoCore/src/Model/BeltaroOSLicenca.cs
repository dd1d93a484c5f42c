using System;
using System.Globalization;
using System.Text;
using System.Runtime.Serialization;
using System.Runtime.Caching;

namespace MideZo.Core.Model
{
    [DataContract]
    internal class BeltaroOSLicenca
    {
        [DataMember(Name = "licenca")]
        public string Licenca { get; set; }

        [DataMember(Name = "dataexpira")]
        public string DataExpiracao { get; set; }

        [DataMember(Name = "tipo")]
        public string DescricaoTipoSistema { get; set; }

        /// <summary>
        /// Has no DataMember, so it is left out of the serialized contract; DescricaoTipoSistema
        /// carries its text form instead.
        /// </summary>
        public byte TipoSistema { get; set; }

        [DataMember(Name = "customer_cnpj")]
        public string CnpjCliente { get; set; }


        /// <summary>
        /// Sets expiration exactly quantidadeDias after cliente.DataAtual, with no weekend
        /// adjustment, unlike the other constructor.
        /// </summary>
        public BeltaroOSLicenca(BeltaroOSCliente cliente, MysqlControl mysqlControl, int quantidadeDias)
        {
            var dataExpiracao = cliente.DataAtual.AddDays(quantidadeDias);
            InicializaAtributos(cliente, mysqlControl, dataExpiracao);
        }

        /// <summary>
        /// Uses cliente.DiasLicenca and, through GerarDataExpiracao, moves a date that falls on
        /// Saturday or Sunday to the following Monday.
        /// </summary>
        public BeltaroOSLicenca(BeltaroOSCliente cliente, MysqlControl mysqlControl)
        {
            var dataExpiracao = GerarDataExpiracao(cliente, cliente.DiasLicenca);
            InicializaAtributos(cliente, mysqlControl, dataExpiracao);
        }

        private void InicializaAtributos(BeltaroOSCliente cliente, MysqlControl mysqlControl, DateTime dataExpiracao)
        {
            try
            {
                // The "hh" specifier gives a 12-hour clock, so the hour is 01–12; GerarChave adds
                // 11, which keeps the hour field at two digits (12–23).
                var hora = cliente.DataAtual.ToString("hhmmss");

                DataExpiracao = dataExpiracao.ToString("dd/MM/yyyy");
                // TipoSistema must be set before the next line, because
                // RecuperaDescricaoTipoSistema reads it to pick the description.
                TipoSistema = cliente.TipoSistemaFormatado();
                DescricaoTipoSistema = RecuperaDescricaoTipoSistema();
                CnpjCliente = mysqlControl.Cnpj;

                Licenca = GerarChave(mysqlControl.Cnpj, hora, dataExpiracao, cliente.DataAtual, TipoSistema);
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Reverses the hex step of GerarChave: it reads nine 4-character groups from the first 36
        /// characters, strips the 'X' padding, parses each group as hexadecimal and writes it back
        /// as a zero-padded 4-digit decimal, so "19XX" becomes 25 and then "0025". A group that
        /// fails to parse leaves numeroHex at 0 and yields "0000". An empty key returns "", and a
        /// key shorter than 36 characters makes Substring throw.
        /// </summary>
        private static string DesmontarChave(string chave)
        {
            if (chave.Length == 0)
                return "";

            using (MemoryCache cache = MemoryCache.Default)
            {
                if (cache.Contains(chave))
                {
                    // A cache hit returns the 36-digit string decoded earlier without parsing
                    // again.
                    return cache.Get(chave).ToString();
                }
                else
                {
                    var retorno = new StringBuilder();
                    string chaveDescriptografada;

                    for (var i = 0; i < 36; i = i + 4)
                    {
                        chaveDescriptografada = chave.Substring(i, 4).Replace("X", string.Empty);

                        long numeroHex;
                        long.TryParse(chaveDescriptografada, NumberStyles.HexNumber, null, out numeroHex);

                        chaveDescriptografada = string.Format("{0:0000}", numeroHex);

                        retorno.Append(chaveDescriptografada);
                    }

                    var valorChave = retorno.ToString();

                    //gravar na memoria o valor. validade 1 minuto
                    cache.Add(chave, valorChave, DateTimeOffset.Now.AddMinutes(1));

                    return valorChave;
                }
            }
        }

        /// <summary>
        /// Takes the first 14 decoded digits and undoes the substitution made in GerarChave, where
        /// the last three digits record which digit stood in for 0, 1 and 2. For example, with
        /// trailing digits "573", every 5 becomes 0, then every 7 becomes 1, then every 3 becomes
        /// 2. Returns "" for an empty key.
        /// </summary>
        public static string RecuperarCNPJ(string chave)
        {
            var dadosDescriptografados = DesmontarChave(chave);

            if (dadosDescriptografados.Length <= 0)
                return "";

            var cnpj = dadosDescriptografados.Substring(0, 14);
            var indice = dadosDescriptografados.Substring(dadosDescriptografados.Length - 3, 3);
            var indiceUm = indice[0];
            var indiceDois = indice[1];
            var indiceTres = indice[2];

            cnpj = cnpj.Replace(indiceUm, '0').Replace(indiceDois, '1').Replace(indiceTres, '2');

            return cnpj;
        }

        /// <summary>
        /// Decoded digits 14–19 hold day+20, month+19 and two-digit year+35, and subtracting the
        /// offsets gives the date back. Example: "253160" gives day 25−20=5, month 31−19=12 and
        /// year 60+1965=2025, which is 5 December 2025. An empty key returns DateTime.MinValue.
        /// Digits that produce an invalid day or month make the DateTime constructor throw.
        /// </summary>
        public static DateTime RecuperarDataExpiracao(string chave)
        {
            var dadosDescriptografados = DesmontarChave(chave);

            if (chave.Length <= 0)
                return DateTime.MinValue;

            var dia = dadosDescriptografados.Substring(14, 2);
            var mes = dadosDescriptografados.Substring(16, 2);
            var ano = dadosDescriptografados.Substring(18, 2);

            int.TryParse(dia, out var dataDia);
            int.TryParse(mes, out var dataMes);
            int.TryParse(ano, out var dataAno);

            dataDia = dataDia - 20;
            dataMes = dataMes - 19;
            dataAno = dataAno + 1965;

            return new DateTime(dataAno, dataMes, dataDia);
        }

        public static Byte RecuperarTipoSistema(string chave)
        {
            var dadosDescriptografados = DesmontarChave(chave);

            // Position 32 is the single digit GerarChave appends after the 32 digits of CNPJ,
            // dates and time; a non-digit there gives 0.
            int.TryParse(dadosDescriptografados[32].ToString(), out var tipoSistema);

            return Convert.ToByte(tipoSistema);
        }

        private string GerarChave(string cnpj, string hora, DateTime dataProximaExpiracao, DateTime dataBanco, int tipoSistema)
        {
            try
            {
                var randNum0 = 0;
                var limiteRand = 0;

                if (cnpj.Contains("0"))
                {
                    randNum0 = 12;
                    limiteRand = 1;

                    while (randNum0 >= 10 || randNum0 == 0 || randNum0 == 1 || randNum0 == 2)
                    {
                        randNum0 = new Random().Next(10);
                        if (randNum0 == 0 || randNum0 == 1 || randNum0 == 2)
                            randNum0 = 12;

                        if (cnpj.Contains(randNum0.ToString()))
                            randNum0 = 12;

                        limiteRand++;

                        if (limiteRand > 30 && randNum0 == 12)
                        {
                            randNum0 = 0;
                            break;
                        }
                    }
                }

                var cod0 = randNum0.ToString();
                var cod1 = randNum0.ToString();
                // Replacements go into the copy fatCnpj, while the unchanged cnpj is still used
                // for the "Contains" checks below.
                var fatCnpj = cnpj.Replace("0", randNum0.ToString());

                randNum0 = 1;
                if (cnpj.Contains("1"))
                {
                    randNum0 = 12;
                    limiteRand = 1;

                    while (randNum0 >= 10)
                    {
                        randNum0 = new Random().Next(10);
                        if (randNum0 == 0 || randNum0.ToString() == cod1 || randNum0 == 1 || randNum0 == 2)
                            randNum0 = 12;

                        if (cnpj.Contains(randNum0.ToString()))
                            randNum0 = 12;

                        limiteRand++;

                        if (limiteRand > 30 && randNum0 == 12)
                        {
                            randNum0 = 1;
                            break;
                        }
                    }
                }

                cod0 = cod0 + randNum0;
                var cod2 = randNum0.ToString();
                fatCnpj = fatCnpj.Replace("1", randNum0.ToString());

                randNum0 = 2;
                if (cnpj.Contains("2"))
                {
                    randNum0 = 12;
                    limiteRand = 1;

                    while (randNum0 >= 10)
                    {
                        randNum0 = new Random().Next(10);
                        if (randNum0 == 0 || randNum0.ToString() == cod1 || randNum0.ToString() == cod2 || randNum0 == 1 || randNum0 == 2)
                            randNum0 = 12;

                        if (cnpj.Contains(randNum0.ToString()))
                            randNum0 = 12;
                        limiteRand++;

                        if (limiteRand > 30 && randNum0 == 12)
                        {
                            randNum0 = 2;
                            break;
                        }
                    }
                }

                cod0 = cod0 + randNum0;
                fatCnpj = fatCnpj.Replace("2", randNum0.ToString());

                #region Data de validade da chave

                // Each date part is offset so it gives two digits: day 31 gives 51, December gives
                // 31, and 2025 gives 25+35=60. These fill digits 14–19, which
                // RecuperarDataExpiracao reads.
                fatCnpj += (dataProximaExpiracao.Day + 20).ToString();
                fatCnpj += (dataProximaExpiracao.Month + 19).ToString();
                fatCnpj += ((dataProximaExpiracao.Year > 2000 ? dataProximaExpiracao.Year - 2000 : dataProximaExpiracao.Year) + 35).ToString();

                #endregion

                #region Data do Servidor

                // Digits 20–25 hold the server date with its own offsets: day 5 gives 26, month 12
                // gives 30, and 2025 gives 57.
                fatCnpj += (dataBanco.Day + 21).ToString();
                fatCnpj += (dataBanco.Month + 18).ToString();
                fatCnpj += ((dataBanco.Year > 2000 ? dataBanco.Year - 2000 : dataBanco.Year) + 32).ToString();

                #endregion

                #region Hora do Servidor

                // Digits 26–31 hold the time with offsets: 09:30:45 gives 20, 42 and 59.
                fatCnpj += (int.Parse(hora.Substring(0, 2)) + 11).ToString();
                fatCnpj += (int.Parse(hora.Substring(2, 2)) + 12).ToString();
                fatCnpj += (int.Parse(hora.Substring(4, 2)) + 14).ToString();

                #endregion

                fatCnpj = fatCnpj + tipoSistema + cod0;

                var chave = string.Empty;

                // Each 4-digit group (0–9999) fits in four hex characters, since 9999 is 270F.
                // Shorter results are right-padded with 'X' (25 becomes "19XX"), so each group is
                // four characters long.
                for (var i = 0; i < 36; i += 4)
                {
                    cnpj = int.Parse(fatCnpj.Substring(i, 4)).ToString("X");
                    if (cnpj.Length != 4)
                        cnpj = cnpj + new string('X', 4 - cnpj.Length);

                    chave = chave + cnpj;
                }

                return chave;
            }
            catch (Exception) { throw; }
        }
        
        /// <summary>
        /// Codes with no case, such as 3, 7 and 8, give an empty description.
        /// </summary>
        private string RecuperaDescricaoTipoSistema()
        {
            switch (TipoSistema)
            {
                case 1: return "Lite sem NF-e";
                case 2: return "Completo sem NF-e";
                case 4: return "Lite com NF-e";
                case 5: return "Completo com NF-e";
                case 6: return "Lite + Financeiro";
                case 9: return "Pedido";
                default: return "";
            }
        }

        /// <summary>
        /// Saturday moves 2 days and Sunday 1 day, so both land on Monday; for example, 30 days
        /// after a Thursday is a Saturday, which becomes the following Monday.
        /// </summary>
        private static DateTime GerarDataExpiracao(BeltaroOSCliente cliente, int quantidadeDias)
        {
            var dataRetorno = cliente.DataAtual.AddDays(quantidadeDias);

            if (dataRetorno.DayOfWeek == DayOfWeek.Sunday)
                return dataRetorno.AddDays(1d);
            else if (dataRetorno.DayOfWeek == DayOfWeek.Saturday)
                return dataRetorno.AddDays(2d);

            return dataRetorno;
        }
    }
}
