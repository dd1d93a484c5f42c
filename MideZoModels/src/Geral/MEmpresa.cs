/*
 * Holds an Emp_Codigo with two strings, Emp_Razao and Emp_Cgc.
 */
namespace MideZo.Models.Geral
{
    public class MEmpresa
    {
        public int Emp_Codigo { get; set; }
        public string Emp_Razao { get; set; }
        public string Emp_Cgc { get; set; }
    }
}
