// Stand-in for the AMS.Profile library (outside code that cannot be had): a profile of sections holding
// named entries, kept in an INI file ("[Section]" lines, then "Entry=Value" lines; ";" starts a comment).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace AMS.Profile
{
    public abstract class Profile
    {
        protected Profile(string name)
        {
            Name = name;
        }

        /// <summary>The file the profile is kept in.</summary>
        public string Name { get; }

        /// <summary>When set, SetValue throws.</summary>
        public bool ReadOnly { get; set; }

        /// <summary>The entry's text, or null when the section or entry is missing.</summary>
        public abstract object GetValue(string section, string entry);

        /// <summary>The entry converted to the type of the default, or the default when it is missing or does not convert.</summary>
        public object GetValue(string section, string entry, object defaultValue)
        {
            object value = GetValue(section, entry);
            if (value == null || defaultValue == null) return value ?? defaultValue;
            try { return Convert.ChangeType(value, defaultValue.GetType(), CultureInfo.InvariantCulture); }
            catch (FormatException) { return defaultValue; }
        }

        public abstract void SetValue(string section, string entry, object value);

        public bool HasEntry(string section, string entry) => GetValue(section, entry) != null;

        protected void VerifyNotReadOnly()
        {
            if (ReadOnly) throw new InvalidOperationException("The profile is read-only: " + Name);
        }
    }

    /// <summary>A profile in an INI file; every change is written to the file at once.</summary>
    public class Ini : Profile
    {
        public Ini(string fileName) : base(fileName) { }

        public override object GetValue(string section, string entry)
        {
            return Read().TryGetValue(section, out var entries) && entries.TryGetValue(entry, out string value) ? value : null;
        }

        public override void SetValue(string section, string entry, object value)
        {
            VerifyNotReadOnly();
            var sections = Read();
            if (!sections.TryGetValue(section, out var entries)) sections[section] = entries = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            entries[entry] = Convert.ToString(value, CultureInfo.InvariantCulture);
            File.WriteAllLines(Name, sections.SelectMany(s => new[] { "[" + s.Key + "]" }.Concat(s.Value.Select(e => e.Key + "=" + e.Value))));
        }

        private Dictionary<string, Dictionary<string, string>> Read()
        {
            var sections = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
            if (!File.Exists(Name)) return sections;
            Dictionary<string, string> current = null;
            foreach (string raw in File.ReadAllLines(Name))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    string name = line.Substring(1, line.Length - 2).Trim();
                    if (!sections.TryGetValue(name, out current)) sections[name] = current = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                }
                else if (current != null && line.Contains("="))
                    current[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim();
            }
            return sections;
        }
    }
}
