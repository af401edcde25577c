/*
 * Sorts strings that contain DEM5B before strings that contain DEM5A, and treats every other pair
 * as equal.
 */
using System.Collections;

namespace OBVOZO.ArcGIS.KibanConverter;

public class DEM5Comparer : IComparer
{
    public int Compare(object x, object y)
    {
        // A non-string argument throws InvalidCastException, and a null string throws when
        // Contains is called.
        string a = (string)x;
        string b = (string)y;
        if (a.Contains("DEM5A") && b.Contains("DEM5A"))
        {
            return 0;
        }
        else if (a.Contains("DEM5A") && b.Contains("DEM5B"))
        {
            // For example, "x_DEM5A" compared with "y_DEM5B" returns 1, so the DEM5A string goes
            // after the DEM5B one.
            return 1;
        }
        else if (a.Contains("DEM5B") && b.Contains("DEM5A"))
        {
            return -1;
        }
        else if (a.Contains("DEM5B") && b.Contains("DEM5B"))
        {
            return 0;
        }
        return 0;
    }
}
