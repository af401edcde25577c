/*
 * Builds the ArcGIS outputs of the converter: an empty feature class whose columns come from
 * XMLConfig, and a float raster filled from DEM or DGHM XML mesh files. MakeFeatureClass builds
 * the field list in a fixed order: OBJECTID, Shape, ID, then the common "Feature" fields and then
 * the fields of pTag. It checks that list against the workspace opened from m_memory.OutiName and
 * creates the class under a free name, returning null on any error. MakeRasterDataset makes two
 * passes over the same ordered file list. The first pass collects every mesh's corners to size the
 * mosaic and takes the cell size from the first file. It then creates a raster whose format
 * follows m_memory.OutDataType, and the second pass writes each file's grid into it as a pixel
 * block at that mesh's offset. Both methods report progress and errors through m_memory.Message.
 */
using System;
using System.IO;
using System.Collections;
using System.Collections.Specialized;
using System.Xml;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesRaster;

namespace OBVOZO.ArcGIS.KibanConverter
{
	/// <summary>
	/// clsBMapExport のフィーチャクラス・ラスタ作成部分です。
	/// </summary>
	public partial class clsBMapExport
	{
		//----------------------------------------------------------------
		//	概要	: フィーチャクラスを作成する
		//	引数	: pTag:		主題図の名前
		//			: peType:	ジオメトリタイプ
		//			: outName:	出力フィーチャクラス名
		//			: geoCoord:	測地系
		//	備考	: 作成できない場合は null を返す
		//----------------------------------------------------------------
		private IFeatureClass MakeFeatureClass(string pTag, esriGeometryType peType, string outName, string geoCoord)
		{
			// Any exception from a config lookup, opening the workspace or creating the class is
			// caught below, logged with code -1 and turned into a null return, so callers must
			// test the result for null.
			try
			{
				// 1. Create feature class fields
				IFields pFields;
				IFieldsEdit pFieldsEdit;

				// データ格納
				pFields = new FieldsClass();
				// Fields are appended in a fixed order: OBJECTID, Shape, ID, the common "Feature"
				// fields, then the pTag fields. That order becomes the column order of the created
				// class.
				pFieldsEdit = pFields as IFieldsEdit;

				IField pField;
				IFieldEdit pFieldEdit;

				// OBJECTID
				pField = new FieldClass();
				pFieldEdit = pField as IFieldEdit;
				pFieldEdit.Name_2 = "OBJECTID";
				pFieldEdit.Type_2 = esriFieldType.esriFieldTypeOID;
				pFieldsEdit.AddField(pField);

				pField = new FieldClass();
				pFieldEdit = pField as IFieldEdit;

				// Shape
				pFieldEdit.Name_2 = "Shape";
				pFieldEdit.Type_2 = esriFieldType.esriFieldTypeGeometry;

				// Create a new geometry definition for the feature class
				ISpatialReferenceFactory pSpatialReferenceEnv = new SpatialReferenceEnvironmentClass();
				var pGeometryDef = new GeometryDefClass();
				IGeometryDefEdit pGeometryDefEdit = pGeometryDef as IGeometryDefEdit;

				// The geometry type comes straight from peType, so every feature written later
				// must match it.
				pGeometryDefEdit.GeometryType_2 = peType;
				// geoCoord is compared upper-cased, so "jgd2011" also selects the first case. Any
				// other text, including an empty string, falls to the default, and a null geoCoord
				// throws into the catch and yields null.
				switch (geoCoord.ToUpper())
				{
					case "JGD2011":
						// JGD2011
						pGeometryDefEdit.SpatialReference_2 = pSpatialReferenceEnv.CreateGeographicCoordinateSystem(104020);
						break;
					default:
						// JGD2000
						pGeometryDefEdit.SpatialReference_2 = pSpatialReferenceEnv.CreateGeographicCoordinateSystem(4612);
						break;
				}
				// The domain is set on the spatial reference that was just assigned. It allows x
				// from 100 to 200 and y from 0 to 90 in that system's degrees, and coordinates
				// outside that range cannot be stored.
				pGeometryDefEdit.SpatialReference.SetDomain(100, 200, 0, 90);
				pGeometryDefEdit.GridCount_2 = 1;
				// A single spatial index grid is used, with cells 1/6 of a unit (about 0.1667)
				// wide.
				pGeometryDefEdit.set_GridSize(0, 1.0 / 6);
				pFieldEdit.GeometryDef_2 = pGeometryDef;
				pFieldsEdit.AddField(pField);

				// id
				pField = new FieldClass();
				pFieldEdit = pField as IFieldEdit;
				pFieldEdit.Name_2 = "ID";
				pFieldEdit.AliasName_2 = "ID";
				pFieldEdit.Type_2 = esriFieldType.esriFieldTypeString;
				// ID is a text field at most 20 characters long.
				pFieldEdit.Length_2 = 20;
				pFieldsEdit.AddField(pField);

				// 共通項目属性項目追加
				long lngCount = m_memory.manager.XMLConfig["Feature"].Fields.Count;
				long Cnt2;
				for (Cnt2 = 0; Cnt2 < lngCount; Cnt2++)
				{
					pField = new FieldClass();
					pFieldEdit = pField as IFieldEdit;
					// The alias comes from FieldName and the stored name from TagName upper-cased,
					// so a tag "name" becomes the column NAME.
					pFieldEdit.AliasName_2 = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].FieldName;
					string strFieldName = "";
					strFieldName = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].TagName.ToUpper();
					// A tag of "fid" in any case becomes "TFID", so no attribute column is created
					// with the name FID.
					if (strFieldName == "FID")
					{
						strFieldName = "TFID";
					}
					pFieldEdit.Name_2 = strFieldName;
					// Only string, double and integer set a type and size. For a string, Length is
					// the character length; for a double, Length becomes the precision and Scale
					// the scale; for an integer, Length is the precision.
					switch (m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].Type)
					{
						case esriFieldType.esriFieldTypeString:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeString;
							pFieldEdit.Length_2 = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].Length;
							break;
						case esriFieldType.esriFieldTypeDouble:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble;
							pFieldEdit.Precision_2 = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].Length;
							pFieldEdit.Scale_2 = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].Scale;
							break;
						case esriFieldType.esriFieldTypeInteger:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger;
							pFieldEdit.Precision_2 = m_memory.manager.XMLConfig["Feature"].Fields[(int)Cnt2].Length;
							break;
					}
					pFieldsEdit.AddField(pField);

				}

				// 指定タグ属性項目追加
				lngCount = m_memory.manager.XMLConfig[pTag].Fields.Count;
				for (long Cnt = 0; Cnt < lngCount; Cnt++)
				{
					pField = new FieldClass();
					pFieldEdit = pField as IFieldEdit;
					string strFieldName = "";
					strFieldName = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].TagName.ToUpper();
					if (strFieldName == "FID")
					{
						strFieldName = "TFID";
					}
					pFieldEdit.Name_2 = strFieldName;
					pFieldEdit.AliasName_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].FieldName;
					switch (m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Type)
					{
						case esriFieldType.esriFieldTypeString:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeString;
							pFieldEdit.Length_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
							break;
						case esriFieldType.esriFieldTypeDouble:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeDouble;
							pFieldEdit.Precision_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
							pFieldEdit.Scale_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Scale;
							break;
						case esriFieldType.esriFieldTypeInteger:
							pFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger;
							pFieldEdit.Precision_2 = m_memory.manager.XMLConfig[pTag].Fields[(int)Cnt].Length;
							break;
					}
					pFieldsEdit.AddField(pField);
				}

				// 2. Create feature class
				IFeatureWorkspace pWorkspace;

				// フィーチャーワークスペース
				pWorkspace = m_memory.OutiName.Open() as IFeatureWorkspace;

				// フィールドのバリデートを行う
				IFieldChecker pFieldChecker = new FieldCheckerClass();
				pFieldChecker.InputWorkspace = pWorkspace as IWorkspace;
				pFieldChecker.ValidateWorkspace = pWorkspace as IWorkspace;
				IFields pNewFields;
				IEnumFieldError pEnumFieldError;
				// Validate returns pNewFields, a copy whose names are adjusted for this workspace.
				// That copy, not pFields, is what CreateFeatureClass receives.
				pFieldChecker.Validate(pFields, out pEnumFieldError, out pNewFields);

				// Propertyset作成
				UID pclsid;
				pclsid = new UIDClass();

				// フィーチャクラスのCLSID
				pclsid.Value = "{52353152-891A-11D0-BEC6-00805F7C4268}";

				// ファイルシステムワークスペース（シェープファイル）の場合
				if ((pWorkspace as IWorkspace).Type == esriWorkspaceType.esriFileSystemWorkspace)
				{
					pclsid = null;
				}

				// セーフネーム変換
				outName = outName.Replace("-", "_");

				// 出力ターゲット名称のチェック
				string checkedName;
				// CheckExist1 can return a different name than the one asked for. When it does,
				// the message records both the old and the new name.
				checkedName = CheckExist1(pWorkspace, outName);
				if (checkedName != outName)
				{
					m_memory.Message.AddMessage("出力名 " + outName + " が既に存在する為 " + outName + " より " + checkedName + " に変更します");
				}

				// フィーチャクラスを作成
				IFeatureClass pFeatureClass;
				// "Shape" here must match the geometry field name added above.
				pFeatureClass = pWorkspace.CreateFeatureClass(checkedName, pNewFields, pclsid, null, esriFeatureType.esriFTSimple, "Shape", "");

				// 別名を設定
				IClassSchemaEdit classSchemaEdit = pFeatureClass as IClassSchemaEdit;
				// The alias is taken from the pTag config entry, and it is set only when the
				// created class exposes IClassSchemaEdit.
				if ((classSchemaEdit != null))
				{
					classSchemaEdit.AlterAliasName(m_memory.manager.XMLConfig[pTag].AliasName);
				}

				return pFeatureClass;
			}
			catch (Exception e)
			{
				m_memory.Message.AddError(-1, e.ToString());
				return null;
			}
		}

		//----------------------------------------------------------------
		//	概要	: 指定したDEM/DGHMのXMLファイルからラスタを作る
		//	引数	: pTag:		主題図の名前
		//			: pSecType:	1: 指定ファイル(メッシュ)毎に出力
		//			  			2: 主題図のすべてのファイルを1ラスタに結合
		//			: InFile:	pSecType=1 の入力ファイル
		//			: geoCoord:	測地系
		//	備考	: 
		//----------------------------------------------------------------
		private bool MakeRasterDataset(string pTag, int pSecType, string InFile, string geoCoord)
		{
			// The method returns true on success and also when the user cancels in either pass,
			// which leaves a partly written raster and skips statistics. It returns false only
			// after an exception reaches the outer catch and is logged.
			try
			{
				IName pName = null;

				// Every object registered with pComReleaser is released when this block ends. The
				// dataset is therefore reopened by name afterwards for statistics.
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IPoint pPoint = new PointClass();
					pComReleaser.ManageLifetime(pPoint, false);

					double cellSizeX = 0.0;
					double cellSizeY = 0.0;
					int bandCount = 1;
					// dic is read only when pSecType is not 1. A tag missing from InputFile then
					// throws in the loop below and the method returns false.
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;
					double xMaxNode = -999.0;
					double yMaxNode = -999.0;
					double xMinNode = 999.0;
					double yMinNode = 999.0;
					double xMax = 0.0;
					double yMax = 0.0;
					double xNext = 0.0;
					double yNext = 0.0;
					double rasterXMin = 0.0;
					string strRasterName = "";
					int rasterWidth = 0;
					int rasterHeight = 0;

					// 入力ファイル名
					ArrayList inFiles = new ArrayList();
					// pSecType 1 processes InFile alone. Any other value mosaics every file listed
					// for the tag.
					if (pSecType == 1)
					{
						inFiles.Add(InFile);
					}
					else
					{
						foreach (String xmlFiles in dic.Values)
						{
							// Each entry is a comma-separated string, and only its first item, the
							// XML path, is used.
							String[] pxmlFiles = xmlFiles.ToString().Split(",".ToCharArray());
							inFiles.Add(pxmlFiles[0]);
						}
						// DEM5B のファイルを DEM5A より先に書き込む（後から書いた値が残る）
						inFiles.Sort(new DEM5Comparer());
					}

					// In per-mesh mode (pSecType 1) only index 0 is filled and read.
					double[] meshXMinNode = new double[inFiles.Count];
					double[] meshYMinNode = new double[inFiles.Count];
					int iMeshPoint = 0;

					// Tags beginning with "DGHM" read a DGHM element; every other tag reads a DEM
					// element.
					string DEMTag = pTag.StartsWith("DGHM") ? "DGHM" : "DEM";

					// 内部情報の取得
					foreach (string oldFile in inFiles)
					{
						// キャンセルの確認
						if ((m_memory.TrackCancel != null))
						{
							if (!(m_memory.TrackCancel.Continue()))
							{
								// 処理中断
								return true;
							}
						}

						// The reader uses the shared m_settings and is closed in the finally block
						// even when loading or a node lookup throws.
						XmlReader pReader = XmlReader.Create(oldFile, m_settings);
						try
						{
							XmlDocument pDoc = new XmlDocument();
							pDoc.Load(pReader);

							XmlNamespaceManager nsmgr = new XmlNamespaceManager(pDoc.NameTable);
							// The document's default namespace, from getNamespace, is bound to the
							// prefix ns so that XPath can address the unprefixed elements.
							nsmgr.AddNamespace("ns", getNamespace(pDoc));
							nsmgr.AddNamespace("gml", Const.c_gmlNameSp);

							// The mesh code, bounds and grid size are read from the first DEM
							// element. A missing node throws into the outer catch.
							XmlNode pDem = pDoc.SelectSingleNode("/ns:Dataset/ns:" + DEMTag, nsmgr);
							strRasterName = pDem.SelectSingleNode("ns:mesh", nsmgr).InnerText.Trim();
							// lowerCorner / upperCorner は「緯度 経度」の順
							XmlNode pEnvelope = pDem.SelectSingleNode("ns:coverage/gml:boundedBy/gml:Envelope", nsmgr);
							string[] pLower = pEnvelope.SelectSingleNode("gml:lowerCorner", nsmgr).InnerText.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
							string[] pUpper = pEnvelope.SelectSingleNode("gml:upperCorner", nsmgr).InnerText.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
							// In each corner, index 1 is taken as x (longitude) and index 0 as y
							// (latitude).
							double dXMin = double.Parse(pLower[1]);
							double dXMax = double.Parse(pUpper[1]);
							double dYMin = double.Parse(pLower[0]);
							double dYMax = double.Parse(pUpper[0]);
							// Each mesh's west edge and its north edge (dYMax) are stored in read
							// order for the second pass, which reads them back by the same index.
							meshXMinNode[iMeshPoint] = dXMin;
							meshYMinNode[iMeshPoint] = dYMax;
							iMeshPoint += 1;
							// Both x values and both y values are tested against the running
							// minimum and maximum, so the bounds hold whatever order the corners
							// arrive in. The starting values of -999 and 999 are replaced by the
							// first file's values.
							if ((xMaxNode < dXMin))
							{
								xMaxNode = dXMin;
							}

							if ((xMinNode > dXMin))
							{
								xMinNode = dXMin;
							}
							if ((xMaxNode < dXMax))
							{
								xMaxNode = dXMax;
							}

							if ((xMinNode > dXMax))
							{
								xMinNode = dXMax;
							}
							if ((yMaxNode < dYMin))
							{
								yMaxNode = dYMin;
							}

							if ((yMinNode > dYMin))
							{
								yMinNode = dYMin;
							}
							if ((yMaxNode < dYMax))
							{
								yMaxNode = dYMax;
							}

							if ((yMinNode > dYMax))
							{
								yMinNode = dYMax;
							}
							// cellSizeY is zero only until the first file sets it, so the grid
							// size and cell size come from that file alone.
							if ((cellSizeY == 0))
							{
								XmlNode pNodeHigh = pDem.SelectSingleNode("ns:coverage/gml:gridDomain/gml:Grid/gml:limits/gml:GridEnvelope/gml:high", nsmgr);
								string[] sw = pNodeHigh.InnerText.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
								// The GML high limit is the last zero-based index, so one is added
								// to get a count: "224 149" gives 225 columns and 150 rows.
								rasterWidth = int.Parse(sw[0]) + 1;
								rasterHeight = int.Parse(sw[1]) + 1;
								// These int casts truncate the converted values. They are used
								// only for the cell size and are overwritten by the rounded mosaic
								// bounds further down.
								xNext = (int)(dXMax * 3600 * 1000);
								xMax = (int)(dXMin * 3600 * 1000);
								yNext = (int)(dYMax * 3600 * 1000);
								yMax = (int)(dYMin * 3600 * 1000);
								// Cell width is the mesh span divided by the column count, then
								// converted back to degrees. For example, 45000 / 225 = 200 units,
								// which is about 0.0000556°.
								cellSizeX = (xNext - xMax) / rasterWidth;
								cellSizeX = cellSizeX / (3600 * 1000);
								cellSizeY = (yNext - yMax) / rasterHeight;
								cellSizeY = cellSizeY / (3600 * 1000);
							}
						}
						finally
						{
							pReader.Close();
						}
					}

					// The raster origin is the mosaic's south-west corner, in degrees.
					pPoint.X = xMinNode;
					pPoint.Y = yMinNode;
					int nWidth = 0;
					int nHeight = 0;
					// Mosaic bounds are converted from degrees to thousandths of an arc-second
					// (×3600×1000) and rounded to whole units. Widths and pixel offsets then come
					// from integer-like values instead of tiny degree fractions. For example,
					// 139.75° becomes 503100000 and 139.7625° becomes 503145000, a span of 45000
					// units.
					xNext = ToHalfAdjust(xMaxNode * 3600 * 1000, 0);
					xMax = ToHalfAdjust(xMinNode * 3600 * 1000, 0);
					yNext = ToHalfAdjust(yMaxNode * 3600 * 1000, 0);
					yMax = ToHalfAdjust(yMinNode * 3600 * 1000, 0);
					// The cell size is converted to the same units. If a cell is 200 units wide,
					// the 45000-unit span above gives nWidth = 225.
					rasterXMin = ToHalfAdjust(cellSizeX * 3600 * 1000, 0);
					double rasterYMin = ToHalfAdjust(cellSizeY * 3600 * 1000, 0);
					nWidth = (int)ToHalfAdjust((xNext - xMax) / rasterXMin, 0);
					// The row count follows the same rule, using the north and south bounds and
					// the cell height.
					nHeight = (int)ToHalfAdjust((yNext - yMax) / rasterYMin, 0);

					//--- 座標系設定
					ISpatialReferenceFactory SpatialReferenceEnv = new SpatialReferenceEnvironmentClass();
					pComReleaser.ManageLifetime(SpatialReferenceEnv, false);
					IGeographicCoordinateSystem pCoordinateSystem = null;
					// The coordinate system is chosen the same way as in MakeFeatureClass.
					switch (geoCoord.ToUpper())
					{
						case "JGD2011":
							// JGD2011
							pCoordinateSystem = SpatialReferenceEnv.CreateGeographicCoordinateSystem(104020);
							break;
						default:
							// JGD2000
							pCoordinateSystem = SpatialReferenceEnv.CreateGeographicCoordinateSystem(4612);
							break;
					}
					pComReleaser.ManageLifetime(pCoordinateSystem, false);
					var pSpatialReference = pCoordinateSystem as ISpatialReference;
					//---

					bandCount = 1;
					IRaster pRaster = null;
					IRasterDataset m_pRasterDataset = null;

					// ワークスペースファクトリ
					IRasterWorkspace2 pRasterWorkspace;
					// OutDataType 2 writes IMAGINE .img files into a folder. OutDataType 1 and 4 create
					// a geodatabase raster through IRasterWorkspaceEx. Any other value uses
					// CreateRasterDataset on the workspace opened from OutiName.
					if ((m_memory.OutDataType == 2))
					{
						// This reuses m_WSF, which is assigned in BMapExportMain only when
						// OutDataType is 2. The method therefore depends on that branch having run
						// first.
						pRasterWorkspace = m_WSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
					}
					else
					{
						// Every OutDataType other than 2 opens OutiName as IRasterWorkspace2.
						pRasterWorkspace = m_memory.OutiName.Open() as IRasterWorkspace2;
					}
					pComReleaser.ManageLifetime(pRasterWorkspace, false);

					// メッシュ単位で出力する場合
					if ((pSecType == 1))
					{
						// In per-mesh mode the name is the tag followed by the mesh code read from
						// the XML, with ".img" added for type 2. The single mesh fills the whole
						// raster.
						if ((m_memory.OutDataType == 2))
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName + ".img");
							// 1. Create a new Raster Dataset
							m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);
							// Release the Raster dataset at the end.
							pComReleaser.ManageLifetime(m_pRasterDataset, false);
							// 2. Get the band collection frm the raster dataset
							IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

							// ノーデータ値をセット
							IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
							IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
							// -9999 as NoData matches the value that fills the pixel arrays before
							// each write.
							pIRasterProps.NoDataValue = -9999;

							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							//3.Create an empty raster from the raster dataset
							pRaster = pRasterDataset2.CreateFullRaster();
						}
						else if ((m_memory.OutDataType == 1) || (m_memory.OutDataType == 4))
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName);

							// For types 1 and 4 the dataset uses LZ77 compression and no pyramid
							// levels at creation, with the "DEFAULTS" configuration keyword. Its
							// size and extent are set afterwards on the full raster's properties.
							IRasterStorageDef pRasterStorageDef = (IRasterStorageDef)new RasterStorageDefClass();
							pComReleaser.ManageLifetime(pRasterStorageDef, false);
							pRasterStorageDef.PyramidLevel = 0;
							pRasterStorageDef.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77;
							var pRasterDef = new RasterDefClass();
							pRasterDef.Description = "rasterdataset";
							pRasterDef.SpatialReference = pSpatialReference;
							pComReleaser.ManageLifetime(pRasterDef, false);
							var pGeometryDefClass = new GeometryDefClass();
							IGeometryDef pGeometryDef = pGeometryDefClass;
							pComReleaser.ManageLifetime(pGeometryDef, false);
							IGeometryDefEdit pGeometryDefEdit = pGeometryDefClass as IGeometryDefEdit;
							pGeometryDefEdit.GeometryType_2 = esriGeometryType.esriGeometryPolygon;
							pGeometryDefEdit.AvgNumPoints_2 = 4;
							pGeometryDefEdit.GridCount_2 = 1;
							pGeometryDefEdit.set_GridSize(0, 1000);
							pGeometryDefEdit.SpatialReference_2 = pSpatialReference;
							// OutiName is opened again as IRasterWorkspaceEx because this form of
							// CreateRasterDataset needs that interface. The earlier workspace is
							// used here only to pick a free name.
							var pRasterWS = m_memory.OutiName.Open() as IRasterWorkspaceEx;
							m_pRasterDataset = pRasterWS.CreateRasterDataset(outName, bandCount, rstPixelType.PT_FLOAT, pRasterStorageDef, "DEFAULTS", pRasterDef, pGeometryDef);
							pComReleaser.ManageLifetime(m_pRasterDataset, false);
							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							pRaster = pRasterDataset2.CreateFullRaster();
							pComReleaser.ManageLifetime(pRaster, false);
							pRaster.ResampleMethod = rstResamplingTypes.RSP_BilinearInterpolation;
							IRasterProps pRasterProps = (IRasterProps)pRaster;
							pRasterProps.NoDataValue = -9999f;
							IEnvelope pEnvelope;
							pEnvelope = new EnvelopeClass();
							// The extent is given in degrees from the raw bounds, while the width
							// and height come from the rounded units computed above.
							pEnvelope.PutCoords(xMinNode, yMinNode, xMaxNode, yMaxNode);
							pRasterProps.Extent = pEnvelope;
							pRasterProps.Height = nHeight;
							pRasterProps.Width = nWidth;
							pRasterProps.SpatialReference = pSpatialReference;
							pRasterProps.PixelType = rstPixelType.PT_FLOAT;
						}
						else
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag + strRasterName);
							// 1. Create a new Raster Dataset
							m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);

							// Release the Raster dataset at the end.
							pComReleaser.ManageLifetime(m_pRasterDataset, false);

							// 2. Get the band collection frm the raster dataset
							IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

							// ノーデータ値をセット
							IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
							IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
							pIRasterProps.NoDataValue = -9999;

							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							//3.Create an empty raster from the raster dataset
							pRaster = pRasterDataset2.CreateFullRaster();
						}
					}
					else
					{
						// Imgファイルの場合
						if ((m_memory.OutDataType == 2))
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag + ".img");
							// 1. Create a new Raster Dataset
							m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);
							// Release the Raster dataset at the end.
							pComReleaser.ManageLifetime(m_pRasterDataset, false);
							// 2. Get the band collection frm the raster dataset
							IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

							// ノーデータ値をセット
							IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
							IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
							pIRasterProps.NoDataValue = -9999;

							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							//3.Create an empty raster from the raster dataset
							pRaster = pRasterDataset2.CreateFullRaster();
						}
						else if ((m_memory.OutDataType == 1) || (m_memory.OutDataType == 4))
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag);
							// 1. Create a new Raster Dataset
							IRasterStorageDef pRasterStorageDef = (IRasterStorageDef)new RasterStorageDefClass();
							pComReleaser.ManageLifetime(pRasterStorageDef, false);
							pRasterStorageDef.PyramidLevel = 0;
							pRasterStorageDef.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77;
							var pRasterDef = new RasterDefClass();
							pRasterDef.Description = "rasterdataset";
							pRasterDef.SpatialReference = pSpatialReference;
							pComReleaser.ManageLifetime(pRasterDef, false);
							var pGeometryDefClass = new GeometryDefClass();
							IGeometryDef pGeometryDef = pGeometryDefClass;
							pComReleaser.ManageLifetime(pGeometryDef, false);
							IGeometryDefEdit pGeometryDefEdit = pGeometryDefClass as IGeometryDefEdit;
							pGeometryDefEdit.GeometryType_2 = esriGeometryType.esriGeometryPolygon;
							pGeometryDefEdit.AvgNumPoints_2 = 4;
							pGeometryDefEdit.GridCount_2 = 1;
							pGeometryDefEdit.set_GridSize(0, 1000);
							pGeometryDefEdit.SpatialReference_2 = pSpatialReference;
							var pRasterWS = m_memory.OutiName.Open() as IRasterWorkspaceEx;
							m_pRasterDataset = pRasterWS.CreateRasterDataset(outName, bandCount, rstPixelType.PT_FLOAT, pRasterStorageDef, "DEFAULTS", pRasterDef, pGeometryDef);
							pComReleaser.ManageLifetime(m_pRasterDataset, false);

							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							pRaster = pRasterDataset2.CreateFullRaster();
							pComReleaser.ManageLifetime(pRaster, false);
							pRaster.ResampleMethod = rstResamplingTypes.RSP_BilinearInterpolation;
							IRasterProps pRasterProps = (IRasterProps)pRaster;
							pRasterProps.NoDataValue = -9999f;
							IEnvelope pEnvelope;
							pEnvelope = new EnvelopeClass();
							pEnvelope.PutCoords(xMinNode, yMinNode, xMaxNode, yMaxNode);
							pRasterProps.Extent = pEnvelope;
							pRasterProps.Height = nHeight;
							pRasterProps.Width = nWidth;
							pRasterProps.SpatialReference = pSpatialReference;
							pRasterProps.PixelType = rstPixelType.PT_FLOAT;
						}
						else
						{
							// 出力先ラスタ名の安全な名前を作成
							string outName = CheckExist2(pRasterWorkspace, pTag);

							// 1. Create a new Raster Dataset
							m_pRasterDataset = pRasterWorkspace.CreateRasterDataset(outName, "IMAGINE Image", pPoint, nWidth, nHeight, cellSizeX, cellSizeY, bandCount, rstPixelType.PT_FLOAT, pSpatialReference, true);

							// Release the Raster dataset at the end.
							pComReleaser.ManageLifetime(m_pRasterDataset, false);

							// 2. Get the band collection frm the raster dataset
							IRasterBandCollection pRasterBandCollection = (IRasterBandCollection)m_pRasterDataset;

							// ノーデータ値をセット
							IRasterBand pIRasterBand = pRasterBandCollection.Item(0);
							IRasterProps pIRasterProps = (IRasterProps)pIRasterBand;
							pIRasterProps.NoDataValue = -9999;

							IRasterDataset2 pRasterDataset2 = (IRasterDataset2)m_pRasterDataset;
							// 3.Create an empty raster from the raster dataset
							pRaster = pRasterDataset2.CreateFullRaster();
						}
					}

					// The dataset's name is kept so it can be reopened after pComReleaser releases
					// the objects.
					pName = ((m_pRasterDataset as IDataset).FullName);
					// 出力メッシュ数カウンタ初期化
					iMeshPoint = 0;
					foreach (string oldFile in inFiles)
					{
						m_memory.Message.AddMessage(Path.GetFileName(oldFile) + "(Raster)を処理します");
						// キャンセルの確認
						if ((m_memory.TrackCancel != null))
						{
							if (!(m_memory.TrackCancel.Continue()))
							{
								// 処理中断
								return true;
							}
						}

						// 配列の初期化
						Single[,] v2FGIoutput = new Single[rasterWidth, rasterHeight];
						for (int kai = 0; kai < rasterWidth; kai++)
						{
							for (int kai2 = 0; kai2 < rasterHeight; kai2++)
							{
								v2FGIoutput[kai, kai2] = -9999;
							}
						}

						double xMaxTmp = 0.0;
						double yMaxTmp = 0.0;
						// The mesh's west edge is converted and rounded the same way as the
						// mosaic's west edge, so their difference is a whole number of units.
						xMaxTmp = ToHalfAdjust(meshXMinNode[iMeshPoint] * 3600 * 1000, 0);
						// This is the mesh's column offset in the output raster: (mesh west −
						// mosaic west) / cell width, rounded. For example, (503145000 − 503100000)
						// / 200 = 225, so the second mesh to the east starts at column 225.
						double pixelX = ToHalfAdjust((xMaxTmp - xMax) / rasterXMin, 0);
						yMaxTmp = ToHalfAdjust(meshYMinNode[iMeshPoint] * 3600 * 1000, 0);
						// Rows count downward from the mosaic's north edge to the mesh's north
						// edge. For example, with a mosaic north of 128700000, a mesh north of
						// 128670000 and cells 150 units high, (128700000 − 128670000) / 150 = 200,
						// so the mesh starts at row 200.
						double pixelY = ToHalfAdjust((yNext - yMaxTmp) / rasterYMin, 0);

						// Create the pixel block that writes to the raster in this instance it is set to its maximum extent
						MakePixelData(pTag, oldFile, 0, 0, ref v2FGIoutput);
						IPnt NewPntSize = null;
						IPnt CurPnt = null;
						CurPnt = new DblPntClass();
						CurPnt.SetCoords(0, 0);
						NewPntSize = new DblPntClass();
						// The block has the first file's grid size, so every file is written as a
						// block of that size.
						NewPntSize.SetCoords(rasterWidth, rasterHeight);
						IPixelBlock3 pixelblock = (IPixelBlock3)pRaster.CreatePixelBlock(NewPntSize);
						pComReleaser.ManageLifetime(pixelblock, false);
						pixelblock.set_PixelType(0, rstPixelType.PT_FLOAT);
						pixelblock.set_PixelData(0, v2FGIoutput);
						// Mask them so that we only extract the relevent parts that we want to write
						pixelblock.Mask(-9999f);
						//Move it off upper corner
						IPnt pUpperLeft = new PntClass();
						// The block's top-left cell is placed at column pixelX and row pixelY of
						// the output raster.
						pUpperLeft.SetCoords(pixelX, pixelY);
						// 3. Write the block to the raster
						IRasterEdit pRasterEdit = (IRasterEdit)pRaster;
						pRasterEdit.Write(pUpperLeft, (IPixelBlock)pixelblock);
						// The raster is refreshed after each block is written.
						pRasterEdit.Refresh();
						iMeshPoint += 1;
					}
				}

				// 強制的なガーベジコレクタ
				System.GC.Collect();

				using (ComReleaser cr = new ComReleaser())
				{
					// The dataset is reopened from the saved name to compute statistics and build
					// pyramids. Any failure in that step is swallowed, so the method still returns
					// true.
					IRasterDataset pRDS = pName.Open() as IRasterDataset;
					cr.ManageLifetime(pRDS, false);
					try
					{
						IRasterDatasetEdit pRasterDatasetEdit = (IRasterDatasetEdit)pRDS;
						pRasterDatasetEdit.ComputeStats(0);
						IRasterPyramid pPyramids = pRDS as IRasterPyramid;
						// we use the defaults, same as Pyramid Layer default
						pPyramids.Create();
					}
					catch
					{
					}
				}

				return true;
			}
			catch (Exception e)
			{
				// The full exception text is logged with code -1.
				m_memory.Message.AddError(-1, e.ToString());
				return false;
			}
		}
	}
}
