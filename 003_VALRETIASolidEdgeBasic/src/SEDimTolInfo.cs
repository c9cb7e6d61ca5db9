using System;
using System.Linq;
using SolidEdgeFrameworkSupport_VALRETIA;
using System.Globalization;
using System.IO;
using System.Diagnostics;
using LumenWorks.Framework.IO.Csv;

namespace VALRETIA.SolidEdge.Basic
{
    /// <summary>
    /// represents the values and meta-values e SE-Dimensions tolerance and tolerance type
    /// </summary>
    public class SEDimTolInfo : SEDimInfo
    {
        /// <summary>
        /// number of decimals for unit tolerance values
        /// usually set inside the scripts
        /// </summary>
        public static int ToleranceDecimals { get; set; }
        private static bool _ToleranceShowPlus = true;
        /// <summary>
        /// defines if a plus sign is shown for unit tolerance values (values greater than 0 only)
        /// usually set inside the scripts
        /// </summary>
        public static bool ToleranceShowPlus
        {
            get
            {
                return _ToleranceShowPlus;
            }
            set
            {
                _ToleranceShowPlus = value;
            }
        }
        private static bool _ToleranceFormatZeroValue = false;
        /// <summary>
        /// defines if a leading blanc is added for unit tolerance values
        /// usually set inside the scripts
        /// </summary>
        public static bool ToleranceFormatZeroValue
        {
            get
            {
                return _ToleranceFormatZeroValue;
            }
            set
            {
                _ToleranceFormatZeroValue = value;
            }
        }

        /// <summary>
        /// number of decimals for limit values
        /// usually set inside the scripts
        /// </summary>
        public static int LimitDecimals { get; set; }
        /// <summary>
        /// enables the support for unit tolerances (otherwise a special errortext is set)
        /// including locales
        /// usually set inside the scripts
        /// </summary>
        public static bool ProcessUnitTolerances { get; set; }
        /// <summary>
        /// enables the support for limits (otherwise a special errortext is set)
        /// including locales
        /// usually set inside the scripts
        /// </summary>
        public static bool ProcessLimitTolerances { get; set; }

        /// <summary>
        /// filepath to the SE classes tolerance file
        /// usually set inside the scripts
        /// </summary>
        public static string SEClassesFile { get; set; }

        /// <summary>
        /// Enum gives a hint how to handle the class 
        /// if you use a (probably) fitting dimension of a part or sheetmetal asssembly 
        /// and its not clear if the hole or shaft symbol is used
        /// </summary>
        public enum ToleranceClassReadMode
        {
            /// <summary>
            /// Can be used if the corresponding dimension is known to be a hole, but may be a shaft symbol or it is not known  
            /// </summary>
            ReadTolOrHole,
            /// <summary>
            /// Can be used if the corresponding dimension is known to be a shaft
            /// </summary>
            ReadShaft
        }

        private bool _UTolErrorFound = false;
        private bool _LTolErrorFound = false;

        private string _Class = "";
        private string _TolError = "";
        private bool _HasClass;
        private bool _HasUserDefinedClass;
        private bool _HasHoleShaftClass;
        private bool _HasTolerance;

        private string _UpperTolText;
        private string _LowerTolText;
        private string _UpperCorrectedText;
        private string _LowerCorrectedText;
        private double _UpperTol;
        private double _LowerTol;
        private double _UpperLimit;
        private double _LowerLimit;

        /// <summary>
        /// constructor; it gets all tolerance info of a SE-Dimension
        /// </summary>
        /// <param name="SEDim">the SE-Dimension</param>
        /// <param name="ClassReadMode">can give a hint how to handle a class symbol</param>
        public SEDimTolInfo(Dimension SEDim, bool DoGetDisplayValue, ToleranceClassReadMode ClassReadMode) : base(SEDim, DoGetDisplayValue)
        {
            if (SEDim != null)
            {
                bool useDisplayValue;
                if (DimDisplTypeWithTolerance(SEDim, out useDisplayValue))
                {
                    try
                    {
                        GetTolerances(SEDim, ClassReadMode);
                    }
                    catch
                    {
                        _TolError = "Tolerance parse failed";
                        _UTolErrorFound = true; _LTolErrorFound = true;
                    }
                }
            }
        }
        /// <summary>
        /// overload of the constructor, no class read mode is passed, so no class symbol will be found
        /// </summary>
        /// <param name="SEDim"></param>
        public SEDimTolInfo(Dimension SEDim, bool DoGetDisplayValue) : base(SEDim, DoGetDisplayValue)
        {
            if (SEDim != null)
            {
                bool useDisplayValue;
                if (DimDisplTypeWithTolerance(SEDim, out useDisplayValue))
                {
                    try
                    {
                        GetTolerances(SEDim, ToleranceClassReadMode.ReadTolOrHole);
                    }
                    catch
                    {
                        _TolError = "Tolerance parse failed";
                        _UTolErrorFound = true; _LTolErrorFound = true;
                    }
                }
            }
        }

