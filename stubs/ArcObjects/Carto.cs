// ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Carto。レイヤ、レイヤ ファイル (この代用品自身の読める JSON 形式:
// {"Type":"FeatureLayer","Name":…,"Workspace":…,"WorkspaceFactory":…,"FeatureClass":…,"Symbol":…} / GroupLayer は "Layers")、
// アノテーション (フィーチャクラスに文字列・フォント・サイズ・角度として書く)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;

namespace ESRI.ArcGIS.Carto
{
    public class FeatureLayerClass : IFeatureLayer
    {
        public string Name { get; set; }
        public IFeatureClass FeatureClass { get; set; }
        internal object Symbol;
        public IEnvelope AreaOfInterest { get { return FeatureClass == null ? new EnvelopeClass() : ((IGeoDataset)FeatureClass).Extent; } }
    }
    public class FeatureLayer : FeatureLayerClass { }

    public class GroupLayerClass : IGroupLayer
    {
        internal readonly List<ILayer> Layers = new List<ILayer>();
        public string Name { get; set; }
        public void Add(ILayer layer) { Layers.Add(layer); }
        public IEnvelope AreaOfInterest
        {
            get { EnvelopeClass e = new EnvelopeClass(); foreach (ILayer l in Layers) e.Union(l.AreaOfInterest); return e; }
        }
    }

    public class AnnotationLayerClass : FeatureLayerClass, IAnnotationLayer { }

    /// <summary>レイヤ ファイル (.lyr)</summary>
    public class LayerFileClass : ILayerFile
    {
        private string Filename;
        public ILayer Layer { get; set; }
        public void Open(string path)
        {
            if (!File.Exists(path)) throw new System.Runtime.InteropServices.COMException("レイヤ ファイルがありません: " + path);
            Filename = path;
            // The file is parsed as this stub's JSON. ArcGIS reads binary .lyr files, and such a
            // file fails to parse here.
            Layer = FromJson(JObject.Parse(File.ReadAllText(path)));
        }
        public void New(string path) { Filename = path; Layer = null; }
        public void ReplaceContents(ILayer layer) { Layer = layer; }
        public void Save() { SaveAs(Filename); }
        public void SaveAs(string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllText(path, ToJson(Layer).ToString(Formatting.Indented));
            Filename = path;
        }
        public void Close() { Layer = null; }

        private static JObject ToJson(ILayer l)
        {
            GroupLayerClass g = l as GroupLayerClass;
            if (g != null) return new JObject { ["Type"] = "GroupLayer", ["Name"] = g.Name, ["Layers"] = new JArray(g.Layers.Select(ToJson)) };
            FeatureLayerClass f = (FeatureLayerClass)l;
            JObject o = new JObject { ["Type"] = "FeatureLayer", ["Name"] = f.Name };
            if (f.FeatureClass != null)
            {
                IDataset ds = (IDataset)f.FeatureClass;
                o["Workspace"] = ds.Workspace.PathName;
                o["WorkspaceFactory"] = WorkspaceClass.FactoryProgID(ds.Workspace.WorkspaceFactory);
                o["FeatureClass"] = ds.Name;
            }
            o["Symbol"] = f.Symbol == null ? null : JToken.FromObject(f.Symbol);
            return o;
        }

        private static ILayer FromJson(JObject o)
        {
            if ((string)o["Type"] == "GroupLayer")
            {
                GroupLayerClass g = new GroupLayerClass { Name = (string)o["Name"] };
                foreach (JObject c in (JArray)o["Layers"] ?? new JArray()) g.Add(FromJson(c));
                return g;
            }
            FeatureLayerClass f = new FeatureLayerClass { Name = (string)o["Name"], Symbol = o["Symbol"] != null && o["Symbol"].Type != JTokenType.Null ? o["Symbol"].ToObject<object>() : null };
            if (o["FeatureClass"] != null && o["Workspace"] != null)
            {
                IWorkspace ws = WorkspaceFactoryBase.ByProgID((string)o["WorkspaceFactory"]).OpenFromFile((string)o["Workspace"], 0);
                f.FeatureClass = ((IFeatureWorkspace)ws).OpenFeatureClass((string)o["FeatureClass"]);
            }
            return f;
        }
    }
    public class LayerFile : LayerFileClass { }

    /// <summary>文字要素: 文字列・記号・位置</summary>
    public class TextElementClass : ITextElement, IElement, ISymbolCollectionElement, IGroupSymbolElement, ITransform2D
    {
        public void Rotate(IPoint origin, double rotationAngle) { if (Geometry != null) ((ITransform2D)Geometry).Rotate(origin, rotationAngle); Angle += rotationAngle * 180 / Math.PI; }
        /// <summary>回転の角度 (度)</summary>
        internal double Angle;
        public void Move(double dx, double dy) { if (Geometry != null) ((ITransform2D)Geometry).Move(dx, dy); }
        public string Text { get; set; }
        public ITextSymbol Symbol { get; set; }
        public bool ScaleText { get; set; }
        public IGeometry Geometry { get; set; }
        public string FontName { get; set; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public double CharacterSpacing { get; set; }
        public double Size { get; set; }
        public IColor Color { get; set; }
        public esriTextHorizontalAlignment HorizontalAlignment { get; set; }
        public esriTextVerticalAlignment VerticalAlignment { get; set; }
        public int SymbolID { get; set; }
    }
    public class TextElement : TextElementClass { }

