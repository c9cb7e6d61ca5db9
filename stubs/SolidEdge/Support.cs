// Stand-in for Solid Edge (the host is not rebuilt): helpers shared by its object model - the 1-based
// collections, reading and writing the stand-in's own XML document files, and the formula evaluator
// behind variables.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace SolidEdgeStandIn
{
    /// <summary>A read-only, 1-based collection as the host's collections are: Count, Item(i), For Each.</summary>
    public class StandInList<T> : IEnumerable<T>
    {
        internal readonly List<T> List;

        internal StandInList() : this(new List<T>()) { }

        internal StandInList(List<T> list)
        {
            List = list;
        }

        public int Count => List.Count;

        public T Item(int Index)
        {
            if (Index < 1 || Index > List.Count) throw new ArgumentOutOfRangeException(nameof(Index), Index, "Index runs from 1 to " + List.Count);
            return List[Index - 1];
        }

        public IEnumerator<T> GetEnumerator() => List.ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Attribute access for the document files; numbers are written culture-independent.</summary>
    internal static class Xml
    {
        internal static string Str(XElement e, string name, string fallback = "") => (string)e.Attribute(name) ?? fallback;

        internal static double Dbl(XElement e, string name, double fallback = 0)
        {
            string s = (string)e.Attribute(name);
            return s == null ? fallback : double.Parse(s, CultureInfo.InvariantCulture);
        }

        internal static int Int(XElement e, string name, int fallback = 0)
        {
            string s = (string)e.Attribute(name);
            return s == null ? fallback : int.Parse(s, CultureInfo.InvariantCulture);
        }

        internal static bool Bool(XElement e, string name, bool fallback = false)
        {
            string s = (string)e.Attribute(name);
            return s == null ? fallback : bool.Parse(s);
        }

        internal static string Num(double d) => d.ToString("R", CultureInfo.InvariantCulture);

        /// <summary>A point or vector written as "x y z".</summary>
        internal static double[] Vec(XElement e, string name)
        {
            string s = (string)e.Attribute(name);
            if (s == null) return null;
            return s.Split(new[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(p => double.Parse(p, CultureInfo.InvariantCulture)).ToArray();
        }

        internal static string Vec(IEnumerable<double> v) => string.Join(" ", v.Select(Num));

        /// <summary>Writes every public read/write property of a simple type (text, number, flag, enum) as an attribute.</summary>
        internal static void WriteProps(object o, XElement e, params string[] skip)
        {
            foreach (PropertyInfo p in SimpleProps(o.GetType(), skip))
            {
                object v = p.GetValue(o, null);
                if (v == null || (v is string s && s.Length == 0)) continue;
                e.SetAttributeValue(p.Name, v is double d ? Num(d) : v is bool b ? (b ? "true" : "false") : v is Enum ? EnumName(v)
                                            : Convert.ToString(v, CultureInfo.InvariantCulture));
            }
        }

        /// <summary>Sets the properties that <see cref="WriteProps"/> writes from the element's attributes (names ignore case).</summary>
        internal static void ReadProps(object o, XElement e, params string[] skip)
        {
            foreach (PropertyInfo p in SimpleProps(o.GetType(), skip))
            {
                XAttribute a = e.Attributes().FirstOrDefault(x => string.Equals(x.Name.LocalName, p.Name, StringComparison.OrdinalIgnoreCase));
                if (a == null) continue;
                Type t = p.PropertyType;
                object v = t.IsEnum ? Enum.Parse(t, a.Value, true) : Convert.ChangeType(a.Value, t, CultureInfo.InvariantCulture);
                p.SetValue(o, v, null);
            }
        }

        /// <summary>The first declared name of an enum value (enums here have aliases).</summary>
        private static string EnumName(object v)
        {
            FieldInfo f = v.GetType().GetFields(BindingFlags.Public | BindingFlags.Static).FirstOrDefault(x => Equals(x.GetValue(null), v));
            return f?.Name ?? Convert.ToString(Convert.ToInt64(v), CultureInfo.InvariantCulture);
        }

        private static IEnumerable<PropertyInfo> SimpleProps(Type t, string[] skip)
        {
            return t.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                    .Where(p => p.CanRead && p.CanWrite && p.GetSetMethod() != null && p.GetIndexParameters().Length == 0
                                && !skip.Contains(p.Name)
                                && (p.PropertyType == typeof(string) || p.PropertyType == typeof(double) || p.PropertyType == typeof(int)
                                    || p.PropertyType == typeof(bool) || p.PropertyType.IsEnum));
        }
    }

    /// <summary>
    /// Evaluates a variable formula: numbers, names of other variables or dimensions, + - * / ^,
    /// parentheses and the functions sqrt, abs, sin, cos, tan, min, max. Anything else throws a FormatException.
    /// </summary>
    internal class FormulaEvaluator
    {
        private readonly string _text;
        private readonly Func<string, double> _resolve;
        private int _pos;

        private FormulaEvaluator(string text, Func<string, double> resolve)
        {
            _text = text;
            _resolve = resolve;
        }

        internal static double Evaluate(string text, Func<string, double> resolve)
        {
            FormulaEvaluator f = new FormulaEvaluator(text, resolve);
            double v = f.Sum();
            f.SkipBlanks();
            if (f._pos < text.Length) throw f.Error();
            return v;
        }

        private FormatException Error() => new FormatException("Invalid formula at position " + (_pos + 1) + ": " + _text);

        private void SkipBlanks()
        {
            while (_pos < _text.Length && char.IsWhiteSpace(_text[_pos])) _pos++;
        }

        private bool Take(char c)
        {
            SkipBlanks();
            if (_pos < _text.Length && _text[_pos] == c) { _pos++; return true; }
            return false;
        }

        private double Sum()
        {
            double v = Product();
            while (true)
            {
                if (Take('+')) v += Product();
                else if (Take('-')) v -= Product();
                else return v;
            }
        }

        private double Product()
        {
            double v = Power();
            while (true)
            {
                if (Take('*')) v *= Power();
                else if (Take('/')) v /= Power();
                else return v;
            }
        }

        private double Power()
        {
            double v = Unary();
            return Take('^') ? Math.Pow(v, Power()) : v;
        }

        private double Unary()
        {
            if (Take('-')) return -Unary();
            if (Take('+')) return Unary();
            return Primary();
        }

        private double Primary()
        {
            if (Take('('))
            {
                double v = Sum();
                if (!Take(')')) throw Error();
                return v;
            }
            SkipBlanks();
            int start = _pos;
            if (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.'))
            {
                while (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.')) _pos++;
                if (_pos < _text.Length && (_text[_pos] == 'e' || _text[_pos] == 'E'))
                {
                    _pos++;
                    if (_pos < _text.Length && (_text[_pos] == '+' || _text[_pos] == '-')) _pos++;
                    while (_pos < _text.Length && char.IsDigit(_text[_pos])) _pos++;
                }
                if (!double.TryParse(_text.Substring(start, _pos - start), NumberStyles.Float, CultureInfo.InvariantCulture, out double n)) throw Error();
                return n;
            }
            while (_pos < _text.Length && (char.IsLetterOrDigit(_text[_pos]) || _text[_pos] == '_')) _pos++;
            if (_pos == start) throw Error();
            string name = _text.Substring(start, _pos - start);
            if (!Take('(')) return _resolve(name);
            List<double> args = new List<double> { Sum() };
            while (Take(',')) args.Add(Sum());
            if (!Take(')')) throw Error();
            switch (name.ToLowerInvariant())
            {
                case "sqrt": return Math.Sqrt(args[0]);
                case "abs": return Math.Abs(args[0]);
                case "sin": return Math.Sin(args[0]);
                case "cos": return Math.Cos(args[0]);
                case "tan": return Math.Tan(args[0]);
                case "min": return args.Min();
                case "max": return args.Max();
                default: throw new FormatException("Unknown function " + name + " in formula: " + _text);
            }
        }
    }
}
