// Stand-in for the LumenWorks CSV reader (LumenWorks.Framework.IO.Csv), which no registry serves here.
// Only the members the project calls, written from those callers: delimited text read line by line,
// comment and empty lines skipped, optionally only the lines between a section's begin and end marker
// lines, the first record taken as header if asked, quoted fields, trimming, and MinFieldCount
// (a record reads as at least that many fields, the missing ones empty).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace LumenWorks.Framework.IO.Csv
{
    public enum ValueTrimmingOptions { None, UnquotedOnly, QuotedOnly, All }

    public class CsvReader : IDisposable
    {
        private readonly TextReader _reader;
        private readonly List<string[]> _records = new List<string[]>();
        private readonly string[] _headers = new string[0];
        private int _current = -1;

        public CsvReader(TextReader reader, bool hasHeaders, char delimiter, char quote, char escape, char comment,
                         ValueTrimmingOptions trimmingOptions)
            : this(reader, hasHeaders, delimiter, quote, escape, comment, trimmingOptions, null, null)
        {
        }

        public CsvReader(TextReader reader, bool hasHeaders, char delimiter, char quote, char escape, char comment,
                         ValueTrimmingOptions trimmingOptions, string sectionBegin, string sectionEnd)
        {
            _reader = reader;
            HasHeaders = hasHeaders;
            bool inSection = sectionBegin == null, headerRead = false;
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (sectionBegin != null && line.Trim() == (inSection ? sectionEnd : sectionBegin))
                {
                    inSection = !inSection;
                    continue;
                }
                if (!inSection || line.Length == 0 || line[0] == comment) continue;
                string[] fields = Split(line, delimiter, quote, escape, trimmingOptions);
                if (hasHeaders && !headerRead)
                {
                    _headers = fields;
                    headerRead = true;
                }
                else
                    _records.Add(fields);
            }
        }

        public bool HasHeaders { get; private set; }

        public int MinFieldCount { get; set; }

        public string[] GetFieldHeaders()
        {
            return (string[])_headers.Clone();
        }

        /// <summary>Fields of the current record, or of the first one (the header) before any was read.</summary>
        public int FieldCount
        {
            get
            {
                string[] record = _current >= 0 ? _records[_current]
                                : HasHeaders || _records.Count == 0 ? _headers : _records[0];
                return Math.Max(record.Length, MinFieldCount);
            }
        }

        public bool ReadNextRecord()
        {
            if (_current + 1 >= _records.Count) return false;
            _current++;
            return true;
        }

        /// <summary>A field of the current record.</summary>
        public string this[int field]
        {
            get { return Field(_records[_current], field); }
        }

        /// <summary>A field of any data record (0 = the first after the header).</summary>
        public string this[int record, int field]
        {
            get { return Field(_records[record], field); }
        }

        public void Dispose()
        {
            _reader.Dispose();
        }

        private string Field(string[] record, int field)
        {
            return field < record.Length || field >= MinFieldCount ? record[field] : "";
        }

        private static string[] Split(string line, char delimiter, char quote, char escape, ValueTrimmingOptions trimming)
        {
            List<string> fields = new List<string>();
            StringBuilder field = new StringBuilder();
            bool quoted = false, inQuotes = false;
            for (int i = 0; i <= line.Length; i++)
            {
                if (i == line.Length || (!inQuotes && line[i] == delimiter))
                {
                    bool trim = trimming == ValueTrimmingOptions.All
                                || trimming == (quoted ? ValueTrimmingOptions.QuotedOnly : ValueTrimmingOptions.UnquotedOnly);
                    fields.Add(trim ? field.ToString().Trim() : field.ToString());
                    field.Clear();
                    quoted = false;
                }
                else if (inQuotes && line[i] == escape && i + 1 < line.Length && line[i + 1] == quote)
                    field.Append(line[++i]);
                else if (line[i] == quote && (inQuotes || field.ToString().Trim().Length == 0))
                {
                    if (!inQuotes) field.Clear();
                    inQuotes = !inQuotes;
                    quoted = true;
                }
                else
                    field.Append(line[i]);
            }
            return fields.ToArray();
        }
    }
}
