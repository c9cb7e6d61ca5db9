// Example for VALRETIA.SolidEdge.Basic: builds a Solid Edge stand-in dimension from the command line, runs
// SEDimToleranceInfo and SEDimTolInfo on it (or clsSEHoles on a holes table) and prints what they return.
//   ToleranceInfo <value mm> <display type> [<upper> <lower> | <class> [<shaft class>]] [-fits <fit table>]
//   ToleranceInfo -holes <holes table> <diameter> [Metric|Inch]
// e.g. "12.5 igTolerance +0.1 -0.05", "25 igClassfit H7", "25 igHoleShaft H7 g6", "-holes Holes.txt 6.35 Inch".
// The fit table defaults to the one the Solid Edge stand-in names, as the tolerance table tool asks for it.
using System;
using System.Collections.Generic;
using System.Globalization;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using VALRETIA.SolidEdge.Basic;

namespace ToleranceInfo
{
    static class Program
    {
        static int Main(string[] args)
        {
            // The arguments are copied into a list so the "-fits" option and its value can be cut
            // out before the positional arguments are read by index.
            List<string> arguments = new List<string>(args);
            // Holes mode needs at least the table and a diameter, so it takes three arguments or
            // more. With fewer, "-holes" goes on to the dimension parsing below.
            if (arguments.Count >= 3 && arguments[0] == "-holes")
            {
                clsSEHoles holes = new clsSEHoles { HolesFileName = arguments[1] };
                if (arguments.Count > 3)
                    holes.MeasureSystem = (clsSEHoles.MeasureSystemType)Enum.Parse(typeof(clsSEHoles.MeasureSystemType), arguments[3], true);
                // The invariant culture makes "6.35" read with a dot as the decimal separator on
                // any machine locale.
                double diameter = double.Parse(arguments[2], CultureInfo.InvariantCulture);
                Console.WriteLine("Threads: " + string.Join(", ", holes.GetThreads(diameter)));
                Console.WriteLine("Thread classes: " + string.Join(", ", holes.GetThreadClasses(diameter)));
                return 0;
            }
            object fits = null;
            // The default fit table is the file name the host gives for this global parameter. A
            // "-fits" value below replaces it.
            new Application().GetGlobalParameter(ApplicationGlobalConstants.seApplicationGlobalPropertyDefinitions, ref fits);
            // IndexOf finds only the first "-fits". When it is the last argument, it has no value,
            // so it stays in the list and is read as a positional argument.
            int fitsOption = arguments.IndexOf("-fits");
            if (fitsOption >= 0 && fitsOption + 1 < arguments.Count)
            {
                fits = arguments[fitsOption + 1];
                // The option and its value are removed together, so arguments[0] to arguments[3]
                // below are always the positional ones.
                arguments.RemoveRange(fitsOption, 2);
            }
            if (arguments.Count < 2)
            {
                Console.Error.WriteLine("usage: ToleranceInfo <value mm> <display type> [<upper> <lower> | <class> [<shaft class>]] [-fits <file>]"
                                        + Environment.NewLine + "       ToleranceInfo -holes <holes table> <diameter> [Metric|Inch]");
                return 1;
            }

            // The value is given in millimetres and stored in metres, e.g. "12.5" gives 0.0125.
            // The display type name is parsed with case, so it must match exactly, e.g.
            // "igClassfit".
            Dimension dim = new Dimension
            {
                Value = double.Parse(arguments[0], CultureInfo.InvariantCulture) / 1000,
                DisplayType = (DimDispTypeConstants)Enum.Parse(typeof(DimDispTypeConstants), arguments[1])
            };
            // A third argument that starts with a letter (e.g. "H7") selects limit-and-fit
            // classes. A signed number such as "+0.1" starts with '+', '-' or a digit, so it
            // selects explicit tolerances instead.
            if (arguments.Count > 2 && char.IsLetter(arguments[2][0]))
            {
                dim.UseStandardLimitAndFitTolerance = true;
                // The hole class is used both as the primary tolerance symbol and as the hole
                // class string.
                dim.PrimaryToleranceSymbol = dim.HoleClassString = arguments[2];
                if (arguments.Count > 3) dim.ShaftClassString = arguments[3];
            }
            else if (arguments.Count > 3)
            {
                dim.PrimaryUpperTolerance = arguments[2];
                dim.PrimaryLowerTolerance = arguments[3];
            }

            // These statics are shared by both tolerance classes and must be set before either is
            // constructed.
            SEDimInfo.ShowTrailingZeros = true;
            SEDimToleranceInfo.SEClassesFile = SEDimTolInfo.SEClassesFile = (string)fits;
            SEDimToleranceInfo.ToleranceDecimals = SEDimTolInfo.ToleranceDecimals = 3;
            SEDimToleranceInfo.LimitDecimals = SEDimTolInfo.LimitDecimals = 3;

            // Each read mode builds a fresh SEDimToleranceInfo on the same dimension. The loop
            // stops after the first mode unless that result reports a hole/shaft class, so
            // "ReadShaft" is printed only then.
            foreach (string mode in new[] { "ReadTolOrHole", "ReadShaft" })
            {
                SEDimToleranceInfo t = new SEDimToleranceInfo(dim, true, (SEDimToleranceInfo.ToleranceClassReadMode)
                                                              Enum.Parse(typeof(SEDimToleranceInfo.ToleranceClassReadMode), mode));
                Print("SEDimToleranceInfo (" + mode + ")", t.DimValueString + " " + t.UnitName, t.DimValueDisplayed, t.Class,
                      t.UpperTolString, t.LowerTolString, t.UpperLimitString, t.LowerLimitString, t.TolError, t.TolErrorMessage);
                if (!t.HasHoleShaftClass) break;
            }
            SEDimTolInfo o = new SEDimTolInfo(dim, true);
            // The unit is always labelled " mm" here, whereas the SEDimToleranceInfo line above
            // uses its UnitName.
            Print("SEDimTolInfo", o.DimValueString + " mm", o.DimValueDisplayed, o.Class,
                  o.UpperTolString, o.LowerTolString, o.UpperLimitString, o.LowerLimitString, o.TolError, o.TolErrorMessage);
            return 0;
        }

        static void Print(string title, string value, string displayed, string cls, string upper, string lower,
                          string upperLimit, string lowerLimit, bool error, string message)
        {
            Console.WriteLine(title + ":");
            Console.WriteLine("  value {0} (displayed \"{1}\"), class \"{2}\"", value, displayed, cls);
            Console.WriteLine("  tolerance {0} / {1}, limits {2} / {3}", upper, lower, upperLimit, lowerLimit);
            Console.WriteLine("  TolError {0} \"{1}\"", error, message);
        }
    }
}
