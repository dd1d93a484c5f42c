/*
 * XML export modes, numbered explicitly from 1 to 3.
 */
namespace CydeRo.Model.ExportacaoXML
{
    public enum TipoExportacaoXMLEnum
    {
        Todos = 1,
        Inutilizacao = 2,
        Inutilizacao_MesSalto = 3
    }
}
