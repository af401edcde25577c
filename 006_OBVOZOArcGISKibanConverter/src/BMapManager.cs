/*
 * Stores XMLConfig entries keyed by Name, and adding a duplicate Name throws ArgumentException.
 */
using System.Collections.Generic;

namespace OBVOZO.ArcGIS.KibanConverter;

public class BMapManager
{
    public Dictionary<string, XMLConfig> XMLConfig = [];
    public void Add(XMLConfig xmlConfig)
    {
        XMLConfig.Add(xmlConfig.Name, xmlConfig);
    }
}