    public class LabelEngineLayerPropertiesClass : ILabelEngineLayerProperties2, IAnnotateLayerProperties
    {
        public ITextSymbol Symbol { get; set; } = new ESRI.ArcGIS.Display.TextSymbolClass();
        public IFeatureLayer FeatureLayer { get; set; }
        public bool DisplayAnnotation { get; set; }
        public esriLabelWhichFeatures LabelWhichFeatures { get; set; }
        public bool CreateUnplacedElements { get; set; }
        public bool UseOutput { get; set; }
        public bool FeatureLinked { get; set; }
        public object GraphicsContainer { get; set; }
        public string Class { get; set; }
    }
    public class LabelEngineLayerProperties : LabelEngineLayerPropertiesClass { }

    public class AnnotateLayerPropertiesCollectionClass : IAnnotateLayerPropertiesCollection
    {
        internal readonly List<IAnnotateLayerProperties> Items = new List<IAnnotateLayerProperties>();
        public int Count { get { return Items.Count; } }
        public void Add(IAnnotateLayerProperties item) { Items.Add(item); }
        public void Clear() { Items.Clear(); }
    }
    public class AnnotateLayerPropertiesCollection : AnnotateLayerPropertiesCollectionClass { }

    public class GraphicsLayerScaleClass : IGraphicsLayerScale
    {
        public double ReferenceScale { get; set; }
        public esriUnits Units { get; set; }
    }
    public class GraphicsLayerScale : GraphicsLayerScaleClass { }

    /// <summary>アノテーション フィーチャクラスの既定のフィールド</summary>
    public class AnnotationFeatureClassDescriptionClass : FeatureClassDescriptionClass
    {
        public override IFields RequiredFields
        {
            get
            {
                IFieldsEdit fs = (IFieldsEdit)base.RequiredFields;
                IGeometryDefEdit gd = new GeometryDefClass();
                gd.GeometryType_2 = esriGeometryType.esriGeometryPoint;
                ((IFieldEdit)fs.get_Field(1)).GeometryDef_2 = gd;
                // Only text, font name, font size, angle and symbol ID are added. The ArcGIS
                // description has further annotation fields, such as Element, Status, Bold and
                // Italic.
                foreach (KeyValuePair<string, esriFieldType> kv in AnnotationFields)
                {
                    IFieldEdit f = new FieldClass();
                    f.Name_2 = kv.Key; f.Type_2 = kv.Value; f.Length_2 = kv.Value == esriFieldType.esriFieldTypeString ? 255 : 0;
                    fs.AddField(f);
                }
                return fs;
            }
        }
        public override esriFeatureType FeatureType { get { return esriFeatureType.esriFTAnnotation; } }
        internal static readonly KeyValuePair<string, esriFieldType>[] AnnotationFields =
        {
            new KeyValuePair<string, esriFieldType>("TextString", esriFieldType.esriFieldTypeString),
            new KeyValuePair<string, esriFieldType>("FontName", esriFieldType.esriFieldTypeString),
            new KeyValuePair<string, esriFieldType>("FontSize", esriFieldType.esriFieldTypeDouble),
            new KeyValuePair<string, esriFieldType>("Angle", esriFieldType.esriFieldTypeDouble),
            new KeyValuePair<string, esriFieldType>("SymbolID", esriFieldType.esriFieldTypeInteger),
        };
    }
    public class AnnotationFeatureClassDescription : AnnotationFeatureClassDescriptionClass { }

    /// <summary>アノテーション レイヤを作る: 点のアノテーション フィーチャクラス (参照縮尺とマスクの大きさは記号に持つ)</summary>
    public class FDOGraphicsLayerFactoryClass : IAnnotationLayerFactory
    {
        /// <summary>
        /// Annotation properties, reference scale, link flags, instance CLSID, overposter and
        /// auto-create are ignored. ArcGIS uses them to set up annotation classes and the reference
        /// scale.
        /// </summary>
        public IAnnotationLayer CreateAnnotationLayer(IFeatureWorkspace workspace, IFeatureDataset featureDataset, string name, IGeometryDef geometryDef, UID instanceCLSID,
            IAnnotateLayerPropertiesCollection annoProperties, IGraphicsLayerScale referenceScale, ISymbolCollection symbolCollection,
            bool featureLinked, bool linkWithNewFeatures, bool useSymbolTable, bool autoCreate, object overposter, string configKeyword)
        {
            IFields fields = new AnnotationFeatureClassDescriptionClass().RequiredFields;
            IGeometryDefEdit gd = new GeometryDefClass();
            // The shape is always a point here, while ArcGIS annotation feature classes store
            // polygon shapes.
            gd.GeometryType_2 = esriGeometryType.esriGeometryPoint;
            gd.SpatialReference_2 = geometryDef != null ? geometryDef.SpatialReference : null;
            gd.HasZ_2 = geometryDef != null && geometryDef.HasZ;
            ((IFieldEdit)fields.get_Field(1)).GeometryDef_2 = gd;
            IFeatureClass fc = featureDataset != null
                ? featureDataset.CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTAnnotation, "Shape", configKeyword)
                : workspace.CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTAnnotation, "Shape", configKeyword);
            SymbolCollectionClass symbols = symbolCollection as SymbolCollectionClass;
            if (symbols != null)
            {
                ((TableClass)fc).D.Symbols = symbols.Ids.Select(id => { IMask m = symbols.get_Symbol(id) as IMask; ITextSymbol t = symbols.get_Symbol(id) as ITextSymbol; return new SymbolData { Id = id, Size = t == null ? 0 : t.Size, MaskStyle = m == null ? null : m.MaskStyle.ToString(), MaskSize = m == null ? 0 : m.MaskSize }; }).ToList();
                ((TableClass)fc).Ws.Save();
            }
            return new AnnotationLayerClass { Name = name, FeatureClass = fc };
        }
    }
    public class FDOGraphicsLayerFactory : FDOGraphicsLayerFactoryClass { }
}
