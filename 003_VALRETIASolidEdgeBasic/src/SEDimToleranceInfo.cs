/*
 * Reads a Solid Edge dimension and works out its nominal value, display unit, tolerance class and
 * upper and lower tolerances, then turns them into display strings and limit values. The
 * constructor runs ReadUnitInfos first, which sets the factor from internal to display units.
 * DimDisplTypeWithTolerance then decides whether the display type carries a tolerance, and only
 * then does GetTolerances route to the linear or angular class or tolerance readers. Those readers
 * fill the shared text fields and normalize signs and units, then end in ParseTolerances, which
 * stores raw tolerances and limits or sets the error flags. Static properties hold formatting and
 * policy settings shared by every instance.
 */
using SolidEdgeFrameworkSupport_VALRETIA;
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;

namespace VALRETIA.SolidEdge.Basic
{
	public class SEDimToleranceInfo: SEDimInfo
	{
		#region Literale
		/// <summary>
		/// Short aliases for display types, used in the comparisons and switch cases below; being
		/// constants, they can serve as case labels.
		/// </summary>
		private const DimDispTypeConstants DDTNominal = DimDispTypeConstants.igNominal;
		private const DimDispTypeConstants DDTBasic = DimDispTypeConstants.igBasic;
		private const DimDispTypeConstants DDTReference = DimDispTypeConstants.igReference;
		private const DimDispTypeConstants DDTBlank = DimDispTypeConstants.igBlank;
		private const DimDispTypeConstants DDTTolerance = DimDispTypeConstants.igTolerance;
		private const DimDispTypeConstants DDTLimits = DimDispTypeConstants.igLimits;
		private const DimDispTypeConstants DDTUnitTolerance = DimDispTypeConstants.igUnitTolerance;
		private const DimDispTypeConstants DDTClassfit = DimDispTypeConstants.igClassfit;
		private const DimDispTypeConstants DDTClassAndTolerance = DimDispTypeConstants.igClassAndTolerance;
		private const DimDispTypeConstants DDTClassAndLimits = DimDispTypeConstants.igClassAndLimits;
		private const DimDispTypeConstants DDTHoleShaft = DimDispTypeConstants.igHoleShaft;
		private const DimDispTypeConstants DDTHoleShaftAndToleraces = DimDispTypeConstants.igHoleShaftAndToleraces;
		private const DimDispTypeConstants DDTHoleShaftTolerancesOnly = DimDispTypeConstants.igHoleShaftTolerancesOnly;
		private const DimDispTypeConstants DDTHoleCallout = DimDispTypeConstants.igHoleCallout;
		#endregion //Literale

		#region Members
		/// <summary>
		/// 1 for linear and 2 for angular, set in ReadUnitInfos from the base class IsAngular.
		/// </summary>
		private int _DimUnits;
		private String _UnitName;
		/// <summary>
		/// Multiplier from the dimension's internal value to display units, e.g. 1000 for mm; it
		/// stays 0 if reading the style fails.
		/// </summary>
		private double _ValueFactor;
		private double _RawValue;
		private DimLinearUnitConstants _PLinUnitType;
		private DimLinearUnitConstants _PLinTolUnitType;
		private DimAngularUnitConstants _PAngUnitType;
		private DimAngularUnitConstants _PAngTolUnitType;
		private bool _HasClass;
		private bool _HasUserDefinedClass;
		private bool _HasHoleShaftClass;
		private bool _HasTolerance;
		/// <summary>
		/// Set when a side is missing or cannot be parsed; the string properties then show the
		/// original text or "?" instead of a number.
		/// </summary>
		private bool _UTolErrorFound;
		private bool _LTolErrorFound;
		/// <summary>
		/// Tolerance texts as read from the dimension or looked up from the class file, kept
		/// unchanged so they can be shown on error.
		/// </summary>
		private String _UpperTolText;
		private String _LowerTolText;
		/// <summary>
		/// Working copies normalized by CorrectSigns, ChangeEmptyToZero and RemoveTrailingUnits
		/// before parsing; "E" marks a missing value.
		/// </summary>
		private String _UpperCorrectedText;
		private String _LowerCorrectedText;
		/// <summary>
		/// Limits in internal units: the nominal plus the tolerance, or 0 after a parse error on
		/// that side.
		/// </summary>
		private double _UpperLimit;
		private double _LowerLimit;
		/// <summary>
		/// Static, so every instance shares it; set it before constructing.
		/// </summary>
		private static bool _ToleranceShowPlus = true;
		private static bool _ToleranceFormatZeroValue = false;
		/// <summary>
		/// Tolerances in internal units, i.e. the parsed display value divided by _ValueFactor.
		/// </summary>
		private double _RawUpperTol = 0;
		private double _RawLowerTol = 0;
		private string _Class = "";
		private string _TolError = "";
		#endregion //Members

