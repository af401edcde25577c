/*
 * Describes one output class by its name, geometry type and alias, plus field definitions that Add
 * appends.
 */
using ESRI.ArcGIS.Geometry;
using System.Collections.Generic;

namespace OBVOZO.ArcGIS.KibanConverter;

public class XMLConfig
{
    public string Name = "";
    public esriGeometryType GeometryType;
    /// <summary>
    /// Fields keep the order of Add calls, and duplicates are not rejected.
    /// </summary>
    public List<FieldConfig> Fields = [];
    public string AliasName = "";

    public XMLConfig(string name, esriGeometryType geometryType, string aliasname)
    {
        Name = name;
        GeometryType = geometryType;
        AliasName = aliasname;
    }
    public void Add(FieldConfig field)
    {
        Fields.Add(field);
    }
}
