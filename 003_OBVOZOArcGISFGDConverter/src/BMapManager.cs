/*
 * Holds a set of layer definitions keyed by name; each has a geometry type, an alias and an
 * ordered list of field definitions that pair a TagName with a field name, type and size. Callers
 * build FieldConfig objects, add them to an XMLConfig, then register that XMLConfig with
 * BMapManager.
 */
using System;
using System.Collections.Generic;




using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Catalog;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;



namespace OBVOZO.ArcGIS.FGDConverter
{
    public class BMapManager
    {
        public Dictionary<string, XMLConfig> XMLConfig = new Dictionary<string, XMLConfig>();
        public void Add(XMLConfig xmlConfig)
        {
            // Dictionary.Add throws ArgumentException when another config already uses this Name,
            // so names must be unique. The key is read only here, so renaming a config afterwards
            // leaves it under its old key.
            XMLConfig.Add(xmlConfig.Name, xmlConfig);
        }
    }

    public class XMLConfig
    {
        public string Name = "";
        public ESRI.ArcGIS.Geometry.esriGeometryType GeometryType;
        public List<FieldConfig> Fields = new List<FieldConfig>();
        public string AliasName = "";

        public XMLConfig(string name,ESRI.ArcGIS.Geometry.esriGeometryType geometryType,string aliasname)
        {
            this.Name = name;
            this.GeometryType = geometryType;
            this.AliasName = aliasname;
        }

        public void Add(FieldConfig field)
        {
            // Fields keep insertion order, and duplicates are not checked.
            this.Fields.Add(field);
        }
    }

    public class FieldConfig
    {
        public string TagName;
        public string FieldName;
        public ESRI.ArcGIS.Geodatabase.esriFieldType Type;
        public int Length;
        public int Scale;

        public FieldConfig(string TagName, string fieldName, ESRI.ArcGIS.Geodatabase.esriFieldType type, int length)
        {
            this.TagName = TagName;
            this.FieldName = fieldName;
            this.Type = type;
            // Scale stays 0 with this constructor.
            this.Length = length;
        }

        public FieldConfig(string TagName, string fieldName, ESRI.ArcGIS.Geodatabase.esriFieldType type, int precision,int scale)
        {
            this.TagName = TagName;
            this.FieldName = fieldName;
            this.Type = type;
            // Precision is stored in Length, so Length holds the precision for configs built with
            // this constructor.
            this.Length = precision;
            this.Scale = scale;
        }
    }
}
