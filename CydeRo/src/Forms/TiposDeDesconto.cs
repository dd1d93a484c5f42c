/*
 * Numeric codes for each kind of discount. All eleven values are explicit, so reordering the
 * members keeps their numbers.
 */
namespace CydeRo.Forms
{ 
public enum TiposDeDesconto
    {
        Atacarejo = 1,

        PromocaoCombo = 2,

        /// <summary>
        /// Desconto decorrente do socio torcedor
        /// </summary>
        SocioTorcedor = 3,

        CartaoProprio = 4,
        SolmeRioNova = 5,
        DescontoItemSelecionado = 6,
        DescontoAplicativoEPromo = 7,
        DescontoAplicativoMercaFacil = 8,
        PromocaoFinalizadora = 9,
        CresceVendas = 10,
        IdeverV1_0 = 11
    }
}
