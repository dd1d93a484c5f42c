/*
 * Declares a class holding a private static flag and an empty constructor.
 */
using MideZo.Core;
using LinearMonitorCommons.Model;
using System.Text.Json;


namespace MideZo
{
    public class Gerenciador
    {
        private static bool _containerRegistrado;

        public Gerenciador()
        {
            
        }
    }
}
