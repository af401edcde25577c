/*
 * Converts between ArcGIS spatial reference objects and short text labels for coordinate systems.
 * SpatialRefernce2String writes a JGD 2000 label (geographic or numbered plane) or else the
 * factory code. String2SpatialRefernce reads those labels back, along with Tokyo datum, WGS 84 and
 * bare numeric codes, and builds the matching system through a spatial reference factory. Both
 * methods log exceptions through clsCommon.Message.AddError instead of throwing, so a failure
 * gives the caller an empty string or a null reference. IsJGD2000 classifies a reference by
 * factory code alone.
 */
using ESRI.ArcGIS.Geometry;
using System;

namespace OBVOZO.ArcGIS.GXMLConverter
{

	internal class ModMain
	{

		/// <summary>
		/// JGD 2000 is found by a substring test on the name, so only names containing JGD2000 or
		/// JGD_2000 get a label; every other reference gets its factory code as decimal text, for
		/// example "4326".
		/// </summary>
		public static string SpatialRefernce2String(ISpatialReference pSpRef)
		{
			string SpatialRefernce2StringRet = "";
			try
			{
				int EPSGCode = pSpRef.FactoryCode;
				if (pSpRef.Name.IndexOf("JGD2000") >= 0 || pSpRef.Name.IndexOf("JGD_2000") >= 0)
				{
					if (pSpRef is IGeographicCoordinateSystem)
					{
						SpatialRefernce2StringRet = "JGD 2000 / (B, L)";
					}
					else
					{
						// The plane number is the factory code minus 2442, so code 2452 gives "JGD
						// 2000 / 10 (X, Y)".
						SpatialRefernce2StringRet = "JGD 2000 / " + (EPSGCode - 2442) + " (X, Y)";
					}
				}
				else
				{
					SpatialRefernce2StringRet = pSpRef.FactoryCode.ToString();
				}
			}
			catch (Exception ex)
			{
				// Any failure here is logged and leaves the result as the empty string.
				clsCommon.Message.AddError(-1, ex.ToString());
			}

			return SpatialRefernce2StringRet;
		}

		/// <summary>
		/// Unlike SpatialRefernce2String, this tests only the factory code: 4612, or any code from
		/// 2443 to 2461 inclusive, returns true.
		/// </summary>
		public static bool IsJGD2000(ISpatialReference pSpRef)
		{
			if (pSpRef.FactoryCode == 4612)
				return true;
			else if (pSpRef.FactoryCode>=2443 && pSpRef.FactoryCode<=2461)
				return true;
			else
				return false;
		}

