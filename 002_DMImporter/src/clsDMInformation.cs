/*
 * Holds DM record fields in classes with public fields. Each class has a Reset that sets strings
 * to "" and numbers to 0, so one instance can be reused for the next record. clsDMHead carries the
 * header fields shared by the element, grid and TIN classes, and adds Save for a full copy and
 * Merge for a selective one. Subclasses hide Reset with new instead of overriding it, and each
 * calls base.Reset first. The static type of the reference therefore picks which Reset runs: a
 * clsDM_E1 held as clsDMHead clears only the header fields.
 */
using System;
using System.Collections.Generic;

// DMレコードの構造体クラスたち
class clsDM_I
{
    /// <summary>
    /// Two short counters, which Reset sets back to 0.
    /// </summary>
    public short shtRecCnt, shtCdCnt;

    public bool Reset()
    {
        this.shtRecCnt = 0;
        this.shtCdCnt = 0;
        return true;
    }
}
/// <summary>
/// Holds identification, scale and count fields, plus three groups of fields with the same shape
/// that differ only by the suffix 1, 2 or 3.
/// </summary>
class clsDM_M
{
    public string strId, strName;
    public long lngScale;
    public string strTitle;
    public short shtEditCnt, shtVer;
    public long lngElmCnt, lngRecCnt;
    public short shtUnit;
    public string strNid1, strNid2, strNid3, strNid4, strNid5, strNid6, strNid7, strNid8;
    public string strCrYYMM, strInYYMM;
    public short shtPhCrs, shtPhRec;
    public string strInpMc, strAppNo;
    public short shtSprfCd, shtSepCd, shtCnvCd;
    public string strOgnz;
    public string strPhCrs1, strPhYM1;
    public long lngPhScl1;
    public short shtPhCnt1, shtPhStrt1, shtPhEnd1;
    public string strPhCrs2, strPhYM2;
    public long lngPhScl2;
    public short shtPhCnt2, shtPhStrt2, shtPhEnd2;
    public string strPhCrs3, strPhYM3;
    public long lngPhScl3;
    public short shtPhCnt3, shtPhStrt3, shtPhEnd3;

    public clsDMPoint pPnt = new clsDMPoint();
    /// <summary>
    /// Reset clears this poly's points in place instead of creating a new one, so any reference
    /// taken earlier sees the emptied lists.
    /// </summary>
    public clsDMPoly pPoly = new clsDMPoly();

    /// <summary>
    /// Strings become "" and not null, so reading Length on them after a reset does not throw.
    /// </summary>
    public bool Reset()
    {
        this.strId = "";
        this.strName = "";
        this.lngScale = 0;
        this.strTitle = "";
        this.shtEditCnt = 0;
        this.shtVer = 0;
        this.lngElmCnt = 0;
        this.lngRecCnt = 0;
        this.shtUnit = 0;
        this.strNid1 = "";
        this.strNid2 = "";
        this.strNid3 = "";
        this.strNid4 = "";
        this.strNid5 = "";
        this.strNid6 = "";
        this.strNid7 = "";
        this.strNid8 = "";
        this.strCrYYMM = "";
        this.strInYYMM = "";
        this.shtPhCrs = 0;
        this.shtPhRec = 0;
        this.strInpMc = "";
        this.strAppNo = "";
        this.shtSprfCd = 0;
        this.shtSepCd = 0;
        this.shtCnvCd = 0;
        this.strOgnz = "";
        this.strPhCrs1 = "";
        this.strPhYM1 = "";
        this.lngPhScl1 = 0;
        this.shtPhCnt1 = 0;
        this.shtPhStrt1 = 0;
        this.shtPhEnd1 = 0;
        this.strPhCrs2 = "";
        this.strPhYM2 = "";
        this.lngPhScl2 = 0;
        this.shtPhCnt2 = 0;
        this.shtPhStrt2 = 0;
        this.shtPhEnd2 = 0;
        this.strPhCrs3 = "";
        this.strPhYM3 = "";
        this.lngPhScl3 = 0;
        this.shtPhCnt3 = 0;
        this.shtPhStrt3 = 0;
        this.shtPhEnd3 = 0;
        this.pPoly.Reset();
        return true;
    }
}
/// <summary>
/// Header fields shared by clsDM_E, clsDM_G and clsDM_T; until Reset or Save runs, its string
/// fields are null.
/// </summary>
class clsDMHead
{
    public string strRecType;
    public short LAYER, CODE;
    public short shtAreaCd, shtInfoCd;
    public long lngElmNo;
    public short shtLvl;
    public long lngElmCnt, lngGrpCnt, lngPgnCnt, lngPlnCnt, lngCrcCnt, lngArcCnt, lngPntCnt;
    public long lngDrnCnt;
    public long lngAntCnt, lngAtbCnt;
    public short shtGrTnCnt;
    public long lngRecCnt;
    public string strInsYYMM, strUpdYYMM, strDelYYMM;
    public short shtEvalKbn;

