/*
 * Captures a snapshot of one Solid Edge Dimension COM object so that callers can read its
 * properties without touching COM again. The constructors call GetBaseValues, which copies names,
 * type, status flags and a converted numeric value into private fields. The two-argument
 * constructor can also call GetDisplayValue, which reads the drawn text through the dimension's
 * DisplayData. DimValueString and ToString format the stored value on every read, using the static
 * ValueDecimals and ShowTrailingZeros that all instances share. COM helper objects obtained while
 * reading display text are released before GetDisplayValue returns.
 */
using System;
using System.Text;

using SolidEdgeFrameworkSupport_VALRETIA;


using System.Runtime.InteropServices;

namespace VALRETIA.SolidEdge.Basic
{
  /// <summary>
  /// Instance fields are written only during construction, and the getters below expose them
  /// without further COM calls.
  /// </summary>
  public class SEDimInfo
  {
    // Static Properties
    private static int _ValueDecimals = 2;
    /// <summary>
    /// Sets the number of decimal places DimValueString uses for every instance, with a default of
    /// 2. Nothing is cached, so changing it changes the text of existing objects on their next
    /// read.
    /// </summary>
    public static int ValueDecimals
    {
      get { return _ValueDecimals; }
      set { _ValueDecimals = value; }
    }
    /// <summary>
    /// When false (the default), FormatValue drops trailing zeros, so 25 with 2 decimals shows as
    /// "25" instead of "25.00".
    /// </summary>
    public static bool ShowTrailingZeros { get; set; }

    // Info about the Dimension
    private string _Name;
    private string _DisplayName;
    private string _SystemName;
    private string _VarTableName;
    /// <summary>
    /// Stays empty unless the display text is requested and read successfully.
    /// </summary>
    private string _ValueDisplayed = "";
    private double _Value;
    private bool _ValidDisplayedValue = false;
    private DimTypeConstants _DimType;
    private bool _IsDimAngular = false;
    private bool _IsDriving;
    private bool _IsPMI;
    private bool _DimError;
    private DimStatusConstants _DimErrorStatus;

    /// <summary>
    /// A null dimension leaves every field at its default: names are null, Value is 0 and DimError
    /// is false.
    /// </summary>
    public SEDimInfo(Dimension SEDim)
    {
      if (SEDim != null)
      {
        GetBaseValues(SEDim);
      }
    }

    /// <summary>
    /// GetDisplayValue runs after GetBaseValues. If reading the text fails, ValidDisplayedValue
    /// stays false and the text stays empty, but DimError is not set.
    /// </summary>
    public SEDimInfo(Dimension SEDim, bool DoGetDisplayValue)
    {
      if (SEDim != null)
      {
        GetBaseValues(SEDim);
        if (DoGetDisplayValue) _ValidDisplayedValue = GetDisplayValue(SEDim, out _ValueDisplayed);
      }
    }

    public string Name { get { return _Name; } }
    public string DisplayName { get { return _DisplayName; } }
    public string SystemName { get { return _SystemName; } }
    public string VarTableName { get { return _VarTableName; } }
    public double Value { get { return _Value; } }
    public string DimValueDisplayed { get { return _ValueDisplayed; } }
    public bool ValidDisplayedValue { get { return _ValidDisplayedValue; } }
    public DimTypeConstants DimType { get { return _DimType; } }
    public bool IsAngular { get { return _IsDimAngular; } }
    public bool IsDriving { get { return _IsDriving; } }
    public bool IsPMI { get { return _IsPMI; } }
    public bool DimError { get { return _DimError; } }
    public DimStatusConstants DimErrorStatus { get { return _DimErrorStatus; } }

    /// <summary>
    /// Formatted on each read from the converted numeric value rather than from the drawn text, so
    /// it can differ from DimValueDisplayed.
    /// </summary>
    public string DimValueString
    {
      get { return FormatValue(_Value, ValueDecimals, ShowTrailingZeros); }
    }

    public override string ToString()
    {
      return string.Format("{0} ({1}) = {2}, IsPMI={3}", DisplayName, DimType.ToString(), DimValueString, IsPMI.ToString());
    }

