using System;
using System.Collections.Generic;
using System.IO;

namespace NR800Utility
{
    /// <summary>
    /// Plain text INI file ([section] lines, key=value lines). Names are compared without case.
    /// Every call reads the file, and every write saves it at once.
    /// </summary>
    class INIFile
    {
        /// <summary>
        /// Both write the key, creating a missing key or section, so a new file gets every key.
        /// </summary>
        public enum iniFileKeyOption
        {
            Force,
            Update,
        }

        private string _path;

        /// <summary>
        /// The file need not exist yet; the first SetKeyValue creates it.
        /// </summary>
        public INIFile(string path)
        {
            _path = path;
        }

        /// <summary>
        /// Returns false for a missing file, section or key and leaves value as it is; the callers
        /// pass no defaultValue (null).
        /// </summary>
        public bool GetKeyValue(string key, ref string value, string defaultValue, string section)
        {
            int insertAt;
            List<string> lines = ReadLines();
            int index = FindKey(lines, key, section, out insertAt);
            if (index < 0) return false;
            value = lines[index].Substring(lines[index].IndexOf('=') + 1).Trim();
            return true;
        }

        public void SetKeyValue(string key, ref string value, string section, iniFileKeyOption opt)
        {
            int insertAt;
            List<string> lines = ReadLines();
            int index = FindKey(lines, key, section, out insertAt);
            string line = key + "=" + value;

            if (index >= 0)
                lines[index] = line;
            else if (insertAt >= 0)
                lines.Insert(insertAt, line);
            else
            {
                lines.Add("[" + section + "]");
                lines.Add(line);
            }
            File.WriteAllLines(_path, lines);
        }

        private List<string> ReadLines()
        {
            return File.Exists(_path) ? new List<string>(File.ReadAllLines(_path)) : new List<string>();
        }

        /// <summary>
        /// Returns the key's line index, or -1. insertAt is the line after the section's last entry,
        /// or -1 when the section is missing.
        /// </summary>
        private static int FindKey(List<string> lines, string key, string section, out int insertAt)
        {
            bool inSection = false;
            insertAt = -1;
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    inSection = string.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                    if (inSection) insertAt = i + 1;
                }
                else if (inSection && line != "")
                {
                    insertAt = i + 1;
                    int eqpos = line.IndexOf('=');
                    if (eqpos > -1 && string.Equals(line.Substring(0, eqpos).Trim(), key, StringComparison.OrdinalIgnoreCase))
                        return i;
                }
            }
            return -1;
        }
    }
}
