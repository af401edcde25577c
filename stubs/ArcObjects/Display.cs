// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Display (色、文字記号、引出線、記号の集まり)
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Display
{
    public class RgbColorClass : IRgbColor
    {
        public int Red { get; set; }
        public int Green { get; set; }
        public int Blue { get; set; }
        public bool UseWindowsDithering { get; set; }
    }

    public class TextSymbolClass : IFormattedTextSymbol, ICharacterOrientation, IMask, ESRI.ArcGIS.esriSystem.IClone
    {
        /// <summary>
        /// MemberwiseClone is shallow, so Color, Font and Background stay shared with the original,
        /// whereas ArcObjects clones give an independent copy.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IClone Clone() { return (TextSymbolClass)MemberwiseClone(); }
        public object Font { get; set; }
        public double Size { get; set; } = 10;
        public IColor Color { get; set; }
        public esriTextHorizontalAlignment HorizontalAlignment { get; set; }
        public esriTextVerticalAlignment VerticalAlignment { get; set; }
        public string Text { get; set; }
        public ITextBackground Background { get; set; }
        public double CharacterSpacing { get; set; }
        public bool CJKCharactersRotation { get; set; }
        public esriMaskStyle MaskStyle { get; set; }
        public double MaskSize { get; set; }
    }
    public class TextSymbol : TextSymbolClass { }

    public class LineCalloutClass : ILineCallout
    {
        public esriLineCalloutStyle Style { get; set; }
        public IPoint AnchorPoint { get; set; }
        public double LeaderTolerance { get; set; }
        public object AccentBar { get; set; }
        public object Border { get; set; }
    }

    public class SymbolCollectionClass : ISymbolCollection2
    {
        private readonly Dictionary<int, ISymbol> m_Symbols = new Dictionary<int, ISymbol>();
        public object Add(ISymbol symbol) { int id = m_Symbols.Count; m_Symbols[id] = symbol; return id; }
        public ISymbol get_Symbol(int id) { ISymbol s; return m_Symbols.TryGetValue(id, out s) ? s : null; }
        internal IEnumerable<int> Ids { get { return m_Symbols.Keys; } }
        public void set_Symbol(int id, ISymbol value) { m_Symbols[id] = value; }
    }
    public class SymbolCollection : SymbolCollectionClass { }
}
