using System.Windows.Forms;

namespace EvneNex
{
    /// <summary>
    /// Classe que rege informação entre o full object e as informações dos grides de vendas
    /// 
    /// Necessária para que a controladora do object somente utilize informações da entidade utilizada
    /// </summary>
    internal class PadraoGrid
    {
        /// <summary>
        /// One pending cell, holding the target column index and its value until the whole row is
        /// ready.
        /// </summary>
        public int Coluna { get; set; }
        public object Valor  { get; set; }
    }

    /// <summary>
    /// Forwards to InternalGrid, whose state (pending cells, tag, total) is static and shared by
    /// every Grid, so fill only one grid at a time.
    /// </summary>
    public class Grid
    {
        DataGridView _grid;

        /// <summary>
        /// Construtor da classe gerenciadora do grid
        /// </summary>
        /// <param name="grid_">datagrid</param>
        public Grid(DataGridView grid_)
        {
            _grid = grid_;
        }

        /// <summary>
        /// Função para inserir informações de um registo no grid
        /// </summary>
        /// <param name="coluna_">numero da coluna a ser inserida informação</param>
        /// <param name="valor_">informação a ser apresentada</param>
        public void AddRow(int coluna_, object valor_)
        {
            // Call once per column, after the columns are added. The row is appended on the call
            // that reaches Columns.Count; with 3 columns, the third call adds the row.
            InternalGrid.AddRow(_grid, coluna_, valor_);
        }

        /// <summary>
        /// Retorna se o grid está em tratamento de linhas
        /// 
        /// Rodar após criar a coluna do Grid
        /// </summary>
        /// <returns>verdadeiro/ falso</returns>
        public bool GridEmPreenchimento()
        {
            // True while the row count differs from the total given to AddTotalCount.
            return InternalGrid.GridEmPreenchimento(_grid);
        }

        /// <summary>
        /// Contabilizar total de registros
        /// </summary>
        /// <returns></returns>
        public int AddTotalCount(int totalRegistros_)
        {
            return InternalGrid.AddTotalCount(totalRegistros_);
        }

        // ENUMS que constam na class Grid
        public enum TipoInfo
        {
            Texto,
            Marcacao,
            Imagem
        }

        public enum Alinhamento
        {
            Left,
            Center,
            Right
        }

        public enum TipoNavegacao
        {
            Primeiro,
            Anterior,
            Proximo,
            Ultimo
        }

        /// <summary>
        /// Função para compor as informações da visibilidade, coluna, tamanho e descrição do grid
        /// </summary>
        /// <param name="tipoColuna_">tipo da coluna</param>
        /// <param name="descricao_">descrição da coluna a ser apresentada</param>
        /// <param name="tamanhoColuna_">tamanho da coluna a ser apresentada</param>
        /// <param name="alinhamento_">alinhamento do informativo em questão no grid</param>
        /// <param name="somenteLeitura_">por padrão o cadastro é diferente</param>
        public void AddHeader(Grid.TipoInfo tipoColuna_, string descricao_, int tamanhoColuna_, Grid.Alinhamento alinhamento_ = Grid.Alinhamento.Left, bool somenteLeitura_ = true)
        {
            // Width 0 hides the column, but it still takes an index.
            InternalGrid.AddHeader(_grid, tipoColuna_, descricao_, tamanhoColuna_, alinhamento_, somenteLeitura_);
        }

        /// <summary>
        /// Navegar pelas informações do grid
        /// 
        /// Informar o label na qual quer adicionar os dados dos itens navegados
        /// </summary>
        /// <param name="operacao">Primeiro, Anterior, Próximo, Última</param>
        /// <param name="nToolbar">Label recuperado no Form</param>
        public void NavegarGrid(Grid.TipoNavegacao operacao, ToolStripLabel nToolbar = null)
        {
            // Anterior on the first row goes to the last, and Proximo on the last goes to the
            // first.
            InternalGrid.NavegarGrid(_grid, operacao, nToolbar);
        }

        /// <summary>
        /// Contabilisar informativo da navegação
        /// </summary>
        /// <param name="nToolbar">Label recuperado no Form. Caso for colocado no form</param>
        /// <returns>Valor formatado para apresentação do usuário</returns>
        public string ContarRegistroGrid(ToolStripLabel nToolbar = null)
        {
            return InternalGrid.ContarRegistroGrid(_grid, nToolbar);
        }

        /// <summary>
        /// Recupera o index do grid selecionado
        /// </summary>
        /// <returns>index linha selecionado do grid</returns>
        public int RecuperaIndexSelecionado()
        {
            // -1 when no row is selected.
            return InternalGrid.RecuperaIndexSelecionado(_grid);
        }

        /// <summary>
        /// Função focada na coluna checkbox do grid que recupera as linhas que foram marcadas
        /// </summary>
        /// <param name="coluna_">20 coluna onde contem o checkbox a ser alterado</param>
        public void ChecarColunaGrid(int coluna_)
        {
            InternalGrid.ChecarColunaGrid(_grid, coluna_);
        }

        /// <summary>
        /// Recurpear informações do grid em variaveis de acordo hoje, somente GRIDS simples
        /// 
        /// Não usar em grides mestre e detalhe
        /// </summary>
        /// <param name="numeroColuna_">coluna a ser checada</param>
        public T RecuperaInformacaoGrid<T>(int numeroColuna_)
        {
            // Gives RetornoDefaultVariavel's default when nothing is selected or the cell is null.
            return InternalGrid.RecuperaInformacaoGrid<T>(_grid, numeroColuna_);
        }



        /// <summary>
        /// Testar se há alguma coluna checada
        /// </summary>
        /// <param name="numeroColuna_">coluna a ser checada</param>
        /// <returns></returns>
        public bool PossuiColunaChecada(int numeroColuna_)
        {
            return InternalGrid.PossuiColunaChecada(_grid, numeroColuna_);
        }

        /// <summary>
        /// Torna informação disponível para utilizar na tela 
        /// </summary>
        /// <param name="obj_"></param>
        public void AddTag(object obj_)
        {
            // Call before the last AddRow of a row; the tag goes to that row only.
            InternalGrid.AddTag(obj_);
        }

        /// <summary>
        /// An empty grid is left unchanged.
        /// </summary>
        public void ChecarTodosRegistrosColuna(int coluna_, bool valor_)
        {
            InternalGrid.ChecarTodosRegistrosColuna(_grid, coluna_, valor_);
        }
    }
}
