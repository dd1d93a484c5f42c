using System.IO.Compression;
using System.Windows.Forms;
using System;
using System.Collections.Generic;
using DorveTo.Controllers;
using EvneNex;
using EvneNex.Model;


namespace DorveTo.ValidacaoPDV
{
    public partial class clsValidarPDV
    {
        /// <summary>
        /// SG_VALIDARDADOSPDV: checks the terminal's company against the server's register and
        /// returns the terminal's data with the server's company values and the next receipt (RV)
        /// number, under "dadospdv". A company the server does not hold marks an impediment.
        /// </summary>
        public void ValidarDadosPDV(clsDadosPDV dadosPDV, ref Dictionary<string, object> data, ConsultasSGController.DadosConsulta Consulta)
        {
            Empresa empresa = Empresa.LocalizarPorCodigo(dadosPDV.empresapdv.Filial, false);
            if (empresa == null)
            {
                dadosPDV.empresapdv.Status_Emp = 0;
                dadosPDV.Impedimento = true;
                dadosPDV.MensagemImpedimento = "Filial " + dadosPDV.empresapdv.Filial + " não cadastrada no servidor.";
            }
            else
            {
                dadosPDV.empresapdv.Status_Emp = 1;
                dadosPDV.empresapdv.CNPJ = empresa.CNPJ;
                dadosPDV.empresapdv.CSC = empresa.CSC;
                dadosPDV.empresapdv.idToken = empresa.IDToken;
                dadosPDV.faixanumeracaopdv.NumeracaoRVRetornoWS = ValidarNumeracaoRV(dadosPDV);
            }

            Util.CriarLog("Validação do caixa " + dadosPDV.Caixa + " filial " + dadosPDV.empresapdv.Filial + (dadosPDV.Impedimento ? ": " + dadosPDV.MensagemImpedimento : ": ok"), "clsValidarPDV", "ValidarDadosPDV");
            data.Add("dadospdv", dadosPDV);
        }
    }
}
