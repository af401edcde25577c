/*
 * Wraps ArcObjects feature class and table access behind a small stateful API for reading,
 * inserting, updating, deleting and annotating records. A caller first binds a target with SetFC
 * or SetTbl, optionally narrows the feature cursor with SelectFCBySql, SelectFCByGeometry or
 * SortFC, and then drives the one stored cursor with GetFeature/GetRow, AddFeature/AddRow,
 * UpdateFeature or AddAnnotation. Those cursor methods do no checks of their own, so they assume a
 * target is bound and the cursor was opened in the matching mode. Reset releases both cursors and
 * drops the bound targets so the instance can be reused.
 */
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using System;
using System.Runtime.InteropServices;
using OBVOZO.ArcGIS.MOJImporter;

/// <summary>
/// Wraps one feature class and one table, each with its own cursor, buffer and cursor type, so
/// ClearFC and ClearTbl each reopen their cursor in the mode it was last set to.
/// </summary>
public class GeodatabaseElement
{
    //フィーチャクラス関連変数
    private IFeatureClass m_pFC;
    /// <summary>
    /// SetFC and both Select methods release this cursor with FinalReleaseComObject before opening
    /// a new one.
    /// </summary>
    private IFeatureCursor m_pFCursor;
    private IFeatureBuffer m_pFBuffer;
    /// <summary>
    /// Holds the feature last returned by GetFeature.
    /// </summary>
    private IFeature m_pFeature;

    //テーブル関連変数
    private ITable m_pTbl;
    private ICursor m_pCursor;
    private IRowBuffer m_pBuffer;
    private IRow m_pRow;

    //共通変数
    ISpatialFilter m_pSFilter = new SpatialFilterClass();
    /// <summary>
    /// Both filter objects are created once and reused by every Select call, so each call
    /// overwrites the settings of the previous one.
    /// </summary>
    IQueryFilter m_pQFilter = new QueryFilterClass();
    /// <summary>
    /// Falls back to SEARCH whenever the feature cursor is released.
    /// </summary>
    private CursorType m_pCursorType = GeodatabaseElement.CursorType.SEARCH;
    private CursorType m_pTblCursorType = GeodatabaseElement.CursorType.SEARCH;

    //カーソル種別列挙型
    public enum CursorType
    {
        SEARCH = 0,  //検索モード
        INSERT = 1,  //挿入モード
        UPDATE = 2   //更新モード
    }

    //アノテーション用構造体
    public struct PrmAnnotation
    {
        public string strText;
        /// <summary>
        /// Must be a point whenever dblAngle is nonzero, since the rotation casts it to IPoint.
        /// </summary>
        public IGeometry pGeom;
        public string strFontName;
        public bool blItalic;
        public bool blBold;
        /// <summary>
        /// Zero or negative keeps the symbol's own size; dblFontSpace follows the same rule.
        /// </summary>
        public double dblFontSize;
        public IColor pColor;
        public double dblFontSpace;
        /// <summary>
        /// true selects symbol ID 2 and false selects ID 1.
        /// </summary>
        public bool blHolizontal;
        public double dblAngle;
        /// <summary>
        /// When non-null, a line callout is drawn from the text to this point.
        /// </summary>
        public IPoint pAnchor;
    }

    //プロパティ
    public IFeatureClass FeatureClass
    {
        get { return this.m_pFC; }
    }

    //プロパティ
    public ITable RowTable
    {
        get { return this.m_pTbl; }
    }

    //プロパティ
    public IFeatureBuffer FeatureBuffer
    {
        get { return this.m_pFBuffer; }
    }

    //プロパティ
    public IRowBuffer RowBuffer
    {
        get { return this.m_pBuffer; }
    }

