/*
 * Row type handled through EntityDinamica, built from a date and a connection, whose properties
 * carry data-annotation metadata: four Key members, one identity Id and DefaultValue hints. A
 * static helper, when the current culture differs from a requested one, copies that culture's
 * number, date and region formats into the current user's Windows International registry settings
 * and reports success as a bool.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data;
using System.Globalization;
using Microsoft.Win32;

namespace CydeRo.Entities
{
    public class CydeRoArqs : EntityDinamica<CydeRoArqs>
    {
        /// <summary>
        /// Passes the date, the fixed string and the connection straight to the base class; nothing
        /// is stored here.
        /// </summary>
        public CydeRoArqs(DateTime dataTabela, IDbConnection connection) : base(dataTabela, "wslinearMMyy_arqs", connection)
        {
        }
        /// <summary>
        /// Private, so code outside the class can only create instances through the public
        /// constructor that takes a connection.
        /// </summary>
        private CydeRoArqs()
        {
        }
        /// <summary>
        /// Marked as identity, so under the data-annotations convention the database generates this
        /// value.
        /// </summary>
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }
        public DateTime? Data { get; set; }
        public DateTime? Datamov { get; set; }
        public string Hora { get; set; }
        public string Datahora_Rec_Ws { get; set; }
        [DefaultValue("")]
        public string NomeArq { get; set; }
        /// <summary>
        /// Caixa, Num_Nfce, Loja and ChaveNFe all carry Key, forming a four-part composite key
        /// under the data-annotations convention.
        /// </summary>
        [Key]
        public int Caixa { get; set; }
        public int Rv { get; set; }
        [Key]
        public int Num_Nfce { get; set; }
        public int Serie { get; set; }
        [Key]
        public int Loja { get; set; }
        public string Cpfcnpj { get; set; }
        public decimal VlrNFCe { get; set; }
        public int Tipo_Arq { get; set; }
        public int Status_Arq { get; set; }
        [DefaultValue("")]
        public string Info_Arq { get; set; }
        [DefaultValue("")]
        public string Info2_Arq { get; set; }
        [Key]
        public string ChaveNFe { get; set; }
        public int WsCstat { get; set; }
        [DefaultValue("")]
        public string WsxMotivo { get; set; }
        public int NFeDevol { get; set; }
        [DefaultValue("")]
        public string WsdhRecbto { get; set; }
        [DefaultValue("")]
        public string WsNProt_Trans { get; set; }
        [DefaultValue("")]
        public string WsNprot_Canc { get; set; }
        [DefaultValue("")]
        public string PathFile { get; set; }
        public int IdGED { get; set; }
        public int StatusGED { get; set; }
        public int QtdRej { get; set; }
        public int Check_Rx { get; set; }
        /// <summary>
        /// DefaultValue is metadata only; it does not assign 65 to the property, which still starts
        /// at 0 unless something reading the attribute applies it.
        /// </summary>
        [DefaultValue(65)]
        public int Cod_Mod { get; set; }
        public string XMLNFCE { get; set; }
        public string XMLNFCE_CANC { get; set; }
        public string XMLNFCE_INUT { get; set; }

        /// <summary>
        /// Returns true when no change is needed or every registry write succeeds, and false if any
        /// step inside the try throws; a null or empty name falls back to pt-BR.
        /// </summary>
        public static bool RegionalWindowsOptions(string name = "")
        {
            if (string.IsNullOrEmpty(name))
            {
                name = "pt-BR";
            }
            CultureInfo current = CultureInfo.CurrentCulture;
            // Built outside the try, so an unknown culture name throws to the caller instead of
            // returning false.
            CultureInfo target = new CultureInfo(name);
            current.ClearCachedData();
            target.ClearCachedData();
            // Only the culture names are compared, so if they already match no registry value is
            // written, even if individual settings differ.
            if (!current.Name.Equals(target.Name))
            {
                try
                {
                    string key = "HKEY_CURRENT_USER\\Control Panel\\International";
                    NumberFormatInfo numberFormat = target.NumberFormat;
                    DateTimeFormatInfo dateFormat = target.DateTimeFormat;
                    RegionInfo region = new RegionInfo(target.Name);
                    string nativeDigits = "";
                    foreach (string digit in numberFormat.NativeDigits)
                    {
                        nativeDigits += digit;
                    }

                    // Registry.SetValue creates the key if it is missing and stores each of these
                    // string values as REG_SZ.
                    Registry.SetValue(key, "iCurrDigits", numberFormat.CurrencyDecimalDigits.ToString());
                    Registry.SetValue(key, "iCurrency", numberFormat.CurrencyPositivePattern.ToString());
                    Registry.SetValue(key, "iDigits", numberFormat.NumberDecimalDigits.ToString());
                    // .NET numbers days from Sunday as 0, while this value counts from Monday:
                    // Monday (1) gives (1+6)%7 = 0 and Sunday (0) gives 6.
                    Registry.SetValue(key, "iFirstDayOfWeek", (((int)dateFormat.FirstDayOfWeek + 6) % 7).ToString());
                    Registry.SetValue(key, "iFirstWeekOfYear", ((int)dateFormat.CalendarWeekRule).ToString());
                    Registry.SetValue(key, "iNegCurr", numberFormat.CurrencyNegativePattern.ToString());
                    Registry.SetValue(key, "iNegNumber", numberFormat.NumberNegativePattern.ToString());
                    Registry.SetValue(key, "iPaperSize", region.IsMetric ? "9" : "1");
                    // An H in the long time pattern marks 24-hour hours and sets 1; a pattern
                    // using only h sets 0.
                    Registry.SetValue(key, "iTime", dateFormat.LongTimePattern.Contains("H") ? "1" : "0");
                    Registry.SetValue(key, "LocaleName", target.Name);
                    Registry.SetValue(key, "s1159", dateFormat.AMDesignator);
                    Registry.SetValue(key, "s2359", dateFormat.PMDesignator);
                    Registry.SetValue(key, "sCountry", region.DisplayName);
                    Registry.SetValue(key, "sCurrency", region.CurrencySymbol);
                    Registry.SetValue(key, "sDate", dateFormat.DateSeparator);
                    Registry.SetValue(key, "sDecimal", numberFormat.NumberDecimalSeparator);
                    Registry.SetValue(key, "sLanguage", target.ThreeLetterWindowsLanguageName);
                    Registry.SetValue(key, "sLongDate", dateFormat.LongDatePattern);
                    Registry.SetValue(key, "sMonDecimalSep", numberFormat.NumberDecimalSeparator);
                    Registry.SetValue(key, "sMonThousandSep", numberFormat.NumberGroupSeparator);
                    Registry.SetValue(key, "sNativeDigits", nativeDigits);
                    Registry.SetValue(key, "sNegativeSign", numberFormat.NegativeSign);
                    Registry.SetValue(key, "sShortDate", dateFormat.ShortDatePattern);
                    Registry.SetValue(key, "sShortTime", dateFormat.ShortTimePattern);
                    Registry.SetValue(key, "sThousand", numberFormat.NumberGroupSeparator);
                    Registry.SetValue(key, "sTime", dateFormat.TimeSeparator);
                    Registry.SetValue(key, "sTimeFormat", dateFormat.LongTimePattern);
                    Registry.SetValue(key, "sYearMonth", dateFormat.YearMonthPattern);
                    // Clears the current culture's cache again so later reads are not served from
                    // data cached before the writes.
                    current.ClearCachedData();
                }
                catch (Exception)
                {
                    return false;
                }
            }
            return true;
        }
    }
}
