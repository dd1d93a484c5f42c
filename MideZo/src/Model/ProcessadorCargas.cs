/*
 * Holds the two text constants servidor and concentrador and nothing else.
 */
namespace MideZo.Model
{
    public abstract class ProcessadorCargas
    {
        public const string SERVIDOR = "servidor";
        public const string CONCENTRADOR = "concentrador";
    }
}
