namespace ZenbeZo.Core.Data.Cfe.Entities;

/// <summary>
/// Rows of the register's cfe database, mapped (keyless) by Data/Cfe/Configuration.
/// </summary>
public class TransMercafacilEntity
{
    public int? Id { get; set; }
    public string? Integracao { get; set; }
    public int? Nrv { get; set; }
    public string? Caixa { get; set; }
    public string? Serie { get; set; }
    public int? Filial { get; set; }
    public DateTime? DtData { get; set; }
    public string? IdCliente { get; set; }
    public string? IdTransacao { get; set; }
    public decimal? VDescTotal { get; set; }
    public decimal? VDescAbsolut { get; set; }
    public int? Confirmado { get; set; }
    public int? Cancelado { get; set; }
    public int? Pendente { get; set; }
    public decimal? VDescPagamento { get; set; }
    public string? Loyalty { get; set; }
    public string? MsgCupom { get; set; }
}

public class UrlsNfceEntity
{
    public string? Estado { get; set; }
    public int? Ambiente { get; set; }
    public string? Qrcode { get; set; }
    public string? Consulta { get; set; }
    public string? VersaoQrCode { get; set; }
}

public class VendaPrazoEntity
{
    public int? Id { get; set; }
    public int? Nrv { get; set; }
    public DateTime? Data { get; set; }
    public string? Idmpcfe { get; set; }
    public string? Convidfin { get; set; }
    public decimal? Convidfinvalor { get; set; }
    public decimal? Convvalor { get; set; }
    public string? Convimprimir { get; set; }
    public decimal? Valorconv { get; set; }
    public string? Convnomecli { get; set; }
    public string? Convcnpjcpf { get; set; }
    public string? Convcodinterno { get; set; }
    public decimal? Convlimite { get; set; }
    public string? Convcod { get; set; }
    public string? Convcodchq { get; set; }
    public DateTime? Convdatavenc { get; set; }
    public string? Convndoc { get; set; }
    public string? Convend { get; set; }
    public decimal? Valorconvjuros { get; set; }
    public string? Senhacli { get; set; }
    public string? Conveniogerarrv { get; set; }
    public string? Convchqoprlib { get; set; }
    public decimal? Convsaldodevedor { get; set; }
    public string? ConvNomeEmp { get; set; }
}

public class VersaoEntity
{
    public string? Execucao { get; set; }
}
