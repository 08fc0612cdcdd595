using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;

namespace VATGenerator
{
    /// <summary>
    /// Lookups run against the shared table CoMMonVariable.DT_vat_value and overwrite the shared
    /// CoMMonVariable.TMPROW, so concurrent callers would clobber each other's results.
    /// </summary>
    public class Functions
    {
        public object GETVAT_VALUES(string CONDITION, string Colname)
        {
            object gETVAT_VALUES = null;
            try
            {
                CoMMonVariable.TMPROW = CoMMonVariable.DT_vat_value.Select(CONDITION);
                if (CoMMonVariable.TMPROW.GetLength(0) != 0)
                {
                    // Only the first matching row is used, formatted as a string such as 12.5
                    // becoming "12.50"; no match leaves the result null.
                    gETVAT_VALUES = Strings.Format(CoMMonVariable.TMPROW[0][Colname], "0.00");
                }
                return gETVAT_VALUES;
            }
            catch (Exception exception)
            {
                ProjectData.SetProjectError(exception);
                Exception exception1 = exception;
                ErrorHandler.WriteErrorLog(exception1.Message, true, "Functions", "GETVAT_VALUES", false);
                ProjectData.ClearProjectError();
            }
            return gETVAT_VALUES;
        }

        public double GET_Sum_VAT_VALUES(string CONDITION, string Colname)
        {
            double sum = 0;
            double n = 0;
            try
            {
                CoMMonVariable.TMPROW = CoMMonVariable.DT_vat_value.Select(CONDITION);
                if (CoMMonVariable.TMPROW.GetLength(0) != 0)
                {
                    int upperBound = CoMMonVariable.TMPROW.GetUpperBound(0);
                    int num = 0;
                    while (true)
                    {
                        if (num > upperBound)
                        {
                            break;
                        }
                        // Operators.AddObject adds late-bound, so a DBNull or non-numeric cell
                        // throws and the catch returns the sum's default 0.
                        n = Conversions.ToDouble(Operators.AddObject(n, CoMMonVariable.TMPROW[num][Colname]));
                        num = checked(num + 1);
                    }
                }
                // Rounding goes through a two-decimal string and back, so 10.005 formats and
                // parses to two decimals; no match yields 0.
                sum = Conversions.ToDouble(Strings.Format(n, "0.00"));
                return sum;
            }
            catch (Exception exception)
            {
                ProjectData.SetProjectError(exception);
                Exception exception1 = exception;
                ErrorHandler.WriteErrorLog(exception1.Message, true, "Functions", "GET_Sum_VAT_VALUES", false);
                ProjectData.ClearProjectError();
            }
            return sum;
        }
    }
}
