using System;
using System.IO;

namespace PosSync
{
    /// <summary>
    /// Reads INI files: "[section]" lines, then "key=value" lines. Keys and sections match
    /// without regard to case, as the Windows profile functions do.
    /// </summary>
    public class OperateIniFile
    {
        /// <summary>
        /// The value of key in section, or def when the file, the section or the key is missing.
        /// </summary>
        public static string ReadIniData(string section, string key, string def, string iniFilePath)
        {
            if (!File.Exists(iniFilePath))
                return def;
            string current = null;
            foreach (string raw in File.ReadAllLines(iniFilePath))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = line.Substring(1, line.Length - 2).Trim();
                    continue;
                }
                int eq = line.IndexOf('=');
                if (eq > 0 && string.Equals(current, section, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                {
                    return line.Substring(eq + 1).Trim();
                }
            }
            return def;
        }
    }
}