        #region SEDimension Display Types
        private const DimDispTypeConstants DDTNominal = DimDispTypeConstants.seDimDispTypeNominalOrMax;
        private const DimDispTypeConstants DDTBasic = DimDispTypeConstants.seDimDispTypeBasic;
        private const DimDispTypeConstants DDTReference = DimDispTypeConstants.seDimDispTypeReference;
        private const DimDispTypeConstants DDTBlank = DimDispTypeConstants.seDimDispTypeBlank;
        private const DimDispTypeConstants DDTTolerance = DimDispTypeConstants.seDimDispTypePlusOrMinusTol;
        private const DimDispTypeConstants DDTLimits = DimDispTypeConstants.seDimDispTypeUpperAndLowerLimits;
        private const DimDispTypeConstants DDTUnitTolerance = DimDispTypeConstants.seDimDispTypeDualUnitTolerances;
        private const DimDispTypeConstants DDTClassfit = DimDispTypeConstants.seDimDispTypeClassFit;
        private const DimDispTypeConstants DDTClassAndTolerance = DimDispTypeConstants.seDimDispTypeClassFitAndPlusOrMinusTol;
        private const DimDispTypeConstants DDTClassAndLimits = DimDispTypeConstants.seDimDispTypeClassFitAndUpperAndLowerLimits;
        private const DimDispTypeConstants DDTHoleShaft = DimDispTypeConstants.seDimDispTypeHoleShaft;
        private const DimDispTypeConstants DDTHoleShaftAndToleraces = DimDispTypeConstants.seDimDispTypeHoleShaftAndTolerances;
        private const DimDispTypeConstants DDTHoleShaftTolerancesOnly = DimDispTypeConstants.seDimDispTypeHoleShaftTolerancesOnly;
        private const DimDispTypeConstants DDTHoleCallout = DimDispTypeConstants.seDimDispTypeHoleCallout;
        #endregion