    /// <summary>
    /// Builds a custom format with DecimalPlaces zeros or hash signs after the point. With 3 places
    /// and ShowZeros true the pattern is "{0:0.000}", so 1.5 prints "1.500"; with ShowZeros false
    /// it is "{0:0.###}" and prints "1.5". No format provider is passed, so the current culture
    /// chooses the decimal separator.
    /// </summary>
    protected string FormatValue(double Value, int DecimalPlaces, bool ShowZeros)
    {
      string sNS;
      System.Text.StringBuilder sb = new System.Text.StringBuilder("");

      if (ShowZeros)
      {
        sb.Insert(0, "0", DecimalPlaces);
        sNS = "{0:0." + sb.ToString() + "}";
      }
      else
      {
        sb.Insert(0, "#", DecimalPlaces);
        sNS = "{0:0." + sb.ToString() + "}";
      }

      return string.Format(sNS, Value);
    }

    /// <summary>
    /// Any exception from a COM call abandons the remaining reads and sets DimError. Fields not yet
    /// reached keep their defaults, so Value can be 0 even when the dimension has a value.
    /// </summary>
    private void GetBaseValues(Dimension SEDim)
    {
      try
      {
        _Name = SEDim.get_Name();
        _DisplayName = SEDim.DisplayName;
        _SystemName = SEDim.SystemName;
        _VarTableName = SEDim.VariableTableName;
        _DimType = SEDim.DimensionType;

        _IsDimAngular = GetAngularFlag(SEDim);

        _IsDriving = (SEDim.StatusOfDimension == DimStatusConstants.igDimStatus_Driving) ? true : false;

        // Reading PMIPlane may throw for some dimensions. This inner catch leaves IsPMI false and
        // lets the remaining reads continue.
        try
        {
          _IsPMI = (SEDim.PMIPlane != null) ? true : false;
        }
        catch
        {

        }

        // Only the three failing statuses are copied into DimErrorStatus; a driving status or any
        // other status leaves it NotApplicable.
        _DimErrorStatus = DimStatusConstants.igDimStatus_NotApplicable;
        _DimError = ((SEDim.StatusOfDimension == DimStatusConstants.igDimStatus_NotSatisfied) || (SEDim.StatusOfDimension == DimStatusConstants.igDimStatus_InputNotFound) || (SEDim.StatusOfDimension == DimStatusConstants.igDimStatus_DeferredBreakage)) ? true : false;
        if (_DimError) _DimErrorStatus = SEDim.StatusOfDimension;

        // Converts the raw API value. Angular types go from radians to degrees, so 0.5236 gives
        // about 30.0; all other types are multiplied by 1000, so 0.025 gives 25.
        if (_IsDimAngular)
        {
          _Value = (SEDim.Value * 180) / Math.PI;
        }
        else
        {
          _Value = SEDim.Value * 1000;
        }

        // Rounding to 8 places removes floating noise left by the conversion; for example,
        // 24.999999999999996 becomes 25.
        _Value = Math.Round(_Value, 8);
      }
      catch
      {
        _DimError = true;
      }
    }

    /// <summary>
    /// ArcAngle counts as angular here, so its value is converted to degrees. GetDisplayValue, by
    /// contrast, handles it in the same branch as ArcLength.
    /// </summary>
    private bool GetAngularFlag(Dimension SEDim)
    {
      switch (SEDim.DimensionType)
      {
        case DimTypeConstants.igDimTypeAngular:
        case DimTypeConstants.igDimTypeAngularCoordinate:
        case DimTypeConstants.igDimTypeArcAngle:
          return true;
      }

      return false;
    }

