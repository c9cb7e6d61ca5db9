// Stand-in for Solid Edge (the host is not rebuilt): assembly documents - occurrences of other
// documents and the physical properties summed over them. In the document file:
// <Document Type="Assembly">
//   <Occurrence Name="Bolt:1" File="bolt.par" IncludeInPhysicalProperties="true" HasBodyOverride="false"/>
//   <PhysicalProperties Mass Volume Area Stamp/>   (written once updated; Stamp = the parts' geometric versions)
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using SolidEdgeFramework_VALRETIA;
using SolidEdgePart_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgeAssembly_VALRETIA
{
    public class AssemblyDocument : SolidEdgeDocument
    {
        internal AssemblyDocument(Application application, DocumentTypeConstants type) : base(application, type)
        {
            PhysicalProperties = new PhysicalProperties(this);
        }

        public Occurrences Occurrences { get; } = new Occurrences();
        public PhysicalProperties PhysicalProperties { get; }
        internal override string Extension => ".asm";

        protected override void LoadContent(XElement root)
        {
            foreach (XElement e in root.Elements("Occurrence"))
                Occurrences.List.Add(new Occurrence(this, Occurrences.Count + 1, Xml.Str(e, "Name"), Xml.Str(e, "File"))
                {
                    IncludeInPhysicalProperties = Xml.Bool(e, "IncludeInPhysicalProperties", true),
                    HasBodyOverride = Xml.Bool(e, "HasBodyOverride")
                });
            XElement p = root.Element("PhysicalProperties");
            if (p != null) PhysicalProperties.Load(p);
        }

        protected override void SaveContent(XElement root)
        {
            root.Add(Occurrences.List.Select(o => new XElement("Occurrence", new XAttribute("Name", o.Name), new XAttribute("File", o.File),
                new XAttribute("IncludeInPhysicalProperties", o.IncludeInPhysicalProperties), new XAttribute("HasBodyOverride", o.HasBodyOverride))));
            PhysicalProperties.Save(root);
        }
    }

    public class Occurrences : StandInList<Occurrence> { }

    /// <summary>A document placed in an assembly.</summary>
    public class Occurrence
    {
        /// <summary>The object type codes of part (and sheet-metal) occurrences and of sub-assembly occurrences.</summary>
        private const int PartOccurrenceType = -1879909117, SubassemblyOccurrenceType = -1879909116;

        private readonly AssemblyDocument _assembly;

        internal Occurrence(AssemblyDocument assembly, int index, string name, string file)
        {
            _assembly = assembly;
            Index = index;
            Name = name;
            File = file;
        }

        internal string File { get; }
        public string Name { get; }
        public int Index { get; }
        public bool IncludeInPhysicalProperties { get; set; }
        public bool HasBodyOverride { get; set; }
        public object OccurrenceDocument => _assembly.Reference(File);
        public string OccurrenceFileName => ((SolidEdgeDocument)OccurrenceDocument).FullName;
        public int Type => OccurrenceDocument is AssemblyDocument ? SubassemblyOccurrenceType : PartOccurrenceType;
        /// <summary>The body of the placed part (its first design model).</summary>
        public object Body => (OccurrenceDocument as DesignDocument)?.Models.List.FirstOrDefault()?.Body;

        /// <summary>Throws when the placed document's file cannot be written.</summary>
        public void MakeWritable()
        {
            SolidEdgeDocument doc = (SolidEdgeDocument)OccurrenceDocument;
            if (doc.ReadOnly) throw new UnauthorizedAccessException(doc.FullName + " is read-only.");
        }
    }

    /// <summary>Mass, volume and area summed over the occurrences included in physical properties.</summary>
    public class PhysicalProperties
    {
        private readonly AssemblyDocument _assembly;
        private double[] _totals;
        private string _stamp;

        internal PhysicalProperties(AssemblyDocument assembly)
        {
            _assembly = assembly;
        }

        /// <summary>Whether the sums were updated since the last change of any placed document.</summary>
        public bool IsUpToDate => _totals != null && _stamp == Stamp(_assembly);

        public void Update()
        {
            _totals = Sum(_assembly);
            _stamp = Stamp(_assembly);
            _assembly.Variables.SetPhysical(_totals[0], _totals[1], _totals[2]);
        }

        /// <summary>
        /// Only Mass, Volume and Area are set here, from the stored sums, or zero before any Update
        /// or Load. The center of gravity, center of volume, moments, principal axes and radii of
        /// gyration come back as they were passed in, whereas Solid Edge fills them.
        /// </summary>
        public void GetAssemblyPhysicalProperties(ref double Mass, ref double Volume, ref double Area, ref Array CenterOfGravity, ref Array CenterOfVolume,
                                                  ref Array GlobalMoments, ref Array PrincipalMoments, ref Array PrincipalAxes1, ref Array PrincipalAxes2,
                                                  ref Array PrincipalAxes3, ref Array RadiiOfGyration, ref bool Outdated, ref bool IsComputed)
        {
            IsComputed = _totals != null;
            Outdated = !IsUpToDate;
            double[] t = _totals ?? new double[3];
            Mass = t[0];
            Volume = t[1];
            Area = t[2];
        }

        /// <summary>mass, volume, area; a part's mass is its density times its models' volume.</summary>
        private static double[] Sum(AssemblyDocument assembly)
        {
            double[] total = new double[3];
            foreach (Occurrence o in assembly.Occurrences.List.Where(x => x.IncludeInPhysicalProperties))
            {
                double[] part;
                switch (o.OccurrenceDocument)
                {
                    case AssemblyDocument sub: part = Sum(sub); break;
                    case DesignDocument d:
                        double volume = d.Models.List.Sum(m => m.Volume);
                        part = new[] { d.Density * volume, volume, d.Models.List.Sum(m => m.Area) };
                        break;
                    default: continue;
                }
                for (int i = 0; i < 3; i++) total[i] += part[i];
            }
            return total;
        }

        private static string Stamp(AssemblyDocument assembly)
        {
            return string.Join(";", assembly.Occurrences.List.Select(o => o.OccurrenceDocument as SolidEdgeDocument)
                .Select(d => d.FullName + ":" + d.GeometricVersion + (d is AssemblyDocument a ? "(" + Stamp(a) + ")" : "")));
        }

        internal void Load(XElement e)
        {
            _totals = new[] { Xml.Dbl(e, "Mass"), Xml.Dbl(e, "Volume"), Xml.Dbl(e, "Area") };
            _stamp = Xml.Str(e, "Stamp");
        }

        internal void Save(XElement root)
        {
            if (_totals == null) return;
            root.Add(new XElement("PhysicalProperties", new XAttribute("Mass", Xml.Num(_totals[0])), new XAttribute("Volume", Xml.Num(_totals[1])),
                                  new XAttribute("Area", Xml.Num(_totals[2])), new XAttribute("Stamp", _stamp)));
        }
    }
}
