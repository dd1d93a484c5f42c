// Stand-in for the maker's COM server SCLinearWeb.clsSClinearWeb (the card reconciliation client of
// the Concilia service), which is not in the repo. A plain stand-in that lets the Concilia jobs
// run: each operation is started synchronously and its status call reports it as processed.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace SCLinearWeb
{
    [ProgId("SCLinearWeb.clsSClinearWeb")]
    public class clsSClinearWeb
    {
        private readonly HashSet<string> _processadas = new HashSet<string>();

        private string Status(string operacao) => _processadas.Contains(operacao) ? "processado" : "não iniciado";

        public void ImportarAntecipadoGeral() => _processadas.Add("antecipado");
        public string ImportarAntecipadoGeralStatus() => Status("antecipado");
        public void ImportarPagamentoGeral() => _processadas.Add("pagamento");
        public string ImportarPagamentoGeralStatus() => Status("pagamento");
        public void ImportarVendaGeral() => _processadas.Add("venda");
        public string ImportarVendaGeralStatus() => Status("venda");
        public void ConciliarTransacoes() => _processadas.Add("conciliacao");
        public string ConciliarTransacoesStatus() => Status("conciliacao");
        public void EnviarVenda() => _processadas.Add("envio");
        public string EnviarVendaStatus() => Status("envio");
        public void VerificarProcessamentoVenda() => _processadas.Add("verificacao");
        public string VerificarProcessamentoVendaStatus() => Status("verificacao");
    }
}
