/*
 * Application identifiers with explicit, non-consecutive values; numbers in between, such as 2,
 * are not named members.
 */
namespace MideZo.Core.Model
{
  public enum Aplicativos
  {
    DorvaTro = 1,
    LinearMonitor = 6,
    MySql = 7,
    WSLinear = 16    
  }
}
