// Stand-in for Solid Edge (the host is not rebuilt): what every document has - its file, units,
// variables, property sets and attribute sets - and the document file, a plain XML of the stand-in's own:
// <Document Type="Draft|Part|SheetMetal|Assembly|SyncPart|SyncSheetMetal|SyncAssembly" GeometricVersion="n" [Teamcenter="version"]>
//   <Unit Type="1" Units="17"/>   <DimStyle Name="ISO" PrimaryUnits="..."/>
//   <Variable Name="L" Value="0.1" Formula="" UnitsType="1" Comment="" Expose="true" ExposeName=""/>
//   <PropertySet Name="Custom"><Property Name="Author" Value="..." Type="String"/></PropertySet>
//   ... then what the document kind holds (sheets; models; occurrences).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using SolidEdgeConstants_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgeFramework_VALRETIA
{
    public abstract class SolidEdgeDocument
    {
        internal readonly List<Dimension> ModelDimensions = new List<Dimension>();
        internal readonly Dictionary<string, DimStyle> DimStyles = new Dictionary<string, DimStyle>(StringComparer.OrdinalIgnoreCase);

        internal SolidEdgeDocument(Application application, DocumentTypeConstants type)
        {
            Application = application;
            Type = type;
            UnitsOfMeasure = new UnitsOfMeasure();
            Variables = new Variables(this);
            Properties = new PropertySets();
        }

        public Application Application { get; }
        public Application Parent => Application;
        public DocumentTypeConstants Type { get; }
        /// <summary>The file name with its extension.</summary>
        public string Name { get; private set; } = "";
        /// <summary>The full path of the file; the name alone while the document was never saved.</summary>
        public string FullName { get; private set; } = "";
        /// <summary>The folder of the file; empty while the document was never saved.</summary>
        public string Path { get; private set; } = "";
        public bool ReadOnly => Path.Length > 0 && File.Exists(FullName) && new FileInfo(FullName).IsReadOnly;
        public UnitsOfMeasure UnitsOfMeasure { get; }
        public Variables Variables { get; }
        public PropertySets Properties { get; }
        /// <summary>Counts the changes of geometry and material.</summary>
        public int GeometricVersion { get; internal set; }
        /// <summary>The Teamcenter version the document came from; null for a local file.</summary>
        internal string TeamcenterVersion { get; private set; }

        internal abstract string Extension { get; }

        /// <summary>Every dimension of the document, for variable look-ups.</summary>
        internal virtual IEnumerable<Dimension> AllDimensions => ModelDimensions;

        public void Activate()
        {
            if (Application.Documents.List.Contains(this)) Application.SetActive(this);
        }

        public void Save()
        {
            if (Path.Length == 0) throw new InvalidOperationException(Name + " was never saved; use SaveAs.");
            Application.Events.OnBeforeDocumentSave(this);
            new XDocument(ToXml()).Save(FullName);
            Application.Events.OnAfterDocumentSave(this);
        }

        public void SaveAs(string NewName)
        {
            SetFile(System.IO.Path.GetFullPath(NewName), null);
            Save();
        }

        public void Close()
        {
            Application.Events.OnBeforeDocumentClose(this);
            Application.Documents.Remove(this);
        }

        /// <summary>Printing only tells the tools; the stand-in has no printer.</summary>
        public void Print()
        {
            double modelToDC = 1;
            int rect = 0;
            Application.Events.OnBeforeDocumentPrint(this, 0, ref modelToDC, ref rect);
        }

        internal void SetFile(string fullName, string name)
        {
            FullName = fullName ?? name;
            Name = fullName == null ? name : System.IO.Path.GetFileName(fullName);
            Path = fullName == null ? "" : System.IO.Path.GetDirectoryName(fullName);
        }

        /// <summary>Resolves a file named in this document (an occurrence or a model link) against its folder.</summary>
        internal SolidEdgeDocument Reference(string file)
        {
            string full = System.IO.Path.IsPathRooted(file) || Path.Length == 0 ? System.IO.Path.GetFullPath(file) : System.IO.Path.Combine(Path, file);
            return Application.Documents.Reference(full);
        }

        internal static SolidEdgeDocument Read(Application app, string fullName)
        {
            XElement root = XDocument.Load(fullName).Root;
            SolidEdgeDocument doc = Create(app, root);
            doc.SetFile(fullName, null);
            doc.Load(root);
            return doc;
        }

        internal static SolidEdgeDocument Create(Application app, XElement root)
        {
            string kind = Xml.Str(root, "Type");
            DocumentTypeConstants type = (DocumentTypeConstants)Enum.Parse(typeof(DocumentTypeConstants), "ig" + kind + "Document", true);
            switch (type)
            {
                case DocumentTypeConstants.igDraftDocument: return new SolidEdgeDraft_VALRETIA.DraftDocument(app);
                case DocumentTypeConstants.igPartDocument:
                case DocumentTypeConstants.igSyncPartDocument: return new SolidEdgePart_VALRETIA.PartDocument(app, type);
                case DocumentTypeConstants.igSheetMetalDocument:
                case DocumentTypeConstants.igSyncSheetMetalDocument: return new SolidEdgePart_VALRETIA.SheetMetalDocument(app, type);
                case DocumentTypeConstants.igAssemblyDocument:
                case DocumentTypeConstants.igSyncAssemblyDocument: return new SolidEdgeAssembly_VALRETIA.AssemblyDocument(app, type);
                default: throw new InvalidDataException("Unknown document type: " + kind);
            }
        }

        internal void Load(XElement root)
        {
            GeometricVersion = Xml.Int(root, "GeometricVersion");
            TeamcenterVersion = Xml.Str(root, "Teamcenter", null);
            UnitsOfMeasure.Load(root);
            foreach (XElement e in root.Elements("DimStyle"))
            {
                DimStyle style = new DimStyle();
                Xml.ReadProps(style, e);
                DimStyles[style.Name] = style;
            }
            Variables.Load(root);
            Properties.Load(root);
            ModelDimensions.AddRange(root.Elements("Dimension").Select(ReadDimension));
            LoadContent(root);
        }

        internal XElement ToXml()
        {
            XElement root = new XElement("Document", new XAttribute("Type", Type.ToString().Substring(2, Type.ToString().Length - 10)));
            root.SetAttributeValue("GeometricVersion", GeometricVersion);
            root.SetAttributeValue("Teamcenter", TeamcenterVersion);
            UnitsOfMeasure.Save(root);
            foreach (DimStyle style in AllDimensions.Select(d => d.Style).Concat(DimStyles.Values).GroupBy(s => s.Name).Select(g => g.First()))
            {
                XElement e = new XElement("DimStyle");
                Xml.WriteProps(style, e);
                root.Add(e);
            }
            Variables.Save(root);
            Properties.Save(root);
            root.Add(ModelDimensions.Select(WriteDimension));
            SaveContent(root);
            return root;
        }

        protected abstract void LoadContent(XElement root);
        protected abstract void SaveContent(XElement root);

        /// <summary>A &lt;Dimension&gt;: Name, Style (a DimStyle's name) and the dimension's settable properties as attributes.</summary>
        internal Dimension ReadDimension(XElement e)
        {
            Dimension d = new Dimension();
            Xml.ReadProps(d, e);
            d.set_Name(Xml.Str(e, "Name"));
            string styleName = Xml.Str(e, "Style", null);
            if (styleName != null)
            {
                if (!DimStyles.TryGetValue(styleName, out DimStyle style)) DimStyles[styleName] = style = new DimStyle { Name = styleName };
                d.Style = style;
            }
            return d;
        }

        internal static XElement WriteDimension(Dimension d)
        {
            XElement e = new XElement("Dimension", new XAttribute("Name", d.get_Name()), new XAttribute("Style", d.Style.Name));
            Xml.WriteProps(d, e);
            return e;
        }
    }

    /// <summary>
    /// The units a document shows values in, per unit type. Values inside are SI (m, rad, kg, s, m², m/s, m³).
    /// Unit types: 1 distance, 2 angle, 3 mass, 4 time, 13 area, 37 velocity, 56 volume, 58 scale (no unit).
    /// </summary>
    public class UnitsOfMeasure
    {
        // type, unit code, symbol, display units per SI unit, decimals shown; the first of a type is its default.
        private static readonly (int Type, int Code, string Symbol, double Factor, int Decimals)[] Table =
        {
            (1, 17, "mm", 1000, 2), (1, 16, "cm", 100, 3), (1, 15, "m", 1, 4), (1, 18, "in", 1 / 0.0254, 3),
            (2, 20, "°", 180 / Math.PI, 2), (2, 21, "rad", 1, 4),
            (3, 30, "kg", 1, 3), (3, 31, "g", 1000, 1), (3, 32, "lbm", 1 / 0.45359237, 3),
            (4, 40, "s", 1, 2), (4, 41, "min", 1.0 / 60, 2),
            (13, 131, "mm^2", 1e6, 2), (13, 130, "m^2", 1, 4),
            (37, 371, "mm/s", 1000, 2), (37, 370, "m/s", 1, 4), (37, 372, "m/min", 60, 3),
            (56, 561, "mm^3", 1e9, 2), (56, 560, "m^3", 1, 6),
            (58, 580, "", 1, 3)
        };

        private readonly Dictionary<int, UnitOfMeasure> _items = new Dictionary<int, UnitOfMeasure>();

        /// <summary>
        /// Only the unit types in the table exist here, so any other type throws ArgumentException,
        /// while Solid Edge also knows many other unit types, such as force or density.
        /// </summary>
        public UnitOfMeasure Item(int UnitType)
        {
            if (!_items.TryGetValue(UnitType, out UnitOfMeasure u))
            {
                var first = Table.FirstOrDefault(t => t.Type == UnitType);
                if (first.Type == 0) throw new ArgumentException("Unknown unit type " + UnitType, nameof(UnitType));
                _items[UnitType] = u = new UnitOfMeasure(UnitType, first.Code);
            }
            return u;
        }

        /// <summary>The value (SI) as "&lt;number&gt; &lt;unit&gt;" in the document's unit, in the current culture.</summary>
        public object FormatUnit(int UnitType, double Value, object Precision = null)
        {
            var unit = Current(UnitType);
            int decimals = Precision == null || Precision is System.Reflection.Missing ? unit.Decimals : Convert.ToInt32(Precision, CultureInfo.InvariantCulture);
            string number = (Value * unit.Factor).ToString("F" + decimals, CultureInfo.CurrentCulture);
            return unit.Symbol.Length == 0 ? number : number + " " + unit.Symbol;
        }

        /// <summary>Text with an optional unit of the type (else the document's unit) to the SI value.</summary>
        public object ParseUnit(int UnitType, string Text)
        {
            Match m = Regex.Match(Text ?? "", @"^\s*([-+]?[0-9.,]+(?:[eE][-+]?[0-9]+)?)\s*(.*?)\s*$");
            if (!m.Success) throw new FormatException("No number in \"" + Text + "\"");
            if (!double.TryParse(m.Groups[1].Value, NumberStyles.Float, CultureInfo.CurrentCulture, out double number)
                && !double.TryParse(m.Groups[1].Value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                throw new FormatException("No number in \"" + Text + "\"");
            var unit = m.Groups[2].Value.Length == 0 ? Current(UnitType) : Table.FirstOrDefault(t => t.Type == UnitType && t.Symbol == m.Groups[2].Value);
            if (unit.Type == 0) throw new FormatException("Unknown unit \"" + m.Groups[2].Value + "\" for unit type " + UnitType);
            return number / unit.Factor;
        }

        private (int Type, int Code, string Symbol, double Factor, int Decimals) Current(int type)
        {
            int code = Item(type).Units;
            var unit = Table.FirstOrDefault(t => t.Type == type && t.Code == code);
            if (unit.Type == 0) throw new InvalidOperationException("Unit " + code + " is not a unit of type " + type);
            return unit;
        }

        internal void Load(XElement root)
        {
            foreach (XElement e in root.Elements("Unit")) Item(Xml.Int(e, "Type")).Units = Xml.Int(e, "Units");
        }

        internal void Save(XElement root)
        {
            foreach (UnitOfMeasure u in _items.Values)
                root.Add(new XElement("Unit", new XAttribute("Type", u.Type), new XAttribute("Units", u.Units)));
        }
    }

    public class UnitOfMeasure
    {
        internal UnitOfMeasure(int type, int units)
        {
            Type = type;
            Units = units;
        }

        public int Type { get; }
        /// <summary>The unit values of this type are shown in (17 = mm for distances).</summary>
        public int Units { get; set; }
    }

    public class Variables : StandInList<variable>
    {
        private readonly SolidEdgeDocument _doc;

        internal Variables(SolidEdgeDocument doc)
        {
            _doc = doc;
        }

        /// <summary>The variable or dimension of that name, or null.</summary>
        public object Translate(string Name)
        {
            return (object)List.FirstOrDefault(v => string.Equals(v.Name, Name, StringComparison.OrdinalIgnoreCase))
                   ?? _doc.AllDimensions.FirstOrDefault(d => Matches(d, Name));
        }

        /// <summary>Adds a variable; a formula that is a plain number sets the value.</summary>
        public variable Add(string Name, string Formula, int UnitsType)
        {
            if (Translate(Name) != null) throw new ArgumentException("The name is in use: " + Name, nameof(Name));
            variable v = new variable(this, Name, UnitsType);
            if (double.TryParse(Formula, NumberStyles.Float, CultureInfo.InvariantCulture, out double value)) v.Value = value;
            else v.Formula = Formula ?? "";
            List.Add(v);
            return v;
        }

        private static bool Matches(Dimension d, string name)
        {
            return new[] { d.VariableTableName, d.get_Name(), d.SystemName, d.DisplayName }
                   .Any(n => !string.IsNullOrEmpty(n) && string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Sets the physical property variables (SI values), adding them when missing, as computing the properties does.</summary>
        internal void SetPhysical(double mass, double volume, double area)
        {
            foreach (var (name, type, value) in new[] { ("Mass", UnitTypeConstants.igUnitMass, mass), ("Volume", UnitTypeConstants.igUnitVolume, volume),
                                                        ("Surface_Area", UnitTypeConstants.igUnitArea, area) })
                ((Translate(name) as variable) ?? Add(name, "0", (int)type)).Value = value;
        }

        /// <summary>The value a formula sees for a name.</summary>
        internal double ValueOf(string name)
        {
            switch (Translate(name))
            {
                case variable v: return v.Evaluate();
                case Dimension d: return d.Value;
                default: throw new FormatException("Unknown name in formula: " + name);
            }
        }

        internal void Load(XElement root)
        {
            foreach (XElement e in root.Elements("Variable"))
            {
                variable v = new variable(this, Xml.Str(e, "Name"), Xml.Int(e, "UnitsType", 1));
                v.Value = Xml.Dbl(e, "Value");
                v.Formula = Xml.Str(e, "Formula");
                v.SetComment(Xml.Str(e, "Comment"));
                v.Expose = Xml.Bool(e, "Expose", true);
                v.ExposeName = Xml.Str(e, "ExposeName");
                List.Add(v);
            }
        }

        internal void Save(XElement root)
        {
            foreach (variable v in List)
            {
                XElement e = new XElement("Variable", new XAttribute("Name", v.Name), new XAttribute("Value", Xml.Num(v.Value)),
                                          new XAttribute("UnitsType", v.UnitsType), new XAttribute("Expose", v.Expose));
                if (v.Formula.Length > 0) e.SetAttributeValue("Formula", v.Formula);
                if (v.GetComment().Length > 0) e.SetAttributeValue("Comment", v.GetComment());
                if (v.ExposeName.Length > 0) e.SetAttributeValue("ExposeName", v.ExposeName);
                root.Add(e);
            }
        }
    }

    /// <summary>A document variable; with a formula its value is computed from the other variables and dimensions.</summary>
    public class variable
    {
        private readonly Variables _owner;
        private double _value;
        private string _comment = "";
        private bool _evaluating;

        internal variable(Variables owner, string name, int unitsType)
        {
            _owner = owner;
            Name = name;
            UnitsType = unitsType;
        }

        public string Name { get; }
        public int UnitsType { get; set; }
        public bool Expose { get; set; } = true;
        /// <summary>The name of the file property an exposed variable is published as.</summary>
        public string ExposeName { get; set; } = "";
        /// <summary>The formula the value follows; empty for a plain value.</summary>
        public string Formula { get; set; } = "";

        /// <summary>The value (SI); setting it replaces a formula.</summary>
        public double Value
        {
            get
            {
                try { return Evaluate(); }
                catch (FormatException) { return _value; }
            }
            set
            {
                _value = value;
                Formula = "";
            }
        }

        /// <summary>Evaluates the formula now; throws on an invalid one.</summary>
        public void GetValue(ref string ValueText)
        {
            ValueText = Evaluate().ToString(CultureInfo.InvariantCulture);
        }

        public string GetComment() => _comment;

        public void SetComment(string Comment) => _comment = Comment ?? "";

        public void Delete() => _owner.List.Remove(this);

        internal double Evaluate()
        {
            if (Formula.Length == 0) return _value;
            if (_evaluating) throw new FormatException("The formula of " + Name + " refers to itself.");
            _evaluating = true;
            try { return _value = FormulaEvaluator.Evaluate(Formula, _owner.ValueOf); }
            finally { _evaluating = false; }
        }
    }

    /// <summary>The document's property sets, each looked up by name or 1-based index.</summary>
    public class PropertySets : StandInList<Properties>
    {
        internal PropertySets()
        {
            foreach (string name in new[] { "SummaryInformation", "DocumentSummaryInformation", "ExtendedSummaryInformation",
                                            "ProjectInformation", "MechanicalModeling", "Custom" })
                List.Add(new Properties(name));
        }

        /// <summary>The set of that name (or index), or null.</summary>
        public Properties Item(object Index)
        {
            return Index is string name ? List.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                                        : base.Item(Convert.ToInt32(Index, CultureInfo.InvariantCulture));
        }

        internal void Load(XElement root)
        {
            foreach (XElement e in root.Elements("PropertySet"))
            {
                string name = Xml.Str(e, "Name");
                Properties set = Item(name);
                if (set == null) List.Add(set = new Properties(name));
                foreach (XElement p in e.Elements("Property"))
                {
                    string type = Xml.Str(p, "Type", "String");
                    object value = Convert.ChangeType(Xml.Str(p, "Value"), System.Type.GetType("System." + type, true), CultureInfo.InvariantCulture);
                    set.Add(Xml.Str(p, "Name"), value);
                }
            }
        }

        internal void Save(XElement root)
        {
            foreach (Properties set in List.Where(s => s.Count > 0))
                root.Add(new XElement("PropertySet", new XAttribute("Name", set.Name),
                    set.Select(p => new XElement("Property", new XAttribute("Name", p.Name),
                        new XAttribute("Value", Convert.ToString(p.Value, CultureInfo.InvariantCulture) ?? ""),
                        new XAttribute("Type", p.Value?.GetType().Name ?? "String")))));
        }
    }

    /// <summary>One property set.</summary>
    public class Properties : StandInList<Property>
    {
        internal Properties(string name)
        {
            Name = name;
        }

        public string Name { get; }

        /// <summary>The property of that name (or index), or null.</summary>
        public Property Item(object Index)
        {
            return Index is string name ? List.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                                        : base.Item(Convert.ToInt32(Index, CultureInfo.InvariantCulture));
        }

        public Property Add(string Name, object Value)
        {
            if (Item(Name) != null) throw new ArgumentException("The property exists: " + Name, nameof(Name));
            Property p = new Property(this, Name) { Value = Value };
            List.Add(p);
            return p;
        }
    }

    public class Property
    {
        private readonly Properties _set;

        internal Property(Properties set, string name)
        {
            _set = set;
            Name = name;
        }

        public string Name { get; }
        public object Value { get; set; }

        public void Delete() => _set.List.Remove(this);
    }

    /// <summary>Named sets of named values that tools attach to an object (a sheet).</summary>
    public class AttributeSets : StandInList<AttributeSet>
    {
        /// <summary>The set of that name (or index), or null.</summary>
        public AttributeSet Item(object Index)
        {
            return Index is string name ? List.FirstOrDefault(s => s.Name == name) : base.Item(Convert.ToInt32(Index, CultureInfo.InvariantCulture));
        }

        public AttributeSet Add(string Name)
        {
            if (Item(Name) != null) throw new ArgumentException("The attribute set exists: " + Name, nameof(Name));
            AttributeSet set = new AttributeSet(Name);
            List.Add(set);
            return set;
        }

        public void Remove(string Name) => List.RemoveAll(s => s.Name == Name);

        internal void Load(XElement owner)
        {
            foreach (XElement e in owner.Elements("AttributeSet"))
            {
                AttributeSet set = Add(Xml.Str(e, "Name"));
                foreach (XElement a in e.Elements("Attribute")) set.Add(Xml.Str(a, "Name"), Xml.Str(a, "Value"));
            }
        }

        internal IEnumerable<XElement> ToXml()
        {
            return List.Select(s => new XElement("AttributeSet", new XAttribute("Name", s.Name),
                s.Select(a => new XElement("Attribute", new XAttribute("Name", a.Name),
                    new XAttribute("Value", Convert.ToString(a.Value, CultureInfo.InvariantCulture) ?? "")))));
        }
    }

    public class AttributeSet : StandInList<AttributeItem>
    {
        internal AttributeSet(string name)
        {
            Name = name;
        }

        public string Name { get; }

        /// <summary>The attribute of that name (or index), or null.</summary>
        public AttributeItem Item(object Index)
        {
            return Index is string name ? List.FirstOrDefault(a => a.Name == name) : base.Item(Convert.ToInt32(Index, CultureInfo.InvariantCulture));
        }

        public AttributeItem Add(string Name, object Value)
        {
            if (Item(Name) != null) throw new ArgumentException("The attribute exists: " + Name, nameof(Name));
            AttributeItem a = new AttributeItem(Name) { Value = Value };
            List.Add(a);
            return a;
        }

        public void Remove(string Name) => List.RemoveAll(a => a.Name == Name);
    }

    public class AttributeItem
    {
        internal AttributeItem(string name)
        {
            Name = name;
        }

        public string Name { get; }
        public object Value { get; set; }
    }
}
