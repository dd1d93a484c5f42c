/*
 * Declares name-keyed Controle storage: creating a control, reading it or only its last export
 * date per filial, and updating it from a Controle object.
 */
using ZenriVan.Models;
using System;

namespace ZenriVan.Interfaces
{
    public interface IControleRepository
    {

        bool AtualizaControle(string nome, Controle dadosControle);
        Controle BuscarControle(string nome, int filial);
        DateTime? BuscarDataUlitimaExportacaoControle(string nome, int filial);
        bool CriarControle(string nome);
    }
}
