/*
 * Writes SmartTEF sale rows and their cancellation flag into one MySQL table, and makes sure that
 * table and its later-added columns exist first. ConcluirTransacao and CancelarTransacao each call
 * TabelaVendaSmartTEF while building their SQL, so the create and alter checks run before the
 * statement and supply the table name. Text values are escaped and inlined into the SQL instead of
 * being sent as parameters.
 */
using System;
using ZenriVan.Interfaces.SmartTEF;
using ZenriVan.Models.SmartTEF;
using MySql.Data.MySqlClient;
using EvneNex;
using EvneNex.DB;
using EvneNex.Extensions;
using EvneNex.Model;

namespace ZenriVan.Repositories.SmartTEF
{
    /// <summary>
    /// Records SmartTEF sales in the single smarttef_vendas table. Failures are logged and reported
    /// as false, never thrown.
    /// </summary>
    public class SmartTefRepository : ISmartTefRepository
    {
        /// <summary>
        /// This flag is per instance, so each new repository issues CREATE TABLE IF NOT EXISTS
        /// once.
        /// </summary>
        private bool _criadaSmarttef_vendas = false;

        private static string Escapar(object valor)
        {
            // A null value stays null, and when it is interpolated inside quotes it is written as
            // an empty string.
            return valor == null ? null : MySqlHelper.EscapeString(valor.ToString());
        }

        /// <summary>
        /// Turns the coupon into a plain number, so "000123" becomes 123. A non-numeric coupon
        /// becomes SQL null, and "cupom = null" matches no row.
        /// </summary>
        private static string CupomSql(string cupom)
        {
            return long.TryParse(cupom, out var numero) ? numero.ToString() : "null";
        }

        /// <summary>
        /// The create step runs once per instance, but both column checks query the schema on every
        /// call. They add operador and json_pagamentos to tables that were created without them.
        /// </summary>
        public string TabelaVendaSmartTEF()
        {
            if (!_criadaSmarttef_vendas)
            {
                DBHelper.ExecutaInstrucaoSQL(
                    "create table if not exists `smarttef_vendas` (id int(11) not null auto_increment, " +
                    "cupom varchar(6) not null default '', " +
                    "data date not null, " +
                    "caixa varchar(3) not null default '', " +
                    "filial smallint(3) not null default 0, " +
                    "valor decimal(16,3) not null default 0, " +
                    "status smallint(1) not null default 0, " +
                    "excluir smallint(1) not null default 0, " +
                    "cpf varchar(20) not null default '', " +
                    "nome varchar(255) not null default '', " +
                    "json_envio longtext, " +
                    "json_envio_resposta longtext, " +
                    "json_consulta_resposta longtext, " +
                    "primary key (id), " +
                    "index idx1 (cupom, data, caixa, filial))");
                
                // The flag is set only after the create succeeds, so a failed create is tried
                // again on the next call.
                _criadaSmarttef_vendas = true;
            }
            
            if (!DBHelper.ExisteCampoTabela("smarttef_vendas", "operador"))
            {
                DBHelper.ExecutaInstrucaoSQL("alter table smarttef_vendas add operador varchar(14) not null default ''");
            }
            
            if (!DBHelper.ExisteCampoTabela("smarttef_vendas", "json_pagamentos"))
            {
                DBHelper.ExecutaInstrucaoSQL("alter table smarttef_vendas add json_pagamentos longtext after json_consulta_resposta");
            }

            return "smarttef_vendas";
        } 
        
        public bool ConcluirTransacao(ZenriVan.Models.SmartTEF.TransacaoSmartTEF transacao)
        {
            try
            {
                // The coupon is left-padded with zeros to six characters before escaping, so "123"
                // is stored as "000123" to fit the varchar(6) column. The excluir column is not
                // written here, so it takes its default of 0.
                DBHelper.ExecutaInstrucaoSQL(
                    "insert into " + TabelaVendaSmartTEF() + " (cupom, data, filial, caixa, valor, status, operador) values " +
                    $"('{Escapar(transacao.Cupom.PadLeft(6, '0'))}','{transacao.Data}', " +
                    $"{transacao.Filial},'{Escapar(transacao.Caixa)}','{transacao.ValorTotalVenda}', " +
                    $"{transacao.StatusTransacao}, '{Escapar(transacao.Operador)}')"
                );

                return true;
            }
            catch (Exception e)
            {
                //Envio de Log de Erro
                Util.CriarLog("Erro ao inserir transação na tabela smarttef_vendas -- " + e.MensagemCompleta() + " " + e.StackTrace, "", "", false);

                return false;
            }

        }
        
        public bool CancelarTransacao(ZenriVan.Models.SmartTEF.TransacaoSmartTEF transacao)
        {
            // A numeric coupon compared with the varchar column is matched by numeric value in
            // MySQL, so the padded "000123" matches 123.
            try
            {
                // Setting excluir to 0 also undoes a cancellation. Every row with this branch,
                // coupon and till is updated, whatever its date.
                DBHelper.ExecutaInstrucaoSQL("update " + TabelaVendaSmartTEF() + " " +
                    $"set excluir = {Convert.ToInt16(transacao.CancelarTransacao)} where " +
                    $"filial = {transacao.Filial} and cupom = {CupomSql(transacao.Cupom)} and caixa = '{Escapar(transacao.Caixa)}' "
                );          

                return true;
            }
            catch (Exception e)
            {
                //Envio de Log de Erro
                Util.CriarLog("Erro ao cancelar transação na tabela smarttef_vendas -- " + e.MensagemCompleta() + " " + e.StackTrace, "", "", false);

                return false;
            }

        }
    }
}
