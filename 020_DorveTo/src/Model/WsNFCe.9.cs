using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using GalnoNor.Metodos;
using TaltaBex;
using TaltaBex.Model.Enum;
using TaltaBex.Model.NFCe;
using CydeRo.Entities.NFCe.NFCe.Validations;
using static TaltaBex.Model.Enum.NFCeEnum;
using ZenriVan.NFSe;
using ZenriVan.NFSe.Improde19.Entities;
using DorveTo.Model.Interfaces;
using Newtonsoft.Json;
using TaltaBex.Model.NFSe;
using EvneNex;
using CydeRo.Entities.NFCe.NFCe.DTO;
using static CydeRo.Entities.NFCe.NFCe.DTO.auxDTO;
using CydeRo.Entities.NFCe.NFCe;
using CydeRo.Entities.NFCe.Emissao;
using CydeRo.Entities.NFCe.SGRApi;
using ZenriVan.Pagamentos;
using CydeRo.Entities.Enums;
using ZenriVan.Transportador;
using CydeRo.Entities.NFe;
using EvneNex.Model;
using static DorveTo.Model.WsNFCe;
using CydeRo.Entities.NFe.NFe.Validations;
using TaltaBex.Model.NF;
using DorveTo.Entities;
using System.Diagnostics.Eventing.Reader;
using static DorveTo.Entities.NFCe.NFCeCupom;
using DorveTo.Model.Services.SAT;
using CydeRo.Entities.SAT.Entities;
using System.Dynamic;
using Newtonsoft.Json.Linq;
using CydeRo.Entities.Validacoes.Restricoes;
using TaltaBex.Model.Enum.NFe;
using ZenriVan.Integracoes._99Pedidos;
using CydeRo.Entities.Vendas;
using System.Security.Cryptography;

namespace DorveTo.Model
{
    [DataContract()]
    public partial class WsNFCe
    {
    }
}
