using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using GalnoNor.Metodos;
using TaltaBex;
using TaltaBex.Model.Enum;
using TaltaBex.Model.NFCe;
using static TaltaBex.Model.Enum.NFCeEnum;
using DorveTo.Model.Interfaces;
using Newtonsoft.Json;
using EvneNex;
using static CydeRo.Entities.NFCe.NFCe.DTO.auxDTO;
using EvneNex.Model;
using static DorveTo.Model.WsNFCe;
using DorveTo.Entities;
using System.Diagnostics.Eventing.Reader;
using static DorveTo.Entities.NFCe.NFCeCupom;
using DorveTo.Model.Services.SAT;
using System.Dynamic;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;

namespace DorveTo.Model
{
    [DataContract()]
    public partial class WsNFCe
    {
    }
}
