using System;
using System.IO;
using LumenWorks.Framework.IO.Csv;
using System.Diagnostics;

namespace VALRETIA.SolidEdge.Basic
{
    class SEClassFits
    {
        CsvReader _csv;

        public string FitsFileName { get; set; }

        public bool GetFitTolerance(double DimValue, string DimClass, out string UpperTol, out string LowerTol)
        {
            int row, col;
            bool isOk = false;
#if DEBUG
            Debug.Print("Find Tol. for " + DimValue.ToString() + "mm ( " + DimClass + " ) ");
#endif
            _csv = new CsvReader(new StreamReader(FitsFileName), true, '\t', '\u0014', '\u0014', '\\', ValueTrimmingOptions.None);
            _csv.MinFieldCount = 25;
            col = GetColIndexOfKey(_csv, DimClass);
            row = GetRowIndexOfKey(_csv, DimValue);
            if (row >= 0)
            {
                try
                {
                    UpperTol = _csv[row, col];
                    LowerTol = _csv[row + 1, col];
                    isOk = true;
                }
                catch
                {
                    LowerTol = "E";
                    UpperTol = "E";
                }
            }
            else
            {
                LowerTol = "E";
                UpperTol = "E";
            }
            _csv.Dispose();
            _csv = null;
            return isOk;
        }
        int GetColIndexOfKey(CsvReader Table, string Key)
        {
            try
            {
                if (Table.HasHeaders)
                {
                    string[] headers = Table.GetFieldHeaders();
                    return Array.IndexOf(headers, Key);
                }
                else
                    return -1;
            }
            catch
            {
                return -1;
            }
        }
        int GetRowIndexOfKey(CsvReader Table, double Key)
        {
            int stepHeight = 0;
            try
            {
                int inInterval = IsInInterval(Table[stepHeight, 0], Key);
                if (inInterval == -1)
                    return -1;
                if (inInterval == 0)
                    return stepHeight;
                else
                {
                    do
                    {
                        stepHeight += 2;
                        inInterval = IsInInterval(Table[stepHeight, 0], Key);
                    } while (inInterval > 0);
                    return stepHeight;
                }
            }
            catch
            {
                return -1;
            }
        }
        int IsInInterval(string IntervalString, double Val)
        {
            double lo, hi;
            GetInterval(IntervalString, out lo, out hi);
            if (Val <= lo)
                return -1;
            else
            {
                if (Val > hi)
                    return 1;
                else
                    return 0;
            }
        }
        void GetInterval(string IntervalString, out double LowVal, out double HighVal)
        {
            string[] split = IntervalString.Split('~');
            if (split.Length == 2)
            {
                try
                {
                    LowVal = double.Parse(split[0]);
                    HighVal = double.Parse(split[1]);
                }
                catch
                {
                    LowVal = -1;
                    HighVal = -1;
                }
            }
            else
            {
                LowVal = -1;
                HighVal = -1;
            }
        }
    }
}