    /// <summary>
    /// Reads the text the dimension actually shows through its DisplayData, choosing text indexes
    /// by dimension type. When a second text is read, it is joined to the first as "value/second".
    /// Returns true only when a branch for the type finished; types without a branch return false
    /// with an empty string.
    /// </summary>
    private bool GetDisplayValue(Dimension SEDim, out string DimDisplayValue)
    {
      DisplayData ddData = null;
      DimStyle dsData = null;

      string sLabelValueCombo = "";
      string sLabelAfter = "";

      double dUnused1 = 0, dUnused2 = 0, dUnused3 = 0, dUnuseddouble = 0;

      bool DispOk = false;
      bool HasTol = false;

      DimDisplayValue = "";

      // A broken display returns false at once. This check sits before the try, so an exception
      // from reading DisplayType reaches the constructor's caller.
      if (SEDim.DisplayType == DimDispTypeConstants.igDimDisplay_Broken) return false;

      try
      {
        ddData = SEDim.GetDisplayData();

        // The second text, at the next index, is read only when DisplayType equals
        // igDimDisplay_TwoPlaceDecimal.
        HasTol = (SEDim.DisplayType == DimDispTypeConstants.igDimDisplay_TwoPlaceDecimal);

        switch (SEDim.DimensionType)
        {
          case DimTypeConstants.igDimTypeLinear:
          case DimTypeConstants.igDimTypeCoordinate:
          case DimTypeConstants.igDimTypeChamfer:

            ddData.GetTextAtIndex(0, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                  ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            if (HasTol) ddData.GetTextAtIndex(1, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                        ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            DispOk = true;
            break;

          case DimTypeConstants.igDimTypeArcLength:
          case DimTypeConstants.igDimTypeArcAngle:

            // A zero value skips the text reads, so DispOk stays false and the result is an empty
            // string.
            if (SEDim.Value != 0)
            {
              ddData.GetTextAtIndex(0, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

              if (HasTol) ddData.GetTextAtIndex(1, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                      ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

              DispOk = true;
            }
            break;

          case DimTypeConstants.igDimTypeAngular:
          case DimTypeConstants.igDimTypeAngularCoordinate:

            ddData.GetTextAtIndex(0, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                  ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            if (HasTol)
            {
              ddData.GetTextAtIndex(1, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
            }

            DispOk = true;
            break;

          case DimTypeConstants.igDimTypeRadialDiameter:
            // Debug.Print is compiled only in debug builds, so these labels appear only in debug
            // output.
            System.Diagnostics.Debug.Print("RDiameter");

            // With AutoSuppressDiameter set, the value text comes from index 0; otherwise it comes
            // from index 1 and the second text from index 2.
            dsData = SEDim.Style;

            if (dsData.AutoSuppressDiameter)
            {
              ddData.GetTextAtIndex(0, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
              if (HasTol)
              {
                ddData.GetTextAtIndex(1, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                      ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
              }

              DispOk = true;
            }
            else
            {
              ddData.GetTextAtIndex(1, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

              if (HasTol)
              {
                ddData.GetTextAtIndex(2, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                      ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
              }

              DispOk = true;
            }

            break;

          case DimTypeConstants.igDimTypeSymmetricDiameter:
            System.Diagnostics.Debug.Print("SDiameter");

            ddData.GetTextAtIndex(1, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                   ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            if (HasTol)
            {
              ddData.GetTextAtIndex(2, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
            }

            DispOk = true;

            break;

          case DimTypeConstants.igDimTypeCircularDiameter:

            System.Diagnostics.Debug.Print("CDiameter");

            dsData = SEDim.Style;

            if (dsData.AutoSuppressDiameter)
            {
              ddData.GetTextAtIndex(0, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

              if (HasTol)
              {
                ddData.GetTextAtIndex(1, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                      ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
              }

              DispOk = true;
            }
            else
            {
              ddData.GetTextAtIndex(1, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

              if (HasTol)
              {
                ddData.GetTextAtIndex(2, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                      ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
              }

              DispOk = true;
            }

            break;

          case DimTypeConstants.igDimTypeRadial:

            ddData.GetTextAtIndex(1, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            if (HasTol)
            {
              ddData.GetTextAtIndex(2, ref sLabelAfter, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);
            }

            DispOk = true;
            break;

          // Only index 1 is read for this type. If HasTol is true, sLabelAfter stays empty and the
          // result ends in "/".
          case DimTypeConstants.igDimTypeCurveLength:

            ddData.GetTextAtIndex(1, ref sLabelValueCombo, ref dUnused1, ref dUnused2, ref dUnused3,
                                    ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble, ref dUnuseddouble);

            DispOk = true;
            break;
        }

        // Both references are released before the result is built. dsData is still null for types
        // that never read the style, and ReleaseCOM skips null.
        ReleaseCOM(ddData);
        ReleaseCOM(dsData);

        // The non-short-circuit & evaluates both flags; with plain bools the outcome matches &&.
        if (DispOk & HasTol)
          DimDisplayValue = sLabelValueCombo + "/" + sLabelAfter;
        else
          DimDisplayValue = sLabelValueCombo;

        return DispOk;
      }
      catch
      {
        // Any text already read is discarded. DispOk tells whether a branch had finished before
        // the exception.
        ReleaseCOM(ddData);
        ReleaseCOM(dsData);

        DimDisplayValue = "";

        return DispOk;
      }
    }

    /// <summary>
    /// Marshal.ReleaseComObject decrements the reference count of the runtime callable wrapper;
    /// null and non-COM objects are skipped.
    /// </summary>
    private void ReleaseCOM(object thisObject)
    {
      if (thisObject != null && Marshal.IsComObject(thisObject))
      {
        Marshal.ReleaseComObject(thisObject);
      }
    }
  }
}
