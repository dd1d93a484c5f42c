using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using GalnoNor.Metodos;
using TaltaBex;
using TaltaBex.Model.Enum;
using TaltaBex.Model.NFCe;
using CydeRo.Entities.NFCe.NFCe.Validations;
using DorveTo.Model.Interfaces.NFe_NFCe;
using static TaltaBex.Model.Enum.NFCeEnum;
using DorveTo.Model.NFCe.BD.Forms;
using ZenriVan.NFSe;
using DorveTo.Model.Interfaces.NfSe;
using ZenriVan.NFSe.Improde19.Entities;
using DorveTo.Model.Interfaces;
using Newtonsoft.Json;
using DorveTo.Entities.NFCe.BD.Responses;
using TaltaBex.Model.NFSe;
using EvneNex;
using DorveTo.Model.NFCe.BD;
using DorveTo.Entities.Authentication.Retornos;
using DorveTo.Utils;
using CydeRo.Entities.NFCe.NFCe.DTO;
using static CydeRo.Entities.NFCe.NFCe.DTO.auxDTO;
using CydeRo.Entities.NFCe.NFCe;
using CydeRo.Entities.NFCe.Emissao;
using CydeRo.Entities.NFCe.SGRApi;
using ZenriVan.Pagamentos;
using CydeRo.Entities.Enums;
using ZenriVan.Transportador;
using CydeRo.Entities.NFe;
using DorveTo.Entities.NFCe.BD.Forms;
using DorveTo.Controllers.NFC_e.BD;
using DorveTo.Model.NFCe.Emitir;
using DorveTo.Entities.NFCe.BD;
using DorveTo.Entities.NFCe.BD.Helpers;
using EvneNex.Model;
using DorveTo.Entities.NFCe.BD.Grupo;
using DorveTo.Model.NFCe.Formatting;
using static DorveTo.Model.WsNFCe;
using CydeRo.Entities.NFe.NFe.Validations;
using TaltaBex.Model.NF;
using DorveTo.Entities;
using DorveTo.DTO.Retornos.NfeNfce;
using DorveTo.Filter;
using System.Diagnostics.Eventing.Reader;
using DorveTo.Entities.NFCe.BD.Responses.CuponFiscal;
using DorveTo.Entities.NFCe.BD.Responses.ImpressaoSAT;
using DorveTo.Entities.NFCe.SGR;
using static DorveTo.Entities.NFCe.NFCeCupom;
using DorveTo.Model.Services.SAT;
using DorveTo.Model.SAT;
using CydeRo.Entities.SAT.Entities;
using System.Dynamic;
using Newtonsoft.Json.Linq;
using CydeRo.Entities.Validacoes.Restricoes;
using TaltaBex.Model.Enum.NFe;
using ZenriVan.Integracoes._99Pedidos;
using CydeRo.Entities.Vendas;
using DorveTo.Aplicacoes;
using System.Security.Cryptography;

namespace DorveTo.Model
{
    [DataContract()]
    public partial class WsNFCe
    {
    }
}
