/*
 * Looks up thread names and thread classes for a hole diameter in a semicolon-separated table
 * file. Each public call opens HolesFileName with a new CsvReader, passing marker strings for the
 * metric or inch section. It then scans every record, compares column 0 with the diameter through
 * DiameterMatch, and disposes the reader before returning. HolesFileName and MeasureSystem must be
 * set before any call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using LumenWorks.Framework.IO.Csv;

namespace VALRETIA.SolidEdge.Basic
{
  public class clsSEHoles
  {
    public enum MeasureSystemType
    {
      Metric,
      Inch
    }

    /// <summary>
    /// Holds an open reader only for the duration of one lookup and is set back to null afterwards.
    /// </summary>
    private CsvReader _csv;

    public string HolesFileName { get; set; }
    public MeasureSystemType MeasureSystem { get; set; }

    public clsSEHoles()
    {
    }

    /// <summary>
    /// Returns column 3 of every matching record, in file order and with duplicates kept.
    /// </summary>
    public List<string> GetThreads(double Diameter)
    {
      System.Diagnostics.Debug.Print("Find Hole Info for " + Diameter.ToString() + "mm");

      if (MeasureSystem == MeasureSystemType.Metric)
      {
        // StreamReader throws if HolesFileName is null or the file cannot be opened, before any
        // reader is assigned.
        _csv = new CsvReader(new StreamReader(HolesFileName), false,
                                                         ';', '\u0014', '\u0014', '\\', ValueTrimmingOptions.All,
                                                         "BeginMetric", "EndMetric");
      }
      else if (MeasureSystem == MeasureSystemType.Inch)
      {
        _csv = new CsvReader(new StreamReader(HolesFileName), false,
                                                         ';', '\u0014', '\u0014', '\\', ValueTrimmingOptions.All,
                                                         "BeginInch", "EndInch");
      }
      else
      {
        _csv.Dispose();
        _csv = null;

        return null;
      }

      List<string> threads;
      int cnt = _csv.FieldCount;

      // The table must report exactly five fields. Any other count yields null rather than an
      // empty list, so callers must check for null.
      if (cnt == 5)
      {
        threads = new List<string>();

        try
        {
          while (_csv.ReadNextRecord())
          {
            if (DiameterMatch(Diameter, _csv[0])) threads.Add(_csv[3]);
          }
        }
        finally
        {
          _csv.Dispose();
          _csv = null;
        }

        return threads;
      }
      else
      {
        _csv.Dispose();
        _csv = null;

        return null;
      }
    }

    /// <summary>
    /// Runs the same scan as GetThreads but collects column 4 and adds each class only once,
    /// keeping the order of first appearance: rows with 6H, 6G, 6H give ["6H", "6G"].
    /// </summary>
    public List<string> GetThreadClasses(double Diameter)
    {
      System.Diagnostics.Debug.Print("Find Hole Info for " + Diameter.ToString() + "mm");

      if (MeasureSystem == MeasureSystemType.Metric)
      {
        _csv = new CsvReader(new StreamReader(HolesFileName), false,
                                                         ';', '\u0014', '\u0014', '\\', ValueTrimmingOptions.All,
                                                         "BeginMetric", "EndMetric");
      }
      else if (MeasureSystem == MeasureSystemType.Inch)
      {
        _csv = new CsvReader(new StreamReader(HolesFileName), false,
                                                         ';', '\u0014', '\u0014', '\\', ValueTrimmingOptions.All,
                                                         "BeginInch", "EndInch");
      }
      else
      {
        _csv.Dispose();
        _csv = null;

        return null;
      }

      List<string> threadClasses;
      int cnt = _csv.FieldCount;

      if (cnt == 5)
      {
        threadClasses = new List<string>();

        try
        {
          while (_csv.ReadNextRecord())
          {
            if (DiameterMatch(Diameter, _csv[0]))
            {
              if (threadClasses.IndexOf(_csv[4]) < 0)
              {
                threadClasses.Add(_csv[4]);
              }
            }
          }
        }
        finally
        {
          _csv.Dispose();
          _csv = null;
        }

        return threadClasses;
      }
      else
      {
        _csv.Dispose();
        _csv = null;

        return null;
      }
    }

    /// <summary>
    /// CultureInfo("") is the invariant culture, so "6.5" parses with a point whatever the machine
    /// settings. Text that does not parse, such as a header row, never matches. Values within
    /// 0.00001 count as equal, so 6.000001 matches 6.
    /// </summary>
    private bool DiameterMatch(double SearchDiameter, string TableField)
    {
      System.Globalization.CultureInfo myCI = new System.Globalization.CultureInfo("");

      double dValue;

      if (double.TryParse(TableField, System.Globalization.NumberStyles.Float, myCI, out dValue))
      {
        if (Math.Abs(dValue - SearchDiameter) < 0.00001) return true;
        else return false;
      }
      else return false;
    }
  }
}
