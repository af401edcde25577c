/*
 * Sets spatial references on ArcObjects polygons, simplifies them, merges them, splits ring
 * collections into polygons and copies geometries. CombinePolygons gathers cloned rings from every
 * input into one polygon and simplifies the result. PolygonsFromRings reads rings in order: each
 * positive-area ring starts a polygon, and the non-positive rings after it become that polygon's
 * holes, filtered by PolygonType. CombinePolygons returns null on any error, while the other two
 * methods log the error and rethrow it.
 */
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

/// <summary>
/// ArcObjects Geometrryå¦çã¯ã©ã¹
/// </summary>
public class clsAoGeometry
{
    #region Enum

    /// <summary>
    /// ãªã³ã°ç¨®å¥
    /// </summary>
    public enum RingType
    {
        INTERIOR,
        EXTERIOR,
    }

    /// <summary>
    /// ãªãªã´ã³ç¨®å¥
    /// </summary>
    public enum PolygonType
    {
        /// <summary>
        /// Keeps a finished polygon whose last added ring was interior, that is, one that has at
        /// least one hole.
        /// </summary>
        WITH_INTERIOR_RING,
        /// <summary>
        /// Keeps a finished polygon that received no interior ring after its exterior ring.
        /// </summary>
        WITH_EXTERIOR_RING,
        ALL,
    }

    #endregion

    #region Method

    /// <summary>
    /// è¤æ°ãã­ãã¯ãçµåãã
    /// </summary>
    /// <param name="pPolyCol">å¯¾è±¡ãã­ãã¯ãªã¹ã</param>
    /// <param name="pSR">ç©ºéåç§ç³»</param>
    /// <returns>çµåãã«ãªãã³ã°ãè¿½å ããçµæã®ãã­ãã¯</returns>
    public IPolygon CombinePolygons(System.Collections.Generic.List<IPolygon> pPolyCol, ISpatialReference pSR)
    {
        IGeometryCollection pGeoCol = null;
        IGeometry pGeo = null;
        ITopologicalOperator2 pTopOpe = null;

        try
        {
            foreach (IPolygon pPolygon in pPolyCol)
            {
                // ç©ºéåç§ç³»ãè¨­å®
                pGeo = pPolygon;
                // The spatial reference is set on the caller's polygon, and the Simplify below
                // also changes that polygon in place before it is cloned.
                pGeo.SpatialReference = pSR;

                // åã£ã¦±ãç¨»æª
                pTopOpe = (ITopologicalOperator2)pGeo;
                pTopOpe.IsKnownSimple = false;
                pTopOpe.Simplify();

                // The first clone becomes the accumulator, and later clones have their rings
                // appended, so every ring of every input is present for the final Simplify.
                if (pGeoCol == null)
                {
                    pGeoCol = (IGeometryCollection)((IClone)pPolygon).Clone();
                }
                else
                {
                    pGeoCol.AddGeometryCollection((IGeometryCollection)((IClone)pPolygon).Clone());
                }
            }

            // ç©ºéåç§ç³»ãè¨­å®
            pGeo = (IGeometry)pGeoCol;
            pGeo.SpatialReference = pSR;

            // åã£ã¦±ãç¨»æª
            pTopOpe = (ITopologicalOperator2)pGeoCol;
            pTopOpe.IsKnownSimple = false;
            pTopOpe.Simplify();

            return (IPolygon)pGeoCol;
        }
        catch (System.Runtime.InteropServices.COMException ex)
        {
            System.Diagnostics.Debug.WriteLine(ex.Message + ex.StackTrace);
            return null;
        }
        catch(Exception ex)
        {
            System.Diagnostics.Debug.WriteLine(ex.Message + ex.StackTrace);
            return null;
        }
    }

