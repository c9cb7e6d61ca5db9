/*
 * Checks the library's two tolerance readers, SEDimToleranceInfo and SEDimTolInfo, against
 * Dimension objects built in memory. Most cases are read through both classes and must give the
 * same strings. The cases cover explicit tolerances, fit classes looked up in the ISO fit table
 * file, a missing class or table, unit tolerances with a suffix, thread lookup in the holes file,
 * fit table range edges and unit conversion. The library keeps its settings in statics, so the
 * constructor re-sets them before each test, and tests that change other statics set them back
 * themselves.
 */
using System;
using System.Globalization;
using System.IO;
using SolidEdgeFrameworkSupport_VALRETIA;
using VALRETIA.SolidEdge.Basic;
using Xunit;
using Mode = VALRETIA.SolidEdge.Basic.SEDimToleranceInfo.ToleranceClassReadMode;

namespace SolidEdgeBasic.Tests
{
    // One class: the library keeps its settings in statics, so these tests must not run in parallel.
    public class ToleranceTests
    {
        /// <summary>
        /// The test run's base directory, where the fit table (Data/ISOFits.txt) and Holes.txt are
        /// looked up.
        /// </summary>
        static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// xUnit creates a new instance for every test, so this re-sets the statics each time; this
        /// is what restores SEClassesFile after Job3 points it at a missing file. Invariant culture
        /// keeps the decimal point a '.', and three decimals with trailing zeros give "+0.100"
        /// rather than "+0.1".
        /// </summary>
        public ToleranceTests()
        {
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
            SEDimInfo.ShowTrailingZeros = true;
            SEDimToleranceInfo.ToleranceDecimals = SEDimTolInfo.ToleranceDecimals = 3;
            SEDimToleranceInfo.LimitDecimals = SEDimTolInfo.LimitDecimals = 3;
            // the fit table that the Solid Edge stand-in installs beside itself
            SEDimToleranceInfo.SEClassesFile = SEDimTolInfo.SEClassesFile = Path.Combine(Dir, "Data", "ISOFits.txt");
        }

        /// <summary>
        /// Value is in metres: 0.0125 reads back as 12.5 mm, as Job1 asserts.
        /// </summary>
        static Dimension Tol(double value, string upper, string lower)
        {
            return new Dimension { Value = value, DisplayType = DimDispTypeConstants.igTolerance,
                                   PrimaryUpperTolerance = upper, PrimaryLowerTolerance = lower };
        }

        /// <summary>
        /// Takes millimetres and divides by 1000 because Value is in metres. With no shaft class it
        /// is a class-fit display; with one it is a hole/shaft display. The hole class is also set
        /// as PrimaryToleranceSymbol.
        /// </summary>
        static Dimension Fit(double mm, string hole, string shaft = "")
        {
            return new Dimension { Value = mm / 1000, UseStandardLimitAndFitTolerance = true, PrimaryToleranceSymbol = hole,
                                   HoleClassString = hole, ShaftClassString = shaft,
                                   DisplayType = shaft == "" ? DimDispTypeConstants.igClassfit : DimDispTypeConstants.igHoleShaft };
        }

        [Theory]
        [InlineData("+0.1", "-0.05")]
        [InlineData("0.1", "0.05")] // an unsigned lower tolerance lies below the nominal size
        public void Job1_LinearDimensionWithTolerances(string upper, string lower)
        {
            var t = new SEDimToleranceInfo(Tol(0.0125, upper, lower), true);
            // Rounded to 9 places because 0.0125 scaled to millimetres need not be exactly 12.5 as
            // a double. The limits are 12.5 + 0.1 = 12.6 and 12.5 - 0.05 = 12.45.
            Assert.Equal((12.5, "mm", false), (Math.Round(t.Value, 9), t.UnitName, t.TolError));
            Assert.Equal(("+0.100", "-0.050", "12.600", "12.450"),
                         (t.UpperTolString, t.LowerTolString, t.UpperLimitString, t.LowerLimitString));
            var o = new SEDimTolInfo(Tol(0.0125, upper, lower), true);
            Assert.Equal(("+0.100", "-0.050", "12.600", "12.450"),
                         (o.UpperTolString, o.LowerTolString, o.UpperLimitString, o.LowerLimitString));
        }

        [Fact]
        public void Job2_FitClassDeviationsFromTable()
        {
            // H7 at 25 mm expects a zero lower deviation shown as " 0", with a leading space, and
            // an upper limit of 25 + 0.021 = 25.021.
            var h7 = new SEDimToleranceInfo(Fit(25, "H7"), true);
            Assert.Equal(("H7", "+0.021", " 0", "25.021", false), (h7.Class, h7.UpperTolString, h7.LowerTolString, h7.UpperLimitString, h7.TolError));
            Assert.Equal("+0.021", new SEDimTolInfo(Fit(25, "H7"), true).UpperTolString);

            // On a hole/shaft dimension, the read mode picks the class: ReadTolOrHole gives H7,
            // and ReadShaft gives g6 with -0.007 and -0.020.
            var hole = new SEDimToleranceInfo(Fit(25, "H7", "g6"), true, Mode.ReadTolOrHole);
            var shaft = new SEDimToleranceInfo(Fit(25, "H7", "g6"), true, Mode.ReadShaft);
            Assert.Equal(("H7", "+0.021", " 0"), (hole.Class, hole.UpperTolString, hole.LowerTolString));
            Assert.Equal(("g6", "-0.007", "-0.020"), (shaft.Class, shaft.UpperTolString, shaft.LowerTolString));
            var other = new SEDimTolInfo(Fit(25, "H7", "g6"), true, SEDimTolInfo.ToleranceClassReadMode.ReadShaft);
            Assert.Equal(("g6", "-0.007", "-0.020"), (other.Class, other.UpperTolString, other.LowerTolString));
        }

