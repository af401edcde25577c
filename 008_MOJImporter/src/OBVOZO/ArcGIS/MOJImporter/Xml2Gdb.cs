/*
 * Extension methods that copy values read from XML into the fields of a geodatabase row buffer.
 * SelectSingleNodeFast runs an XPath query and returns the first match, or null. SetNodeRow reads
 * a matched child element's text and SetAttributeRow reads an attribute; each looks up the field
 * index by name and passes the prefixed text to SetRow. SetRow first resets the field, then parses
 * the text according to the field's type. A false result means the node, match or field was
 * missing, or the text failed to parse.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Schema;

using ESRI.ArcGIS.Geodatabase;

namespace OBVOZO.ArcGIS.MOJImporter
{
	 static class Xml2Gdb
	{

		/// <summary>単一のXMLエレメント検索</summary>
		/// <param name="node">ヘッダーノード</param>
		/// <param name="mgr">XmlNamespaceManager</param> 
		/// <returns>検索結果XPathNavigator</returns> 
		public static System.Xml.XPath.XPathNavigator SelectSingleNodeFast(this System.Xml.XPath.XPathNavigator node, string xpath, System.Xml.XmlNamespaceManager mgr)
		{
			// Returns the first match in document order; MoveNext must run before Current is
			// valid.
			System.Xml.XPath.XPathNodeIterator iter = node.Select(xpath, mgr);
			if (iter == null) return null;
			if (!iter.MoveNext()) return null;
			return iter.Current;
		}

		/// <summary>要素テキストを行に設定</summary>
		/// <param name="nodeHead">対象エレメント</param>
		/// <param name="name">対象エレメント名</param>
		/// <param name="mgr">XmlNamespaceManager</param> 
		/// <returns>bool</returns> 
		public static bool SetNodeRow(this System.Xml.XPath.XPathNavigator nodeHead,string name,System.Xml.XmlNamespaceManager mgr,ESRI.ArcGIS.Geodatabase.IRowBuffer row,string fldname,string pfx = "")
		{
			if (nodeHead == null) return false;
			System.Xml.XPath.XPathNavigator node = SelectSingleNodeFast(nodeHead, name, mgr);
			if (node == null) return false;
			// FindField returns -1 when no field has this name, so the row is left untouched.
			int pos = row.Fields.FindField(fldname);
			if (pos < 0) return false;
			// setvalue
			return SetRow(pfx + node.Value, row, pos);
		}

		/// <summary>属性値を行に設定</summary>
		/// <param name="node">対象エレメント</param>
		/// <param name="name">属性名</param>
		/// <returns>bool</returns> 
		public static bool SetAttributeRow(this System.Xml.XPath.XPathNavigator node,string name, ESRI.ArcGIS.Geodatabase.IRowBuffer row,string fldname, string pfx = "")
		{
			if (node == null) return false;
			int pos = row.Fields.FindField(fldname);
			if (pos < 0) return false;
			// setvalue
			return SetRow(pfx + node.GetAttribute(name, ""), row, pos);
		}
		public static bool SetRow(this string val,ESRI.ArcGIS.Geodatabase.IRowBuffer row,int pos)
		{
			if (pos < 0) return false;
			ESRI.ArcGIS.Geodatabase.IField fld =  row.Fields.get_Field(pos); 
			// The reset comes first so that empty text or a failed parse leaves the field cleared
			// rather than holding an earlier value.
			if (fld.IsNullable) row.set_Value(pos, DBNull.Value);
			else row.set_Value(pos, fld.DefaultValue);
			// Null or empty text counts as success, with the field left at its reset value.
			if (string.IsNullOrEmpty(val)) return true;	
		
			// Parsing uses the current culture; for example, "2.5" into an Integer field fails
			// long.TryParse, so the method returns false and the field stays reset.
			switch(fld.Type)
			{
				case esriFieldType.esriFieldTypeDate: 
					DateTime dt ;
					if (DateTime.TryParse(val, out dt)) {
						row.set_Value(pos,dt);
						return true;
					}
					break;
				case esriFieldType.esriFieldTypeDouble:
					double db ;
					if (double.TryParse(val, out db)) {
						row.set_Value(pos,db);
						return true;
					}
					break;
				case esriFieldType.esriFieldTypeInteger: 
					long lng ;
					if (long.TryParse(val, out lng)) {
						row.set_Value(pos,lng);
						return true;
					}
					break;
				case esriFieldType.esriFieldTypeSmallInteger:
					int i ;
					if (int.TryParse(val, out i)) {
						row.set_Value(pos,i);
						return true;
					}
					break;
				// Other field types, such as strings, receive the raw text unparsed.
				default :
					row.set_Value(pos,val);
					return true;
			}
			return false;
		}
	}
}
