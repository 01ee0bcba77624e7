using System;
using System.IO;
using System.Text;

namespace ActualizarZalterioLite
{
    /// <summary>
    /// Reads an ini file as Windows' profile functions do: [section] headers, key=value lines,
    /// names compared without case, the value trimmed.
    /// </summary>
    public class IniFile
    {
        private readonly string path;

        public IniFile(string iniPath)
        {
            path = iniPath;
        }

        /// <summary>
        /// A missing file, section or key gives "". The first matching section and key win.
        /// </summary>
        public string Read(string key, string section)
        {
            if (!File.Exists(path))
            {
                return "";
            }
            bool enSeccion = false;
            foreach (string linea in File.ReadAllLines(path, Encoding.Default))
            {
                string texto = linea.Trim();
                if (texto.StartsWith("["))
                {
                    int cierre = texto.IndexOf(']');
                    string nombre = cierre > 0 ? texto.Substring(1, cierre - 1) : texto.Substring(1);
                    if (enSeccion)
                    {
                        return "";
                    }
                    enSeccion = string.Equals(nombre.Trim(), section, StringComparison.OrdinalIgnoreCase);
                    continue;
                }
                int igual = texto.IndexOf('=');
                if (enSeccion && igual > 0 && string.Equals(texto.Substring(0, igual).Trim(), key, StringComparison.OrdinalIgnoreCase))
                {
                    string valor = texto.Substring(igual + 1).Trim();
                    // Like Windows, a value wrapped in matching quotes is returned without them.
                    if (valor.Length > 1 && (valor[0] == '"' || valor[0] == '\'') && valor[valor.Length - 1] == valor[0])
                    {
                        valor = valor.Substring(1, valor.Length - 2);
                    }
                    return valor;
                }
            }
            return "";
        }
    }
}
