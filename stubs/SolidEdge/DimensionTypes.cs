// Stand-in for Solid Edge (the host is not rebuilt): its dimension types as the project's code uses them.
// A dimension holds what a document gives it (value in metres or radians, display type, style,
// tolerances, fit classes) and computes the texts it displays from them.
// What each unit constant stands for is taken from its callers (003 SEDimToleranceInfo reads
// igDimLinHundredthsMil and igDimLinMm as mm, igDimLinMil as cm, ...), not from its name.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace SolidEdgeFrameworkSupport_VALRETIA
{
    public enum DimTypeConstants
    {
        igDimTypeLinear = 1, igDimTypeRadial = 2, igDimTypeAngular = 3, igDimTypeRadialDiameter = 4,
        igDimTypeCircularDiameter = 5, igDimTypeArcLength = 6, igDimTypeArcAngle = 7, igDimTypeCoordinate = 8,
        igDimTypeSymmetricDiameter = 9, igDimTypeChamfer = 10, igDimTypeAngularCoordinate = 11, igDimTypeCurveLength = 12,
        igLinear = igDimTypeLinear, igRadius = igDimTypeRadial, seDimRadius = igDimTypeRadial, seDimAngular = igDimTypeAngular
    }

    public enum DimStatusConstants
    {
        igDimStatus_NotApplicable = 0, igDimStatus_Driving = 1, igDimStatus_NotSatisfied = 2,
        igDimStatus_InputNotFound = 3, igDimStatus_DeferredBreakage = 4
    }

    public enum DimDispTypeConstants
    {
        igNominal = 1, igBasic, igReference, igBlank, igTolerance, igLimits, igUnitTolerance, igClassfit,
        igClassAndTolerance, igClassAndLimits, igHoleShaft, igHoleShaftAndToleraces, igHoleShaftTolerancesOnly, igHoleCallout,
        igDimDisplay_Broken, igDimDisplay_TwoPlaceDecimal,
        seDimDispTypeNominalOrMax = igNominal, seDimDispTypeBasic = igBasic, seDimDispTypeReference = igReference,
        seDimDispTypeBlank = igBlank, seDimDispTypePlusOrMinusTol = igTolerance, seDimDispTypeUpperAndLowerLimits = igLimits,
        seDimDispTypeDualUnitTolerances = igUnitTolerance, seDimDispTypeClassFit = igClassfit,
        seDimDispTypeClassFitAndPlusOrMinusTol = igClassAndTolerance, seDimDispTypeClassFitAndUpperAndLowerLimits = igClassAndLimits,
        seDimDispTypeHoleShaft = igHoleShaft, seDimDispTypeHoleShaftAndTolerances = igHoleShaftAndToleraces,
        seDimDispTypeHoleShaftTolerancesOnly = igHoleShaftTolerancesOnly, seDimDispTypeHoleCallout = igHoleCallout
    }

    public enum DimLinearUnitConstants
    {
        igDimLinMm = 1, igDimLinInch, igDimLinMil, igDimLinHundredthsMil, igDimLinMmFractionalInch, igDimLinUserDefined
    }

    public enum DimAngularUnitConstants { igDimAngDegreesMinutesSeconds = 1, igDimAngRadians, igDimAngUserDefined }

    public class DimStyle
    {
        public string Name { get; set; } = "Normal";
        public bool AutoSuppressDiameter { get; set; }
        public DimLinearUnitConstants PrimaryUnits { get; set; } = DimLinearUnitConstants.igDimLinHundredthsMil;
        public DimLinearUnitConstants PrimaryLinearToleranceUnits { get; set; } = DimLinearUnitConstants.igDimLinHundredthsMil;
        public DimAngularUnitConstants AngularUnits { get; set; } = DimAngularUnitConstants.igDimAngDegreesMinutesSeconds;
        public DimAngularUnitConstants AngularToleranceUnits { get; set; } = DimAngularUnitConstants.igDimAngDegreesMinutesSeconds;

        /// <summary>Display units per metre (linear) or per radian (angular), and the unit's sign.</summary>
        internal double Factor(bool angular, out string unit)
        {
            if (angular)
            {
                unit = AngularUnits == DimAngularUnitConstants.igDimAngRadians ? " rad" : "°";
                return AngularUnits == DimAngularUnitConstants.igDimAngRadians ? 1 : 180 / Math.PI;
            }
            unit = "";
            switch (PrimaryUnits)
            {
                case DimLinearUnitConstants.igDimLinInch: return 1 / 0.0254;
                case DimLinearUnitConstants.igDimLinMil: return 100;
                case DimLinearUnitConstants.igDimLinMm: return 1000;
                case DimLinearUnitConstants.igDimLinMmFractionalInch:
                case DimLinearUnitConstants.igDimLinUserDefined: return 3.2808399;
                default: return 1000;
            }
        }
    }

    public partial class Dimension
    {
        private string _name = "";

        public string get_Name() { return _name; }
        public void set_Name(string value) { _name = value; }
        public string DisplayName { get; set; } = "";
        public string SystemName { get; set; } = "";
        public string VariableTableName { get; set; } = "";
        public DimTypeConstants DimensionType { get; set; } = DimTypeConstants.igDimTypeLinear;
        public DimStatusConstants StatusOfDimension { get; set; } = DimStatusConstants.igDimStatus_Driving;
        public object PMIPlane { get; set; }
        /// <summary>Metres, or radians for angular dimensions.</summary>
        public double Value { get; set; }
        public DimDispTypeConstants DisplayType { get; set; } = DimDispTypeConstants.igNominal;
        public DimStyle Style { get; set; } = new DimStyle();
        public bool UseStandardLimitAndFitTolerance { get; set; }
        public string PrimaryToleranceSymbol { get; set; } = "";
        public string HoleClassString { get; set; } = "";
        public string ShaftClassString { get; set; } = "";
        public string PrimaryUpperTolerance { get; set; } = "";
        public string PrimaryLowerTolerance { get; set; } = "";

        public DisplayData GetDisplayData()
        {
            return new DisplayData(DisplayTexts());
        }

        /// <summary>The texts shown: a prefix where the type has one, the value, then the tolerance or class text.</summary>
        private List<string> DisplayTexts()
        {
            List<string> texts = new List<string>();
            switch (DimensionType)
            {
                case DimTypeConstants.igDimTypeRadial: texts.Add("R"); break;
                case DimTypeConstants.igDimTypeCurveLength: texts.Add("⌒"); break;
                case DimTypeConstants.igDimTypeSymmetricDiameter: texts.Add("Ø"); break;
                case DimTypeConstants.igDimTypeRadialDiameter:
                case DimTypeConstants.igDimTypeCircularDiameter: if (!Style.AutoSuppressDiameter) texts.Add("Ø"); break;
            }
            bool angular = DimensionType == DimTypeConstants.igDimTypeAngular || DimensionType == DimTypeConstants.igDimTypeArcAngle
                           || DimensionType == DimTypeConstants.igDimTypeAngularCoordinate;
            string unit;
            double shown = Value * Style.Factor(angular, out unit);
            // The value is always written with at most three decimals, whatever the dimension
            // style says, while Solid Edge takes the rounding from the dimension style.
            texts.Add(shown.ToString("0.###", CultureInfo.InvariantCulture) + unit);

            string tolerances = PrimaryUpperTolerance == PrimaryLowerTolerance ? PrimaryUpperTolerance
                                : PrimaryUpperTolerance + " " + PrimaryLowerTolerance;
            switch (DisplayType)
            {
                case DimDispTypeConstants.igTolerance:
                case DimDispTypeConstants.igLimits:
                case DimDispTypeConstants.igUnitTolerance:
                case DimDispTypeConstants.igHoleShaftTolerancesOnly: texts.Add(tolerances); break;
                case DimDispTypeConstants.igClassfit: texts.Add(PrimaryToleranceSymbol); break;
                case DimDispTypeConstants.igClassAndTolerance:
                case DimDispTypeConstants.igClassAndLimits: texts.Add(PrimaryToleranceSymbol + " (" + tolerances + ")"); break;
                case DimDispTypeConstants.igHoleShaft: texts.Add(HoleClassString + "/" + ShaftClassString); break;
                case DimDispTypeConstants.igHoleShaftAndToleraces:
                    texts.Add(HoleClassString + "/" + ShaftClassString + " (" + tolerances + ")"); break;
            }
            return texts;
        }
    }

    public class DisplayData
    {
        private readonly List<string> _texts;

        internal DisplayData(List<string> texts)
        {
            _texts = texts;
        }

        /// <summary>The index-th displayed text; the numbers (text placement) are left as they are.</summary>
        public void GetTextAtIndex(int index, ref string text, ref double d1, ref double d2, ref double d3, ref double d4,
                                   ref double d5, ref double d6, ref double d7, ref double d8, ref double d9)
        {
            text = _texts[index];
        }

        public void GetTextAtIndex(int index, ref string text, ref double d1, ref double d2, ref double d3, ref double d4,
                                   ref double d5, ref double d6, ref double d7, ref double d8, ref double d9, ref double d10)
        {
            text = _texts[index];
        }
    }
}
