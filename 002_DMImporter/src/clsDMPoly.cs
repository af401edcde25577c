/*
 * Stores a line as three parallel lists of boxed doubles, one per axis, with intPCnt counting the
 * points. Every AddPnt appends to all three lists and increments the count, so they stay the same
 * length. GetX, GetY and GetZ read a point back by index and unbox the stored double.
 */
using System;
using System.Collections;

class clsDMPoly : ICloneable
{
    protected ArrayList aryLngX = new ArrayList();
    protected ArrayList aryLngY = new ArrayList();
    protected ArrayList aryLngZ = new ArrayList();
    protected int intPCnt;

    /// <summary>初期化関数</summary>
    public bool Reset()
    {
        try {
            this.intPCnt = 0;
            this.aryLngX.Clear();
            this.aryLngY.Clear();
            this.aryLngZ.Clear();
        }
        catch (Exception) {
            throw;
        }
        return true;
    }
    /// <summary>座標数を返す</summary>
    public int PCnt { get { return this.intPCnt; } }
    /// <summary>座標を追加する</summary>
    public bool AddPnt(Double dblX, Double dblY) { try {
        this.intPCnt++;
        this.aryLngX.Add(dblX);
        this.aryLngY.Add(dblY);
        // A 2-D point is given Z 0, so IsClose compares 0 for the Z of such points.
        this.aryLngZ.Add(0d);
    }
        catch (Exception) {
            throw;
        }
        return true; }
    /// <summary>座標を追加する</summary>
    public bool AddPnt(Double dblX, Double dblY, Double dblZ) { try {
        this.intPCnt++;
        this.aryLngX.Add(dblX);
        this.aryLngY.Add(dblY);
        this.aryLngZ.Add(dblZ);
    }
        catch (Exception) {
            throw;
        }
        return true; }
    /// <summary>ラインを追加する</summary>
    public bool AddPoly(clsDMPoly pPoly, bool blRev) {
        try
        {
            // Skips one source point: index 0 going forward, the last index when reversed. With
            // source points p0 to p3, forward appends p1, p2, p3 and reversed appends p2, p1, p0;
            // a source with 0 or 1 points adds nothing.
            for (int i=1;i<=(pPoly.PCnt-1);i++) {
                if (blRev) {
                    this.AddPnt(pPoly.GetX(pPoly.PCnt-1-i), pPoly.GetY(pPoly.PCnt-1-i), pPoly.GetZ(pPoly.PCnt - 1 - i));
                } else {
                    this.AddPnt(pPoly.GetX(i), pPoly.GetY(i), pPoly.GetZ(i));
                }
            }
        }
        catch (Exception) {
            throw;
        }
        return true;
    }
    /// <summary>座標を取得する</summary>
    public Double GetX(int idx) {try{
        // An index outside 0 to PCnt-1 makes the ArrayList throw ArgumentOutOfRangeException.
        return (Double)aryLngX[idx];
    }catch (Exception) {
            throw;
        } }
    /// <summary>座標を取得する</summary>
    public Double GetY(int idx) {try{
        return (Double)aryLngY[idx];
    }catch (Exception) {
            throw;
        } }
    /// <summary>座標を取得する</summary>
    public Double GetZ(int idx) {try{
        return (Double)aryLngZ[idx];
    }catch (Exception) {
            throw;
        } }
    /// <summary>閉じているかを調べる</summary>
    public bool IsClose() {
        try
        {
            // Needs at least 3 points, and the first and last points must match exactly in X, Y
            // and Z, with no tolerance.
            if (this.PCnt<3) { return false; }
            if ((this.GetX(0)==this.GetX(this.PCnt-1)) && (this.GetY(0)==this.GetY(this.PCnt-1)) && (this.GetZ(0)==this.GetZ(this.PCnt-1))) { return true; }
        }
        catch (Exception) {
            throw;
        }
        return false;
    }
    /// <summary>ディープコピーをする</summary>
    public clsDMPoly DeepCopy() {
        // Clone alone shares the three lists with the original; replacing them with copies of the
        // lists separates the points, and because the elements are boxed doubles a shallow list
        // copy is enough.
        clsDMPoly pDMPoly = (clsDMPoly)this.Clone();
        pDMPoly.aryLngX = (ArrayList)this.aryLngX.Clone();
        pDMPoly.aryLngY = (ArrayList)this.aryLngY.Clone();
        pDMPoly.aryLngZ = (ArrayList)this.aryLngZ.Clone();
        return pDMPoly;
    }
    /// <summary>クローン作成</summary>
    public object Clone()
    {
        return this.MemberwiseClone();
    }
}
