// ManagementINI: the INI file reader/writer the driver calls (ReadKey/WriteFile). It was not in the
// repository; written from its callers: a missing file, section or key reads as "".
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace dorvoNix
{
    public class ManagementINI
    {
        private readonly string path;
        private static readonly object lck = new object();

        public ManagementINI(string path)
        {
            this.path = path;
        }

        public string ReadKey(string section, string key)
        {
            lock (lck)
            {
                if (!File.Exists(path)) return "";
                string cur = null;
                foreach (string raw in File.ReadAllLines(path, Encoding.Default))
                {
                    string line = raw.Trim();
                    if (line.StartsWith("[") && line.EndsWith("]"))
                        cur = line.Substring(1, line.Length - 2).Trim();
                    else if (cur != null && string.Equals(cur, section, StringComparison.OrdinalIgnoreCase))
                    {
                        int eq = line.IndexOf('=');
                        if (eq > 0 && string.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                            return line.Substring(eq + 1).Trim();
                    }
                }
                return "";
            }
        }

        public void WriteFile(string section, string key, string value)
        {
            lock (lck)
            {
                List<string> lines = File.Exists(path) ? new List<string>(File.ReadAllLines(path, Encoding.Default)) : new List<string>();
                int secStart = -1, secEnd = lines.Count;
                for (int i = 0; i < lines.Count; i++)
                {
                    string line = lines[i].Trim();
                    if (line.StartsWith("[") && line.EndsWith("]"))
                    {
                        if (secStart >= 0) { secEnd = i; break; }
                        if (string.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase))
                            secStart = i;
                    }
                }
                if (secStart < 0)
                {
                    lines.Add("[" + section + "]");
                    lines.Add(key + "=" + value);
                }
                else
                {
                    int found = -1;
                    for (int i = secStart + 1; i < secEnd; i++)
                    {
                        int eq = lines[i].IndexOf('=');
                        if (eq > 0 && string.Equals(lines[i].Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase)) { found = i; break; }
                    }
                    if (found >= 0) lines[found] = key + "=" + value;
                    else
                    {
                        int at = secEnd;
                        while (at > secStart + 1 && lines[at - 1].Trim() == "") at--;
                        lines.Insert(at, key + "=" + value);
                    }
                }
                File.WriteAllLines(path, lines.ToArray(), Encoding.Default);
            }
        }
    }
}
