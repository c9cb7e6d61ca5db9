// Stand-in for Solid Edge (the host is not rebuilt): part and sheet-metal documents - their design
// models with bodies, material and density, physical properties (mass = density x volume), flat
// patterns and bend table. In the document file:
// <Document Type="Part|SheetMetal|SyncPart|SyncSheetMetal" Material="Steel" Density="7850" Accuracy="0.99">
//   <Model BodyName="Body1" BodyType="igBodyTypeSolid" IsModelActive="false" [Volume="m3" Area="m2"]>
//     <Body .../>   <Computed Volume Area Mass Density Accuracy GeometricVersion/> (written once computed)
//   </Model>
//   <Construction BodyName="..."/>   <FlatPattern Features="1"><Body .../></FlatPattern>
//   <BendTable BendCount="4"/>   <UserPhysicalProperties Volume Area Mass/> (values entered by the user)
using System;
using System.Linq;
using System.Xml.Linq;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeGeometry_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgePart_VALRETIA
{
    public enum PartGlobalConstants { igPartDensity = 1, igPartAccuracy = 2, igPartMaterial = 3 }

    public enum SheetMetalGlobalConstants
    {
        igSheetMetalDensity = 1, igSheetMetalAccuracy = 2, igSheetMetalMaterial = 3, igSheetPartMaterial = igSheetMetalMaterial
    }

    public enum PhysicalPropertiesStatusConstants { igPhysicalPropertiesNone = 0, igPhysicalPropertiesComputed = 1, igPhysicalPropertiesUserDefined = 2 }

    public enum AddBodyTypeConstants { igBodyTypeSolid = 1, igBodyTypeSheetMetal = 2, igBodyTypeConstruction = 3 }

    /// <summary>Unit types as variables and UnitsOfMeasure take them (the same numbers as SolidEdgeConstants_VALRETIA's).</summary>
    public enum UnitTypeConstants { igDistanceUnit = 1, igTimeUnit = 4, igSwitchLengthUnit = 37, igNoneUnit = 58 }

    /// <summary>What part and sheet-metal documents share.</summary>
    public abstract class DesignDocument : SolidEdgeDocument
    {
        private double[] _userPhysical;

        internal DesignDocument(Application application, DocumentTypeConstants type) : base(application, type) { }

        internal string Material { get; private set; } = "";
        /// <summary>kg/m³</summary>
        internal double Density { get; private set; }
        internal double Accuracy { get; private set; } = 0.99;
        private BendTable _bendTable;

        public Models Models { get; } = new Models();
        public Constructions Constructions { get; } = new Constructions();
        public FlatPatternModels FlatPatternModels { get; } = new FlatPatternModels();
        public BendTable BendTable => _bendTable ?? throw new InvalidOperationException(Name + " has no bend table.");

        public PhysicalPropertiesStatusConstants PhysicalPropertiesStatus =>
            _userPhysical != null ? PhysicalPropertiesStatusConstants.igPhysicalPropertiesUserDefined
            : Models.List.Any(m => m.Computed != null) ? PhysicalPropertiesStatusConstants.igPhysicalPropertiesComputed
            : PhysicalPropertiesStatusConstants.igPhysicalPropertiesNone;

        /// <summary>The values the user entered in place of computed ones (zero when there are none).</summary>
        public void GetUserPhysicalProperties(ref double Volume, ref double Area, ref double Mass, ref Array CenterOfGravity, ref Array CenterOfVolume,
                                              ref Array GlobalMoments, ref Array PrincipalMoments, ref Array PrincipalAxes, ref Array RadiiOfGyration)
        {
            double[] v = _userPhysical ?? new double[3];
            Volume = v[0];
            Area = v[1];
            Mass = v[2];
        }

        internal void SetMaterial(string name, double density)
        {
            Material = name;
            Density = density;
            GeometricVersion++;
        }

        /// <summary>1 density, 2 accuracy, 3 material name.</summary>
        internal object GetGlobal(int parameter)
        {
            switch (parameter)
            {
                case 1: return Density;
                case 2: return Accuracy;
                case 3: return Material;
                default: throw new ArgumentException("Unknown global parameter " + parameter);
            }
        }

        internal void SetGlobal(int parameter, object value)
        {
            switch (parameter)
            {
                case 1: Density = Convert.ToDouble(value); GeometricVersion++; break;
                case 2: Accuracy = Convert.ToDouble(value); break;
                case 3: Material = Convert.ToString(value) ?? ""; break;
                default: throw new ArgumentException("Unknown global parameter " + parameter);
            }
        }

        protected override void LoadContent(XElement root)
        {
            Material = Xml.Str(root, "Material");
            Density = Xml.Dbl(root, "Density");
            Accuracy = Xml.Dbl(root, "Accuracy", 0.99);
            Models.List.AddRange(root.Elements("Model").Select(e => new Model(this, e)));
            Constructions.List.AddRange(root.Elements("Construction").Select(e => new Model(this, e)));
            FlatPatternModels.List.AddRange(root.Elements("FlatPattern").Select(e => new FlatPatternModel(e)));
            XElement bends = root.Element("BendTable");
            if (bends != null) _bendTable = new BendTable { BendCount = Xml.Int(bends, "BendCount") };
            XElement user = root.Element("UserPhysicalProperties");
            if (user != null) _userPhysical = new[] { Xml.Dbl(user, "Volume"), Xml.Dbl(user, "Area"), Xml.Dbl(user, "Mass") };
        }

        protected override void SaveContent(XElement root)
        {
            root.SetAttributeValue("Material", Material);
            root.SetAttributeValue("Density", Xml.Num(Density));
            root.SetAttributeValue("Accuracy", Xml.Num(Accuracy));
            root.Add(Models.List.Select(m => m.ToXml("Model")));
            root.Add(Constructions.List.Select(m => m.ToXml("Construction")));
            root.Add(FlatPatternModels.List.Select(f => f.ToXml()));
            if (_bendTable != null) root.Add(new XElement("BendTable", new XAttribute("BendCount", _bendTable.BendCount)));
            if (_userPhysical != null)
                root.Add(new XElement("UserPhysicalProperties", new XAttribute("Volume", Xml.Num(_userPhysical[0])),
                                      new XAttribute("Area", Xml.Num(_userPhysical[1])), new XAttribute("Mass", Xml.Num(_userPhysical[2]))));
        }
    }

    public class PartDocument : DesignDocument
    {
        internal PartDocument(Application application, DocumentTypeConstants type) : base(application, type) { }

        internal override string Extension => ".par";

        public void GetGlobalParameter(PartGlobalConstants Parameter, ref object Value) => Value = GetGlobal((int)Parameter);

        public void SetGlobalParameter(PartGlobalConstants Parameter, object Value) => SetGlobal((int)Parameter, Value);
    }

    public class SheetMetalDocument : DesignDocument
    {
        internal SheetMetalDocument(Application application, DocumentTypeConstants type) : base(application, type) { }

        internal override string Extension => ".psm";

        public void GetGlobalParameter(SheetMetalGlobalConstants Parameter, ref object Value) => Value = GetGlobal((int)Parameter);

        public void SetGlobalParameter(SheetMetalGlobalConstants Parameter, object Value) => SetGlobal((int)Parameter, Value);
    }

    public class Models : StandInList<Model> { }

    public class Constructions : StandInList<Model> { }

    /// <summary>A design body and its physical properties.</summary>
    public class Model
    {
        private readonly DesignDocument _doc;
        private readonly double? _volume, _area;
        private readonly Body _body;

        internal Model(DesignDocument doc, XElement e)
        {
            _doc = doc;
            BodyName = Xml.Str(e, "BodyName");
            BodyType = (AddBodyTypeConstants)Enum.Parse(typeof(AddBodyTypeConstants), Xml.Str(e, "BodyType", "igBodyTypeSolid"), true);
            IsModelActive = Xml.Bool(e, "IsModelActive");
            if (e.Attribute("Volume") != null) _volume = Xml.Dbl(e, "Volume");
            if (e.Attribute("Area") != null) _area = Xml.Dbl(e, "Area");
            if (e.Element("Body") != null) _body = new Body(e.Element("Body"));
            XElement c = e.Element("Computed");
            if (c != null)
                Computed = new[] { Xml.Dbl(c, "Volume"), Xml.Dbl(c, "Area"), Xml.Dbl(c, "Mass"), Xml.Dbl(c, "Density"), Xml.Dbl(c, "Accuracy"), Xml.Int(c, "GeometricVersion") };
        }

        public string BodyName { get; }
        public AddBodyTypeConstants BodyType { get; }
        public bool IsModelActive { get; }
        public object Body => _body;

        internal double Volume => _volume ?? _body?.Volume ?? 0;
        internal double Area => _area ?? _body?.Area ?? 0;

        /// <summary>The last computed volume, area, mass, density, accuracy and the geometric version they belong to.</summary>
        internal double[] Computed { get; private set; }

        /// <summary>The properties last computed; Status 1 while the geometry is unchanged since, 2 after a change, 0 if never computed.</summary>
        public void GetPhysicalProperties(ref int Status, ref double Density, ref double Accuracy, ref double Volume, ref double Area, ref double Mass,
                                          ref Array CenterOfGravity, ref Array CenterOfVolume, ref Array GlobalMomentsOfInteria,
                                          ref Array PrincipalMomentsOfInteria, ref Array PrincipalAxes, ref Array RadiiOfGyration,
                                          ref double RelativeAccuracyAchieved)
        {
            if (Computed == null)
            {
                Status = 0;
                Volume = Area = Mass = 0;
                return;
            }
            Status = (int)Computed[5] == _doc.GeometricVersion ? 1 : 2;
            Volume = Computed[0];
            Area = Computed[1];
            Mass = Computed[2];
            Density = Computed[3];
            Accuracy = RelativeAccuracyAchieved = Computed[4];
        }

        /// <summary>Computes volume and area of the body and mass = density x volume; Status 1 when done, 0 without volume or density.</summary>
        public void ComputePhysicalProperties(double Density, double Accuracy, ref double Volume, ref double Area, ref double Mass,
                                              ref Array CenterOfGravity, ref Array CenterOfVolume, ref Array GlobalMomentsOfInteria,
                                              ref Array PrincipalMomentsOfInteria, ref Array PrincipalAxes, ref Array RadiiOfGyration,
                                              ref double RelativeAccuracyAchieved, ref int Status)
        {
            double volume = this.Volume;
            if (volume <= 0 || Density <= 0)
            {
                Status = 0;
                return;
            }
            Volume = volume;
            Area = this.Area;
            Mass = Density * volume;
            RelativeAccuracyAchieved = Accuracy;
            Computed = new[] { Volume, Area, Mass, Density, Accuracy, _doc.GeometricVersion };
            _doc.Variables.SetPhysical(Mass, Volume, Area);
            Status = 1;
        }

        internal XElement ToXml(string name)
        {
            XElement e = new XElement(name, new XAttribute("BodyName", BodyName), new XAttribute("BodyType", BodyType), new XAttribute("IsModelActive", IsModelActive));
            if (_volume != null) e.SetAttributeValue("Volume", Xml.Num(_volume.Value));
            if (_area != null) e.SetAttributeValue("Area", Xml.Num(_area.Value));
            if (_body != null) e.Add(_body.Source);
            if (Computed != null)
                e.Add(new XElement("Computed", new XAttribute("Volume", Xml.Num(Computed[0])), new XAttribute("Area", Xml.Num(Computed[1])),
                    new XAttribute("Mass", Xml.Num(Computed[2])), new XAttribute("Density", Xml.Num(Computed[3])),
                    new XAttribute("Accuracy", Xml.Num(Computed[4])), new XAttribute("GeometricVersion", (int)Computed[5])));
            return e;
        }
    }

    public class FlatPatternModels : StandInList<FlatPatternModel> { }

    /// <summary>A flat pattern: the unfolded body and the features that made it.</summary>
    public class FlatPatternModel
    {
        private readonly Body _body;

        internal FlatPatternModel(XElement e)
        {
            Features = new Features(Xml.Int(e, "Features"));
            if (e.Element("Body") != null) _body = new Body(e.Element("Body"));
        }

        public Features Features { get; }
        public object Body => _body;

        /// <summary>The flat body is kept with the document, so there is nothing to recompute.</summary>
        public void Update() { }

        /// <summary>The extent of the flat body in X and Y.</summary>
        public void GetCutSize(ref double X, ref double Y)
        {
            if (_body == null) throw new InvalidOperationException("The flat pattern has no body.");
            double[] box = _body.Extent();
            X = box[3] - box[0];
            Y = box[4] - box[1];
        }

        internal XElement ToXml()
        {
            XElement e = new XElement("FlatPattern", new XAttribute("Features", Features.Count));
            if (_body != null) e.Add(_body.Source);
            return e;
        }
    }

    public class Features
    {
        internal Features(int count)
        {
            Count = count;
        }

        public int Count { get; }
    }

    public class BendTable
    {
        public int BendCount { get; internal set; }
    }
}
