/*
 * Splits a list into consecutive chunks of at most a given size. One overload takes a List and the
 * other takes any sequence; the sequence overload first materializes the sequence with ToList and
 * then chunks it the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenriVan.Services
{
    class ManipuladorDeObjetosService
    {
        public List<List<T>> RepartirLista<T>(List<T> lista, int quantidadeMaxima)
        {
            List<List<T>> listasRetorno = new List<List<T>>();

            // When everything fits, the single chunk is the input list itself and not a copy. An
            // empty list yields one empty chunk.
            if (lista.Count <= quantidadeMaxima)
            {
                listasRetorno.Add(lista);
            }
            else
            {
                for (int i = 0; i < lista.Count; i += quantidadeMaxima)
                {
                    // Example: 7 items with max 3 give GetRange(0,3), GetRange(3,3) and
                    // GetRange(6,1), because Math.Min trims the last chunk to the 1 remaining
                    // item. GetRange returns new lists.
                    listasRetorno.Add(lista.GetRange(i, Math.Min(quantidadeMaxima, lista.Count - i)));
                }
            }

            return listasRetorno;
        }

        public List<List<T>> RepartirLista<T>(IEnumerable<T> enumerable, int quantidadeMaxima)
        {
            List<T> lista = enumerable.ToList();
            List<List<T>> listasRetorno = new List<List<T>>();

            if (lista.Count <= quantidadeMaxima)
            {
                listasRetorno.Add(lista);
            }
            else
            {
                for (int i = 0; i < lista.Count; i += quantidadeMaxima)
                {
                    listasRetorno.Add(lista.GetRange(i, Math.Min(quantidadeMaxima, lista.Count - i)));
                }
            }

            return listasRetorno;
        }
    }
}
