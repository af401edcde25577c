/*
 * Fetches symbols and colours from ArcGIS style files and builds RGB colours.
 * GetSymbolFromStyleGallery and GetColorFromStyleGallery both call GetItemFromStyleGallery, which
 * loads the style file into a new style gallery and looks in one class and category for the item
 * with the given name. The two callers cast the item to ISymbol or IColor and return null when no
 * item matches. Every method is static and keeps no state between calls.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;

/// <summary>
/// ArcObjectsã·ã³ãã«å¦çã¯ã©ã¹
/// </summary>
public class clsAoSymbol
{
    #region Method

    /// <summary>
    /// ã¹ã¿ã¤ã«ã®ã·ã³ãã«ãåå¾ãã
    /// </summary>
    /// <param name="strStylePath">ã¹ã¿ã¤ã«ãã¡ã¤ã«ãã¹</param>
    /// <param name="strClassName">ã¯ã©ã¹å</param>
    /// <param name="strCategory">ã«ãã´ãªã¼å</param>
    /// <param name="strItem">ã¢ã¤ãã åã·ã³ãã«å</param>
    /// <returns>ã¹ã¿ã¤ã«ã®ã·ã³ãã«</returns>
    public static ISymbol GetSymbolFromStyleGallery(string strStylePath, string strClassName, string strCategory, string strItem)
    {
        try
        {
            IStyleGalleryItem pSGItem = GetItemFromStyleGallery(strStylePath, strClassName, strCategory, strItem);
            if (pSGItem == null) return null;

            // An item whose content is not a symbol fails this cast, and the exception is logged
            // and rethrown.
            ISymbol pSym = (ISymbol)pSGItem.Item;

            return pSym;
        }
        catch (Exception ex)
        {
            System.Diagnostics.Debug.WriteLine("ã¹ã¿ã¤ã«ã®ã·ã³ãã«ãåå¾ã®å¤±æãã¾ããã¨ã©ã¼:" + ex.Message);
            throw;
        }
    }

    /// <summary>
    /// ã¹ã¿ã¤ã«ã®ã«ã©ã¼ãåå¾ãã
    /// </summary>
    /// <param name="strStylePath">ã¹ã¿ã¤ã«ãã¡ã¤ã«ãã¹</param>
    /// <param name="strCategory">ã«ãã´ãªã¼å</param>
    /// <param name="strItem">ã¢ã¤ãã åã«ã©ã¼å</param>
    /// <returns>ã¹ã¿ã¤ã«ã®ã·ã³ãã«</returns>
    public static IColor GetColorFromStyleGallery(string strStylePath, string strCategory, string strItem)
    {
        try
        {
            // Colours are always looked up in the style class "Colors".
            IStyleGalleryItem pSGItem = GetItemFromStyleGallery(strStylePath, "Colors", strCategory, strItem);
            if (pSGItem == null) return null;

            IColor pCol = (IColor)pSGItem.Item;

            return pCol;
        }
        catch (Exception ex)
        {
            System.Diagnostics.Debug.WriteLine("ã¹ã¿ã¤ã«ã®ã«ã©ã¼ãåå¾ã®å¤±æãã¾ããã¨ã©ã¼:" + ex.Message);
            throw;
        }
    }

    /// <summary>
    /// ã¹ã¿ã¤ã«ã®ã¢ã¤ãã ãåå¾ãã
    /// </summary>
    /// <param name="strStylePath">ã¹ã¿ã¤ã«ãã¡ã¤ã«ãã¹</param>
    /// <param name="strClassName">ã¯ã©ã¹å</param>
    /// <param name="strCategory">ã«ãã´ãªã¼å</param>
    /// <param name="strItem">ã¢ã¤ãã å</param>
    /// <returns>ã¹ã¿ã¤ã«ã®ã·ã³ãã«</returns>
    public static IStyleGalleryItem GetItemFromStyleGallery(string strStylePath, string strClassName, string strCategory, string strItem)
    {
        IStyleGallery pStyleGallery = null;
        IStyleGalleryStorage pStyleGalleryStorage = null;
        IEnumStyleGalleryItem pEnumStyleGalleryItem = null;

        try
        {
            Type pMyType = typeof(ESRI.ArcGIS.Framework.StyleGalleryClass);
            // The gallery is created from its type with Activator, so each call works on a new
            // gallery.
            pStyleGallery = (IStyleGallery)Activator.CreateInstance(pMyType);

            pStyleGalleryStorage = (IStyleGalleryStorage)pStyleGallery;

            // A bare file name has no directory part, so it is looked up under the gallery's
            // DefaultStylePath; any other path is added as given.
            if (String.IsNullOrEmpty(Path.GetDirectoryName(strStylePath)))
            {
                pStyleGalleryStorage.AddFile(pStyleGalleryStorage.DefaultStylePath + "\\" + strStylePath);
            }
            else
            {
                pStyleGalleryStorage.AddFile(strStylePath);
            }

            // The query uses strStylePath exactly as the caller passed it, not the prefixed path
            // given to AddFile.
            pEnumStyleGalleryItem = pStyleGallery.get_Items(strClassName, strStylePath, strCategory);
            pEnumStyleGalleryItem.Reset();

            IStyleGalleryItem pItem = pEnumStyleGalleryItem.Next();

            // A linear scan with an exact, case-sensitive name comparison: the first match ends
            // the loop, and reaching the end leaves pItem null, which is returned.
            while (pItem != null)
            {
                if (pItem.Name == strItem)
                {
                    break;
                }
                pItem = pEnumStyleGalleryItem.Next();
            }

            return pItem;
        }
        catch (Exception ex)
        {
            System.Diagnostics.Debug.WriteLine("ã¹ã¿ã¤ã«ã®ã¢ã¤ãã ãåå¾ã®å¤±æãã¾ããã¨ã©ã¼:" + ex.Message);
            throw;
        }
        finally
        {
            // The gallery, its storage interface and the enumerator are released on every exit;
            // the returned item is not released.
            if (Marshal.IsComObject(pStyleGallery)) Marshal.ReleaseComObject(pStyleGallery);
            if (Marshal.IsComObject(pStyleGalleryStorage)) Marshal.ReleaseComObject(pStyleGalleryStorage);
            if (Marshal.IsComObject(pEnumStyleGalleryItem)) Marshal.ReleaseComObject(pEnumStyleGalleryItem);
        }
    }

    /// <summary>
    /// RGBã«ã©ã¼ã®ä½æ
    /// </summary>
    /// <param name="myRed">èµ¤å¤åº¦</param>
    /// <param name="myGreen">ç·å¤åº¦</param>
    /// <param name="myBlue">éå¤åº¦</param>
    /// <returns>è²å¤åº¦</returns>
    public static IRgbColor CreateRGBColor(byte myRed, byte myGreen,
                                           byte myBlue)
    {
        IRgbColor rgb = new RgbColorClass();
        rgb.Red = myRed;
        rgb.Green = myGreen;
        rgb.Blue = myBlue;

        // Windows dithering is turned on for every colour this method creates.
        rgb.UseWindowsDithering = true;

        return rgb;
    }

    #endregion
}
