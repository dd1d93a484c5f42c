/*
 * Declares conversions between a named file and a byte array, both ways.
 */
namespace EvneNex.Interface
{
    public interface IFuncoesMonitorController
    {
        string ByteArrayparaArquivo(string fileName, byte[] byteArray);
        byte[] ArquivoparaByte(string fileName);
    }
}
