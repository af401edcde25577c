/*
 * Maps one tag name to a geodatabase field name, field type and size.
 */
using ESRI.ArcGIS.Geodatabase;

namespace OBVOZO.ArcGIS.KibanConverter;

public class FieldConfig
{
    public string TagName;
    public string FieldName;
    public esriFieldType Type;
    /// <summary>
    /// Holds the length when built by the first constructor, or the precision when built by the
    /// second.
    /// </summary>
    public int Length;
    /// <summary>
    /// Only the second constructor sets this, so it stays 0 otherwise.
    /// </summary>
    public int Scale;

    public FieldConfig(string TagName, string fieldName, esriFieldType type, int length)
    {
        this.TagName = TagName;
        FieldName = fieldName;
        Type = type;
        Length = length;
    }

    public FieldConfig(string TagName, string fieldName, esriFieldType type, int precision, int scale)
    {
        this.TagName = TagName;
        FieldName = fieldName;
        Type = type;
        Length = precision;
        Scale = scale;
    }
}
