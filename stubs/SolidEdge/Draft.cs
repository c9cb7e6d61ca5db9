// Stand-in for Solid Edge (the host is not rebuilt): draft documents - sheets in a working and a
// background section, their layers, drawing views and model links. In the document file:
// <Document Type="Draft" ActiveSheet="Sheet1">
//   <Sheet Name="Sheet1" Section="Working" SheetWidth="0.297" SheetHeight="0.21" SheetSizeOption="8"
//          Background="Background1" BackgroundVisible="true" ActiveLayer="Default">
//     <Layer Name="Default" Show="true" Locatable="true"/>  <Dimension .../>  <TextBox .../>
//     <Group UserDefinedName="..."><TextBox .../></Group>  <Line2d .../>
//     <DrawingView Name="Front" DrawingViewType="1" ScaleFactor="0.5" DisplayScale="false" X1="0.02" Y1="0.1" X2="0.15" Y2="0.2"><Layer .../></DrawingView>
//     <AttributeSet Name="..."><Attribute Name="..." Value="..."/></AttributeSet>
//   </Sheet>
//   <Sheet Name="Background1" Section="Background"/>   <ModelLink File="part.par"/>
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgeDraft_VALRETIA
{
    /// <summary>
    /// Reads a draft document's sheets from its XML into a working and a background section, and
    /// writes them back in the same shape. Loading runs in passes. First every sheet is created,
    /// and a missing name becomes Sheet plus the section's next count. If the working section is
    /// then empty it gets Sheet1. Only after that are Background names matched to background sheets
    /// and ActiveSheet resolved, falling back to the first working sheet. Each sheet loads its
    /// layers first, so the active layer's name fills in any element that gives no layer, and each
    /// drawing view owns a nested sheet that is loaded and saved the same way.
    /// </summary>
    public enum SheetSectionTypeConstants { igWorkingSection = 0, igBackgroundSection = 1 }

    public class DraftDocument : SolidEdgeDocument
    {
        private readonly Section _working;
        private readonly Section _background;

        internal DraftDocument(Application application) : base(application, DocumentTypeConstants.igDraftDocument)
        {
            _working = new Section(SheetSectionTypeConstants.igWorkingSection);
            _background = new Section(SheetSectionTypeConstants.igBackgroundSection);
            Window = new SheetWindow();
        }

        public Sheet ActiveSheet { get; internal set; }
        public SheetSectionTypeConstants ActiveSectionType => ActiveSheet.Section.Type;
        public ModelLinks ModelLinks { get; } = new ModelLinks();
        public SelectSet SelectSet { get; } = new SelectSet();
        internal SheetWindow Window { get; }
        internal override string Extension => ".dft";
        private IEnumerable<Sheet> AllSheets => _working.Sheets.List.Concat(_background.Sheets.List);

        internal override IEnumerable<Dimension> AllDimensions =>
            base.AllDimensions.Concat(AllSheets.SelectMany(s => s.Dimensions.List.Concat(s.DrawingViews.List.SelectMany(v => v.Sheet.Dimensions.List))));

        protected override void LoadContent(XElement root)
        {
            foreach (XElement e in root.Elements("Sheet"))
            {
                bool background = string.Equals(Xml.Str(e, "Section", "Working"), "Background", StringComparison.OrdinalIgnoreCase);
                Section section = background ? _background : _working;
                Sheet sheet = new Sheet(this, section, Xml.Str(e, "Name", "Sheet" + (section.Sheets.Count + 1)));
                Xml.ReadProps(sheet.SheetSetup, e);
                sheet.BackgroundVisible = Xml.Bool(e, "BackgroundVisible", true);
                sheet.Load(e);
                section.Sheets.List.Add(sheet);
            }
            if (_working.Sheets.Count == 0) _working.Sheets.List.Add(new Sheet(this, _working, "Sheet1"));
            foreach (XElement e in root.Elements("Sheet").Where(x => x.Attribute("Background") != null))
            {
                Sheet sheet = AllSheets.First(s => s.Name == Xml.Str(e, "Name"));
                sheet.Background = _background.Sheets.List.FirstOrDefault(s => s.Name == Xml.Str(e, "Background"));
            }
            string active = Xml.Str(root, "ActiveSheet", null);
            ActiveSheet = AllSheets.FirstOrDefault(s => s.Name == active) ?? _working.Sheets.Item(1);
            foreach (XElement e in root.Elements("ModelLink")) ModelLinks.List.Add(new ModelLink(this, Xml.Str(e, "File")));
        }

        protected override void SaveContent(XElement root)
        {
            root.SetAttributeValue("ActiveSheet", ActiveSheet.Name);
            foreach (Sheet sheet in AllSheets)
            {
                XElement e = new XElement("Sheet", new XAttribute("Name", sheet.Name),
                    new XAttribute("Section", sheet.Section.Type == SheetSectionTypeConstants.igWorkingSection ? "Working" : "Background"));
                Xml.WriteProps(sheet.SheetSetup, e);
                if (sheet.Background != null) e.SetAttributeValue("Background", sheet.Background.Name);
                e.SetAttributeValue("BackgroundVisible", sheet.BackgroundVisible);
                sheet.Save(e);
                root.Add(e);
            }
            root.Add(ModelLinks.List.Select(l => new XElement("ModelLink", new XAttribute("File", l.File))));
        }
    }

    public class Section
    {
        internal Section(SheetSectionTypeConstants type)
        {
            Type = type;
        }

        public SheetSectionTypeConstants Type { get; }
        public StandInList<Sheet> Sheets { get; } = new StandInList<Sheet>();
    }

    public class SheetSetup
    {
        /// <summary>The paper size code.</summary>
        public int SheetSizeOption { get; set; }
        public double SheetWidth { get; set; } = 0.297;
        public double SheetHeight { get; set; } = 0.21;
    }

    /// <summary>A drawing sheet (or the own sheet of a drawing view) and what is drawn on it.</summary>
    public class Sheet
    {
        private readonly DraftDocument _doc;
        internal readonly List<TextBox> TextBoxList = new List<TextBox>();

        internal Sheet(DraftDocument doc, Section section, string name)
        {
            _doc = doc;
            Section = section;
            Name = name;
            Layers = new Layers(this);
            Dimensions = new Dimensions();
            TextBoxes = new TextBoxes(this, TextBoxList, null);
            Groups = new Groups(this);
            Lines2d = new Lines2d(this);
        }

        public string Name { get; set; }
        public Application Application => _doc.Application;
        public object Document => _doc;
        public Section Section { get; }
        public SheetSetup SheetSetup { get; } = new SheetSetup();
        public Sheet Background { get; set; }
        public bool BackgroundVisible { get; set; } = true;
        public Layers Layers { get; }
        public Dimensions Dimensions { get; }
        public TextBoxes TextBoxes { get; }
        public Groups Groups { get; }
        public Lines2d Lines2d { get; }
        public DrawingViews DrawingViews { get; } = new DrawingViews();
        public AttributeSets AttributeSets { get; } = new AttributeSets();

        public void Activate()
        {
            if (Section.Sheets.List.Contains(this)) _doc.ActiveSheet = this;
        }

        /// <summary>Whether a dimension, text box or line lies on the layer.</summary>
        internal bool HasElementsOn(string layer)
        {
            return Dimensions.List.Any(d => d.Layer == layer) || TextBoxList.Any(t => t.Layer == layer) || Lines2d.List.Any(l => l.Layer == layer);
        }

        internal void Load(XElement e)
        {
            Layers.Load(e);
            string layer = Layers.ActiveLayer.Name;
            foreach (XElement d in e.Elements("Dimension"))
            {
                Dimension dim = _doc.ReadDimension(d);
                if (string.IsNullOrEmpty(dim.Layer)) dim.Layer = layer;
                Dimensions.List.Add(dim);
            }
            foreach (XElement t in e.Elements("TextBox")) TextBoxList.Add(TextBox.Read(this, t, layer));
            foreach (XElement g in e.Elements("Group")) Groups.List.Add(Group.Read(this, g, layer));
            foreach (XElement l in e.Elements("Line2d")) Lines2d.List.Add(Line2d.Read(this, l, layer));
            foreach (XElement v in e.Elements("DrawingView"))
            {
                DrawingView view = new DrawingView(new Sheet(_doc, Section, Xml.Str(v, "Name")));
                Xml.ReadProps(view, v);
                view.Sheet.Load(v);
                DrawingViews.List.Add(view);
            }
            AttributeSets.Load(e);
        }

        internal void Save(XElement e)
        {
            Layers.Save(e);
            e.Add(Dimensions.List.Select(SolidEdgeDocument.WriteDimension));
            e.Add(TextBoxList.Where(t => t.Group == null).Select(t => t.ToXml()));
            e.Add(Groups.List.Select(g => g.ToXml()));
            e.Add(Lines2d.List.Select(l => l.ToXml()));
            foreach (DrawingView view in DrawingViews.List)
            {
                XElement v = new XElement("DrawingView");
                Xml.WriteProps(view, v);
                view.Sheet.Save(v);
                e.Add(v);
            }
            e.Add(AttributeSets.ToXml());
        }
    }

    public class DrawingViews : StandInList<DrawingView> { }

    public class DrawingView
    {
        internal DrawingView(Sheet sheet)
        {
            Sheet = sheet;
        }

        public string Name { get => Sheet.Name; set => Sheet.Name = value; }
        /// <summary>The view kind as a number (3 and 5 are detail-like kinds that do not set the main scale).</summary>
        public int DrawingViewType { get; set; }
        public double ScaleFactor { get; set; } = 1;
        public bool DisplayScale { get; set; }
        /// <summary>The view's own sheet, with its own layers.</summary>
        public Sheet Sheet { get; }
        /// <summary>The view's box on the sheet, from the document file.</summary>
        public double X1 { get; set; }
        public double Y1 { get; set; }
        public double X2 { get; set; }
        public double Y2 { get; set; }

        /// <summary>
        /// Gives back only the box stored in the document file. In Solid Edge the range follows the
        /// view's geometry, but here it stays the same when ScaleFactor or the view's contents
        /// change.
        /// </summary>
        public void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            x1 = X1; y1 = Y1; x2 = X2; y2 = Y2;
        }
    }

    public class ModelLinks : StandInList<ModelLink> { }

    public class ModelLink
    {
        private readonly DraftDocument _doc;

        internal ModelLink(DraftDocument doc, string file)
        {
            _doc = doc;
            File = file;
        }

        internal string File { get; }
        /// <summary>The linked model, read from its file on first use.</summary>
        public object ModelDocument => _doc.Reference(File);
    }

    /// <summary>The window showing a draft; the stand-in draws nothing, so updating it has nothing to do.</summary>
    public class SheetWindow
    {
        internal SheetWindow() { }

        public void Update() { }
    }

    /// <summary>A placed block; the sheets of the stand-in hold none, it only gives its range.</summary>
    public class BlockOccurrence
    {
        private readonly double[] _box;

        internal BlockOccurrence(double x1, double y1, double x2, double y2)
        {
            _box = new[] { x1, y1, x2, y2 };
        }

        public void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            x1 = _box[0]; y1 = _box[1]; x2 = _box[2]; y2 = _box[3];
        }
    }
}