        [Fact]
        public void Job3_ClassMissingFromTableOrNoTable()
        {
            // A class absent from the table sets the error flag and message, and is expected to
            // show "E" in the tolerance strings and "?" in the limits.
            var missing = new SEDimToleranceInfo(Fit(25, "Z9"), true);
            Assert.Equal((true, "Undefined Tolerances", "E", "?"),
                         (missing.TolError, missing.TolErrorMessage, missing.UpperTolString, missing.UpperLimitString));

            // The constructor restores the real path before the next test.
            SEDimToleranceInfo.SEClassesFile = Path.Combine(Dir, "NoSuchFile.txt");
            var noTable = new SEDimToleranceInfo(Fit(25, "H7"), true);
            Assert.Equal((true, "Class file not found", "E"), (noTable.TolError, noTable.TolErrorMessage, noTable.LowerTolString));
        }

        [Fact]
        public void UnitTolerancesWithMillimetreSuffix()
        {
            // The constructor does not reset this flag, so the test turns it off again before
            // asserting. A failing assertion therefore cannot leave it on for later tests.
            SEDimToleranceInfo.ProcessUnitTolerances = SEDimTolInfo.ProcessUnitTolerances = true;
            // With the " mm" suffix the expected results match Job1's plain "+0.1"/"-0.05".
            Dimension d = Tol(0.0125, "+0.1 mm", "-0.05 mm");
            d.DisplayType = DimDispTypeConstants.igUnitTolerance;
            var t = new SEDimToleranceInfo(d, true);
            var o = new SEDimTolInfo(d, true);
            SEDimToleranceInfo.ProcessUnitTolerances = SEDimTolInfo.ProcessUnitTolerances = false;
            Assert.Equal((false, "+0.100", "-0.050", "12.600", "12.450"),
                         (t.TolError, t.UpperTolString, t.LowerTolString, t.UpperLimitString, t.LowerLimitString));
            Assert.Equal((false, "+0.100", "-0.050", "12.600", "12.450"),
                         (o.TolError, o.UpperTolString, o.LowerTolString, o.UpperLimitString, o.LowerLimitString));
        }

        [Theory]
        [InlineData(clsSEHoles.MeasureSystemType.Metric, 6, "M6|M6x0.75", "6H")]
        [InlineData(clsSEHoles.MeasureSystemType.Inch, 6.35, "1/4-20 UNC|1/4-20 UNC|1/4-28 UNF", "2B|3B")]
        public void Job4_ThreadsAndClassesForDiameter(clsSEHoles.MeasureSystemType system, double diameter, string threads, string classes)
        {
            // The expected list for 1/4 in (6.35 mm) holds "1/4-20 UNC" twice, so duplicates are
            // expected to stay in the result.
            var holes = new clsSEHoles { HolesFileName = Path.Combine(Dir, "Holes.txt"), MeasureSystem = system };
            Assert.Equal(threads, string.Join("|", holes.GetThreads(diameter)));
            Assert.Equal(classes, string.Join("|", holes.GetThreadClasses(diameter)));
        }

        [Theory]
        [InlineData(1, "+0.010")]   // first range
        [InlineData(18, "+0.018")]  // a range holds its upper bound (10~18)
        [InlineData(18.5, "+0.021")] // just above it: the next range (18~30)
        [InlineData(51, "E")]       // beyond the last range
        public void FitTableRangeLookupAtEdges(double mm, string upper)
        {
            // A diameter equal to a range's upper bound stays in that range: 18 gives 10~18's
            // +0.018. Anything above it, such as 18.5, moves to 18~30. A diameter past the last
            // range gives "E".
            Assert.Equal(upper, new SEDimToleranceInfo(Fit(mm, "H7"), true).UpperTolString);
        }

        [Theory]
        [InlineData(DimLinearUnitConstants.igDimLinMm, DimTypeConstants.igDimTypeLinear, 0.001, "1.00 mm", "1.010")]
        [InlineData(DimLinearUnitConstants.igDimLinInch, DimTypeConstants.igDimTypeLinear, 0.0254, "1.00 in", "1.010")]
        [InlineData(DimAngularUnitConstants.igDimAngDegreesMinutesSeconds, DimTypeConstants.igDimTypeAngular, Math.PI / 4, "45.00 °", "45.010")]
        [InlineData(DimAngularUnitConstants.igDimAngRadians, DimTypeConstants.igDimTypeAngular, 1.0, "1.00 rad", "1.010")]
        public void UnitFactorsConvertValueAndTolerances(Enum unit, DimTypeConstants type, double value, string shown, string upperLimit)
        {
            // Each value is in metres or radians and reads as one unit in the chosen display unit:
            // 0.001 m = 1 mm, 0.0254 m = 1 in, π/4 rad = 45°. The tolerance is then expected in
            // display units, so the upper limit is 1 + 0.010 = 1.010 or 45 + 0.010 = 45.010.
            Dimension d = Tol(value, "+0.01", "-0.01");
            d.DimensionType = type;
            // The parameter is typed Enum because the cases mix linear and angular unit enums.
            // Linear units go on PrimaryUnits and angular units on AngularUnits.
            if (unit is DimLinearUnitConstants) d.Style.PrimaryUnits = (DimLinearUnitConstants)unit;
            else d.Style.AngularUnits = (DimAngularUnitConstants)unit;
            var t = new SEDimToleranceInfo(d, true);
            Assert.Equal((shown, "+0.010", upperLimit), (t.DimValueString + " " + t.UnitName, t.UpperTolString, t.UpperLimitString));
        }
    }
}