		/// <summary>
		/// Matches the trimmed, upper-cased text in this order: leading digit, TD, JGD 2000 or
		/// JGD2000, then WGS 84 or WGS84; any other text, or a known prefix with an out-of-range
		/// zone, ends as an UnknownCoordinateSystem.
		/// </summary>
		public static ISpatialReference String2SpatialRefernce(string SpRefStr)
		{
			ISpatialReference pSpatialRefernce = null;
			try
			{
				ISpatialReferenceFactory2 SpatialRefFactory = new SpatialReferenceEnvironment();
				string strCRS = SpRefStr.Trim().ToUpper();
				// An empty or all-blank string throws here on strCRS[0]; the outer catch logs it
				// and the method returns null rather than an UnknownCoordinateSystem.
				if (strCRS[0] >= '0' && strCRS[0] <= '9')
				{
					// Val reads the leading number and stops at the first character that cannot
					// continue it, so "2451 X" gives 2451.
					int iCode = (int)Microsoft.VisualBasic.Conversion.Val(strCRS);
					try
					{
						// The geographic factory is tried first and its exception is swallowed, so
						// a projected code falls through to the next attempt.
						pSpatialRefernce = SpatialRefFactory.CreateGeographicCoordinateSystem(iCode);
					}
					catch { }
					if (pSpatialRefernce == null)
					{	
						try
						{
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem(iCode);
						}
						catch { }
						if (pSpatialRefernce == null)
						{
							pSpatialRefernce = new UnknownCoordinateSystem();
						}
					}
				}

				else if (strCRS.StartsWith("TD", StringComparison.Ordinal))
				{
					// The zone text starts after the first slash past the prefix; with no slash
					// IndexOf gives -1 and iCS becomes 0, so the whole string is searched. X and Y
					// pick a plane, E and N pick a UTM zone, and neither picks the geographic
					// system.
					int iCS = strCRS.IndexOf("/", 2) + 1;
					if (strCRS.IndexOf("X", iCS) >0 && strCRS.IndexOf("Y", iCS) >0)
					{
						int numc = (int)Microsoft.VisualBasic.Conversion.Val(strCRS.Substring(iCS));
						if (numc >= 1 && numc <= 19)
						{
							// Planes 1 to 19 map onto consecutive enum values, so "TD / 3 (X, Y)"
							// gives TokyoJapan_1 plus 2.
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem((int)(esriSRProjCSType.esriSRProjCS_TokyoJapan_1) + numc - 1);
						}
					}
					else if (strCRS.IndexOf("E", iCS) > 0 && strCRS.IndexOf("N", iCS) > 0)
					{
						int numc = (int)Microsoft.VisualBasic.Conversion.Val(strCRS.Substring(iCS));
						if ( numc >= 51 && numc <= 56)
						{
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem((int)(esriSRProjCS2Type.esriSRProjCS_Tokyo_UTM_zone_51N) + numc - 51);
						}
					}
					else
					{
						pSpatialRefernce = (ISpatialReference)SpatialRefFactory.CreateGeographicCoordinateSystem((int)(esriSRGeoCSType.esriSRGeoCS_Tokyo));
					}
				}

				else if ( strCRS.StartsWith("JGD 2000", StringComparison.Ordinal)  || strCRS.StartsWith("JGD2000", StringComparison.Ordinal))
				{
					// A label from SpatialRefernce2String such as "JGD 2000 / 10 (X, Y)" parses to
					// Plane_I plus 9, while "JGD 2000 / (B, L)" has no X, Y, E or N after the
					// slash and falls to the geographic system.
					int iCS = strCRS.IndexOf("/", 7) + 1;
					if (strCRS.IndexOf("X", iCS) > 0 && strCRS.IndexOf("Y", iCS) > 0)
					{
						int numc = (int)Microsoft.VisualBasic.Conversion.Val(strCRS.Substring(iCS));
						if (numc >= 1 && numc <= 19)
						{
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem((int)(esriSRProjCS4Type.esriSRProjCS_JGD2000_Japan_Plane_I) + numc - 1);
						}
					}
					else if (strCRS.IndexOf("E", iCS) > 0 && strCRS.IndexOf("N", iCS) > 0)
					{
						int numc = (int)Microsoft.VisualBasic.Conversion.Val(strCRS.Substring(iCS));
						if (numc >= 51 && numc <= 55)
						{
							// Zones 51 to 55 are consecutive codes from 3097, so zone 53 gives
							// 3099.
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem(3097 + numc - 51);
						}
						else if (numc == 56)
						{
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem(102150);
						}
					}
					else
					{
						pSpatialRefernce = (ISpatialReference)SpatialRefFactory.CreateGeographicCoordinateSystem((int)(esriSRGeoCS3Type.esriSRGeoCS_JapanGeodeticDatum2000));
					}
				}

				else if ( strCRS.StartsWith("WGS 84", StringComparison.Ordinal)  || strCRS.StartsWith("WGS84", StringComparison.Ordinal))
				{
					int iCS = strCRS.IndexOf("/", 5) + 1;
					if (strCRS.IndexOf("E", iCS) > 0 && strCRS.IndexOf("N", iCS) > 0)
					{
						int numc = (int)Microsoft.VisualBasic.Conversion.Val(strCRS.Substring(iCS));
						if (numc >= 51 && numc <= 56)
						{
							pSpatialRefernce = SpatialRefFactory.CreateProjectedCoordinateSystem((int)(esriSRProjCSType.esriSRProjCS_WGS1984UTM_51N) + numc - 51);
						}
					}
					else
					{
						pSpatialRefernce = (ISpatialReference)SpatialRefFactory.CreateGeographicCoordinateSystem((int)(esriSRGeoCSType.esriSRGeoCS_WGS1984));
					}
				}

				if (pSpatialRefernce == null)
				{
					pSpatialRefernce = new UnknownCoordinateSystem();
				}
			}
			catch (Exception ex)
			{
				clsCommon.Message.AddError(-1, ex.ToString());
			}

			return pSpatialRefernce;
		}
	}
}
