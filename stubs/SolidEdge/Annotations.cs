// Stand-in for Solid Edge (the host is not rebuilt): what is drawn on a sheet - dimensions, text
// boxes, groups and 2D lines. A text box sized by its text is as wide as its longest line
// (0.6 x text size per character) and as high as its lines (text size x line spacing each).
// In the document file: <TextBox X1 Y1 X2 Y2 Text Layer PlacementType Font TextSize .../>,
// <Group UserDefinedName Locatable> holding its text boxes, <Line2d X1 Y1 X2 Y2 Layer LinearColor/>.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using SolidEdgeDraft_VALRETIA;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgeFrameworkSupport_VALRETIA
{
    public enum TextPlacementTypeConstants { igTextPlacementFixed = 0, igTextPlacementAutoEdges = 1 }

    public enum TextHorizontalAlignmentConstants
    {
        msoTextHorizontalAlignmentLeft = 0, msoTextHorizontalAlignmentCenter = 1, msoTextHorizontalAlignmentRight = 2,
        msoTextHorizontalAlignmentIndent = 3, msoTextHorizontalAlignmentJustify = 16
    }

    public enum TextBorderTypeConstants { msoTextBorderTypeNone = 0, msoTextBorderTypeBox = 3 }

    public enum TextLineSpacingTypeConstants { msoTextLineSpacingSingle = 1, msoTextLineSpacingExactly = 2 }

    public class Dimensions : StandInList<Dimension> { }

    public class TextBoxes : StandInList<TextBox>
    {
        private readonly Sheet _sheet;
        private readonly Group _group;

        internal TextBoxes(Sheet sheet, List<TextBox> list, Group group) : base(list)
        {
            _sheet = sheet;
            _group = group;
        }

        /// <summary>A text box at the point whose edges follow its text.</summary>
        public TextBox Add(double x, double y, double z)
        {
            return Place(new TextBox(_sheet, x, y, x, y, true));
        }

        public TextBox AddByTwoPoints(double x1, double y1, double z1, double x2, double y2, double z2)
        {
            return Place(new TextBox(_sheet, x1, y1, x2, y2, false));
        }

        private TextBox Place(TextBox box)
        {
            _sheet.TextBoxList.Add(box);
            _group?.Take(box);
            return box;
        }
    }

    public class TextBox
    {
        private const double CharWidthRatio = 0.6;
        private readonly Sheet _sheet;
        private double _x1, _y1, _x2, _y2;
        private bool _auto;

        internal TextBox(Sheet sheet, double x1, double y1, double x2, double y2, bool auto)
        {
            _sheet = sheet;
            _x1 = Math.Min(x1, x2); _y1 = Math.Min(y1, y2); _x2 = Math.Max(x1, x2); _y2 = Math.Max(y1, y2);
            _auto = auto;
            Layer = sheet.Layers.ActiveLayer.Name;
        }

        internal Group Group { get; set; }
        public string Text { get; set; } = "";
        public TextEdit Edit { get; } = new TextEdit();
        /// <summary>The name of the layer the box lies on.</summary>
        public string Layer { get; set; }
        public string BorderLineStyle { get; set; } = "";
        public double BorderLineWidth { get; set; }
        public TextBorderTypeConstants BorderType { get; set; }
        public double BorderOffset { get; set; }

        public TextPlacementTypeConstants PlacementType
        {
            get => _auto ? TextPlacementTypeConstants.igTextPlacementAutoEdges : TextPlacementTypeConstants.igTextPlacementFixed;
            set
            {
                if (_auto && value != TextPlacementTypeConstants.igTextPlacementAutoEdges)
                {
                    _x2 = _x1 + Width;
                    _y2 = _y1 + Height;
                }
                _auto = value == TextPlacementTypeConstants.igTextPlacementAutoEdges;
            }
        }

        private string[] Lines => Text.Replace("\r\n", "\n").Split('\n');
        /// <summary>
        /// Solid Edge sizes text from the rendered font's metrics. This fixed per-character ratio
        /// only approximates that, so widths here can differ from the host's for proportional
        /// fonts.
        /// </summary>
        public double Width => _auto ? Lines.Max(l => l.Length) * Edit.TextSize * CharWidthRatio : _x2 - _x1;

        /// <summary>Setting the height fixes the box and moves its top edge.</summary>
        public double Height
        {
            get => _auto ? Lines.Length * Edit.TextSize * Edit.LineSpacing : _y2 - _y1;
            set
            {
                PlacementType = TextPlacementTypeConstants.igTextPlacementFixed;
                _y2 = _y1 + value;
            }
        }

        /// <summary>Key points 0 to 7 run round the box from the lower left corner (4 is the upper right one), 8 is its centre.</summary>
        public void GetKeyPoint(int Index, ref double x, ref double y, ref double z, ref KeyPointType KeyType, ref int HandleType)
        {
            double[] xs = { 0, 0.5, 1, 1, 1, 0.5, 0, 0, 0.5 };
            double[] ys = { 0, 0, 0, 0.5, 1, 1, 1, 0.5, 0.5 };
            if (Index < 0 || Index > 8) throw new ArgumentOutOfRangeException(nameof(Index), Index, "A text box has key points 0 to 8.");
            x = _x1 + xs[Index] * Width;
            y = _y1 + ys[Index] * Height;
            z = 0;
            KeyType = Index == 8 ? KeyPointType.igKeyPointCenter : Index % 2 == 0 ? KeyPointType.igKeyPointCorner : KeyPointType.igKeyPointMiddle;
            HandleType = 0;
        }

        public void Delete()
        {
            _sheet.TextBoxList.Remove(this);
            Group?.List.Remove(this);
            Group = null;
        }

        internal void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            x1 = Math.Min(x1, _x1); y1 = Math.Min(y1, _y1);
            x2 = Math.Max(x2, _x1 + Width); y2 = Math.Max(y2, _y1 + Height);
        }

        internal static TextBox Read(Sheet sheet, XElement e, string layer)
        {
            TextBox box = new TextBox(sheet, Xml.Dbl(e, "X1"), Xml.Dbl(e, "Y1"), Xml.Dbl(e, "X2"), Xml.Dbl(e, "Y2"), false);
            Xml.ReadProps(box, e, nameof(Height));
            Xml.ReadProps(box.Edit, e);
            if (string.IsNullOrEmpty(box.Layer)) box.Layer = layer;
            return box;
        }

        internal XElement ToXml()
        {
            XElement e = new XElement("TextBox", new XAttribute("X1", Xml.Num(_x1)), new XAttribute("Y1", Xml.Num(_y1)),
                                      new XAttribute("X2", Xml.Num(_x2)), new XAttribute("Y2", Xml.Num(_y2)));
            Xml.WriteProps(this, e, nameof(Height));
            Xml.WriteProps(Edit, e);
            return e;
        }
    }

    public class TextEdit
    {
        public string Font { get; set; } = "Arial";
        /// <summary>The character height (m).</summary>
        public double TextSize { get; set; } = 0.0035;
        public TextHorizontalAlignmentConstants HorizontalAlignment { get; set; }
        public double BeforeSpacing { get; set; }
        public double AfterSpacing { get; set; }
        /// <summary>The line pitch as a multiple of the text size.</summary>
        public double LineSpacing { get; set; } = 1;
        public TextLineSpacingTypeConstants LineSpacingType { get; set; } = TextLineSpacingTypeConstants.msoTextLineSpacingSingle;
    }

    public class Groups : StandInList<Group>
    {
        private readonly Sheet _sheet;

        internal Groups(Sheet sheet)
        {
            _sheet = sheet;
        }

        /// <summary>A new, empty group with that name.</summary>
        public Group Add(string Name)
        {
            Group g = new Group(_sheet) { UserDefinedName = Name };
            List.Add(g);
            return g;
        }
    }

    public class Group
    {
        private readonly Sheet _sheet;
        internal readonly List<TextBox> List = new List<TextBox>();

        internal Group(Sheet sheet)
        {
            _sheet = sheet;
            TextBoxes = new TextBoxes(sheet, List, this);
        }

        public string UserDefinedName { get; set; } = "";
        public bool Locatable { get; set; } = true;
        /// <summary>The text boxes in the group.</summary>
        public TextBoxes TextBoxes { get; }

        public void AddToGroup(int NumObjects, Array Objects)
        {
            for (int i = 0; i < NumObjects; i++)
            {
                if (Objects.GetValue(Objects.GetLowerBound(0) + i) is TextBox box) Take(box);
            }
        }

        internal void Take(TextBox box)
        {
            box.Group?.List.Remove(box);
            box.Group = this;
            List.Add(box);
        }

        /// <summary>Deletes the group with the elements still in it.</summary>
        public void Delete()
        {
            foreach (TextBox box in List.ToList()) box.Delete();
            _sheet.Groups.List.Remove(this);
        }

        /// <summary>The box round all elements of the group.</summary>
        public void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            if (List.Count == 0) throw new InvalidOperationException("The group " + UserDefinedName + " is empty.");
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            foreach (TextBox box in List) box.Range(ref minX, ref minY, ref maxX, ref maxY);
            x1 = minX; y1 = minY; x2 = maxX; y2 = maxY;
        }

        internal static Group Read(Sheet sheet, XElement e, string layer)
        {
            Group g = new Group(sheet);
            Xml.ReadProps(g, e);
            foreach (XElement t in e.Elements("TextBox"))
            {
                TextBox box = TextBox.Read(sheet, t, layer);
                sheet.TextBoxList.Add(box);
                g.Take(box);
            }
            return g;
        }

        internal XElement ToXml()
        {
            XElement e = new XElement("Group");
            Xml.WriteProps(this, e);
            e.Add(List.Select(t => t.ToXml()));
            return e;
        }
    }

    public class Lines2d : StandInList<Line2d>
    {
        private readonly Sheet _sheet;

        internal Lines2d(Sheet sheet)
        {
            _sheet = sheet;
        }

        public Line2d AddBy2Points(double x1, double y1, double x2, double y2)
        {
            Line2d line = new Line2d(this, x1, y1, x2, y2) { Layer = _sheet.Layers.ActiveLayer.Name };
            List.Add(line);
            return line;
        }
    }

    public class Line2d
    {
        private readonly Lines2d _owner;
        private readonly double _x1, _y1, _x2, _y2;

        internal Line2d(Lines2d owner, double x1, double y1, double x2, double y2)
        {
            _owner = owner;
            _x1 = x1; _y1 = y1; _x2 = x2; _y2 = y2;
        }

        public GeometryStyle2d Style { get; } = new GeometryStyle2d();
        /// <summary>The name of the layer the line lies on.</summary>
        public string Layer { get; set; }

        public void GetStartPoint(ref double x, ref double y) { x = _x1; y = _y1; }

        public void GetEndPoint(ref double x, ref double y) { x = _x2; y = _y2; }

        public void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            x1 = Math.Min(_x1, _x2); y1 = Math.Min(_y1, _y2); x2 = Math.Max(_x1, _x2); y2 = Math.Max(_y1, _y2);
        }

        public void Delete() => _owner.List.Remove(this);

        internal static Line2d Read(Sheet sheet, XElement e, string layer)
        {
            Line2d line = new Line2d(sheet.Lines2d, Xml.Dbl(e, "X1"), Xml.Dbl(e, "Y1"), Xml.Dbl(e, "X2"), Xml.Dbl(e, "Y2"))
            {
                Layer = Xml.Str(e, "Layer", layer)
            };
            line.Style.LinearColor = Xml.Int(e, "LinearColor");
            return line;
        }

        internal XElement ToXml()
        {
            return new XElement("Line2d", new XAttribute("X1", Xml.Num(_x1)), new XAttribute("Y1", Xml.Num(_y1)), new XAttribute("X2", Xml.Num(_x2)),
                                new XAttribute("Y2", Xml.Num(_y2)), new XAttribute("Layer", Layer), new XAttribute("LinearColor", Style.LinearColor));
        }
    }

    /// <summary>How a 2D element is drawn.</summary>
    public class GeometryStyle2d
    {
        /// <summary>The colour as an RGB number.</summary>
        public int LinearColor { get; set; }
    }

    /// <summary>A balloon; the sheets of the stand-in hold none, it only gives its range.</summary>
    public class Balloon
    {
        private readonly double[] _box;

        internal Balloon(double x1, double y1, double x2, double y2)
        {
            _box = new[] { x1, y1, x2, y2 };
        }

        public void Range(ref double x1, ref double y1, ref double x2, ref double y2)
        {
            x1 = _box[0]; y1 = _box[1]; x2 = _box[2]; y2 = _box[3];
        }
    }
}

namespace SolidEdgeConstants_VALRETIA
{
    /// <summary>Unit types as UnitsOfMeasure takes them.</summary>
    public enum UnitTypeConstants { igUnitDistance = 1, igUnitAngle = 2, igUnitMass = 3, igUnitTime = 4, igUnitArea = 13, igUnitVelocity = 37, igUnitVolume = 56, igUnitScalar = 58 }
}
