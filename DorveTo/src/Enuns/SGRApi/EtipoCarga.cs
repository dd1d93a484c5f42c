namespace DorveTo.Enuns.SGRApi
{
    /// <summary>Load kinds of the SGR export (api/Sgr/Carga/TipoCarga/{tipocarga}).</summary>
    public enum EtipoCarga
    {
        Clientes,
        St_grupoproduto,
        es1_grupo,
        st_familia,
        st_setorrestaurante,
        st_departamento,
        st_secao,
        icms,
        st_um,
        Produtos,
        produto_promo,
        st_motivocancelamentopdv,
        Garcons,
        st_observacoes
    }
}
