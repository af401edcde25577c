/*
 * Holds one point's X, Y and Z; Reset zeroes them and Clone yields an independent copy.
 */
using System;
class clsDMPoint : ICloneable
{
    public Double dblX, dblY, dblZ;

    /// <summary>初期化関数</summary>
    public bool Reset()
    {
        dblX = 0;
        dblY = 0;
        dblZ = 0;
        return true;
    }
    /// <summary>クローン作成</summary>
    public object Clone()
    {
        return this.MemberwiseClone();
    }
}