namespace SolidEdgeFramework_VALRETIA
{
    public class Layers : StandInList<Layer>
    {
        private readonly SolidEdgeDraft_VALRETIA.Sheet _sheet;

        internal Layers(SolidEdgeDraft_VALRETIA.Sheet sheet)
        {
            _sheet = sheet;
        }

        /// <summary>The layer new elements are placed on.</summary>
        public Layer ActiveLayer { get; internal set; }

        public Layer Add(string Name)
        {
            if (List.Any(l => l.Name == Name)) throw new ArgumentException("The layer exists: " + Name, nameof(Name));
            Layer layer = new Layer(this, _sheet, Name);
            List.Add(layer);
            return layer;
        }

        internal void Load(XElement e)
        {
            foreach (XElement l in e.Elements("Layer")) Xml.ReadProps(Add(Xml.Str(l, "Name")), l);
            if (List.Count == 0) Add("Default");
            string active = Xml.Str(e, "ActiveLayer", null);
            ActiveLayer = List.FirstOrDefault(l => l.Name == active) ?? List[0];
        }

        internal void Save(XElement e)
        {
            e.SetAttributeValue("ActiveLayer", ActiveLayer.Name);
            foreach (Layer layer in List)
            {
                XElement l = new XElement("Layer");
                Xml.WriteProps(layer, l);
                e.Add(l);
            }
        }
    }

