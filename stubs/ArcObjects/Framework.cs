// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Framework のスタイル ギャラリー。描画系 (スタイル ファイルの記号) は再現しない:
// 追加されたスタイル ファイルを覚えるだけで、項目は返さない。
using System.Collections.Generic;
using ESRI.ArcGIS.Display;

namespace ESRI.ArcGIS.Framework
{
    public class StyleGalleryClass : IStyleGallery, IStyleGalleryStorage
    {
        private readonly List<string> m_Files = new List<string>();
        public string DefaultStylePath { get { return System.AppDomain.CurrentDomain.BaseDirectory; } }
        public void AddFile(string path) { m_Files.Add(path); }
        /// <summary>
        /// Returns no items even after AddFile, whereas ArcGIS enumerates the style files' items.
        /// </summary>
        public IEnumStyleGalleryItem get_Items(string ClassName, string styleSet, string category) { return new EnumStyleGalleryItemClass(); }
    }

    public class EnumStyleGalleryItemClass : IEnumStyleGalleryItem
    {
        public IStyleGalleryItem Next() { return null; }
        public void Reset() { }
    }
}