		#region Properties
		/// <summary>
		/// Static settings read by the formatting properties and tolerance readers; they affect
		/// every instance. ProcessUnitTolerances and ProcessLimitTolerances default to false, so
		/// those tolerance kinds are reported as errors unless enabled.
		/// </summary>
		public static int ToleranceDecimals { get; set; }
		public static bool ToleranceShowPlus
		{
			get { return _ToleranceShowPlus; }
			set { _ToleranceShowPlus = value; }
		}
		public static bool ToleranceFormatZeroValue
		{
			get { return _ToleranceFormatZeroValue; }
			set { _ToleranceFormatZeroValue = value; }
		}
		public static int LimitDecimals { get; set; }
		public static bool ProcessUnitTolerances { get; set; }
		public static bool ProcessLimitTolerances { get; set; }
		/// <summary>
		/// Path of the class-fit table used by GetPrimaryClass; if no file exists there, class
		/// lookups fail with "Class file not found".
		/// </summary>
		public static String SEClassesFile { get; set; }
		#endregion //Properties

		#region Kontruktoren
		/// <summary>
		/// Chooses whether hole/shaft display types read the hole class string or the shaft class
		/// string in GetLinearClass.
		/// </summary>
		public enum ToleranceClassReadMode
		{
			ReadTolOrHole = 0,
			ReadShaft = 1
		}

		/// <summary>
		/// Reads units, then tolerances if the display type carries one. Any exception from the
		/// tolerance readers is caught and reported as "Tolerance parse failed" with both error
		/// flags set. A null dimension leaves every field at its default.
		/// </summary>
		public SEDimToleranceInfo(Dimension SEDim, 
							 bool DoGetDisplayValue,
							 ToleranceClassReadMode ClassReadMode):base(SEDim, DoGetDisplayValue)
		{
			if (SEDim != null)
			{
				ReadUnitInfos(SEDim);
				bool CanUseDisplayValue = false;
				if (DimDisplTypeWithTolerance(SEDim, out CanUseDisplayValue))
				{
					try
					{
						GetTolerances(SEDim, ClassReadMode);
					}
					catch
					{
						_TolError = "Tolerance parse failed";
						_UTolErrorFound = true;
						_LTolErrorFound = true;
					}
				}
			}
		}

		/// <summary>
		/// Same as the three-argument constructor with ReadTolOrHole.
		/// </summary>
		public SEDimToleranceInfo(Dimension SEDim, bool DoGetDisplayValue)
			: base(SEDim, DoGetDisplayValue)
		{
			if (SEDim != null)
			{
				ReadUnitInfos(SEDim);
				bool CanUseDisplayValue = false;
				if (DimDisplTypeWithTolerance(SEDim, out CanUseDisplayValue))
				{
					try
					{
						GetTolerances(SEDim, ToleranceClassReadMode.ReadTolOrHole);
					}
					catch
					{
						_TolError = "Tolerance parse failed";
						_UTolErrorFound = true;
						_LTolErrorFound = true;
					}
				}
			}
		}

		#endregion //Konstruktoren

		#region Properties/Methods

		/// <summary>
		/// Nominal in display units, e.g. raw 0.025 with factor 1000 gives 25.
		/// </summary>
		public double Value
		{
			get { return _RawValue * _ValueFactor; }
		}

		/// <summary>
		/// Rounds the nominal in display units and returns the result in internal units.
		/// </summary>
		public double RoundedInternalValue(int decimals)
		{
			return ToRoundedInternalValue(_RawValue, decimals);
		}

