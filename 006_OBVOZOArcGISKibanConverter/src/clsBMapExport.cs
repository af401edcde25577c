/*
 * Converts the XML input files listed in m_memory into ArcGIS output. DEM and DGHM tags go to
 * MakeRasterDataset; other tags become point, line or polygon feature classes created by
 * MakeFeatureClass and filled by MakeShapeFile_Point, _Line or _Polygon. BMapExportMain walks
 * every DATA_TYPE value, sets m_memory.currentDataType, builds the shared schema-validating reader
 * settings through getSchema, and then handles each tag in one of two ways: the single-layer path
 * appends all files of a tag into one class named after the tag, and the per-file path makes one
 * class per input file. The MakeShapeFile methods read each feature element with XPath, take the
 * first coordinate as Y and the second as X, copy configured attributes, insert through a buffered
 * cursor and, when asked, rebuild the spatial index of file geodatabase outputs. Errors are logged
 * to m_memory.Message and returned as false rather than rethrown, and a cancel through TrackCancel
 * ends the work early with true.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;
using System.Collections;
using System.Collections.Specialized;
using System.Xml;
using System.Xml.Schema;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesRaster;

namespace OBVOZO.ArcGIS.KibanConverter
{
	/// <summary>
	/// clsBMapExport の概,の説明です。
	/// </summary>
	public partial class clsBMapExport
	{
		/// <summary>
		/// Shared run state read by every method here: input file tables, output settings,
		/// attribute config, message sink and cancel tracker. It is dereferenced without a null
		/// check, including inside the catch blocks.
		/// </summary>
		public clsMemory m_memory = null;
        /// <summary>
        /// Expected coordinate-system text. Single-layer outputs are created with it, and in that
        /// mode the first geometry of each file gets a warning when its srsName does not contain
        /// it, compared case-insensitively.
        /// </summary>
        public string GeographicCoordinate = "";


		/// <summary>
		/// Raster output workspace, opened lazily on the first DEM/DGHM tag of a run and reused for
		/// the rest of that run. BMapExportMain clears it at the start of each run because that
		/// run's ComReleaser releases the COM object when it is disposed.
		/// </summary>
		private IRasterWorkspace2 m_RFWS = null;
		private IWorkspaceFactory m_WSF = null;

		/// <summary>
		/// Reader settings built by getSchema and reused for every XmlReader.Create call, so each
		/// input file is validated against the schemas they hold.
		/// </summary>
		private XmlReaderSettings m_settings = null;

        /// <summary>
        /// Counts MakeShapeFile_* calls in the current run; reset to zero at the start of
        /// BMapExportMain.
        /// </summary>
        private int ExportCnt = 0;

		//メイン
		public bool BMapExportMain()
		{
			//処理用正常・異常フラグ
			bool	bolFlg	= true;

			// Returns true only if every export call returned true. A failing tag clears bolFlg
			// but later tags still run, and any exception escaping the loop is logged and returns
			// false.
			try
			{
				// Every COM object registered with this releaser, including the raster workspace
				// and its factory, is released when this using block ends, whether by return or by
				// exception.
				using (ComReleaser pComReleaser = new ComReleaser())
				{
	                // Per-run reset. pMGTable below lives across all data types, so in
	                // single-layer mode a DEM or DGHM tag already handled under one DATA_TYPE is
	                // not exported again under another.
	                ExportCnt = 0;
					//前回実行時のラスタワークスペースをクリア
					m_RFWS = null;
				
					//処理用正常・異常フラグ
					bolFlg	= true;

					//出力済みのDEM/DGHMを記録する
					Hashtable pMGTable = new Hashtable();

					//地物コード別に処理をする
					foreach (DATA_TYPE type in Enum.GetValues(typeof(DATA_TYPE)))
					{
						// Set before InputFile is read and before getSchema runs; the
						// MakeShapeFile methods read currentDataType to pick the namespace used in
						// their XPath queries.
						m_memory.currentDataType = type;
						//入力ファイルが無い場合
						if(m_memory.InputFile.Count == 0)
						{
							// Data types with no input files are skipped, so getSchema is reached
							// only for a type that has files.
							continue;
						}

						// Only the first call builds m_settings; later data types reuse those
						// settings.
						getSchema(type);

						// In single-layer mode, each tag's files are appended into one output; the
						// else branch makes one output per file.
						if(m_memory.outType1Layer)	//1レイヤ概観出力
						{						
							foreach(String pTag in m_memory.InputFile.Keys)
							{
								// Cancelling returns true, so a cancelled run reports success and
								// leaves later tags unprocessed.
								if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
								{
									return true;
								}
								m_memory.Message.AddMessage(pTag+" を処理しています");

								// Tags starting with DEM or DGHM are raster data; every other tag
								// is looked up in XMLConfig to choose a vector geometry type.
								if(pTag.StartsWith("DEM") || pTag.StartsWith("DGHM"))
								{
									bool flag = false;
									// Linear scan of the recorded tags; flag becomes true when
									// this tag was already exported earlier in the run.
									IEnumerator en = pMGTable.Keys.GetEnumerator();
									while(en.MoveNext())
									{
										String dir = (String)en.Current;
										if(dir == pTag)	//Dem or Dghmのデータが既に出力されてるか
										{
											//すでに出力したらもう一度出力しない
											flag = true;
											break;
										}
									}
									if(!flag)
									{
										// The tag is recorded before exporting, so it is skipped
										// if it appears again, even when this export fails.
										pMGTable.Add(pTag, pTag);

										// Opened once per run. An OutDataType of 2 opens OutPath
										// through a raster workspace factory; any other value
										// opens the workspace name held in OutiName.
										if(m_RFWS==null)
										{
											if(m_memory.OutDataType == 2)
											{
												Type t = typeof(RasterWorkspaceFactoryClass);
												m_WSF = (IWorkspaceFactory)Activator.CreateInstance(t);
												pComReleaser.ManageLifetime(m_WSF, true);
												m_RFWS = m_WSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
												pComReleaser.ManageLifetime(m_RFWS, false);
											}
											else
											{
												m_RFWS = m_memory.OutiName.Open() as IRasterWorkspace2;
												pComReleaser.ManageLifetime(m_RFWS, false);
											}
										}

										// In single-layer mode the raster call gets no file path
										// and uses GeographicCoordinate. The per-file branch below
										// passes each file's path and its own coordinate text
										// instead.
										if(!MakeRasterDataset(pTag,2,null,GeographicCoordinate))	//PixelSize=2Fix
										{
											bolFlg	= false;
										}
									}
								}
								else
								{
									//主題図の種類別に処理を実行
									switch ( m_memory.manager.XMLConfig[pTag].GeometryType )
									{
										// Geometry types other than point, polyline and polygon
										// match no case, so such tags produce no output and leave
										// bolFlg unchanged.
										case esriGeometryType.esriGeometryPoint:		//点
											if( !ExportPointMain_1Layer(pTag) )
											{
												bolFlg	= false;
											}
											break;
					
										case esriGeometryType.esriGeometryPolyline:		//線

											if( !ExportLineMain_1Layer(pTag) )
											{
												bolFlg	= false;
											}
											break;

										case esriGeometryType.esriGeometryPolygon:		//面
											if( !ExportPolygonMain_1Layer(pTag) )
											{
												bolFlg	= false;
											}
											break;
									}
								}
							}
						}else{//未検証
							// Per-file mode. Unlike the single-layer branch, TrackCancel is not
							// checked between tags here, and each DEM/DGHM tag calls
							// MakeRasterDataset once per file without the pMGTable bookkeeping.
							foreach(String pTag in m_memory.InputFile.Keys)
							{
								m_memory.Message.AddMessage(pTag+" を処理しています");
								if(pTag.StartsWith("DEM") || pTag.StartsWith("DGHM"))
								{
									if(m_RFWS==null)
									{
										if(m_memory.OutDataType == 2)
										{
											Type t = typeof(RasterWorkspaceFactoryClass);
											m_WSF = (IWorkspaceFactory)Activator.CreateInstance(t);
											pComReleaser.ManageLifetime(m_WSF, true);
											m_RFWS = m_WSF.OpenFromFile(m_memory.OutPath, 0) as IRasterWorkspace2;
											pComReleaser.ManageLifetime(m_RFWS, false);
										}
										else
										{
											m_RFWS = m_memory.OutiName.Open() as IRasterWorkspace2;
											pComReleaser.ManageLifetime(m_RFWS, false);
										}
									}

									// Each value in a tag's dictionary is a comma-joined pair: the
									// XML file path, then its coordinate-system text. For example,
									// "a.xml,XYZ" splits into a.xml and XYZ.
									OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

									foreach(String xmlFiles in dic.Values)
									{
										String[] pxmlFiles = xmlFiles.ToString().Split(",".ToCharArray());
										// A value without a comma makes pxmlFiles[1] throw
										// IndexOutOfRangeException, which the outer catch logs and
										// turns into false for the whole run.
										if(!MakeRasterDataset(pTag,1,pxmlFiles[0],pxmlFiles[1]))
										{
											bolFlg	= false;
										}
									}
								}
								else
								{

									//主題図の種類別に処理を実行
									switch ( m_memory.manager.XMLConfig[pTag].GeometryType )
									{
										// These per-file variants create one feature class per
										// input file instead of appending all files into one.
										case esriGeometryType.esriGeometryPoint:		//点
											if( !ExportPointMain(pTag) )
											{
												bolFlg	= false;
											}
											break;
					
										case esriGeometryType.esriGeometryPolyline:		//線

											if( !ExportLineMain(pTag) )
											{
												bolFlg	= false;
											}
											break;

										case esriGeometryType.esriGeometryPolygon:		//面
											if( !ExportPolygonMain(pTag) )
											{
												bolFlg	= false;
											}
											break;
									}
								}
							}
						}
					}

					// Reached after all data types have been handled; false if any export reported
					// failure.
					return bolFlg;
				}
			}
			catch(Exception e)
			{
				// Logs the full exception text, including the stack trace, under code -1.
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}

		//-------------------------------------------
		//変換用メソッド
		//-------------------------------------------
		//1レイヤ出力７重要な処理はここから開始する
		public bool ExportPointMain_1Layer(string pTag)
		{
			// Creates one point class named after the tag with GeographicCoordinate and appends
			// every input file of the tag into it. Returns false only when the class cannot be
			// created or an exception escapes, because the result of MakeShapeFile_Point is not
			// checked.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					//ポイントフィーチャクラスを生成
	                IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPoint, pTag,GeographicCoordinate);

					if( pOutFClass == null ){
						return false;
					}
					// The class stays referenced until this method returns, after all files have
					// been appended.
					pComReleaser.ManageLifetime(pOutFClass, false);
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					// Files are read by position so the last one can be recognised. With three
					// files, buildIndex is false for i = 0 and 1 and true for i = 2, so the
					// spatial index is rebuilt once, after all inserts.
					for(int i=0;i<dic.Count;i++)
					{
						String infile = dic[i] as String;

						if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
						{
							return true;
						}

						//指定したフォルダがらすべてのXMLファイルを読み込む
						String[] pinFiles = infile.ToString().Split(",".ToCharArray());
						// Only the path part of the value is used; the coordinate text after the
						// comma is ignored in this mode.
						MakeShapeFile_Point(pinFiles[0],pTag,pOutFClass,i == dic.Count -1);
					}
	                return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}
		/// <summary>
		/// Makes one point class per input file, each created with that file's own coordinate text
		/// and indexed right after its file is loaded.
		/// </summary>
		public bool ExportPointMain(string pTag)
		{
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					foreach(String pFileName in dic.Keys)
					{
	                    if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
	                    {
	                        return true;
	                    }

						//ポイントフィーチャクラスを生成
						String MGtitle = pTag+"_"+pFileName.Replace("-","_").Replace(pTag+"_","");
						// MGtitle, built just above, turns dashes into underscores and removes
						// every "tag_" occurrence before adding the tag back. With tag AB, key
						// "AB-12" becomes "AB_12", then "12", then "AB_12". The second part of the
						// value is the coordinate text for the new class.
						String[] pxmlFiles = dic[pFileName].ToString().Split(",".ToCharArray());
							
						IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPoint, MGtitle,pxmlFiles[1]);

						// A class that cannot be created stops the remaining files of this tag and
						// returns false.
						if( pOutFClass == null ){
							return false;
						}

						// Each class is registered on the same releaser, so all classes made for
						// this tag stay referenced until the method returns.
						pComReleaser.ManageLifetime(pOutFClass, false);
						//指定したフォルダがらすべてのXMLファイルを読み込む
						MakeShapeFile_Point(pxmlFiles[0],pTag,pOutFClass,true);
					}
					return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}

		// ---------------------------------
		//２：線種データ処理部
		// ---------------------------------

		public bool ExportLineMain_1Layer(string pTag)
		{
			// Line counterpart of ExportPointMain_1Layer: one polyline class named after the tag,
			// with every file of the tag appended into it.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					//ラインフィーチャクラスを生成
	                IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPolyline, pTag,GeographicCoordinate);

					if( pOutFClass == null ){
						return false;
					}
					pComReleaser.ManageLifetime(pOutFClass, false);
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					// As in the point version, buildIndex is true only for the last file, so the
					// index is rebuilt once after all inserts.
					for(int i=0;i<dic.Count;i++)
					{
						String infile = dic[i] as String;

						if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
						{
							return true;
						}
						
						//指定したフォルダがらすべてのXMLファイルを読み込む
						String[] pinFiles = infile.ToString().Split(",".ToCharArray());
						// The result of MakeShapeFile_Line is not checked, so a file that fails
						// does not change this method's return value.
						MakeShapeFile_Line(pinFiles[0],pTag,pOutFClass,i == dic.Count -1);

					}
					
	                return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}
		/// <summary>
		/// Line counterpart of ExportPointMain: one polyline class per file, named by the same
		/// MGtitle rule and created with the file's own coordinate text.
		/// </summary>
		public bool ExportLineMain(string pTag)
		{
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					foreach(String pFileName in dic.Keys)
					{
						if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
						{
							return true;
						}

						//ラインフィーチャクラスを生成
						String MGtitle = pTag+"_"+pFileName.Replace("-","_").Replace(pTag+"_","");
						
						String[] pxmlFiles = dic[pFileName].ToString().Split(",".ToCharArray());
						// pxmlFiles[1] is the coordinate text after the comma; a value without a
						// comma throws here and the catch returns false.
						IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPolyline, MGtitle ,pxmlFiles[1]);

						if( pOutFClass == null ){
							return false;
						}
						pComReleaser.ManageLifetime(pOutFClass, false);

						//指定したフォルダがらすべてのXMLファイルを読み込む
						MakeShapeFile_Line(pxmlFiles[0],pTag,pOutFClass,true);
					}
					return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}

		// ---------------------------------
		//３：面種データ処理部
		// ---------------------------------
		public bool ExportPolygonMain_1Layer(string pTag)
		{
			// Polygon counterpart of ExportPointMain_1Layer: one polygon class per tag, filled
			// from every file, with the index rebuilt after the last file.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					//ポリゴンフィーチャクラスを生成
					IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPolygon, pTag,GeographicCoordinate);

					if( pOutFClass == null ){
						return false;
					}
					pComReleaser.ManageLifetime(pOutFClass, false);
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					// Positional loop so that only i == dic.Count - 1 requests the index rebuild.
					for(int i=0;i<dic.Count;i++)
					{
						String infile = dic[i] as String;

						if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
						{
							return true;
						}
						
						//指定したフォルダがらすべてのXMLファイルを読み込む
						String[] pinFiles = infile.ToString().Split(",".ToCharArray());
						MakeShapeFile_Polygon(pinFiles[0],pTag,pOutFClass,i == dic.Count -1);
					}
	                return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}
		/// <summary>
		/// Polygon counterpart of ExportPointMain: one polygon class per input file, indexed after
		/// each file.
		/// </summary>
		public bool ExportPolygonMain(string pTag)
		{
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					OrderedDictionary dic = m_memory.InputFile[pTag] as OrderedDictionary;

					foreach(String pFileName in dic.Keys)
					{
						if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
						{
							return true;
						}

						//ポリゴンフィーチャクラスを生成
						String MGtitle = pTag+"_"+pFileName.Replace("-","_").Replace(pTag+"_","");
						
						String[] pxmlFiles = dic[pFileName].ToString().Split(",".ToCharArray());
						// A null from MakeFeatureClass ends this tag with false; classes already
						// made for earlier files keep their data.
						IFeatureClass pOutFClass = MakeFeatureClass(pTag, esriGeometryType.esriGeometryPolygon, MGtitle,pxmlFiles[1]);

						if( pOutFClass == null ){	
							return false;
						}
						pComReleaser.ManageLifetime(pOutFClass, false);
						//指定したフォルダがらすべてのXMLファイルを読み込む
						MakeShapeFile_Polygon(pxmlFiles[0],pTag,pOutFClass,true);
					}
					return true;
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
		}

		
		//四捨五入
		private static double ToHalfAdjust(double dValue, int iDigits)
		{
			// Rounds half away from zero at iDigits decimals. With 1 digit, 1.25 gives Floor(12.5
			// + 0.5) = 13, so 1.3; -1.25 gives Ceiling(-12.5 - 0.5) = -13, so -1.3. Zero takes the
			// second branch and stays zero. A negative iDigits rounds to tens, hundreds and so on:
			// 1234 with -2 gives 1200.
			double dCoef = System.Math.Pow(10, iDigits);

			return dValue > 0 ? System.Math.Floor((dValue * dCoef) + 0.5) / dCoef :
				System.Math.Ceiling((dValue * dCoef) - 0.5) / dCoef;
		}

		//--------------------------------------------------------------------
		//	概要	: 既に同じ名前のレイヤがあるとArcGISが作成できないためである
		//	引数	: IFeatureWorkSpace:	作成しようとするフィーチャクラスがある
		//				ワークスペース
		//			: string:				フィーチャクラスの名前
		//	備考	: 
		//--------------------------------------------------------------------
		private static string CheckExist1(IFeatureWorkspace pWs, string pLName)
		{
			// Returns a name that OpenFeatureClass cannot open in pWs: pLName itself if it is
			// free, otherwise the first free pLName_1, pLName_2 and so on. If A and A_1 exist, A_2
			// is returned. If every suffix up to 49999 opens, pLName is returned unchanged, and an
			// exception outside the probes returns null.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IFeatureClass pFClass;
					try
					{
						// Any exception from the open, not only a missing class, counts as the
						// name being free.
						pFClass = pWs.OpenFeatureClass(pLName);
						pComReleaser.ManageLifetime(pFClass, false);
					}
					catch ( System.Exception e )
					{
						e.Data.Clear();
						return pLName;
					}
					for(int i=1; i<50000; i++)
					{
						string LName = pLName + "_" + i.ToString();

						try
						{
							pFClass = pWs.OpenFeatureClass(LName);
							pComReleaser.ManageLifetime(pFClass, false);
						}
						catch ( System.Exception e )
						{
							e.Data.Clear();
							return LName;
						}
					}
					return pLName;
				}
			}
			catch( System.Exception )
			{
				return null;
			}
		}

		//--------------------------------------------------------------------
		//	概要	: 既に同じ名前のレイヤがあるとArcGISが作成できないためである
		//	引数	: IRasterWorkSpace:		作成しようとするラスタクラスがある
		//				ワークスペース
		//			: string:				ラスタクラスの名前
		//	備考	: 
		//--------------------------------------------------------------------
		private static string CheckExist2(IRasterWorkspace2 pWs, string pLName)
		{
			// Same probing as CheckExist1, for raster datasets, but a .img extension is kept at
			// the end. If dem.img exists, the next candidate is dem_1.img rather than dem.img_1.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IRasterDataset pRasterDataset;
					try
					{
						pRasterDataset = pWs.OpenRasterDataset(pLName);
						pComReleaser.ManageLifetime(pRasterDataset, false);
					}
					catch ( System.Exception e )
					{
						e.Data.Clear();
						return pLName;
					}
					for(int i=1; i<50000; i++)
					{
						string LName;
					
						// A name shorter than four characters makes Substring throw here, and the
						// outer catch turns that into null.
						if(pLName.Substring(pLName.Length-4).ToLower() == ".img")
						{
							LName = pLName.Substring(0,pLName.Length-4) + "_" + i.ToString() + ".img";
						}else{
							LName = pLName + "_" + i.ToString();
						}

						try
						{
							pRasterDataset = pWs.OpenRasterDataset(LName);
							pComReleaser.ManageLifetime(pRasterDataset, false);
						}
						catch ( System.Exception e )
						{
							e.Data.Clear();
							return LName;
						}
					}
					return pLName;
				}
			}
			catch( System.Exception )
			{
				return null;
			}
		}


		//----------------------------------------------------------------
		//	概要	: Error Handler:XmlReaderSetting.Schemas.ValidationEventHandler
		//	引数	: Sender:		  呼び出し元
		//			: e			  エラー情報
		//	備考	: このイベントハンドラが定義されていないと、エラーが発生した時に
		//			  エラーの原因が判別できない
		//----------------------------------------------------------------
		private void ValidationEventHandler(object sender, ValidationEventArgs e)
		{
		}

		//----------------------------------------------------------------
		//	概要	: 指定したXMLファイルからshapeを作る
		//	引数	: pTag:	   主題図の名前 
		//			: pinFile: 指定したXMLファイル
		//			    : pStartX: DemやDghmの場合ここから始まる
		//			    : pStartY: DemやDghmの場合ここから始まる
		//			    : pValue: 出力用配列
		//	備考	: 
		//----------------------------------------------------------------
		private void MakePixelData(string pTag, string pinFile, double pStartX, double pStartY, ref Single[,] pValue)
		{
			// Cursor position inside the current DEM block; it starts at the block's startPoint
			// and moves along one column per value.
			int CrsX = 0;
			int CrsY = 0;

			try
			{
				//指定したファイルからスキーマに合った文書データを検索して読み込む
				XmlReader pReader = XmlReader.Create( pinFile, m_settings);
				// Any exception, from validation to an unparsable number, is logged and not
				// rethrown, so the caller gets pValue filled only up to the point of failure.
				try
				{
					XmlDocument pDoc = new XmlDocument();
					pDoc.Load( pReader );

					XmlNamespaceManager nsmgr = new XmlNamespaceManager(pDoc.NameTable);
					// Unlike the MakeShapeFile methods, the default namespace comes from the
					// document itself through getNamespace, not from Const by data type. A null
					// result makes AddNamespace throw, and the file is then only logged.
					nsmgr.AddNamespace("ns",getNamespace(pDoc));
					nsmgr.AddNamespace("gml",Const.c_gmlNameSp);

                    // A tag starting with DGHM reads DGHM elements; every other tag reads DEM
                    // elements.
                    string DEMTag = pTag.StartsWith("DGHM") ? "DGHM" : "DEM";

					XmlNodeList pDemList = pDoc.SelectNodes("/ns:Dataset/ns:"+DEMTag, nsmgr);
                    // The srsName check below runs once per file, on the first element only, and
                    // only in single-layer mode.
                    bool flag = m_memory.outType1Layer;
                    
					for(int i=0;i<pDemList.Count;i++)
					{
						
						XmlNode pNodeMesh 	= pDemList[i].SelectSingleNode("ns:mesh ", nsmgr );
                        string meshCode = pNodeMesh.InnerText;

						XmlNode pNodeHigh  	= pDemList[i].SelectSingleNode("ns:coverage/gml:gridDomain/gml:Grid/gml:limits/gml:GridEnvelope/gml:high",nsmgr);
						string[] pHigh  	= pNodeHigh.InnerText.Split(" ".ToCharArray());

						pNodeHigh = pDemList[i].SelectSingleNode("ns:coverage/gml:coverageFunction/gml:GridFunction/gml:startPoint",nsmgr);
						string[] pstart 	= pNodeHigh.InnerText.Split(" ".ToCharArray());

						// GridEnvelope high holds the largest zero-based indices, so adding one
						// gives the grid size. A high of "3 1" means dsx = 4 columns and dsy = 2
						// rows.
						int dsx = int.Parse(pHigh[0])+1;
						int dsy = int.Parse(pHigh[1])+1;

						XmlNode pCoverageList = pDemList[i].SelectSingleNode("ns:coverage",nsmgr);

                        if (flag)
                        {
                            XmlNode node = pCoverageList.SelectSingleNode("gml:boundedBy/gml:Envelope",nsmgr);
                            if (node != null && node.Attributes["srsName"] != null)
                            {
                                String value = node.Attributes["srsName"].Value;
                                if (value.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0)
                                {
                                    m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
                                }
                            }

                            flag = false;
                        }

						// Filling starts at startPoint, which lets a block's data begin partway
						// into its grid.
						CrsX = int.Parse(pstart[0]);
						CrsY = int.Parse(pstart[1]);


						XmlNode pRangeSet = pCoverageList.SelectSingleNode("gml:rangeSet/gml:DataBlock/gml:tupleList",nsmgr);
						// Each non-empty line of the tuple list is one cell, in row order. A line
						// is split on commas, and only its second part is used as the value.
						String[] dempix = pRangeSet.InnerText.Split(new string[] {"\n"},StringSplitOptions.RemoveEmptyEntries);
						for (int j = 0; j < dempix.Length; j++)
						{
							String[] dempix2 = dempix[j].Split(",".ToCharArray());

							// Wrap example with dsx = 4, dsy = 2 and a start of "2 0": values go
							// to (2,0), (3,0), then wrap to (0,1) through (3,1). A seventh line
							// would move to row 2, which exceeds dsy - 1, so the loop stops and
							// any extra lines are ignored.
							if(CrsX > dsx-1)
							{
								CrsX = 0;
								CrsY++;
							}
							if(CrsY > dsy-1)
							{
								break;
							}

							// A line with fewer than two comma parts leaves its cell unchanged but
							// still moves the cursor on.
							if(dempix2.Length >= 2)
							{
								// Block positions are offset by pStartX and pStartY so that
								// several mesh blocks can be placed in one shared array. An index
								// outside pValue throws and ends the file through the catch below.
								pValue[(int)(CrsX+pStartX),(int)(CrsY+pStartY)] = Single.Parse(dempix2[1]);
							}
							CrsX++;
						}
					}
				}
				finally
				{
					pReader.Close();
				}
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
			}
		}

		//----------------------------------------------------------------
		//	概要	: 指定したXMLファイルからShapefile(Point)を作る
		//	引数	: pinFile: 			指定したXMLファイル
		//			: pTag:				主題図の名前 
		//			: pOutFClass:		出力filelClass 
		//			: buildIndex		インデックスを作るか 
		//			  true: すべてのデータが出力できてから
		//		  false: データが１つ出力できあるたび更新
		//	備考	: 
		//----------------------------------------------------------------
		private bool MakeShapeFile_Point(string pinFile, string pTag, IFeatureClass pOutFClass, bool buildIndex = true)
		{
			// Loads one XML file, creates a point feature for each matching element and inserts it
			// into pOutFClass. Returns true when the file is read through or the run is cancelled,
			// and false when an exception is logged.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IGeometry pGeometry;
					IFeatureBuffer pFeature;
	                
					// Counted before the file is opened, so files that fail are counted too.
					ExportCnt++;


					//指定したファイルからスキーマに合った文書データを検索して読み込む
					XmlReader pReader = XmlReader.Create( pinFile, m_settings);
					try
					{
	                    m_memory.Message.AddMessage(System.IO.Path.GetFileName(pinFile) +"(Point)を処理します");
						XmlDocument pDoc = new XmlDocument();
						pDoc.Load( pReader );

						XmlNamespaceManager nsmgr = new XmlNamespaceManager(pDoc.NameTable);
						// The default namespace is chosen by m_memory.currentDataType, so
						// BMapExportMain must set that before this method runs.
						nsmgr.AddNamespace("ns",Const.c_colNameSp[m_memory.currentDataType]);
						nsmgr.AddNamespace("gml",Const.c_gmlNameSp);
						
						//地図表示用のカーソルを取得
						IFeatureCursor pFeatureCursor1 = pOutFClass.Insert(true);
						pComReleaser.ManageLifetime(pFeatureCursor1, false);

						// Only direct children of the Dataset root named after the tag are
						// converted; other feature kinds in the same file are ignored.
						XmlNodeList pFieldList = pDoc.SelectNodes("/ns:Dataset/ns:"+pTag, nsmgr);

	                    bool flag = m_memory.outType1Layer;
	                    
	                    for (int i = 0; i < pFieldList.Count; i++)
						{
							//	i番目ないの地物情報を子ノードも含めて取り出す
							XmlDocument doc = new XmlDocument();
							// Copying the element into its own document makes it the document
							// element, so the relative "ns:tag/..." paths below resolve against
							// this feature only.
							doc.LoadXml(pFieldList[i].OuterXml);
							
	                        XmlNode pNodePos  = doc.SelectSingleNode("ns:"+pTag+"/ns:pos", nsmgr);

	                        if (flag)
	                        {
	                            XmlNode p = pNodePos.SelectSingleNode("gml:Point", nsmgr);
	                            if (
	                                p != null
	                                && p.Attributes["srsName"] != null 
	                            )
	                            {
	                                String srsName = p.Attributes["srsName"].Value;
	                                // This is only a warning; the data are still converted when
	                                // the srsName does not contain GeographicCoordinate.
	                                if (srsName.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0)
	                                {
	                                    m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
	                                }
	                            }

	                            flag = false;
	                        }

							XmlNode pValue = pNodePos.SelectSingleNode("gml:Point/gml:pos", nsmgr);
							String value = pValue.InnerText;
							String[] pPos = value.Split(" ".ToCharArray());

							double XVlue;
							double YVlue;
							// The first number of gml:pos becomes Y and the second becomes X, so
							// "35.5 139.25" gives X = 139.25 and Y = 35.5. A number that does not
							// parse becomes 0, and a pos holding a single number makes pPos[1]
							// throw.
							double.TryParse(pPos[0],out YVlue);
							double.TryParse(pPos[1],out XVlue);

							IPoint pP = new PointClass();
							pP.PutCoords(XVlue, YVlue);
							
							//ポイントプロパティクラスをキャスト
							pGeometry = pP;
							//フィーチャの作成
							pFeature = pOutFClass.CreateFeatureBuffer();

							//座標の設定
							pFeature.Shape = pGeometry;

							//id属性の取得予約語
							string attrid = doc.DocumentElement.Attributes["gml:id"].Value;
							// The element's gml:id goes into the id field. An element without
							// gml:id makes the attribute lookup null, and the file then fails
							// through the catch.
							pFeature.set_Value(pFeature.Fields.FindField("id"),attrid);

							//属性情報の取得
							string Attr = "";
							// Common fields listed under the "Feature" config entry are copied
							// first, as text; a missing element leaves its field at the default.
							for(int d=0;d < m_memory.manager.XMLConfig["Feature"].Fields.Count;d ++)
							{
								string attrname = m_memory.manager.XMLConfig["Feature"].Fields[d].TagName.ToUpper();
								
								
								XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig["Feature"].Fields[d].TagName,nsmgr);
								if(pDataListT != null)
								{
									Attr = pDataListT.InnerText;

									// A tag named FID is written to the TFID field instead.
									if(attrname == "FID")
										attrname = "TFID";

									pFeature.set_Value(pFeature.Fields.FindField(attrname),Attr);
								}
							}

							// Tag-specific fields follow; their names are upper-cased to match the
							// output field names.
							for(int d=0;d < m_memory.manager.XMLConfig[pTag].Fields.Count;d ++)
							{
								string attrname = m_memory.manager.XMLConfig[pTag].Fields[d].TagName.ToUpper();
								XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig[pTag].Fields[d].TagName,nsmgr);
								if(pDataListT != null)
								{
									Attr = pDataListT.InnerText;
	                                
	                                // There is no per-field try here, so any exception while
	                                // setting a field ends the whole file through the outer catch.
	                                // The line and polygon variants skip just that field instead.
	                                int index = pFeature.Fields.FindField(attrname);
	                                IField fld = pFeature.Fields.get_Field(index);
	                                // Numeric fields only receive text that double.TryParse
	                                // accepts: "12.5" is written, while "abc" is skipped and the
	                                // field keeps its default.
	                                if(fld.Type == esriFieldType.esriFieldTypeSmallInteger ||
	                                    fld.Type == esriFieldType.esriFieldTypeInteger ||
	                                    fld.Type == esriFieldType.esriFieldTypeDouble || 
	                                    fld.Type == esriFieldType.esriFieldTypeSingle)
	                                {
	                                    double tmp;
	                                    if (!double.TryParse(Attr, out tmp))
	                                    {
	                                        continue;
	                                    }
	                                }

									pFeature.set_Value(index,Attr);
								}
							}
	                        
							//挿入
							pFeatureCursor1.InsertFeature(pFeature);
	                        // Cancelling returns true at once; the finally blocks still close the
	                        // reader and, when buildIndex is set, rebuild the index.
	                        if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
	                        {
	                            return true;
	                        }
						}
						//カーソルを更新
						pFeatureCursor1.Flush();
					}
					finally
					{
						pReader.Close();
					}
				}
                return true;
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
			finally
			{
				// This runs in finally, so the index is rebuilt after errors and cancels as well;
				// single-layer callers pass false for every file but the last.
				if (buildIndex)
					RebuildSpatialIndex(pOutFClass);
			}
		}

		//----------------------------------------------------------------
		//	概要	: 指定したXMLファイルからShapefile(Line)を作る
		//	引数	: pinFile: 			指定したXMLファイル
		//			: pTag:				主題図の名前 
		//			: pOutFClass:		出力filelClass 
		//			: buildIndex		インデックスを作るか 
		//			  true: すべてのデータが出力できてから
		//		  false: データが１つ出力できあるたび更新
		//	備考	: 
		//----------------------------------------------------------------
		private bool MakeShapeFile_Line(string pinFile, string pTag, IFeatureClass pOutFClass, bool buildIndex = true)
		{
			// Same flow as MakeShapeFile_Point, except that each element's loc holds a gml:Curve
			// whose posList becomes a single-path polyline.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IFeatureBuffer pFeature;
					ESRI.ArcGIS.Geometry.IGeometry pPageSize;

					ExportCnt++;

					//指定したファイルからスキーマに合った文書データを検索して読み込む
					XmlReader pReader = XmlReader.Create( pinFile, m_settings);
					try
					{
	                    m_memory.Message.AddMessage(System.IO.Path.GetFileName(pinFile) + "(Line)を処理します");
						XmlDocument pDoc = new XmlDocument();
						pDoc.Load( pReader );

						XmlNamespaceManager nsmgr = new XmlNamespaceManager(pDoc.NameTable);
						nsmgr.AddNamespace("ns",Const.c_colNameSp[m_memory.currentDataType]);
						nsmgr.AddNamespace("gml",Const.c_gmlNameSp);

						//地図表示用のカーソルを取得
						IFeatureCursor pFeatureCursor1 = pOutFClass.Insert(true);
						pComReleaser.ManageLifetime(pFeatureCursor1, false);

	                    bool flag = m_memory.outType1Layer;
	                    
						XmlNodeList pFieldList = pDoc.SelectNodes("/ns:Dataset/ns:"+pTag, nsmgr);

						for (int i = 0; i < pFieldList.Count; i++)
						{
							//	i番目ないの地物情報を子ノードも含めて取り出す
							XmlDocument doc = new XmlDocument();
							doc.LoadXml(pFieldList[i].OuterXml);

	                        // loc is read without a null check; a feature that lacks it throws and
	                        // ends the file through the catch.
	                        XmlNode pNodePos = doc.SelectSingleNode("ns:" + pTag + "/ns:loc", nsmgr);

	                        if (flag)
	                        {
	                            XmlNode p = pNodePos.SelectSingleNode("gml:Curve", nsmgr);
	                            if (
	                                p != null
	                                && p.Attributes["srsName"] != null
	                            )
	                            {
	                                String srsName = p.Attributes["srsName"].Value;
	                                if (srsName.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0)
	                                {
	                                    m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
	                                }
	                            }

	                            flag = false;
	                        }

	                        XmlNode pNodePosList = pNodePos.SelectSingleNode("gml:Curve/gml:segments/gml:LineStringSegment/gml:posList", nsmgr);
							string value = pNodePosList.InnerText;
							// posList is split into lines, one coordinate pair per line, and each
							// pair is split on spaces; pairs must therefore be separated by
							// newlines.
							String[] PosL = value.Split(new string[] {"\n"},StringSplitOptions.RemoveEmptyEntries);

							IPointCollection polyline = new PathClass();
	                        IGeometryCollection polyLine = new PolylineClass();
	                        object missing = System.Reflection.Missing.Value;
							for (int j = 0; j < PosL.Length;j++)
							{
								String[] Pos = PosL[j].Split(" ".ToCharArray(),StringSplitOptions.RemoveEmptyEntries);

								double XVlue;
								double YVlue;
								// As for points, the first number is Y and the second is X, and a
								// number that does not parse leaves 0.
								double.TryParse(Pos[0],out YVlue);
								double.TryParse(Pos[1],out XVlue);

								IPoint pP = new PointClass();
								pP.PutCoords(XVlue, YVlue);
								// Passing Missing.Value for both optional arguments appends each
								// point at the end of the path.
								polyline.AddPoint(pP, ref missing,ref missing);
							}

	                        // The path becomes the only part of the polyline.
	                        polyLine.AddGeometry(polyline as IGeometry, ref missing, ref missing);
	                        pPageSize = polyLine as IGeometry;

							//フィーチャの作成
							pFeature = pOutFClass.CreateFeatureBuffer();

							//座標の設定
							pFeature.Shape = pPageSize;

							//id属性の取得:空もしくはないのでnullチェックは必要ではない
							string attrid = doc.DocumentElement.Attributes["gml:id"].Value;
							pFeature.set_Value(pFeature.Fields.FindField("id"),attrid);

							//属性情報の取得
							string Attr = "";

							for(int d=0;d < m_memory.manager.XMLConfig["Feature"].Fields.Count;d ++)
							{
								string attrname = m_memory.manager.XMLConfig["Feature"].Fields[d].TagName.ToUpper();
								
								XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig["Feature"].Fields[d].TagName,nsmgr);
								if(pDataListT != null)
								{
									Attr = pDataListT.InnerText;
	                                    
									if(attrname == "FID")
										attrname = "TFID";

									pFeature.set_Value(pFeature.Fields.FindField(attrname),Attr);
								}
							}

							for(int d=0;d < m_memory.manager.XMLConfig[pTag].Fields.Count;d ++)
							{
								string attrname = m_memory.manager.XMLConfig[pTag].Fields[d].TagName.ToUpper();
								// A failure on one field is caught, and the next field is tried,
								// so one bad attribute does not drop the feature.
								try
								{
									XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig[pTag].Fields[d].TagName,nsmgr);
									if (pDataListT != null)
									{
										Attr = pDataListT.InnerText;
	                                    
	                                    int index = pFeature.Fields.FindField(attrname);
	                                    IField fld = pFeature.Fields.get_Field(index);
	                                    if (fld.Type == esriFieldType.esriFieldTypeSmallInteger ||
	                                        fld.Type == esriFieldType.esriFieldTypeInteger ||
	                                        fld.Type == esriFieldType.esriFieldTypeDouble ||
	                                        fld.Type == esriFieldType.esriFieldTypeSingle)
	                                    {
	                                        double tmp;
	                                        if (!double.TryParse(Attr, out tmp))
	                                        {
	                                            continue;
	                                        }
	                                    }

	                                    pFeature.set_Value(index, Attr);
	                                }
								}
								catch{}
							}
	                        
							//挿入
							pFeatureCursor1.InsertFeature(pFeature);
	                        if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
	                        {
	                            return true;
	                        }

						}
						//カーソルを更新
						pFeatureCursor1.Flush();
					}
					finally
					{
						pReader.Close();
					}
				}
                return true;
                
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
			finally
			{
				if (buildIndex)
					RebuildSpatialIndex(pOutFClass);
			}
		}

		//----------------------------------------------------------------
		//	概要	: 指定したXMLファイルからShapefile(Polygon)を作る
		//	引数	: pinFile: 			指定したXMLファイル
		//			: pTag:				主題図の名前 
		//			: pOutFClass:		出力filelClass 
		//			: buildIndex		インデックスを作るか 
		//			  true: すべてのデータが出力できてから
		//		  false: データが１つ出力できあるたび更新
		//	備考	: 
		//----------------------------------------------------------------
		private bool MakeShapeFile_Polygon(string pinFile, string pTag, IFeatureClass pOutFClass, bool buildIndex = true)
		{
			// Builds one polygon per element from the exterior ring and any interior rings of its
			// first PolygonPatch and simplifies it. When simplifying leaves nothing, it falls back
			// to an unsimplified polygon made from the exterior alone.
			try
			{
				using (ComReleaser pComReleaser = new ComReleaser())
				{
					IFeatureBuffer pFeature;

	                IPolygon pPolygon;
	                IGeometry pPageSize;
	                // The output class's spatial reference is assigned to each polygon before
	                // Simplify, which works within that reference's tolerance.
	                ISpatialReference sr = (pOutFClass as IGeoDataset).SpatialReference;

					ExportCnt++;

					//指定したファイルからスキーマに合った文書データを検索して読み込む
					XmlReader pReader = XmlReader.Create( pinFile, m_settings);
					try
					{
	                    m_memory.Message.AddMessage(System.IO.Path.GetFileName(pinFile) + "(Polygon)を処理します");
						XmlDocument pDoc = new XmlDocument();
						pDoc.Load( pReader );

						XmlNamespaceManager nsmgr = new XmlNamespaceManager(pDoc.NameTable);
						nsmgr.AddNamespace("ns",Const.c_colNameSp[m_memory.currentDataType]);
						nsmgr.AddNamespace("gml",Const.c_gmlNameSp);

						//地図表示用のカーソルを取得
						IFeatureCursor pFeatureCursor1 = pOutFClass.Insert(true);
						pComReleaser.ManageLifetime(pFeatureCursor1, false);

						XmlNodeList pFieldList = pDoc.SelectNodes("/ns:Dataset/ns:"+pTag, nsmgr);

	                    bool flag = m_memory.outType1Layer;
	                    
						for (int i = 0; i < pFieldList.Count; i++)
						{
							//	i番目ないの地物情報を子ノードも含めて取り出す
							XmlDocument doc = new XmlDocument();
							doc.LoadXml(pFieldList[i].OuterXml);

							XmlNode pNodePos  = doc.SelectSingleNode("ns:"+pTag+"/ns:area ", nsmgr);

	                        if (flag)
	                        {
	                            XmlNode p = pNodePos.SelectSingleNode("gml:Surface", nsmgr);
	                            if (
	                                p != null
	                                && p.Attributes["srsName"] != null
	                            )
	                            {
	                                String srsName = p.Attributes["srsName"].Value;
	                                if (srsName.ToLower().IndexOf(GeographicCoordinate.ToLower()) < 0)
	                                {
	                                    m_memory.Message.AddWarning("データの測地系が " + GeographicCoordinate + " ではありません。");
	                                }
	                            }

	                            flag = false;
	                        }

	                        IGeometryCollection graphicsContainer = new PolygonClass();
	                        XmlNode pDataPL = pNodePos.SelectSingleNode("gml:Surface/gml:patches/gml:PolygonPatch", nsmgr);
							XmlNode pDataPL2 = pDataPL.SelectSingleNode("gml:exterior/gml:Ring/gml:curveMember/gml:Curve/gml:segments/gml:LineStringSegment/gml:posList", nsmgr);
	                        string value = pDataPL2.InnerText;
							String[] ListPos = value.Split(new string[] {"\n"},StringSplitOptions.RemoveEmptyEntries);

	                        // An empty exterior only logs a warning; the feature is still built
	                        // and inserted.
	                        if(ListPos.Length == 0)
	                        {
	                            m_memory.Message.AddWarning("Geometry is empty");
	                        }

							IPointCollection pPolyline = new RingClass();
							double XVlue;
							double YVlue;

							for (int j = 0; j < ListPos.Length;j++)
							{
								String[] ListPosT = ListPos[j].Split(" ".ToCharArray(),StringSplitOptions.RemoveEmptyEntries);

								// Coordinates that do not parse are set to 0 explicitly; as in the
								// other shape methods, the first number is Y and the second is X.
								if(!double.TryParse(ListPosT[0],out YVlue))
	                                YVlue = 0;

	                            if (!double.TryParse(ListPosT[1], out XVlue))
	                                XVlue = 0;


								IPoint pP = new PointClass();
								pP.PutCoords(XVlue, YVlue);

								pPolyline.AddPoint(pP);
							}

	                        IRing pRing1 = pPolyline as IRing;
	                        // Close joins the last point back to the first if they differ.
	                        pRing1.Close();

	                        graphicsContainer.AddGeometry(pPolyline as IGeometry);
							
							// Each gml:interior of the patch is added as a further ring of the
							// same polygon.
							XmlNodeList holeNodes = pDataPL.SelectNodes("gml:interior", nsmgr);
	                        foreach (XmlNode splNode in holeNodes)
							{
	                            XmlNode node2 = splNode.SelectSingleNode("gml:Ring/gml:curveMember/gml:Curve/gml:segments/gml:LineStringSegment/gml:posList", nsmgr);
								string value2 = node2.InnerText;
								String[] ListPos2 = value2.Split(new string[] {"\n"},StringSplitOptions.RemoveEmptyEntries);

								IPointCollection holeColleciton = new RingClass();

								for (int j = 0; j < ListPos2.Length;j++)
								{
									String[] ListPosT = ListPos2[j].Split(" ".ToCharArray(),StringSplitOptions.RemoveEmptyEntries);


									if(!double.TryParse(ListPosT[0],out YVlue))
	                                    YVlue = 0;

	                                if(!double.TryParse(ListPosT[1],out XVlue))
	                                    XVlue = 0;

									IPoint pP = new PointClass();
									pP.PutCoords(XVlue, YVlue);

									holeColleciton.AddPoint(pP);
								}
	                            IRing pRing = holeColleciton as IRing;
	                            pRing.Close();
	                            graphicsContainer.AddGeometry(holeColleciton as IGeometry);
							}

							pPageSize = graphicsContainer as IGeometry;
	                        pPageSize.SpatialReference = sr;
	                        ITopologicalOperator pTopo = pPageSize as ITopologicalOperator;
	                        // Simplify makes the ring set topologically correct, including ring
	                        // orientation, so that outer rings and holes are told apart;
	                        // degenerate input can come out empty.
	                        pTopo.Simplify();

	                        // Fallback: the polygon is rebuilt from the exterior points alone,
	                        // without holes and without Simplify, so the feature still gets a
	                        // shape.
	                        if (pPageSize.IsEmpty)
	                        {
	                            IPointCollection pCollection = new PolygonClass();
	                            for (int j = 0; j < ListPos.Length; j++)
	                            {
	                                String[] ListPosT = ListPos[j].Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

	                                if (!double.TryParse(ListPosT[0], out YVlue))
	                                    YVlue = 0;

	                                if (!double.TryParse(ListPosT[1], out XVlue))
	                                    XVlue = 0;

	                                IPoint pP = new PointClass();
	                                pP.PutCoords(XVlue, YVlue);

	                                pCollection.AddPoint(pP);
	                            }
	                            pPolygon = pCollection as IPolygon;
	                            pPolygon.Close();
	                            pPageSize = pPolygon;
	                        }

							//フィーチャの作成
							pFeature = pOutFClass.CreateFeatureBuffer();
	                        
							//座標の設定
							pFeature.Shape = pPageSize;

							//id属性の取得:ないはずですから省略
							string attrid = doc.DocumentElement.Attributes["gml:id"].Value;
							pFeature.set_Value(pFeature.Fields.FindField("id"),attrid);

							//属性情報の取得
							string Attr = "";
							for(int d=0;d < m_memory.manager.XMLConfig["Feature"].Fields.Count;d ++)
							{
								string attrname = m_memory.manager.XMLConfig["Feature"].Fields[d].TagName.ToUpper();
								
								XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig["Feature"].Fields[d].TagName,nsmgr);
								if(pDataListT != null)
								{
									Attr = pDataListT.InnerText;
	                                
									if(attrname == "FID")
										attrname = "TFID";	//仕様

									pFeature.set_Value(pFeature.Fields.FindField(attrname),Attr);
								}
							}

							for(int d=0;d < m_memory.manager.XMLConfig[pTag].Fields.Count;d ++)
							{
								try
								{
								string attrname = m_memory.manager.XMLConfig[pTag].Fields[d].TagName.ToUpper();
								XmlNode pDataListT = doc.SelectSingleNode("ns:"+pTag+"/ns:"+m_memory.manager.XMLConfig[pTag].Fields[d].TagName,nsmgr);
								if(pDataListT != null)
								{
									Attr = pDataListT.InnerText;
	                                
	                                int index = pFeature.Fields.FindField(attrname);
	                                IField fld = pFeature.Fields.get_Field(index);
	                                if(fld.Type == esriFieldType.esriFieldTypeSmallInteger ||
	                                    fld.Type == esriFieldType.esriFieldTypeInteger ||
	                                    fld.Type == esriFieldType.esriFieldTypeDouble || 
	                                    fld.Type == esriFieldType.esriFieldTypeSingle)
	                                {
	                                    double tmp;
	                                    if (!double.TryParse(Attr, out tmp))
	                                    {
	                                        continue;
	                                    }
	                                }

									pFeature.set_Value(index,Attr);
								}
								}
								catch{}
							}
							
							//挿入
							pFeatureCursor1.InsertFeature(pFeature);

	                        if ((m_memory.TrackCancel != null) && (!m_memory.TrackCancel.Continue()))
	                        {
	                            // The reader is closed here before returning, and the finally
	                            // below closes it again.
	                            pReader.Close();
	                            return true;
	                        }
						}
						//カーソルを更新
						pFeatureCursor1.Flush();
					}
					finally
					{
						pReader.Close();
					}
				}
				return true;
			}
			catch(Exception e)
			{
				m_memory.Message.AddError(-1,e.ToString());
				return false;
			}
			finally
			{
				if (buildIndex)
					RebuildSpatialIndex(pOutFClass);
			}
		}

		//----------------------------------------------------------------
		//	概要	: スキーマを取得する
		//	引数	: type:	 地物コード類別記号で使用する記号
		//	備考	: 
		//----------------------------------------------------------------
		private void getSchema(DATA_TYPE type)
		{

            // Settings are built on the first call only, so the collection schema added is the one
            // for the first data type that had input files; every later call returns at once.
            if (m_settings != null) return;
            
            // Schema paths are the assembly's folder joined by plain string concatenation with the
            // relative paths held in Const.
            String dir = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            m_settings = new XmlReaderSettings();
            m_settings.Schemas.Add(Const.c_colNameSp[type], dir + Const.c_colSchemaUri[type]);
			m_settings.Schemas.Add(Const.c_gmlNameSp, dir + Const.c_gmlUri);
			// Schema validation makes XmlReader check each document against these schemas while it
			// is being read.
			m_settings.ValidationType = System.Xml.ValidationType.Schema;

			//このイベントハンドラが定義されていないと、エラーが発生した時に
			//エラーの原因が判別できない
			m_settings.Schemas.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(this.ValidationEventHandler);          
        }

        /// <summary>
        /// Returns the xmlns value of the first top-level node that has one, usually the root
        /// element. Non-element nodes such as the XML declaration have no attributes and are
        /// skipped. Returns null when no node declares xmlns.
        /// </summary>
        private string getNamespace(XmlDocument doc)
        {
            foreach (XmlNode node in doc.ChildNodes)
            {
                if (node.Attributes == null)
                {
                    continue;
                }
                XmlAttribute attr = node.Attributes["xmlns"];
                if (attr == null)
                {
                    continue;
                }
                return attr.Value;
            }
            return null;
        }

		//----------------------------------------------------------------
		//  概要    : shapeファイルの中の図形フィールドを対象としたインデックスを作る
		//  引数    : fc              reference to a feature class
		//            gridOneSize     size of first grid level (0 for default)
		//            gridTwoSize     size of second grid level (0 for default)
		//            gridThreeSize   size of third grid level (0 for default)
		//----------------------------------------------------------------
		private void RebuildSpatialIndex(IFeatureClass fc, double gridOneSize = 0, double gridTwoSize = 0, double gridThreeSize = 0)
		{
			// Replaces the spatial index on the shape field of a file geodatabase class with one
			// that uses the given three grid sizes. Other workspaces are left untouched, and any
			// error is swallowed.
			try
			{
				// Both checks below must pass: the workspace must be a local database workspace
				// and its path must end in .gdb.
				IWorkspace workspace = ((IDataset)fc).Workspace;

				//ファイルジオデータベースが対象
				if (workspace.Type != esriWorkspaceType.esriLocalDatabaseWorkspace)
					return;

				//パーソナルジオデータベースは除外
				if (System.IO.Path.GetExtension(workspace.PathName).ToLower() != ".gdb")
					return;

				IIndexes indexes = fc.Indexes;
				string shapeFieldName = fc.ShapeFieldName;
				IEnumIndex enumIndexes = indexes.FindIndexesByFieldName(shapeFieldName);
				enumIndexes.Reset();

				//原因不明：たまにnullがしていから抜ける・とりあえず削除処理を適用
				IIndex anIndex = enumIndexes.Next();
				// Only the first index found on the shape field is deleted.
				if (anIndex != null)
				{
					fc.DeleteIndex(anIndex);
				}
                
				int shapeFieldIndex = fc.FindField(shapeFieldName);
				IFields shapeFields = fc.Fields;
				IField shapeField = shapeFields.get_Field(shapeFieldIndex);


				// The shape field is cloned so that its GeometryDef can be edited for the new
				// index without changing the live field.
				IClone pClone3 = (IClone)shapeField;
				IClone pClone = pClone3.Clone();

				IField pField2 = (IField)pClone;
				IGeometryDef pGeoDef1 = pField2.GeometryDef;
				IGeometryDefEdit geoDefEdit = (IGeometryDefEdit)pGeoDef1;

				//現状（10 x 16384 メートル）から空間インデックスの分割を変更（三段階のみ対応）
				//自動で簡便となるが、範囲が大きく分割しすぎる可能性がある⇒人工的なグリッドの大きさが効率的
				geoDefEdit.GridCount_2 = 3;
				// Three grid levels are set from the arguments; the callers in this class pass
				// none, so all three are 0.
				geoDefEdit.set_GridSize(0, gridOneSize);
				geoDefEdit.set_GridSize(1, gridTwoSize);
				geoDefEdit.set_GridSize(2, gridThreeSize);

				IIndex spatialIdx = new IndexClass();
				IIndexEdit spatialIDXEdit = (IIndexEdit)spatialIdx;
				// Named after the shape field, so SHAPE gives SHAPE_Index.
				spatialIDXEdit.Name = shapeFieldName + "_Index";
				spatialIDXEdit.IsAscending = true;
				spatialIDXEdit.IsUnique = false;
				IFields fds = new FieldsClass();
				IFieldsEdit fieldsEdit = (IFieldsEdit)fds;
				fieldsEdit.AddField(pField2);
				spatialIDXEdit.Fields = fds;
				// AddIndex creates the new index on the class from the cloned field definition.
				fc.AddIndex(spatialIdx);
			}
			catch (Exception)
			{
				return;
			}
        }
	}
}