    /// <summary>
    /// Cursor types fall back to SEARCH only where a cursor was open; m_pFeature and m_pRow are
    /// left as they are.
    /// </summary>
    public void Reset()
    {
        if (m_pFBuffer != null)
        {
            m_pFBuffer = null;
        }

        if (m_pFCursor != null)
        {
            if (Marshal.IsComObject(m_pFCursor)) Marshal.FinalReleaseComObject(m_pFCursor);
            m_pFCursor = null;
            m_pCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        if (m_pFC != null)
        {
            m_pFC = null;
        }

        if (m_pBuffer != null)
        {
            m_pBuffer = null;
        }

        if (m_pCursor != null)
        {
            if (Marshal.IsComObject(m_pCursor)) Marshal.FinalReleaseComObject(m_pCursor);
            m_pCursor = null;
            m_pTblCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        if (m_pTbl != null)
        {
            m_pTbl = null;
        }
    }

    //フィーチャクラスを指定
    public void SetFC(IFeatureClass pFC, CursorType enmCursorType)
    {
        // The class is stored before the old cursor is released, so ClearFC can pass m_pFC back in
        // and get a fresh cursor and buffer.
        m_pFC = pFC;

        if (m_pFBuffer != null)
        {
            m_pFBuffer = null;
        }

        if (m_pFCursor != null)
        {
            if (Marshal.IsComObject(m_pFCursor)) Marshal.FinalReleaseComObject(m_pFCursor);
            m_pFCursor = null;
            m_pCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        if (m_pFC != null)
        {
            m_pFBuffer = m_pFC.CreateFeatureBuffer();

            if (enmCursorType == GeodatabaseElement.CursorType.INSERT)
            {
                m_pFCursor = m_pFC.Insert(true);
            }
            else if (enmCursorType == GeodatabaseElement.CursorType.UPDATE)
            {
                // A null filter covers every feature, and false turns off recycling so each
                // returned feature is a separate object.
                m_pFCursor = m_pFC.Update(null, false);
            }
            else
            {
                m_pFCursor = m_pFC.Search(null, false);
            }

            // When pFC is null, no cursor is opened and the stored mode is not updated.
            m_pCursorType = enmCursorType;
        }
    }

    //フィーチャを取得する
    public IFeature GetFeature()
    {
        // Returns null once the cursor is exhausted; needs a search or update cursor.
        m_pFeature = m_pFCursor.NextFeature();

        return m_pFeature;
    }

    //フィーチャを追加する
    public void AddFeature(bool clearBuffer = true)
    {
        // Requires INSERT mode; the same buffer is reused for every insert, so callers fill it
        // through FeatureBuffer first.
        m_pFCursor.InsertFeature(m_pFBuffer);

        if (clearBuffer == true)
        {
            // Clearing stops values from one feature carrying into the next; pass false to keep
            // values shared by consecutive features.
            ClearFeatureBuffer();
        }
    }

    //フィーチャを更新する
    public void UpdateFeature(IFeature pFeat)
    {
        // pFeat should be the feature just fetched through an UPDATE cursor.
        m_pFCursor.UpdateFeature(pFeat);
    }

    //フィーチャバッファをクリアする
    public void ClearFeatureBuffer()
    {
        // Non-editable fields such as the object ID are skipped; an editable field takes its
        // default, or else null if nullable, and a non-nullable field without a default keeps its
        // current value.
        for (int i = 0; i < m_pFBuffer.Fields.FieldCount; i++)
        {
            IField pFld = m_pFBuffer.Fields.get_Field(i);

            if (pFld.Editable == true)
            {
                if (pFld.DefaultValue != null)
                {
                    m_pFBuffer.set_Value(i, pFld.DefaultValue);
                }
                else
                {
                    if (pFld.IsNullable == true)
                    {
                        m_pFBuffer.set_Value(i, null);
                    }
                }
            }
        }
    }

    //すべてのフィーチャを削除する
    public void ClearFC()
    {
        // A separate update cursor does the deleting, so the stored cursor and its mode stay
        // untouched until SetFC reopens them.
        IFeatureCursor pTmpCursor = m_pFC.Update(null, false);
        IFeature pFeat = pTmpCursor.NextFeature();

        if (pFeat != null)
        {
            while (pFeat != null)
            {
                // DeleteFeature removes the feature the cursor last returned, so NextFeature must
                // be called first.
                pTmpCursor.DeleteFeature();

                pFeat = pTmpCursor.NextFeature();
            }

            if (Marshal.IsComObject(pTmpCursor)) Marshal.FinalReleaseComObject(pTmpCursor);
            pTmpCursor = null;
        }

        // SetFC opens with a null filter, so a cursor narrowed by a Select call comes back
        // unfiltered.
        SetFC(m_pFC, m_pCursorType);
    }

    //アノテーションを追加する
    public void AddAnnotation(PrmAnnotation stPrm)
    {
        ITextElement pElem = new TextElementClass();
        ISymbolCollectionElement pFillElem = pElem as ISymbolCollectionElement;

        pElem.ScaleText = true;

        //Shift-JISで254バイトを超える場合、254バイトで切る
        System.Text.Encoding enc = System.Text.Encoding.GetEncoding("shift_jis");
        // Example: 130 full-width characters are 260 bytes in Shift-JIS, over the limit, so only
        // the first 254 bytes are decoded back into the text.
        int size = enc.GetByteCount(stPrm.strText);
        if (size > 254)
        {
            byte[] bytes = enc.GetBytes(stPrm.strText);
            stPrm.strText = enc.GetString(bytes, 0, 254);
        }

        pFillElem.Text = stPrm.strText;
        pFillElem.Geometry = stPrm.pGeom;

        IGroupSymbolElement pGSymbol = pFillElem as IGroupSymbolElement;

        // Both branches use the same alignment; only the symbol ID chosen from the annotation
        // class's symbol collection differs.
        if (stPrm.blHolizontal == true)
        {
            pGSymbol.SymbolID = 2;
            pGSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHAFull;
            pGSymbol.VerticalAlignment = esriTextVerticalAlignment.esriTVABaseline;
        }
        else
        {
            pGSymbol.SymbolID = 1;
            pGSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHAFull;
            pGSymbol.VerticalAlignment = esriTextVerticalAlignment.esriTVABaseline;
        }

        if (stPrm.strFontName != null)
        {
            pFillElem.FontName = stPrm.strFontName;
        }
        else
        {
            // Used when no font name is given.
            pFillElem.FontName = "ＭＳ ゴシック";
        }

        pFillElem.Italic = stPrm.blItalic;
        pFillElem.Bold = stPrm.blBold;

        // Non-positive spacing or size leaves the symbol's own value.
        if (stPrm.dblFontSpace > 0)
        {
            pFillElem.CharacterSpacing = stPrm.dblFontSpace;
        }

        if (stPrm.dblFontSize > 0)
        {
            pGSymbol.Size = stPrm.dblFontSize;
        }

        if (stPrm.pColor != null)
        {
            pGSymbol.Color = stPrm.pColor;
        }

        ITransform2D pRotated = pFillElem as ITransform2D;

        if (stPrm.dblAngle != 0)
        {
            // Converts degrees to radians, so 90 gives π/2, and rotates about pGeom.
            pRotated.Rotate((IPoint)stPrm.pGeom, stPrm.dblAngle / 180 * Math.PI);
        }

        IFormattedTextSymbol pTextSym = pElem.Symbol as IFormattedTextSymbol;

        if (stPrm.pAnchor != null)
        {
            // Builds a line callout to the anchor with no leader tolerance, accent bar or border;
            // the edited symbol is then written back to the element.
            ILineCallout pCall = new LineCalloutClass();
            pCall.AnchorPoint = stPrm.pAnchor;
            pCall.LeaderTolerance = 0;
            pCall.AccentBar = null;
            pCall.Border = null;
            pCall.Style = esriLineCalloutStyle.esriLCSBase;
            pTextSym.Background = (ITextBackground)pCall;
            pElem.Symbol = (ITextSymbol)pTextSym;
        }

        // These casts need the buffer to belong to an annotation class, and the insert needs an
        // INSERT cursor; the buffer is not cleared afterwards.
        IFeature pFeat = (IFeature)m_pFBuffer;
        IAnnotationFeature pAFeat = (IAnnotationFeature)pFeat;

        pAFeat.Annotation = (IElement)pFillElem;
        m_pFCursor.InsertFeature(m_pFBuffer);
    }

    //フィーチャクラスを検索する（ 空間＋属性 ）
    public bool SelectFCByGeometry(IGeometry pGeometry, string strSql, esriSpatialRelEnum enmSpaType, CursorType enmCursorType)
    {
        if (m_pFC == null)
        {
            // Returns false and leaves the stored cursor untouched when no class is bound or
            // INSERT is requested.
            return false;
        }

        if (enmCursorType == GeodatabaseElement.CursorType.INSERT)
        {
            return false;
        }

        if (m_pFCursor != null)
        {
            if (Marshal.IsComObject(m_pFCursor)) Marshal.FinalReleaseComObject(m_pFCursor);
            m_pFCursor = null;
            m_pCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        m_pSFilter.Geometry = pGeometry;
        // The spatial test always uses the field named Shape.
        m_pSFilter.GeometryField = "Shape";
        m_pSFilter.SpatialRel = enmSpaType;
        m_pSFilter.WhereClause = strSql;

        if (enmCursorType == GeodatabaseElement.CursorType.UPDATE)
        {
            m_pFCursor = m_pFC.Update(m_pSFilter, false);
        }
        else
        {
            m_pFCursor = m_pFC.Search(m_pSFilter, false);
        }

        m_pCursorType = enmCursorType;

        return true;
    }

    //フィーチャクラスを検索する（ 属性 ）
    public bool SelectFCBySql(string strSql, CursorType enmCursorType)
    {
        if (m_pFC == null)
        {
            return false;
        }

        if (enmCursorType == GeodatabaseElement.CursorType.INSERT)
        {
            return false;
        }

        if (m_pFCursor != null)
        {
            if (Marshal.IsComObject(m_pFCursor)) Marshal.FinalReleaseComObject(m_pFCursor);
            m_pFCursor = null;
            m_pCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        // Only the where clause changes here; the geometry set by SelectFCByGeometry stays on the
        // spatial filter but is not used.
        m_pQFilter.WhereClause = strSql;

        if (enmCursorType == GeodatabaseElement.CursorType.UPDATE)
        {
            m_pFCursor = m_pFC.Update(m_pQFilter, false);
        }
        else
        {
            m_pFCursor = m_pFC.Search(m_pQFilter, false);
        }

        m_pCursorType = enmCursorType;

        return true;
    }

    //フィーチャクラスを整列する
    public bool SortFC(string strFld1, bool blAscend1, string strFld2, bool blAscend2, string strSql)
    {
        if (m_pFC == null)
        {
            return false;
        }

        IQueryFilter pQF = null;

        // strSql and strFld2 must not be null because their Length is read; an empty strSql sorts
        // every feature.
        if (strSql.Length > 0)
        {
            pQF = new QueryFilterClass();
            pQF.WhereClause = strSql;
        }

        string strFld = strFld1;

        if (strFld2.Length > 0)
        {
            // Example: strFld1 "CODE" and strFld2 "NAME" give Fields "CODE,NAME", each with its
            // own direction.
            strFld = strFld + "," + strFld2;
        }

        ITableSort pTS = new TableSortClass();

        pTS.Fields = strFld;
        pTS.set_Ascending(strFld1, blAscend1);
        if (strFld2.Length > 0)
        {
            pTS.set_Ascending(strFld2, blAscend2);
        }
        pTS.QueryFilter = pQF;
        pTS.Table = (ITable)m_pFC;
        pTS.Sort(null);

        // The sorted rows replace the stored cursor directly, and m_pCursorType is not changed, so
        // ClearFC still reopens in the earlier mode.
        m_pFCursor = (IFeatureCursor)pTS.Rows;

        return true;
    }

    //テーブルを指定
    public void SetTbl(ITable pTbl, CursorType enmCursorType)
    {
        // Table counterpart of SetFC, with the same release, buffer and mode rules.
        m_pTbl = pTbl;

        if (m_pBuffer != null)
        {
            m_pBuffer = null;
        }

        if (m_pCursor != null)
        {
            if (Marshal.IsComObject(m_pCursor)) Marshal.FinalReleaseComObject(m_pCursor);
            m_pCursor = null;
            m_pTblCursorType = GeodatabaseElement.CursorType.SEARCH;
        }

        if (m_pTbl != null)
        {
            m_pBuffer = m_pTbl.CreateRowBuffer();

            if (enmCursorType == GeodatabaseElement.CursorType.INSERT)
            {
                m_pCursor = m_pTbl.Insert(true);
            }
            else if (enmCursorType == GeodatabaseElement.CursorType.UPDATE)
            {
                m_pCursor = m_pTbl.Update(null, false);
            }
            else
            {
                m_pCursor = m_pTbl.Search(null, false);
            }

            m_pTblCursorType = enmCursorType;
        }
    }

    //行を取得する
    public IRow GetRow()
    {
        // Returns null at the end; needs a search or update cursor from SetTbl.
        m_pRow = m_pCursor.NextRow();

        return m_pRow;
    }

    //行を追加する
    public void AddRow(bool clearBuffer = true)
    {
        // Requires INSERT mode and reuses one buffer, as AddFeature does.
        m_pCursor.InsertRow(m_pBuffer);

        if (clearBuffer == true)
        {
            ClearRowBuffer();
        }
    }

    //行バッファをクリアする
    public void ClearRowBuffer()
    {
        // Same reset rules as ClearFeatureBuffer.
        for (int i = 0 ; i < m_pBuffer.Fields.FieldCount; i++)
        {
            IField pFld = m_pBuffer.Fields.get_Field(i);

            if (pFld.Editable == true)
            {
                if (pFld.DefaultValue != null)
                {
                    m_pBuffer.set_Value(i, pFld.DefaultValue);
                }
                else
                {
                    if (pFld.IsNullable == true)
                    {
                        m_pBuffer.set_Value(i, null);
                    }
                }
            }
        }
    }

    //テーブルを全て削除する
    public void ClearTbl()
    {
        ICursor pTmpCur = m_pTbl.Update(null, false);
        IRow pRow = pTmpCur.NextRow();

        while(pRow != null)
        {
            pTmpCur.DeleteRow();

            pRow = pTmpCur.NextRow();
        }

        // Flush is called on the update cursor before it is released, and the release here runs
        // even when the table was empty.
        pTmpCur.Flush();

        if (Marshal.IsComObject(pTmpCur)) Marshal.FinalReleaseComObject(pTmpCur);
        pTmpCur = null;

        SetTbl(m_pTbl, m_pTblCursorType);
    }
}