		public String DimValueString
		{
			get
			{
				return FormatValue(_RawValue * _ValueFactor, ValueDecimals, ShowTrailingZeros);
			}
		}

		public int DimUnits
		{
			get { return _DimUnits; }
		}

		public String UnitName
		{
			get { return _UnitName; }
		}

		public double InternalValue
		{
			get { return _RawValue; }
		}

		public int LinearUnitType
		{
			get { return (int)_PLinUnitType; }
		}

		public int AngularUnitType
		{
			get { return (int)_PAngUnitType; }
		}

		public bool HasClass
		{
			get { return _HasClass; }
		}

		public bool HasUserDefinedClass
		{
			get { return _HasUserDefinedClass; }
		}

		public bool HasHoleShaftClass
		{
			get { return _HasHoleShaftClass; }
		}

		public bool HasTolerance
		{
			get { return _HasTolerance; }
		}

		public String Class
		{
			get { return _Class; }
		}

		public bool TolError
		{
			get { return _UTolErrorFound || _LTolErrorFound; }
		}

		public String TolErrorMessage
		{
			get { return _TolError; }
		}

		public double UpperTol
		{
			get { return _RawUpperTol * _ValueFactor; }
		}

		public double LowerTol
		{
			get { return _RawLowerTol * _ValueFactor; }
		}

		/// <summary>
		/// Unlike UpperTol, this returns internal units without the display factor.
		/// </summary>
		public double UpperLimit
		{
			get { return _UpperLimit; }
		}

		public double LowerLimit
		{
			get { return _LowerLimit; }
		}

