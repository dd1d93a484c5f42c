/*
 * Period options with explicit values from 0 to 365 that are not consecutive, so only these exact
 * numbers map to members.
 */
namespace MideZo.Core.Model
{
  public enum Periodicidade
  {
    Segundos = 0,
    Diaria = 1,
    Semanal = 7,
    Quinzenal = 15,
    Mensal = 30,
    Bimestral = 60,
    Trimestral = 90,
    Semestral = 180,
    Anual = 365
  }
}