    public class Layer
    {
        private readonly Layers _layers;
        private readonly SolidEdgeDraft_VALRETIA.Sheet _sheet;

        internal Layer(Layers layers, SolidEdgeDraft_VALRETIA.Sheet sheet, string name)
        {
            _layers = layers;
            _sheet = sheet;
            Name = name;
        }

        public string Name { get; set; }
        public bool Show { get; set; } = true;
        public bool Locatable { get; set; } = true;
        public bool IsEmpty => !_sheet.HasElementsOn(Name);

        /// <summary>Makes this the layer new elements go on.</summary>
        public void Activate() => _layers.ActiveLayer = this;

        /// <summary>Deletes an empty layer; the active layer passes to the first one left.</summary>
        public void Delete()
        {
            if (!IsEmpty) throw new InvalidOperationException("Layer " + Name + " is not empty.");
            if (_layers.List.Count == 1) throw new InvalidOperationException("A sheet keeps at least one layer.");
            _layers.List.Remove(this);
            if (_layers.ActiveLayer == this) _layers.ActiveLayer = _layers.List[0];
        }

        /// <summary>Shows the layer in the given context (a sheet); the stand-in keeps one visibility per layer.</summary>
        public void ShowInContext(object Context) => Show = true;

        public void HideInContext(object Context) => Show = false;
    }
}
