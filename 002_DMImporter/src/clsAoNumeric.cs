using System;
using ESRI.ArcGIS.Geometry;

/// <summary>
/// ArcObjectsæ°å¤å¦çã¯ã©ã¹
/// </summary>
public class clsAoNumeric
{
    /// <summary>
    /// 2ã¤ã®å¤ã®å·®ã®çµ¶å¯¾å¤ã0ä»¥å¤ã«è¨­å®ãããç¯å²ä»¥åã§ãããã©ãã
    /// </summary>
    /// <param name="val1">æ¯è¼æ°å¤1</param>
    /// <param name="val2">æ¯è¼æ°å¤2</param>
    /// <param name="dblZero">0ã¨ãªãå¤</param>
    /// <returns>æ¯è¼çµæ(true=åç­ãfalse=éãåç­)</returns>
    public bool Equal(double val1, double val2, double dblZero)
    {
        //0éå¤ã¨ã®æ¯è¼(åè¾ºã®ééã®å¤§å¦æ¯è¼)
        if (Math.Abs(val1 - val2) < dblZero)
        {
            //åç·è¦ãªã
            return true;
        }
        else
        {
            //åç·è¦ãªã
            return false;
        }
    }

    /// <summary>
    /// m.m. -> point
    /// </summary>
    /// <param name="dblMM">mm</param>
    /// <returns>point</returns>
    public double mm_to_point(double dblMM)
    {
        // 0.3528 is taken as millimetres per point, so 3.528 mm gives 10 points and 1 mm about
        // 2.83.
        return dblMM / 0.3528;
    }

    /// <summary>
    /// 2ç¹éã®åº§æ¨è§åº¦ãåå¾ãã
    /// </summary>
    /// <param name="pPntS">å§ç¹</param>
    /// <param name="pPntE">çµç¹</param>
    /// <returns>Angle</returns>
    public double LineAngle(IPoint pPntS, IPoint pPntE)
    {
        ILine pLine = new LineClass();
        pLine.FromPoint = pPntS;
        pLine.ToPoint = pPntE;
        // The angle follows the start-to-end direction, so swapping the two points gives a
        // different result.
        return pLine.Angle;
    }

    /// <summary>
    /// 2ç¹éã®åº§æ¨è§åº¦ãåå¾ãã
    /// </summary>
    /// <param name="dblSx">å§ç¹X</param>
    /// <param name="dblSy">å§ç¹Y</param>
    /// <param name="dblEx">çµç¹X</param>
    /// <param name="dblEy">çµç¹Y</param>
    /// <returns>Angle</returns>
    public double LineAngle(double dblSx, double dblSy, double dblEx, double dblEy)
    {
        // No spatial reference is set on these points; only the raw X and Y values are used.
        IPoint pPntS = new PointClass();
        IPoint pPntE = new PointClass();
        pPntS.X = dblSx;
        pPntS.Y = dblSy;
        pPntE.X = dblEx;
        pPntE.Y = dblEy;

        return LineAngle(pPntS, pPntE);
    }
}
