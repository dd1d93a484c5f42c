/*
 * AutoMapper profile whose constructor registers no maps, so adding it changes no mapping.
 */
using AutoMapper;

namespace ZenriVan.Models.iDever.Requests
{
    public class CupomIdeverPdvProfile : Profile
    {

        #region CONSTRUTORES

        public CupomIdeverPdvProfile()
        {
        }

        #endregion
    }
}