    /// <summary>
    /// Merge reads Length on its argument's three date strings, so a header passed to Merge must
    /// have been Reset or filled first, or NullReferenceException is thrown.
    /// </summary>
    public bool Reset()
    {
        this.strRecType = "";
        this.LAYER = 0;
        this.CODE = 0;
        this.shtAreaCd = 0;
        this.shtInfoCd = 0;
        this.lngElmNo = 0;
        this.shtLvl = 0;
        this.lngElmCnt = 0;
        this.lngGrpCnt = 0;
        this.lngPgnCnt = 0;
        this.lngPlnCnt = 0;
        this.lngCrcCnt = 0;
        this.lngArcCnt = 0;
        this.lngPntCnt = 0;
        this.lngDrnCnt = 0;
        this.lngAntCnt = 0;
        this.lngAtbCnt = 0;
        this.shtGrTnCnt = 0;
        this.lngRecCnt = 0;
        this.strInsYYMM = "";
        this.strUpdYYMM = "";
        this.strDelYYMM = "";
        this.shtEvalKbn = 0;
        return true;
    }
    /// <summary>セーブ</summary>
    public bool Save(clsDMHead pData)
    {
        // Copies every header field from pData, strRecType included, even zeros and empty strings;
        // subclass fields such as pPnt are not copied even when pData is a subclass instance.
        this.strRecType = pData.strRecType;
        this.LAYER = pData.LAYER;
        this.CODE = pData.CODE;
        this.shtAreaCd = pData.shtAreaCd;
        this.shtInfoCd = pData.shtInfoCd;
        this.lngElmNo = pData.lngElmNo;
        this.shtLvl = pData.shtLvl;
        this.lngElmCnt = pData.lngElmCnt;
        this.lngGrpCnt = pData.lngGrpCnt;
        this.lngPgnCnt = pData.lngPgnCnt;
        this.lngPlnCnt = pData.lngPlnCnt;
        this.lngCrcCnt = pData.lngCrcCnt;
        this.lngArcCnt = pData.lngArcCnt;
        this.lngPntCnt = pData.lngPntCnt;
        this.lngDrnCnt = pData.lngDrnCnt;
        this.lngAntCnt = pData.lngAntCnt;
        this.lngAtbCnt = pData.lngAtbCnt;
        this.shtGrTnCnt = pData.shtGrTnCnt;
        this.lngRecCnt = pData.lngRecCnt;
        this.strInsYYMM = pData.strInsYYMM;
        this.strUpdYYMM = pData.strUpdYYMM;
        this.strDelYYMM = pData.strDelYYMM;
        this.shtEvalKbn = pData.shtEvalKbn;
        return true;
    }
    /// <summary>マージ</summary>
    public bool Merge(clsDMHead pData)
    {
        // LAYER, CODE, the area and info codes and lngRecCnt change only when pData's value is
        // above 0, and the dates only when pData's string is non-empty; strRecType is never taken.
        // Example: LAYER 5 with pData.LAYER 0 stays 5, while pData.lngPgnCnt 0 sets lngPgnCnt to
        // 0.
        if (pData.LAYER > 0) { this.LAYER = pData.LAYER; }
        if (pData.CODE > 0) { this.CODE = pData.CODE; }
        if (pData.shtAreaCd > 0) { this.shtAreaCd = pData.shtAreaCd; }
        if (pData.shtInfoCd > 0) { this.shtInfoCd = pData.shtInfoCd; }
        // The element number, level, the counts up to shtGrTnCnt and shtEvalKbn are copied
        // unconditionally, so a zero in pData clears them here.
        this.lngElmNo = pData.lngElmNo;
        this.shtLvl = pData.shtLvl;
        this.lngElmCnt = pData.lngElmCnt;
        this.lngGrpCnt = pData.lngGrpCnt;
        this.lngPgnCnt = pData.lngPgnCnt;
        this.lngPlnCnt = pData.lngPlnCnt;
        this.lngCrcCnt = pData.lngCrcCnt;
        this.lngArcCnt = pData.lngArcCnt;
        this.lngPntCnt = pData.lngPntCnt;
        this.lngDrnCnt = pData.lngDrnCnt;
        this.lngAntCnt = pData.lngAntCnt;
        this.lngAtbCnt = pData.lngAtbCnt;
        this.shtGrTnCnt = pData.shtGrTnCnt;
        if (pData.lngRecCnt > 0) { this.lngRecCnt = pData.lngRecCnt; }
        if (pData.strInsYYMM.Length > 0) { this.strInsYYMM = pData.strInsYYMM; }
        if (pData.strUpdYYMM.Length > 0) { this.strUpdYYMM = pData.strUpdYYMM; }
        if (pData.strDelYYMM.Length > 0) { this.strDelYYMM = pData.strDelYYMM; }
        this.shtEvalKbn = pData.shtEvalKbn;
        return true;
    }
}
class clsDM_E : clsDMHead
{
    public short shtFigKbn, shtDataKbn, shtPrcKbn, shtAntKbn, shtInvKbn;
    public short LFLAG;
    public short shtDataCnt;
    public string strValue;
    public Double ELEV;
    public short shtAtbKbn;
    public string strAtbFmt;
    public clsDMPoint pPnt = new clsDMPoint();