		public String UpperTolString
		{
			get
			{
				// On error this returns the unparsed text. A zero value gives " 0" unless
				// ToleranceFormatZeroValue asks for formatted decimals, and a positive value gets
				// "+" when ToleranceShowPlus is set. E.g. raw 0.0001 with factor 1000 gives "+"
				// followed by the formatted 0.1.
				if (_UTolErrorFound)
					return _UpperTolText;
				else if (_RawUpperTol == 0)
					if (ToleranceFormatZeroValue)
						return " " + FormatValue(_RawUpperTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
					else
						return " 0";
				else if (ToleranceShowPlus && _RawUpperTol > 0)
					return "+" + FormatValue(_RawUpperTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
				else
					return FormatValue(_RawUpperTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
			}
		}

		public String LowerTolString
		{
			get
			{
				// Same rules as UpperTolString, so a positive lower tolerance also gets "+".
				if (_LTolErrorFound)
					return _LowerTolText;
				else if (_RawLowerTol == 0)
					if (ToleranceFormatZeroValue)
						return " " + FormatValue(_RawLowerTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
					else
						return " 0";
				else if (ToleranceShowPlus && _RawLowerTol > 0)
					return "+" + FormatValue(_RawLowerTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
				else
					return FormatValue(_RawLowerTol * _ValueFactor, ToleranceDecimals, ShowTrailingZeros);
			}
		}

		public String UpperLimitString
		{
			get
			{
				// "?" replaces the limit when that side failed, because the stored limit is then
				// 0.
				if (_UTolErrorFound)
					return "?";
				else
					return FormatValue(_UpperLimit * _ValueFactor, LimitDecimals, ShowTrailingZeros);
			}
		}

		public String LowerLimitString
		{
			get
			{
				if (_LTolErrorFound)
					return "?";
				else
					return FormatValue(_LowerLimit * _ValueFactor, LimitDecimals, ShowTrailingZeros);
			}
		}

		/// <summary>
		/// Appends a space and the unit name read from the dimension style when ShowUnit is set.
		/// </summary>
		public String FormatValueEx(double Value, bool ShowUnit, int DecimalPlaces, bool ShowZeros)
		{
			if (ShowUnit)
				return FormatValue(Value, DecimalPlaces, ShowZeros) + " " + UnitName;
			else
				return FormatValue(Value, DecimalPlaces, ShowZeros);
		}

		/// <summary>
		/// Inverse of ToUserDisplayValue; e.g. 25 with factor 1000 gives 0.025.
		/// </summary>
		public double ToInternalValue(double DisplayValue)
		{
			return DisplayValue / _ValueFactor;
		}

		public double ToRoundedInternalValue(double InternalUnitsValue, int decimals)
		{
			// Rounds in display units and converts back, e.g. 0.0254567 with factor 1000 and 2
			// decimals gives 25.4567, then 25.46, then 0.02546.
			return System.Math.Round(InternalUnitsValue * _ValueFactor, decimals) / _ValueFactor;
		}

		public double ToUserDisplayValue(double InternalValue)
		{
			return InternalValue * _ValueFactor;
		}
		#endregion // Properties

		#region Hilfs-Methoden
		/// <summary>
		/// _RawValue is read outside the try, so it is set even if the style fails. Inside, any
		/// exception from style access is swallowed and leaves the factor at 0 and the unit name
		/// unset.
		/// </summary>
		private void ReadUnitInfos(Dimension SEDim)
		{
			if (this.IsAngular)
				_DimUnits = 2;
			else
				_DimUnits = 1;
			_RawValue = SEDim.Value;
			try
			{
				Debug.Print(SEDim.Style.Name);
				_PLinUnitType = SEDim.Style.PrimaryUnits;
				_PLinTolUnitType = SEDim.Style.PrimaryLinearToleranceUnits;
				_PAngUnitType = SEDim.Style.AngularUnits;
				_PAngTolUnitType = SEDim.Style.AngularToleranceUnits;
				// Umrechnungsfaktor ermitteln
				if (DimUnits == 1)
					_ValueFactor = GetLengthFactor(_PLinUnitType, out _UnitName);
				else if (DimUnits == 2)
					_ValueFactor = GetAngularFactor(_PAngUnitType, out _UnitName);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Maps the style's linear unit to a display unit name and a factor from the internal
		/// value; unlisted units fall back to mm and 1000.
		/// </summary>
		private double GetLengthFactor(DimLinearUnitConstants LinUnits, out String UnitName)
		{

			UnitName = "";
			switch (LinUnits)
			{
				case DimLinearUnitConstants.igDimLinHundredthsMil:
					UnitName = "mm";
					return 1000;
				case DimLinearUnitConstants.igDimLinInch:
					UnitName = "in";
					return 1 / 0.0254;
				case DimLinearUnitConstants.igDimLinMil:
					UnitName = "cm";
					return 100;
				case DimLinearUnitConstants.igDimLinMm:
					UnitName = "mm";
					return 1000;
				case DimLinearUnitConstants.igDimLinMmFractionalInch:
					UnitName = "ft";
					return 3.2808399;
				case DimLinearUnitConstants.igDimLinUserDefined:
					UnitName = "ft";
					return 3.2808399;
				default:
					UnitName = "mm";
					return 1000;
			}
		}

		/// <summary>
		/// Degrees use 180/π ≈ 57.2958, so π/2 shows as 90. Only radians keep factor 1, and
		/// unlisted units fall back to degrees.
		/// </summary>
		private double GetAngularFactor(DimAngularUnitConstants AngUnits, out String UnitName)
		{
			switch (AngUnits)
			{
				case DimAngularUnitConstants.igDimAngDegreesMinutesSeconds:
					UnitName = "°";
					return 1 / (Math.PI / 180);
				case DimAngularUnitConstants.igDimAngRadians:
					UnitName = "rad";
					return 1;
				case DimAngularUnitConstants.igDimAngUserDefined:
					UnitName = "°";
					return 1 / (Math.PI / 180);
				default:
					UnitName = "°";
					return 1 / (Math.PI / 180);
			}
		}
		/// <summary>
		/// Nominal, basic, reference, blank and hole callout types carry no tolerance, while limits
		/// and every other type do. CanUseDisplayValue is false for limits and for the types
		/// without a tolerance. A radius or linear dimension whose value is 0 is also excluded.
		/// </summary>
		private bool DimDisplTypeWithTolerance(Dimension SEDim, out bool CanUseDisplayValue)
		{
			bool result = false;
			switch (SEDim.DisplayType)
			{
				case DimDispTypeConstants.igNominal:
				case DimDispTypeConstants.igBasic:
				case DimDispTypeConstants.igReference:
				case DimDispTypeConstants.igBlank:
				case DimDispTypeConstants.igHoleCallout:
					CanUseDisplayValue = false;
					result = false;
					break;
				case DimDispTypeConstants.igLimits:
					CanUseDisplayValue = false;
					result = true;
					break;
				default:
					CanUseDisplayValue = true;
					result = true;
					break;
			}
			if (result)
			{
				if (SEDim.DimensionType == DimTypeConstants.igRadius)
				{
					result = SEDim.Value != 0;
				}
				else if (SEDim.DimensionType == DimTypeConstants.igLinear)
				{
					result = SEDim.Value != 0;
				}
			}
			return result;
		}

		/// <summary>
		/// Resets the error state, derives the class and tolerance flags from the display type, and
		/// dispatches on whether the dimension is angular or linear.
		/// </summary>
		private void GetTolerances(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
		{
			_Class = "";
			_HasHoleShaftClass = false;
			_UTolErrorFound = false;
			_LTolErrorFound = false;
			_TolError = "";
			// A dimension has a class if it uses standard limits and fits, or if it has the
			// class-fit display type without them.
			_HasClass = SEDim.UseStandardLimitAndFitTolerance;
			_HasClass = _HasClass || (!SEDim.UseStandardLimitAndFitTolerance && SEDim.DisplayType == DDTClassfit); 
			_HasHoleShaftClass = SEDim.DisplayType == DDTHoleShaft
								|| SEDim.DisplayType == DDTHoleShaftAndToleraces
								|| SEDim.DisplayType == DDTHoleShaftTolerancesOnly;
			_HasTolerance = SEDim.DisplayType == DDTLimits 
							|| SEDim.DisplayType == DDTTolerance 
							|| SEDim.DisplayType == DDTUnitTolerance;
			_HasUserDefinedClass = !SEDim.UseStandardLimitAndFitTolerance 
								&& SEDim.DisplayType == DDTClassAndTolerance;
			// Limits start at the nominal, so they hold a value even when no tolerance is parsed.
			_UpperLimit = _RawValue;
			_LowerLimit = _RawValue;

			if (this.IsAngular)
			{
				if (_HasUserDefinedClass)
					GetAngularClass(SEDim, ClassReadMode);
				else if (_HasTolerance)
					GetAngularTolerance(SEDim);
			}
			else
			{
				// A class takes precedence; a user-defined class with tolerance is read as a plain
				// tolerance.
				if (_HasClass)
					GetLinearClass(SEDim, ClassReadMode);
				else if (_HasTolerance || _HasUserDefinedClass)
					GetLinearTolerance(SEDim);
			}
			// Runs after the readers, so the tolerance symbol replaces any class they set and the
			// dimension counts as having a class.
			if (_HasUserDefinedClass)
			{
				_Class = SEDim.PrimaryToleranceSymbol;
				_HasClass = true;
			}
		}

		/// <summary>
		/// Reads tolerance text only for dimensions without standard fits. Unit tolerances and
		/// limits are read only when their static switch allows it; otherwise "E" texts and a
		/// message mark both sides as errors.
		/// </summary>
		private void GetLinearTolerance(Dimension SEDim)
		{
			if (!SEDim.UseStandardLimitAndFitTolerance)
			{
				switch (SEDim.DisplayType)
				{
					case DDTTolerance:
					case DDTClassAndTolerance:
						GetPrimaryTolerances(SEDim);
						// Plain tolerances get explicit signs, e.g. "0.1"/"0.05" becomes
						// "0.1"/"-0.05".
						CorrectSigns(ref _UpperCorrectedText, ref _LowerCorrectedText);
						break;
					case DDTUnitTolerance:
						if (ProcessUnitTolerances)
						{
							GetPrimaryTolerances(SEDim);
							// An empty side of a unit tolerance counts as 0 before the unit suffix
							// is stripped.
							ChangeEmptyToZero(ref _UpperCorrectedText, ref _LowerCorrectedText);
							RemoveTrailingUnits(true, ref _UpperCorrectedText, ref _LowerCorrectedText);
						}
						else
						{
							_TolError = "Unit Tolerances not allowed";
							_UpperCorrectedText = "E";
							_LowerCorrectedText = "E";
						}
						break;
					case DDTLimits:
						if (ProcessLimitTolerances)
						{
							GetPrimaryTolerances(SEDim);
							RemoveTrailingUnits(false, ref _UpperCorrectedText, ref _LowerCorrectedText);
						}
						else
						{
							_TolError = "Limits not allowed";
							_UpperCorrectedText = "E";
							_LowerCorrectedText = "E";
						}
						break;
				}
			}
			// An empty message means no reader failed, so the corrected texts are parsed.
			if (_TolError == String.Empty)
				ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
			else
			{
				_UTolErrorFound = true;
				_LTolErrorFound = true;
			}
			Debug.Print("Toleranz:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
		}

		/// <summary>
		/// Standard fits look up the tolerance symbol in the class file. Hole/shaft display types
		/// then replace it with the hole or shaft class string, chosen by ClassReadMode, and look
		/// it up again. Without standard fits only the class-fit display type is handled, and any
		/// other type is flagged "Unhandled".
		/// </summary>
		private void GetLinearClass(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
		{
			if (SEDim.UseStandardLimitAndFitTolerance)
			{
				_Class = SEDim.PrimaryToleranceSymbol;
				GetPrimaryClass(SEDim);
				if (SEDim.DisplayType == DDTHoleShaft
					|| SEDim.DisplayType == DDTHoleShaftAndToleraces
					|| SEDim.DisplayType == DDTHoleShaftTolerancesOnly)
				{
					if (ClassReadMode == ToleranceClassReadMode.ReadTolOrHole)
					{
						_Class = SEDim.HoleClassString;
						GetPrimaryClass(SEDim);
					}
					else if (ClassReadMode == ToleranceClassReadMode.ReadShaft)
					{
						_Class = SEDim.ShaftClassString;
						GetPrimaryClass(SEDim);
					}
				}
			}
			else
			{
				if (SEDim.DisplayType == DDTClassfit)
				{
					_Class = SEDim.PrimaryToleranceSymbol;
					GetPrimaryClass(SEDim);
				}
				else
				{
					_Class = "";
					_TolError = "Unhandled";
					_UTolErrorFound = true;
					_LTolErrorFound = true;
				}
			}
			// Parses only if the lookup did not fail, so the "E" texts from a missing class file
			// are not parsed.
			if (!_UTolErrorFound && !_LTolErrorFound)
				ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
			Debug.Print("Klasse:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
		}

		/// <summary>
		/// Mirrors GetLinearTolerance, but without the class-and-tolerance case and without
		/// ChangeEmptyToZero for unit tolerances.
		/// </summary>
		private void GetAngularTolerance(Dimension SEDim)
		{
			if (!SEDim.UseStandardLimitAndFitTolerance)
			{
				switch (SEDim.DisplayType)
				{
					case DDTTolerance:
						GetPrimaryTolerances(SEDim);
						CorrectSigns(ref _UpperCorrectedText, ref _LowerCorrectedText);
						break;
					case DDTUnitTolerance:
						if (ProcessUnitTolerances)
						{
							GetPrimaryTolerances(SEDim);
							RemoveTrailingUnits(true, ref _UpperCorrectedText, ref _LowerCorrectedText);
						}
						else
						{
							_TolError = "Unit Tolerances not allowed";
							_UpperCorrectedText = "E";
							_LowerCorrectedText = "E";
						}
						break;
					case DDTLimits:
						if (ProcessLimitTolerances)
						{
							GetPrimaryTolerances(SEDim);
							RemoveTrailingUnits(false, ref _UpperCorrectedText, ref _LowerCorrectedText);
						}
						else
						{
							_TolError = "Limits not allowed";
							_UpperCorrectedText = "E";
							_LowerCorrectedText = "E";
						}
						break;
				}
			}
			if (_TolError == String.Empty)
				ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
			else
			{
				_UTolErrorFound = true;
				_LTolErrorFound = true;
			}
			Debug.Print("Toleranz:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
		}

		/// <summary>
		/// Stores the class symbol, but the values come from the dimension's own tolerance texts
		/// via GetLinearTolerance; the class only counts when those texts parse.
		/// </summary>
		private void GetAngularClass(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
		{
			_Class = SEDim.PrimaryToleranceSymbol;
			GetLinearTolerance(SEDim);
			if (!_UTolErrorFound && !_LTolErrorFound)
				_HasClass = true;
		}

		/// <summary>
		/// Copies the primary tolerance texts, with null turned into empty, into both the original
		/// and the working fields.
		/// </summary>
		private void GetPrimaryTolerances(Dimension SEDim)
		{
			if (String.IsNullOrEmpty(SEDim.PrimaryUpperTolerance))
			{
				_UpperTolText = "";
			}
			else
			{
				_UpperTolText = SEDim.PrimaryUpperTolerance;
			}
			_UpperCorrectedText = _UpperTolText;
			if (String.IsNullOrEmpty(SEDim.PrimaryLowerTolerance))
			{
				_LowerTolText = "";
			}
			else
			{
				_LowerTolText = SEDim.PrimaryLowerTolerance;
			}
			_LowerCorrectedText = _LowerTolText;
		}

		/// <summary>
		/// Looks up the upper and lower tolerance for _Class at base.Value in the class file. A
		/// missing or null path puts "E" on both sides with "Class file not found".
		/// </summary>
		private void GetPrimaryClass(Dimension SEDim)
		{
			if (File.Exists(SEClassesFile))
			{
				SEClassFits Fits = new SEClassFits();
				Fits.FitsFileName = SEClassesFile;
				Fits.GetFitTolerance(base.Value, _Class, out _UpperTolText, out _LowerTolText);
			}
			else
			{
				_TolError = "Class file not found";
				_UTolErrorFound = true;
				_LTolErrorFound = true;
				_UpperTolText = "E";
				_LowerTolText = "E";
			}
			_UpperCorrectedText = _UpperTolText;
			_LowerCorrectedText = _LowerTolText;
		}

		/// <summary>
		/// A signed lower text is left alone. Otherwise the lower text gets "-", and an empty upper
		/// text becomes "+", which ParseToleranceString reads as 0. E.g. ""/"0.2" becomes
		/// "+"/"-0.2".
		/// </summary>
		private void CorrectSigns(ref String WorkUpper, ref String WorkLower)
		{
			if (WorkLower.StartsWith("+") || WorkLower.StartsWith("-"))
			{															//	below nominal
			}															//  ok, upper and lower signed
			else
			{															//	below nominal
				if (WorkUpper == String.Empty)
					WorkUpper = "+";									//	-> with leading "+"
				WorkLower = "-" + WorkLower;							//	also "-"
			}
		}

		/// <summary>
		/// Empty text would fail to parse, so unit tolerances treat it as 0.
		/// </summary>
		private void ChangeEmptyToZero(ref String UpperTolText, ref String LowerTolText)
		{
			if (UpperTolText == String.Empty)							//	allow
				UpperTolText = "0";
			if (LowerTolText == String.Empty)							//	allow
				LowerTolText = "0";
		}

		/// <summary>
		/// Strips a trailing " mm" from both texts in either branch, then a trailing degree sign;
		/// e.g. "0.05 mm" becomes "0.05" and "0.5°" becomes "0.5".
		/// </summary>
		private void RemoveTrailingUnits(bool IsUnitTolerance, 
									ref String UpperTolText, ref String LowerTolText)
		{
			if (IsUnitTolerance)
			{
				if (UpperTolText.EndsWith(" mm"))
					UpperTolText = UpperTolText.Substring(0, UpperTolText.Length - 3);
				if (LowerTolText.EndsWith(" mm"))
					LowerTolText = LowerTolText.Substring(0, LowerTolText.Length - 3);
			}
			else
			{
				if (UpperTolText.EndsWith(" mm"))
					UpperTolText = UpperTolText.Substring(0, UpperTolText.Length - 3);
				if (LowerTolText.EndsWith(" mm"))
					LowerTolText = LowerTolText.Substring(0, LowerTolText.Length - 3);
			}
			if (UpperTolText.EndsWith("°"))
				UpperTolText = UpperTolText.Substring(0, UpperTolText.Length - 1);
			if (LowerTolText.EndsWith("°"))
				LowerTolText = LowerTolText.Substring(0, LowerTolText.Length - 1);
		}

		/// <summary>
		/// Parses both display-unit texts and converts them to internal tolerances and limits. Both
		/// sides "E" gives "Undefined Tolerances"; a single "E" fails the number parse, and that
		/// side is flagged.
		/// </summary>
		private void ParseTolerances(String UpperTolText, String LowerTolText)
		{
			_UTolErrorFound = UpperTolText == "E";
			_LTolErrorFound = LowerTolText == "E";
			if (_UTolErrorFound && _LTolErrorFound)
			{
				_TolError = "Undefined Tolerances";
			}
			else
			{
				if (!String.IsNullOrEmpty(UpperTolText))
				{
					// A symmetric "±x" given as identical upper and lower text splits into "+x"
					// and "-x"; the lower text is built from the rewritten upper, whose
					// Substring(1) is again x.
					if (UpperTolText[0] == '±' && UpperTolText == LowerTolText)
					{
						UpperTolText = "+" + UpperTolText.Substring(1);
						LowerTolText = "-" + UpperTolText.Substring(1);
					}
				}

				double UpperTol;
				_UTolErrorFound = ParseToleranceString(UpperTolText, out UpperTol);
				double LowerTol;
				_LTolErrorFound = ParseToleranceString(LowerTolText, out LowerTol);
				if (!_UTolErrorFound)
				{
					// Dividing returns to internal units: "+0.1" with factor 1000 gives 0.0001, so
					// a nominal of 0.025 gets an upper limit of 0.0251.
					_RawUpperTol = (UpperTol / (_ValueFactor));
					_UpperLimit = _RawValue + _RawUpperTol;
				}
				else
				{
					_UpperLimit = 0;
				}
				if (!_LTolErrorFound)
				{
					_RawLowerTol = (LowerTol / (_ValueFactor));
					_LowerLimit = _RawValue + _RawLowerTol;
				}
				else
				{
					_LowerLimit = 0;
				}
				if (_UTolErrorFound || _LTolErrorFound)
				{
					_TolError = "Tolerance parse failed";
					Debug.Print("Parse Error");
				}
			}
		}

		/// <summary>
		/// Sets the flags by the same "E" and parse rules as ParseTolerances.
		/// </summary>
		private void ParseLimits(string UpperTolText, string LowerTolText)
		{
			_UTolErrorFound = UpperTolText == "E";
			_LTolErrorFound = LowerTolText == "E";
			if (_UTolErrorFound && _LTolErrorFound)
			{
				_TolError = "Undefined Tolerances";
			}
			else
			{
				double UpperTol;
				_UTolErrorFound = ParseToleranceString(UpperTolText, out UpperTol);
				double LowerTol;
				_LTolErrorFound = ParseToleranceString(LowerTolText, out LowerTol);
				if (!_UTolErrorFound && !_LTolErrorFound)
				{
					// An upper value above half the nominal is read as an absolute limit, and both
					// values become offsets from base.Value, rounded to 5 decimals; e.g. 25.1 and
					// 24.9 with nominal 25 give 0.1 and -0.1.
					if (UpperTol > base.Value / 2)
					{
						UpperTol = Math.Round(Math.Abs(UpperTol) - base.Value, 5);
						LowerTol = Math.Round(Math.Abs(LowerTol) - base.Value, 5);
					}
				}
				else
				{
					_TolError = "Tolerance parse failed";
					Debug.Print("Parse Error");
				}
			}

		}
		/// <summary>
		/// Returns true on failure. A lone "+" or "-" is 0, and commas become dots, so "0,05" reads
		/// as 0.05. Parsing then uses en-US with NumberStyles.Number, which accepts a leading sign.
		/// Empty text fails, and null throws at Contains, which the constructor's catch reports.
		/// </summary>
		private bool ParseToleranceString(String Tol, out double Value)
		{
			CultureInfo Culture = new CultureInfo("en-US");
			String s = "";
			Double result;
			bool ParseErrorFound = false;
			if (Tol == "-" || Tol == "+")
				Value = 0;
			else
			{
				s = Tol;
				if (s.Contains(","))
				{
					s = s.Replace(",", ".");
				}

				if (double.TryParse(s, NumberStyles.Number, Culture, out result))
					Value = result;
				else
				{
					Value = 0;
					ParseErrorFound = true;
				}
			}
			return ParseErrorFound;
		}

		#endregion // Hilfsmethoden

	}
}
