using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel pelo fornece os métodos referentes a Biometria
    /// </summary>
    [RoutePrefix("api/Biometria")]
    public class BiometriaController : LogServidorController
    {
        
        /// <summary>
        /// Método que retorna todas filiais que possuem registro de biometria cadastrada na tabela de biometria 
        /// </summary>
        /// <returns>Uma lista com os números da empresa</returns>
        public List<Biometria> Get()
        {
            return Biometria.ConsultaFilial();
        }

        /// <summary>
        /// Método que retona todos operadores na tabela de biometria
        /// </summary>
        /// <returns>Retona uma lista com os registros de filial, operador e biometria encontrados</returns>
        public List<Biometria> Get(int filial)
        {
            return Biometria.ConsultaOperador(filial);
        }

        /// <summary>
        /// Metodo que retona os registros em Biometria, a partir do parametro recebido, a cor ou a impressão digital 
        /// </summary>
        /// <returns>Retorna uma lista com os registro encontrados retornando filia, operador e biometria</returns>
        public List<Biometria> Get(int filial, int filtro, int tipo)
        {
            return Biometria.ConsultaParamertroBio(filial, filtro, tipo);
        }

        /// <summary>
        /// Metodo que faz a gravação dos dados na Tabela de Biometria
        /// </summary>
        /// <returns>
        /// Retorna se obteve sucesso na inclusão da biometria.
        /// </returns>
        public bool Get(int filial, string key, int opr, string biFIR, string template, int MarcaModelo) 
        {
            return Biometria.GravaBio(filial, key, opr, biFIR, template, MarcaModelo);
        }
        /// <summary>
        ///  Metodo que faz a exclusão da biometria 
        /// </summary>
        /// <returns> 
        /// Retorna se obteve sucesso na exclusão da biometria. 
        /// </returns>
        public bool Get(int filial, int opr, int MarcaModelo, bool bExecutar = true) 
        {
            return Biometria.DeletaBio(filial, opr, MarcaModelo, bExecutar);
        }
    }
}
