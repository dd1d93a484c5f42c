// Stand-in for NFeLinear.dll (the maker's SEFAZ client: NF-e/CT-e consultations of the documents
// addressed to a store), which is not in the repo. The monitor's RFB consultation (job 105) loads
// it by file from <repository>/LinearNet/ and calls the members below; this plain stand-in keeps
// the database settings and the store whose certificate was selected, and records each
// consultation asked for (no SEFAZ service is called, no document is stored).
using System;
using System.Collections.Generic;

namespace NFeLinear
{
    public class Funcao : IDisposable
    {
        /// <summary>Each consultation asked for: store, document ("NFe"/"CTe"), database and time.</summary>
        public static readonly List<Tuple<int, string, string, DateTime>> Consultas = new List<Tuple<int, string, string, DateTime>>();

        private string _banco;
        private int? _empresa;

        public void DefineParametrosBD(string servidor, string nomeBanco, string porta)
        {
            _banco = $"{servidor}:{porta}/{nomeBanco}";
        }

        public void SelecionaCertificado(int empresa)
        {
            if (_banco == null) throw new InvalidOperationException("DefineParametrosBD não foi chamado.");
            _empresa = empresa;
        }

        public void NFeConsultaDestinatarioAutomatica(int empresa) => Registrar(empresa, "NFe");

        public void CTeConsultaDestinatarioAutomatica(int empresa) => Registrar(empresa, "CTe");

        private void Registrar(int empresa, string documento)
        {
            if (_empresa != empresa) throw new InvalidOperationException($"Certificado da empresa {empresa} não selecionado.");
            lock (Consultas) Consultas.Add(Tuple.Create(empresa, documento, _banco, DateTime.Now));
        }

        public void Dispose()
        {
            _empresa = null;
        }
    }
}
