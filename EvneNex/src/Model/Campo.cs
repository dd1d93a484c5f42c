using System;
using System.Runtime.Serialization;

namespace EvneNex.Model
{
    #region CLASSES

    [DataContract]
    public class Campo
    {
        #region Atributos

        [DataMember(Name = "name")]
        public string Nome { get; set; }

        [DataMember(Name = "value")]
        public object Valor { get; set; }

        public string TipoDado { get; set; }

        #endregion Atributos

        #region Construtores

        public Campo()
        {

        }

        /// <summary>
        /// Instancia um novo Campo e alimenta o valor das propriedades <see cref="Nome"/>, <see cref="Valor"/> e <see cref="TipoDado"/>
        /// </summary>
        /// <param name="nome">Valor para a propriedade <see cref="Nome"/></param>
        /// <param name="valor">Valor para a propriedade <see cref="Valor"/></param>
        /// <param name="tipoDado">Valor para a propriedade <see cref="TipoDado"/></param>
        public Campo(string nome, object valor, string tipoDado)
        {
            Nome = nome;
            Valor = valor;
            TipoDado = string.IsNullOrEmpty(tipoDado) ? TipoDadoCampo.Texto : tipoDado;
        }

        /// <summary>
        /// Instancia um novo Campo e alimenta o valor das propriedades <see cref="Nome"/> e <see cref="Valor"/>
        /// </summary>
        /// <param name="nome"></param>
        /// <param name="valor"></param>
        public Campo(string nome, object valor) : this(nome, valor, string.Empty)
        {

        }

        /// <summary>
        /// Instancia um novo Campo com o tipo dado por <see cref="TipoCampo"/>, cujos nomes são os de <see cref="TipoDadoCampo"/>.
        /// </summary>
        public Campo(string nome, object valor, TipoCampo tipoDado) : this(nome, valor, tipoDado.ToString())
        {

        }

        #endregion


    }

    public enum TipoCampo
    {
        Integer,
        String,
        Decimal
    }

    public class TipoDadoCampo
    {
        public const string Texto = "String";
        public const string Inteiro = "Integer";
        public const string Data = "Date";
        public const string DataHora = "DateTime";
        public const string Decimal = "Decimal";
        public const string SemFormatacao = "null";
    }

    #endregion CLASSES
}