        #region Properties
        /// <summary>
        /// true, if the dimension has any class symbol (tol, limitfit, holeshaft)
        /// </summary>
        public bool HasClass
        {
            get { return _HasClass; }
        }
        /// <summary>
        /// true, if the dimension has any user defined class symbol
        /// </summary>
        public bool HasUserDefinedClass
        {
            get { return _HasUserDefinedClass; }
        }
        /// <summary>
        /// true, if the dimension has any hole and shaft class symbol
        /// </summary>
        public bool HasHoleShaftClass
        {
            get { return _HasHoleShaftClass; }
        }
        /// <summary>
        /// true, if the dimension has any "ordinary" tolerance
        /// </summary>
        public bool HasTolerance
        {
            get { return _HasTolerance; }
        }
        /// <summary>
        /// the parsed class symbol
        /// </summary>
        public string Class 
        { 
            get { return _Class; } 
        }
        /// <summary>
        /// true, if a parse error was found for upper or lower tolerance
        /// </summary>
        public bool TolError 
        { 
            get { return _UTolErrorFound || _LTolErrorFound; } 
        }
        /// <summary>
        /// holds a error message or empty if no error was found
        /// </summary>
        public string TolErrorMessage { 
            get { return _TolError; } 
        }
        /// <summary>
        /// upper tolerance value
        /// </summary>
        public double UpperTol 
        { 
            get { return _UpperTol; } 
        }
        /// <summary>
        /// lower tolerance value
        /// </summary>
        public double LowerTol 
        { 
            get { return _LowerTol; } 
        }
        /// <summary>
        /// upper limit value
        /// </summary>
        public double UpperLimit 
        { 
            get { return _UpperLimit; } 
        }
        /// <summary>
        /// lower limit value
        /// </summary>
        public double LowerLimit 
        { 
            get { return _LowerLimit; } 
        }
        /// <summary>
        /// formatted upper tolerance or error string
        /// </summary>
        public string UpperTolString 
        { 
            get 
            {
                if (_UTolErrorFound)
                    return _UpperTolText;
                else
                {
                    if(_UpperTol == 0)
                    {
                        if (ToleranceFormatZeroValue)
                            return " " + FormatValue(_UpperTol, ToleranceDecimals, ShowTrailingZeros);
                        else
                            return " 0";
                    }
                    else if(ToleranceShowPlus && _UpperTol > 0)
					    return "+" + FormatValue(_UpperTol, ToleranceDecimals, ShowTrailingZeros);
                    else
					    return FormatValue(_UpperTol, ToleranceDecimals, ShowTrailingZeros);
                }
            }
        }
        /// <summary>
        /// formatted lower tolerance or error string
        /// </summary>
        public string LowerTolString 
        { 
            get 
            {
                if (_LTolErrorFound)
                    return _LowerTolText;
                else if(_LowerTol == 0)
                {
                    if (ToleranceFormatZeroValue)
                        return " " + FormatValue(_LowerTol, ToleranceDecimals, ShowTrailingZeros);
                    else
                        return " 0";
                }
                else if(ToleranceShowPlus && _LowerTol > 0)
					return "+" + FormatValue(_LowerTol, ToleranceDecimals, ShowTrailingZeros);
				else
                    return FormatValue(_LowerTol, ToleranceDecimals, ShowTrailingZeros);
            }
        }
        /// <summary>
        /// formatted upper limit or error symbol (?) string
        /// </summary>
        public string UpperLimitString 
        { 
            get 
            {
                if (_UTolErrorFound)
                    return "?";
                else
                    return FormatValue(_UpperLimit, LimitDecimals, ShowTrailingZeros);
            }
        }
        /// <summary>
        /// formatted lower limit or error symbol (?) string
        /// </summary>
        public string LowerLimitString 
        { 
            get 
            {
                if (_LTolErrorFound)
                    return "?";
                else
                    return FormatValue(_LowerLimit, LimitDecimals, ShowTrailingZeros);
            }
        }
        #endregion
        private bool DimDisplTypeWithTolerance(Dimension SEDim, out bool CanUseDisplayValue)
        {
            bool result = false;
            switch(SEDim.DisplayType)
            {
                case DDTNominal:
                case DDTBasic:
                case DDTReference:
                case DDTBlank:
                case DDTHoleCallout:
                    CanUseDisplayValue = false;
                    result = false;
                    break;
                case DDTLimits:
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
                if (SEDim.DimensionType == DimTypeConstants.seDimRadius)
                {
                    result = SEDim.Value != 0.0;
                }
                else if (SEDim.DimensionType == DimTypeConstants.seDimAngular)
                {
                    result = SEDim.Value != 0.0;
                }
            }
            return result;
        }
        private void GetTolerances(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
        {
            _Class = ""; _UpperTol = 0.0; _LowerTol = 0.0;
            
            _HasHoleShaftClass = false;
            _UTolErrorFound = false;
            _LTolErrorFound = false;
            _TolError = "";
            _HasClass = SEDim.UseStandardLimitAndFitTolerance &&
                        ( SEDim.DisplayType == DDTClassfit || SEDim.DisplayType == DDTClassAndTolerance || SEDim.DisplayType == DDTClassAndLimits
                        || SEDim.DisplayType == DDTHoleShaft || SEDim.DisplayType == DDTHoleShaftAndToleraces || SEDim.DisplayType == DDTHoleShaftTolerancesOnly );
            _HasClass = _HasClass ||
                        (!SEDim.UseStandardLimitAndFitTolerance && SEDim.DisplayType == DDTClassfit); // userdefined class cannot be "parsed"
            _HasHoleShaftClass = (SEDim.DisplayType == DDTHoleShaft)
                || (SEDim.DisplayType == DDTHoleShaftAndToleraces)
                || (SEDim.DisplayType == DDTHoleShaftTolerancesOnly);
            _HasTolerance = ( SEDim.DisplayType == DDTLimits || SEDim.DisplayType == DDTTolerance )
                || (SEDim.DisplayType == DDTUnitTolerance);
            _HasUserDefinedClass = (!SEDim.UseStandardLimitAndFitTolerance) && (SEDim.DisplayType == DDTClassAndTolerance);
            if(IsAngular)
            {
                if (_HasUserDefinedClass)
                    GetAngularClass(SEDim, ClassReadMode);
                else if (_HasTolerance)
                    GetAngularTolerance(SEDim);
            }
            else
            {
                if (_HasClass)
                    GetLinearClass(SEDim, ClassReadMode);
                else if (_HasTolerance || _HasUserDefinedClass)
                    GetLinearTolerance(SEDim);
            }
            if (_HasUserDefinedClass)
            {
                _Class = SEDim.PrimaryToleranceSymbol;
                _HasClass = true;
            }
        }
        private void GetLinearTolerance(Dimension SEDim)
        {
            if (SEDim.UseStandardLimitAndFitTolerance == false)
            {
                // userdefined values
                switch (SEDim.DisplayType)
                {
                    case DimDispTypeConstants.seDimDispTypePlusOrMinusTol:
                    case DimDispTypeConstants.seDimDispTypeClassFitAndPlusOrMinusTol:
                        GetPrimaryTolerances(SEDim);
                        CorrectSigns(ref _UpperCorrectedText, ref _LowerCorrectedText);
                        break;
                    case DimDispTypeConstants.seDimDispTypeDualUnitTolerances:
                        if (ProcessUnitTolerances)
                        {
                            GetPrimaryTolerances(SEDim);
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
                    case DimDispTypeConstants.seDimDispTypeUpperAndLowerLimits:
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
            if (_TolError == string.Empty)
                ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
            else
            {
                _UTolErrorFound = true; _LTolErrorFound = true;
            }
#if DEBUG
            Debug.Print("Toleranz:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
#endif
        }
        private void GetLinearClass(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
        {
            if (SEDim.UseStandardLimitAndFitTolerance)
            {
                if (SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeClassFitAndUpperAndLowerLimits || SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeClassFitAndPlusOrMinusTol || SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeClassFit)
                {
                    _Class = SEDim.PrimaryToleranceSymbol;
                    GetPrimaryClass(SEDim);
                }
                else if (SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeHoleShaft || SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeHoleShaftAndTolerances || SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeHoleShaftTolerancesOnly)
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
                if (SEDim.DisplayType == DimDispTypeConstants.seDimDispTypeClassFit)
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
            if (!_UTolErrorFound && !_LTolErrorFound)
                ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
#if DEBUG
            Debug.Print("Klasse:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
#endif
        }
        private void GetAngularTolerance(Dimension SEDim)
        {
            if (SEDim.UseStandardLimitAndFitTolerance == false)
            {
                // userdefined values
                switch (SEDim.DisplayType)
                {
                    case DimDispTypeConstants.seDimDispTypePlusOrMinusTol:
                        GetPrimaryTolerances(SEDim);
                        CorrectSigns(ref _UpperCorrectedText, ref _LowerCorrectedText);
                        break;
                    case DimDispTypeConstants.seDimDispTypeDualUnitTolerances:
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
                    case DimDispTypeConstants.seDimDispTypeUpperAndLowerLimits:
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
            if (_TolError == string.Empty)
                ParseTolerances(_UpperCorrectedText, _LowerCorrectedText);
            else
            {
                _UTolErrorFound = true; _LTolErrorFound = true;
            }
#if DEBUG
            Debug.Print("Toleranz:  " + _UpperCorrectedText + " / " + _LowerCorrectedText);
#endif
        }
        private void GetAngularClass(Dimension SEDim, ToleranceClassReadMode ClassReadMode)
        {
            _Class = SEDim.PrimaryToleranceSymbol;
            GetLinearTolerance(SEDim);
            if (!_UTolErrorFound && !_LTolErrorFound)
                _HasClass = true;
        }
        private void GetPrimaryTolerances(Dimension SEDim)
        {
            if (string.IsNullOrEmpty(SEDim.PrimaryUpperTolerance))
            {
                _UpperTolText = "";
            }
            else
            {
                _UpperTolText = SEDim.PrimaryUpperTolerance;
            }
            _UpperCorrectedText = _UpperTolText;

            if (string.IsNullOrEmpty(SEDim.PrimaryLowerTolerance))
            {
                _LowerTolText = "";
            }
            else
            {
                _LowerTolText = SEDim.PrimaryLowerTolerance;
            }
            _LowerCorrectedText = _LowerTolText;
        }
        private void GetPrimaryClass(Dimension SEDim)
        {
            SEClassFits fits = null;
            if (File.Exists(SEClassesFile))
            {
                fits = new SEClassFits();
                fits.FitsFileName = SEClassesFile;
                fits.GetFitTolerance(Value, _Class, out _UpperTolText, out _LowerTolText);
                fits = null;
            }
            else
            {
                _TolError = "Class file not found";
                _UTolErrorFound = true; _LTolErrorFound = true;
                _UpperTolText = "E";
                _LowerTolText = "E";
            }
            _UpperCorrectedText = _UpperTolText; _LowerCorrectedText = _LowerTolText;
        }
        private void CorrectSigns(ref string WorkUpper, ref string WorkLower)
        {
            if (WorkLower.StartsWith("+") || WorkLower.StartsWith("-"))
            {
            }
            else
            {
                if (WorkUpper == string.Empty)
                    WorkUpper = "+";
                WorkLower = "-" + WorkLower;
            }
        }
        private void ChangeEmptyToZero(ref string UpperTolText, ref string LowerTolText)
        {
            if (UpperTolText == string.Empty)
                UpperTolText = "0";
            if (LowerTolText == string.Empty)
                LowerTolText = "0";
        }
        private void RemoveTrailingUnits(bool IsUnitTolerance, ref string UpperTolText, ref string LowerTolText)
        {
            if(IsUnitTolerance)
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
        private void ParseTolerances(string UpperTolText, string LowerTolText)
        {
            _UTolErrorFound = UpperTolText == "E";
            _LTolErrorFound = LowerTolText == "E";
            if (_UTolErrorFound && _LTolErrorFound)
            {
                _TolError = "Undefined Tolerances";
            }
            else
            {
                if (!string.IsNullOrEmpty(UpperTolText))
                {
                    if (UpperTolText[0] == 177 && UpperTolText == LowerTolText)     // SE Misinterpretation ±0.256
                    {
                        UpperTolText = "+" + UpperTolText.Substring(1);
                        LowerTolText = "-" + UpperTolText.Substring(1);
                    }
                }
                _UTolErrorFound = ParseToleranceString(UpperTolText, out _UpperTol);
                _LTolErrorFound = ParseToleranceString(LowerTolText, out _LowerTol);
                if (!_UTolErrorFound)
                {
                    _UpperLimit = Value + _UpperTol;
                }
                else
                {
                    _UpperLimit = 0;
                }
                if (!_LTolErrorFound)
                {
                    _LowerLimit = Value + _LowerTol;
                }
                else
                {
                    _LowerLimit = 0;
                }
                if(_UTolErrorFound || _LTolErrorFound)
                {
                    _TolError = "Tolerance parse failed";
#if DEBUG
                    Debug.Print("Parse Error");
#endif
                }
            }
        }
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
                _UTolErrorFound = ParseToleranceString(UpperTolText, out _UpperTol);
                _LTolErrorFound = ParseToleranceString(LowerTolText, out _LowerTol);
                if (!_UTolErrorFound && !_LTolErrorFound)
                {
                    if (_UpperTol > Value / 2)
                    {
                        _UpperTol = Math.Round(Math.Abs(_UpperTol) - Value, 5);
                        _LowerTol = Math.Round(Math.Abs(_LowerTol) - Value, 5);
                    }
                }
                else
                {
                    _TolError = "Tolerance parse failed";
#if DEBUG
                    Debug.Print("Parse Error");
#endif
                }
            }
        }
        private bool ParseToleranceString(string Tol, out double Value)
        {
            CultureInfo invCult = new CultureInfo("en-US");
            string wStr;
            double wVal;
            bool result = false;

            if (Tol == "-" || Tol == "+")
                Value = 0;
            else
            {
                wStr = Tol;
                if (wStr.Contains(","))
                {
                    wStr = wStr.Replace(",", ".");
                }
                if (double.TryParse(wStr, NumberStyles.Number, invCult, out wVal))
                    Value = wVal;
                else
                {
                    Value = 0;
                    result = true;
                }
            }
            return result;
        }
    }
}
