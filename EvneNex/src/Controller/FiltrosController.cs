using EvneNex.Interface;
using System;

namespace EvneNex.Controller
{
    public class FiltrosController : IFiltrosController, IDisposable
    {
        private string _select;
        private string _tabela;
        private string _where;
        private string _selectCampos;
        private bool _distinct;

        /// <summary>
        /// Recupera ou Define o comando SQL com o texto Select para filtragem,
        /// caso não informado (null) retorna o campo 'Select' da classe
        /// </summary>
        /// <param name="select"></param>
        /// <returns></returns>
        public string SelectQuery(string select = null)
        {
            if (!string.IsNullOrEmpty(select))
                _select = select;

            return _select;
        }

        /// <summary>
        /// Recupera o nome da tabela para filtro caso não informado (null)
        /// </summary>
        /// <param name="tabela"></param>
        /// <returns>Nome da tabela para consulta</returns>
        public string Tabela(string tabela = null)
        {
            if (!string.IsNullOrEmpty(tabela))
                _tabela = tabela;

            return _tabela;
        }

        /// <summary>
        /// Recupera o comando WHERE(SQL) para a filtragem de parâmetros
        /// </summary>
        /// <param name="where"></param>
        /// <returns></returns>
        public string Where(string where = null)
        {
            if (!string.IsNullOrEmpty(where))
                _where = where;

            return _where;
        }

        /// <summary>
        /// Campos solicitados durante o "Select" da consulta
        /// </summary>
        /// <param name="campos"></param>
        /// <returns></returns>
        public string SelectCampos(string campos = null)
        {
            if (!string.IsNullOrEmpty(campos))
                _selectCampos = campos;

            return _selectCampos;
        }

        /// <summary>
        /// Recupera se irá retornar campos distintos na consulta
        /// </summary>
        public bool Distinct
        {
            get { return _distinct; }
            set { _distinct = value; }
        }

        /// <summary>
        /// Limpa os parametros de todos os campos;
        /// </summary>
        public void Clear()
        {
            this._select = string.Empty;
            this._tabela = string.Empty;
            this._where = string.Empty;
            this._selectCampos = string.Empty;
            this._distinct = false;
        }

        #region Destructor - Dispose - FxCop
        ~FiltrosController()
        {
            // Do not re-create Dispose clean-up code here.
            // Calling Dispose(false) is optimal for readability and maintainability.
            Dispose(false);
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        ///	Dispose: Calling Dispose(false) is optimal in terms of maintainability and readability.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            this.Clear();
        }
        #endregion
    }
}
