using System.Globalization;
using System.IO;
using System.Reflection;

namespace ZenbeZo.Infra.Settings;

/// <summary>
/// An INI file read into a settings object: each public property takes the value of the key of
/// the same name (any section, case ignored). A missing file gives an object with its defaults.
/// </summary>
public class IniFile
{
    private readonly string _caminho;
    private readonly FileAccess _acesso;

    public IniFile(string caminho, FileAccess acesso)
    {
        _caminho = caminho;
        _acesso = acesso;
    }

    public T GetFile<T>() where T : new()
    {
        var resultado = new T();
        if (!File.Exists(_caminho))
            return resultado;

        var valores = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        using (var stream = new FileStream(_caminho, FileMode.Open, _acesso, FileShare.ReadWrite))
        using (var leitor = new StreamReader(stream))
        {
            string? linha;
            while ((linha = leitor.ReadLine()) != null)
            {
                linha = linha.Trim();
                var igual = linha.IndexOf('=');
                if (linha.StartsWith(";") || linha.StartsWith("[") || igual <= 0)
                    continue;
                valores[linha.Substring(0, igual).Trim()] = linha.Substring(igual + 1).Trim();
            }
        }

        foreach (var propriedade in typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance))
        {
            if (!propriedade.CanWrite || !valores.TryGetValue(propriedade.Name, out var texto))
                continue;
            var tipo = Nullable.GetUnderlyingType(propriedade.PropertyType) ?? propriedade.PropertyType;
            propriedade.SetValue(resultado, Convert.ChangeType(texto, tipo, CultureInfo.InvariantCulture));
        }

        return resultado;
    }
}
