namespace CydeRo.Model.AnaliseVendas
{
    /// <summary>
    /// Filial listada na Análise Fiscal. O texto do item é o código, que a tela lê de volta como
    /// número (cmbFilial.Text).
    /// </summary>
    public class Filial
    {
        public Filial(int codigo, string nome)
        {
            Codigo = codigo;
            Nome = nome;
        }

        public int Codigo { get; }
        public string Nome { get; }

        public bool IsValid() => Codigo > 0;

        public override string ToString() => Codigo.ToString();
    }
}