    /// <summary>
    /// ãªã³ã°ãããªãªã´ã³ãçæãã
    /// </summary>
    /// <param name="pRingCol">å¯¾è±¡ãªã³ã°ã</param>
    /// <param name="enmType">çæãã­ãã¯ã¿ã¤ã</param>
    /// <returns>ãªãªã´ã³ã</returns>
    public IGeometryCollection PolygonsFromRings(IGeometryCollection pRingCol, clsAoGeometry.PolygonType enmType)
    {
        int i = 0;
        IGeometryCollection pPolyCol = null;
        IGeometry pGeo = null;
        ITopologicalOperator pTopOpe = null;
        ISpatialReference pSR = null;
        object Missing = System.Type.Missing;

        try
        {
            // åã£ã¦±ãç¨»æª
            ITopologicalOperator2 pTopOpe2 = (ITopologicalOperator2)pRingCol;
            pTopOpe2.IsKnownSimple = false;
            pTopOpe2.Simplify();

            int intCount = pRingCol.GeometryCount;
            IGeometryCollection pGBagCol = new GeometryBagClass();

            // Holds the type of the last ring added to the current polygon: EXTERIOR when a
            // polygon starts, and INTERIOR once a non-positive ring follows.
            clsAoGeometry.RingType enmRType = RingType.EXTERIOR;

            for (i = 0; i <= intCount - 1; i++)
            {
                pSR = pRingCol.get_Geometry(i).SpatialReference;
                // The ring is cloned, so pRingCol keeps its own rings; the sign of the clone's
                // Area decides whether it opens a new polygon or becomes a hole.
                IArea pArea = (IArea)((IClone)pRingCol.get_Geometry(i)).Clone();

                if (pArea.Area > 0)
                {
                    // The finished polygon is filtered by enmType and enmRType before a new one
                    // starts. Example: areas +100, -10, +50 with WITH_INTERIOR_RING: ring 0 opens
                    // A, ring 1 sets INTERIOR, and ring 2 finds INTERIOR, so A is simplified and
                    // bagged before B opens.
                    if (pPolyCol != null)
                    {
                        if ((enmType == PolygonType.WITH_INTERIOR_RING & enmRType == RingType.INTERIOR) || (enmType == PolygonType.WITH_EXTERIOR_RING & enmRType == RingType.EXTERIOR) || (enmType == PolygonType.ALL))
                        {
                            pTopOpe.Simplify();
                            pGBagCol.AddGeometry((IGeometry)pPolyCol, ref Missing, ref Missing);
                        }
                    }

                    pPolyCol = new PolygonClass();
                    pGeo = (IGeometry)pPolyCol;
                    pGeo.SpatialReference = pSR;
                    pTopOpe = (ITopologicalOperator)pPolyCol;
                    enmRType = RingType.EXTERIOR;
                }
                else
                {
                    enmRType = RingType.INTERIOR;
                }

                // The first ring must have a positive area; otherwise pPolyCol is still null here,
                // and the throw is logged and rethrown.
                pPolyCol.AddGeometry((IGeometry)pArea, ref Missing, ref Missing);
            }

            // The last polygon is added without the enmType check, so in the example above B is
            // kept as well.
            if (pPolyCol != null)
            {
                pTopOpe.Simplify();
                pGBagCol.AddGeometry((IGeometry)pPolyCol, ref Missing, ref Missing);
            }

            // The bag takes the spatial reference of the last ring read; with no rings, the bag is
            // empty and this reference is null.
            pGeo = (IGeometry)pGBagCol;
            pGeo.SpatialReference = pSR;

            return pGBagCol;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("ãªãªã´ã³ã®çææã«ã¨ã©ã¼ãçºçãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("ãªãªã´ã³ã®çææã«ã¨ã©ã¼ãçºçãã¾ããã");
            throw;
        }
    }

    /// <summary>
    /// ã¸ãªã¡ããªã¼ã®è¤è£½ãè¿ã
    /// </summary>
    /// <param name="pGeometry">å¯¾è±¡ã¸ãªã¡ããªã¼</param>
    /// <returns>è¤è£½ãããã¸ãªã¡ããªã¼</returns>
    public IGeometry CloneGeometry(IGeometry pGeometry)
    {
        try
        {
            // A geometry that does not implement IClone fails this cast with InvalidCastException,
            // which is logged and rethrown.
            IClone pClone = (IClone)pGeometry;
            return (IGeometry)(pClone.Clone());
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            System.Diagnostics.Debug.WriteLine("ã¸ãªã¡ããªã¼ã®è¤è£½æã«ã¨ã©ã¼ãçºçãã¾ããã");
            throw;
        }
        catch (Exception)
        {
            System.Diagnostics.Debug.WriteLine("ã¸ãªã¡ããªã¼ã®è¤è£½æã«ã¨ã©ã¼ãçºçãã¾ããã");
            throw;
        }
    }

    #endregion

}