    /// <summary>
    /// This Reset runs only when the reference is typed clsDM_E or a subclass that calls it;
    /// base.Reset comes first so that the header fields are cleared too.
    /// </summary>
    public new bool Reset()
    {
        base.Reset();
        this.shtFigKbn  = 0;
        this.shtDataKbn = 0;
        this.shtPrcKbn  = 0;
        this.shtAntKbn  = 0;
        this.shtInvKbn  = 0;
        this.LFLAG      = 0;
        this.shtDataCnt = 0;
        this.strValue   = "";
        this.ELEV       = 0;
        this.shtAtbKbn  = 0;
        this.strAtbFmt  = "";
        this.pPnt.Reset();
        return true;
    }
}
/// <summary>
/// clsDM_E1 to clsDM_E4 and clsDM_E6 each declare their own pPoly; clsDM_E5 has none and resets
/// only the clsDM_E fields.
/// </summary>
class clsDM_E1 : clsDM_E
{
    public clsDMPoly pPoly = new clsDMPoly();
    /// <summary>
    /// Calls clsDM_E.Reset, which calls clsDMHead.Reset, before clearing pPoly, so one call clears
    /// all three levels.
    /// </summary>
    public new bool Reset()
    {
        base.Reset();
        this.pPoly.Reset();
        return true;
    }
}
class clsDM_E2 : clsDM_E
{
    public clsDMPoly pPoly = new clsDMPoly();
    public new bool Reset()
    {
        base.Reset();
        this.pPoly.Reset();
        return true;
    }
}
class clsDM_E3 : clsDM_E
{
    public clsDMPoly pPoly = new clsDMPoly();
    public new bool Reset()
    {
        base.Reset();
        this.pPoly.Reset();
        return true;
    }
}
class clsDM_E4 : clsDM_E
{
    public clsDMPoly pPoly = new clsDMPoly();
    public new bool Reset()
    {
        base.Reset();
        this.pPoly.Reset();
        return true;
    }
}
class clsDM_E5 : clsDM_E
{
    public new bool Reset()
    {
        base.Reset();
        return true;
    }
}
class clsDM_E6 : clsDM_E
{
    public clsDMPoly pPoly = new clsDMPoly();
    public new bool Reset()
    {
        base.Reset();
        this.pPoly.Reset();
        return true;
    }
}
class clsDM_E7 : clsDM_E
{
    public short shtDirection;
    public Double dblAngle, dblSize, dblSpace;
    public short LINESIZE;
    public string strText;
    public new bool Reset()
    {
        base.Reset();
        shtDirection = 0;
        dblAngle = 0;
        dblSize = 0;
        dblSpace = 0;
        LINESIZE = 0;
        strText = "";
        return true;
    }
}
/// <summary>
/// Reset clears both lists in place, so references taken earlier see them empty.
/// </summary>
class clsDM_E8 : clsDM_E
{
    public List<string> lstFmtStr = new List<string>();
    public List<string> lstDatStr = new List<string>();
    public new bool Reset()
    {
        base.Reset();
        lstFmtStr.Clear();
        lstDatStr.Clear();
        return true;
    }
}
class clsDM_G : clsDMHead
{
    public long lngCntX, lngCntY;
    public Double dblCellX, dblCellY;
    public Double[,] aryZ;
    public clsDMPoint pPnt = new clsDMPoint();

    public new bool Reset()
    {
        base.Reset();
        this.lngCntX = 0;
        this.lngCntY = 0;
        this.dblCellX = 0;
        this.dblCellY = 0;
        // The array is dropped, not cleared, so it must be allocated again after a Reset before
        // any values are written.
        this.aryZ = null;
        this.pPnt.Reset();
        return true;
    }
}
/// <summary>
/// Keeps a count in lngTinCnt apart from the lstPoly list; Reset zeroes the count and empties the
/// list.
/// </summary>
class clsDM_T : clsDMHead
{
    public short shtFigKbn;
    public long lngTinCnt;
    public List<clsDMPoly> lstPoly = new List<clsDMPoly>();

    public new bool Reset()
    {
        base.Reset();
        this.shtFigKbn = 0;
        this.lngTinCnt = 0;
        // Reset drops the entries, so lstPoly is empty after a reset.
        this.lstPoly.Clear();
        return true;
    }
}
